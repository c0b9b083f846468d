' Writes a plain-text sitemap. Start opens sitemap.txt in the working folder, each writeItem call
' appends one URL line to that shared stream, and Finish closes it, so calls must come in that
' order. Failures are logged, not thrown.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports xml.core.Maps

Namespace Business.writers
    Public Class SitemapTextWriter
        Implements iWriter
        ''' <summary>
        ''' Set by Start. If Start failed it stays Nothing, and each Write then fails and is only
        ''' logged.
        ''' </summary>
        Dim stream As FileStream
        Dim writer As XmlTextWriter
        Dim _workingFolder As String
        Dim _map As MapSettings
        Public Sub New()

        End Sub
        Dim icounter As Integer = 0
        Public Async Function Start(map As MapSettings, workingFolder As String, templateFolder As String) As Task Implements iWriter.Start
            Try
                _map = map
                _workingFolder = workingFolder
                Dim outputFile As String = _workingFolder + "\sitemap.txt"
                ' FileMode.Create truncates any existing sitemap.txt, so each run starts the list
                ' afresh.
                stream = New FileStream(outputFile, FileMode.Create)
            Catch ex As Exception
                Logging.LogEvent("ERROR REPORT Txt Start - " & ex.Message)
            End Try
        End Function


        Public Async Function Finish() As Task Implements iWriter.Finish
            Try
                Try
                    stream.Close()
                    stream.Dispose()
                Catch ex As Exception
                    Logging.LogEvent("ERROR REPORT Txt Finish - " & ex.Message)
                End Try
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                    stream.Dispose()
                End If
            End Try
        End Function
        Public Async Function writeItem(url As xml.core.Url.pageUrlResponse) As Task Implements iWriter.writeItem
            ' Pages not flagged for the sitemap are skipped silently.
            If url.sitemap = True Then
                Try
                    Dim content As String = url.Url + vbCrLf
                    ' Each URL becomes one CRLF-terminated line of UTF-8 bytes, with no byte order
                    ' mark.
                    Dim bytes = System.Text.Encoding.UTF8.GetBytes(content)
                    stream.Write(bytes, 0, bytes.Length)
                Catch ex As Exception
                    Logging.LogEvent("ERROR REPORT Txt WriteItem - " & ex.Message)
                End Try
            End If
        End Function
    End Class
End Namespace
