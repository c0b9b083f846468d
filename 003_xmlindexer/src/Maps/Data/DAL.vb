' Data access for saved maps and spider sessions, built on the inherited ORM base class. Each
' method creates its own database object through Connection.DAL.CreateDatabase, builds a
' parameterised SQL string or stored-procedure command, and executes it, so calls share no
' connection or command state. Map settings are kept as serialised XML in the Settings column.
' Writes serialise a MapSettings through AppSettings.Settings, and PopulateMap deserialises it on
' reads before overlaying the row's own columns. Map queries match on both MapId and UserId,
' except one xml_GetMap overload that selects by MapId alone.
Imports System.Data.Common
Imports System.IO.Path
Imports xml.core
Imports xml.core.Maps
Imports xml.indexer.lorvotiaLegacy
Imports xml.indexer.lorvotiaLegacy.Data
Imports xml.indexer.lorvotiaLegacy.data.ORM

 
Namespace Maps.Data

    Partial Friend Class DAL
        Inherits ORM
 
        Dim strCommandtext As String


        ''' <summary>
        ''' Reads at most the first row from the reader. When there is no row, content is never
        ''' assigned and the function returns Nothing, which both xml_GetMap overloads pass straight
        ''' to their callers.
        ''' </summary>
        Private Function PopulateMap(rd As IDataReader) As xml.core.Maps.MapSettings


            Dim content As xml.core.Maps.MapSettings


            If rd.Read() Then

                content = New xml.core.Maps.MapSettings

                ' The Settings XML supplies most fields. The lines below then overwrite MapId,
                ' UserId and DateUpdated with the row's columns, so the table, not the stored XML,
                ' decides those values.
                content = AppSettings.Settings.DeSerialiseSettings(Of xml.core.Maps.MapSettings)(rd.Item("settings").ToString)

                content.MapId = rd.Item("MapId")
                content.UserId = rd.Item("UserId").ToString
                content.DateUpdated = rd.Item("DateUpdated")
                ' DateIndexed is copied only when it is not DBNull, so a map that has never been
                ' indexed keeps whatever LastIndexed the deserialised settings held.
                Dim val = rd.Item("DateIndexed")
                If val IsNot Nothing And val IsNot DBNull.Value Then
                    content.LastIndexed = rd.Item("DateIndexed")

                End If

            End If

            Return content

        End Function


        Friend Sub UpdateMapPostIndex(UserId As String, MapId As Long, mapMessage As String)
            Dim sql As String

            sql = " UPDATE tbl_Maps SET "

            sql &= "     DateIndexed = @date, "
            sql &= "      Message = @Message, "

            sql &= "     Settings.modify( 'replace value of (/MapSettings/Title/text())[1] with sql:variable(""@Title"") ' )"

            sql &= " WHERE MapId = @MapID AND UserID = @UserId "

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim c As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(c, "@date", DbType.DateTime, DateTime.Now)
            db.AddInParameter(c, "@Message", DbType.String, mapMessage)

            db.AddInParameter(c, "@MapId", DbType.Int64, MapId)
            db.AddInParameter(c, "@UserId", DbType.String, UserId)


            db.ExecuteNonQuery(c)


        End Sub

        ''' <summary>
        ''' Stamps DateIndexed with the local clock of the machine running this code (DateTime.Now).
        ''' Both MapId and UserId must match, so a mismatched pair updates nothing and raises no
        ''' error.
        ''' </summary>
        Friend Sub UpdateLastIndexed(UserId As String, MapId As Long)
            Dim sql As String

            sql = " UPDATE tbl_Maps SET DateIndexed = @date WHERE MapId = @MapID AND UserID = @UserId "

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim c As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(c, "@date", DbType.DateTime, DateTime.Now)
            db.AddInParameter(c, "@MapId", DbType.Int64, MapId)
            db.AddInParameter(c, "@UserId", DbType.String, UserId)


            db.ExecuteNonQuery(c)


        End Sub

        Friend Sub UpdateMapTitle(spiderSessionID As Long, Title As String)
            Dim sql As String

            sql = "  UPDATE tbl_Spider_sessions"
            sql &= " SET Settings.modify( 'replace value of (/MapSettings/Title/text())[1] with sql:variable(""@Title"") ' )"
            sql &= " WHERE SpiderSessionId = @SpiderSessionId  "

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim c As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(c, "@SpiderSessionId ", DbType.Int64, spiderSessionID)
            db.AddInParameter(c, "@Title", DbType.String, Title)

            db.ExecuteNonQuery(c)


        End Sub

        ''' <summary>
        ''' Writes the message to the spider session row keyed by SpiderSessionId. An unknown id
        ''' simply affects no rows.
        ''' </summary>
        Friend Sub UpdateMapMessage(spiderSessionID As Long, Message As String)
            Dim sql As String

            sql = "  UPDATE tbl_Spider_sessions"
            sql &= " SET Message = @Message"
            sql &= " WHERE SpiderSessionId = @SpiderSessionId  "

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim c As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(c, "@SpiderSessionId ", DbType.Int64, spiderSessionID)
            db.AddInParameter(c, "@Message", DbType.String, Message)

            db.ExecuteNonQuery(c)

        End Sub
        ''' <summary>
        ''' Unlike the two session updates above, this one finds the session by its GUID string
        ''' rather than its numeric id.
        ''' </summary>
        Friend Sub UpdateMapEmail(SessionGuid As String, Email As String)
            Dim sql As String

            sql = "  UPDATE tbl_Spider_sessions"
            sql &= " SET Email = @Email"
            sql &= " WHERE SessionGuid = @SessionGuid"

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim c As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(c, "@SessionGuid", DbType.String, SessionGuid)
            db.AddInParameter(c, "@Email", DbType.String, Email)

            db.ExecuteNonQuery(c)

        End Sub

        ''' <summary>
        ''' Inserts the map and reads back its id in one batch. A fresh GUID is written as MapGuid
        ''' and then used as the key to find the row just inserted. For example, if the insert gets
        ''' MapId 42, the SELECT returns 42, ExecuteScalar's object result is converted implicitly
        ''' to Long, and SaveMap stores it on the MapSettings.
        ''' </summary>
        Friend Function xml_AddMap(UserId As String, Map As xml.core.Maps.MapSettings) As Long

         
            Dim settingsXml = AppSettings.Settings.SerialiseSettings(Map)


            Dim sql As String

  
            sql = " INSERT INTO tbl_Maps (UserId, MapGuid, MapName, [Settings], [Root])"
            sql &= "             VALUES (@UserId, @MapGuid, @MapName, @Settings, @Root);"
            sql &= " SELECT MapId FROM tbl_Maps WHERE MapGuid = @MapGuid"

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim c As DbCommand = db.GetSqlStringCommand(sql)

            Dim key = Guid.NewGuid

            db.AddInParameter(c, "@UserId", DbType.String, UserId.ToString)
            db.AddInParameter(c, "@MapGuid", DbType.String, key.ToString)
            db.AddInParameter(c, "@MapName", DbType.String, Map.MapName)
            db.AddInParameter(c, "@Settings", DbType.String, settingsXml)
            db.AddInParameter(c, "@Root", DbType.String, Map.StartUrl)

            'returns the mapID
            Return db.ExecuteScalar(c)

        End Function

        ''' <summary>
        ''' Soft delete: the row stays in tbl_Maps with Deleted set to 1. Returns True when at least
        ''' one row matched both MapId and UserId, so another user's map or an unknown id returns
        ''' False.
        ''' </summary>
        Friend Function xml_DeleteMap(UserId As String, MapId As Long) As Boolean

            Dim sSQL As String
            sSQL = ""

            sSQL &= " UPDATE tbl_Maps SET Deleted = 1 WHERE MapId = @MapID AND UserId = @UserId "

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)
            db.AddInParameter(cmd, "@UserId", DbType.String, UserId)

            Return db.ExecuteNonQuery(cmd) <> 0

        End Function

        ''' <summary>
        ''' Takes the id from Map.MapId rather than from a parameter, so the caller must pass a map
        ''' that already has its database id. A MapId of 0 matches no row and the call returns
        ''' False. DateUpdated is reset to the current local time.
        ''' </summary>
        Friend Function xml_UpdateMap(UserId As String, Map As xml.core.Maps.MapSettings) As Boolean

            Dim settingsXml = AppSettings.Settings.SerialiseSettings(Map)

            Dim sql As String = " UPDATE tbl_Maps SET"
            sql &= "     MapName = @MapName, "
            sql &= "     Root = @Root, "
            sql &= "     settings = @settings,"
            sql &= "     dateupdated = @date"

            sql &= " WHERE UserId = @UserId AND  MapID = @MapId"

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

            db.AddInParameter(cmd, "@MapName", DbType.String, Map.MapName)
            db.AddInParameter(cmd, "@Root", DbType.String, Map.StartUrl)

            db.AddInParameter(cmd, "@Settings", DbType.String, settingsXml)
            db.AddInParameter(cmd, "@date", DbType.DateTime, DateTime.Now)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, Map.MapId)
            db.AddInParameter(cmd, "@UserId", DbType.String, UserId.ToString)

            Return db.ExecuteNonQuery(cmd) <> 0

        End Function

        ''' <summary>
        ''' Counts only this user's tbl_Urls rows with UrlTypeId 1, so rows of other URL types are
        ''' excluded.
        ''' </summary>
        Friend Function xml_GetUrlCount(UserId As String) As Long

            Dim sSQL As String = " SELECT COUNT(*) FROM tbl_Urls"
            sSQL &= " WHERE UrlTypeId = 1 AND UserId = @UserId "

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()
            Dim c As DbCommand = db.GetSqlStringCommand(sSQL)
            db.AddInParameter(c, "@UserId", DbType.String, UserId.ToString)

            Return db.ExecuteScalar(c)

        End Function

        ''' <summary>
        ''' Counts every tbl_Maps row for the user with no filter on Deleted, so soft-deleted maps
        ''' are included in the total.
        ''' </summary>
        Friend Function xml_GetMapCount(UserId As String) As Long

            Dim sSQL As String = " SELECT COUNT(*) FROM tbl_Maps"
            sSQL &= " WHERE UserId = @UserId "

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()
            Dim c As DbCommand = db.GetSqlStringCommand(sSQL)
            db.AddInParameter(c, "@UserId", DbType.String, UserId)

            Return db.ExecuteScalar(c)

        End Function

  
        ''' <summary>
        ''' Both overloads read tbl_Maps without a Deleted filter, so a soft-deleted map is still
        ''' returned. The Using block closes the reader after PopulateMap has consumed the first
        ''' row.
        ''' </summary>
        Friend Function xml_GetMap(UserId As String, mapid As Long) As xml.core.Maps.MapSettings

            Dim sSQL As String = " SELECT * FROM tbl_Maps"
            sSQL &= " WHERE UserId = @UserId AND  MapID = @MapId"

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim c As DbCommand = db.GetSqlStringCommand(sSQL)
            db.AddInParameter(c, "@UserId", DbType.String, UserId)
            db.AddInParameter(c, "@MapId", DbType.Int64, mapid)

            Using rd As IDataReader = db.ExecuteReader(c)
                Return PopulateMap(rd)
            End Using

        End Function


        ''' <summary>
        ''' Unlike the overload above, this one ignores ownership and loads any map by id.
        ''' </summary>
        Friend Function xml_GetMap(mapid As Long) As xml.core.Maps.MapSettings

            Dim sSQL As String = " SELECT * FROM tbl_Maps"
            sSQL &= " WHERE   MapID = @MapId"

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            Dim c As DbCommand = db.GetSqlStringCommand(sSQL)

            db.AddInParameter(c, "@MapId", DbType.Int64, mapid)

            Using rd As IDataReader = db.ExecuteReader(c)
                Return PopulateMap(rd)
            End Using

        End Function

        ''' <summary>
        ''' Returns list of summary classes
        ''' </summary>
        ''' <param name="UserId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function xml_GetMaps(UserId As String) As List(Of xml.core.Maps.MapSummary)

            Dim content As List(Of xml.core.Maps.MapSummary)

            Dim sSQL As String = "usp_UserMaps"

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()

            ' Listing is delegated to the usp_UserMaps stored procedure. The inherited
            ' CreateEntityList turns its result rows into MapSummary objects before Using closes
            ' the reader.
            Dim cmd As DbCommand = db.GetStoredProcCommand(sSQL)

            db.AddInParameter(cmd, "@UserId", DbType.String, UserId)

            Using rd As IDataReader = db.ExecuteReader(cmd)
                content = CreateEntityList(Of MapSummary)(rd)
            End Using

            Return content


        End Function

        ''' <summary>
        ''' Runs usp_SaveMapFromSession with the user id and session GUID passed as text. Returns
        ''' True when any rows are reported affected. ExecuteNonQuery returns -1 when the procedure
        ''' suppresses row counts, which also yields True.
        ''' </summary>
        Friend Function xml_SaveMapFromSession(UserId As String, Guid As Guid) As Boolean


            Dim StoredProc As String = "usp_SaveMapFromSession"

            Dim db = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetStoredProcCommand(StoredProc)
            db.AddInParameter(cmd, "@UserID", DbType.String, UserId.ToString)
            db.AddInParameter(cmd, "@SEssionguid", DbType.String, Guid.ToString)
            Return db.ExecuteNonQuery(cmd) <> 0

        End Function

    End Class

End Namespace
