Imports Xunit
Imports xml.core

Public Class PageJobTests

    <Fact>
    Public Sub OrdinaryPage()
        Using site As New TestSite
            site.Add("/", "<html><head><title>Home</title><meta name=""description"" content=""About us""><meta name=""author"" content=""Ann""></head><body><a href=""/about.html"">a</a><a href=""contact"">c</a><img src=""/logo.png"" alt=""Logo""></body></html>")
            Dim map As New Maps.MapSettings With {.StartUrl = site.Root, .ImagesInclude = Maps.EnumImagesInclude.AllImages}
            Dim page As New IndexerUrlNew
            Assert.True(page.ProcessUrl(map, site.Root, True, 10, False).Result)
            Assert.Equal(200, page.StatusId)
            Assert.Equal("Home", page.PageTitle)
            Assert.Equal("About us", page.PageDescription)
            Assert.Equal("Ann", page.PageAuthor)
            Assert.Equal({site.Root & "about.html", site.Root & "contact"}, page.ChildUrls.ToArray())
            Assert.Equal("/logo.png", Assert.Single(page.Images).PageUrl)
            Assert.Contains(page.log, Function(l) l.message.StartsWith("Connection : Okay"))
        End Using
    End Sub

End Class
