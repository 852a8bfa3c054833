Imports System.IO
Imports WRDB.DBProviders
Imports Xunit

''' <summary>
''' Providers opened for the engines that need no server here, and a database created on the SQL
''' Server Compact stand-in.
''' </summary>
Public Class ProviderTests

    <Fact>
    Public Sub GivesEachEngineItsProvider()
        Dim Expected As New Dictionary(Of clsDB.enumDBType, Type) From {
            {clsDB.enumDBType.CSV, GetType(clsDBCsv)}, {clsDB.enumDBType.DBase, GetType(clsDBDBase)},
            {clsDB.enumDBType.Excel, GetType(clsDBExcel)}, {clsDB.enumDBType.Firebird, GetType(clsDBFirebird)},
            {clsDB.enumDBType.MySQL, GetType(clsDBMySQL)}, {clsDB.enumDBType.Oracle, GetType(clsDBOracle)},
            {clsDB.enumDBType.Paradox, GetType(clsDBParadox)}, {clsDB.enumDBType.SQL_Server, GetType(clsDBSQLServer)},
            {clsDB.enumDBType.SQL_Server_CE, GetType(clsDBSQLServerCE)}, {clsDB.enumDBType.SQLite, GetType(clsDBSQLite)},
            {clsDB.enumDBType.Text, GetType(clsDBText)}}
        For Each Pair In Expected
            ' The empty first argument is accepted here. Every provider is expected to keep the
            ' timeout of 45, except SQL Server Compact, which reports 0, and to leave Connection
            ' as Nothing.
            Dim db As clsDB = clsDB.GetDataProvider(Pair.Key, "", "Schema", "User", "Secret", 45)
            Assert.IsType(Pair.Value, db)
            Assert.Equal(Pair.Key, db.DatabaseType)
            Assert.Equal(If(Pair.Key = clsDB.enumDBType.SQL_Server_CE, 0, 45), db.CommandTimeout)
            Assert.Null(db.Connection)
        Next
        ' The Jet engine that Access needs runs only in a 32-bit process.
        Assert.True(Environment.Is64BitProcess)
        ' In this 64-bit process, asking for Access fails at once with a DbSqlException.
        Assert.Throws(Of DbSqlException)(Function() clsDB.GetDataProvider(clsDB.enumDBType.Access, "data.mdb"))
    End Sub

    <Fact>
    Public Sub BuildsEachEnginesConnection()
        ' Mono has no OLE DB, so the Jet / ACE providers' connections cannot be made here.
        Dim Oracle = clsDB.GetDataProvider(clsDB.enumDBType.Oracle, "orcl", "Schema", "User", "Secret")
        ' The Oracle connection string carries the user. FullTableName upper-cases the schema and
        ' the table and wraps each in double quotes.
        Assert.Contains("User ID=User", Oracle.Connection.ConnectionString)
        Assert.Equal("""SCHEMA"".""RESULTS""", Oracle.FullTableName("Results"))
        Dim Server = clsDB.GetDataProvider(clsDB.enumDBType.SQL_Server, "server", "Data", "", "")
        ' With an empty user and password, the SQL Server connection uses integrated security.
        Assert.Contains("Integrated Security=True", Server.Connection.ConnectionString)
    End Sub

    <Fact>
    Public Sub CreatesASqlServerCompactFile()
        Dim FileName As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".sdf")
        Try
            Dim db As clsDB = clsDB.GetDataProvider(clsDB.enumDBType.SQL_Server_CE, FileName)
            ' The file does not exist yet, so the connection test fails.
            Assert.False(db.TestConnection)
            Assert.True(db.CreateDatabase("Data"))
            Assert.True(File.Exists(FileName))
            Assert.True(db.TestConnection)
            ' Creating the same file a second time throws rather than overwriting it.
            Assert.Throws(Of ApplicationException)(Function() db.CreateDatabase("Data"))
        Finally
            File.Delete(FileName)
        End Try
    End Sub
End Class
