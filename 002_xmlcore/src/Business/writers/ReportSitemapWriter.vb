' Builds an HTML report of crawled pages in report-sitemap.html inside the working folder, with
' one table row per page. Start creates the file and writes a leading comment, the header template
' and the table's column row. writeItem then adds one row for each page. Finish closes the table,
' adds the footer template and releases the file. The calls must come in that order, because all
' three share the FileStream that Start opens. Each step logs its errors instead of throwing them.
Imports xml.core.Maps
Imports xml.core.Url
Imports System
Imports System.IO
Imports System.Net
Imports System.Threading.Tasks

Namespace Business.writers

    Public Class ReportSitemapWriter
        Implements iWriter

        ''' <summary>
        ''' Opened by Start and closed by Finish; writeToStream writes to it directly, so it must
        ''' already be open.
        ''' </summary>
        Private stream As FileStream
        Private _workingFolder As String
        Private _templateFolder As String
        Private _map As MapSettings
        Private icounter As Integer = 0

        ''' <summary>
        ''' Written inside an HTML comment at both the start and the end of the report.
        ''' </summary>
        Private strComment As String = "Created using XmlSitemapGenerator.org - Free HTML, RSS and XML sitemap generator"
        ''' <summary>
        ''' The column row that Start writes right after opening the table; its four columns line up
        ''' with the cells of rowTemplate.
        ''' </summary>
        Private header As String = "<tr>" + vbNewLine +
                        "                        <th Class=""c1"">Page</th>" + vbNewLine +
                        vbTab + "                    <th Class=""c2"">Response</th>" + vbNewLine +
                        "                        <th Class=""c3"">Sitemap</th>" + vbNewLine +
                        vbTab + "                    <th Class=""c1"">Included</th>" + vbNewLine +
                        "                        </tr>"
        ''' <summary>
        ''' Slots: {0} encoded URL, {1} CSS class for the response state, {2} encoded code and
        ''' description, {3} CSS class for the sitemap value, {4} the joined log paragraphs.
        ''' </summary>
        Private rowTemplate As String = "<tr>" + vbNewLine +
                        "                        <td Class=""c1"">{0}</td> " + vbNewLine +
                        vbTab + "                    <td Class=""c2""><i class=""{1}""></i> {2}</td>" + vbNewLine +
                        "                        <th Class=""c3""><i class=""{3}""></i></th>" + vbNewLine +
                        vbTab + "                    <td Class=""c1"">{4} </td>" + vbNewLine +
                        "                    </tr>"
        ''' <summary>
        ''' One paragraph per log entry: {0} is a CSS class from the entry's state and {1} is its
        ''' encoded message.
        ''' </summary>
        Private itemTemplate As String = "<p><i class=""{0}""></i> {1} </p>"

        Public Async Function Start(map As MapSettings, workingFolder As String, templateFolder As String) As Task Implements iWriter.Start
            Try
                _map = map
                _workingFolder = workingFolder
                _templateFolder = templateFolder
                Dim path As String = _workingFolder + "\report-sitemap.html"
                stream = New FileStream(path, FileMode.Create)
                ' templateFolder is joined with no separator, so it must already end with one.
                Dim templateHeader As String = _templateFolder + "html-report-header.htm"
                Dim header As String = System.IO.File.ReadAllText(templateHeader)
                ' Fills the empty title element in the template.
                header = header.Replace("<title />", "Sitemap Report")
                Await writeToStream("<!--" + strComment + "-->")
                Await writeToStream(header)
                Await writeToStream("<table>")
                ' Me is needed because the local variable header hides the field of the same name.
                Await writeToStream(Me.header)
            Catch ex As Exception
                ' The failure is only logged, so the caller cannot tell that Start failed.
                Logging.LogEvent("ERROR REPORT SITEMAP Start - " + ex.Message)
            End Try
        End Function

        Public Async Function Finish() As Task Implements iWriter.Finish
            Try
                Dim templateFooter As String = _templateFolder + "html-report-footer.htm"
                Dim footer As String = System.IO.File.ReadAllText(templateFooter)
                ' Closes the table that Start opened, before the footer template is written.
                Await writeToStream("</table>")
                Await writeToStream(footer)
                Await writeToStream("<!--" + strComment + "-->")
            Catch ex As Exception
                Logging.LogEvent("ERROR REPORT SITEMAP Finish - " + ex.Message)
            Finally
                ' Runs even if reading the footer fails, so the file handle is still released.
                If stream IsNot Nothing Then
                    stream.Close()
                    stream.Dispose()
                End If
            End Try
        End Function

        Public Async Function writeItem(page As pageUrlResponse) As Task Implements iWriter.writeItem
            Try
                Dim blog As New System.Text.StringBuilder
                For Each item As LogItem In page.sitemaplog
                    blog.Append(String.Format(itemTemplate, ReportHelpers.getCssItem(item.state), WebUtility.HtmlEncode(Convert.ToString(item.message))))
                Next

                ' For example, 404 with "Not Found" gives "404 Not Found".
                Dim code As String = page.responseCode & " " & page.responseDescription
                Dim state As logItemState = ReportHelpers.getLogLevel(page.responseCode)
                ' The URL and the code text are HTML-encoded, while the CSS class names from
                ' ReportHelpers are inserted as they are.
                Dim row As String = String.Format(rowTemplate, WebUtility.HtmlEncode(Convert.ToString(page.Url)), ReportHelpers.getCssItem(state), WebUtility.HtmlEncode(code), ReportHelpers.getCssItem(page.sitemap), blog.ToString())
                Await writeToStream(row)

            Catch ex As Exception
                ' Visual Basic does not allow Await inside a Catch block, so the error comment is
                ' written synchronously with Wait.
                If stream IsNot Nothing Then writeToStream("<!-- ERROR - " + ex.Message + "-->").Wait()
                Logging.LogEvent("ERROR REPORT SITEMAP WriteItem - " + ex.Message)
            End Try
        End Function

        Private Async Function writeToStream(ByVal Data As String) As Task
            ' Each fragment is encoded as UTF-8 with no byte-order mark and appended as it is,
            ' with no separator between fragments.
            Dim encodedString() As Byte = Text.Encoding.UTF8.GetBytes(Data)
            Await stream.WriteAsync(encodedString, 0, encodedString.Length)
        End Function


    End Class

End Namespace
