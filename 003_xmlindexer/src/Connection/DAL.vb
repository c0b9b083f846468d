' Builds the Enterprise Library Database object that data access goes through, pointing it at a
' SQLite file in a shared application-data folder. CreateDatabase calls GetDataPath first, so the
' folder exists before the connection string is used.
Imports System.IO
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SQLite


Namespace Connection
    Public Class DAL
        Public Shared Function CreateDatabase() As Database

            ' Get the settings that define the database to use. 
            Dim path As String = GetDataPath() & "\\data.sqllite"
            Dim connectionString As String = String.Format("Data Source={0}; Mode=ReadWriteCreate; cache=default", path)

            ' Create the database.
            Try
                ' SQLiteFactory.Instance supplies the ADO.NET provider directly, so
                ' GenericDatabase needs no provider entry in a configuration file.
                Dim provider As System.Data.Common.DbProviderFactory = SQLiteFactory.Instance
                Return New GenericDatabase(connectionString, provider)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Private Shared Function GetDataPath() As String


            Dim commonAppData As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

            Dim path As String = String.Format("{0}\{1}\{2}", commonAppData, "Example Software", "G-Mapper")

            ' CreateDirectory is reached only on first use, and it also creates any missing parent
            ' folders.
            If Not System.IO.Directory.Exists(path) Then
                System.IO.Directory.CreateDirectory(path)
            End If

            Return path

        End Function

    End Class
End Namespace
