Imports Xunit

Public Class SmokeTests
    <Fact>
    Public Sub SqliteOpens()
        Dim db = xml.indexer.Connection.DAL.CreateDatabase()
        Assert.Equal(1L, CLng(db.ExecuteScalar(System.Data.CommandType.Text, "SELECT 1")))
    End Sub
End Class
