' Produces an HTML report listing, for each crawled page, the links and images whose response code
' is 400 or above. Start creates report-links.html in the working folder, writes a marker comment
' and the header template, then opens a table with a column header row. writeItem appends one row
' per page that has failures. Finish closes the table, appends the footer template and closes the
' file. The calls must run in that order, because all of them write to the FileStream that Start
' creates; each step logs its errors instead of throwing them.
Imports System.IO
Imports System.Net
Imports System.Text
Imports xml.core.Url
Imports xml.core.Helpers

Namespace Business.writers
    Public Class ReportLinkWriter
        Implements iWriter
        ''' <summary>
        ''' Created in Start and closed in Finish; writeItem and writeToStream depend on it being
        ''' open in between.
        ''' </summary>
        Private stream As FileStream
        Private _workingFolder As String
        Private _templateFolder As String
        Private _map As Maps.MapSettings

        Private icounter As Integer = 0
        Private strComment As String = "Created using pagemapper.example - Free HTML, RSS and FenbeNex"


        ''' <summary>
        ''' The working folder gets a backslash before the file name, but the template folder is
        ''' joined as is, so it must already end with a separator.
        ''' </summary>
        Public Async Function Start(map As Maps.MapSettings, workingFolder As String, templateFolder As String) As Task Implements iWriter.Start
            Try
                _map = map
                _workingFolder = workingFolder
                _templateFolder = templateFolder
                Dim path As String = _workingFolder & "\report-links.html"
                stream = New FileStream(path, FileMode.Create)

                'write header
                Dim headerTemplate As String = _templateFolder & "html-report-header.htm"
                Dim header As String = File.ReadAllText(headerTemplate)
                Await writeToStream("<!--" & strComment & "-->")
                ' Fills the header template's empty title element with the report title.
                header = header.Replace("<title />", "Link report")
                Await writeToStream(header)

                Await writeToStream("<table>")
                ' Me.header is the column header row field, not the local header variable that
                ' holds the template text.
                Await writeToStream(Me.header)
            Catch ex As Exception
                Logging.LogEvent("ERROR REPORT LINK Start - " & ex.Message)
            End Try

        End Function
        Private header As String = "<tr>
                        <th Class=""c1"">Page</th>
	                    <th Class="""">Links</th>
                        </tr>"
        Private rowTemplate As String = "<tr>
                        <td Class=""c1"">{0}</td> 
	                    <td Class="""">{1} </td>
                    </tr>"
        ''' <summary>
        ''' Placeholders are {0} the CSS class for the status code, {1} the encoded URL, {2} the
        ''' numeric code and {3} the encoded description.
        ''' </summary>
        Private itemTemplate As String = "<tr><td class=""c1""><i class=""{0}"" ></i> {1}</td><td class="""">{2} {3}</td></tr>"

        Public Async Function Finish() As Task Implements iWriter.Finish
            Try
                Dim footerTemplate As String = _templateFolder & "/html-report-footer.htm"
                Dim footer As String = File.ReadAllText(footerTemplate)
                Await writeToStream("</table>")
                Await writeToStream(footer)
                Await writeToStream("<!--" & strComment & "-->")
            Catch ex As Exception
                Logging.LogEvent("ERROR REPORT LINK Finish - " & ex.Message)
            Finally
                ' Runs even when the footer cannot be read, so the file handle is still released.
                If stream IsNot Nothing Then
                    stream.Close()
                    stream.Dispose()
                End If
            End Try
        End Function
        Public Async Function writeItem(page As pageUrlResponse) As Task Implements iWriter.writeItem
            Try

                ' Counts responses with a code above 399. For example, links returning 200, 404
                ' and 500 give linkerror = 2.
                Dim linkerror As Integer = (From p In page.links
                    Where p.responseCode > 399
                    Select p).Count

                Dim imgerror As Integer = (From p In page.images
                    Where p.responseCode > 399
                    Select p).Count


                ' A page with no failing links or images adds nothing to the report.
                If linkerror = 0 And imgerror = 0 Then Return

                Dim okField As Boolean = True

                ' Builds a nested table for the Links cell, with failing links listed before
                ' failing images.
                Dim badrows As New StringBuilder
                If linkerror > 0 Or imgerror > 0 Then
                    badrows.Append("<table height=""auto"">")
                End If
                If linkerror > 0 Then
                    For Each item In page.links
                        If item.responseCode > 399 Then
                            badrows.Append(String.Format(itemTemplate, ReportHelpers.getCssItemResponseCode(item.responseCode), WebUtility.HtmlEncode(Convert.ToString(item.Url)), item.responseCode, WebUtility.HtmlEncode(Convert.ToString(item.responseDescription))))
                            okField = True
                        End If
                    Next
                End If
                If imgerror > 0 Then
                    For Each item In page.images
                        If item.responseCode > 399 Then
                            badrows.Append(String.Format(itemTemplate, ReportHelpers.getCssItemResponseCode(item.responseCode), WebUtility.HtmlEncode(Convert.ToString(item.Url)), item.responseCode, WebUtility.HtmlEncode(Convert.ToString(item.responseDescription))))
                            okField = True
                        End If
                    Next
                End If

                If linkerror > 0 Or imgerror > 0 Then badrows.Append("</table>")

                If okField = True Then
                    ' Only the page URL is encoded here; badrows is inserted raw because its parts
                    ' were already encoded.
                    Dim row As String = String.Format(rowTemplate, WebUtility.HtmlEncode(Convert.ToString(page.Url)), badrows.ToString())
                    Await writeToStream(row)
                End If
                ' Flushing pushes buffered bytes to the file, so a run that stops before Finish
                ' still leaves the rows written so far.
                If icounter Mod 50 = 0 Then stream.Flush()

            Catch ex As Exception
                ' Records the failure inside the report as an HTML comment, but only when the
                ' stream exists.
                If stream IsNot Nothing Then writeToStream("<!-- ERROR - " & ex.Message & "-->").Wait()
                Logging.LogEvent("ERROR REPORT LINK WriteItem - " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' GetBytes adds no byte order mark, so each fragment can be appended directly to the
        ''' previous one.
        ''' </summary>
        Private Async Function writeToStream(Data As String) As Task
            Dim encodedText As Byte() = Encoding.UTF8.GetBytes(Data)
            Await stream.WriteAsync(encodedText, 0, encodedText.Length)

        End Function

    End Class
End Namespace
