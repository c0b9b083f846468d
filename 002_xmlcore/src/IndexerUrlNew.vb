' Crawls one page for a sitemap spider: it downloads the page, sorts the HTTP status, and for a
' 200 or 206 parses the HTML to collect child links, image entries, title, description, author and
' modified date, writing a timestamped log throughout. ProcessUrl is the entry point and must run
' first, because it stores the Map settings that every other method reads, fixes PageUrl and
' PageUrlAbsolute, then calls DownloadAsync and dispatches on StatusId. ProcessUrlResponseAsync
' then runs the HTML steps in a fixed order: meta refresh, canonical, robots, date, metadata,
' links, images. Canonical and robots handling set isNoIndex and isNoFollow, and these flags
' decide which later steps run. Results accumulate in ChildUrls, Images and log, which are locked
' when written because ExtractImages adds to them from parallel threads.
Imports System.Web
Imports HtmlAgilityPack

Public Class IndexerUrlNew
    Inherits Url.MapUrl

    Public Enum LoadingStatus
        Pending = 0
        Downloading = 1
        Loaded = 2
    End Enum

    ''' <summary>
    ''' Crawl settings from ProcessUrl; nothing else sets them, so every parsing method depends on
    ''' ProcessUrl having run first.
    ''' </summary>
    Private Map As Maps.UrlSettings
    ''' <summary>
    ''' Image entries built by ExtractImages, filled from several threads at once, so the order of
    ''' entries can differ between runs.
    ''' </summary>
    Private _Images As List(Of Url.MapUrl) = New List(Of Url.MapUrl)
    ''' <summary>
    ''' Copied from ProcessUrl; when True, addChildUrl and ParseChildUrls stop adding child URLs.
    ''' </summary>
    Private _indexerFull As Boolean

    ''' <summary>
    ''' True when the start URL and this page's absolute URL are equal, ignoring case and trailing
    ''' slashes. It lets ProcessRedirect accept an off-domain redirect and move Map.StartUrl to it.
    ''' </summary>
    Public Property isHomePage As Boolean


    'new
    Public Property isText As Boolean = False
    ''' <summary>
    ''' Set when the server answers 403 or when javascriptCheck finds wording that asks for
    ''' JavaScript; Message then holds "403" or "javaScript".
    ''' </summary>
    Public isBlocked As Boolean = False


    '---------------------------------------------------------------------------------------

    Private _Message As String = ""

    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    Public Function getHTML() As String
        Return Html
    End Function

    ''' <summary>
    ''' Uses reflection to build a plain MapUrl. Every writable public instance property declared on
    ''' MapUrl is read from this object and written to the copy; GetValue works on Me because this
    ''' class inherits MapUrl. Members that only this class declares are not carried over, such as
    ''' ChildUrls, Images and log.
    ''' </summary>
    Public Function getUrl() As Url.MapUrl
        Dim newUrlMap As Url.MapUrl = New Url.MapUrl

        Dim x As Reflection.PropertyInfo() = newUrlMap.[GetType]().GetProperties(Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.[Public])


        For Each prop As Reflection.PropertyInfo In x
            If prop.CanWrite Then
                Dim val As Object = prop.GetValue(Me, Nothing)
                prop.SetValue(newUrlMap, val, Reflection.BindingFlags.[Default], Nothing, Nothing, Nothing)
            End If
        Next

        Return newUrlMap
    End Function


    Public Property PageUrlAbsolute() As String
        Get
            Return _PageUrlAbsolute
        End Get
        Set(value As String)
            _PageUrlAbsolute = value
        End Set
    End Property

    ''' <summary>
    ''' Child URLs waiting to be spidered. addChildUrl takes a lock on this list and keeps each
    ''' string only once, with a case-sensitive comparison.
    ''' </summary>
    Public Property ChildUrls() As List(Of String) = New List(Of String)
    Public ReadOnly Property Images() As List(Of Url.MapUrl)
        Get
            Return _Images
        End Get
    End Property

    Private _log As New List(Of LogItem)
    ''' <summary>
    ''' Per-page event list filled by LogEvent. Callers should lock it if they read it while image
    ''' extraction is still running.
    ''' </summary>
    Public ReadOnly Property log() As List(Of LogItem)
        Get
            Return _log
        End Get
    End Property

    ''' <summary>
    ''' Raw page body. The setter raises isNewHtml, which makes the HtmlDocument property parse the
    ''' body when it is next read.
    ''' </summary>
    Private Property Html() As String
        Get
            Return _Html
        End Get
        Set(value As String)
            _Html = value
            isNewHtml = True
        End Set
    End Property


    Public Property isRedirect As Boolean = False
    Public Property isNoIndex As Boolean = False
    Public Property isNoFollow As Boolean = False

    ''' <summary>
    ''' Set twice: DownloadAsync stores the server's redirect target, and ProcessRedirect replaces
    ''' it with the Map.Domain-prefixed form once the redirect is accepted.
    ''' </summary>
    Public Property RedirectUrl As String

    ''' <summary>
    ''' Copied from the download response; ProcessUrlResponseAsync checks it against 290 and 150 to
    ''' log size warnings.
    ''' </summary>
    Public Property pageSize As Long = 0

    '------------------------------------------------

    Private isNewHtml As Boolean = False
    Private _HtmlNode As HtmlNode
    Private _Html As String
    Private _PageUrlAbsolute As String

    ''' <summary>
    ''' Parsed from _Html after Html has been assigned, and Nothing before that, so this must only
    ''' be read once DownloadAsync has run. A parse failure gives an empty document node, so the
    ''' XPath queries below find nothing instead of throwing.
    ''' </summary>
    Private ReadOnly Property HtmlDocument() As HtmlNode
        Get
            If isNewHtml = True Then

                Dim doc As HtmlAgilityPack.HtmlDocument = New HtmlAgilityPack.HtmlDocument()

                Try
                    doc.LoadHtml(_Html)
                    _HtmlNode = doc.DocumentNode
                Catch ex As Exception
                    doc.LoadHtml("")
                    _HtmlNode = doc.DocumentNode
                End Try

            End If

            Return _HtmlNode
        End Get
    End Property


    '------------------------------------------------------------------------ Properties end

    Public Sub LogEvent(url As String, ByVal state As logItemState, ByVal message As String)

        ' Builds one entry with a sortable local timestamp (two-digit year, month, day, then time
        ' down to milliseconds) and appends it under a lock. The lock is needed because the
        ' Parallel.ForEach in ExtractImages calls LogEvent from worker threads.
        Dim log As LogItem = New LogItem()
        log.url = url
        log.state = state
        log.message = message
        log.occured = DateTime.Now.ToString("yy MM dd HH:mm:ss:fff")

        SyncLock _log
            _log.Add(log)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Handles a 3xx response. A same-domain target is resolved against the page URL, and the
    ''' redirect is dropped if it resolves back to PageUrl, ignoring case. An off-domain target is
    ''' accepted only for the home page; Map.StartUrl is then rebuilt from scheme, host, path and
    ''' query, with the port added only when it is neither 80 nor 443. Each accepted target is
    ''' formatted against Map.Domain and prefixed with it before being stored in RedirectUrl.
    ''' ProcessUrl ignores the returned value.
    ''' </summary>
    Private Function ProcessRedirect(NewUrl As String) As Boolean

        LogEvent(PageUrl, logItemState.warning, "Connection : Redirected " & StatusId)

        isRedirect = True

        'is it in this domain
        If Helpers.isDomain(Map.StartUrl, NewUrl) = True Then
            Dim NewMapUrl As String = Helpers.FormatUrl(NewUrl, PageUrlAbsolute)

            If NewMapUrl.ToLower = PageUrl.ToLower Then
                LogEvent(PageUrl, logItemState.information, "Redirect was the same as the original url")
                Return False
            End If

        Else

            'ok so is the a domain change from www or a real external links
            If isHomePage Then

                Dim XUrl As New Uri(NewUrl)
                Dim path As String = XUrl.PathAndQuery
                Dim newsettingsurl As String = String.Format("{0}://{1}", XUrl.Scheme, XUrl.Host)

                If XUrl.Port <> 80 And XUrl.Port <> 443 Then
                    newsettingsurl = newsettingsurl & ":" & XUrl.Port.ToString
                End If

                newsettingsurl = newsettingsurl & path
                Map.StartUrl = newsettingsurl

            Else
                LogEvent(PageUrl, logItemState.warning, "Redirect was in an external domain.")
                Return False
            End If

        End If

        NewUrl = Helpers.FormatUrl(NewUrl, Map.Domain)
        NewUrl = Map.Domain & NewUrl

        RedirectUrl = NewUrl

        LogEvent(PageUrl, logItemState.warning, "Redirect : " & NewUrl)
        Return True

    End Function


    ''' <summary>
    ''' Walks every canonical link and overwrites the result each time, so the last one's href wins.
    ''' It returns an empty string when there is none or the href is missing.
    ''' </summary>
    Private Function GetCanonicalUrl() As String
        Dim CanonicalUrl As String = ""
        Dim canonicals As HtmlNodeCollection = HtmlDocument.SelectNodes("//link[@rel='canonical']")

        If canonicals IsNot Nothing Then

            For Each node As HtmlNode In canonicals
                CanonicalUrl = ReadAttributeValue("href", node)
            Next
        End If

        Return CanonicalUrl
    End Function

    ''' <summary>
    ''' Compares the canonical URL with this page's absolute URL, ignoring case. Only when
    ''' obeyCanonicalUrl is set and the canonical is on the same host but differs is there an
    ''' effect. In that case the canonical URL goes straight into ChildUrls, without the filters in
    ''' ProcessNewChildUrl, and both flags are raised. ProcessUrlResponseAsync then returns after
    ''' processRobots, so no metadata, links or images are taken from this page. Every other outcome
    ''' only writes a log entry.
    ''' </summary>
    Private Sub processCanonicalUrl()

        Dim strCanonicalUrl As String = GetCanonicalUrl()

        If String.IsNullOrEmpty(strCanonicalUrl) Then
            LogEvent(PageUrl, logItemState.warning, "Canonical url was not found.")
            Return
        End If

        'get url
        If Map.obeyCanonicalUrl = True Then

            'is it the same domain?
            If Helpers.isOnPageHost(Me.PageUrlAbsolute, strCanonicalUrl) = True Then
                'canonicals match good
                If Me.PageUrlAbsolute.ToLower = strCanonicalUrl.ToLower Then
                    LogEvent(PageUrl, logItemState.information, "Canonical url matched: " & strCanonicalUrl)
                    Return
                End If

                'canonical in this domain does not match pageurl
                LogEvent(PageUrl, logItemState.warning, "Canonical url did not match. Page ignored and replaced with " & strCanonicalUrl)

                'add childurl
                addChildUrl(strCanonicalUrl)
                ' Raising these flags here makes ProcessUrlResponseAsync skip metadata, child
                ' links and images for this page, since the canonical target will be crawled in
                ' its place.
                isNoFollow = True 'as we have added a child
                isNoIndex = True 'parsing of content must stop

                Return
            End If

            'external 
            LogEvent(PageUrl, logItemState.warning, "Canonical url was external and ignored: " & strCanonicalUrl)
            Return

        End If

        'canonicals not to be followed

        'is it the same domain?
        If Helpers.isOnPageHost(Me.PageUrlAbsolute, strCanonicalUrl) = True Then
            'canonicals match good
            If Me.PageUrlAbsolute.ToLower = strCanonicalUrl.ToLower Then
                LogEvent(PageUrl, logItemState.information, "Canonical url matched: " & strCanonicalUrl)
                Return
            End If

            'canonical in this domain does not match pageurl
            LogEvent(PageUrl, logItemState.warning, "Canonical url did not match requested page: " & strCanonicalUrl)
            Return

        End If

        'external 
        LogEvent(PageUrl, logItemState.warning, "Canonical url was external and ignored: " & strCanonicalUrl)
        Return

    End Sub

    ''' <summary>
    ''' Turns the page's robots meta value into the two flags, but only when obeyRobotsMeta is set;
    ''' otherwise it only logs. It only ever sets the flags to True, so a flag already raised by
    ''' processCanonicalUrl stays raised.
    ''' </summary>
    Private Sub processRobots()

        Dim NoFollowStatus As EnumRobotsStatus = EnumRobotsStatus.Process

        NoFollowStatus = ExtractNoFollowMetaTag()

        If NoFollowStatus = EnumRobotsStatus.NoFollow Or NoFollowStatus = EnumRobotsStatus.NoFollowNoIndex Then

            If Map.obeyRobotsMeta Then
                LogEvent(PageUrl, logItemState.information, "Meta 'robots' tag 'nofollow', child urls excluded.")
                isNoFollow = True
            Else
                LogEvent(PageUrl, logItemState.warning, "Meta 'robots' tag 'nofollow', but sitemap spider was set to ignore.")

            End If

        End If

        If NoFollowStatus = EnumRobotsStatus.NoIndex Or NoFollowStatus = EnumRobotsStatus.NoFollowNoIndex Then

            If Map.obeyRobotsMeta Then
                isNoIndex = True
                LogEvent(PageUrl, logItemState.information, "Meta 'robots' tag 'noindex', this page excluded.")
                Return

            Else
                LogEvent(PageUrl, logItemState.warning, "Meta 'robots' tag 'nofollow', but sitemap spider was set to ignore.")
            End If

        End If


    End Sub

    ''' <summary>
    ''' Replaces DateModified, which holds the server's value from DownloadAsync, with the value
    ''' chosen by Map.ModifiedDateType.
    ''' </summary>
    Sub processModifiedDate()

        ' get server modified date time
        DateModified = GetModifiedDate(DateModified, Map.ModifiedDateType)

        LogEvent(PageUrl, logItemState.information, "Server modified date : " & DateModified)

    End Sub

    ''' <summary>
    ''' Extracts images unless images are turned off in the settings. Any exception during
    ''' extraction is caught and logged, so a bad image never stops the page from being processed.
    ''' </summary>
    Private Sub processImages()

        Try
            If Map.ImagesInclude <> Maps.EnumImagesInclude.DoNotIndex Then

                ExtractImages()
                LogEvent(PageUrl, logItemState.success, "Image urls located : " & Images.Count)

            End If

        Catch ex As Exception
            LogEvent(PageUrl, logItemState.error, "Error parsing images")
        End Try

    End Sub


    ''' <summary>
    ''' Read the last modified http response date or custom input date from pages
    ''' </summary>
    ''' <param name="ResponseDate"></param>
    ''' <param name="ModifiedDateType"></param>
    ''' <returns></returns>
    Private Function GetModifiedDate(ResponseDate As String, ModifiedDateType As Maps.EnumModifiedDate) As String

        Dim strModified As String = ""

        Select Case ModifiedDateType

            Case Maps.EnumModifiedDate.CustomDate
                'custom
                strModified = Map.ModifiedDate.ToString()

            Case Maps.EnumModifiedDate.NoDate
                strModified = ""

            Case Maps.EnumModifiedDate.ServerDate
                'From file location
                Dim modDate As DateTime
                If Date.TryParse(ResponseDate, modDate) Then
                    strModified = modDate.ToString
                Else
                    strModified = ""

                End If

            Case Maps.EnumModifiedDate.TodaysDate
                'today
                strModified = DateTime.Now.ToString()

        End Select

        Return strModified

    End Function

    ''' <summary>
    ''' Convert to enum for readability
    ''' </summary>
    ''' <param name="val"></param>
    ''' <returns></returns>
    Private Function GetRobotsValue(val As String) As EnumRobotsStatus

        If String.IsNullOrEmpty(val) Then
            Return EnumRobotsStatus.Process
        End If

        Dim hasNoFollow As Boolean = val.Contains("nofollow")
        Dim hasNoIndex As Boolean = val.Contains("noindex")

        If hasNoFollow And hasNoIndex Then Return EnumRobotsStatus.NoFollowNoIndex
        If hasNoFollow And hasNoIndex = False Then Return EnumRobotsStatus.NoFollow
        If hasNoFollow = False And hasNoIndex = True Then Return EnumRobotsStatus.NoIndex

        Return EnumRobotsStatus.Process

    End Function

    ''' <summary>
    ''' Called only when a page produced no child URLs. It searches the lowercased body for four
    ''' phrases and, on any match, marks the page as blocked with the "javaScript" message.
    ''' </summary>
    Sub javascriptCheck()

        Dim htmlcheck As String = Html.ToLower()

        'req javascript / javascript required / enable javascript / javascript enabled
        If htmlcheck.Contains("requires javascript") Or htmlcheck.Contains("javascript required") Or htmlcheck.Contains("enable javascript") Or htmlcheck.Contains("javascript enabled") Then
            isBlocked = True
            Message = "javaScript"
            LogEvent(PageUrl, logItemState.[error], "Your website may require javascript or is blocking our spider.")
            LogEvent(PageUrl, logItemState.information, "Your server might be using the 'testcookie nginx module'")

        End If
    End Sub


    ''' <summary>
    ''' Central way into ChildUrls for links, meta refresh targets and canonical URLs. Once the
    ''' indexer is full it returns without adding anything. Duplicate detection is an exact string
    ''' match made under the list lock.
    ''' </summary>
    Private Sub addChildUrl(url As String)

        'a short circuit to stop more urls being added
        If _indexerFull Then Return

        SyncLock ChildUrls

            If ChildUrls.Contains(url) = False Then
                ChildUrls.Add(url)
                LogEvent(PageUrl, logItemState.success, "Url for spidering: " & url)
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Collects links from anchors, and from area, frame and iframe tags when the settings allow.
    ''' The count logged afterwards includes any meta refresh URL added earlier. A count of zero
    ''' triggers javascriptCheck, since a page without links often means a JavaScript-only or
    ''' blocking response.
    ''' </summary>
    Private Sub ParseChildUrls()

        If _indexerFull Then
            LogEvent(PageUrl, logItemState.warning, "Max pages reach child pages ignored")
            Return
        End If

        Dim ChildCount As Long

        Try
            'All links     (excludes anchor links and href='#'
            ExtractUrls("a", "href")

            'is in imagemap link
            If Map.IndexImageMap Then
                ExtractUrls("area", "href")
            End If

            'is a frameset
            If Map.IndexFrameset Then
                ExtractUrls("frame", "src")
            End If

            'is iframe
            If Map.IndexIframe Then
                ExtractUrls("iframe", "src")
            End If

        Catch ex As Exception
            Throw ex
        End Try

        ChildCount = ChildUrls.Count

        If ChildCount = 0 Then
            LogEvent(PageUrl, logItemState.warning, "Pages found : " & ChildCount)
            javascriptCheck()
        Else
            LogEvent(PageUrl, logItemState.information, "Pages found : " & ChildCount)
        End If


    End Sub

    ''' <summary>
    ''' Keeps or trims the query string. With FollowQueryString off, everything from the first "?"
    ''' is dropped. Otherwise parameters whose lowercased name is in the comma list are removed, and
    ''' the "?" is dropped if none are left. For example, "/p?a=1&amp;UTM=2&amp;b=3" with ignore
    ''' list "utm, x" gives "/p?a=1&amp;b=3". Only the text between the first and second "?" is kept
    ''' as the query.
    ''' </summary>
    Private Function ProcessQueryString(Url As String, FollowQueryString As Boolean, IgnoreParameters As String) As String

        Dim querysplit As String() = Url.Split("?")

        If FollowQueryString = False Then

            url = querysplit(0)

            Return Url

        End If

        If querysplit.GetUpperBound(0) > 0 Then

            Dim items As String() = querysplit(1).Split("&")

            Dim newqs As String = ""

            ' Spaces are removed and the list is lowercased so that "UTM, x" matches names in any
            ' case. Values are left unchanged and only the part before "=" is compared.
            Dim ignoreList As String = IgnoreParameters.ToLower
            ignoreList = ignoreList.Replace(" ", "")

            Dim newList As List(Of String) = New List(Of String)(ignoreList.Split(","))

            For Each item As String In items

                Dim itemkv As String() = item.Split("=")

                If newList.Contains(itemkv(0).ToLower()) Then Continue For

                If newqs.Length > 0 Then
                    newqs &= "&"
                End If

                newqs &= item

            Next

            If newqs.Length > 0 Then
                url = querysplit(0) & "?" & newqs
            Else
                url = querysplit(0)
            End If

        End If

        Return Url


    End Function

    ''' <summary>
    ''' Decides by the text after the last "." in the part before "?", lowercased. For example,
    ''' "/a/file.PDF?x=1" with the list ".pdf, .html" yields the extension "pdf", which is in the
    ''' list, so the URL is included. When IncludeAllExtensions is set the list is not used, and the
    ''' only exclusion is a final segment found inside the literal image-type string.
    ''' </summary>
    Private Function isUrlIncluded(Url As String, IncludeAllExtensions As Boolean, ExtensionsList As String, IncludeExtensionLess As Boolean) As Boolean

        Dim ext As String = ExtensionsList.ToLower()
        ext = ext.Replace(" ", "")
        ext = ext.Replace(".", "")

        Dim newList As List(Of String) = New List(Of String)(ext.Split(","))

        Url = Url.ToLower()
        Dim querysplit As String() = Url.Split("?")

        'get extension

        Dim checkUrl As String() = querysplit(0).Split(".")


        Dim checkindex As Integer = checkUrl.GetUpperBound(0)
        If IncludeAllExtensions Then
            If ".gif .jpg. jpeg .png .bmp".Contains(checkUrl(checkindex)) Then
                'ignore as probably an image ext
                Return False
            End If

            Return True
        End If

        'has no extension
        If checkindex = 0 And IncludeExtensionLess Then
            Return True
        End If

        'has extension
        If newList.Contains(checkUrl(checkindex)) Then

            Return True

        End If

        'no extension in approved list 
        Return False
    End Function

    ''' <summary>
    ''' Returns the named attribute's value, or an empty string when the node lacks it, so callers
    ''' can test with IsNullOrEmpty instead of checking for Nothing.
    ''' </summary>
    Private Function ReadAttributeValue(attributeName As String, node As HtmlNode) As String

        Dim attr As HtmlAttribute = node.Attributes(attributeName)

        If attr IsNot Nothing Then
            Return attr.Value
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Looks only at the first node of the collection; a null or empty collection returns False
    ''' with value set to an empty string.
    ''' </summary>
    Private Function ReadAttributeValue(nodes As HtmlNodeCollection, attributeName As String, ByRef value As String) As Boolean

        value = ""

        If nodes Is Nothing Then
            Return False
        End If

        If nodes.Count > 0 Then
            Return ReadAttributeValue(nodes(0), attributeName, value)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Sets value from the node's content attribute and returns True. A missing node or attribute
    ''' leaves value empty and returns False.
    ''' </summary>
    Private Function ReadAttributeValue(node As HtmlNode, attributeName As String, ByRef value As String) As Boolean

        value = ""

        If node Is Nothing Then
            Return False
        End If


        Dim attr As HtmlAttribute = node.Attributes("content")

        If attr Is Nothing Then
            Return False
        End If

        value = attr.Value

        Return True

    End Function

    ''' <summary>
    ''' Splits on every "=", so a value with exactly one "=", such as "0; url=/next", gives "/next".
    ''' A value with no "=", or with an "=" inside the URL's query, gives an empty string, and
    ''' isValidUrl then rejects it. Any spaces after "=" are kept.
    ''' </summary>
    Private Function parseRefresh(value As String) As String

        ' content = 0; url=<address>

        Dim src As String() = value.Split("=")

        If src.GetUpperBound(0) = 1 Then
            Return src(1)
        Else
            Return ""
        End If


    End Function

    Private Sub ExtractMetaRefreshUrl()

        Dim content As String = ""
        ' translate lowercases the letters of "REFRESH" so that http-equiv matches in any case.
        ' Only the first matching tag is read, through the collection overload.
        Dim node As HtmlNodeCollection = HtmlDocument.SelectNodes("//meta[contains(translate(@http-equiv, 'REFSH', 'refsh'), 'refresh')]")


        'only return true if UrlOut is not null. meta tags with not contains should have been excluded from results
        'But some pages contain refresh meta tags with no url attribute.
        If ReadAttributeValue(node, "content", content) = True Then
            Dim contenturl As String = parseRefresh(content)
            If Helpers.isValidUrl(contenturl) Then
                If Helpers.isOnPageHost(Me.PageUrlAbsolute, contenturl) Then
                    LogEvent(PageUrl, logItemState.information, "Meta refresh url internal: " & contenturl)
                    ' Added directly, so a meta refresh target skips the query-string, extension
                    ' and regex filters that ProcessNewChildUrl applies.
                    addChildUrl(contenturl)
                Else
                    LogEvent(PageUrl, logItemState.warning, "Meta refresh url was external and ignored: " & contenturl)
                End If
            Else
                LogEvent(PageUrl, logItemState.warning, "Meta refresh url was invalid: " & contenturl)
            End If
        Else
            LogEvent(PageUrl, logItemState.information, "No meta refresh url found")
        End If

    End Sub

    ''' <summary>
    ''' Filters one raw link and queues it. Same-site links are resolved against this page, reduced
    ''' by the query-string rules, checked against the extension and regex-exclude settings, and
    ''' then prefixed with Map.Domain. External links are queued unchanged, and only when
    ''' ProcessExternalUrls is on. Any exception is logged and the link is dropped.
    ''' </summary>
    Public Sub ProcessNewChildUrl(strurl As String)

        Try

            If Helpers.isValidUrl(strurl) = False Then
                LogEvent(PageUrl, logItemState.warning, "Child excluded: Appeared to be invalid : " & strurl)
                Return
            End If

            'Convert to absolute url
            If Helpers.isInthisSite(Map.RootRegEx, strurl) Then

                ' Must run before the extension and regex checks so that they see the resolved URL
                ' and not the raw href.
                strurl = Helpers.FormatUrl(strurl, Me.PageUrlAbsolute)

                strurl = ProcessQueryString(strurl, Map.FollowQuerystring, Map.IgnoreParameters)

                If isUrlIncluded(strurl, Map.ExtensionsAll, Map.Extensions, Map.Extensionless) = False Then
                    LogEvent(PageUrl, logItemState.warning, "Child excluded: extension rule : " & strurl)
                    Return
                End If


                If Helpers.isRegExpExclude(Map.ExlcudeFilters, strurl) Then
                    LogEvent(PageUrl, logItemState.warning, "Child excluded: regular expression rule : " & strurl)
                    Return
                End If

                strurl = Map.Domain & strurl

            Else

                'External url
                If Map.ProcessExternalUrls = False Then
                    LogEvent(PageUrl, logItemState.information, "Child excluded: External url " & strurl)
                    Return
                End If

            End If

            addChildUrl(strurl)

        Catch ex As Exception
            LogEvent(PageUrl, logItemState.error, "Child excluded: Error parsing child url " & strurl)
        End Try

    End Sub

    ''' <summary>
    ''' Selects every element with the given tag and passes each attribute value to
    ''' ProcessNewChildUrl. A missing "a" tag is logged as a warning and other missing tags as
    ''' information, because a page with no anchors is unusual.
    ''' </summary>
    Private Sub ExtractUrls(tag As String, attribute As String)

        Dim nodeUrls As HtmlNodeCollection = HtmlDocument.SelectNodes("//" & tag)

        If nodeUrls Is Nothing Then
            If tag = "a" Then
                LogEvent(PageUrl, logItemState.warning, "No '" & tag & "' HTML tags found")
            Else
                LogEvent(PageUrl, logItemState.information, "No '" & tag & "' HTML tags found")
            End If
            Return
        End If

        For Each node As HtmlNode In nodeUrls

            Dim urlOut As String = ReadAttributeValue(attribute, node)

            If String.IsNullOrEmpty(urlOut) Then
                LogEvent(PageUrl, logItemState.warning, "Child excluded: '" & tag & "' HTML tag missing '" & attribute & "' value ")
                Continue For
            End If

            'Check for rel= nofollow
            Dim robots As String = ReadAttributeValue("rel", node)

            'check robots tag and process based on user preference
            Dim status As EnumRobotsStatus = GetRobotsValue(robots)

            ' Any rel value that GetRobotsValue does not map to Process, including one with only
            ' "noindex", excludes the link when obeyRelAttribute is set.
            If status <> EnumRobotsStatus.Process And Map.obeyRelAttribute Then
                LogEvent(PageUrl, logItemState.information, "Child excluded: 'rel' tag was set to 'nofollow' :  " & urlOut)
                Continue For
            Else

                If status <> EnumRobotsStatus.Process And Map.obeyRelAttribute = False Then
                    LogEvent(PageUrl, logItemState.information, "'rel' 'nofollow'  was ignored by spider:  " & urlOut)
                End If

                ProcessNewChildUrl(urlOut)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Applies the checks in order, cheapest rejections first: empty src, the image exclude regex,
    ''' the attribute rule from ImagesInclude, then the text after the last "." must be found in
    ''' Map.ImageExtensions. For example, with TitleAndAltTag an image with alt text but no title is
    ''' rejected before its extension is checked. Modes not listed leave include False.
    ''' </summary>
    Private Function isImageIncluded(src As String, title As String, alt As String) As Boolean

        If src.Length = 0 Then Return False

        'images exclude
        If Helpers.isRegExpExclude(Map.ExlcudeFiltersImages, src) Then
            Return False
        End If

        'condition
        Dim include As Boolean = False

        Select Case Map.ImagesInclude

            Case Maps.EnumImagesInclude.AllImages
                include = True

            Case Maps.EnumImagesInclude.AltTag
                If alt.Length > 0 Then
                    include = True
                End If

            Case Maps.EnumImagesInclude.TitleTag
                If title.Length > 0 Then
                    include = True
                End If

            Case Maps.EnumImagesInclude.TitleOrAltTag
                If alt.Length > 0 Or title.Length > 0 Then
                    include = True
                End If

            Case Maps.EnumImagesInclude.TitleAndAltTag
                If alt.Length > 0 And title.Length > 0 Then
                    include = True
                End If

        End Select

        If include = False Then
            Return False
        End If

        Dim pagesplit As String()

        pagesplit = src.Split(".")
        Dim checkindex As Integer = pagesplit.GetUpperBound(0)

        'get image extension

        If Map.ImageExtensions.IndexOf(pagesplit(checkindex)) > -1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Builds one MapUrl per distinct image in parallel. ModHash holds lowercased resolved sources
    ''' under a lock, so the same image appearing with different case or relative paths is added
    ''' once. If FormatUrl throws, the unresolved src is used for the duplicate check and for the
    ''' entry.
    ''' </summary>
    Private Sub ExtractImages()


        ' new image logic

        Dim nodes As HtmlNodeCollection = HtmlDocument.SelectNodes("//img")
        If nodes IsNot Nothing Then

            Dim ModHash As New Hashtable

            Parallel.ForEach(nodes, Sub(node)

                                        Dim title As String = ReadAttributeValue("title", node)
                                        Dim altText As String = ReadAttributeValue("alt", node)
                                        Dim src As String = ReadAttributeValue("src", node)

                                        Dim add As Boolean = False

                                        Try
                                            src = Helpers.FormatUrl(src, PageUrlAbsolute)
                                        Catch ex As Exception
                                            LogEvent(src, logItemState.error, "Error formating url")
                                        End Try

                                        SyncLock ModHash
                                            If ModHash.ContainsKey(src.ToLower()) = False Then
                                                ModHash.Add(src.ToLower(), "")
                                                add = True
                                            End If
                                        End SyncLock

                                        ' Exit Sub here ends only this lambda call, so the loop
                                        ' moves on to the next img node.
                                        If add = False Then
                                            Exit Sub
                                        End If

                                        If isImageIncluded(src, title, altText) = False Then
                                            Exit Sub
                                        End If

                                        Dim newImgMap As Url.MapUrl = New Url.MapUrl()
                                        'takes the img title before the img alt attrib. if title is empty it uses alt

                                        newImgMap.UrlTypeId = Url.UrlTypeId.Image
                                        newImgMap.PageUrl = src

                                        ' A non-empty title becomes the entry title with alt as
                                        ' description; without a title, alt becomes the title and
                                        ' the description is empty.
                                        If title.Length > 0 Then

                                            newImgMap.PageTitle = title
                                            newImgMap.PageDescription = altText

                                        Else

                                            newImgMap.PageTitle = altText
                                            newImgMap.PageDescription = ""

                                        End If

                                        SyncLock Images
                                            Images.Add(newImgMap)
                                        End SyncLock

                                    End Sub) ''''''''End Parallel.ForEach

        End If 'def has images

    End Sub

    ''' <summary>
    ''' Reads only the first robots meta tag and returns from inside the loop. With no such tag it
    ''' logs and returns the enum's default value, which processRobots compares against its cases.
    ''' </summary>
    Private Function ExtractNoFollowMetaTag() As EnumRobotsStatus

        Dim nofollow As HtmlNodeCollection = HtmlDocument.SelectNodes("//meta[@name='robots']")

        If nofollow IsNot Nothing Then

            For Each node As HtmlNode In nofollow

                Dim rel As String = ReadAttributeValue("content", node)

                Return GetRobotsValue(rel)

            Next

        End If

        LogEvent(PageUrl, logItemState.information, "Meta 'robots'  not detected")
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the inherited page fields from the HTTP response; downloadcontent is ProcessUrl's
    ''' isInthisSite value. On any exception it sets StatusId to 999 and puts the exception message
    ''' in PageTitle, so ProcessUrl takes the Case Else path and logs that message.
    ''' </summary>
    Private Async Function DownloadAsync(downloadcontent As Boolean, timeOutSeconds As Integer) As Task(Of Boolean)

        Try

            Dim page As Http.PageResponse = Await Http.httpClientManager.getPageAsync(PageUrlAbsolute, downloadcontent, timeOutSeconds)

            DateModified = page.Modified

            ' Assigning through the Html property raises isNewHtml so the next HtmlDocument read
            ' parses the new body.
            Html = page.PageContent
            StatusId = page.ResponseCode
            PageTitle = page.ResponseDesc
            RedirectUrl = page.RedirectUrl
            isText = page.isText
            RequestTimeS = page.RequestTimeS
            pageSize = page.pageSize

        Catch ex As Exception

            LogEvent(PageUrl, logItemState.error, "Download failed : " & ex.Message)
            StatusId = 999
            PageTitle = ex.Message

        End Try

    End Function

    'twin of index/public
    Public Async Function ProcessUrl(Settings As Maps.UrlSettings, AbsolutePath As String, isInthisSite As Boolean, timeoutSeconds As Integer, indexerFull As Boolean) As Task(Of Boolean)

        Try

            Map = Settings

            '--------------------------------
            Dim isfolder As Boolean = False

            ' Checked on the raw input before Uri normalisation, so a path such as "/docs/" keeps
            ' its trailing slash while "/docs" is left without one.
            If AbsolutePath.Last() = "/" Then
                isfolder = True
            End If

            Dim rawuri As New Uri(AbsolutePath)

            ' Decoded so that percent-escapes compare equal to the plain text that FormatUrl and
            ' isOnPageHost produce from links. External pages use the full absolute URL as
            ' PageUrl.
            PageUrlAbsolute = HttpUtility.UrlDecode(rawuri.AbsoluteUri)

            If isInthisSite Then
                PageUrl = HttpUtility.UrlDecode(rawuri.PathAndQuery)
            Else
                UrlTypeId = Url.UrlTypeId.ExternalPage
                PageUrl = PageUrlAbsolute
            End If

            'not a folder: strip the trailing slash
            If isfolder = False Then
                PageUrlAbsolute = PageUrlAbsolute.TrimEnd("/")
                PageUrl = PageUrl.TrimEnd("/")
            End If

            '--------------------

            _indexerFull = indexerFull

            isHomePage = (Map.StartUrl.TrimEnd("/").ToLower = PageUrlAbsolute.TrimEnd("/").ToLower)

            Await Me.DownloadAsync(isInthisSite, timeoutSeconds)


            Select Case StatusId

                Case 200, 206
                    Await ProcessUrlResponseAsync()

                Case 301, 302, 303, 307
                    ProcessRedirect(RedirectUrl)

                Case 403
                    isBlocked = True
                    Message = "403"
                    LogEvent(PageUrl, logItemState.error, "Connection : unauthorised. your server blocked the request: " & StatusId)

                Case Else
                    LogEvent(PageUrl, logItemState.error, "Connection :  " & PageTitle)

            End Select

            Return True

        Catch ex As Exception
            PageTitle = ex.Message
            StatusId = -999
            LogEvent(PageUrl, logItemState.error, "Connection : error  : " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Order matters here. Meta refresh, canonical and robots must run before the isNoIndex check,
    ''' because canonical and robots are what set the flags. A page with an empty body only gets its
    ''' Filename as title and stops. Child links are skipped when isNoFollow is set.
    ''' </summary>
    Private Async Function ProcessUrlResponseAsync() As Task

        'add links   

        If StatusId = 200 Then
            LogEvent(PageUrl, logItemState.success, "Connection : Okay " & StatusId)
        Else
            LogEvent(PageUrl, logItemState.warning, "Connection : Okay - Partial content " & StatusId)
        End If

        If pageSize >= 290 Then
            LogEvent(PageUrl, logItemState.warning, "Page truncated. 300K max uncompressed")
        End If

        If pageSize > 150 Then
            LogEvent(PageUrl, logItemState.information, "Your page size is very large. Over 150K")
        End If

        If Html.Length = 0 Then
            PageTitle = Filename
            Return
        End If

        ExtractMetaRefreshUrl()

        processCanonicalUrl()

        processRobots()

        If isNoIndex = True Then
            Return
        End If

        processModifiedDate()

        Await ExtractMetaDataAsync() 'make mappage object else use progress

        If isNoFollow = False Then
            'download links
            ParseChildUrls()
        End If

        If isNoIndex = False Then
            'images
            processImages()
        End If

    End Function

    ''' <summary>
    ''' Runs synchronously despite being Async. The title element from the settings wins over title;
    ''' for meta tags, names are compared ignoring case, and a later description or author tag
    ''' overwrites an earlier one.
    ''' </summary>
    Private Async Function ExtractMetaDataAsync() As Task

        Dim x As HtmlNode = HtmlDocument.SelectSingleNode("//" & Map.PageTitleElement)

        If x IsNot Nothing Then
            ' If neither element is found, PageTitle keeps the HTTP response description set in
            ' DownloadAsync.
            PageTitle = x.InnerText
        Else
            x = HtmlDocument.SelectSingleNode("//title")
            If x IsNot Nothing Then
                PageTitle = x.InnerText
            End If
        End If

        Dim meta As HtmlNodeCollection = HtmlDocument.SelectNodes("//meta")

        If meta IsNot Nothing Then

            'PageDescription and Author
            For Each node As HtmlNode In meta

                Dim metaname As String = ReadAttributeValue("name", node)
                Dim content As String = ReadAttributeValue("content", node)

                Select Case metaname.ToLower()

                    Case "description"
                        PageDescription = content

                    Case "author"
                        PageAuthor = content

                End Select

            Next

        End If

    End Function

End Class
