Imports WRDB.DBProviders
Imports Xunit

Public Class SqlTextTests
    <Fact>
    Public Sub DateTimeFollowsEngine()
        Dim db = clsDB.GetDataProvider(clsDB.enumDBType.SQLite)
        Assert.Equal("'2024-03-05 13:04:05'", db.DateTime(New Date(2024, 3, 5, 13, 4, 5)))
    End Sub
End Class
