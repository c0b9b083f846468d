Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

Public Class ZipTests
    Implements IDisposable

    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "xmlindexer-" & Guid.NewGuid().ToString("N"))).FullName & Path.DirectorySeparatorChar

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Function Entries(zipFile As String, password As String) As String
        Using zip As New ZipFile(zipFile)
            zip.Password = password
            ' Entries are sorted by name, so the expected string does not depend on their order in
            ' the archive. Each entry becomes "name crypted content", and the entries are joined
            ' with "|".
            Return String.Join("|", zip.Cast(Of ZipEntry).OrderBy(Function(e) e.Name).Select(Function(e) $"{e.Name} {e.IsCrypted} {New StreamReader(zip.GetInputStream(e)).ReadToEnd()}"))
        End Using
    End Function

    <Theory>
    <InlineData(Nothing, "False")>
    <InlineData("", "False")>
    <InlineData("s3cret", "True")>
    Public Sub ZipFiles(password As String, crypted As String)
        File.WriteAllText(folder & "sitemap.xml", "<urlset/>")
        File.WriteAllText(folder & "empty.txt", "")
        ' The folder also holds old.zip, the sub folder and the output maps.zip itself, but only
        ' empty.txt and sitemap.xml are expected. ZipFiles must therefore leave out zip files and
        ' subfolders.
        File.WriteAllText(folder & "old.zip", "old")
        Directory.CreateDirectory(folder & "sub")
        Dim zipFile = folder & "maps.zip"
        Assert.True(New xml.indexer.MapWriters.MapWriter().ZipFiles(folder, zipFile, password))
        Assert.Equal($"empty.txt {crypted} |sitemap.xml {crypted} <urlset/>", Entries(zipFile, password))
        ' Nothing and "" both give entries without encryption; when a password is set, reading
        ' without it must fail.
        If password <> "" Then Assert.ThrowsAny(Of Exception)(Function() Entries(zipFile, Nothing))
    End Sub

End Class
