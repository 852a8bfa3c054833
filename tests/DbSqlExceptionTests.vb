Imports WRDB.DBProviders
Imports Xunit

''' <summary>
''' The error that every provider raises for a failing statement.
''' </summary>
Public Class DbSqlExceptionTests

    <Fact>
    Public Sub LaysOutTheSqlAndKeepsTheCause()
        ' The cause's message is expected as the last section of the laid-out text.
        Dim Cause As New InvalidOperationException("no such column")
        Dim ex As New DbSqlException("Query failed", "SELECT A FROM T WHERE A=1 AND B=2", Cause)
        ' In a VB literal "\n" is two plain characters, and the Replace turns each pair into CRLF,
        ' while the breaks before FROM, WHERE and AND are bare line feeds. FROM and WHERE are
        ' indented two spaces and AND four.
        Assert.Equal(("Query failed\n\nThe SQL string was:\n\nSELECT A" & vbLf & "  FROM T" & vbLf & "  WHERE A=1" & vbLf & "    AND B=2\n\nThe detailed error was:\n\nno such column").Replace("\n", vbCrLf), ex.Message)
        Assert.Same(Cause, ex.InnerException)
        ' With an empty SQL string the whole SQL section is left out.
        Assert.Equal("Query failed\n\nThe detailed error was:\n\nno such column".Replace("\n", vbCrLf), New DbSqlException("Query failed", "", Cause).Message)
        ' The ODBC escape braces must come through the layout untouched while FROM still moves to
        ' its own line.
        Assert.Contains("SELECT {fn UCASE(A)}" & vbLf & "  FROM T", New DbSqlException("Query failed", "SELECT {fn UCASE(A)} FROM T", Cause).Message)
    End Sub

    <Fact>
    Public Sub WarnsOfATimeoutAnywhereInTheChain()
        Dim Cause As New Exception("outer", New TimeoutException("Connection TIMEOUT expired"))
        ' The TimeoutException sits one level down in the chain, so the check has to walk inner
        ' exceptions.
        Assert.StartsWith("Warning! A database timeout error occurred.", New DbSqlException("Query failed", Cause).Message)
        Assert.StartsWith("Query failed", New DbSqlException("Query failed", New Exception("other")).Message)
    End Sub

    <Fact>
    Public Sub KeepsTheLastException()
        Dim FileName As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N") & ".db")
        Try
            Dim db As clsDB = clsDB.GetDataProvider(clsDB.enumDBType.SQLite, FileName)
            Assert.Throws(Of DbSqlException)(Function() db.ExecuteNonQuery("DELETE FROM Nowhere"))
            ' LastException holds the engine's own DbException rather than the DbSqlException
            ' wrapper.
            Assert.IsAssignableFrom(Of Common.DbException)(db.LastException)
            ' The CREATE affects no rows, so the expected 1 comes from the INSERT in the same
            ' call.
            Assert.Equal(1, db.ExecuteNonQuery("CREATE TABLE A (X INT); INSERT INTO A VALUES (1)"))
            ' A call that succeeds clears the exception left by the earlier failure.
            Assert.Null(db.LastException)
        Finally
            IO.File.Delete(FileName)
        End Try
    End Sub
End Class
