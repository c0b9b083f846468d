' Supplies SqlClient connections, commands, parameters and adapters to DataBase through
' iDatabaseProvider. Each connection reads its connection string from the environment at the
' moment it is created.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient


Public Class ProviderMsSql
    Implements iDatabaseProvider


    Public Function CreateConnection() As System.Data.IDbConnection Implements iDatabaseProvider.CreateConnection

        Dim ConnectionString As String = System.Environment.GetEnvironmentVariable("_ConnectionDatabase")
        ' An unset and an empty variable are both rejected here, before any SQL is attempted.
        If String.IsNullOrEmpty(ConnectionString) Then
            Throw (New Exception("Connection string not set"))
        End If

        ' Returned closed; opening is left to the caller.
        Dim connection As SqlConnection = New SqlConnection With {
            .ConnectionString = ConnectionString
            }
        Return connection
    End Function

    Public Function CreateCommand() As System.Data.IDbCommand Implements iDatabaseProvider.CreateCommand
        Return New SqlCommand
    End Function

    Public Function CreateDataAdapter(ByVal selectCommand As IDbCommand, ByVal insertCommand As IDbCommand, ByVal updateCommand As IDbCommand, ByVal deleteCommand As IDbCommand) As System.Data.IDbDataAdapter Implements iDatabaseProvider.CreateDataAdapter
        Dim dataAdapter As SqlDataAdapter = New SqlDataAdapter

        ' Only supplied commands are set, so Update throws InvalidOperationException when it meets
        ' a change whose command was left out, such as a deleted row with no delete command.
        If Not selectCommand Is Nothing Then
            dataAdapter.SelectCommand = selectCommand
        End If

        If Not insertCommand Is Nothing Then
            dataAdapter.InsertCommand = insertCommand
        End If

        If Not updateCommand Is Nothing Then
            dataAdapter.UpdateCommand = updateCommand
        End If

        If Not deleteCommand Is Nothing Then
            dataAdapter.DeleteCommand = deleteCommand
        End If

        Return dataAdapter
    End Function

    Public Function createParameter() As System.Data.IDataParameter Implements iDatabaseProvider.createParameter
        Return New SqlParameter
    End Function
End Class
