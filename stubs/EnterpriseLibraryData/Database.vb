' Stand-in for Microsoft.Practices.EnterpriseLibrary.Data (not served by NuGet): only the members
' that the program calls, working over the DbProviderFactory and connection string it is given.
Imports System.Data
Imports System.Data.Common

Namespace Microsoft.Practices.EnterpriseLibrary.Data

    Public Enum UpdateBehavior
        Standard
        [Continue]
        Transactional
    End Enum

    Public MustInherit Class Database

        Private ReadOnly _connectionString As String
        Private ReadOnly _factory As DbProviderFactory

        Protected Sub New(connectionString As String, factory As DbProviderFactory)
            _connectionString = connectionString
            _factory = factory
        End Sub

        Public Function GetSqlStringCommand(query As String) As DbCommand
            Return CreateCommand(CommandType.Text, query)
        End Function

        Public Function GetStoredProcCommand(storedProcedureName As String) As DbCommand
            Return CreateCommand(CommandType.StoredProcedure, storedProcedureName)
        End Function

        Public Sub AddInParameter(command As DbCommand, name As String, dbType As DbType, value As Object)
            Dim p As DbParameter = AddParameter(command, name, dbType)
            p.Value = If(value, DBNull.Value)
        End Sub

        Public Sub AddInParameter(command As DbCommand, name As String, dbType As DbType, sourceColumn As String, sourceVersion As DataRowVersion)
            Dim p As DbParameter = AddParameter(command, name, dbType)
            p.SourceColumn = sourceColumn
            p.SourceVersion = sourceVersion
        End Sub

        Public Function ExecuteNonQuery(command As DbCommand) As Integer
            Using conn As DbConnection = Open(command)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteNonQuery(commandType As CommandType, commandText As String) As Integer
            Return ExecuteNonQuery(CreateCommand(commandType, commandText))
        End Function

        Public Function ExecuteScalar(command As DbCommand) As Object
            Using conn As DbConnection = Open(command)
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteScalar(commandType As CommandType, commandText As String) As Object
            Return ExecuteScalar(CreateCommand(commandType, commandText))
        End Function

        ''' <summary>The connection closes when the reader is closed.</summary>
        Public Function ExecuteReader(command As DbCommand) As IDataReader
            Dim conn As DbConnection = Open(command)
            Try
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                conn.Dispose()
                Throw
            End Try
        End Function

        Public Function UpdateDataSet(dataSet As DataSet, tableName As String, insertCommand As DbCommand, updateCommand As DbCommand, deleteCommand As DbCommand, updateBehavior As UpdateBehavior) As Integer
            Using conn As DbConnection = _factory.CreateConnection()
                conn.ConnectionString = _connectionString
                conn.Open()
                Dim transaction As DbTransaction = If(updateBehavior = UpdateBehavior.Transactional, conn.BeginTransaction(), Nothing)
                Using adapter As DbDataAdapter = _factory.CreateDataAdapter()
                    adapter.ContinueUpdateOnError = (updateBehavior = UpdateBehavior.Continue)
                    For Each cmd As DbCommand In {insertCommand, updateCommand, deleteCommand}
                        If cmd IsNot Nothing Then
                            cmd.Connection = conn
                            cmd.Transaction = transaction
                        End If
                    Next
                    adapter.InsertCommand = insertCommand
                    adapter.UpdateCommand = updateCommand
                    adapter.DeleteCommand = deleteCommand
                    Dim rows As Integer = adapter.Update(dataSet.Tables(tableName))
                    If transaction IsNot Nothing Then transaction.Commit()
                    Return rows
                End Using
            End Using
        End Function

        Private Function CreateCommand(commandType As CommandType, commandText As String) As DbCommand
            Dim command As DbCommand = _factory.CreateCommand()
            command.CommandType = commandType
            command.CommandText = commandText
            Return command
        End Function

        Private Function AddParameter(command As DbCommand, name As String, dbType As DbType) As DbParameter
            Dim p As DbParameter = command.CreateParameter()
            ' Parameter names bind regardless of case, as the program's SQL expects: the name takes
            ' the spelling that the command text uses.
            Dim used As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(command.CommandText, Text.RegularExpressions.Regex.Escape(name) & "\b", Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Unlike the real GenericDatabase, which keeps the given name, this stub renames the
            ' parameter to the first case-insensitive match of that name in the command text. A
            ' name spelled differently in the SQL still binds here.
            p.ParameterName = If(used.Success, used.Value, name)
            p.DbType = dbType
            p.Direction = ParameterDirection.Input
            command.Parameters.Add(p)
            Return p
        End Function

        Private Function Open(command As DbCommand) As DbConnection
            Dim conn As DbConnection = _factory.CreateConnection()
            conn.ConnectionString = _connectionString
            conn.Open()
            command.Connection = conn
            Return conn
        End Function

    End Class

    Public Class GenericDatabase
        Inherits Database

        Public Sub New(connectionString As String, dbProviderFactory As DbProviderFactory)
            MyBase.New(connectionString, dbProviderFactory)
        End Sub

    End Class

End Namespace
