Imports System.Data
Imports System.Data.SqlClient
Namespace Website.data
    Friend Class DalJobManager
        ''' <summary>
        ''' Each instance builds its own DataBase over the MsSql provider.
        ''' </summary>
        Private db As New DataBase(New ProviderMsSql)

        Friend Function xml_UpdateJobStatus(SpiderSessionId As Long, JobStatus As SpiderJobStatus, Message As String) As Boolean

            ' Values are bound as parameters, so Message text is never spliced into the SQL. An id
            ' with no matching row changes nothing.
            Dim sSQL As String = " UPDATE tbl_Spider_Sessions SET JobStatus = @JobStatus , Message=@Message "
            sSQL &= " WHERE SpiderSessionID = @SpiderSessionId"
            Dim cmd As IDbCommand = db.createCommand(CommandType.Text, sSQL)

            db.addInParameter(cmd, "@SpiderSessionId", DbType.Int64, SpiderSessionId)
            ' The enum is stored as its numeric value.
            db.addInParameter(cmd, "@JobStatus", DbType.Int32, JobStatus)
            db.addInParameter(cmd, "@Message", DbType.String, Message)

            Return db.executeNonQuery(cmd)

        End Function


        ''' <summary>
        ''' Overwrites the counts and processing time for one session. Every call also raises
        ''' Retries by one, so repeated calls for a session count attempts.
        ''' </summary>
        Friend Function xml_UpdateSessionStats(SpiderSessionId As Long, Urls As Long, Images As Long, Errors As Long, ProcessingTimeS As Long, KbDownloaded As Long) As Boolean

            Dim sSQL As String = "UPDATE tbl_Spider_Sessions SET"
            sSQL &= "   UrlCount = @UrlCount"
            sSQL &= " , ImageCount = @ImageCount"
            sSQL &= " , ErrorCount = @ErrorCount"
            sSQL &= " , ProcessingTime = @ProcessingTime "
            ' Retries is computed from its current column value in SQL, so no prior read is
            ' needed.
            sSQL &= " , Retries = Retries + 1"
            sSQL &= " WHERE SpiderSessionId = @SpiderSessionId"

            Dim cmd As IDbCommand = db.createCommand(CommandType.Text, sSQL)

            db.addInParameter(cmd, "@UrlCount", DbType.Int32, Urls)
            db.addInParameter(cmd, "@ImageCount", DbType.Int32, Images)
            db.addInParameter(cmd, "@ErrorCount", DbType.Int32, Errors)
            db.addInParameter(cmd, "@ProcessingTime", DbType.Int32, ProcessingTimeS)
            db.addInParameter(cmd, "@SpiderSessionId", DbType.Int64, SpiderSessionId)

            Return db.executeNonQuery(cmd)

        End Function


    End Class
End Namespace
