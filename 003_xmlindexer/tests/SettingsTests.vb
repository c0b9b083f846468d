Imports System.IO
Imports Xunit
Imports xml.core.Maps

Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder with a random name under the temp path, because xUnit creates
    ''' a new class instance per test; Dispose deletes the folder with everything in it once the
    ''' test ends.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "xmlindexer-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>AppSettings.Settings and lorvotiaLegacy.Settings hold the same code; each is run, late bound.</summary>
    Private Shared Function Files(legacy As Boolean) As Object
        ' The return type is Object, so the calls on it in the tests are late bound; this lets one
        ' test body drive both classes without any shared type between them.
        If legacy Then Return New xml.indexer.lorvotiaLegacy.Settings Else Return New xml.indexer.AppSettings.Settings
    End Function

    Private Shared Function Sample() As MapSettings
        ' Every field that Text compares is set away from its default value, including an enum, a
        ' filter that holds regex characters and a nested FtpSettings. A round trip that loses any
        ' of them changes the compared string.
        Return New MapSettings With {.StartUrl = "http://site.test/", .MapName = "Site", .MaxThreads = 3, .ImagesInclude = EnumImagesInclude.TitleTag,
            .ExlcudeFilters = {"/private", "\?sort="}, .FtpSettings = New FtpSettings With {.FtpServer = "127.0.0.1", .FtpPort = 2121}}
    End Function

    Private Shared Function Text(m As MapSettings) As String
        ' The fields are flattened into one string so that a single Assert.Equal checks them all
        ' at once; the ?. operator makes a missing FtpSettings give empty parts instead of
        ' throwing.
        Return String.Join("|", m.StartUrl, m.MapName, m.MaxThreads, m.ImagesInclude, String.Join(",", m.ExlcudeFilters), m.FtpSettings?.FtpServer, m.FtpSettings?.FtpPort)
    End Function

    <Theory, InlineData(False), InlineData(True)>
    Public Sub SaveAndLoadSettings(legacy As Boolean)
        Dim file = Path.Combine(folder, "map.xml")
        Files(legacy).SaveSettings(Sample(), file)
        Assert.Equal(Text(Sample()), Text(Files(legacy).LoadSettings(Of MapSettings)(file)))
        ' The second save goes to the same path with a shorter document, so the test only passes
        ' if the file is replaced rather than added to.
        Files(legacy).SaveSettings(New MapSettings With {.MapName = "Second"}, file)
        Assert.Equal("Second", Files(legacy).LoadSettings(Of MapSettings)(file).MapName)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub SerialiseAndDeSerialiseSettings(legacy As Boolean)
        Dim xml As String = Files(legacy).SerialiseSettings(Sample())
        ' The test requires the returned text to start with an XML declaration that names utf-16,
        ' not utf-8.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-16""?>", xml)
        Assert.Equal(Text(Sample()), Text(Files(legacy).DeSerialiseSettings(Of MapSettings)(xml)))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub MissingOrBrokenGivesFreshSettings(legacy As Boolean)
        Dim broken = Path.Combine(folder, "broken.xml")
        File.WriteAllText(broken, "<MapSettings><MapName>cut")
        ' The expected value is a new MapSettings. A missing file, cut-off XML on disk, a cut-off
        ' string and an empty string must all give this value instead of throwing.
        Dim fresh = Text(New MapSettings)
        Assert.Equal(fresh, Text(Files(legacy).LoadSettings(Of MapSettings)(Path.Combine(folder, "missing.xml"))))
        Assert.Equal(fresh, Text(Files(legacy).LoadSettings(Of MapSettings)(broken)))
        Assert.Equal(fresh, Text(Files(legacy).DeSerialiseSettings(Of MapSettings)("<MapSettings><MapName>cut")))
        Assert.Equal(fresh, Text(Files(legacy).DeSerialiseSettings(Of MapSettings)("")))
    End Sub

End Class
