' Stores and fetches files in the "sitemaps" container of Azure Blob Storage, using a connection
' string read from an environment variable. Every public method first gets the container client
' from getStorageConnection, which creates it once per instance and reuses it after that.
' getObjectFromFile creates a fresh instance, downloads a blob as text and deserializes it as JSON
' into the requested type.
Imports System.Threading.Tasks
Imports Azure.Storage.Blobs
Imports Azure.Storage.Blobs.Specialized
Imports Azure.Storage.Blobs.Models
Imports Azure
Imports System.IO
Imports System.Environment
Namespace MapWriters
Public Class FileManager
    ''' <summary>
    ''' This is the lazily created container client shared by all calls on this instance, and
    ''' objLock guards its creation.
    ''' </summary>
    Dim _container As BlobContainerClient
    Dim objLock As New Object
    Private Async Function getStorageConnection() As Task(Of Azure.Storage.Blobs.BlobContainerClient)


        Dim _ConnectionStorage As String = ""

        ' The lock makes concurrent callers on one instance build only a single client.
        SyncLock objLock
            If _container Is Nothing Then

                If String.IsNullOrEmpty(_ConnectionStorage) Then
                    _ConnectionStorage = GetEnvironmentVariable("_ConnectionStorage")
                End If

                Me._container = New BlobContainerClient(_ConnectionStorage, "sitemaps")
            End If
        End SyncLock
        Return _container
    End Function

    Public Async Function PurgeOldFiles() As Task

        Dim container As BlobContainerClient = Await getStorageConnection()

        Dim retVal As Azure.Pageable(Of BlobItem) = container.GetBlobs(BlobTraits.Metadata, BlobStates.All)
        For Each Item As BlobItem In retVal
            ' The cutoff is eight days before the current UTC time, so a blob modified nine days
            ' ago matches and one modified seven days ago does not.
            If Item.Properties.LastModified < DateTime.UtcNow.AddDays(-8) Then

            End If
        Next

    End Function
    Public Async Function PutFile(ByVal sourceFile As String, ByVal Destination As String) As Task

        Dim container As BlobContainerClient = Await getStorageConnection()
        Dim blob As BlobClient = container.GetBlobClient(Destination)


        ' sourceFile is a local path, and overwrite replaces any blob already at Destination.
        Await blob.UploadAsync(sourceFile, overwrite:=True)

    End Function

    Public Async Function GetFile(ByVal file As String, ByVal s As Stream) As Task

        Dim container As BlobContainerClient = Await getStorageConnection()
        Dim blob As BlobBaseClient = container.GetBlobClient(file)


        ' DownloadTo writes synchronously into the caller's stream, and the caller keeps ownership
        ' of that stream.
        blob.DownloadTo(s)

    End Function
    Public Async Function GetFile(ByVal file As String) As Task(Of String)
        Dim container As BlobContainerClient = Await getStorageConnection()
        Dim blob As BlobBaseClient = container.GetBlobClient(file)


        Dim resp As Azure.Response(Of BlobDownloadInfo) = blob.Download

        Dim content As System.IO.Stream
        content = resp.Value().Content()


        ' The whole blob is read as text, and then both the reader and the download stream are
        ' closed.
        Dim reader As New StreamReader(content)
        Dim text As String
        text = reader.ReadToEnd()
        reader.Close()
        content.Close()
        Return text
    End Function
    Public Async Function fileExists(ByVal file As String) As Task(Of Boolean)
        Dim container As BlobContainerClient = Await getStorageConnection()
        Dim blob As BlobBaseClient = container.GetBlobClient(file)


        Dim resp As Azure.Response(Of Boolean) = Await blob.ExistsAsync()

        Return resp.Value


    End Function
    Public Shared Async Function getObjectFromFile(Of T)(ByVal filename As String) As Task(Of T)
        ' Blob names are case-sensitive, so only lowercase blob names can be found through this
        ' method.
        filename = filename.ToLower
        Dim fm As New FileManager
        Dim strFile As String = Await fm.GetFile(filename)


        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(strFile)


    End Function
End Class
End Namespace
