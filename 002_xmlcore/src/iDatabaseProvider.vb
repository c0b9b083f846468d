Imports System.Data

''' <summary>
''' Builds ADO.NET objects through System.Data interfaces so callers stay independent of any one
''' provider. The adapter takes all four commands at once.
''' </summary>
Public Interface iDatabaseProvider
    Function CreateConnection() As IDbConnection
    Function CreateCommand() As IDbCommand
    Function CreateDataAdapter(ByVal selectCommand As IDbCommand, ByVal insertCommand As IDbCommand, ByVal updateCommand As IDbCommand, ByVal deleteCommand As IDbCommand) As IDbDataAdapter
    Function createParameter() As IDataParameter
End Interface
