Imports Newtonsoft.Json
Imports System.IO
Imports ICSharpCode.SharpZipLib.GZip
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Public Class FileHelpers

    Public Shared Sub writeObjectToFile(filename As String, data As Object)
        ' The whole path is lowercased, as getObjectFromFile does too, so a path written here and
        ' read there resolves alike on case-sensitive file systems.
        filename = filename.ToLower
        ' CreateText overwrites any existing file at that path.
        Using file As System.IO.StreamWriter = IO.File.CreateText(filename)
            Dim serializer As JsonSerializer = New JsonSerializer()
            serializer.Serialize(file, data)
        End Using

    End Sub

    Public Shared Sub CheckCreate(strPath As String)
        If IO.Directory.Exists(strPath) = False Then
            'We need to create the directory
            IO.Directory.CreateDirectory(strPath)
        End If
    End Sub

    Private Shared Sub GZipFile(Source As String, Destination As String)
        Dim fileToCompress As FileStream = File.OpenRead(Source)
        Dim compressedFile As FileStream = File.Create(Destination)
        Dim compressionStream As GZipOutputStream = New GZipOutputStream(compressedFile)

        ' An upper bound of 2048 gives 2049 bytes. Each write uses the count Read returned, so the
        ' exact size does not matter.
        Dim buffer As Byte() = New Byte(1024 * 2) {}
        Dim bytesRead As Integer = 1

        ' When Read returns 0, you have reached the end of the file.  
        Try
            ' bytesRead starts at 1 so the loop runs once. The final Read returns 0 and writes
            ' nothing.
            While bytesRead > 0
                bytesRead = fileToCompress.Read(buffer, 0, buffer.Length)
                compressionStream.Write(buffer, 0, bytesRead)
            End While
        Catch ex As Exception
            Throw
        Finally
            ' Closing the gzip stream first writes its trailer before the underlying file is
            ' closed.
            compressionStream.Close()
            fileToCompress.Close()
            compressedFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Puts each file directly in SourceFolder into sitemaps.zip in that same folder. Subfolders
    ''' are not included.
    ''' </summary>
    Public Shared Sub ZipSitemapFolder(SourceFolder As String)
        'zip er all up!
        Dim compressedFile As FileStream = File.Create(SourceFolder & "/sitemaps.zip")
        Dim compressionStream As ZipOutputStream = New ZipOutputStream(compressedFile)

        ' Headers stay in plain zip format, without Zip64 extensions.
        compressionStream.UseZip64 = UseZip64.Off

        Dim d As New DirectoryInfo(SourceFolder)
        For Each f As FileInfo In d.GetFiles()
            ' The archive is created before the listing, so it shows up in GetFiles and must be
            ' skipped to avoid zipping itself.
            If f.Name.ToLower <> "sitemaps.zip" Then
                Dim e As New ZipEntry(f.Name)
                ' Entries get the current time, not the source file's time.
                e.DateTime = DateTime.Now
                compressionStream.PutNextEntry(e)

                Dim buffer As Byte() = New Byte(4095) {}
                Using reader As Stream = File.OpenRead(f.FullName)
                    StreamUtils.Copy(reader, compressionStream, buffer)
                End Using
                compressionStream.CloseEntry()
            End If
        Next

        ' With IsStreamOwner False, Close only writes the zip's central directory, and
        ' compressedFile is closed separately on the next lines.
        compressionStream.IsStreamOwner = False

        compressionStream.Close()
        compressedFile.Close()

    End Sub

    ''' <summary>
    ''' Reads the lowercased path through MapWriters.FileManager and deserialises the JSON into T.
    ''' Errors are rethrown with their original stack.
    ''' </summary>
    Public Shared Async Function getObjectFromFile(Of T)(filename As String) As Task(Of T)
        Try
            filename = filename.ToLower
            Dim dir As New MapWriters.FileManager
            Dim json As String = Await dir.GetFile(filename)
            Return JsonConvert.DeserializeObject(Of T)(json)
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
