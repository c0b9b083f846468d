Imports System.Collections.Concurrent
Imports Xunit
Imports xml.core
Imports xml.core.Indexer
Imports xml.core.Url

Public Class ParserTests

    ''' <summary>
    ''' The page holds two h1 and two h2 tags. It also has a link repeated with a #top fragment, an
    ''' external nofollow link, a social link, an href with a space, an area and an iframe. It ends
    ''' with one internal and one outside image, two emails and a phone number.
    ''' </summary>
    Const Html As String = "<html><head><title>Home</title>" &
        "<meta name=""Description"" content=""About""><meta name=""keywords"" content=""k1,k2""><meta name=""author"" content=""Ann"">" &
        "<meta property=""og:title"" content=""OG""><meta name=""twitter:card"" content=""summary""><meta name=""generator"" content=""x"">" &
        "<meta name=""robots"" content=""noindex,nofollow""><meta http-equiv=""refresh"" content=""5; url=/next.html"">" &
        "<link rel=""canonical"" href=""/canon.html""></head><body><h1>One</h1><h1>Two</h1><h2>First</h2><h2>Second</h2>" &
        "<a href=""/a.html"" title=""A"">a</a><a href=""/a.html#top"" title=""A"">again</a><a href=""http://other.test/b"" rel=""external nofollow"">b</a>" &
        "<a href=""https://twitter.com/acme"">t</a><a href=""/bad page.html"">bad</a><area href=""/map.html""><iframe src=""/frame.html""></iframe>" &
        "<img src=""/i.png"" alt=""Alt"" title=""It""><img src=""http://other.test/x.png"">" &
        "<p>Mail info@site.test and sales@site.test or call +44 1234 567890</p></body></html>"

    Private Shared Async Function Parse() As Task(Of pageUrlResponse)
        Dim pr As New pageUrlResponse With {.Url = "http://site.test/dir/page.html", .pagecontent = Html}
        Await New pageParser().ParseFullPage(pr)
        Return pr
    End Function

    <Fact>
    Public Async Function ParseFullPage() As Task
        Dim pr = Await Parse()
        Assert.Equal("Home", pr.getAttributeValue("title"))
        ' "Description" is spelt with a capital in the markup yet is read under "description". The
        ' generator meta is not kept, so it reads "".
        Assert.Equal({"About", "k1,k2", "Ann", "OG", "summary"}, {"description", "keywords", "author", "og:title", "twitter:card"}.Select(Function(n) pr.getAttributeValue(n)))
        Assert.Equal("", pr.getAttributeValue("generator"))
        ' Every h1 is kept, but only the first h2.
        Assert.Equal({"One", "Two"}, pr.getAttributeValues("h1"))
        Assert.Equal({"First"}, pr.getAttributeValues("h2"))
        ' A refresh with a 5 second delay still counts as a redirect.
        Assert.True(pr.NoIndex And pr.NoFollow And pr.isRedirect)
        Assert.Equal("http://site.test/next.html", pr.RedirectUrl)
        Assert.Equal("http://site.test/canon.html", pr.canonicalUrl)
        ' The a.html#top link folds into a.html, and the href with a space yields no link. The
        ' tags come back as "a", "area" and "iFrame". A rel of "external nofollow" sets noFollow.
        Dim links = pr.links.OrderBy(Function(l) l.Url).Select(Function(l) $"{l.Url} {l.tag} {l.isInternal} {l.noFollow}")
        Assert.Equal({"http://other.test/b a False True", "http://site.test/a.html a True False", "http://site.test/frame.html iFrame True False",
                      "http://site.test/map.html area True False", "https://twitter.com/acme a False False"}, links)
        Assert.Equal("A", pr.links.Single(Function(l) l.Url.EndsWith("a.html")).title)
        Dim images = pr.images.OrderBy(Function(i) i.Url).Select(Function(i) $"{i.Url} {i.isInternal} {i.alt} {i.title}")
        ' The outside image has no alt or title, hence the two trailing spaces.
        Assert.Equal({"http://other.test/x.png False  ", "http://site.test/i.png True Alt It"}, images)
    End Function

    <Fact>
    Public Async Function ParseFullPageWithoutTags() As Task
        ' With no canonical link, canonicalUrl is the page url itself. A refresh with no "url="
        ' redirects to the same page.
        Dim pr As New pageUrlResponse With {.Url = "http://site.test/p", .pagecontent = "<p>plain</p><meta http-equiv=""refresh"" content=""0"">"}
        Await New pageParser().ParseFullPage(pr)
        Assert.False(pr.NoIndex Or pr.NoFollow)
        Assert.Equal("http://site.test/p", pr.canonicalUrl)
        Assert.True(pr.isRedirect)
        Assert.Equal("http://site.test/p", pr.RedirectUrl)
        Assert.Empty(pr.links)
        Assert.Empty(pr.images)
    End Function

    <Theory>
    <InlineData("<meta http-equiv=""Refresh"" content=""0; url=/n"">", "redirect http://site.test/n")>
    <InlineData("<a href=""/q?a=1&b=2+3,4"">q</a>", "link http://site.test/q?a=1&b=2+3,4")>
    <InlineData(Nothing, "")>
    Public Async Function ParserReusedOnAnotherPage(content As String, expected As String) As Task
        Dim parser As New pageParser()
        Await parser.ParseFullPage(New pageUrlResponse With {.Url = "http://site.test/", .pagecontent = Html})
        Dim pr As New pageUrlResponse With {.Url = "http://site.test/", .pagecontent = content}
        Await parser.ParseFullPage(pr)
        Assert.Equal(expected, pr.getAttributeValue("title") & If(pr.isRedirect, "redirect " & pr.RedirectUrl, "") & String.Join("", pr.links.Select(Function(l) "link " & l.Url)))
    End Function

    ''' <summary>
    ''' Items come in url and code pairs, and the description is "d" plus the code: ("x", 404) gives
    ''' BasicLink("x", 404, "d404").
    ''' </summary>
    Private Shared Function Checked(ParamArray items As Object()) As ConcurrentDictionary(Of String, BasicLink)
        Dim d As New ConcurrentDictionary(Of String, BasicLink)
        For i = 0 To items.Length - 1 Step 2
            d(CStr(items(i))) = New BasicLink(CStr(items(i)), CInt(items(i + 1)), "d" & items(i + 1))
        Next
        Return d
    End Function

    <Fact>
    Public Async Function ProcessLinks() As Task
        Dim pr = Await Parse()
        Dim p As New ProcessLinks
        p.setUrls(Checked("http://site.test/a.html", 200, "http://other.test/b", 404, "http://site.test/map.html", 301, "http://site.test/i.png", 204))
        Await p.processItem(New Maps.MapSettings, pr)
        ' linksStatus is the highest code among the page's checked links, here the 404.
        Assert.Equal(404, pr.linksStatus)
        Assert.Equal({"Missing or error 1", "Redirected 2", "Okay 4"}, p.ReportSummary.Select(Function(s) $"{s.name} {s.count}"))
        Dim frame = pr.links.Single(Function(l) l.Url.EndsWith("frame.html"))
        ' The frame url was not passed to setUrls, so it gets code 0 and "Not checked".
        Assert.Equal("0 Not checked", $"{frame.responseCode} {frame.responseDescription}")
        Assert.Equal("d404", pr.links.Single(Function(l) l.Url = "http://other.test/b").responseDescription)
    End Function

    <Fact>
    Public Async Function ProcessLinksKeepsHighestCodeAcrossPages() As Task
        Dim p As New ProcessLinks
        p.setUrls(Checked("http://site.test/x", 500))
        Dim first As New pageUrlResponse
        first.links.Add(New htmllink With {.Url = "http://SITE.test/X"})
        Await p.processItem(New Maps.MapSettings, first)
        Dim second As New pageUrlResponse
        Await p.processItem(New Maps.MapSettings, second)
        Assert.Equal(500, first.links.Single().responseCode)
        ' The second page has no links, yet it gets 500. The highest code is kept on the
        ' ProcessLinks instance between pages.
        Assert.Equal(500, second.linksStatus)
    End Function

    <Fact>
    Public Async Function ProcessContacts() As Task
        Dim pages As New ConcurrentDictionary(Of String, pageUrlResponse)
        pages("1") = Await Parse()
        Dim other As New pageUrlResponse
        other.links.Add(New htmllink With {.Url = "https://www.facebook.com/acme/"})
        pages("2") = other
        Dim c As New ProcessContacts
        c.Process(New Maps.MapSettings, pages)
        ' The private field "str" is read by reflection, because the results are not exposed.
        Dim found = CType(GetType(ProcessContacts).GetField("str", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(c), Dictionary(Of String, String))
        ' One value is kept per key: info@ but not sales@, and the twitter link but not the
        ' facebook link on page 2.
        Assert.Equal({"email info@site.test", "phone +44 1234 567890", "social https://twitter.com/acme"}, found.OrderBy(Function(k) k.Key).Select(Function(k) $"{k.Key} {k.Value}"))
    End Function

    <Theory>
    <InlineData(Maps.EnumImagesInclude.DoNotInclude, 0)>
    <InlineData(Maps.EnumImagesInclude.AllImages, 2)>
    Public Async Function ProcessWebCleaner(images As Maps.EnumImagesInclude, imagesKept As Integer) As Task
        Dim pr = Await Parse()
        Dim p As New ProcessLinks
        p.setUrls(Checked("http://site.test/a.html", 200, "http://other.test/b", 404, "http://site.test/map.html", 301))
        Await p.processItem(New Maps.MapSettings, pr)
        Await New ProcessWebCleaner().processItem(New Maps.MapSettings With {.ImagesInclude = images}, pr)
        ' Only title, description, keywords, author and the two h1 values stay. og:title,
        ' twitter:card and h2 are removed, and the h1 entries come first.
        Assert.Equal({"h1", "h1", "title", "description", "keywords", "author"}, pr.attributes.Select(Function(a) a.propertyName))
        ' Only the links with a 404 and a 301 remain. The 200 link and the unchecked ones are
        ' removed.
        Assert.Equal({"http://other.test/b", "http://site.test/map.html"}, pr.links.Select(Function(l) l.Url).OrderBy(Function(u) u))
        ' Images are cleared with DoNotInclude and both are kept with AllImages.
        Assert.Equal(imagesKept, pr.images.Count)
    End Function

End Class
