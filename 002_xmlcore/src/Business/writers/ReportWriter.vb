' Writes an HTML overview report. Start opens report.html in the working folder, writes the header
' template and opens a table. writeItem appends one row per page response, and Finish closes the
' table, appends the footer template and closes the file. All three share one stream field, so
' calls must run Start, then writeItem per page, then Finish. Each method logs and swallows its
' own exceptions.
Imports xml.core.Url

Namespace Business.writers
Public Class ReportWriter
    Implements iWriter

    Dim strRow As String = "<li><a href=""{0}""><span class=""title"">{1}</span></a></li>" & vbCrLf
    Dim stream As IO.FileStream
    Dim _workingFolder As String
    Dim _templateFolder As String
    Dim _map As Maps.MapSettings
    Dim icounter As Int32 = 0

    ''' <summary>
    ''' Headings for the five columns, matched to rowTemplate's cells by the c1 to c5 classes.
    ''' </summary>
    Private header As String = "<tr>
                        <th Class=""c1"">Page</th>
	                    <th Class=""c2"">Status</th>
	                    <th Class=""c3"">Sitemap</th>
	                    <th Class=""c4"">Links</th>
	                    <th Class=""c5"">SEO</th>
                        </tr>"

    ''' <summary>
    ''' Placeholders in order: page URL, status icon class and status text, then icon classes for
    ''' sitemap, links and SEO.
    ''' </summary>
    Private rowTemplate As String = "<tr>
                        <td Class=""c1"">{0}</td> 
	                    <td Class=""c2""><i class=""{1}""></i> {2}</td>
	                    <td Class=""c3""><i class=""{3}""></i></td>
                        <td Class=""c4""><i class=""{4}""></i></td>
	                    <td Class=""c5""><i class=""{5}""></i></td>
                    </tr>"


    Public Async Function Start(map As Maps.MapSettings, workingFolder As String, templateFolder As String) As Task Implements iWriter.Start
        Try
            Me._map = map
            Me._workingFolder = workingFolder
            Me._templateFolder = templateFolder
            Dim sFile = _workingFolder & "\report.html"
            stream = New IO.FileStream(sFile, IO.FileMode.Create)

            ' Names are appended to templateFolder directly, so it must already end with a path
            ' separator.
            Dim sHead As String = IO.File.ReadAllText(_templateFolder & "html-report-header.htm")
            ' This is a plain text replace, so if the template lacks that exact text the header is
            ' written unchanged.
            sHead = sHead.Replace("<title />", "Overview Report")
            Await writeToStream(sHead)

            'start layout
            Await writeToStream("<table>")
            Await writeToStream(header)

        Catch ex As Exception
            Logging.LogEvent("ERROR REPORT ALL Start - " & ex.Message)
        End Try
    End Function
    Public Async Function Finish() As Task Implements iWriter.Finish
        Try

            '&layout
            Dim sFoot As String = _templateFolder & "html-report-footer.htm"
            ' The footer is read before anything is written, so if reading fails the closing table
            ' tag is skipped too, though Finally still closes the file.
            Dim sData As String = IO.File.ReadAllText(sFoot)
            Await writeToStream("</table>")
            Await writeToStream(sData)
        Catch ex As Exception
            Logging.LogEvent("ERROR REPORT ALL Finish - " & ex.Message)
        Finally
            If Not stream Is Nothing Then
                stream.Close()
                stream.Dispose()
            End If
        End Try
    End Function
    Public Async Function writeItem(page As pageUrlResponse) As Task Implements iWriter.writeItem
        Try
            ' For example, code 404 with description Not Found gives "404 Not Found".
            Dim sStatus As String = page.responseCode & " " & page.responseDescription
            Dim sLevel = ReportHelpers.getLogLevel(page.responseCode)

            Dim sRow = String.Format(rowTemplate, System.Net.WebUtility.HtmlEncode(page.Url),
                                     ReportHelpers.getCssItem(sLevel),
                                     System.Net.WebUtility.HtmlEncode(sStatus),
                                     ReportHelpers.getCssItem(page.sitemap),
                                     ReportHelpers.getCssItemResponseCode(page.linksStatus),
                                     ReportHelpers.getCssItemErrWarnOnly(page.seoStatus))

            Await writeToStream(sRow)

            If icounter Mod 50 = 0 Then stream.Flush()
        Catch ex As Exception
            Logging.LogEvent("ERROR REPORT ALL WriteItem - " & ex.Message)
            ' When the stream exists, the error is also left in the report as an HTML comment.
            If Not stream Is Nothing Then writeToStream("<!-- ERROR - " & System.Net.WebUtility.HtmlEncode(ex.Message) & "-->").Wait()
        End Try
    End Function


    Private Async Function writeToStream(Data As String) As Task
        Dim encodedString() As Byte = System.Text.Encoding.UTF8.GetBytes(Data)
        Await stream.WriteAsync(encodedString, 0, encodedString.Length)

    End Function
End Class
End Namespace
