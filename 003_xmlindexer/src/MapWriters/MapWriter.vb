' Turns a crawl's URL dictionary into a set of sitemap outputs in one folder: an XML sitemap and
' an RSS feed (each also gzipped), an HTML link list, a plain-text list, a robots file, an error
' report and a log report, and then a zip of that folder. WriteAllMaps drives the sequence: it
' stores the settings and session marker, filters the crawl into the shared _AllUrls list through
' populateMapObjects, and then each Export method reads that list and the settings. The HTML
' reports are made by loading one template and filling its "<header>" and "<content>"
' placeholders. populateMapObjects has to run before the exporters, and the zip is built last so
' it picks up every other file.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Collections.Generic
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.GZip
Imports System.Runtime.CompilerServices
Imports xml.core
Imports xml.core.Maps

Namespace MapWriters
    ''' <summary>
    ''' Instances carry state between calls: settings, template folder, the filtered URL list and
    ''' the HTML builder are fields, so exporters depend on what an earlier public call stored.
    ''' </summary>
    Public Class MapWriter


        ''' <summary>
        ''' Pages that passed the filter in populateMapObjects, each with its resolved children.
        ''' Nothing in this class clears it, so each populateMapObjects call appends to what is
        ''' already there.
        ''' </summary>
        Private _AllUrls As New List(Of mapWriterUrls)
        ''' <summary>
        ''' Assigned only by WriteAllMaps; exporters that read Domain, Frequency, Priority and
        ''' similar settings need that call to have run first.
        ''' </summary>
        Private ms As MapSettings
        ''' <summary>
        ''' Appended as a trailing comment to every HTML report and to both XML documents.
        ''' </summary>
        Private strComment As String = "Created using crawlkit.example - Free HTML, RSS and FenbeNex"
        ''' <summary>
        ''' Empty until WriteAllMaps wraps the session GUID in a guid element; the exporters emit it
        ''' inside a comment, so an earlier call leaves an empty comment.
        ''' </summary>
        Private strGuid As String = ""
        ''' <summary>
        ''' Folder holding sitemap.htm, set by writeLog or WriteAllMaps; LoadTemplate joins it with
        ''' a backslash.
        ''' </summary>
        Private templatePath As String = ""
        ''' <summary>
        ''' Shared between ExportMapHtml2 and the recursive WriteChildHtml2 so every recursion level
        ''' appends to the same output; each top-level HTML export replaces it.
        ''' </summary>
        Private sb As New StringBuilder
        ''' <summary>
        ''' UrlIds already written by WriteChildHtml2, kept for the instance's lifetime so a page
        ''' reached through several parents is listed once below the root.
        ''' </summary>
        Private htmlDone As New List(Of Guid)

        ''' <summary>
        ''' Keeps only HTML pages with status 200, 206 or 304 and resolves each child id against the
        ''' same dictionary. Ids missing from the dictionary are skipped, so hasChildren is set only
        ''' when at least one child resolves. Example: children A (an image present in the
        ''' dictionary) and B (absent) give hasChildren and hasImages True and one entry in
        ''' children; hasError turns True only if a resolved child reports isError.
        ''' </summary>
        Private Sub populateMapObjects(ByVal AllUrls As Dictionary(Of Guid, core.Url.MapUrl))
            Dim q As List(Of core.Url.MapUrl) = (From url As core.Url.MapUrl In AllUrls.Values Where url.UrlTypeId = core.Url.UrlTypeId.HTML And (url.StatusId = 200 Or url.StatusId = 206 Or url.StatusId = 304) Select url).ToList
            For Each u As core.Url.MapUrl In q
                Dim a As New mapWriterUrls(u)
                For Each gc As Guid In u.ChildUrlIds
                    Dim murl As core.Url.MapUrl = Nothing
                    If AllUrls.TryGetValue(gc, murl) Then
                        a.hasChildren = True
                        If murl.UrlTypeId = core.Url.UrlTypeId.Image Then
                            a.hasImages = True
                        End If
                        If murl.isError Then
                            a.hasError = True
                        End If
                        a.children.Add(murl)
                    End If
                Next
                _AllUrls.Add(a)
            Next
        End Sub

        ''' <summary>
        ''' Writes nothing and raises nothing when OutputFolder does not exist. The folder is joined
        ''' by plain concatenation, so it must end with a separator. "hh" is the 12-hour clock with
        ''' no AM/PM marker, so runs at 09:15:30 and 21:15:30 on the same day produce the same name.
        ''' </summary>
        Public Sub writeLog(ByVal TemplateFolder As String, ByVal OutputFolder As String, ByVal LogItems As IEnumerable(Of core.LogItem))
            If Directory.Exists(OutputFolder) Then
                templatePath = TemplateFolder
                Dim strFileName As String = OutputFolder & "log-" & DateTime.Now.ToString("yyMMdd-hhmmss") + ".htm"
                ExportMapLog(LogItems, strFileName)
            End If
        End Sub

        ''' <summary>
        ''' OutputFolder is concatenated directly with each file name, so it needs a trailing
        ''' separator. The steps run in a fixed order: settings and marker first, then the filtered
        ''' list, then the folder, then one exporter per file.
        ''' </summary>
        Public Sub WriteAllMaps(ByVal TemplateFolder As String, ByVal OutputFolder As String, ByVal map As MapSettings, ByVal Urls As Dictionary(Of Guid, core.Url.MapUrl), ByVal LogItems As IEnumerable(Of core.LogItem))
            ms = map
            templatePath = TemplateFolder
            strGuid = String.Format("<guid value=""{0}"" />", ms.SessionGuid)
            Dim di As New FileInfo(OutputFolder)
            populateMapObjects(Urls)
            ' CheckCreate takes the directory part of the path: "C:\out\" yields "C:\out", which
            ' is created, while "C:\out" yields "C:\" and leaves the out folder uncreated.
            CheckCreate(OutputFolder)
            Dim strFileName As String = OutputFolder & "sitemap.xml"
            ExportMapGoogle(strFileName)
            ' Compression reads the finished file from disk, so it must follow the export that
            ' wrote it.
            GZip(strFileName, strFileName & ".gz")

            strFileName = OutputFolder & "sitemap.htm"
            ExportMapHtml(strFileName)


            strFileName = OutputFolder & "rss.xml"
            ExportMapRss(strFileName)
            GZip(strFileName, strFileName & ".gz")
            strFileName = OutputFolder & "sitemap.txt"
            ExportMapTxt(strFileName)
            strFileName = OutputFolder & "robots.txt"
            ExportMapRobots(strFileName)
            strFileName = OutputFolder & "errors.htm"
            ExportMapErrors(strFileName)
            strFileName = OutputFolder & "log.htm"
            ExportMapLog(LogItems, strFileName)
            ' Runs last so the archive contains every file written above, including both .gz
            ' copies.
            CreateZip(OutputFolder)

        End Sub
        ''' <summary>
        ''' The map argument is not stored. The report relies on _AllUrls, strGuid and templatePath
        ''' left by an earlier WriteAllMaps or writeLog call on this instance; without one, the
        ''' table is empty and the template is looked up at "\sitemap.htm".
        ''' </summary>
        Public Sub WriteErrors(ByVal OutputFolder As String, ByVal map As MapSettings)
            Dim strFileName As String = OutputFolder & "/errors.htm"
            ExportMapErrors(strFileName)
        End Sub

        ''' <summary>
        ''' Creates the parent directory of the given path, so callers pass a path ending in a
        ''' separator or a file name.
        ''' </summary>
        Public Shared Sub CheckCreate(ByVal strPath As String)
            strPath = Path.GetDirectoryName(strPath)
            If Directory.Exists(strPath) = False Then
                Directory.CreateDirectory(strPath)
            End If
        End Sub

        ''' <summary>
        ''' Packs the top-level files of inputFolder into one archive at level 9, adding a password
        ''' only when a non-empty one is given. Files whose path ends in ".zip" are left out. Each
        ''' entry name is the full path with inputFolder's length cut from the front, so "C:\out\"
        ''' and "C:\out\a.txt" give "a.txt", while "C:\out" gives "\a.txt". The result is True
        ''' whenever no exception is raised.
        ''' </summary>
        Public Function ZipFiles(ByVal inputFolder As String, ByVal OutputZipFilePath As String, ByVal sPass As String) As Boolean
            Dim strmZipOutputStream As ZipOutputStream
            Dim zipEntry As ZipEntry
            Dim sourceFile As FileStream

            'Create the Zip file in the OutputZipFilePath 
            strmZipOutputStream = New ZipOutputStream(File.Create(OutputZipFilePath))
            If sPass IsNot Nothing Then
                If sPass <> String.Empty Then
                    strmZipOutputStream.Password = sPass
                End If
            End If

            'Compression Level: 0-9 
            '0: no(Compression) 
            '9: maximum Compression 
            strmZipOutputStream.SetLevel(9)

            Dim diOutputFolder As DirectoryInfo = New DirectoryInfo(inputFolder)

            'File are converted to be exported 
            For Each sourceFileInfo As FileInfo In diOutputFolder.GetFiles
                Dim StrSourceFileFullLocation As String = sourceFileInfo.FullName

                If Not StrSourceFileFullLocation.EndsWith(".zip") Then
                    zipEntry = New ZipEntry(StrSourceFileFullLocation.Remove(0, inputFolder.Length))
                    zipEntry.DateTime = sourceFileInfo.LastWriteTime
                    strmZipOutputStream.PutNextEntry(zipEntry)

                    If Not StrSourceFileFullLocation.EndsWith("/") Then
                        sourceFile = File.OpenRead(StrSourceFileFullLocation)
                        ' VB array bounds are inclusive, so an upper bound of Length - 1 gives
                        ' exactly Length bytes, holding the whole file in memory.
                        Dim targetBytes(sourceFile.Length - 1) As Byte
                        sourceFile.Read(targetBytes, 0, targetBytes.Length)
                        strmZipOutputStream.Write(targetBytes, 0, targetBytes.Length)
                        sourceFile.Close()
                    End If
                End If
            Next

            strmZipOutputStream.Finish()
            strmZipOutputStream.Close()

            Return True
        End Function
        ''' <summary>
        ''' Builds sitemaps.zip from every other file in the folder. The archive file already exists
        ''' when GetFiles runs, so it is skipped by a case-insensitive name check. Entries are
        ''' stamped with the current time, not the files' own times.
        ''' </summary>
        Private Sub CreateZip(ByVal SourceFolder As String)
            ' Create a new ZipOutputStream
            Dim fsOut As FileStream = File.Create(SourceFolder & "/sitemaps.zip")
            Dim zipStream As New ZipOutputStream(fsOut)

            'Change to 4-gig zip file.
            zipStream.UseZip64 = UseZip64.Off

            Dim di As New DirectoryInfo(SourceFolder)
            For Each fi As FileInfo In di.GetFiles
                If fi.Name.ToLower <> "sitemaps.zip" Then
                    Dim newEntry As New ZipEntry(fi.Name)
                    newEntry.DateTime = DateTime.Now
                    zipStream.PutNextEntry(newEntry)

                    ' Zip the file in buffered chunks
                    ' the "using" will close the stream even if an exception occurs
                    Dim buffer As Byte() = New Byte(4095) {}
                    Using fsInput As FileStream = File.OpenRead(fi.FullName)
                        ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(fsInput, zipStream, buffer)
                    End Using
                    zipStream.CloseEntry()
                End If
            Next
            ' With ownership released, Close finishes the archive's central directory but leaves
            ' fsOut open; it is then closed explicitly.
            zipStream.IsStreamOwner = False
            zipStream.Close()
            fsOut.Close()
        End Sub
        ''' <summary>
        ''' Streams Source into a gzip file at Destination. size starts at 1 only to enter the loop;
        ''' the final Read returns 0, and writing 0 bytes adds nothing.
        ''' </summary>
        Private Sub GZip(ByVal Source As String, ByVal Destination As String)
            Dim fileToGzip As FileStream = File.OpenRead(Source)
            Dim strmFile As FileStream = File.Create(Destination)

            Dim strGZOut As GZipOutputStream = New GZipOutputStream(strmFile)
            Try
                ' VB bounds are inclusive, so this buffer holds 2049 bytes.
                Dim data(2048) As Byte
                Dim size As Integer = 1
                While (size > 0)
                    size = fileToGzip.Read(data, 0, data.Length)
                    strGZOut.Write(data, 0, size)
                End While
            Catch ex As Exception
                Throw
            Finally
                ' The gzip stream is closed first so its trailer is written before the underlying
                ' file handles are released.
                strGZOut.Close()
                fileToGzip.Close()
                strmFile.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Allows every crawler and points it at the XML sitemap. Domain is joined with
        ''' "/sitemap.xml", so a Domain without a trailing slash avoids a double slash.
        ''' </summary>
        Private Sub ExportMapRobots(ByVal filename As String)
            Dim strBuffer As New StringBuilder
            strBuffer.Append("User-agent: *" & vbCrLf)
            strBuffer.Append("Allow: /" & vbCrLf)
            strBuffer.Append("Allow: /sitemap.htm" & vbCrLf)
            strBuffer.Append("Sitemap: " & ms.Domain & "/sitemap.xml" & vbCrLf)
            WriteFile(filename, strBuffer.ToString)
        End Sub
        ''' <summary>
        ''' Lists, for each page flagged hasError, its children that report isError. The first row
        ''' of a group carries the parent cell with a rowspan equal to the group size. Example:
        ''' three error children give one five-cell row with rowspan=3, then two three-cell rows.
        ''' Only children resolved in populateMapObjects appear. With no errors, the table keeps
        ''' just its header row.
        ''' </summary>
        Private Sub ExportMapErrors(ByVal filename As String)
            Dim sformat1 As String = "<tr><td rowspan={0}>{1}</td><td>{2}</td><td>{3}</td><td>{4}</td></tr>"
            Dim sformat2 As String = "<tr><td>{0}</td><td>{1}</td><td>{2}</td></tr>"
            Dim strBuffer As New StringBuilder
            strBuffer.Append("<table>")
            strBuffer.Append("<tr><th>Parent page</th><th>Error url</th><th>Code</th><th>Error Message</th></tr>")
            Try
                Dim eq As List(Of mapWriterUrls) = (From url As mapWriterUrls In _AllUrls Where url.hasError Select url).ToList


                For Each ep As mapWriterUrls In eq
                    Dim q As List(Of core.Url.MapUrl) = (From url As core.Url.MapUrl In ep.children Where url.isError Select url).ToList
                    Dim cnt As Integer = q.Count
                    Dim First As Boolean = True
                    For Each e As core.Url.MapUrl In q
                        If First Then
                            strBuffer.Append(String.Format(sformat1, cnt, HtmlText(ep.PageUrl), HtmlText(e.PageUrl), e.StatusId.ToString, HtmlText(e.PageTitle)))
                            First = False
                        Else
                            strBuffer.Append(String.Format(sformat2, HtmlText(e.PageUrl), e.StatusId.ToString, HtmlText(e.PageTitle)))
                        End If
                    Next
                Next

                strBuffer.Append("</table>")
                strBuffer.Append("<!--" & strGuid & "-->")
                strBuffer.Append("<!--" & strComment & "-->")
                Dim s As String = LoadTemplate()
                s = SetItemvalue(s, "header", "Sitemap Error Report")
                s = SetItemvalue(s, "content", strBuffer.ToString)
                WriteFile(filename, s)

            Catch ex As Exception
                Throw
            End Try

        End Sub
        ''' <summary>
        ''' Produces nothing when logitems is Nothing. Each field goes through HtmlText, so
        ''' non-string values such as the timestamp are converted with the current culture before
        ''' encoding.
        ''' </summary>
        Private Sub ExportMapLog(ByVal logitems As IEnumerable(Of core.LogItem), ByVal filename As String)
            If logitems IsNot Nothing Then
                Dim sformat1 As String = "<tr><td>{0}</td><td>{1}</td><td>{2}</td><td>{3}</td></tr>"
                Dim strBuffer As New StringBuilder
                strBuffer.Append("<table>")
                strBuffer.Append("<tr><th>Time stamp</th><th>Url</th><th>Status</th><th>Message</th></tr>")
                Try
                    For Each l As core.LogItem In logitems
                        strBuffer.Append(String.Format(sformat1, HtmlText(l.occured), HtmlText(l.url), HtmlText(l.state), HtmlText(l.message)))
                    Next
                    strBuffer.Append("</table>")
                    strBuffer.Append("<!--" & strGuid & "-->")
                    strBuffer.Append("<!--" & strComment & "-->")
                    Dim s As String = LoadTemplate()
                    s = SetItemvalue(s, "header", "Sitemap Log Report")
                    s = SetItemvalue(s, "content", strBuffer.ToString)
                    WriteFile(filename, s)

                Catch ex As Exception
                    Throw
                End Try
            End If
        End Sub
        ''' <summary>
        ''' One absolute URL per line, separated by CRLF, in the same order as _AllUrls.
        ''' </summary>
        Private Sub ExportMapTxt(ByVal filename As String)
            Dim strBuffer As New StringBuilder
            Try

                For Each u As core.Url.MapUrl In _AllUrls
                    Dim StrUrl As String = ms.Domain & u.PageUrl
                    strBuffer.Append(StrUrl & vbCrLf)
                Next
                WriteFile(filename, strBuffer.ToString)
            Catch ex As Exception
                Throw ex
            End Try

        End Sub
        ''' <summary>
        ''' Writes a flat list with one link per kept page. The link text is the page title, or the
        ''' relative PageUrl when the title is empty.
        ''' </summary>
        Private Sub ExportMapHtml(ByVal filename As String)
            sb = New StringBuilder
            Dim format1 As String = "<li><a href=""{0}""><span class=""title"">{1}</span></a></li>" & vbCrLf
            Dim format99 As String = "</ul>"

            Try
                sb.Append("<ul>")
                For Each u As core.Url.MapUrl In _AllUrls
                    'Get Url
                    Dim appurl As String = ms.Domain & u.PageUrl
                    'Get title

                    Dim title As String = ""
                    If Not String.IsNullOrEmpty(u.PageTitle) Then
                        title = u.PageTitle
                    Else
                        title = u.PageUrl
                    End If
                    sb.Append(String.Format(format1, HtmlText(appurl), HtmlText(title)))
                Next


                sb.Append(format99) 'Close List
                sb.Append("<!--" & strGuid & "-->")
                sb.Append("<!--" & strComment & "-->")
                Dim s As String = LoadTemplate()
                s = SetItemvalue(s, "header", "HTML Sitemap")
                s = SetItemvalue(s, "content", sb.ToString)
                WriteFile(filename, s)

            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Recursively builds nested lists from the children of each written page. Only non-error
        ''' HTML pages qualify. At depth 0, pages are written even if already listed; deeper down,
        ''' only on first sight. This stops cycles: if A links to B and B links back to A, A is
        ''' written at depth 0 and B at 1, and A is skipped below B. Recursion continues only into
        ''' pages found in _AllUrls. Every call appends "&lt;ul&gt;…&lt;/ul&gt;", so a page whose
        ''' children all fail the test still gets an empty list.
        ''' </summary>
        Private Sub WriteChildHtml2(ByVal urls As IEnumerable(Of core.Url.MapUrl), ByVal depth As Integer)
            Dim format1 As String = "<li><a href=""{0}""><span class=""title"">{1}</span></a>" & vbCrLf
            sb.Append("<ul>")
            For Each u As core.Url.MapUrl In urls
                If (u.UrlTypeId = core.Url.UrlTypeId.html And Not u.isError) AndAlso (depth < 1 Or Not htmlDone.Contains(u.UrlId)) Then
                    htmlDone.Add(u.UrlId)
                    'Get Url
                    Dim appurl As String = ms.Domain & u.PageUrl
                    'Get title
                    Dim title As String = ""
                    If Not String.IsNullOrEmpty(u.PageTitle) Then
                        title = u.PageTitle
                    Else
                        title = u.PageUrl
                    End If
                    sb.Append(String.Format(format1, HtmlText(appurl), HtmlText(title)))
                    ' Linear search through _AllUrls for each written page, to reach that page's
                    ' resolved children.
                    Dim muls As mapWriterUrls = _AllUrls.Find(Function(p) p.UrlId = u.UrlId)
                    If muls IsNot Nothing Then
                        WriteChildHtml2(muls.children, depth + 1)
                    End If
                    sb.Append("</li>")
                End If

            Next
            sb.Append("</ul>")
        End Sub

        ''' <summary>
        ''' Builds the tree from the first entry of _AllUrls, whose position follows the input
        ''' dictionary's enumeration order. An empty list makes the index throw
        ''' ArgumentOutOfRangeException before the Try.
        ''' </summary>
        Private Sub ExportMapHtml2(ByVal filename As String)
            sb = New StringBuilder
            Dim urls As New List(Of core.Url.MapUrl)
            urls.Add(_AllUrls(0))

            Try
                WriteChildHtml2(urls, 0)
                sb.Append("<!--" & strGuid & "-->")
                sb.Append("<!--" & strComment & "-->")
                Dim s As String = LoadTemplate()
                s = SetItemvalue(s, "header", "HTML Sitemap")
                s = SetItemvalue(s, "content", sb.ToString)
                WriteFile(filename, s)

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes a sitemaps.org urlset, using a UTF-8 encoding created without a byte-order mark.
        ''' The image namespace is declared only when images are included, matching the image
        ''' elements written further down.
        ''' </summary>
        Private Sub ExportMapGoogle(ByVal filename As String)
            Dim writer As New XmlTextWriter(filename, New System.Text.UTF8Encoding)
            Try

                writer.Formatting = Formatting.Indented
                writer.WriteStartDocument()
                writer.WriteComment(strComment)
                writer.WriteStartElement("urlset")

                writer.WriteAttributeString("xmlns", "http://www.sitemaps.org/schemas/sitemap/0.9")
                writer.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                writer.WriteAttributeString("xsi:schemaLocation", "http://www.sitemaps.org/schemas/sitemap/0.9 http://www.sitemaps.org/schemas/sitemap/0.9/sitemap.xsd")
                If ms.ImagesInclude <> EnumImagesInclude.None Then
                    writer.WriteAttributeString("xmlns:image", "http://www.google.com/schemas/sitemap-image/1.1")
                End If
                For Each u As mapWriterUrls In _AllUrls
                    Dim StrUrl As String = ms.Domain & u.PageUrl

                    writer.WriteStartElement("url")
                    writer.WriteElementString("loc", StrUrl)

                    ' LastMod gives every URL the same configured date; ModifiedDate parses the
                    ' page's own date with the current culture and leaves lastmod out when it is
                    ' empty; TodylsDdate stamps the current date; NoDate writes nothing.
                    Select Case ms.ModifiedDateType
                        Case EnumModifiedDate.LastMod
                            writer.WriteElementString("lastmod", ms.ModifiedDate.ToString("yyyy-MM-dd"))
                        Case EnumModifiedDate.ModifiedDate
                            If Not String.IsNullOrEmpty(u.DateModified) Then
                                writer.WriteElementString("lastmod", Convert.ToDateTime(u.DateModified).ToString("yyyy-MM-dd"))
                            End If
                        Case EnumModifiedDate.TodylsDdate
                            writer.WriteElementString("lastmod", DateTime.Now.ToString("yyyy-MM-dd"))
                        Case EnumModifiedDate.NoDate
                        Case Else
                    End Select

                    Dim sPageTag As String = u.Frequency.ToLower
                    Dim sSitemapTag As String = ms.Frequency.ToLower

                    ' A page value of "default" falls back to the sitemap value unless that is
                    ' "not set" or empty. "not set" or empty on the page omits the tag, and
                    ' anything else is written lowercased. Example: page "Default" with sitemap
                    ' "Weekly" gives "weekly".
                    Select Case sPageTag
                        Case "default"
                            If sSitemapTag <> "not set" And sSitemapTag <> "" Then
                                writer.WriteElementString("changefreq", sSitemapTag)
                            End If
                        Case "not set", ""
                        Case Else
                            writer.WriteElementString("changefreq", sPageTag)
                    End Select

                    sPageTag = u.Priority.ToLower
                    sSitemapTag = ms.Priority.ToLower
                    ' Follows the same fallback as changefreq, but writes the original text of
                    ' ms.Priority or u.Priority rather than the lowercased copy used for the
                    ' comparison.
                    Select Case sPageTag
                        Case "default"
                            If sSitemapTag <> "not set" And sSitemapTag <> "" Then
                                writer.WriteElementString("priority", ms.Priority)
                            End If
                        Case "not set", ""
                        Case Else
                            writer.WriteElementString("priority", u.Priority)
                    End Select
                    ' Image entries come only from the page's resolved children of type Image.
                    ' Title, caption and geo location are written only when non-empty, and the
                    ' licence falls back to ms.LicenseFile.
                    If ms.ImagesInclude <> EnumImagesInclude.None Then
                        Dim q As List(Of core.Url.MapUrl) = (From mu As core.Url.MapUrl In u.children Where mu.UrlTypeId = core.Url.UrlTypeId.Image Select mu).ToList
                        For Each ui As core.Url.MapUrl In q
                            writer.WriteStartElement("image:image")
                            writer.WriteElementString("image:loc", ms.Domain & ui.PageUrl)
                            Dim s As String
                            s = ui.PageTitle
                            If Not String.IsNullOrEmpty(s) Then
                                writer.WriteElementString("image:title", s)
                            End If
                            s = ui.PageDescription
                            If Not String.IsNullOrEmpty(s) Then
                                writer.WriteElementString("image:caption", s)
                            End If
                            s = ui.GeoLocation
                            If Not String.IsNullOrEmpty(s) Then
                                writer.WriteElementString("image:geo_location", s)
                            End If
                            s = ui.License
                            If String.IsNullOrEmpty(s) Then
                                s = ms.LicenseFile
                            End If
                            If Not String.IsNullOrEmpty(s) Then
                                writer.WriteElementString("image:license", s)
                            End If
                            writer.WriteEndElement()
                        Next
                    End If
                    writer.WriteEndElement()
                Next

                writer.WriteEndElement()   'end urlset
                ' These comments follow the root's end element, which XML allows after the
                ' document element.
                writer.WriteComment(strGuid)
                writer.WriteComment(strComment)
                writer.WriteEndDocument()  'end document
                writer.Flush()

            Catch ex As Exception
                Throw
            Finally
                writer.Close()
            End Try


        End Sub
        ''' <summary>
        ''' Writes an RSS 2.0 channel with one item per kept page, using the same URL for guid and
        ''' link. Only spaces are escaped, as %20. The strFile parameter is reused for each item's
        ''' URL after the writer has already opened the file.
        ''' </summary>
        Private Sub ExportMapRss(ByVal strFile As String)
            Dim writer As New XmlTextWriter(strFile, New System.Text.UTF8Encoding)

            Try
                writer.Formatting = Formatting.Indented
                writer.WriteStartDocument()
                writer.WriteComment(strComment)
                writer.WriteStartElement("rss")
                writer.WriteAttributeString("version", "2.0")
                writer.WriteStartElement("channel")
                writer.WriteElementString("title", ms.Title)
                writer.WriteElementString("link", ms.StartUrl)
                writer.WriteElementString("description", ms.Description)

                For Each u As core.Url.MapUrl In _AllUrls
                    strFile = ms.Domain & u.PageUrl
                    strFile = strFile.Replace(" ", "%20")
                    writer.WriteStartElement("item")
                    writer.WriteElementString("guid", strFile)
                    writer.WriteElementString("title", u.PageTitle)
                    writer.WriteElementString("link", strFile)
                    writer.WriteElementString("description", u.PageDescription)
                    If Not String.IsNullOrEmpty(u.DateModified) Then
                        ' The date is converted to UTC; the uppercase Z is not a format specifier
                        ' and is copied as a literal marker, and the invariant culture keeps day
                        ' and month names in English.
                        writer.WriteElementString("pubDate", Convert.ToDateTime(u.DateModified).ToUniversalTime().ToString("ddd, dd MMM yyyy HH:mm:ss Z", Globalization.CultureInfo.InvariantCulture))
                    End If
                    writer.WriteEndElement()
                Next

                writer.WriteEndElement()       'end channel
                writer.WriteEndElement()       'End rss
                writer.WriteComment(strGuid)
                writer.WriteComment(strComment)
                writer.WriteEndDocument()  'end document
                writer.Flush()

            Catch ex As Exception
                Throw
            Finally
                writer.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Convert.ToString turns Nothing into an empty string, so null fields become empty text
        ''' before HTML encoding.
        ''' </summary>
        Private Shared Function HtmlText(ByVal value As Object) As String
            Return WebUtility.HtmlEncode(Convert.ToString(value))
        End Function

        ''' <summary>
        ''' The placeholder name is used as regex pattern text without escaping; callers here pass
        ''' only plain words.
        ''' </summary>
        Private Function SetItemvalue(ByVal HTML As String, ByVal PropertyName As String, ByVal PropertyValue As String) As String
            ' Every "<name>" is replaced, case-insensitively. "$" in the value is doubled so the
            ' regex replacement writes it as given.
            Dim reg As New Regex("<" & PropertyName & ">", RegexOptions.IgnoreCase)
            Return reg.Replace(HTML, PropertyValue.Replace("$", "$$"))
        End Function

        ''' <summary>
        ''' Always reads sitemap.htm from templatePath. Any failure while opening or reading is
        ''' replaced by a generic exception carrying its own message.
        ''' </summary>
        Private Function LoadTemplate() As String
            Dim templateName As String = "sitemap"
            Dim s As String = templatePath & "\" & templateName & ".htm"
            Dim strReader As StreamReader
            Dim templateHTML As String
            Try
                'Load the template
                strReader = File.OpenText(s)
                templateHTML = strReader.ReadToEnd
                strReader.Close()
            Catch ex As Exception
                Throw New Exception("Could not locate template file")
            End Try
            Return templateHTML

        End Function

        ''' <summary>
        ''' Replaces any existing file, writing UTF-8 without a byte-order mark; the target folder
        ''' must already exist.
        ''' </summary>
        Public Shared Sub WriteFile(ByVal FileName As String, ByVal Content As String)
            File.WriteAllText(FileName, Content)
        End Sub
    End Class

End Namespace
