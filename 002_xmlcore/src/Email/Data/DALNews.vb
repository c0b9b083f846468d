' Reads email templates and email subscription rows from SQL Server through the DataBase helper
' built in the constructor, and maps reader rows to entities with the inherited ORM helpers. Each
' query builds a text command, binds its parameters, and disposes the reader once mapping returns.
Imports System
Imports System.Data


Imports xml.core.lorvotiaLegacy.data
Imports System.Collections.Generic
Imports xml.core.Emailer

Namespace Email.Data
Partial Public Class DAL
		Inherits ORM
private db As DataBase

		Public Sub New()
			' Each DAL instance gets its own MS SQL DataBase, and every query method below depends
			' on it.
			db = New DataBase(New ProviderMsSql())
		End Sub
		
#Region " Methods "

		Friend Function getEmailTemplates() As List(Of EmailTemplate)
			Const sSQL As String = "SELECT * FROM tbl_Email_Templates  "
			Dim dbCommand As IDbCommand = db.createCommand(System.Data.CommandType.Text, sSQL)

			Using dataReader As IDataReader = db.executeReader(dbCommand)
				Return CreateEntityList(Of EmailTemplate)(dataReader)
			End Using
		End Function


#Region "Email Devo."

    Friend Function news_getEmail(ByVal emailId As Long) As EmailSubscription
            Const sSQL As String = "SELECT * FROM tbl_emails WHERE EmailId = @EmailId"
            Dim dbCommand As IDbCommand = db.createCommand(System.Data.CommandType.Text, sSQL)
            ' The key is bound as a 64-bit parameter to match the Long argument.
            db.addInParameter(dbCommand, "@EmailId", DbType.Int64, emailId)
        Using dataReader As IDataReader = db.executeReader(dbCommand)
                    Return CreateEntity(Of EmailSubscription)(dataReader)
        End Using
    End Function
    Friend Function news_getEmail(ByVal email As string) As EmailSubscription
        Const sSQL As String = "SELECT * FROM tbl_emails WHERE EmailCheckSum = CheckSum(@Email)  AND Email LIKE @Email"
        Dim dbCommand As IDbCommand = db.createCommand(System.Data.CommandType.Text, sSQL) 
        ' The address is lowercased before binding, so the caller's casing never reaches the
        ' query.
        db.addInParameter(dbCommand, "@Email", DbType.String, email.ToLower)
        ' The CHECKSUM comparison lets the server narrow rows by the stored EmailCheckSum column,
        ' and the LIKE then checks the text itself, because different strings can share a
        ' checksum.
        Using dataReader As IDataReader = db.executeReader(dbCommand)
            Return CreateEntity(Of EmailSubscription)(dataReader)
        End Using
    End Function
#End Region

#End Region

End Class
End Namespace
