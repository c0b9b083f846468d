' Thin public facade over the Maps.Data DAL, where each call forwards to one DAL method. SaveMap
' adds the choice between inserting a new map and updating an existing one, and the session
' updates differ in how they handle errors. Each controller holds its own DAL instance.
Imports xml.indexer.Maps.Data
Imports xml.core

Namespace Maps

Public Class MapController

    Private mapDal As New DAL
  
    Public Sub UpdateLastIndexed(UserId As String, MapId As Long)

        mapDal.UpdateLastIndexed(UserId, MapId)

    End Sub

    ''' <summary>
    ''' Save a Map to the DB (not running )
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveMap(UserID As String, map As xml.core.Maps.MapSettings) As Long

        ' A MapId of 0 marks a map not yet stored. The insert returns the new id, which is written
        ' back onto the passed object so the caller sees it too. For an existing map, the update's
        ' success flag is discarded and the existing id is returned unchanged.
        If map.MapId = 0 Then

            'New map
            map.MapId = mapDal.xml_AddMap(UserID, map)

        Else
            mapDal.xml_UpdateMap(UserID, map)

        End If
         
        Return map.MapId

    End Function


    Public Function DeleteMap(UserId As String, MapId As Long) As Boolean

        Return mapDal.xml_DeleteMap(UserId, MapId)

    End Function

    ''' <summary>
    ''' Get  map Settings
    ''' </summary>
    ''' <param name="MapId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMap(UserId As String, MapId As Long) As xml.core.Maps.MapSettings


        Return mapDal.xml_GetMap(UserId, MapId)

    End Function

    Public Sub UpdateMapSpiderComplete()

    End Sub

    Public Sub UpdateMapMessage(SpiderSessionID As Long, message As String)
        ' Any exception from the database write is caught and discarded, so a failed message
        ' update gives the caller no signal. The title update below behaves the same way.
        Try

            mapDal.UpdateMapMessage(SpiderSessionID, message)

        Catch ex As Exception

        End Try

    End Sub


    Public Sub UpdateMapTitle(SpiderSessionID As Long, Title As String)
        Try

            mapDal.UpdateMapTitle(SpiderSessionID, Title)

        Catch ex As Exception

        End Try

    End Sub


    Public Sub UpdateMapEmail2(SessionGuid As String, Email As String)
        ' Unlike the two updates above, failures here are rethrown with their original stack
        ' trace.
        Try
            mapDal.UpdateMapEmail(SessionGuid, Email)

        Catch ex As Exception
            Throw

        End Try

    End Sub

    Public Function SaveSessionToMap(UserId As String, SessionGuid As Guid) As Boolean

        Return mapDal.xml_SaveMapFromSession(UserId, SessionGuid)

    End Function

  
    Public Function GetMaps(UserId As String) As List(Of xml.core.Maps.MapSummary)

        Return mapDal.xml_GetMaps(UserId)

    End Function


End Class

End Namespace
