Imports Xunit
Imports xml.core.Maps
Imports xml.core.Url

Public Class IndexerTests

    ''' <summary>
    ''' Uses a 10 s request timeout and a 60 s spider timeout. The tests read the results right
    ''' after StartIndexing, so they rely on it returning only when the crawl is finished. A missing
    ''' existing list becomes an empty one.
    ''' </summary>
    Private Shared Function Crawl(map As MapSettings, Optional existing As List(Of MapUrl) = Nothing) As Indexer.Indexer
        Dim idx As New Indexer.Indexer(New xml.core.Indexer.IndexerSettings With {.RequestTimeout = 10, .SpiderTimeout = 60})
        idx.StartIndexing(map, If(existing, New List(Of MapUrl)))
        Return idx
    End Function

    ''' <summary>
    ''' Single fails the test when no URL, or more than one, has the path, so each lookup also
    ''' checks for duplicates.
    ''' </summary>
    Private Shared Function ByPath(idx As Indexer.Indexer, path As String) As MapUrl
        Return idx.AllUrlsForSaving.Values.Single(Function(u) u.PageUrl = path)
    End Function

    <Fact>
    Public Sub CrawlsSite()
        Using site As New TestSite, outside As New TestSite
            ' The home page links to a normal page, a missing page, a redirecting page and an
            ' outside page, and embeds an image whose alt text should become its title.
            site.Add("/", "<html><head><title>Home</title></head><body><a href=""/a.html"">a</a><a href=""/missing.html"">m</a><a href=""/old.html"">o</a><a href=""" & outside.Root & "x.html"">x</a><img src=""/logo.png"" alt=""Logo""></body></html>")
            site.Add("/a.html", "<html><head><title>A</title></head><body><a href=""/"">home</a></body></html>")
            ' /old.html answers with a redirect to /new.html, whose meta refresh in turn points to
            ' /a.html.
            site.Redirect("/old.html", "/new.html")
            site.Add("/new.html", "<html><head><title>New</title><meta http-equiv=""refresh"" content=""0; url=/a.html""></head><body></body></html>")
            site.Add("/logo.png", New Byte() {1, 2, 3}, 200, "image/png")
            outside.Add("/x.html", "<html><body>outside</body></html>")
            ' The trailing slash is trimmed from StartUrl. Outside pages are expected in the
            ' results with both ProcessExternalUrls and usageProfile.ExternalUrls set.
            Dim map As New MapSettings With {.StartUrl = site.Root.TrimEnd("/"c), .ImagesInclude = EnumImagesInclude.AllImages, .MaxThreads = 3, .ProcessExternalUrls = True}
            map.usageProfile.ExternalUrls = True

            Dim idx As New Indexer.Indexer(New xml.core.Indexer.IndexerSettings)
            Dim progress As New List(Of String)
            AddHandler idx.ProgressUpdate, Sub(u) progress.Add(u)
            idx.StartIndexing(map, New List(Of MapUrl))

            ' Seven entries: internal URLs are kept as paths, the outside URL in full. The missing
            ' page is expected as 404 and the redirect as 301.
            Dim expected = {("/", UrlTypeId.HTML, 200), ("/a.html", UrlTypeId.HTML, 200), ("/missing.html", UrlTypeId.HTML, 404),
                            ("/old.html", UrlTypeId.HTML, 301), ("/new.html", UrlTypeId.HTML, 200), ("/logo.png", UrlTypeId.Image, 200),
                            (outside.Root & "x.html", UrlTypeId.ExternalPage, 200)}
            Assert.Equal(expected.Length, idx.AllUrlsForSaving.Count)
            ' One ProgressUpdate is expected for each saved URL.
            Assert.Equal(expected.Length, progress.Count)
            For Each e In expected
                Dim u As MapUrl = ByPath(idx, e.Item1)
                Assert.Equal(e.Item2, u.UrlTypeId)
                Assert.Equal(CLng(e.Item3), u.StatusId)
                ' Each dictionary key must equal the UrlId of the URL stored under it.
                Assert.Equal(u.UrlId, idx.AllUrlsForSaving.Single(Function(p) p.Value Is u).Key)
            Next
            Dim home As MapUrl = ByPath(idx, "/")
            Assert.Equal("Home", home.PageTitle)
            Assert.Equal("Logo", ByPath(idx, "/logo.png").PageTitle)
            ' /a.html is one link away from the start page, so its Depth is 1.
            Assert.Equal(1L, ByPath(idx, "/a.html").Depth)
            ' All five links on the home page count as children, the image and outside page
            ' included, compared without regard to order. /new.html is absent because it is
            ' reached only through the redirect.
            Assert.Equal({"/a.html", "/missing.html", "/old.html", outside.Root & "x.html", "/logo.png"}.OrderBy(Function(s) s),
                         home.ChildUrlIds.Select(Function(id) idx.AllUrlsForSaving(id).PageUrl).OrderBy(Function(s) s))
            Assert.Equal({home.UrlId}, ByPath(idx, "/a.html").ChildUrlIds)
            ' The redirect target is recorded as the child of /old.html, and the meta refresh
            ' target as the child of /new.html.
            Assert.Equal({ByPath(idx, "/new.html").UrlId}, ByPath(idx, "/old.html").ChildUrlIds)
            Assert.Equal({ByPath(idx, "/a.html").UrlId}, ByPath(idx, "/new.html").ChildUrlIds)
            Assert.Contains(idx.log, Function(l) l.url = "/" And l.message.StartsWith("Connection : Okay"))
            Assert.Contains(idx.log, Function(l) l.url = "/old.html" And l.message = "Redirect : " & site.Root & "new.html")
            Assert.Contains(idx.log, Function(l) l.url = "/missing.html" And l.state = xml.core.logItemState.error)
        End Using
    End Sub

    <Fact>
    Public Sub ExistingUrlsKeepTheirIds()
        Using site As New TestSite
            site.Add("/", "<a href=""/a.html"">a</a>")
            site.Add("/a.html", "a")
            ' A URL passed in as existing keeps its earlier UrlId and is flagged ExistingUrl. A
            ' URL found only by the crawl, such as "/", is not flagged.
            Dim old As New MapUrl With {.UrlId = Guid.NewGuid(), .PageUrl = "/a.html"}
            Dim idx As Indexer.Indexer = Crawl(New MapSettings With {.StartUrl = site.Root}, New List(Of MapUrl) From {old})
            Assert.True(idx.AllUrlsForSaving(old.UrlId).ExistingUrl)
            Assert.Equal("/a.html", idx.AllUrlsForSaving(old.UrlId).PageUrl)
            Assert.False(ByPath(idx, "/").ExistingUrl)
        End Using
    End Sub

    <Fact>
    Public Sub MaxUrlsCapsTheCrawl()
        Using site As New TestSite
            site.Add("/", String.Concat(Enumerable.Range(1, 5).Select(Function(i) "<a href=""/p" & i & ".html"">p</a>")))
            Dim map As New MapSettings With {.StartUrl = site.Root}
            ' Six pages are reachable ("/" plus p1 to p5). Both the saved count and the request
            ' count must be 3, so the cap stops fetching, not just saving.
            map.usageProfile.MaxUrls = 3
            Dim idx As Indexer.Indexer = Crawl(map)
            Assert.Equal(3, idx.AllUrlsForSaving.Count)
            Assert.Equal(3, site.Requests.Count)
        End Using
    End Sub

    <Fact>
    Public Sub EachUrlFetchedOnce()
        Using site As New TestSite
            site.Add("/", "<a href=""/"">home</a><a href=""/a.html"">a</a><a href=""/b.html"">b</a>")
            site.Add("/a.html", "<a href=""/a.html"">self</a><a href=""/b.html"">b</a>")
            site.Add("/b.html", "b")
            Dim idx As Indexer.Indexer = Crawl(New MapSettings With {.StartUrl = site.Root})
            Assert.Equal({"/", "/a.html", "/b.html"}, site.Requests.OrderBy(Function(s) s))
            Assert.Equal(3, idx.AllUrlsForSaving.Count)
            Assert.Contains(ByPath(idx, "/a.html").UrlId, ByPath(idx, "/a.html").ChildUrlIds)
        End Using
    End Sub

    <Fact>
    Public Sub OutsideImageKeepsItsHost()
        Using site As New TestSite, outside As New TestSite
            site.Add("/", "<img src=""" & outside.Root & "x.png"">")
            outside.Add("/x.png", New Byte() {1}, 200, "image/png")
            Dim map As New MapSettings With {.StartUrl = site.Root, .ImagesInclude = EnumImagesInclude.AllImages, .ProcessExternalUrls = True}
            map.usageProfile.ExternalUrls = True
            Dim idx As Indexer.Indexer = Crawl(map)
            Assert.Equal({"/", outside.Root & "x.png"}, idx.AllUrlsForSaving.Values.Select(Function(u) u.PageUrl).OrderBy(Function(s) s, StringComparer.Ordinal))
            Assert.Equal({"/"}, site.Requests)
        End Using
    End Sub

    ''' <summary>
    ''' The site accepts connections and never answers, so only StopIndexing or SpiderTimeout can end
    ''' the crawl.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub StopOrSpiderTimeoutEndsTheCrawl(stopIt As Boolean)
        ' Port 0 lets the system pick a free port. The listener accepts connections but never
        ' replies, so every request hangs.
        Dim silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim map As New MapSettings With {.StartUrl = "http://127.0.0.1:" & CType(silent.LocalEndpoint, Net.IPEndPoint).Port & "/", .SpiderSessionid = 42}
            ' The 60 s request timeout keeps a single request from ending the crawl. With stopIt
            ' only StopIndexing can end it within 5 s; otherwise the 1 s spider timeout must.
            Dim idx As New Indexer.Indexer(New xml.core.Indexer.IndexerSettings With {.RequestTimeout = 60, .SpiderTimeout = If(stopIt, 60, 1)})
            Dim done As Long = 0
            ' IndexingDone is expected to pass back the map's SpiderSessionid, 42.
            AddHandler idx.IndexingDone, Sub(id) done = id
            Dim crawl As New Threading.Thread(Sub() idx.StartIndexing(map, New List(Of MapUrl)))
            Dim started As Date = Date.Now
            crawl.Start()
            ' The pause lets the crawl reach its hanging request before StopIndexing is called.
            Threading.Thread.Sleep(300)
            If stopIt Then idx.StopIndexing()
            ' Join bounds a hang at 10 s, and the elapsed check shows the crawl ended well before
            ' the request timeout.
            Assert.True(crawl.Join(10000))
            Assert.True((Date.Now - started).TotalSeconds < 5)
            Assert.Equal(42L, done)
            ' Nothing is saved because the start page never answered.
            Assert.Empty(idx.AllUrlsForSaving)
        Finally
            silent.Stop()
        End Try
    End Sub

End Class
