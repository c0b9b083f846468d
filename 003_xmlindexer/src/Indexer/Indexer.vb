Namespace Indexer

    ''' <summary>
    ''' Crawls a map from its StartUrl. Each URL is fetched and read by xml.core IndexerUrlNew, at most
    ''' Map.MaxThreads at once. The queue and the results are only touched on the thread that called
    ''' StartIndexing.
    ''' </summary>
    Public Class Indexer

        Public Event ProgressUpdate(ByVal processedUrl As String)
        Public Event IndexingDone(ByVal spiderSessionId As Long)

        Public ReadOnly Property AllUrlsForSaving As New Dictionary(Of Guid, xml.core.Url.MapUrl)
        Public ReadOnly Property log As New List(Of xml.core.LogItem)

        Private _settings As xml.core.Indexer.IndexerSettings
        Private _map As xml.core.Maps.MapSettings
        Private _stop As Boolean = False
        Private _existing As New Dictionary(Of String, xml.core.Url.MapUrl)
        ' Every URL found so far, by PageUrl, whether fetched yet or not.
        Private _seen As New Dictionary(Of String, Guid)
        Private _queue As New Queue(Of xml.core.IndexerUrlNew)

        Public Sub New(ByVal settings As xml.core.Indexer.IndexerSettings)
            _settings = settings
        End Sub

        ''' <summary>
        ''' Returns when the queue is empty, on StopIndexing or once SpiderTimeout seconds have
        ''' passed. URLs still being fetched then are left out of AllUrlsForSaving.
        ''' </summary>
        Public Sub StartIndexing(ByVal map As xml.core.Maps.MapSettings, ByVal existingUrls As List(Of xml.core.Url.MapUrl))
            _map = map
            For Each u As xml.core.Url.MapUrl In existingUrls
                _existing(u.PageUrl) = u
            Next
            AddUrl(map.StartUrl, Nothing, xml.core.Url.UrlTypeId.HTML, "", "")

            Dim running As New List(Of Task(Of xml.core.IndexerUrlNew))
            Dim endTime As Date = Date.Now.AddSeconds(_settings.SpiderTimeout)

            Do While Not _stop And Date.Now < endTime
                Do While _queue.Count > 0 And running.Count < map.MaxThreads
                    Dim page As xml.core.IndexerUrlNew = _queue.Dequeue()
                    Dim full As Boolean = _seen.Count >= map.usageProfile.MaxUrls
                    running.Add(Task.Run(Function() Fetch(page, full)))
                Loop
                If running.Count = 0 Then Exit Do

                Task.WaitAny(running.ToArray(), 100)
                ' A page that came in after StopIndexing is left out, and reports no progress.
                If _stop Then Exit Do
                For Each t As Task(Of xml.core.IndexerUrlNew) In running.FindAll(Function(x) x.IsCompleted)
                    running.Remove(t)
                    Processed(t.Result)
                Next
            Loop

            RaiseEvent IndexingDone(map.SpiderSessionid)
        End Sub

        Public Sub StopIndexing()
            _stop = True
        End Sub

        Private Async Function Fetch(page As xml.core.IndexerUrlNew, full As Boolean) As Task(Of xml.core.IndexerUrlNew)
            ' ProcessUrl puts the response description in PageTitle; an image keeps its title or alt.
            Dim title As String = page.PageTitle
            Dim inSite As Boolean = page.UrlTypeId <> xml.core.Url.UrlTypeId.ExternalPage
            Await page.ProcessUrl(_map, page.PageUrlAbsolute, inSite, _settings.RequestTimeout, full)
            If page.UrlTypeId = xml.core.Url.UrlTypeId.Image Then page.PageTitle = title
            Return page
        End Function

        Private Sub Processed(page As xml.core.IndexerUrlNew)
            log.AddRange(page.log)

            If page.isRedirect Then AddUrl(page.RedirectUrl, page, xml.core.Url.UrlTypeId.HTML, "", "")
            For Each child As String In page.ChildUrls
                ' A meta refresh or canonical target may be relative to the page.
                Dim childUri As Uri = Nothing
                If Uri.TryCreate(New Uri(page.PageUrlAbsolute), child, childUri) Then AddUrl(childUri.AbsoluteUri, page, xml.core.Url.UrlTypeId.HTML, "", "")
            Next
            For Each img As xml.core.Url.MapUrl In page.Images
                AddUrl(If(img.PageUrl.StartsWith("/"), _map.Domain & img.PageUrl, img.PageUrl), page, xml.core.Url.UrlTypeId.Image, img.PageTitle, img.PageDescription)
            Next

            If page.isBlocked Then _map.ErrorMessage = page.Message
            page.fileSize = page.pageSize
            ' A noindex page is left out, so a row saved for it before is marked deleted.
            If Not page.isNoIndex Then AllUrlsForSaving(page.UrlId) = page.getUrl()

            RaiseEvent ProgressUpdate(page.PageUrlAbsolute)
        End Sub

        ''' <summary>
        ''' Queues url unless its PageUrl was seen before or MaxUrls URLs are already known, and adds
        ''' its id to the parent's ChildUrlIds. PageUrl is worked out as IndexerUrlNew does: the
        ''' decoded path for the site's own URLs, the decoded absolute URL for outside ones.
        ''' </summary>
        Private Sub AddUrl(url As String, parent As xml.core.Url.MapUrl, type As xml.core.Url.UrlTypeId, title As String, description As String)
            Dim uri As Uri = Nothing
            If Not Uri.TryCreate(url, UriKind.Absolute, uri) Then Return
            ' A bare "http://host" becomes "http://host/", as links to the home page are written.
            url = uri.AbsoluteUri

            Dim inSite As Boolean = xml.core.Helpers.isInthisSite(_map.RootRegEx, url)
            If Not inSite Then
                If Not (_map.ProcessExternalUrls And _map.usageProfile.ExternalUrls) Then Return
                type = xml.core.Url.UrlTypeId.ExternalPage
            End If

            Dim key As String = Web.HttpUtility.UrlDecode(If(inSite, uri.PathAndQuery, uri.AbsoluteUri))
            If Not url.EndsWith("/") Then key = key.TrimEnd("/"c)

            If Not _seen.ContainsKey(key) Then
                If _seen.Count >= _map.usageProfile.MaxUrls Then Return

                Dim page As New xml.core.IndexerUrlNew With {.UrlId = Guid.NewGuid(), .UrlTypeId = type, .PageUrlAbsolute = url, .PageTitle = title, .PageDescription = description}
                Dim existing As xml.core.Url.MapUrl = Nothing
                If _existing.TryGetValue(key, existing) Then
                    page.UrlId = existing.UrlId
                    page.ExistingUrl = True
                End If
                If parent IsNot Nothing Then page.Depth = parent.Depth + 1

                _seen(key) = page.UrlId
                _queue.Enqueue(page)
            End If

            If parent IsNot Nothing AndAlso Not parent.ChildUrlIds.Contains(_seen(key)) Then parent.ChildUrlIds.Add(_seen(key))
        End Sub

    End Class

End Namespace
