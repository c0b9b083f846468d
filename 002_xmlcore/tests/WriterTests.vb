Imports System.IO
Imports System.Xml
Imports Xunit
Imports xml.core
Imports xml.core.Business.writers
Imports xml.core.Maps
Imports xml.core.Url

''' <summary>
''' Runs the sitemap and report writers over fixed pages and checks the files they write; each
''' folder made by NewFolder is deleted in Dispose.
''' </summary>
Public Class WriterTests
    Implements IDisposable

    ''' <summary>
    ''' Elements of the sitemap and of the image extension are looked up with these namespaces.
    ''' </summary>
    Shared ReadOnly S As XNamespace = "http://www.sitemaps.org/schemas/sitemap/0.9"
    Shared ReadOnly I As XNamespace = "http://www.google.com/schemas/sitemap-image/1.1"

    ''' <summary>
    ''' A small sitemap schema: loc is required, lastmod must be a date, changefreq one of the
    ''' listed words, priority a decimal from 0 to 1, and elements from other namespaces such as
    ''' images are allowed without checks.
    ''' </summary>
    Const Xsd As String = "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema' targetNamespace='http://www.sitemaps.org/schemas/sitemap/0.9' elementFormDefault='qualified'>" &
        "<xs:element name='urlset'><xs:complexType><xs:sequence><xs:element name='url' minOccurs='0' maxOccurs='unbounded'><xs:complexType><xs:sequence>" &
        "<xs:element name='loc' type='xs:anyURI'/><xs:element name='lastmod' type='xs:date' minOccurs='0'/>" &
        "<xs:element name='changefreq' minOccurs='0'><xs:simpleType><xs:restriction base='xs:string'><xs:pattern value='always|hourly|daily|weekly|monthly|yearly|never'/></xs:restriction></xs:simpleType></xs:element>" &
        "<xs:element name='priority' minOccurs='0'><xs:simpleType><xs:restriction base='xs:decimal'><xs:minInclusive value='0'/><xs:maxInclusive value='1'/></xs:restriction></xs:simpleType></xs:element>" &
        "<xs:any namespace='##other' processContents='lax' minOccurs='0' maxOccurs='unbounded'/></xs:sequence></xs:complexType></xs:element></xs:sequence></xs:complexType></xs:element></xs:schema>"

    ''' <summary>
    ''' Holds every folder handed out during the test so that Dispose can remove them all.
    ''' </summary>
    Private ReadOnly folders As New List(Of String)

    Private Function NewFolder() As String
        folders.Add(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "xmlcore-" & Guid.NewGuid().ToString("N"))).FullName)
        Return folders.Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each folder is deleted recursively with everything the writers put in it.
        folders.ForEach(Sub(f) Directory.Delete(f, True))
    End Sub

    Private Shared Function Map() As MapSettings
        ' Frequency is capitalised here, but the sitemap expects it lowercased; LicenseFile
        ' becomes the license of each image.
        Return New MapSettings With {.StartUrl = "http://site.test/", .Title = "Site", .Description = "Desc", .ImagesInclude = EnumImagesInclude.AllImages,
            .ModifiedDateType = EnumModifiedDate.ServerDate, .Frequency = "Weekly", .Priority = "0.8", .LicenseFile = "http://site.test/licence"}
    End Function

    Private Shared Function Pages() As pageUrlResponse()
        ' The home page is in the sitemap and has a title with "&", two sitemap images, one image
        ' that is not in the sitemap, a broken link and an SEO warning.
        Dim home As New pageUrlResponse With {.Url = "http://site.test/", .sitemap = True, .responseCode = 200, .responseDescription = "OK", .DateModified = "2024-03-05"}
        home.addAttribute("title", "Home & co") : home.addAttribute("description", "About") : home.addAttribute("h1", "Welcome")
        home.images.Add(New htmlimage("http://site.test/a.png", "Alt A", "") With {.sitemap = True})
        home.images.Add(New htmlimage("http://site.test/b.png", "Alt B", "Title B") With {.sitemap = True, .Location = "Leeds"})
        home.images.Add(New htmlimage("http://site.test/off.png", "Off", "Off"))
        home.links.Add(New htmllink With {.Url = "http://site.test/gone", .responseCode = 404, .responseDescription = "Not Found"})
        home.seoLog.Add(New LogItem With {.state = logItemState.warning, .message = "Title too short"})
        ' The hidden page is not flagged for the sitemap, while the moved page is flagged even
        ' though it answers 301.
        Dim hidden As New pageUrlResponse With {.Url = "http://site.test/hidden.html", .responseCode = 404, .responseDescription = "Not Found"}
        Dim moved As New pageUrlResponse With {.Url = "http://site.test/moved.html", .sitemap = True, .responseCode = 301, .responseDescription = "Moved"}
        Return {home, hidden, moved}
    End Function

    <Fact>
    Public Async Function WritesEveryFileFromTheDataFile() As Task
        Dim folder = NewFolder()
        ' Pages go through a JSON data file in the folder, so the writers see what was read back
        ' rather than the objects themselves.
        Dim json As New JsonStreamManager(folder)
        json.Startwriting()
        For Each p In Pages()
            json.writeObject(p)
        Next
        json.FinishWriting()

        Dim writers As iWriter() = {New SitemapXmlWriter, New SitemapRssWriter, New SitemapTextWriter, New SitemapHtmlWriter, New ReportSitemapWriter,
                                    New ReportWriter, New ReportLinkWriter, New ReportSeoTitles, New ReportSeoWriter}
        For Each w In writers
            ' The third argument is the folder of the assembly holding pageParser, ending in a
            ' separator.
            Await w.Start(Map(), folder, Path.GetDirectoryName(GetType(pageParser).Assembly.Location) & Path.DirectorySeparatorChar)
        Next
        Dim read As New List(Of String)
        ' All writers are started first, then each page read back is given to every writer in
        ' turn, and only after the last page are the writers finished and reading closed.
        json.StartReading()
        While json.read
            read.Add(json.currentPage.Url)
            For Each w In writers
                Await w.writeItem(json.currentPage)
            Next
        End While
        For Each w In writers
            Await w.Finish()
        Next
        json.finishReading()
        ' The data file gives the pages back in the order they were written.
        Assert.Equal(Pages().Select(Function(p) p.Url), read)

        ' The validating reader throws on a schema error, so a successful load is itself the
        ' check.
        Dim settings As New XmlReaderSettings With {.ValidationType = ValidationType.Schema}
        settings.Schemas.Add(Nothing, XmlReader.Create(New StringReader(Xsd)))
        Dim xml As XDocument
        Using r = XmlReader.Create(Path.Combine(folder, "sitemap.xml"), settings)
            xml = XDocument.Load(r)
        End Using
        Dim urls = xml.Root.Elements(S + "url").ToList()
        ' Only pages flagged for the sitemap are listed: the hidden page is left out, but the 301
        ' page is kept.
        Assert.Equal({"http://site.test/", "http://site.test/moved.html"}, urls.Select(Function(u) u.Element(S + "loc").Value))
        ' With ServerDate, lastmod comes from DateModified, and "Weekly" is written as "weekly".
        Assert.Equal({"2024-03-05", "weekly", "0.8"}, {"lastmod", "changefreq", "priority"}.Select(Function(n) urls(0).Element(S + n).Value))
        ' Maps each image loc to its remaining children as name=value pairs joined by "|"; off.png
        ' is not flagged for the sitemap, so two images remain.
        Dim images = urls(0).Elements(I + "image").ToDictionary(Function(e) e.Element(I + "loc").Value, Function(e) String.Join("|", e.Elements().Skip(1).Select(Function(c) c.Name.LocalName & "=" & c.Value)))
        Assert.Equal(2, images.Count)
        ' a.png has an empty title, so its alt text is used for both title and caption, and the
        ' license comes from LicenseFile.
        Assert.Equal("title=Alt A|caption=Alt A|license=http://site.test/licence", images("http://site.test/a.png"))
        ' b.png keeps its own title, takes the alt text as caption and turns Location into
        ' geo_location.
        Assert.Equal("title=Title B|caption=Alt B|geo_location=Leeds|license=http://site.test/licence", images("http://site.test/b.png"))

        Dim rss = XDocument.Load(Path.Combine(folder, "sitemap.rss")).Root.Element("channel")
        Assert.Equal("Site", rss.Element("title").Value)
        ' Unlike sitemap.xml, the RSS feed lists all three pages, including the hidden one.
        Assert.Equal(Pages().Select(Function(p) p.Url), rss.Elements("item").Select(Function(e) e.Element("link").Value))
        ' The first item's children after the first two are the title, the description and a
        ' pubDate in the form "Tue, 05 Mar 2024 00:00:00 Z".
        Assert.Equal("Home & co|About|Tue, 05 Mar 2024 00:00:00 Z", String.Join("|", rss.Element("item").Elements().Skip(2).Select(Function(e) e.Value)))

        ' The text sitemap has one sitemap URL per line, each ending in CRLF.
        Assert.Equal("http://site.test/" & vbCrLf & "http://site.test/moved.html" & vbCrLf, File.ReadAllText(Path.Combine(folder, "sitemap.txt")))

        Dim text = Function(name As String) File.ReadAllText(Path.Combine(folder, name))
        Dim html = text("sitemap.html")
        Assert.Contains("<title>HTML Sitemap</title>", html)
        ' The link text is the HTML-encoded page title, so "Home & co" becomes "Home &amp; co".
        Assert.Contains("<li><a href=""http://site.test/""><span class=""title"">Home &amp; co</span></a></li>", html)
        ' A page with no title shows its URL as the link text.
        Assert.Contains("<li><a href=""http://site.test/moved.html""><span class=""title"">http://site.test/moved.html</span></a></li>", html)
        Assert.DoesNotContain("hidden", html)
        For Each name In {"sitemap.html", "report-sitemap.html", "report.html", "report-links.html", "report-seo-content.html", "report-seo-tags.html"}
            ' Each HTML file has a doctype, a title of letters and spaces, a table, and closing
            ' body and html tags, with an optional one-line comment before and after; lists are
            ' rewritten as tables so the list-based sitemap also matches.
            Assert.Matches("(?s)^(<!--[^\n]*-->)?<!DOCTYPE html>.*<title>[A-Za-z ]+</title>.*<table>.*</table></body>\s*</html>\s*(<!--[^\n]*-->)?$", text(name).Replace("<ul>", "<table>").Replace("</ul>", "</table>"))
        Next
        Dim pagesIn = Function(name As String) String.Join(" ", Pages().Where(Function(p) text(name).Contains(">" & p.Url & "<")).Select(Function(p) p.Url.Substring(16)))
        ' The sitemap report and the main report list all three pages; the link and SEO reports
        ' list only the home page.
        Assert.Equal({"/ /hidden.html /moved.html", "/ /hidden.html /moved.html", "/", "/", "/"}, {"report-sitemap.html", "report.html", "report-links.html", "report-seo-content.html", "report-seo-tags.html"}.Select(pagesIn))
        ' A 404 page is marked with the octagon icon in the sitemap report, and a 301 page with
        ' the triangle icon in the main report.
        Assert.Contains("<i class=""bi-exclamation-octagon""></i> 404 Not Found", text("report-sitemap.html"))
        Assert.Contains("<i class=""bi-exclamation-triangle""></i> 301 Moved", text("report.html"))
        ' The broken link on the home page is listed with its status code and description.
        Assert.Contains("http://site.test/gone</td><td class="""">404 Not Found", text("report-links.html"))
        Assert.Contains("<td class=""c0"">Home &amp; co</td>", text("report-seo-content.html"))
        Assert.Contains("Title too short", text("report-seo-tags.html"))
    End Function

    ''' <summary>
    ''' Runs a single SitemapXmlWriter through Start, writeItem for each page and Finish in a new
    ''' folder, then returns the root element of the file it wrote.
    ''' </summary>
    Private Async Function SitemapXml(map As MapSettings, ParamArray pages As pageUrlResponse()) As Task(Of XElement)
        Dim folder = NewFolder()
        Dim w As New SitemapXmlWriter
        Await w.Start(map, folder, "")
        For Each p In pages
            Await w.writeItem(p)
        Next
        Await w.Finish()
        Return XDocument.Load(Path.Combine(folder, "sitemap.xml")).Root
    End Function

    ''' <summary>
    ''' NoDate writes no lastmod; ServerDate uses the page date unless userDateModified is set;
    ''' CustomDate uses the map's ModifiedDate of 2023-12-31; TodaysDate uses the local date.
    ''' </summary>
    <Theory>
    <InlineData(EnumModifiedDate.NoDate, "", "")>
    <InlineData(EnumModifiedDate.ServerDate, "", "2024-03-05")>
    <InlineData(EnumModifiedDate.ServerDate, "2024-01-02", "2024-01-02")>
    <InlineData(EnumModifiedDate.CustomDate, "", "2023-12-31")>
    <InlineData(EnumModifiedDate.TodaysDate, "", "today")>
    Public Async Function LastmodByModifiedDateType(type As EnumModifiedDate, userDate As String, expected As String) As Task
        Dim m = Map()
        m.ModifiedDateType = type
        m.ModifiedDate = New Date(2023, 12, 31)
        Dim root = Await SitemapXml(m, New pageUrlResponse With {.Url = "http://site.test/", .sitemap = True, .DateModified = "2024-03-05", .userDateModified = userDate})
        Dim lastmod = root.Element(S + "url").Element(S + "lastmod")
        ' The "today" marker is swapped for the current date, and a missing lastmod counts as "".
        Assert.Equal(expected.Replace("today", Date.Now.ToString("yyyy-MM-dd")), If(lastmod?.Value, ""))
    End Function

    ''' <summary>
    ''' A page value wins over the map value; "" or "default" on the page falls back to the map;
    ''' "none" or "not set" drops the element, so "none" on the page hides the map's "weekly", and
    ''' frequencies are lowercased.
    ''' </summary>
    <Theory>
    <InlineData("", "Weekly", "weekly", "", "0.8", "0.8")>
    <InlineData("default", "Monthly", "monthly", "default", "0.6", "0.6")>
    <InlineData("default", "none", "", "default", "not set", "")>
    <InlineData("none", "weekly", "", "not set", "0.8", "")>
    <InlineData("Daily", "weekly", "daily", "0.3", "0.8", "0.3")>
    <InlineData("", "not set", "", "", "", "")>
    Public Async Function ChangefreqAndPriority(pageFreq As String, mapFreq As String, freq As String, pagePriority As String, mapPriority As String, priority As String) As Task
        Dim m = Map()
        m.Frequency = mapFreq
        m.Priority = mapPriority
        Dim root = Await SitemapXml(m, New pageUrlResponse With {.Url = "http://site.test/", .sitemap = True, .frequency = pageFreq, .priority = pagePriority})
        Dim url = root.Element(S + "url")
        Assert.Equal({freq, priority}, {"changefreq", "priority"}.Select(Function(n) If(url.Element(S + n)?.Value, "")))
    End Function

    <Fact>
    Public Async Function ImageTitleCaptionAndLicence() As Task
        Dim page As New pageUrlResponse With {.Url = "http://site.test/", .sitemap = True}
        ' The user fields win over the scraped ones: userTitle over Title, userAlt as caption,
        ' userLocation as geo_location, and the image's License over the map's LicenseFile.
        page.images.Add(New htmlimage("http://site.test/u.png", "Alt", "Title") With {.sitemap = True, .userTitle = "User title", .userAlt = "User alt", .userLocation = "York", .License = "Own"})
        Dim image = (Await SitemapXml(Map(), page)).Element(S + "url").Element(I + "image")
        Assert.Equal("loc=http://site.test/u.png|title=User title|caption=User alt|geo_location=York|license=Own", String.Join("|", image.Elements().Select(Function(c) c.Name.LocalName & "=" & c.Value)))

        Dim m = Map()
        m.ImagesInclude = EnumImagesInclude.DoNotInclude
        Dim root = Await SitemapXml(m, page)
        ' With DoNotInclude, the root declares no image namespace and no image elements are
        ' written.
        Assert.Null(root.Attribute(XNamespace.Xmlns + "image"))
        Assert.Empty(root.Descendants(I + "image"))
    End Function

    <Fact>
    Public Async Function UnreadableDateKeepsEntriesApartAndPubDateIsInvariant() As Task
        Dim culture = Globalization.CultureInfo.CurrentCulture
        ' Under German culture, a culture-bound format would give German day and month names, so
        ' the expected English pubDate shows that an invariant format is used.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim pages = {New pageUrlResponse With {.Url = "http://site.test/a", .sitemap = True, .DateModified = "soon"},
                         New pageUrlResponse With {.Url = "http://site.test/b", .sitemap = True, .DateModified = "2024-03-05"}}
            ' An unreadable date such as "soon" does not drop or merge entries: both URLs are
            ' still written.
            Assert.Equal(2, (Await SitemapXml(Map(), pages)).Elements(S + "url").Count())
            Dim folder = NewFolder()
            Dim w As New SitemapRssWriter
            Await w.Start(Map(), folder, "")
            For Each p In pages
                Await w.writeItem(p)
            Next
            Await w.Finish()
            Dim items = XDocument.Load(Path.Combine(folder, "sitemap.rss")).Root.Element("channel").Elements("item")
            ' The item with the unreadable date has no pubDate, while the other one has the
            ' English form.
            Assert.Equal({"", "Tue, 05 Mar 2024 00:00:00 Z"}, items.Select(Function(e) If(e.Element("pubDate")?.Value, "")))
        Finally
            ' The culture is restored even if an assertion fails, so later tests are not affected.
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Function

    <Fact>
    Public Async Function ReportsEncodePageTextAndSurviveAFailedStart() As Task
        Dim folder = NewFolder()
        ' The URL holds "&" and "<", and the SEO message holds a script tag, so both must come out
        ' HTML-encoded in the report.
        Dim page As New pageUrlResponse With {.Url = "http://site.test/?a=1&b=<i>", .responseCode = 200, .responseDescription = "OK"}
        page.seoLog.Add(New LogItem With {.state = logItemState.warning, .message = "<script>x</script>"})
        Dim w As New ReportSeoWriter
        Await w.Start(Map(), folder, Path.GetDirectoryName(GetType(pageParser).Assembly.Location) & Path.DirectorySeparatorChar)
        Await w.writeItem(page)
        Await w.Finish()
        Dim html = File.ReadAllText(Path.Combine(folder, "report-seo-tags.html"))
        Assert.Contains("http://site.test/?a=1&amp;b=&lt;i&gt;", html)
        Assert.Contains("&lt;script&gt;x&lt;/script&gt;", html)

        Dim failed As New ReportSitemapWriter
        ' Start points at a folder that does not exist; the test passes as long as the later
        ' writeItem and Finish calls do not throw.
        Await failed.Start(Map(), Path.Combine(folder, "missing"), "")
        Await failed.writeItem(page)
        Await failed.Finish()
    End Function

End Class
