Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit
Imports xml.core
Imports xml.core.Indexer

''' <summary>
''' xUnit builds a new instance of this class for each test, so each test gets its own empty temp
''' folder and Dispose removes it afterwards.
''' </summary>
Public Class SettingsFileTests
    Implements IDisposable

    ' Lower case: writeObjectToFile lowercases the whole path.
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "xmlcore-" & Guid.NewGuid().ToString("n"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so it also removes the "empty" and "data" subfolders that the
        ' tests create.
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub DisplayUrlLeavesStartUrl()
        Dim m As New Maps.MapSummary With {.StartUrl = "http://Site.test/Path"}
        Assert.Equal("site.test/path", m.DisplayUrl)
        ' StartUrl keeps its original case.
        Assert.Equal("http://Site.test/Path", m.StartUrl)
        ' With no StartUrl set, DisplayUrl is an empty string rather than Nothing.
        Assert.Equal("", New Maps.MapSummary().DisplayUrl)
    End Sub

    <Fact>
    Public Sub GetSettingsReadsTheFileOnceWithDefaults()
        ' The settings are cached in a Shared field; clear it so this test makes the first call.
        GetType(SettingsController).GetField("_IndexerSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Dim empty = Directory.CreateDirectory(Path.Combine(folder, "empty")).FullName
        ' No indexer.settings.json exists here and the cache is empty, so the first read fails
        ' with FileNotFoundException or a subclass of it.
        Assert.ThrowsAny(Of FileNotFoundException)(Function() SettingsController.getSettings(empty))
        ' Only some fields are given: RequestTimeout is not a number and Key is empty.
        File.WriteAllText(Path.Combine(folder, "indexer.settings.json"), "{""endPoint"": ""http://127.0.0.1:1/jobs"", ""code"": ""c1"", ""SpiderTimeout"": 30, ""RequestTimeout"": ""abc"", ""Key"": """", ""CheckFrequency"": 9}")
        Dim s = SettingsController.getSettings(folder)
        ' Given values are kept and absent ones take defaults; the unreadable RequestTimeout comes
        ' back as 20, the empty Key as the placeholder, and CheckFrequency 9 as 2.
        Assert.Equal({"http://127.0.0.1:1/jobs", "c1", "", "", "30", "20", "YOUR_SALT_HERE", "YOUR_KEY_HERE", "2", "2"},
                     {s.endPoint, s.code, s.endPointTEST, s.codeTEST, CStr(s.SpiderTimeout), CStr(s.RequestTimeout), s.Salt, s.Key, CStr(s.CheckFrequency), CStr(s.MaxSpiders)})
        ' Once a read has succeeded, the same cached object is returned, even for the folder that
        ' failed before and for a call with no folder.
        Assert.Same(s, SettingsController.getSettings(empty))
        Assert.Same(s, SettingsController.getSettings())
    End Sub

    <Fact>
    Public Sub ZipSitemapFolder()
        File.WriteAllText(Path.Combine(folder, "sitemap.xml"), "<urlset/>")
        File.WriteAllText(Path.Combine(folder, "sitemap.txt"), "")
        ' A stale archive and a data subfolder sit next to the sitemap files, and neither may end
        ' up in the new zip.
        File.WriteAllText(Path.Combine(folder, "SITEMAPS.ZIP"), "old")
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(folder, "data")).FullName, "spider-data.json"), "[]")
        FileHelpers.ZipSitemapFolder(folder)
        Using zip As New ZipFile(Path.Combine(folder, "sitemaps.zip"))
            ' The archive holds exactly the two top-level sitemap files, by name only, with no
            ' folder prefix.
            Assert.Equal({"sitemap.txt", "sitemap.xml"}, zip.Cast(Of ZipEntry).Select(Function(e) e.Name).OrderBy(Function(n) n))
            Assert.Equal("<urlset/>", New StreamReader(zip.GetInputStream(zip.GetEntry("sitemap.xml"))).ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub WriteObjectToFile()
        ' The mixed-case name is written under the lowercased path, so it is read back as
        ' "data.json".
        FileHelpers.writeObjectToFile(Path.Combine(folder, "Data.JSON"), New Maps.FtpSettings With {.FtpServer = "127.0.0.1"})
        Dim back = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Maps.FtpSettings)(File.ReadAllText(Path.Combine(folder, "data.json")))
        ' Only FtpServer was set; FtpPort 21 and FtpFolder "/" are the defaults that survive the
        ' JSON round trip.
        Assert.Equal({"127.0.0.1", "21", "/"}, {back.FtpServer, CStr(back.FtpPort), back.FtpFolder})
    End Sub

End Class
