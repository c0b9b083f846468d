' Builds an HTML sitemap file. Start creates sitemap.html in the working folder, replacing any
' existing file, writes the header template and opens a list. writeItem then appends one list
' entry for each page flagged for the sitemap, and Finish closes the list, appends the footer
' template and closes the stream. Start must run first because the other methods write to the
' stream it opens. Errors are logged instead of thrown.
Imports System.IO
Imports System.Net
Imports System.Text
Imports xml.core.Maps
Imports xml.core.Url

Namespace Business.writers

    Public Class SitemapHtmlWriter
        Implements iWriter

        ''' <summary>
        ''' Row template where {0} is the link target and {1} the visible text. Both are
        ''' HTML-encoded before use.
        ''' </summary>
        Dim strRow As String = "<li><a href=""{0}""><span class=""title"">{1}</span></a></li>" & vbNewLine
        Private stream As FileStream
        Private _workingFolder As String
        Private _templateFolder As String
        Private _map As MapSettings
        Private icounter As Integer = 0

        Public Async Function Start(map As MapSettings, workingFolder As String, templateFolder As String) As Task Implements iWriter.Start

            Try


                _map = map
                _workingFolder = workingFolder
                _templateFolder = templateFolder

                Dim pathToDownload As String = _workingFolder & "\sitemap.html"
                stream = New FileStream(pathToDownload, FileMode.Create)

                ' The template folder is joined without a separator, so it must already end with
                ' one. The header's "<title />" tag is replaced with "HTML Sitemap".
                Dim headerData As String = File.ReadAllText(_templateFolder & "html-report-header.htm").Replace("<title />", "HTML Sitemap")
                Await writeToStream(headerData)
                Await writeToStream("<ul>")

            Catch ex As Exception
                Logging.LogEvent("ERROR REPORT HTML Start - " & ex.Message)
            End Try


        End Function
        'write the end of the file
        Public Async Function Finish() As Task Implements iWriter.Finish

            Try
                Dim pathFoot As String = _templateFolder & "html-report-footer.htm"
                Dim footerData As String = File.ReadAllText(pathFoot)

                Await writeToStream("</ul>")
                Await writeToStream(footerData)


            Catch ex As Exception
                Logging.LogEvent("ERROR REPORT HTML Finish - " & ex.Message)
            Finally
                ' Closing in Finally releases the file handle even when the footer template cannot
                ' be read.
                If stream IsNot Nothing Then
                    stream.Close()
                    stream.Dispose()
                End If
            End Try
        End Function

        Public Async Function writeItem(page As pageUrlResponse) As Task Implements iWriter.writeItem
            If page.sitemap = False Then
                Return
            End If

            Try
                Dim url As String = page.Url
                Dim strTitle As String = ""

                ' A null or empty title falls back to the URL, so the link text is never blank.
                Dim title As String = page.getAttributeValue("title")
                If (Not String.IsNullOrEmpty(title)) Then
                    strTitle = title
                Else
                    strTitle = page.Url
                End If

                ' Encoding keeps markup valid; for example, a URL containing "a=1&b=2" is written
                ' as "a=1&amp;b=2".
                Dim data As String = String.Format(strRow, WebUtility.HtmlEncode(url), WebUtility.HtmlEncode(strTitle))
                Await writeToStream(data)

            Catch ex As Exception
                ' The error is written into the output as an HTML comment, but only if Start
                ' opened the stream.
                If stream IsNot Nothing Then writeToStream("<!-- ERROR - " & ex.Message & "-->").Wait()
                Logging.LogEvent("ERROR REPORT HTML WriteItem - " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' The data is written synchronously despite the Async signature, so the bytes land in the
        ''' file in call order.
        ''' </summary>
        Private Async Function writeToStream(Data As String) As Task

            Dim array As Byte() = Encoding.UTF8.GetBytes(Data)
            stream.Write(array, 0, array.Length)

        End Function


    End Class

End Namespace
