Imports System.IO
Imports WRDB.DBProviders
Imports Xunit

''' <summary>
''' Each test gets its own file, test.db, in the per-test folder from JobTests.
''' </summary>
Public Class SQLiteTests
    Inherits JobTests

    Protected Overrides Function Open() As clsDB
        Dim FileName As String = Path.Combine(Folder, "test.db")
        ' The empty file has to exist: as checked at the end of OpensTheFileAndClones, a missing
        ' file makes TestConnection return False.
        File.WriteAllBytes(FileName, New Byte() {})
        Return clsDB.GetDataProvider(clsDB.enumDBType.SQLite, FileName)
    End Function

    <Fact>
    Public Sub OpensTheFileAndClones()
        Assert.IsType(Of clsDBSQLite)(db)
        Assert.True(db.TestConnection)
        Assert.True(db.TestConnectionQuick(5))
        Assert.True(db.OpenConnection)
        db.CloseConnection()
        ' After CloseConnection the Connection object remains and reports Closed.
        Assert.Equal(ConnectionState.Closed, db.Connection.State)
        Dim Copy As clsDB = db.Clone
        Assert.IsType(Of clsDBSQLite)(Copy)
        db.CreateTable("Cloned", {"A"}, {clsDB.enumColType.Integer})
        ' The table is created through db after cloning, yet Copy sees it, so both work on the
        ' same file.
        Assert.True(Copy.TableExists("Cloned"))
        Assert.False(clsDB.GetDataProvider(clsDB.enumDBType.SQLite, Path.Combine(Folder, "missing.db")).TestConnection)
    End Sub

    <Fact>
    Public Sub LeavesCreatingAndCompactingToOtherTools()
        Assert.Throws(Of NotImplementedException)(Function() db.CreateDatabase("other"))
        ' Compacting fails with the provider's own exception type, while creating is not
        ' implemented at all.
        Assert.Throws(Of DbSqlException)(Sub() db.RepairDatabase())
    End Sub

    <Fact>
    Public Sub ImportStopsWhenCancelled()
        AddHandler db.Progress, Sub(ByRef DB As clsDB, Value As Long, MaxValue As Long, Text As String)
                                    ' Cancels at the first progress report whose text starts with
                                    ' "Importing".
                                    If Text.StartsWith("Importing") Then DB.Cancel()
                                End Sub
        Dim FileName = WriteFile(Path.Combine(Folder, "cancel.txt"), "Station_ID", "S1", "S2", "S3")
        Assert.False(db.ImportTable("Results", FileName, ResultsTemplate))
        ' The cancelled import returns False and leaves no rows in Results.
        Assert.Equal(0, db.GetRecordCount("Results"))
    End Sub

    <Fact>
    Public Sub ImportKeepsTheTextOfColumnsWithoutALength()
        Dim Template As New DataTable
        Template.Columns.Add("NAME", GetType(String))
        ' NAME has no length, and the whole text, space included, must be stored.
        db.ImportTable("Names", WriteFile(Path.Combine(Folder, "names.txt"), "Name", "Upper Creek"), Template)
        Assert.Equal("Upper Creek", db.ExecuteScalar("SELECT NAME FROM Names"))
    End Sub

    <Fact>
    Public Sub ImportRefusesAColumnThatTheTemplateLacks()
        db.CreateTable("Results", {"STATION_ID", "EXTRA"}, {clsDB.enumColType.String, clsDB.enumColType.Integer})
        Dim FileName = WriteFile(Path.Combine(Folder, "extra.txt"), "Station_ID", "S1")
        ' The existing table has EXTRA, which ResultsTemplate lacks. With the append flag set, the
        ' import throws an ApplicationException whose message names that column.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() db.ImportTable("Results", FileName, ResultsTemplate, True))
        Assert.Contains("EXTRA", ex.Message)
    End Sub
End Class
