Imports WRDB.DBProviders
Imports Xunit

''' <summary>
''' A SELECT split into its parts by clsSQLParser.
''' </summary>
Public Class ParserTests

    <Fact>
    Public Sub ParsesEachPartOfASelect()
        ' The subquery in WHERE has its own FROM and parentheses. The WHERE part must run to GROUP
        ' BY rather than stop inside the subquery.
        Dim p As New clsSQLParser("SELECT DISTINCT a, COUNT(b) FROM Results r WHERE a > (SELECT MIN(x) FROM t) GROUP BY a HAVING COUNT(b) > 1 ORDER BY a DESC")
        Assert.Equal(clsSQLParser.enumQueryType.Select, p.QueryType)
        Assert.True(p.ParseSelect)
        Assert.Equal("a, COUNT(b)", p.Fields)
        ' From keeps the alias r, while Table below gives the bare name.
        Assert.Equal("Results r", p.From)
        Assert.Equal("Results", p.Table)
        Assert.Equal("a > (SELECT MIN(x) FROM t)", p.Where)
        Assert.Equal("a", p.GroupBy)
        Assert.Equal("COUNT(b) > 1", p.Having)
        Assert.Equal("a DESC", p.OrderBy)
        Dim Bracketed As New clsSQLParser("SELECT * FROM [My Table] x")
        Assert.True(Bracketed.ParseSelect)
        ' The brackets stay part of the table name, and the alias x is dropped.
        Assert.Equal("[My Table]", Bracketed.Table)
    End Sub

    <Fact>
    Public Sub TellsTheQueryType()
        Assert.Equal(clsSQLParser.enumQueryType.Update, New clsSQLParser("update t set a=1").QueryType)
        ' MERGE is a statement the parser does not classify. Blank text is a parse error instead.
        Assert.Equal(clsSQLParser.enumQueryType.Unknown, New clsSQLParser("MERGE INTO t").QueryType)
        Assert.Equal(clsSQLParser.enumQueryType.ParseError, New clsSQLParser("   ").QueryType)
        ' ParseSelect returns False for anything that is not a SELECT.
        Assert.False(New clsSQLParser("DELETE FROM t").ParseSelect)
    End Sub

    <Fact>
    Public Sub ReportsWhatItCannotParse()
        Dim p As New clsSQLParser("SELECT a FROM t1 x, t2 y")
        Assert.False(p.ParseSelect)
        ' A comma-separated FROM list is not parsed, and the error quotes the whole list.
        Assert.Equal("Unable to parse table in FROM list: t1 x, t2 y", p.LastParseError)
        ' ParseErrors holds just this one message.
        Assert.Equal({p.LastParseError}, p.ParseErrors)
        Dim Cut As New clsSQLParser("SELECT a FROM")
        Assert.False(Cut.ParseSelect)
        ' SQL that ends at FROM gives a different, shorter message.
        Assert.Equal("Unable to parse FROM list.", Cut.LastParseError)
    End Sub
End Class
