' Reads and writes the crawl store: URLs in tbl_Spider_Urls, parent-child links in
' tbl_Relationships, user maps in tbl_Maps and a value from tbl_System. Every method opens a fresh
' Database through xml.indexer.Connection.DAL.CreateDatabase and binds caller values as
' parameters. Crawl writes stamp each URL and link with the current SessionGuid.
' xml_UpdateUrlsDeleted and xml_RelationshipsDelete then mark whatever that session did not write,
' URLs by setting StatusId to 99 and links by setting deleted to 1; several reads leave status 99
' out, and xml_PurgeOldUrlsOLD removes such rows. The editor loads pages and images as DataSets
' and passes them back to UpdateUrls and UpdateImages, which send only changed rows.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

Namespace Editor.data

    Partial Friend Class DAL
        Inherits xml.indexer.lorvotiaLegacy.data.ORM


#Region "inserts"

        ''' <summary>
        ''' Returns the Instance column of tbl_System through ExecuteScalar, which yields the first
        ''' column of the first row. If the table holds no row, ExecuteScalar returns Nothing and
        ''' the ToString call throws, so the table must hold a row before this is called.
        ''' </summary>
        Friend Function xml_GetInstanceId() As String
            Dim sql As String = "SELECT Instance "
            sql &= " FROM tbl_System "

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Return db.ExecuteScalar(cmd).ToString

        End Function


        ''' <summary>
        ''' Links of this map written under any other session are marked deleted. Rows are kept,
        ''' not removed.
        ''' </summary>
        Friend Sub xml_RelationshipsDelete(ByVal SessionGuid As String, ByVal MapId As Long)

            Dim sql As String = ""
            ' Links stamped with SessionGuid itself are untouched. A link marked here becomes live
            ' again if xml_RelationshipsUpdate later writes it, because that insert resets deleted
            ' to 0.
            sql &= " UPDATE tbl_Relationships SET deleted = 1 WHERE SessionGuid <> @SessionGuid AND MapId = @MapId "
            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@SessionGuid", DbType.String, SessionGuid)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)
            db.ExecuteNonQuery(cmd)

        End Sub

        ''' <summary>
        ''' Writes one parent-to-child link for the map under the given session with deleted set to
        ''' 0. With INSERT OR REPLACE, a row that collides with an existing one on a unique
        ''' constraint replaces it, so a link seen again in a new session is restamped with that
        ''' session and revived.
        ''' </summary>
        Friend Sub xml_RelationshipsUpdate(ByVal SessionGuid As String, ByVal mapId As Long, ByVal parent As String, ByVal child As String)
            Dim sql As String = ""
            sql &= " INSERT OR REPLACE INTO tbl_Relationships (SessionGuid, MapId, Parent,Child, DateAdded, deleted) "
            sql &= " values (@SessionGuid, @MapId, @Parent,@Child, @DateAdded, 0)"
            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@SessionGuid", DbType.String, SessionGuid)
            db.AddInParameter(cmd, "@Mapid", DbType.Int64, mapId)

            db.AddInParameter(cmd, "@Parent", DbType.String, parent)
            db.AddInParameter(cmd, "@Child", DbType.String, child)
            ' DateAdded is taken fresh on every call, so a replaced link carries the time of its
            ' latest write, not of its first.
            db.AddInParameter(cmd, "@DateAdded", DbType.DateTime, DateTime.Now)

            db.ExecuteNonQuery(cmd)
        End Sub

        ''' <summary>
        ''' Sets StatusId to 99 on every URL of the map that was not written under this session. The
        ''' StatusId &lt;&gt; 99 test leaves rows already at 99 alone, so their DateUpdated keeps
        ''' the time they were first marked, which is the time xml_PurgeOldUrlsOLD compares against.
        ''' </summary>
        Friend Sub xml_UpdateUrlsDeleted(ByVal MapId As Long, ByVal SessionGuid As String)
            Dim sql As String = ""
            sql &= "    UPDATE  tbl_Spider_Urls SET "
            sql &= "       StatusId = 99 , DateUpdated = @DateUpdated  "
            sql &= "  WHERE MapId = @MapId AND SessionGuid <> @SessionGuid AND StatusId <> 99 "
            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@DateUpdated", DbType.DateTime, DateTime.Now)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)
            db.AddInParameter(cmd, "@SessionGuid", DbType.String, SessionGuid)
            db.ExecuteNonQuery(cmd)

        End Sub

        ''' <summary>
        ''' Physically deletes status 99 URLs of the map whose DateUpdated is before midnight at the
        ''' start of the current day; rows marked during the current day are kept.
        ''' </summary>
        Friend Sub xml_PurgeOldUrlsOLD(ByVal MapId As Long)

            Dim sql As String

            ' Example: run at 14:30, the cutoff is 00:00 of the same day, so a row marked at 09:00
            ' today survives while one marked at 23:59 yesterday is deleted.
            Dim startOfToday As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)

            sql = "  DELETE FROM  tbl_Spider_Urls "
            sql &= "  WHERE MapId = @MapId AND StatusId = 99  AND  DateUpdated < @DateUpdated "

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)
            db.AddInParameter(cmd, "@DateUpdated", DbType.DateTime, startOfToday)
            db.ExecuteNonQuery(cmd)


        End Sub


#End Region


#Region "Select"


        ''' <summary>
        ''' Returns the user's maps that are not flagged deleted, with Root returned under the name
        ''' StartUrl. The list is built by the inherited CreateEntityList while the reader is still
        ''' open inside the Using block.
        ''' </summary>
        Friend Function xml_GetMapsSimple(ByVal UserId As String) As List(Of core.Maps.MapSummary)

            Dim sql As String

            sql = "SELECT UserId, MapId, Root as StartUrl "
            sql &= " FROM tbl_Maps "
            sql &= " WHERE deleted = 0 AND UserId = @UserId"


            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@UserId", DbType.String, UserId)

            Using reader As IDataReader = db.ExecuteReader(cmd)
                Return CreateEntityList(Of core.Maps.MapSummary)(reader)
            End Using


        End Function


        ''' <summary>
        ''' Loads the live URLs of a map, those whose StatusId is not 99, copying only UrlId,
        ''' UrlTypeId and PageUrl into each MapUrl.
        ''' </summary>
        Friend Function xml_GetExistingUrls(ByVal MapId As Long) As List(Of core.Url.MapUrl)


            Dim sql As String
            sql = ""
            sql &= " SELECT UrlId,ParentId, PageUrl, UrlTypeId  "
            sql &= " FROM   tbl_Spider_Urls "
            sql &= " WHERE StatusId <> 99 AND  MapId =  @MapID "

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)

            Dim ls As New List(Of core.Url.MapUrl)
            Using reader As IDataReader = db.ExecuteReader(cmd)
                Do While reader.Read()
                    Dim p As New core.Url.MapUrl
                    ' UrlId is stored as text; text that is not in GUID form, or a NULL that
                    ' becomes an empty string, makes the Guid constructor throw FormatException.
                    p.UrlId = New Guid(reader("UrlId").ToString)
                    p.UrlTypeId = reader("UrlTypeId")
                    p.PageUrl = reader("PageUrl").ToString()
                    ls.Add(p)
                Loop
                Return ls
            End Using


        End Function


        ''' <summary>
        ''' Inserts one new URL row stamped with the current session, so xml_UpdateUrlsDeleted will
        ''' spare it. Returns True when the insert affected a row.
        ''' </summary>
        Friend Function xml_AddUrl(ByVal sessionGUId As String, ByVal MapId As Long, ByVal Url As core.Url.MapUrl) As Boolean

            Dim sql As String
            sql = "    INSERT INTO  tbl_Spider_Urls "
            sql &= "         ( SessionGuid, MapId, UrlId,   PageUrl , UrlTypeId, DateModified ,PageTitle ,"
            sql &= "          PageDescription, PageAuthor, FileSize, StatusId , depth,dateAdded,dateUpdated) "
            sql &= "    VALUES "
            sql &= "         (  @SessionGuid, @MapId, @UrlId,  @PageUrl ,@UrlTypeId, @DateModified ,@PageTitle ,"
            sql &= "         @PageDescription,@PageAuthor ,@FileSize,@StatusId, @Depth, @dateAdded,@dateUpdated  ) ; "

            ' Captured once so dateAdded and dateUpdated of the new row hold exactly the same
            ' time.
            Dim dteNow As DateTime = DateTime.Now

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()

            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            With Url
                db.AddInParameter(cmd, "@SessionGuid", DbType.String, sessionGUId)
                db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)
                db.AddInParameter(cmd, "@UrlId", DbType.String, .UrlId)
                db.AddInParameter(cmd, "@pageUrl", DbType.String, .PageUrl)
                db.AddInParameter(cmd, "@UrlTypeId", DbType.Int64, .UrlTypeId)

                ' DateModified is held as text. Nothing or an empty string is stored as NULL; any
                ' other text is passed on as it is and must be readable as a date when the command
                ' runs.
                If Not String.IsNullOrEmpty(.DateModified) Then
                    db.AddInParameter(cmd, "@DateModified", DbType.DateTime, .DateModified)
                Else
                    db.AddInParameter(cmd, "@DateModified", DbType.DateTime, DBNull.Value)
                End If

                db.AddInParameter(cmd, "@PageTitle", DbType.String, .PageTitle)
                db.AddInParameter(cmd, "@PageDescription", DbType.String, .PageDescription)
                db.AddInParameter(cmd, "@PageAuthor", DbType.String, .PageAuthor)

                db.AddInParameter(cmd, "@FileSize", DbType.Int64, .fileSize)
                db.AddInParameter(cmd, "@StatusId", DbType.Int64, .StatusId)
                db.AddInParameter(cmd, "@Depth", DbType.Int64, .Depth)
                db.AddInParameter(cmd, "@dateAdded", DbType.DateTime, dteNow)
                db.AddInParameter(cmd, "@dateUpdated", DbType.DateTime, dteNow)

            End With
            Return db.ExecuteNonQuery(cmd) <> 0


        End Function


        ''' <summary>
        ''' Rewrites a crawled URL row found by UrlId and restamps it with the current session,
        ''' which keeps it from being marked by xml_UpdateUrlsDeleted. StatusId is always
        ''' overwritten, so a row previously at 99 comes back with the new status. The affected-row
        ''' count is converted to Boolean: 0 gives False, any other count gives True.
        ''' </summary>
        Friend Function xml_UpdateUrl(ByVal sessionGUId As String, ByVal Url As core.Url.MapUrl) As Boolean

            Dim sql As String
            sql = "    UPDATE  tbl_Spider_Urls SET "
            sql &= "       SessionGuid = @SessionGuid, "
            ' Manually edited values win over crawled ones. Example: a row with ManualMeta = 1 and
            ' PageTitle "Home" keeps "Home" even when the crawl passes "Welcome"; with ManualMeta
            ' = 0 it becomes "Welcome". ManualDate guards DateModified the same way, while
            ' FileSize and StatusId are always replaced.
            sql &= "       DateModified = CASE ManualDate WHEN 1 THEN DateModified ELSE @DateModified END,"
            sql &= "       PageTitle = CASE ManualMeta WHEN 1 THEN PageTitle ELSE @PageTitle END ,"
            sql &= "       PageDescription = CASE ManualMeta WHEN 1 THEN PageDescription ELSE @PageDescription END,"
            sql &= "       PageAuthor = CASE ManualMeta WHEN 1 THEN PageAuthor ELSE @PageAuthor END,"
            sql &= "       FileSize = @FileSize,"
            sql &= "       StatusId = @StatusId, "
            sql &= "       Dateupdated = @date"
            sql &= "  WHERE UrlId = @UrlId "


            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            With Url

                db.AddInParameter(cmd, "@SessionGuid", DbType.String, sessionGUId)
                If Not String.IsNullOrEmpty(.DateModified) Then
                    db.AddInParameter(cmd, "@DateModified", DbType.DateTime, .DateModified)
                Else
                    db.AddInParameter(cmd, "@DateModified", DbType.DateTime, DBNull.Value)
                End If

                db.AddInParameter(cmd, "@PageTitle", DbType.String, .PageTitle)
                db.AddInParameter(cmd, "@PageDescription", DbType.String, .PageDescription)
                db.AddInParameter(cmd, "@PageAuthor", DbType.String, .PageAuthor)
                db.AddInParameter(cmd, "@FileSize", DbType.Int64, .fileSize)
                db.AddInParameter(cmd, "@StatusId", DbType.Int64, .StatusId)
                db.AddInParameter(cmd, "@date", DbType.DateTime, DateTime.Now)
                db.AddInParameter(cmd, "@UrlId", DbType.String, .UrlId)

            End With
            Return db.ExecuteNonQuery(cmd)

        End Function

        ''' <summary>
        ''' Loads the pages of a map for the editor: UrlTypeId 1 with status 200, 206, 304 or 99,
        ''' sorted by URL. The table is wrapped in a DataSet because UpdateUrls saves from the first
        ''' table of a DataSet.
        ''' </summary>
        Friend Function GetPages(ByVal MapID As Long) As DataSet

            ' DATE(DateModified) keeps only the day part of the stored value and drops the time.
            Dim sql As String = " SELECT SessionGuid, UrlId, PageUrl, Exclude, ManualDate, DATE(DateModified) as DateModified, Frequency, Priority, ManualMeta, PageTitle, PageDescription, PageAuthor, DateAdded,DateUpdated, StatusId "
            sql &= "  FROM tbl_Spider_Urls "
            sql &= " WHERE  tbl_Spider_Urls.MapId =  @MapId AND   tbl_Spider_Urls.UrlTypeId = 1 AND "
            sql &= "         tbl_Spider_Urls.StatusId IN (200,206, 304, 99) "
            sql &= " ORDER BY PageUrl ASC"

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()

            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapId", DbType.Int32, MapID)

            ' DataTable.Load copies every row out of the reader before the Using block disposes
            ' it.
            Dim dt As New DataTable
            Using reader = db.ExecuteReader(cmd)
                dt.Load(reader)
            End Using

            Dim ds As New DataSet
            ds.Tables.Add(dt)

            With ds.Tables(0).Columns
                ' DefaultValue only fills rows added to the table afterwards; NULLs already loaded
                ' from the database stay DBNull.
                .Item("PageTitle").DefaultValue = ""
                .Item("PageDescription").DefaultValue = ""
                .Item("PageAuthor").DefaultValue = ""
            End With

            Return ds

        End Function

        ''' <summary>
        ''' Loads every column of the map's images (UrlTypeId 2), whatever their status, with
        ''' PageUrl repeated as FullImageFile, which is also the sort key.
        ''' </summary>
        Friend Function GetImages(ByVal MapID As Long) As DataSet

            Dim sql As String = " SELECT tbl_Spider_Urls.*, tbl_Spider_Urls.PageUrl  as FullImageFile"
            sql &= " FROM tbl_Spider_Urls "
            sql &= " WHERE tbl_Spider_Urls.MapId =  @MapID AND tbl_Spider_Urls.UrlTypeId= 2  "
            sql &= " ORDER BY FullImageFile"

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()

            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapID", DbType.Int32, MapID)

            cmd.CommandText = sql

            Dim dt As New DataTable
            Using reader = db.ExecuteReader(cmd)
                dt.Load(reader)
            End Using

            Dim ds As New DataSet
            ds.Tables.Add(dt)

            With ds.Tables(0).Columns
                .Item("PageTitle").DefaultValue = ""
                .Item("PageDescription").DefaultValue = ""
                .Item("PageAuthor").DefaultValue = ""
                ' The columns come from SELECT *, so tbl_Spider_Urls must have a GeoLocation
                ' column. For a missing name, Columns.Item returns Nothing and setting
                ' DefaultValue on it throws NullReferenceException.
                .Item("GeoLocation").DefaultValue = ""
            End With

            Return ds

        End Function


        ''' <summary>
        ''' Lists failing pages and type 3 URLs of a map, those with a status outside 200, 206, 304
        ''' and 99 (for example 404 or 500), each with the URL of the page linking to it. Both joins
        ''' are inner, so a URL appears once for each parent link and a URL with no link row is left
        ''' out.
        ''' </summary>
        Friend Function getErrors(ByVal MapID As Long) As DataSet
            Dim sql As String = " SELECT tbl_Spider_Urls.*, Parent.PageUrl  as ParentUrl"
            sql &= " FROM  tbl_Spider_Urls INNER JOIN tbl_Relationships ON tbl_Spider_Urls.UrlId = tbl_Relationships.child "
            sql &= "       INNER JOIN tbl_Spider_Urls as Parent ON tbl_Relationships.Parent = Parent.UrlId  "
            sql &= " WHERE  tbl_Spider_Urls.MapId =  @MapID AND  tbl_Spider_Urls.UrlTypeId IN (1, 3) "
            sql &= "     AND tbl_Spider_Urls.StatusId NOT IN (200, 206, 304, 99)  "
            sql &= " ORDER BY ParentUrl"

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapID", DbType.Int64, MapID)

            Dim dt As New DataTable
            Using reader = db.ExecuteReader(cmd)
                dt.Load(reader)
            End Using

            Dim ds As New DataSet
            ds.Tables.Add(dt)

            Return ds

        End Function

        ''' <summary>
        ''' Same status and type filter as the overload above, limited to children linked from one
        ''' parent, whose UrlId text is passed as ParentId; rows are sorted by the child's URL.
        ''' </summary>
        Friend Function getErrors(ByVal MapID As Long, ByVal ParentId As String) As DataSet
            Dim sql As String = " SELECT tbl_Spider_Urls.*"
            sql &= " FROM  tbl_Relationships INNER JOIN tbl_Spider_Urls ON  tbl_Relationships.Child = tbl_Spider_Urls.UrlId "
            sql &= " WHERE  tbl_Spider_Urls.MapId =  @MapID AND  tbl_Relationships.Parent = @ParentId AND tbl_Spider_Urls.UrlTypeId IN (1, 3) "
            sql &= "     AND tbl_Spider_Urls.StatusId NOT IN (200, 206, 304, 99)  "
            sql &= " ORDER BY tbl_Spider_Urls.PageUrl"

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapID", DbType.Int64, MapID)
            db.AddInParameter(cmd, "@ParentID", DbType.String, ParentId)

            Dim dt As New DataTable
            Using reader = db.ExecuteReader(cmd)
                dt.Load(reader)
            End Using

            Dim ds As New DataSet
            ds.Tables.Add(dt)

            Return ds

        End Function

#End Region


#Region "Save"

        ''' <summary>
        ''' Saves editor changes to Exclude, ManualMeta, PageTitle, PageDescription and GeoLocation
        ''' of images, and does nothing when the DataSet has no changes. Only an update command is
        ''' supplied, so the table may hold modified rows but no added or deleted ones.
        ''' </summary>
        Friend Sub UpdateImages(ByVal ds As DataSet)

            Dim sql = ""

            If ds.HasChanges Then

                sql = "UPDATE tbl_Spider_Urls SET"
                sql &= "     Exclude = @Exclude,"
                sql &= "     ManualMeta = @ManualMeta,"
                sql &= "     PageTitle =  @PageTitle  , "
                sql &= "     PageDescription =  @PageDescription ,"
                sql &= "     GeoLocation = @GeoLocation "
                sql &= " WHERE UrlID = @UrlID"


                Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
                Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                ' Each parameter names a source column, so the adapter fills it from that column
                ' of every changed row; the Default version of a modified row is its current
                ' value.
                db.AddInParameter(cmd, "@Exclude", DbType.Boolean, "Exclude", DataRowVersion.Default)
                db.AddInParameter(cmd, "@ManualMeta", DbType.Boolean, "ManualMeta", DataRowVersion.Default)
                db.AddInParameter(cmd, "@PageTitle", DbType.String, "PageTitle", DataRowVersion.Default)
                db.AddInParameter(cmd, "@PageDescription", DbType.String, "PageDescription", DataRowVersion.Default)
                db.AddInParameter(cmd, "@GeoLocation", DbType.String, "GeoLocation", DataRowVersion.Default)

                ' The Original version of UrlID is used so the WHERE clause finds the row by the
                ' key it was loaded with.
                db.AddInParameter(cmd, "@UrlID", DbType.String, "UrlID", DataRowVersion.Original)

                'Updating the database
                db.UpdateDataSet(ds, ds.Tables(0).TableName, Nothing, cmd, Nothing, UpdateBehavior.Standard)

            End If

        End Sub

        ''' <summary>
        ''' Saves editor changes to the page grid loaded by GetPages, using the same adapter pattern
        ''' as UpdateImages with a wider set of columns.
        ''' </summary>
        Friend Sub UpdateUrls(ByVal ds As DataSet)

            Dim sql As String

            Dim max As Integer = ds.Tables(0).Columns.Count - 1

            Dim p As String = ""
            ' Builds text with one "column :: value" line for every column of every row, rows
            ' separated by blank lines.
            For Each r As DataRow In ds.Tables(0).Rows()
                For i As Integer = 0 To max
                    p &= ds.Tables(0).Columns.Item(i).ColumnName & " :: " & r(i).ToString & vbNewLine
                Next

                p &= vbNewLine & vbNewLine
            Next


            If ds.HasChanges Then

                sql = "UPDATE tbl_Spider_Urls SET"
                sql &= "     Exclude = @Exclude"
                sql &= "    , ManualDate = @ManualDate"
                sql &= "    , DateModified = @DateModified"
                sql &= "    , Frequency = @Frequency"
                sql &= "    , Priority = @Priority"
                sql &= "    , ManualMeta = @ManualMeta"
                sql &= "    , PageTitle = @PageTitle  "
                sql &= "    , PageDescription = @PageDescription"
                sql &= "    , PageAuthor = @PageAuthor"
                sql &= "     , DateUpdated = @date"
                sql &= " WHERE UrlID = @UrlID"

                Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
                Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                db.AddInParameter(cmd, "@Exclude", DbType.Boolean, "Exclude", DataRowVersion.Default)
                db.AddInParameter(cmd, "@ManualDate", DbType.Boolean, "ManualDate", DataRowVersion.Default)
                db.AddInParameter(cmd, "@DateModified", DbType.Date, "DateModified", DataRowVersion.Default)
                db.AddInParameter(cmd, "@Frequency", DbType.String, "Frequency", DataRowVersion.Default)
                db.AddInParameter(cmd, "@Priority", DbType.String, "Priority", DataRowVersion.Default)

                db.AddInParameter(cmd, "@ManualMeta", DbType.Boolean, "ManualMeta", DataRowVersion.Default)
                db.AddInParameter(cmd, "@PageTitle", DbType.String, "PageTitle", DataRowVersion.Default)
                db.AddInParameter(cmd, "@PageDescription", DbType.String, "PageDescription", DataRowVersion.Default)
                db.AddInParameter(cmd, "@PageAuthor", DbType.String, "PageAuthor", DataRowVersion.Default)

                ' This value is fixed once for the command, so every row saved in the same call
                ' gets the same DateUpdated.
                db.AddInParameter(cmd, "@date", DbType.DateTime, DateTime.Now)

                db.AddInParameter(cmd, "@UrlID", DbType.String, "UrlID", DataRowVersion.Original)

                'Updating the database
                db.UpdateDataSet(ds, ds.Tables(0).TableName, Nothing, cmd, Nothing, UpdateBehavior.Standard)

            End If

        End Sub

#End Region

        ''' <summary>
        ''' Returns pages and images (UrlTypeId 1 and 2) of a map that are not at status 99 and not
        ''' excluded, keyed by UrlId. The inherited ReadSchema runs once before the loop and
        ''' PopulateEntity once per row. A repeated UrlId makes Dictionary.Add throw
        ''' ArgumentException, and a Dictionary does not promise to keep the PageTitle order of the
        ''' query.
        ''' </summary>
        Friend Function GetAllUrlsForExport(ByVal MapId As Long) As Dictionary(Of Guid, core.Url.MapUrl)
            Dim sql As String = ""
            sql &= " SELECT tbl_Spider_Urls.*"
            sql &= "  FROM  tbl_Spider_Urls  "
            sql &= " WHERE tbl_Spider_Urls.MapId =  @MapID AND "
            sql &= "         tbl_Spider_Urls.UrlTypeId IN (1,2) AND "
            sql &= "         tbl_Spider_Urls.StatusId <> 99 AND"
            ' A NULL Exclude counts as not excluded.
            sql &= "         (Exclude IS  NULL OR Exclude = false)"
            sql &= " ORDER BY PageTitle ASC"

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()

            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)

            Dim s As New Dictionary(Of Guid, core.Url.MapUrl)
            Using reader As IDataReader = db.ExecuteReader(cmd)
                ReadSchema(reader)
                While reader.Read()
                    Dim a As core.Url.MapUrl = PopulateEntity(Of core.Url.MapUrl)(reader)
                    s.Add(a.UrlId, a)
                End While
            End Using
            Return s

        End Function

        ''' <summary>
        ''' Returns the map's live links, those with deleted = 0, as pairs with the parent UrlId as
        ''' Key and the child UrlId as Value. Text not in GUID form in either column throws
        ''' FormatException.
        ''' </summary>
        Friend Function GetAllRelationships(ByVal MapId As Long) As List(Of KeyValuePair(Of Guid, Guid))
            Dim sql As String = ""
            sql &= " SELECT *"
            sql &= " FROM  tbl_Relationships  "
            sql &= " WHERE MapId = @MapId  AND deleted = 0 "

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()

            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)

            Dim s As New List(Of KeyValuePair(Of Guid, Guid))
            Using reader As IDataReader = db.ExecuteReader(cmd)

                While reader.Read()
                    s.Add(New KeyValuePair(Of Guid, Guid)(New Guid(reader("parent").ToString), New Guid(reader("child").ToString)))
                End While
            End Using
            Return s

        End Function


        ''' <summary>
        ''' Unlike GetAllUrlsForExport, which accepts any status except 99, only pages answered with
        ''' 200, 206 or 304 are returned here; excluded pages are left out and rows are sorted by
        ''' title.
        ''' </summary>
        Friend Function GetPagesForExport(ByVal MapId As Long) As List(Of core.Url.MapUrl)

            Dim sql As String = ""
            sql &= " SELECT tbl_Spider_Urls.*"
            sql &= "  FROM  tbl_Spider_Urls  "
            sql &= " WHERE tbl_Spider_Urls.MapId =  @MapID AND   tbl_Spider_Urls.UrlTypeId = 1 AND "
            sql &= "         tbl_Spider_Urls.StatusId IN (200, 206, 304) AND (Exclude <> 1 OR Exclude IS NULL)"
            sql &= " ORDER BY PageTitle ASC"


            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)

            Using reader As IDataReader = db.ExecuteReader(cmd)
                Return CreateEntityList(Of core.Url.MapUrl)(reader)
            End Using

        End Function

        ''' <summary>
        ''' Lists failing pages of a map with their parent's URL found through the ParentId column.
        ''' The left join keeps a URL whose parent is missing, with ParentUrl NULL, and gives one
        ''' row per URL, unlike getErrors, which gives one row per link.
        ''' </summary>
        Friend Function GetErrors2(ByVal MapId As Long) As List(Of core.Url.MapUrl)
            Dim sql As String = ""
            sql &= " SELECT  tbl_Spider_Urls_P.PageUrl AS ParentUrl, tbl_Spider_Urls.PageUrl , tbl_Spider_Urls.PageTitle , tbl_Spider_Urls.StatusId "
            sql &= " FROM        tbl_Spider_Urls  LEFT OUTER JOIN   tbl_Spider_Urls AS tbl_Spider_Urls_P   "
            sql &= "             ON  tbl_Spider_Urls.ParentId =  tbl_Spider_Urls_P.UrlId"
            sql &= " WHERE tbl_Spider_Urls.MapId =  @MapID AND  tbl_Spider_Urls.UrlTypeId = 1 "
            sql &= "     AND tbl_Spider_Urls.StatusId NOT IN (200, 206, 304, 99)"
            sql &= " ORDER BY ParentUrl"

            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)

            Using reader As IDataReader = db.ExecuteReader(cmd)
                Return CreateEntityList(Of core.Url.MapUrl)(reader)
            End Using

        End Function

        ''' <summary>
        ''' Returns every image row of the map (UrlTypeId 2) as entities, including status 99 rows,
        ''' in no set order.
        ''' </summary>
        Friend Function GetImages2(ByVal MapId As Long) As List(Of core.Url.MapUrl)

            Dim sql As String = " SELECT   tbl_Spider_Urls.*"
            sql &= " FROM tbl_Spider_Urls  "
            sql &= " WHERE tbl_Spider_Urls.MapId =  @MapID AND tbl_Spider_Urls.UrlTypeId= 2  "


            Dim db As Database = xml.indexer.Connection.DAL.CreateDatabase()
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@MapId", DbType.Int64, MapId)
            Using reader As IDataReader = db.ExecuteReader(cmd)
                Return CreateEntityList(Of core.Url.MapUrl)(reader)
            End Using

        End Function

    End Class

End Namespace
