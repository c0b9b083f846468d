' Wraps the editor data layer for maps. Read calls pass straight through to the DAL, save calls
' write URLs, relationships, pages and images back, and DownloadImages fetches image files over
' HTTP. SaveUrls ties every write in one call to a single new batch id, so the relationship rows,
' the added or updated URLs, the deletion marking and the relationship cleanup all share it.
' getAllUrls goes the other way, rebuilding each URL's child list from the stored parent and child
' pairs.
#Region " Imports "

Imports xml.indexer.Editor.data
Imports xml.core
Imports System.Data
Imports xml.core.Maps
Imports xml.core.Url
Imports System.Threading.Tasks
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq

#End Region

Public Class EditorManager
#Region " Private Variables "

    ''' <summary>
    ''' Created once in the constructor and reused by every instance method.
    ''' </summary>
    Private DAL As Editor.data.DAL
    ''' <summary>
    ''' Shared by all instances, so parallel downloads reuse one client and its connections.
    ''' </summary>
    Private Shared httpClient As HttpClient = New HttpClient

#End Region

#Region " Constructor "

    Public Sub New()
        Me.DAL = New Editor.data.DAL
    End Sub

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Shared, so it builds its own DAL instead of using an instance field.
    ''' </summary>
    Public Shared Function GetInstanceId() As String
        Dim _dal As New Editor.data.DAL

        Return _dal.xml_GetInstanceId()
    End Function

    Public Function GetMaps(ByVal UserId As String) As List(Of MapSummary)
        Return Me.DAL.xml_GetMapsSimple(UserId)
    End Function

    Public Function GetPages(ByVal MapId As Long) As DataSet
        Return Me.DAL.GetPages(MapId)
    End Function

    Public Function GetImages(ByVal MapId As Long) As DataSet
        Return Me.DAL.GetImages(MapId)
    End Function

    Public Function GetErrors(ByVal MapId As Long) As DataSet
        Return Me.DAL.getErrors(MapId)
    End Function

    Public Function GetErrors(ByVal MapId As Long, ByVal ParentId As String) As DataSet
        Return Me.DAL.getErrors(MapId, ParentId)
    End Function


    Public Sub SaveUrls(ByVal Mapid As Long, ByVal urls As Dictionary(Of Guid, MapUrl))
        'Save the urls to the database. 

        'First, we need to generate a batchId
        Dim batchId As String = Guid.NewGuid().ToString()

        'Loop thru the list
        For Each entry As KeyValuePair(Of Guid, MapUrl) In urls
            'Save the relationships
            For Each childId As Guid In entry.Value.ChildUrlIds
                ' One relationship row per child id, written before the URL itself is added or
                ' updated.
                Me.DAL.xml_RelationshipsUpdate(batchId, Mapid, entry.Value.UrlId.ToString, childId.ToString())
            Next
            'Check for existings
            If entry.Value.ExistingUrl = True Then
                ' ExistingUrl decides between update and add, so the flag must be set correctly
                ' before saving.
                Me.DAL.xml_UpdateUrl(batchId, entry.Value)

            Else
                'Add the url
                Me.DAL.xml_AddUrl(batchId, Mapid, entry.Value)
            End If

        Next
        'Mark the deleted urls
        Me.DAL.xml_UpdateUrlsDeleted(Mapid, batchId)
        'Cleanup the RelationshipDelete table
        Me.DAL.xml_RelationshipsDelete(batchId, Mapid)
    End Sub

    ''' <summary>
    ''' Returns True in both cases; the DAL is called only when the DataSet has changes, so an
    ''' unchanged set causes no database call.
    ''' </summary>
    Public Function SavePages(ByVal ds As DataSet) As Boolean
        If ds.HasChanges() Then
            Me.DAL.UpdateUrls(ds)
        End If
        Return True
    End Function

    Public Function SaveImages(ByVal ds As DataSet) As Boolean
        If ds.HasChanges() Then
            Me.DAL.UpdateImages(ds)
        End If
        Return True
    End Function


    Public Function getAllUrls(ByVal mapId As Long) As Dictionary(Of Guid, MapUrl)
        Dim AllUrls As Dictionary(Of Guid, MapUrl) = Me.DAL.GetAllUrlsForExport(mapId)
        Dim allRelationships As List(Of KeyValuePair(Of Guid, Guid)) = Me.DAL.GetAllRelationships(mapId)

        For Each entry As KeyValuePair(Of Guid, MapUrl) In AllUrls
            ' Pairs hold a parent id as Key and a child id as Value. FindAll scans every pair once
            ' per URL. For example, pairs (A,B) and (A,C) give URL A the children B and C, and a
            ' repeated pair adds a repeated child id.
            For Each childUrl As KeyValuePair(Of Guid, Guid) In allRelationships.FindAll(Function(p) p.Key = entry.Value.UrlId)
                entry.Value.ChildUrlIds.Add(childUrl.Value)
            Next
        Next

        Return AllUrls
    End Function

    Public Function GetExistingUrls(ByVal MapId As Long) As List(Of MapUrl)
        Return Me.DAL.xml_GetExistingUrls(MapId)
    End Function

    Public Function GetPagesForExport(ByVal MapId As Long) As List(Of MapUrl)
        Return Me.DAL.GetPagesForExport(MapId)
    End Function

    Public Function GetImages2(ByVal MapId As Long) As List(Of MapUrl)
        Return Me.DAL.GetImages2(MapId)
    End Function

    Public Function GetErrors2(ByVal MapId As Long) As List(Of MapUrl)
        Return Me.DAL.GetErrors2(MapId)
    End Function


    Public Sub DownloadImages(ByVal OutputFolder As String, ByVal MapSettings As MapSettings, ByVal Images As List(Of MapUrl))
        Dim parallelOptions As New ParallelOptions()
        ' At most five images are fetched at once, and each worker blocks on its own async
        ' download.
        parallelOptions.MaxDegreeOfParallelism = 5
        Parallel.ForEach(Images, parallelOptions, Sub(Image)
                                                      ' OutputFolder is joined by plain concatenation, so
                                                      ' it needs a trailing separator. For example,
                                                      ' PageUrl "/img/logo.png" is requested as Domain &
                                                      ' "/img/logo.png" and saved as OutputFolder &
                                                      ' "logo.png".
                                                      DownloadImageAsync(OutputFolder & Path.GetFileName(Image.PageUrl), MapSettings.Domain & Image.PageUrl).Wait()
                                                  End Sub)

    End Sub

    ''' <summary>
    ''' ImageUrl is the URL requested. OutputFile is the full path written, and an existing file
    ''' there is overwritten. A non-success status writes nothing.
    ''' </summary>
    Public Async Function DownloadImageAsync(ByVal OutputFile As String, ByVal ImageUrl As String) As Task
        ' The Using block disposes the response on every path, including non-success status codes.
        Using response As HttpResponseMessage = Await httpClient.GetAsync(ImageUrl)
            If response.IsSuccessStatusCode Then
                Dim stream As Stream = Await response.Content.ReadAsStreamAsync()
                Dim memStream As MemoryStream = stream
                Using fs As FileStream = New FileStream(OutputFile, FileMode.Create, FileAccess.Write)
                    memStream.WriteTo(fs)
                End Using
            End If
        End Using
    End Function
#End Region


End Class
