Imports System.IO
Imports FirebirdSql.Data.FirebirdClient
Imports WRDB.DBProviders
Imports Xunit

''' <summary>
''' Runs against the Firebird server that the test command starts, on the database file that it
''' creates there; host, file, user and password come from the settings below.
''' </summary>
Public Class FirebirdTests
    Inherits JobTests

    Private Shared ReadOnly Host As String = Setting("WRDB_FIREBIRD_HOST", "localhost")
    Private Shared ReadOnly Database As String = Setting("WRDB_FIREBIRD_DATABASE", "/var/lib/firebird/3.0/data/wrdbtest.fdb")
    Private Shared ReadOnly User As String = Setting("WRDB_FIREBIRD_USER", "SYSDBA")
    Private Shared ReadOnly Password As String = Setting("WRDB_FIREBIRD_PASSWORD", "masterkey")

    Protected Overrides Function Open() As clsDB
        Return clsDB.GetDataProvider(clsDB.enumDBType.Firebird, Host, Database, User, Password)
    End Function

    ''' <summary>
    ''' Ends the client's pooled attachments as a closing program would: Firebird refuses to drop
    ''' a table that an open attachment has used for an import followed by a DELETE.
    ''' </summary>
    Public Overrides Sub Dispose()
        FbConnection.ClearPool(CType(db.Connection, FbConnection))
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub ConnectsButLeavesCreatingToTheAdministrator()
        Assert.IsType(Of clsDBFirebird)(db)
        Assert.True(db.TestConnection)
        Assert.False(clsDB.GetDataProvider(clsDB.enumDBType.Firebird, Host, Database & ".missing", User, Password).TestConnection)
        Assert.False(db.CreateDatabase("other"))
        Assert.Throws(Of DbSqlException)(Sub() db.RepairDatabase())
    End Sub

    <Fact>
    Public Sub RenameNeedsTheTemplate()
        db.CreateTable("Results", ResultsTemplate)
        Dim ex = Assert.Throws(Of Exception)(Function() db.RenameTable("Results", "Renamed"))
        Assert.Contains("template", ex.Message)
    End Sub

    <Fact>
    Public Sub HasTableAndViewPermissions()
        db.CreateTable("Results", ResultsTemplate)
        Assert.True(db.HasTablePermissions)
        Assert.True(db.HasViewPermissions)
    End Sub
End Class

''' <summary>
''' Firebird's embedded engine on a database file in a temporary folder. The test command lays
''' the six files that clsDBFirebird requires beside the library.
''' </summary>
Public Class FirebirdEmbeddedTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "wrdb-tests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly FileName As String = Path.Combine(Folder, "test.fdb")
    Private ReadOnly db As clsDB

    Public Sub New()
        Directory.CreateDirectory(Folder)
        db = clsDB.GetDataProvider(clsDB.enumDBType.Firebird_Embedded, FileName, "", "SYSDBA", "embedded")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub CreatesImportsAndCompactsADatabase()
        Assert.True(db.CreateDatabase(FileName))
        Assert.True(db.TestConnection)
        db.CreateTable("Gauges", {"GAUGE", "LEVEL_M"}, {clsDB.enumColType.String, clsDB.enumColType.Double})
        db.CreateIndex("Gauges", "GAUGE")
        Assert.Contains("GAUGE", db.GetIndexList("Gauges"))
        db.ImportTable("Results", WriteFile(Path.Combine(Folder, "r.txt"), "Station_ID|Result", "A|1.5", "B|2"), ResultsTemplate)
        db.RepairDatabase()
        Assert.False(File.Exists(Path.ChangeExtension(FileName, ".bak")))
        Assert.Equal({"1|A|1.5", "2|B|2"}, Rows(db, "SELECT RECID, STATION_ID, RESULT FROM Results ORDER BY RECID"))
    End Sub

    <Fact>
    Public Sub RefusesEmbeddedModeWithoutItsFiles()
        Dim Required As String = Path.Combine(Path.GetDirectoryName(GetType(clsDB).Assembly.Location), "firebird.msg")
        File.Move(Required, Required & ".away")
        Try
            Dim ex = Assert.Throws(Of DbSqlException)(Sub() db.DatabaseType = clsDB.enumDBType.Firebird_Embedded)
            Assert.Contains("fbembed.dll, icudt30.dll, icuin30.dll, icuuc30.dll, firebird.conf, firebird.msg", ex.Message)
        Finally
            File.Move(Required & ".away", Required)
        End Try
    End Sub
End Class
