Imports Xunit
Imports xml.core

Public Class PageJobTests

    <Fact>
    Public Sub OrdinaryPage()
        Using site As New TestSite
            site.Add("/", "<html><head><title>Home</title><meta name=""description"" content=""About us""><meta name=""author"" content=""Ann""></head><body><a href=""/about.html"">a</a><a href=""contact"">c</a><img src=""/logo.png"" alt=""Logo""></body></html>")
            Dim map As New Maps.MapSettings With {.StartUrl = site.Root, .ImagesInclude = Maps.EnumImagesInclude.AllImages}
            Dim page As New IndexerUrlNew
            ' The same ProcessUrl argument list is used for every page in this file.
            Assert.True(page.ProcessUrl(map, site.Root, True, 10, False).Result)
            Assert.Equal(200, page.StatusId)
            Assert.Equal("Home", page.PageTitle)
            Assert.Equal("About us", page.PageDescription)
            Assert.Equal("Ann", page.PageAuthor)
            ' Child urls come back absolute and in document order. The relative "contact" resolves
            ' against the root.
            Assert.Equal({site.Root & "about.html", site.Root & "contact"}, page.ChildUrls.ToArray())
            ' Image PageUrl holds the path below the root, unlike ChildUrls, which are absolute.
            Assert.Equal("/logo.png", Assert.Single(page.Images).PageUrl)
            Assert.Contains(page.log, Function(l) l.message.StartsWith("Connection : Okay"))
        End Using
    End Sub

    ''' <summary>Serves body at /p.html and runs the page job on it with a new MapSettings.</summary>
    Private Shared Function Fetch(site As TestSite, body As String, Optional setup As Action(Of Maps.MapSettings) = Nothing) As IndexerUrlNew
        ' The body is placed after a head holding title T. Writing "{root}" in a body lets a case
        ' name an absolute url on the test site.
        site.Add("/p.html", "<html><head><title>T</title>" & body.Replace("{root}", site.Root) & "</html>")
        Dim map As New Maps.MapSettings With {.StartUrl = site.Root}
        ' Setup runs before ProcessUrl, so the settings it changes apply to the fetch.
        If setup IsNot Nothing Then setup(map)
        Dim page As New IndexerUrlNew
        Assert.True(page.ProcessUrl(map, site.Root & "p.html", True, 10, False).Result)
        Return page
    End Function

    ''' <summary>ChildUrls with the site root cut off, joined with spaces.</summary>
    Private Shared Function Children(site As TestSite, page As IndexerUrlNew) As String
        ' Cutting site.Root down to "/" turns site.Root & "a.html" into "/a.html". Urls on other
        ' hosts stay whole.
        Return String.Join(" ", page.ChildUrls.Select(Function(u) u.Replace(site.Root, "/")))
    End Function

    Private Shared Function Logged(page As IndexerUrlNew, text As String) As Boolean
        Return page.log.Any(Function(l) l.message.Contains(text))
    End Function

    ''' <summary>
    ''' Expected reads "T=&lt;title&gt; children=&lt;child list&gt;". When noindex is obeyed the
    ''' title reads "OK" and no child is kept, even with nofollow off. With obey False, both flags
    ''' stay False and "/a.html" is followed.
    ''' </summary>
    <Theory>
    <InlineData("noindex", True, True, False, "T=OK children=")>
    <InlineData("nofollow", True, False, True, "T=T children=")>
    <InlineData("noindex, nofollow", True, True, True, "T=OK children=")>
    <InlineData("noindex, nofollow", False, False, False, "T=T children=/a.html")>
    <InlineData("index, follow", True, False, False, "T=T children=/a.html")>
    Public Sub RobotsMeta(content As String, obey As Boolean, noIndex As Boolean, noFollow As Boolean, expected As String)
        Using site As New TestSite
            Dim page = Fetch(site, "<meta name=""robots"" content=""" & content & """><a href=""/a.html"">a</a>", Sub(m) m.obeyRobotsMeta = obey)
            Assert.Equal(noIndex, page.isNoIndex)
            Assert.Equal(noFollow, page.isNoFollow)
            Assert.Equal(expected, "T=" & page.PageTitle & " children=" & Children(site, page))
        End Using
    End Sub

    ''' <summary>
    ''' When obeyed, both rel="nofollow" and rel="noindex" links are dropped and only the noopener
    ''' link "/b.html" is kept. When not obeyed, all three stay.
    ''' </summary>
    <Theory>
    <InlineData(True, "/b.html")>
    <InlineData(False, "/a.html /b.html /c.html")>
    Public Sub RelNofollowLinks(obey As Boolean, expected As String)
        Using site As New TestSite
            Dim page = Fetch(site, "<a href=""/a.html"" rel=""nofollow"">a</a><a href=""/b.html"" rel=""noopener"">b</a><a href=""/c.html"" rel=""noindex"">c</a>", Sub(m) m.obeyRelAttribute = obey)
            Assert.Equal(expected, Children(site, page))
        End Using
    End Sub

    ''' <summary>
    ''' With obey on, a canonical pointing at another internal page marks this page noindex and
    ''' leaves that page as the only child. The same canonical with obey off keeps the page's own
    ''' link. An external or missing canonical changes nothing but the log.
    ''' </summary>
    <Theory>
    <InlineData("{root}p.html", True, "/a.html", "Canonical url matched")>
    <InlineData("{root}other.html", True, "/other.html", "did not match. Page ignored")>
    <InlineData("{root}other.html", False, "/a.html", "did not match requested page")>
    <InlineData("http://localhost/p.html", True, "/a.html", "external and ignored")>
    <InlineData("", True, "/a.html", "Canonical url was not found")>
    Public Sub CanonicalUrl(canonical As String, obey As Boolean, expected As String, message As String)
        Using site As New TestSite
            Dim link As String = If(canonical = "", "", "<link rel=""canonical"" href=""" & canonical & """>")
            Dim page = Fetch(site, link & "<a href=""/a.html"">a</a>", Sub(m) m.obeyCanonicalUrl = obey)
            Assert.Equal(expected, Children(site, page))
            ' isNoIndex is expected True only in the row whose children are "/other.html".
            Assert.Equal(expected = "/other.html", page.isNoIndex)
            Assert.True(Logged(page, message))
        End Using
    End Sub

    ''' <summary>
    ''' An internal refresh target is added as a child ahead of the page's links. An external one is
    ''' logged and not added.
    ''' </summary>
    <Theory>
    <InlineData("0; url=/next.html", "/next.html /a.html", "Meta refresh url internal")>
    <InlineData("0; url=http://localhost/next.html", "/a.html", "Meta refresh url was external")>
    Public Sub MetaRefresh(content As String, expected As String, message As String)
        Using site As New TestSite
            Dim page = Fetch(site, "<meta http-equiv=""refresh"" content=""" & content & """><a href=""/a.html"">a</a>")
            Assert.Equal(expected, Children(site, page))
            Assert.True(Logged(page, message))
        End Using
    End Sub

    <Theory>
    <InlineData("<meta http-equiv=""Refresh"" content=""0; url=/next.html"">", "/next.html")>
    <InlineData("<img src=""{root}x.png""><img src=""http://localhost/x.png"">", "/x.png http://localhost/x.png")>
    Public Sub CapitalisedRefreshAndOutsideImage(body As String, expected As String)
        Using site As New TestSite
            Dim page = Fetch(site, body, Sub(m) m.ImagesInclude = Maps.EnumImagesInclude.AllImages)
            Assert.Equal(expected, Children(site, page) & String.Join(" ", page.Images.Select(Function(i) i.PageUrl).OrderBy(Function(u) u, StringComparer.Ordinal)))
        End Using
    End Sub

    ''' <summary>
    ''' Ignored names match without regard to case and with spaces trimmed, so "sid, utm" removes
    ''' "SID=abc", and the absent "utm" does no harm. The bare "x" stays unless listed. Removing
    ''' every parameter, or setting follow False, leaves "/q.html" with no "?".
    ''' </summary>
    <Theory>
    <InlineData(True, "", "/q.html?id=5&SID=abc&x")>
    <InlineData(True, "sid, utm", "/q.html?id=5&x")>
    <InlineData(True, "id,sid,x", "/q.html")>
    <InlineData(False, "", "/q.html")>
    Public Sub QueryStrings(follow As Boolean, ignore As String, expected As String)
        Using site As New TestSite
            Dim page = Fetch(site, "<a href=""q.html?id=5&SID=abc&x"">q</a>", Sub(m)
                                                                             m.FollowQuerystring = follow
                                                                             m.IgnoreParameters = ignore
                                                                         End Sub)
            Assert.Equal(expected, Children(site, page))
        End Using
    End Sub

    ''' <summary>
    ''' Row 1 keeps only .html and the extensionless "/b". Row 2 shows extensions matched without
    ''' regard to case, with a dot and spaces allowed, and no "/b". Row 3 allows every extension but
    ''' drops "/private/d.html" and "/a.pdf" by the path regexes.
    ''' </summary>
    <Theory>
    <InlineData(False, "html", True, "", "/b /c.html /private/d.html")>
    <InlineData(False, "PDF, .html", False, "", "/a.pdf /c.html /private/d.html")>
    <InlineData(True, "", False, "^/private,\.pdf$", "/b /c.html")>
    Public Sub ExtensionAndRegexExcludes(all As Boolean, extensions As String, extensionless As Boolean, excludes As String, expected As String)
        Using site As New TestSite
            Dim links As String = "<a href=""/a.pdf"">a</a><a href=""/b"">b</a><a href=""/c.html"">c</a><a href=""/private/d.html"">d</a><a href=""/e.png"">e</a>"
            Dim page = Fetch(site, links, Sub(m)
                                              m.ExtensionsAll = all
                                              m.Extensions = extensions
                                              m.Extensionless = extensionless
                                              ' "".Split gives one empty filter, which rows 1 and
                                              ' 2 expect to exclude nothing.
                                              m.ExlcudeFilters = excludes.Split(","c)
                                          End Sub)
            Assert.Equal(expected, Children(site, page))
            ' "/e.png" is rejected by the extension rule in every row, even when ExtensionsAll is
            ' True.
            Assert.True(Logged(page, "Child excluded: extension rule : /e.png"))
        End Using
    End Sub

    ''' <summary>
    ''' PageTitle takes the title over the alt text, so c.gif shows "C", not "Calt". The .svg image
    ''' never appears, and the relative "a.png" shows up only once, as "/a.png". "/skip/" matches
    ''' anywhere in the path, while "^/c" removes only c.gif. An image with neither attribute,
    ''' "/d.png", is kept only by AllImages, with an empty title.
    ''' </summary>
    <Theory>
    <InlineData(Maps.EnumImagesInclude.DoNotInclude, "", "")>
    <InlineData(Maps.EnumImagesInclude.AltTag, "", "/a.png=A /c.gif=C /skip/e.png=E")>
    <InlineData(Maps.EnumImagesInclude.TitleTag, "", "/b.jpg=B /c.gif=C")>
    <InlineData(Maps.EnumImagesInclude.TitleOrAltTag, "/skip/", "/a.png=A /b.jpg=B /c.gif=C")>
    <InlineData(Maps.EnumImagesInclude.TitleAndAltTag, "", "/c.gif=C")>
    <InlineData(Maps.EnumImagesInclude.AllImages, "/skip/,^/c", "/a.png=A /b.jpg=B /d.png=")>
    Public Sub Images(include As Maps.EnumImagesInclude, excludes As String, expected As String)
        Using site As New TestSite
            Dim imgs As String = "<img src=""/a.png"" alt=""A""><img src=""/b.jpg"" title=""B""><img src=""c.gif"" alt=""Calt"" title=""C""><img src=""/d.png"">" &
                "<img src=""/skip/e.png"" alt=""E""><img src=""/f.svg"" alt=""F""><img src=""a.png"" alt=""A"">"
            Dim page = Fetch(site, "<body>" & imgs & "</body>", Sub(m)
                                                                  m.ImagesInclude = include
                                                                  m.ExlcudeFiltersImages = excludes.Split(","c)
                                                              End Sub)
            Dim got = page.Images.Select(Function(i) i.PageUrl & "=" & i.PageTitle).OrderBy(Function(x) x, StringComparer.Ordinal)
            Assert.Equal(expected, String.Join(" ", got))
            ' "Image urls located" is expected in the log for every mode except DoNotInclude.
            Assert.Equal(include <> Maps.EnumImagesInclude.DoNotInclude, Logged(page, "Image urls located"))
        End Using
    End Sub

    <Theory>
    <InlineData(False, "")>
    <InlineData(True, "http://localhost/x.html")>
    Public Sub OutsideLink(processExternal As Boolean, expected As String)
        Using site As New TestSite
            Dim page = Fetch(site, "<a href=""http://localhost/x.html"">x</a>", Sub(m) m.ProcessExternalUrls = processExternal)
            Assert.Equal(expected, Children(site, page))
            ' The exclusion is logged only when external urls are not processed.
            Assert.Equal(Not processExternal, Logged(page, "Child excluded: External url http://localhost/x.html"))
        End Using
    End Sub

    <Fact>
    Public Sub HomeRedirectToAnotherHostMovesStartUrl()
        Using site As New TestSite, other As New TestSite
            site.Redirect("/", other.Root & "start/")
            other.Add("/start/", "<html><a href=""/in.html"">in</a><a href=""" & site.Root & "old.html"">old</a></html>")
            Dim map As New Maps.MapSettings With {.StartUrl = site.Root}
            Dim home As New IndexerUrlNew
            Assert.True(home.ProcessUrl(map, site.Root, True, 10, False).Result)
            Assert.Equal(301, home.StatusId)
            Assert.True(home.isRedirect)
            ' A redirect from the home page moves StartUrl to the new host, so Domain follows.
            ' Domain has no trailing slash, hence TrimEnd.
            Assert.Equal(other.Root & "start/", map.StartUrl)
            Assert.Equal(other.Root.TrimEnd("/"c), map.Domain)
            Assert.Equal(other.Root & "start/", home.RedirectUrl)

            Dim moved As New IndexerUrlNew
            Assert.True(moved.ProcessUrl(map, home.RedirectUrl, True, 10, False).Result)
            Assert.True(moved.isHomePage)
            ' On the moved site only "in.html" is kept. The link back to the first host now counts
            ' as external.
            Assert.Equal({other.Root & "in.html"}, moved.ChildUrls.ToArray())
        End Using
    End Sub

    <Theory>
    <InlineData("/new.html", "{root}new.html", "Redirect : ")>
    <InlineData("http://localhost/new.html", "http://localhost/new.html", "Redirect was in an external domain.")>
    Public Sub RedirectFromInnerPage(location As String, expected As String, message As String)
        Using site As New TestSite
            site.Redirect("/old.html", location, 302)
            Dim map As New Maps.MapSettings With {.StartUrl = site.Root}
            Dim page As New IndexerUrlNew
            Assert.True(page.ProcessUrl(map, site.Root & "old.html", True, 10, False).Result)
            Assert.Equal(expected.Replace("{root}", site.Root), page.RedirectUrl)
            ' A 302 from an inner page must leave StartUrl where it was.
            Assert.Equal(site.Root, map.StartUrl)
            Assert.True(Logged(page, message))
        End Using
    End Sub

    ''' <summary>
    ''' Row 1: a 404 is not blocked and has an empty Message. Row 2: a 403 is blocked with Message
    ''' "403". Row 3: a 200 whose only content asks for JavaScript is blocked with Message
    ''' "javaScript". Row 4: a plain 200 with no links just logs zero pages found.
    ''' </summary>
    <Theory>
    <InlineData(404, "", False, "Connection :  Not Found")>
    <InlineData(403, "403", True, "your server blocked the request: 403")>
    <InlineData(200, "javaScript", True, "may require javascript")>
    <InlineData(200, "", False, "Pages found : 0")>
    Public Sub ErrorsAndBlocking(status As Integer, reason As String, blocked As Boolean, message As String)
        Using site As New TestSite
            Dim body As String = If(reason = "javaScript", "<noscript>Please enable JavaScript to view this site.</noscript>", "<p>nothing here</p>")
            site.Add("/p.html", "<html>" & body & "</html>", status)
            Dim page As New IndexerUrlNew
            Assert.True(page.ProcessUrl(New Maps.MapSettings With {.StartUrl = site.Root}, site.Root & "p.html", True, 10, False).Result)
            Assert.Equal(status, page.StatusId)
            Assert.Equal(blocked, page.isBlocked)
            Assert.Equal(reason, page.Message)
            Assert.True(Logged(page, message))
        End Using
    End Sub

End Class
