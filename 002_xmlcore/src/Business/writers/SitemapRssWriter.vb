' Builds an RSS 2.0 feed file named sitemap.rss in a working folder, with one item per crawled
' page. Callers must call Start first, then writeItem once per page, then Finish. Start opens the
' rss and channel elements and writes the channel header from the map settings. writeItem adds one
' complete item element. Finish closes both outer elements and releases the writer and file. Each
' method logs its exceptions and swallows them, so callers never see them.
Imports System.Xml
Imports xml.core.Maps
Imports xml.core.Url

Namespace Business.writers
    Public Class SitemapRssWriter
        Implements iWriter

        Dim strComment As String = "Created using mapmaker.example - Free HTML, RSS and FenbeNex"

        ''' <summary>
        ''' Opened by Start and shared by writeItem and Finish; both stay Nothing until Start has
        ''' run.
        ''' </summary>
        Dim stream As System.IO.FileStream
        Dim writer As System.Xml.XmlWriter
        Dim _workingFolder As String
        Dim _map As MapSettings

        Dim icounter As Integer = 0

        Public Async Function Start(map As MapSettings, workingFolder As String, templateFolder As String) As Task Implements iWriter.Start
            Try
                _map = map
                _workingFolder = workingFolder
                ' A backslash is always inserted, so a folder of "C:\out" gives
                ' "C:\out\sitemap.rss". FileMode.Create replaces any existing file.
                Dim strSitemapFile As String = _workingFolder & "\sitemap.rss"

                stream = New System.IO.FileStream(strSitemapFile, System.IO.FileMode.Create)
                Dim settings As XmlWriterSettings = New XmlWriterSettings
                ' Required because every write goes through the *Async methods of XmlWriter.
                settings.Async = True
                settings.Encoding = New Text.UTF8Encoding
                settings.Indent = True

                writer = XmlWriter.Create(stream, settings)

                Await writer.WriteStartDocumentAsync
                Await writer.WriteCommentAsync(strComment)
                Await writer.WriteStartElementAsync("", "rss", Nothing)
                Await writer.WriteAttributeStringAsync("", "version", Nothing, "2.0")

                ' The channel element is left open here so writeItem can add items inside it.
                Await writer.WriteStartElementAsync("", "channel", Nothing)

                'write channel elements

                Await writer.WriteElementStringAsync("", "title", Nothing, _map.Title)
                Await writer.WriteElementStringAsync("", "link", Nothing, _map.StartUrl)
                Await writer.WriteElementStringAsync("", "description", Nothing, _map.Description)

            Catch ex As Exception
                Logging.LogEvent("ERROR REPORT RSS Start - " & ex.Message)
            End Try
        End Function

        Public Async Function Finish() As Task Implements iWriter.Finish
            Try

                ' The first call closes channel and the second closes rss, matching the two
                ' elements Start left open.
                Await writer.WriteEndElementAsync
                Await writer.WriteEndElementAsync
                Await writer.WriteEndDocumentAsync()
                writer.Close()
                writer.Dispose()
                stream.Close()
                stream.Dispose()

            Catch ex As Exception
                Logging.LogEvent("ERROR REPORT RSS Finish - " & ex.Message)

            Finally
                ' Runs even when an earlier step threw, so the file handle is still released.
                If stream IsNot Nothing Then stream.Close()
            End Try
        End Function

        Public Async Function writeItem(url As pageUrlResponse) As Task Implements iWriter.writeItem
            Try
                Dim title As String

                Dim strLoc As String = url.Url
                strLoc = strLoc.Replace(" ", "%20")

                Await writer.WriteStartElementAsync("", "item", Nothing)

                Await writer.WriteElementStringAsync("", "guid", Nothing, strLoc)
                Await writer.WriteElementStringAsync("", "link", Nothing, strLoc)

                'write /page/title

                title = url.userPageTitle
                ' A title set by the user wins; otherwise the page attribute named in the map
                ' settings is used. If both are blank, the item has no title element.
                If String.IsNullOrWhiteSpace(title) Then title = url.getAttributeValue(_map.PageTitleElement)
                If Not (String.IsNullOrWhiteSpace(title)) Then
                    Await writer.WriteElementStringAsync("", "title", Nothing, title)
                End If


                Dim description As String = url.userPageDescription
                If String.IsNullOrWhiteSpace(description) Then description = url.getAttributeValue("description")
                ' Unlike title, a description element is written even when it is empty.
                Await writer.WriteElementStringAsync("", "description", Nothing, description)

                'write /pubDate?

                Select Case _map.ModifiedDateType
                    Case EnumModifiedDate.CustomDate
                        ' Every item gets the same date from the map settings, converted to UTC.
                        Await writer.WriteElementStringAsync("", "pubDate", Nothing, _map.ModifiedDate.ToUniversalTime().ToString("ddd, dd MMM yyyy HH:mm:ss Z", Globalization.CultureInfo.InvariantCulture))

                    Case EnumModifiedDate.ServerDate
                        Dim modDate As String = url.userDateModified
                        If String.IsNullOrWhiteSpace(modDate) Then modDate = url.DateModified
                        Dim pubDate As Date
                        ' A user-set date is preferred. If neither string parses, the item gets no
                        ' pubDate.
                        If Date.TryParse(modDate, pubDate) Then
                            Await writer.WriteElementStringAsync("", "pubDate", Nothing, pubDate.ToUniversalTime().ToString("ddd, dd MMM yyyy HH:mm:ss Z", Globalization.CultureInfo.InvariantCulture))
                        End If

                    Case EnumModifiedDate.TodaysDate
                        Await writer.WriteElementStringAsync("", "pubDate", Nothing, Date.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss Z", Globalization.CultureInfo.InvariantCulture))

                    Case EnumModifiedDate.NoDate
                        'do nothing
                    Case Else
                        'do nothing
                End Select

                Await writer.WriteEndElementAsync


            Catch ex As Exception
                ' The error is recorded in the feed itself, and the remaining items can still be
                ' written.
                If writer IsNot Nothing Then writer.WriteComment("ERROR - " & ex.Message)
                Logging.LogEvent("ERROR REPORT RSS WriteItem - " & ex.Message)
            End Try
        End Function
    End Class
End Namespace
