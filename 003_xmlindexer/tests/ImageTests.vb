Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Xunit

Public Class ImageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp folder, named with a new GUID in "N" form. The trailing
    ''' separator lets every test build paths by plain string concatenation, as in Folder &amp;
    ''' "t.jpg".
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "imgtest-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so every test starts with an empty folder.
    ''' Dispose removes that folder recursively.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Returns the PNG bytes of a solid red bitmap of the given size. The red fill is what the
    ''' green-channel check in CreateThumbnailFitsOrFills relies on.
    ''' </summary>
    Private Shared Function Png(w As Integer, h As Integer) As Byte()
        Using b As New Bitmap(w, h), g = Graphics.FromImage(b), ms As New MemoryStream
            g.Clear(Color.Red)
            b.Save(ms, ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Asserts that the file really is JPEG whatever its extension, then returns its size. Using
    ''' disposes the image, releasing the file lock before Dispose deletes the folder.
    ''' </summary>
    Private Shared Function Jpeg(file As String) As Size
        Using img = Image.FromFile(file)
            Assert.Equal(ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
            Return img.Size
        End Using
    End Function

    <Fact>
    Public Sub GetImagesSavesThumbnails()
        Using site As New TestSite
            site.Add("/a.png", Png(600, 400), 200, "image/png")
            site.Add("/b.png", Png(100, 50), 200, "image/png")
            Dim domain = site.Root.TrimEnd("/"c)
            Dim dt As New DataTable
            dt.Columns.Add("PageUrl")
            For Each u In {"a.png", "b.png", "old.png"}
                dt.Rows.Add(u)
            Next
            ' old.png already exists on disk. The test expects GetImages to leave it untouched and
            ' never request it from the site.
            File.WriteAllText(Folder & ImageProcessor.getFilename(domain & "/old.png"), "kept")
            Dim p As New ImageProcessor, raised = 0
            ' The handler counts raises, and the assertion expects ImagesDownloaded once per
            ' GetImages call, not once per image.
            AddHandler p.ImagesDownloaded, Sub() raised += 1
            p.GetImages(domain, dt, Folder)
            Assert.Equal(1, raised)
            ' 600x400 must scale by half to fit a 300 box, giving 300x200. The 100x50 image is
            ' already inside the limit and keeps its size.
            Assert.Equal(New Size(300, 200), Jpeg(Folder & ImageProcessor.getFilename(domain & "/a.png")))
            Assert.Equal(New Size(100, 50), Jpeg(Folder & ImageProcessor.getFilename(domain & "/b.png")))
            Assert.Equal("kept", File.ReadAllText(Folder & ImageProcessor.getFilename(domain & "/old.png")))
            Assert.DoesNotContain("/old.png", site.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub FileNameHoldsNoSchemeColonOrQuery()
        ' Expected mapping: the scheme is dropped, '.', ':', '/' and '?' become '_', '=' stays,
        ' and ".jpg" is appended.
        Assert.Equal("site_test_8080_a_png_v=1.jpg", ImageProcessor.getFilename("https://site.test:8080/a.png?v=1"))
    End Sub

    ''' <summary>
    ''' For the 400x600 source, preserving the ratio scales by 0.5 to 200x300. Without preserving
    ''' it, the image is stretched to 300x300.
    ''' </summary>
    <Theory>
    <InlineData(True, 200, 300)>
    <InlineData(False, 300, 300)>
    Public Sub GetImageFitsWithin300(preserve As Boolean, w As Integer, h As Integer)
        Using site As New TestSite
            site.Add("/tall.png", Png(400, 600), 200, "image/png")
            Dim p As New ImageProcessor With {.preserveAspectRatio = preserve}
            Assert.True(p.GetImage(site.Root & "tall.png", Folder & "t.jpg"))
            Assert.Equal(New Size(w, h), Jpeg(Folder & "t.jpg"))
        End Using
    End Sub

    <Fact>
    Public Sub BrokenImageGivesFalse()
        Using site As New TestSite
            site.Add("/broken.png", "not an image", 200, "image/png")
            Dim p As New ImageProcessor
            Assert.False(p.GetImage(site.Root & "broken.png", Folder & "x.jpg"))
            ' A path the TestSite never registered must also give False. Neither failure may leave
            ' an output file behind.
            Assert.False(p.GetImage(site.Root & "missing.png", Folder & "x.jpg"))
            Assert.False(File.Exists(Folder & "x.jpg"))
        End Using
    End Sub

    <Theory>
    <InlineData(False, 200, 150)>
    <InlineData(True, 200, 200)>
    Public Sub CreateThumbnailFitsOrFills(fill As Boolean, w As Integer, h As Integer)
        ' 800x600 into a 200x200 box: fitting scales by 0.25 to 200x150, while fill gives the full
        ' 200x200. Although out.png is passed, the assertions read out.jpg.
        File.WriteAllBytes(Folder & "in.png", Png(800, 600))
        Assert.True(New ImageResizer.ImageResizer().CreateThumbnail(Folder & "in.png", Folder & "out.png", 200, 200, fill))
        Assert.Equal(New Size(w, h), Jpeg(Folder & "out.jpg"))
        Using b As New Bitmap(Folder & "out.jpg")
            ' The bottom-right pixel must come from the red source (low green), showing the
            ' picture reaches the corner.
            Assert.True(b.GetPixel(w - 1, h - 1).G < 60, "the picture covers the whole thumbnail")
        End Using
    End Sub

    <Fact>
    Public Sub DownloadImagesWritesEachImageOfTheList()
        Using site As New TestSite
            Dim one = Png(10, 10), two = Png(20, 10)
            site.Add("/i/one.png", one, 200, "image/png")
            site.Add("/two.png", two, 200, "image/png")
            ' Paths are relative and are resolved against StartUrl. /gone.png is unregistered, and
            ' each file is named by its last path segment, even the one under /i/.
            Dim images = {"/i/one.png", "/gone.png", "/two.png"}.Select(Function(u) New xml.core.Url.MapUrl With {.PageUrl = u}).ToList()
            Dim m As New EditorManager
            m.DownloadImages(Folder, New xml.core.Maps.MapSettings With {.StartUrl = site.Root}, images)
            Assert.Equal(one, File.ReadAllBytes(Folder & "one.png"))
            Assert.Equal(two, File.ReadAllBytes(Folder & "two.png"))
            Assert.False(File.Exists(Folder & "gone.png"))
        End Using
    End Sub

End Class
