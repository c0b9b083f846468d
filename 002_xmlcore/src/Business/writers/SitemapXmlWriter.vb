' Writes a sitemap XML file for a map's pages by streaming through one XmlWriter that stays open
' across calls. Start creates sitemap.xml in the working folder and writes the declaration, a
' comment and the opening urlset element with its namespace attributes. writeItem then adds one
' url element for each page, and Finish closes urlset, repeats the comment and closes the writer
' and the file. The writer, the stream and the map settings are fields shared by all three
' methods, so Start must run first and Finish must run last. Each method catches its own
' exceptions and logs them instead of throwing.
Imports System.Xml
Imports xml.core.Maps
Imports xml.core.Url


Namespace Business.writers
Public Class SitemapXmlWriter
    Implements iWriter

    ''' <summary>
    ''' This text is written as an XML comment twice: once after the declaration and once after the
    ''' closing urlset.
    ''' </summary>
    Dim strComment As String = "Created using pagemapper.example - Free HTML, RSS and FenbeNex"
    Dim stream As System.IO.FileStream
    Dim writer As System.Xml.XmlWriter

    Private _workingFolder As String
    Private _map As MapSettings

    Dim icounter As Integer = 0


    Async Function Start(map As MapSettings, ByVal workingFolder As String, templateFolder As String) As Task Implements iWriter.Start

        Try
            _map = map
            _workingFolder = workingFolder
            ' The path is joined with a backslash, so "C:\out" gives "C:\out\sitemap.xml".
            ' FileMode.Create overwrites any existing file at that path.
            Dim SavePath = _workingFolder + "\sitemap.xml"

            stream = New System.IO.FileStream(SavePath, System.IO.FileMode.Create)

            Dim settings As System.Xml.XmlWriterSettings = New System.Xml.XmlWriterSettings
            ' The writer's Async methods throw InvalidOperationException unless this flag is true.
            settings.Async = True
            settings.Encoding = New System.Text.UTF8Encoding()
            settings.Indent = True

            writer = System.Xml.XmlWriter.Create(stream, settings)

            Await writer.WriteStartDocumentAsync
            Await writer.WriteCommentAsync(strComment)
            Await writer.WriteStartElementAsync("", "urlset", "http://www.sitemaps.org/schemas/sitemap/0.9")
            Await writer.WriteAttributeStringAsync("", "xmlns", Nothing, "http://www.sitemaps.org/schemas/sitemap/0.9")
            Await writer.WriteAttributeStringAsync("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            Await writer.WriteAttributeStringAsync("xsi", "schemaLocation", Nothing, "http://www.sitemaps.org/schemas/sitemap/0.9 http://www.sitemaps.org/schemas/sitemap/0.9/sitemap.xsd")

            ' The image prefix is declared only when images are included. writeItem checks the
            ' same flag before it writes image elements, so that prefix always resolves to this
            ' declaration.
            If _map.ImagesInclude Then
                Await writer.WriteAttributeStringAsync("xmlns", "image", Nothing, "http://www.google.com/schemas/sitemap-image/1.1")
            End If

        Catch ex As Exception
            Logging.LogEvent("ERROR REPORT Xml Start - " & ex.Message)
        End Try
    End Function

    Async Function Finish() As Task Implements iWriter.Finish

        Try
            ' Closes the urlset element opened in Start, so the second comment lands after the
            ' root element.
            Await writer.WriteEndElementAsync
            Await writer.WriteCommentAsync(strComment)

            Await writer.WriteEndDocumentAsync

            writer.Close()
            writer.Dispose()

            stream.Close()
            stream.Dispose()
        Catch ex As Exception
            Logging.LogEvent("ERROR REPORT Xml Finish - " & ex.Message)
        Finally
            If stream IsNot Nothing Then stream.Close()
        End Try
    End Function

    Async Function writeItem(url As xml.core.Url.pageUrlResponse) As Task Implements iWriter.writeItem

        Try
            ' A page that is not flagged for the sitemap produces no output at all.
            If Not url.sitemap Then
                Exit Function
            End If

            Await writer.WriteStartElementAsync("", "url", Nothing)

            Await writer.WriteElementStringAsync("", "loc", Nothing, url.Url)

            ' Chooses the source for lastmod. ServerDate prefers a user-entered date and falls
            ' back to the crawled date. Any enum value not listed here writes no lastmod.
            Select Case _map.ModifiedDateType

                Case EnumModifiedDate.ServerDate

                    Dim d = url.userDateModified

                    If String.IsNullOrWhiteSpace(d) Then
                        d = url.DateModified
                    End If

                    Dim dm As Date
                    ' A value that doesn't parse as a date gives no lastmod, so the url element
                    ' is still closed.
                    If Date.TryParse(d, dm) Then
                        Await writer.WriteElementStringAsync("", "lastmod", Nothing, dm.ToString("yyyy-MM-dd"))
                    End If

                Case EnumModifiedDate.TodaysDate

                    Await writer.WriteElementStringAsync("", "lastmod", Nothing, DateTime.Now.ToString("yyyy-MM-dd"))

                Case EnumModifiedDate.CustomDate

                    Await writer.WriteElementStringAsync("", "lastmod", Nothing, _map.ModifiedDate.ToString("yyyy-MM-dd"))

            End Select

            ' A value of "none" or "not set" suppresses changefreq. A value of "default" or an
            ' empty value falls back to the map-wide Frequency, unless that is itself empty,
            ' "none" or "not set". Any other value is written lowercased, so a page value of
            ' "Default" with a map value of "Weekly" writes "weekly".
            Select Case url.frequency.ToLower
                Case "none", "not set"

                Case "default"
                    If (_map.Frequency.ToLower <> "not set" And _map.Frequency.ToLower <> "none" And _map.Frequency.ToLower <> "") Then
                        Await writer.WriteElementStringAsync("", "changefreq", Nothing, _map.Frequency.ToLower)
                    End If

                Case ""
                    If (_map.Frequency.ToLower <> "not set" And _map.Frequency.ToLower <> "none" And _map.Frequency.ToLower <> "") Then
                        Await writer.WriteElementStringAsync("", "changefreq", Nothing, _map.Frequency.ToLower)
                    End If

                Case Else
                    Await writer.WriteElementStringAsync("", "changefreq", Nothing, url.frequency.ToLower)

            End Select

            ' Priority follows the same fallback rules as frequency, but the written value keeps
            ' its case. For example, a page value of "0.8" is written as 0.8.
            Select Case url.priority.ToLower
                Case "none", "not set"

                Case "default"
                    If (_map.Priority.ToLower <> "not set" And _map.Priority.ToLower <> "none" And _map.Priority.ToLower <> "") Then
                        Await writer.WriteElementStringAsync("", "priority", Nothing, _map.Priority)
                    End If

                Case ""
                    If (_map.Priority.ToLower <> "not set" And _map.Priority.ToLower <> "none" And _map.Priority.ToLower <> "") Then
                        Await writer.WriteElementStringAsync("", "priority", Nothing, _map.Priority)
                    End If

                Case Else
                    writer.WriteElementString("priority", url.priority)

            End Select


            If _map.ImagesInclude Then
                ' Each image flagged for the sitemap becomes an image:image child of the current
                ' url element.
                For Each image As htmlimage In url.images


                    If Not image.sitemap Then
                        Continue For
                    End If

                    Await writer.WriteStartElementAsync("image", "image", Nothing)
                    Await writer.WriteElementStringAsync("image", "loc", Nothing, image.Url)

                    ' The title comes from userTitle, then title, then alt. It is omitted when
                    ' none of them has a value.
                    Dim s As String = image.userTitle
                    If String.IsNullOrEmpty(s) Then
                        s = image.title
                    End If
                    If s.Length = 0 Then
                        s = image.alt
                    End If

                    If Not String.IsNullOrEmpty(s) Then
                        Await writer.WriteElementStringAsync("image", "title", Nothing, s)
                    End If

                    ' The caption comes from the user-entered alt text and falls back to the
                    ' crawled alt.
                    s = image.userAlt

                    If String.IsNullOrEmpty(s) Then
                        s = image.alt
                    End If

                    If Not String.IsNullOrEmpty(s) Then
                        Await writer.WriteElementStringAsync("image", "caption", Nothing, s)
                    End If

                    ' The geo location uses the user override first, then the crawled location.
                    s = image.userLocation
                    If String.IsNullOrEmpty(s) Then
                        s = image.Location
                    End If

                    If Not String.IsNullOrEmpty(s) Then
                        Await writer.WriteElementStringAsync("image", "geo_location", Nothing, s)
                    End If

                    ' The license uses the image's own license and falls back to the map-wide
                    ' LicenseFile.
                    s = image.License

                    If String.IsNullOrEmpty(s) Then
                        s = _map.LicenseFile
                    End If

                    If Not String.IsNullOrEmpty(s) Then
                        Await writer.WriteElementStringAsync("image", "license", Nothing, s)
                    End If

                    Await writer.WriteEndElementAsync
                Next
            End If


            ' Closes the url element opened at the start of this method.
            Await writer.WriteEndElementAsync


        Catch ex As Exception
            ' On failure, the message is written into the sitemap output as an XML comment and is
            ' also logged.
            If writer IsNot Nothing Then writer.WriteComment("ERROR - " & ex.Message)
            Logging.LogEvent("ERROR REPORT Xml WriteItem - " & ex.Message)

        End Try
    End Function


End Class
End Namespace
