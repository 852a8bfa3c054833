Imports System.IO
Imports WRDB.DBProviders
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' SQL run and tables filled, browsed, made, upgraded, imported and exported, the way a calling
''' program does it, on the engine that each derived class opens through clsDB.GetDataProvider.
''' </summary>
Public MustInherit Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder, and Dispose
    ''' removes it.
    ''' </summary>
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "wrdb-tests-" & Guid.NewGuid.ToString("N"))
    Protected db As clsDB

    ''' <summary>
    ''' Called once from the constructor, before the cleanup loops run on the connection it returns.
    ''' </summary>
    Protected MustOverride Function Open() As clsDB

    Public Sub New()
        Directory.CreateDirectory(Folder)
        db = Open()
        ' Server databases are shared between runs: start each test from an empty one.
        For Each View As String In db.GetViewList : db.DropView(View) : Next
        ' Views are dropped before tables, so no view is left pointing at a table that is already
        ' gone.
        For Each Table As String In db.GetTableList : db.DropTable(Table) : Next
    End Sub

    ''' <summary>
    ''' Overridable so an engine can release its own resources first. The connection is closed
    ''' before the folder and any database file in it are deleted.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        db.CloseConnection()
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Integer primary key plus a 20-character name. CreateSites uses it, and BrowsesTheSchema uses
    ''' it as a structure that does not match ResultsTemplate.
    ''' </summary>
    Private Function SitesTemplate() As DataTable
        Dim dt As New DataTable("Sites")
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("NAME", GetType(String)).MaxLength = 20
        dt.PrimaryKey = {dt.Columns("ID")}
        Return dt
    End Function

    Private Sub CreateSites(ByVal ParamArray Names() As String)
        db.CreateTable("Sites", SitesTemplate)
        For i As Integer = 0 To Names.Length - 1
            ' IDs start at 1, so Names(0) gets ID 1. The statement has one placeholder for two
            ' columns, so ValueList must expand to both values.
            db.ExecuteNonQuery("INSERT INTO Sites (ID, NAME) VALUES ({0})", db.ValueList(i + 1, Names(i)))
        Next
    End Sub

    Private Function ImportFile(ByVal ParamArray ExtraLines() As String) As String
        ' results0.txt holds the object for the first data row, whose Object_Type is txt. Its ten
        ' characters show up as "10 bytes" after import, and export writes them back out as
        ' export0.txt.
        File.WriteAllText(Path.Combine(Folder, "results0.txt"), "object one")
        ' The header is mixed case. The rows cover a quoted station name with a space, a comment
        ' line, <NULL>, empty fields and both T/F and 1/0 flags. ExtraLines go before the final S4
        ' row, so a bad line sits in the middle of the file.
        Return WriteFile(Path.Combine(Folder, "results.txt"),
            {"Station_ID|Date_Time|Result|Validated|Samples|Object_Type|Object_Value",
             "# a comment line",
             """S 1""|2024-01-02 03:04:05|1.5|T|3|txt|",
             "S2|<NULL>|2.25|0|4||"}.Concat(ExtraLines).Concat({"S4|2024-02-03|-7|F|6||"}).ToArray)
    End Function

    ''' <summary>
    ''' CREATE_UPDATE is left out. Tests check it on its own or append it where two tables must
    ''' match exactly.
    ''' </summary>
    Private Const ResultColumns As String = "RECID, STATION_ID, DATE_TIME, RESULT, VALIDATED, SAMPLES, OBJECT_TYPE, OBJECT_VALUE"

    <Fact>
    Public Sub RunsSql()
        db.ExecuteNonQuery("CREATE TABLE Sites (ID INT, NAME VARCHAR(20))")
        ' TextString must quote and escape the apostrophe, because the name is read back below as
        ' A'1.
        Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO Sites VALUES ({0}, {1})", 1, db.TextString("A'1")))
        Dim Trans As Common.DbTransaction = db.BeginTransaction
        db.ExecuteNonQuery(Trans, "INSERT INTO Sites VALUES (2, 'B')")
        ' A count inside the open transaction sees its own uncommitted row.
        Assert.Equal(1, CInt(db.ExecuteScalar(Trans, "SELECT COUNT(*) FROM Sites WHERE ID = {0}", 2)))
        db.ExecuteNonQuery(Trans, "INSERT INTO Sites VALUES (4, 'D')")
        db.EndTransaction(Trans, clsDB.enumEndTransaction.Commit)
        Trans = db.BeginTransaction
        db.ExecuteNonQuery(Trans, "INSERT INTO Sites VALUES ({0}, 'C')", 3)
        db.EndTransaction(Trans, clsDB.enumEndTransaction.Rollback)
        ' Rows 1, 2 and 4 remain, and the rolled-back 3 is gone.
        Assert.Equal(3, CInt(db.ExecuteScalar("SELECT COUNT(*) FROM Sites")))
        Dim Names As New List(Of String)
        Using dr = db.ExecuteReader("SELECT NAME FROM Sites WHERE ID > {0} ORDER BY ID", 0)
            While dr.Read : Names.Add(dr.GetString(0)) : End While
        End Using
        Assert.Equal({"A'1", "B", "D"}, Names)

        Dim Progress As New List(Of Long)
        ' The handler records every value reported, so the check below can see which progress
        ' values ExecuteSQL sends.
        AddHandler db.Progress, Sub(ByRef DB As clsDB, Value As Long, MaxValue As Long, Text As String) Progress.Add(Value)
        Assert.Equal(4, CInt(db.ExecuteSQL(clsDB.enumSQLType.Scalar, "Counting", "SELECT MAX(ID) FROM Sites")))
        Assert.Equal(1, CInt(db.ExecuteSQL(clsDB.enumSQLType.NonQuery, "Updating", "UPDATE Sites SET NAME = 'Z' WHERE ID = {0}", 2)))
        Using dr As Common.DbDataReader = CType(db.ExecuteSQL(clsDB.enumSQLType.Reader, "Reading", "SELECT NAME FROM Sites WHERE ID = 2"), Common.DbDataReader)
            Assert.True(dr.Read)
            Assert.Equal("Z", dr.GetString(0))
        End Using
        ' Across the three ExecuteSQL calls, the only non-negative values reported are 0 and 10.
        ' Negative values are filtered out before the comparison.
        Assert.Equal({0L, 10L}, Progress.Distinct.Where(Function(v) v >= 0).OrderBy(Function(v) v))

        Assert.True(db.IsSqlValid("SELECT ID FROM Sites"))
        Assert.False(db.IsSqlValid("SELECT MISSING FROM Sites"))
        ' The results of these two checks are not asserted. The row check that follows shows they
        ' changed nothing: A'1, Z and D are all still there and unchanged.
        db.IsSqlValid("UPDATE Sites SET NAME = (SELECT MAX(NAME) FROM Sites WHERE ID = 1)")
        db.IsSqlValid("DELETE FROM Sites WHERE ID = 0 OR ID > 0")
        Assert.Equal({"A'1", "Z", "D"}, Rows(db, "SELECT NAME FROM Sites ORDER BY ID"))
        ' The failing SQL text must appear in the message, both from ExecuteNonQuery and from
        ' ExecuteSQL.
        Dim ex = Assert.Throws(Of DbSqlException)(Sub() db.ExecuteNonQuery("INSERT INTO Nowhere VALUES (1)"))
        Assert.Contains("INSERT INTO Nowhere VALUES (1)", ex.Message)
        ex = Assert.Throws(Of DbSqlException)(Function() db.ExecuteSQL(clsDB.enumSQLType.NonQuery, "Failing", "INSERT INTO Nowhere VALUES (1)"))
        Assert.Contains("INSERT INTO Nowhere VALUES (1)", ex.Message)
    End Sub

    <Fact>
    Public Sub FillsTablesFromQueries()
        CreateSites("A", "B")
        ' ds starts as Nothing and is used afterwards, so AddTable must take it by reference and
        ' create the DataSet. The adapter it returns writes the edit back below.
        Dim ds As DataSet = Nothing
        Dim da As Common.DbDataAdapter = db.AddTable(ds, "Sites")
        Assert.Equal(2, ds.Tables("Sites").Rows.Count)
        ds.Tables("Sites").Select("ID = 1")(0)("NAME") = "Edited"
        ' Update commands are generated on the adapter here; without them da.Update has no UPDATE
        ' statement to run for the modified row.
        db.CommandBuilder(da)
        da.Update(ds.Tables("Sites"))
        Assert.Equal("Edited", db.ExecuteScalar("SELECT NAME FROM Sites WHERE ID = 1"))

        Dim dt As New DataTable
        ' No row has ID 3, so only ID 2 matches, and it yields the single row "B".
        Assert.True(db.AddTable(dt, "SELECT NAME FROM Sites WHERE ID = 3 OR ID = {0}", 2))
        Assert.Equal({"B"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Dim dt2 As New DataTable
        Assert.NotNull(db.AddTableAdapter(dt2, "SELECT * FROM Sites"))
        Assert.Equal(2, dt2.Rows.Count)
        Dim ds2 As New DataSet
        ' As from a window's thread: what the worker posts back waits until AddTableAsync returns.
        Dim Filled = Threading.Tasks.Task.Run(Function()
                                                  ' This context never runs anything posted to it. If
                                                  ' AddTableAsync depended on a posted continuation to
                                                  ' finish, the call would never return.
                                                  Threading.SynchronizationContext.SetSynchronizationContext(New WaitingThreadContext)
                                                  Return db.AddTableAsync(ds2, "Copy", "SELECT * FROM Sites")
                                              End Function)
        ' The 30-second bound turns such a deadlock into a test failure instead of a hung run.
        Assert.True(Filled.Wait(30000))
        Assert.NotNull(Filled.Result)
        Assert.Equal(2, ds2.Tables("Copy").Rows.Count)
        Dim Typed As New DataTable
        ' Column types come from the enum list, not from the query. The integer ID therefore
        ' arrives as Double, and the second row (ID 2) gives 2.0.
        Assert.True(db.CreateTable(Typed, {"N", "X"}, {clsDB.enumColType.String, clsDB.enumColType.Double}, "SELECT NAME, ID FROM Sites ORDER BY ID"))
        Assert.Equal(GetType(Double), Typed.Columns("X").DataType)
        Assert.Equal(2.0, Typed.Rows(1)("X"))
    End Sub

    <Fact>
    Public Sub BrowsesTheSchema()
        db.CreateTable("Results", ResultsTemplate)
        ' Three rows with one name repeated, for the count of 3 and the two distinct names below.
        CreateSites("One", "Two", "One")
        db.ExecuteNonQuery("CREATE VIEW Sitenames AS SELECT NAME FROM Sites")
        ' The order of GetTableList is not relied on, so the list is sorted before comparing.
        Assert.Equal({"Results", "Sites"}, db.GetTableList.OrderBy(Function(t) t))
        Assert.Equal({"Sitenames"}, db.GetViewList)
        ' Two tables plus one view make three.
        Assert.Equal(3, db.GetTableViewList.Count)
        Assert.Equal(ResultsTemplate.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), db.GetColumnList("Results"))
        ' RECID is expected to be the only index on the newly created Results table.
        Assert.Equal({"RECID"}, db.GetIndexList("Results"))
        Assert.True(db.IsTableIndexed("Results"))
        Assert.Equal(3, db.GetRecordCount("Sites"))
        ' The repeated "One" is returned once.
        Assert.Equal({"One", "Two"}, db.GetRecordList("Sites", "NAME"))
        Assert.Contains("SELECT", db.GetReservedWords)
        ' And and Or do not short-circuit, so every existence check runs even after one has
        ' already decided the result.
        Assert.True(db.TableExists("Sites") And db.ViewExists("Sitenames") And db.TableViewExists("Sitenames"))
        Assert.False(db.TableExists("Sitenames") Or db.ViewExists("Sites") Or db.TableViewExists("Nowhere"))
        Assert.True(db.CheckTableStructure("Results", ResultsTemplate))
        ' The columns of Sites do not match the Results template, so the structure check fails.
        Assert.False(db.CheckTableStructure("Sites", ResultsTemplate))
    End Sub

    <Fact>
    Public Sub MakesAndChangesTables()
        Assert.Contains("PRIMARY KEY", db.CreateTableSQL("Results", ResultsTemplate))
        ' Every engine that runs this test is expected to produce this bracket-quoted text.
        Assert.StartsWith("CREATE VIEW [Results] AS SELECT NULL AS [RECID], NULL AS [STATION_ID]", db.CreateNullViewSQL("Results", ResultsTemplate))
        Assert.True(db.CreateTable("Results", ResultsTemplate))
        Assert.True(db.CreateTable("Archive", ResultsTemplate))
        Assert.True(db.CreateTable("Notes", {"NOTE", "AMOUNT", "WHEN_MADE"}, {clsDB.enumColType.String, clsDB.enumColType.Double, clsDB.enumColType.Date}))
        Assert.Equal({"NOTE", "AMOUNT", "WHEN_MADE"}, db.GetColumnList("Notes"))
        db.ExecuteNonQuery("INSERT INTO Results (RECID, STATION_ID) VALUES (1, 'S1')")
        db.ExecuteNonQuery("INSERT INTO Results (RECID, STATION_ID) VALUES (2, 'S2')")
        ' After stamping, no row is left with a NULL CREATE_UPDATE.
        Assert.True(db.UpdateRecordTimeStamp("Results"))
        Assert.Equal(0, CInt(db.ExecuteScalar("SELECT COUNT(*) FROM Results WHERE CREATE_UPDATE IS NULL")))

        Assert.True(db.AppendTable("Archive", "Results"))
        db.CreateIndex("Archive", "STATION_ID")
        Assert.Contains("STATION_ID", db.GetIndexList("Archive"))
        db.DropIndex("Archive", "STATION_ID")
        Assert.DoesNotContain("STATION_ID", db.GetIndexList("Archive"))
        ' The template is passed here because Firebird refuses a rename without it.
        Assert.True(db.RenameTable("Archive", "Kept", ResultsTemplate))
        Assert.Equal(2, db.GetRecordCount("Kept"))
        Assert.False(db.TableExists("Archive"))

        Dim Saved As New DataTable
        Saved.Columns.Add("RECID", GetType(Integer))
        Saved.Columns.Add("NAME", GetType(String))
        Saved.Columns.Add("AMOUNT", GetType(Double))
        Saved.Columns.Add("WHEN_MADE", GetType(Date))
        Saved.Columns.Add("DONE", GetType(Boolean))
        Saved.Rows.Add(1, "it's", 1.5, New Date(2020, 1, 2), True)
        Saved.Rows.Add(2, "b", DBNull.Value, DBNull.Value, DBNull.Value)
        ' The apostrophe is kept, the Date gains 00:00:00, True is stored as 1 and DBNull as NULL.
        ' Ordering by NAME DESC puts "it's" before "b".
        Assert.True(db.SaveTable("Saved", Saved))
        Assert.Equal({"1|it's|1.5|2020-01-02 00:00:00|1", "2|b|NULL|NULL|NULL"}, Rows(db, "SELECT * FROM Saved ORDER BY NAME DESC"))
        Saved.Rows.Add(3, "c", Double.PositiveInfinity, DBNull.Value, DBNull.Value)
        ' An infinite Double cannot be saved. Afterwards the table holds 0 rows, not the two rows
        ' saved before.
        Assert.ThrowsAny(Of Exception)(Function() db.SaveTable("Saved", Saved))
        Assert.Equal(0, db.GetRecordCount("Saved"))

        db.ExecuteNonQuery("CREATE VIEW Recent AS SELECT * FROM Kept")
        db.DropView("Recent")
        db.DropTable("Kept")
        Assert.False(db.ViewExists("Recent") Or db.TableExists("Kept"))

        ' The handler cancels at the first progress report. SaveTable then returns False, and the
        ' in-memory table still holds all 3 rows.
        AddHandler db.Progress, Sub(ByRef DB As clsDB, Value As Long, MaxValue As Long, Text As String) DB.Cancel()
        Assert.False(db.SaveTable("Saved", Saved))
        Assert.Equal(3, Saved.Rows.Count)
    End Sub

    <Fact>
    Public Sub UpgradesTablesToANewTemplate()
        db.CreateTable("Results", ResultsTemplate)
        db.ExecuteNonQuery("INSERT INTO Results (RECID, STATION_ID, SAMPLES) VALUES (1, 'S1', 5)")
        db.ExecuteNonQuery("INSERT INTO Results (RECID, STATION_ID, SAMPLES) VALUES (2, 'S2', 6)")
        ' This is a separate table: the later upgrade back to ResultsTemplate needs SAMPLES to
        ' still be in that template.
        Dim Newer As DataTable = ResultsTemplate()
        Newer.Columns.Remove("SAMPLES")
        Newer.Columns.Add("NOTE", GetType(String)).MaxLength = 50
        Dim NewerColumns = Newer.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList

        ' Existing rows survive, SAMPLES is dropped, and the new NOTE column is NULL.
        Assert.True(db.UpgradeTable("Results", Newer))
        Assert.Equal(NewerColumns, db.GetColumnList("Results"))
        Assert.Equal({"1|S1|NULL", "2|S2|NULL"}, Rows(db, "SELECT RECID, STATION_ID, NOTE FROM Results ORDER BY RECID"))

        ' SAMPLES comes back, but its 5 and 6 are gone. The column was dropped in between, so both
        ' rows read NULL.
        Assert.True(db.UpgradeDataTable("Results", ResultsTemplate))
        Assert.Equal({"1|S1|NULL", "2|S2|NULL"}, Rows(db, "SELECT RECID, STATION_ID, SAMPLES FROM Results ORDER BY RECID"))

        ' The brute-force path ends with the same column list and keeps the station values.
        Assert.True(db.UpgradeTableBruteForce("Results", Newer))
        Assert.Equal(NewerColumns, db.GetColumnList("Results"))
        Assert.Equal({"S1", "S2"}, db.GetRecordList("Results", "STATION_ID"))
    End Sub

    <Fact>
    Public Sub ImportsATabDelimitedFile()
        ' The extra S3 line has "bad" as its Result. It becomes the third data row and fails, so
        ' the stored RECIDs are 1, 2 and 4. The quotes around "S 1" are removed, T becomes 1, F
        ' and 0 become 0, a bare date gains 00:00:00, and <NULL> and empty fields become NULL.
        ImportWithErrorReport(Sub() db.ImportTable("Results", ImportFile("S3|2024-02-02|bad|1|5||"), ResultsTemplate))
        Assert.Equal({"1|S 1|2024-01-02 03:04:05|1.5|1|3|txt|10 bytes", "2|S2|NULL|2.25|0|4|NULL|NULL", "4|S4|2024-02-03 00:00:00|-7|0|6|NULL|NULL"},
                     Rows(db, "SELECT " & ResultColumns & " FROM Results ORDER BY RECID"))
        ' The split accepts either line ending. Empty entries are dropped, so a trailing newline
        ' is not counted as a line.
        Dim Report As String() = ErrorReport("Results").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, Report.Length)
        Assert.StartsWith("4" & vbTab & "Unexpected error", Report(1))
        ' Every imported row carries a time stamp.
        Assert.Equal(0, CInt(db.ExecuteScalar("SELECT COUNT(*) FROM Results WHERE CREATE_UPDATE IS NULL")))
    End Sub

    <Fact>
    Public Sub ImportUpdatesOrAppendsByKey()
        ' STATION_ID is the key that decides whether an imported line updates a row or adds one.
        Dim Keyed As DataTable = ResultsTemplate("STATION_ID")
        db.ImportTable("Results", WriteFile(Path.Combine(Folder, "a.txt"), "Station_ID|Result", "A|1", "B|2"), Keyed)
        ' With the first flag set, A's 1 is replaced by 10, C is added, and B is left alone.
        db.ImportTable("Results", WriteFile(Path.Combine(Folder, "b.txt"), "Station_ID|Result", "A|10", "C|3"), Keyed, True)
        Assert.Equal({"A|10", "B|2", "C|3"}, Rows(db, "SELECT STATION_ID, RESULT FROM Results ORDER BY STATION_ID"))
        ' With the second flag also set, A keeps its 10 and only D is added, so matching rows are
        ' not updated.
        db.ImportTable("Results", WriteFile(Path.Combine(Folder, "c.txt"), "Station_ID|Result", "A|100", "D|4"), Keyed, True, True)
        Assert.Equal({"A|10", "B|2", "C|3", "D|4"}, Rows(db, "SELECT STATION_ID, RESULT FROM Results ORDER BY STATION_ID"))
        ' Six data lines across the three files give a maximum RECID of 6, though only four rows
        ' remain.
        Assert.Equal(6, CInt(db.ExecuteScalar("SELECT MAX(RECID) FROM Results")))
    End Sub

    <Fact>
    Public Sub ImportsTextWholeWhereTheTemplateGivesNoLength()
        Dim Template As New DataTable
        Template.Columns.Add("RIVER", GetType(String))
        ' The template column has no length, and the comma inside "Pine, lower" must not split the
        ' value.
        db.ImportTable("Rivers", WriteFile(Path.Combine(Folder, "rivers.txt"), "River", "Oak", "Pine, lower"), Template)
        Assert.Equal({"Oak", "Pine, lower"}, db.GetRecordList("Rivers", "RIVER"))
    End Sub

    <Fact>
    Public Sub ExportsATableThatImportsBack()
        db.ImportTable("Results", ImportFile(), ResultsTemplate)
        Dim ExportFile As String = Path.Combine(Folder, "export.txt")
        Assert.True(db.ExportTable("Results", ExportFile))
        Dim Lines As String() = File.ReadAllLines(ExportFile)
        ' The export header is tab-separated. It leaves out RECID but ends with CREATE_UPDATE.
        Assert.Equal("STATION_ID	DATE_TIME	RESULT	VALIDATED	SAMPLES	OBJECT_TYPE	OBJECT_VALUE	CREATE_UPDATE", Lines(0))
        ' OBJECT_VALUE is written empty in the line; the object's content goes to export0.txt.
        Assert.StartsWith("S 1	2024-01-02 03:04:05	1.5	1	3	txt		", Lines(1))
        Assert.Equal("object one", File.ReadAllText(Path.Combine(Folder, "export0.txt")))

        Dim QueryFile As String = Path.Combine(Folder, "query.txt")
        ' Only the selected columns are written. Only S2's 2.25 exceeds 2; 1.5 and -7 do not.
        Assert.True(db.ExportTable("Results", QueryFile, "SELECT STATION_ID, RESULT FROM Results WHERE RESULT > 2"))
        Assert.Equal({"STATION_ID	RESULT", "S2	2.25"}, File.ReadAllLines(QueryFile))
        ' A failing query makes ExportTable return False rather than throw.
        Assert.False(db.ExportTable("Results", Path.Combine(Folder, "failed.txt"), "SELECT MISSING FROM Results"))

        ' Re-importing the export must reproduce every compared column, RECID and CREATE_UPDATE
        ' included, along with the object read back from export0.txt.
        db.ImportTable("Again", ExportFile, ResultsTemplate)
        Assert.Equal(Rows(db, "SELECT " & ResultColumns & ", CREATE_UPDATE FROM Results ORDER BY RECID"),
                     Rows(db, "SELECT " & ResultColumns & ", CREATE_UPDATE FROM Again ORDER BY RECID"))
    End Sub

    ''' <summary>
    ''' The context of a window's thread while it waits: nothing posted to it runs.
    ''' </summary>
    Private Class WaitingThreadContext
        Inherits Threading.SynchronizationContext

        ''' <summary>
        ''' Dropping every posted callback models a window's thread that is blocked waiting.
        ''' </summary>
        Public Overrides Sub Post(ByVal Callback As Threading.SendOrPostCallback, ByVal State As Object)
        End Sub
    End Class
End Class
