Imports WRDB.DBProviders
Imports Xunit

''' <summary>
''' Runs against the MariaDB server that the test command starts; host, database, user and
''' password come from the settings below.
''' </summary>
Public Class MySQLTests
    Inherits JobTests

    Private Shared ReadOnly Host As String = Setting("WRDB_MYSQL_HOST", "localhost")
    Private Shared ReadOnly Database As String = Setting("WRDB_MYSQL_DATABASE", "wrdbtest")
    Private Shared ReadOnly User As String = Setting("WRDB_MYSQL_USER", "wrdb")
    Private Shared ReadOnly Password As String = Setting("WRDB_MYSQL_PASSWORD", "wrdbpass")

    Protected Overrides Function Open() As clsDB
        Return clsDB.GetDataProvider(clsDB.enumDBType.MySQL, Host, Database, User, Password)
    End Function

    <Fact>
    Public Sub ConnectsAndListsDatabases()
        Assert.IsType(Of clsDBMySQL)(db)
        Assert.True(db.TestConnection)
        ' A wrong password must make TestConnection return False rather than throw.
        Assert.False(clsDB.GetDataProvider(clsDB.enumDBType.MySQL, Host, Database, User, "wrong").TestConnection)
        Assert.Contains(Database, db.GetDatabaseList)
        ' This provider does not implement database creation at all, whereas Firebird only returns
        ' False.
        Assert.Throws(Of NotImplementedException)(Function() db.CreateDatabase("other"))
    End Sub

    <Fact>
    Public Sub RewritesDateRangesForMySQL()
        ' Two rows for the same station, so the MIN and MAX below come from different rows.
        db.ImportTable("Results", WriteFile(IO.Path.Combine(Folder, "r.txt"), "Station_ID|Date_Time", "A|2024-01-02 03:04:05", "A|2024-03-04 05:06:07"), ResultsTemplate)
        Dim dt As New DataTable
        db.AddTable(dt, "SELECT STATION_ID, MIN(DATE_TIME) AS FIRST_TIME, MAX(DATE_TIME) AS LAST_TIME FROM Results GROUP BY STATION_ID")
        ' The aggregated columns must come back as Date values equal to the imported times, to the
        ' second.
        Assert.Equal(New Date(2024, 1, 2, 3, 4, 5), dt.Rows(0)("FIRST_TIME"))
        Assert.Equal(New Date(2024, 3, 4, 5, 6, 7), dt.Rows(0)("LAST_TIME"))
    End Sub

    <Fact>
    Public Sub DropsALowerCaseTableByItsListedName()
        ' The name is lower case. DropTable must accept it exactly as GetTableList returns it,
        ' leaving no tables behind.
        db.CreateTable("rivers", {"NAME"}, {clsDB.enumColType.String})
        db.DropTable(db.GetTableList.Single)
        Assert.Empty(db.GetTableList)
    End Sub

    <Fact>
    Public Sub HasTableAndViewPermissions()
        db.CreateTable("Results", ResultsTemplate)
        Assert.True(db.HasTablePermissions)
        Assert.True(db.HasViewPermissions)
    End Sub
End Class
