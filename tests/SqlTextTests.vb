Imports WRDB.DBProviders
Imports Xunit

''' <summary>
''' The SQL that each engine is given, which needs no server.
''' </summary>
Public Class SqlTextTests

    ''' <summary>
    ''' Calls the factory with only the engine type, with no file or owner, so every assertion that
    ''' uses it checks generated text without opening a connection.
    ''' </summary>
    Private Shared Function Provider(ByVal DatabaseType As clsDB.enumDBType) As clsDB
        Return clsDB.GetDataProvider(DatabaseType)
    End Function

    <Fact>
    Public Sub WritesLiteralsForTheEngine()
        ' Month 3 and day 5 differ, so the expected strings show whether an engine writes
        ' month-first, as in "03/05/2024", or year-first, as in "2024-03-05".
        Dim Stamp As New Date(2024, 3, 5, 13, 4, 5)
        Assert.Equal("'2024-03-05 13:04:05'", Provider(clsDB.enumDBType.SQLite).DateTime(Stamp))
        Assert.Equal("#03/05/2024 13:04:05#", Provider(clsDB.enumDBType.Paradox).DateTime(Stamp))
        Assert.Equal("TIMESTAMP '2024-03-05 13:04:05'", Provider(clsDB.enumDBType.Oracle).DateTime(Stamp))
        Assert.Equal("'03/05/2024 13:04:05'", Provider(clsDB.enumDBType.SQL_Server).DateTime(Stamp))
        ' For SQLite, a date as old as 1 January 1700 is written as NULL rather than as a quoted
        ' literal.
        Assert.Equal("NULL", Provider(clsDB.enumDBType.SQLite).DateTime(New Date(1700, 1, 1)))
        Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' The German culture writes dates as day.month.year with dots. The expected slashes below
        ' therefore prove that the Excel and Firebird literals do not follow the thread's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("#03/05/2024 13:04:05#", Provider(clsDB.enumDBType.Excel).DateTime(Stamp))
            Assert.Equal("'03/05/2024 13:04:05'", Provider(clsDB.enumDBType.Firebird).DateTime(Stamp))
        Finally
            ' Restoring the culture in Finally keeps a failed assertion from leaving German
            ' formatting on the thread for later tests.
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        Dim Sql As clsDB = Provider(clsDB.enumDBType.MySQL)
        Assert.Equal("'it''s'", Sql.TextString("it's"))
        ' The second argument is a maximum length, so "abc" is cut to "ab" before it is quoted.
        Assert.Equal("'ab'", Sql.TextString("abc", 2))
        Assert.Equal("NULL", Sql.TextString(""))
        Assert.Equal("1.5", Sql.Numeric(1.5))
        Assert.Equal("NULL", Sql.Numeric(Double.NaN))
        Assert.Equal("1", Sql.Logical(True))
        ' ValueList quotes text, writes False as 0 and uses the same year-first date literal,
        ' joined by commas with no spaces.
        Assert.Equal("'a',2,0,'2024-03-05 13:04:05'", Sql.ValueList("a", 2, False, Stamp))
    End Sub

    <Fact>
    Public Sub WritesExpressionsForTheEngine()
        Assert.Equal("CAST(X AS CHAR)", Provider(clsDB.enumDBType.MySQL).CastAs("X", clsDB.enumCastType.String_))
        Assert.Equal("CAST(X AS SMALLINT)", Provider(clsDB.enumDBType.Firebird).CastAs("X", clsDB.enumCastType.Boolean_))
        Assert.Equal("CAST(X AS NUMBER(8))", Provider(clsDB.enumDBType.Oracle).CastAs("X", clsDB.enumCastType.Integer_))
        Assert.Equal("&", Provider(clsDB.enumDBType.Paradox).Concat)
        Assert.Equal("+", Provider(clsDB.enumDBType.SQL_Server).Concat)
        Assert.Equal("||", Provider(clsDB.enumDBType.SQLite).Concat)
        Assert.Equal("strftime('%m/%d/%Y',D)", Provider(clsDB.enumDBType.SQLite).DateFormat("D"))
        ' With the YYYYMM format, MySQL's pattern puts the year and month together, giving
        ' "202403" for the sample date.
        Assert.Equal("DATE_FORMAT(D,'%Y%m')", Provider(clsDB.enumDBType.MySQL).DateFormat("D", clsDB.enumDateFormat.YYYYMM))
        ' The SQL Server expression carries its own column alias, which callers must not alias
        ' again.
        Assert.Equal("CONVERT(VARCHAR(6), D, 112) AS [YYYYMM]", Provider(clsDB.enumDBType.SQL_Server).DateFormat("D", clsDB.enumDateFormat.YYYYMM))
        Assert.Equal("FORMAT(N,'#.00')", Provider(clsDB.enumDBType.Excel).NumberFormat("N", 2))
        Assert.Equal("CAST(CAST(N AS DECIMAL(20,3)) AS VARCHAR(20))", Provider(clsDB.enumDBType.Firebird_Embedded).NumberFormat("N", 3))
        Assert.Equal("TRIM(TO_CHAR(N,'9999999999.99'))", Provider(clsDB.enumDBType.Oracle).NumberFormat("N", 2))
        Assert.Equal("ROUND(N,3)", Provider(clsDB.enumDBType.SQLite).NumberFormat("N", 3))
        Assert.Equal("ROW_NUMBER() OVER (ORDER BY (SELECT 0))", Provider(clsDB.enumDBType.SQL_Server).RecordID)
        Assert.Equal("ROWNUM", Provider(clsDB.enumDBType.Oracle).RecordID)
        ' The lambda delays reading RecordID until Assert.Throws runs it, so the
        ' ApplicationException that SQLite raises is caught there.
        Assert.Throws(Of ApplicationException)(Function() Provider(clsDB.enumDBType.SQLite).RecordID)
        Assert.Equal("UCASE", Provider(clsDB.enumDBType.DBase).UCase)
        Assert.Equal("UPPER", Provider(clsDB.enumDBType.MySQL).UCase)
        Assert.Equal("CASE WHEN A=1 THEN 'x' ELSE 'y' END", Provider(clsDB.enumDBType.SQLite).CaseSQL("A=1", "'x'", "'y'"))
        Assert.Equal("SWITCH ( A=1, 'x', True, 'y' )", Provider(clsDB.enumDBType.DBase).CaseSQL("A=1", "'x'", "'y'"))
    End Sub

    <Fact>
    Public Sub WritesNamesForTheEngine()
        ' The owner passed to the factory becomes the schema prefix. Owner and table are both
        ' upper-cased and double-quoted for Oracle.
        Dim Oracle As clsDB = clsDB.GetDataProvider(clsDB.enumDBType.Oracle, "", "Owner")
        Assert.Equal("""OWNER"".""RESULTS""", Oracle.FullTableName("Results"))
        ' Paradox drops the ".db" extension and upper-cases the remaining name before bracketing
        ' it.
        Assert.Equal("[RESULTS]", Provider(clsDB.enumDBType.Paradox).FullTableName("results.db"))
        Assert.Equal("Results", Provider(clsDB.enumDBType.MySQL).FullTableName("Results"))
        Assert.Equal("[Results]", Provider(clsDB.enumDBType.SQLite).FullTableName("Results"))
        Assert.Equal("Results", Provider(clsDB.enumDBType.SQL_Server).TableName("[Owner].[Results]"))
        Assert.Equal("`a`,`b`", Provider(clsDB.enumDBType.MySQL).AddBrackets("a,b"))
        Assert.Equal("""A"".""B""", Provider(clsDB.enumDBType.Firebird).AddBrackets("a.b"))
        Assert.Equal("a.b", Provider(clsDB.enumDBType.SQL_Server).RemoveBrackets("[a].[b]"))
        Assert.Equal("?", Provider(clsDB.enumDBType.Text).ParameterName("X"))
        Assert.Equal(":X", Provider(clsDB.enumDBType.Oracle).ParameterName("X"))
        Assert.Equal("?X", Provider(clsDB.enumDBType.MySQL).ParameterName("X"))
        Assert.Equal("@X", Provider(clsDB.enumDBType.SQLite).ParameterName("X"))
        ' Proper lowers each word and capitalizes the letter after a space, underscore or
        ' parenthesis.
        Assert.Equal("Water_Quality (Lake)", Provider(clsDB.enumDBType.SQLite).Proper("WATER_QUALITY (LAKE)"))
        Assert.False(Provider(clsDB.enumDBType.SQL_Server_CE).SupportsViews)
        Assert.True(Provider(clsDB.enumDBType.Firebird).SupportsViews)
        Assert.True(Provider(clsDB.enumDBType.CSV).IsPrimaryKeyRequired)
        Assert.False(Provider(clsDB.enumDBType.MySQL).IsPrimaryKeyRequired)
    End Sub

    <Fact>
    Public Sub MakesValidObjectNames()
        ' A GUID in "N" format gives 32 hex digits with no hyphens, so the SQLite file name is
        ' unique in the temp folder.
        Dim FileName As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N") & ".db")
        Try
            Dim db As clsDB = clsDB.GetDataProvider(clsDB.enumDBType.SQLite, FileName)
            ' A leading digit gets an "A" prefix, and the space and hyphen become underscores.
            Assert.Equal("A1st_Site_Name", db.GetValidObjectName("1st Site-Name"))
            Assert.Equal("[SELECT]", db.GetValidObjectName("SELECT"))
            Assert.Equal("Lake_s", db.GetValidTableName("Lake's"))
            ' A dotted three-part name is returned unchanged, space included.
            Assert.Equal("TempDB.dbo.x y", db.GetValidTableName("TempDB.dbo.x y"))
        Finally
            ' Runs even when an assertion fails. File.Delete does not throw if the file was never
            ' created.
            IO.File.Delete(FileName)
        End Try
    End Sub
End Class
