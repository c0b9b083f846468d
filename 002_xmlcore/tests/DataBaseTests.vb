Imports System.Data
Imports Xunit
Imports xml.core

Public Class DataBaseTests

    <Fact>
    Public Sub NothingIsSentAsSqlNull()
        ' addInParameter must turn a Nothing value into the DBNull.Value singleton. Assert.Same
        ' checks that exact instance.
        Dim cmd As New SqlClient.SqlCommand
        Call New DataBase(New ProviderMsSql).addInParameter(cmd, "@Message", DbType.String, Nothing)
        Assert.Same(DBNull.Value, cmd.Parameters("@Message").Value)
    End Sub

End Class
