' Builds ADO.NET commands through an injected iDatabaseProvider, attaches parameters and runs
' them. createCommand gives each command its own connection and callers then add parameters. An
' execute method opens that connection, runs the command and closes it again. executeReader
' instead leaves the connection to be closed along with the returned reader. saveDataSet writes
' DataSet changes back through adapter commands built by the provider.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class DataBase

    ''' <summary>
    ''' Supplies the concrete connection, command, parameter and adapter objects; every other member
    ''' goes through it.
    ''' </summary>
    Private _iDatabaseProvider As iDatabaseProvider


    Public Sub New(ByVal provider As iDatabaseProvider)
        _iDatabaseProvider = provider
    End Sub

    Public Function createCommand(ByVal commandType As CommandType, ByVal commandText As String) As IDbCommand
        Dim command As IDbCommand = _iDatabaseProvider.CreateCommand()
        ' Each call creates a new connection and leaves it closed, so commands built here do not
        ' share one; the execute methods open it.
        command.Connection = _iDatabaseProvider.CreateConnection()
        command.CommandText = commandText
        command.CommandType = commandType
        Return command
    End Function

    '-------------------------------------
    '       add in parameter
    '-------------------------------------
    Public Sub addInParameter(ByVal command As IDbCommand, ByVal name As String, ByVal type As DbType, ByVal value As Object)
        ' Nothing is passed on as DBNull.Value, because SqlClient treats a null Value as not
        ' supplied.
        If value Is Nothing Then
            addInParameter(command, name, type, DBNull.Value, "")
        Else
            addInParameter(command, name, type, value, "")
        End If
    End Sub

    ''' <summary>
    ''' Value stays Nothing and only sourceColumn is set, so a data adapter takes the value from
    ''' that column of each DataRow when it runs the command, as in saveDataSet.
    ''' </summary>
    Public Sub addInParameterColumn(ByVal command As IDbCommand, ByVal name As String, ByVal type As DbType, ByVal sourceColumn As String)
        addInParameter(command, name, type, Nothing, sourceColumn)
    End Sub

    '-------------------------------------
    '       add in parameter
    '-------------------------------------
    Private Sub addInParameter(ByVal command As IDbCommand, ByVal name As String, ByVal type As DbType, ByVal value As Object, ByVal sourceColumn As String)

        ' The public overload passes an empty sourceColumn, so the parameter is bound to no row
        ' column and only Value is used.
        Dim param As IDataParameter = _iDatabaseProvider.createParameter()
        param.ParameterName = name
        param.SourceColumn = sourceColumn
        param.DbType = type
        param.SourceVersion = DataRowVersion.Current
        param.Value = value
        command.Parameters.Add(param)
    End Sub

    '-------------------------------------
    '       execute NonQuery
    '-------------------------------------
    Public Function executeNonQuery(ByVal command As IDbCommand) As Integer

        Try

            command.Connection.Open()
            Return command.ExecuteNonQuery()

        Catch ex As Exception

            Logging.LogEvent("executeNonQueryAsync error " & ex.Message)
            Throw ex
        Finally
            ' Runs after the result is taken, whether the call returned or threw, so the
            ' connection is closed again and can be reopened for the next run.
            command.Connection.Close()
        End Try
    End Function

    '-------------------------------------
    '       execute Scalar
    '-------------------------------------
    Public Function executeScalar(ByVal command As IDbCommand) As Object
        Try
            command.Connection.Open()
            Return command.ExecuteScalar()
        Catch ex As Exception
            Logging.LogEvent("executeScalarAsync error " & ex.Message)
            Throw ex
        Finally
            command.Connection.Close()
        End Try
    End Function

    '-------------------------------------
    '       execute Reader
    '-------------------------------------
    Public Function executeReader(ByVal command As IDbCommand) As IDataReader
        Try
            command.Connection.Open()
            ' CloseConnection hands the connection's lifetime to the reader, so the caller must
            ' close or dispose the reader to release it. There is no Finally here because closing
            ' now would leave the reader unusable.
            Return command.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            Logging.LogEvent("executeReaderAsync error " & ex.Message)
            ' On failure no reader exists to close the connection, so it is closed here before
            ' rethrowing.
            command.Connection.Close()
            Throw ex
        End Try
    End Function

    '-------------------------------------
    '       execute DataSet
    '-------------------------------------
    Public Function executeDataset(ByVal command As IDbCommand) As DataSet
        Try
            Dim Ds As New DataSet
            ' The command becomes the adapter's SelectCommand. Fill opens the connection itself if
            ' it is closed and names the result tables Table, Table1 and so on.
            Dim dataAdapter As IDbDataAdapter = _iDatabaseProvider.CreateDataAdapter(command, Nothing, Nothing, Nothing)
            dataAdapter.Fill(Ds)
            Return Ds
        Catch ex As Exception
            Logging.LogEvent("executeDataset  error " & ex.Message)
            Throw ex
        Finally
            command.Connection.Close()
        End Try
    End Function

    '-------------------------------------
    '       save DataSet
    '-------------------------------------
    Public Function saveDataSet(ByVal ds As DataSet, ByVal insertCommand As IDbCommand, ByVal updateCommand As IDbCommand, ByVal deleteCommand As IDbCommand) As Integer

        Dim dataAdapter As IDbDataAdapter = _iDatabaseProvider.CreateDataAdapter(Nothing, insertCommand, updateCommand, deleteCommand)
        ' Update looks for a source table named Table by default, so mapping that name to the
        ' first table's name makes Update process that table; ds must hold at least one table or
        ' Tables(0) throws.
        dataAdapter.TableMappings.Add("Table", ds.Tables(0).TableName)
        Return dataAdapter.Update(ds)

    End Function

End Class
