' Writes an HTML table of SEO fields for crawled pages. Start creates report-seo-content.html in
' the working folder and writes a comment, the header template with its title marker replaced, and
' the table's opening and header row. writeItem appends one row per page answered with OK, and
' Finish closes the table, appends the footer template and closes the file. All three share one
' FileStream, so Start must run before any writeItem and Finish must run last. Each public method
' catches exceptions and logs them.
Imports System.IO
Imports System.Net
Imports System.Text
Imports xml.core.Maps
Imports xml.core.Url

Namespace Business.writers
Public Class ReportSeoTitles : Implements iWriter

    Private stream As FileStream
    Private _workingFolder As String
    Private _templateFolder As String
    Private _map As MapSettings
    Private icounter As Integer = 0
    Private strComment As String = "Created using mapbuilder.example - Free HTML, RSS and FenbeNex"
    Private header As String = "<tr>
                        <th class=""c1"">Page</th>
	                    <th class=""c0"">Title</th>
                        <th class=""c0"">Description</th>
                        <th class=""c0"">Keywords</th>
	                    <th class=""c0"">Header 1</th>
                        </tr>"
    Private rowTemplate As String = "<tr>
                        <td class=""c1"">{0}</td> 
                        <td class=""c0"">{1}</td> 
	                    <td class=""c0"">{2}</td>
	                    <td class=""c0"">{3}</td>
                        <td class=""c0"">{4}</td> 
                    </tr>"

    Public Async Function Start(map As MapSettings, workingFolder As String, templateFolder As String) As System.Threading.Tasks.Task Implements iWriter.Start
        Try
            _map = map
            _workingFolder = workingFolder
            _templateFolder = templateFolder
            ' The file name is joined with a backslash, so workingFolder is expected without a
            ' trailing separator, while templateFolder is concatenated directly and must already
            ' end with one.
            Dim outputFilePath As String = _workingFolder + "\report-seo-content.html"
            ' FileMode.Create overwrites an earlier report of the same name.
            stream = New FileStream(outputFilePath, FileMode.Create)

            Dim headerPath As String = _templateFolder + "html-report-header.htm"
            Dim headerText As String = File.ReadAllText(headerPath)
            ' The title is swapped in as plain text, and only where the header template contains
            ' exactly "<title />".
            headerText = headerText.Replace("<title />", "SEO Page Summary Report")

            Await writeToStream("<!--" + strComment + "-->")
            Await writeToStream(headerText)
            Await writeToStream("<table>")
            Await writeToStream(header)

        Catch ex As Exception
            Logging.LogEvent("ERROR REPORT SEOT Start - " + ex.Message)
        End Try
    End Function
    Public Async Function Finish() As System.Threading.Tasks.Task Implements iWriter.Finish
        Try

            Dim footerPath As String = _templateFolder + "html-report-footer.htm"
            Dim footerText As String = File.ReadAllText(footerPath)
            Await writeToStream("</table>")
            Await writeToStream(footerText)
            Await writeToStream("<!--" + strComment + "-->")

        Catch ex As Exception
            Logging.LogEvent("ERROR REPORT SEOT Finish - " + ex.Message)
        Finally
            ' This runs whether or not the footer was written, so the file handle is released even
            ' when the footer template cannot be read.
            If (stream IsNot Nothing) Then
                stream.Close()
                stream.Dispose()
            End If
        End Try
    End Function

    Public Async Function writeItem(page As pageUrlResponse) As Task Implements iWriter.writeItem
        ' Pages with any other status produce no row.
        If (page.responseCode <> pageUrlResponse.HttpStatusCodeEnum.OK) Then
            Return
        End If
        Try
            ' Each field takes the first attribute with a matching name. A missing field gives
            ' Nothing, which htmlText turns into an empty cell.
            Dim pageTitle As String = (From a In page.attributes Where a.propertyName = "title" Select a.propertyValue).FirstOrDefault()
            Dim pageDescription As String = (From a In page.attributes Where a.propertyName = "description" Select a.propertyValue).FirstOrDefault()
            Dim pageKeywords As String = (From a In page.attributes Where a.propertyName = "keywords" Select a.propertyValue).FirstOrDefault()
            Dim pageh1 As String = (From a In page.attributes Where a.propertyName = "h1" Select a.propertyValue).FirstOrDefault()
            ' Every value is encoded before it goes into the template, so a title such as "<b>"
            ' shows as text instead of breaking the table markup.
            Dim row As String = String.Format(rowTemplate, htmlText(page.Url), htmlText(pageTitle), htmlText(pageDescription), htmlText(pageKeywords), htmlText(pageh1))
            Await writeToStream(row)

            If (icounter Mod 50 = 0) Then
                stream.Flush()
            End If
        Catch ex As Exception
            If (stream IsNot Nothing) Then writeToStream("<!-- ERROR - " + ex.Message + "-->").Wait()
            Logging.LogEvent("ERROR REPORT SEOT WriteItem - " + ex.Message)
        End Try
    End Function
    Private Shared Function htmlText(value As Object) As String
        ' Convert.ToString maps Nothing to an empty string, so the encoder always gets a string.
        Return WebUtility.HtmlEncode(Convert.ToString(value))
    End Function
    Private Async Function writeToStream(Data As String) As System.Threading.Tasks.Task
        ' GetBytes emits no byte-order mark, so each write appends only the encoded text.
        Dim dataArray As Byte() = Encoding.UTF8.GetBytes(Data)
        Await stream.WriteAsync(dataArray, 0, dataArray.Length)
    End Function

End Class
End Namespace
