Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports xml.core.Maps

Namespace Business.writers

''' <summary>
''' Writes an HTML SEO report to report-seo-tags.html in the working folder, with one table row per
''' crawled page. Start must run first: it creates the file, writes the header template and opens
''' the table. writeItem then adds a row for each page, showing its response and its non-success SEO
''' log entries. Finish closes the table, appends the footer template and closes the stream. All
''' three share the one FileStream through writeToStream.
''' </summary>
Public Class ReportSeoWriter
    Implements iWriter

    Private stream As FileStream
    Private _workingFolder As String
    Private _templateFolder As String
    Private _map As MapSettings
    Dim icounter As Integer = 0
    Dim strComment As String = "Created using mapmaker.example - Free HTML, RSS and FenbeNex"

    Dim header As String = "<tr>
                        <th Class=""c1"">Page</th>
	                    <th Class=""c2"">Response</th>
	                    <th Class=""c1"">Html /SEO</th>
                        </tr>"
    ''' <summary>
    ''' The four placeholders are the encoded URL, the CSS class for the response level, the encoded
    ''' response text and the nested log table, which matches the three header columns.
    ''' </summary>
    Dim rowTemplate As String = "<tr>
                        <td Class=""c1"">{0}</td> 
	                    <td Class=""c2""><i class=""{1}""></i> {2}</td>
	                    <td Class=""c1"">{3} </td>
                    </tr>"

    Dim itemTemplate As String = "<tr><td class=""c0""><i class=""{0}"" ></i></td><td class=""c2"">{1}</td><td>{2}</td></tr>"

    Public Async Function Start(map As MapSettings, workingFolder As String, templateFolder As String) As System.Threading.Tasks.Task _
    Implements iWriter.Start
        Me._map = map
        Me._workingFolder = workingFolder
        Me._templateFolder = templateFolder
        ' FileMode.Create replaces any report already there.
        Dim filePath = _workingFolder & "\report-seo-tags.html"
        stream = New FileStream(filePath, FileMode.Create)

        ' The template folder is joined with no separator, so it must already end in one, unlike
        ' the working folder.
        Dim headerFile = _templateFolder & "html-report-header.htm"
        Dim fullPage As String = IO.File.ReadAllText(headerFile)
        Await Me.writeToStream("<!--" & strComment & "-->")
        fullPage = fullPage.Replace("<title />", "SEO Report")
        Await Me.writeToStream(fullPage)
        Await Me.writeToStream("<table>")
        Await Me.writeToStream(header)

    End Function

    Public Async Function Finish() As System.Threading.Tasks.Task Implements iWriter.Finish
        Try
            Dim footerFile = _templateFolder & "html-report-footer.htm"

            Dim fullPage As String = IO.File.ReadAllText(footerFile)
            ' The footer is read before the table is closed, so if the read fails the error is
            ' logged instead of thrown and the Finally block still closes the stream.
            Await Me.writeToStream("</table>")
            Await Me.writeToStream(fullPage)
            Await Me.writeToStream("<!--" & strComment & "-->")
        Catch ex As Exception
            Logging.LogEvent("ERROR REPORT SEO Finish - " & ex.Message)
        Finally
            If (Not Me.stream Is Nothing) Then Me.stream.Close() : Me.stream.Dispose()
        End Try
    End Function

    Public Async Function writeItem(page As xml.core.Url.pageUrlResponse) As System.Threading.Tasks.Task Implements iWriter.writeItem
        Try
            ' A page with no SEO log entries gets no row at all.
            If (page.seoLog.Count = 0) Then Return
            Dim pageDetail As String
            Dim respDescription As String
            Dim rowType As logItemState
            Dim dt As New StringBuilder
            dt.Append("<table height=""auto"">")

            For Each li In page.seoLog
                ' Success entries are skipped, so a page whose log holds only successes still gets
                ' a row, with an empty nested table.
                If (Not li Is Nothing AndAlso li.state <> logItemState.success) Then
                    dt.Append(String.Format(Me.itemTemplate, ReportHelpers.getCssItem(li.state), li.state, System.Net.WebUtility.HtmlEncode(li.message)))
                End If
            Next
            dt.Append("</table>")

            ' For example, code 404 with description "Not Found" gives "404 Not Found", and
            ' ReportHelpers maps 404 to the row's CSS level.
            respDescription = page.responseCode & " " & page.responseDescription
            rowType = ReportHelpers.getLogLevel(page.responseCode)
            pageDetail = String.Format(Me.rowTemplate,
                                       System.Net.WebUtility.HtmlEncode(page.Url),
                                       ReportHelpers.getCssItem(rowType),
                                       System.Net.WebUtility.HtmlEncode(respDescription),
                                       dt.ToString)
            Await Me.writeToStream(pageDetail)
            If (icounter Mod 50 = 0) Then
                stream.Flush()
            End If
        Catch ex As Exception
            ' The error is written into the report as an HTML comment and then swallowed, so later
            ' pages are still written.
            If (Not Me.stream Is Nothing) Then writeToStream("<!-- ERROR - " & ex.Message & "-->").Wait()
            Logging.LogEvent("ERROR REPORT SEO WRiteItem - " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' GetBytes writes no byte-order mark, so the chunks join into one UTF-8 file.
    ''' </summary>
    Private Async Function writeToStream(Data As String) As System.Threading.Tasks.Task
        Dim bytes = Encoding.UTF8.GetBytes(Data)
        Await stream.WriteAsync(bytes, 0, bytes.Length)
    End Function

End Class
End Namespace
