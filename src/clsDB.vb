Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' Abstract base for every data provider. It holds the connection settings and one DbConnection per
''' instance, and it turns generic requests into provider-specific SQL text by switching on dbType.
''' It also caches schema collections read through GetSchema. Most helpers open the connection
''' themselves and close it before returning. ExecuteReader and the transaction overloads are the
''' exceptions: they leave the connection open for the caller. Subclasses supply the five
''' MustOverride members, and GetDataProvider is the factory that picks the subclass and fills in
''' its settings.
''' </summary>
Public MustInherit Class clsDB
    Implements IDisposable

    ''' <summary>
    ''' Signature of the Progress event. Value normally runs from 0 up to MaxValue. Callers in this
    ''' class also pass -1 as Value to signal activity without a known position, as in the row loop
    ''' of AddTable and the wait loop of ExecuteSQL. They pass 100 of 100, or 1 of 1, with empty
    ''' text to mark that an operation has ended.
    ''' </summary>
    Public Delegate Sub ProgressEventHandler(ByRef DB As clsDB, ByVal Value As Long, ByVal MaxValue As Long, ByVal ProgressText As String)

    ''' <summary>
    ''' Target types for CastAs, where each member is mapped to the provider's own SQL type name.
    ''' </summary>
    Public Enum enumCastType
        String_
        Number
        DateTime
        Integer_
        Boolean_
    End Enum

    ''' <summary>
    ''' Column kinds for the CreateTable overloads. The DataTable overload maps them with
    ''' Choose(ordinal + 1, String, Double, Integer, Boolean, Date), so the member order here must
    ''' stay in step with that list.
    ''' </summary>
    Public Enum enumColType
        [String]
        [Double]
        [Integer]
        [Boolean]
        [Date]
    End Enum

    ''' <summary>
    ''' Provider kinds that the switch statements throughout the class key on. DataProviderName
    ''' lists names in the order of the first nine members. EnumDataProviders returns every member
    ''' except Unknown, so GetDataProvider refuses Unknown.
    ''' </summary>
    Public Enum enumDBType
        Paradox
        Access
        SQL_Server
        SQL_Server_CE
        Oracle
        Firebird
        Firebird_Embedded
        MySQL
        SQLite
        DBase
        Excel
        Text
        CSV
        Unknown
    End Enum

    ''' <summary>
    ''' Output patterns for the two-argument DateFormat. MM01YYYY keeps month and year with the day
    ''' fixed at 01. YYYYMM gives a year-month string that sorts as text.
    ''' </summary>
    Public Enum enumDateFormat
        MMDDYYYY
        MM01YYYY
        YYYYMM
    End Enum

    ''' <summary>
    ''' How EndTransaction finishes a transaction; None disposes it without committing or rolling
    ''' back.
    ''' </summary>
    Public Enum enumEndTransaction
        None
        Commit
        Rollback
    End Enum

    ''' <summary>
    ''' Chooses which Execute overload ExecuteSQL runs on its worker thread.
    ''' </summary>
    Public Enum enumSQLType
        Scalar
        Reader
        NonQuery
    End Enum

    ''' <summary>
    ''' Provider-specific pieces. CreateConnection is called once the settings properties are set,
    ''' in GetDataProvider, CloneSelf and TestConnection. The base class then works only through
    ''' dbConnection, so an override has to leave dbConnection assigned. DataAdapter, CommandBuilder
    ''' and Parameter are used by AddTable, AddTableAdapter, ImportTable and UpdateRecordTimeStamp.
    ''' </summary>
    Public MustOverride Function Clone() As clsDB
    Public MustOverride Function CommandBuilder(da As Common.DbDataAdapter) As Common.DbCommandBuilder
    Public MustOverride Function DataAdapter(SqlString As String) As Common.DbDataAdapter
    Public MustOverride Function Parameter(ByRef Command As Common.DbCommand, ParameterName As String, DataType As Type, Optional Size As Short = 0) As Common.DbParameter
    Public MustOverride Sub CreateConnection()

    ''' <summary>
    ''' Provider names in the same order as the first nine enumDBType members, so the enum value can
    ''' index the array. Firebird and Firebird_Embedded share one entry.
    ''' </summary>
    Public Shared DataProviderName() As Object = {"DBParadox", "DBAccess", "DBSQLServer", "DBSQLServerCE", "DBOracle", "DBFirebird", "DBFirebird", "DBMySQL", "DBSQLite"}

    ''' <summary>
    ''' Cached result of the DLLPath getter; an empty string means the path has not been resolved
    ''' yet.
    ''' </summary>
    Private Shared _DLLPath As String = ""

    Public Shared Property DLLPath() As String
        Get
            ' Fixed at False, so the condition below never holds and the path always comes from
            ' the stored setting.
            Dim UseSourcePath As Boolean = False
            If _DLLPath = "" Then
                ' My.User has to be initialised with the Windows identity before My.User.Name can
                ' be read in the next line.
                My.User.InitializeWithWindowsUser()
                If UseSourcePath And Diagnostics.Debugger.IsAttached And My.User.Name.Contains("GARVOVEL") Then
                    _DLLPath = String.Format("D:\Projects\WRDB {0}\bin", My.Application.Info.Version.ToString(2))
                Else
                    ' The setting name carries the two-part application version, so each
                    ' major.minor version keeps its own path. When no setting exists, the
                    ' application's own directory is the default.
                    _DLLPath = GetSetting("WRDB", "Defaults", String.Format("DLL Path {0}", My.Application.Info.Version.ToString(2)), My.Application.Info.DirectoryPath)
                End If
                ' The existence check runs only while the path is being resolved. A path assigned
                ' through the setter is returned without it.
                If Not My.Computer.FileSystem.DirectoryExists(_DLLPath) Then
                    Throw New IO.DirectoryNotFoundException("The directory containing the WRDB program was not found; please make sure that WRDB is installed and run it at least one time to initialize the system so that it may be found by other applications.")
                End If
            End If
            Return _DLLPath
        End Get
        Set(value As String)
            _DLLPath = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list on each call, so callers may change it freely. It holds every enumDBType
    ''' member except Unknown.
    ''' </summary>
    Public Shared Function EnumDataProviders() As List(Of enumDBType)
        Dim l As New List(Of enumDBType)
        l.AddRange(New enumDBType() {enumDBType.Access, enumDBType.CSV, enumDBType.DBase, enumDBType.Excel, enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.MySQL, enumDBType.Oracle, enumDBType.Paradox, enumDBType.SQL_Server, enumDBType.SQL_Server_CE, enumDBType.SQLite, enumDBType.Text})
        Return l
    End Function

    ''' <summary>
    ''' Factory. It validates the type, creates the matching subclass, refuses Access when
    ''' Is64BitProcess is true, copies the settings in, and creates the connection only when
    ''' DataSource is non-empty. With an empty DataSource the result has no dbConnection. The caller
    ''' must then set DataSource and call CreateConnection before any method that opens the
    ''' connection.
    ''' </summary>
    Public Shared Function GetDataProvider(DatabaseType As enumDBType, Optional DataSource As String = "", Optional DatabaseName As String = "", Optional UserName As String = "", Optional Password As String = "", Optional Timeout As Integer = 30) As clsDB
        ' Building this message reads DLLPath, which can itself throw DirectoryNotFoundException
        ' when the resolved directory is missing.
        If Not EnumDataProviders.Contains(DatabaseType) Then
            Throw New DbSqlException(String.Format("The requested data provider ({0}) could not be found on the requested path ({1}); please select a different provider or place the required library in the path.", DatabaseType.ToString, DLLPath.Replace("\", "\\")))
        End If

        Dim dp As clsDB = Nothing
        Select Case DatabaseType
            Case enumDBType.Access
                dp = New clsDBAccess
            Case enumDBType.CSV
                dp = New clsDBCsv
            Case enumDBType.DBase
                dp = New clsDBDBase
            Case enumDBType.Excel
                dp = New clsDBExcel
            ' Both Firebird kinds share one class. They are told apart only by the DatabaseType
            ' assigned below, which the switches elsewhere read.
            Case enumDBType.Firebird
                dp = New clsDBFirebird
            Case enumDBType.Firebird_Embedded
                dp = New clsDBFirebird
            Case enumDBType.MySQL
                dp = New clsDBMySQL
            Case enumDBType.Oracle
                dp = New clsDBOracle
            Case enumDBType.Paradox
                dp = New clsDBParadox
            Case enumDBType.SQL_Server
                dp = New clsDBSQLServer
            Case enumDBType.SQL_Server_CE
                dp = New clsDBSQLServerCE
            Case enumDBType.Text
                dp = New clsDBText
            Case enumDBType.SQLite
                dp = New clsDBSQLite
        End Select

        ' This check runs after construction, so an Access instance is created and then discarded
        ' before the exception is thrown.
        If Is64BitProcess() Then
            Select Case DatabaseType
                Case enumDBType.Access
                    Throw New DbSqlException("You are running WRDB as a 64-bit application, however the selected data provider is not supported in this mode. Please use a different data provider or the 32-bit version of WRDB.")
            End Select
        End If

        ' Settings are assigned before CreateConnection because the connection is built from them.
        ' Timeout becomes the CommandTimeout for every command this instance creates.
        With dp
            .DatabaseType = DatabaseType
            .DataSource = DataSource
            .DatabaseName = DatabaseName
            .UserName = UserName
            .Password = Password
            .CommandTimeout = Timeout
            If DataSource <> "" Then .CreateConnection()
        End With
        Return dp
    End Function

    ''' <summary>
    ''' The one connection every method of an instance uses. Methods open it through OpenConnection,
    ''' and most close it before returning. Overlapping operations on one instance therefore share
    ''' the same connection and close it under each other.
    ''' </summary>
    Friend dbConnection As Common.DbConnection

    ''' <summary>
    ''' Used as the second (owner) restriction when GetTableList reads the Tables schema for
    ''' providers with a database name. GetValidTableName also passes names with this prefix through
    ''' unchanged.
    ''' </summary>
    Protected TempDBName As String = "TempDB"

    ''' <summary>
    ''' Shared cancel flag behind Cancel and the Cancelled property. Long operations reset it when
    ''' they start and poll it while they run: AddTableAdapter through dt_RowChanged, AddTable every
    ''' 1000 rows, ExportTable, ImportTable and SaveTable per row, and ExecuteSQL in its wait loop.
    ''' </summary>
    Private dbCancelled As Boolean

    Private dbDatabaseName As String

    Private dbDataSource As String

    Private dbPassword As String

    ''' <summary>
    ''' Cleared at the start of most methods and set on failure. Some methods report failure only
    ''' through a sentinel: -2 from ExecuteNonQuery, Nothing from ExecuteScalar, False from
    ''' OpenConnection, or an empty list from GetColumnList. For those, the cause is kept only here.
    ''' </summary>
    Public LastException As Exception = Nothing

    ''' <summary>
    ''' Schema caches, filled lazily from GetSchema on first use and shared by every table lookup.
    ''' Any method that changes structure sets the affected caches to Nothing, so the next lookup
    ''' reads the database again. A stale cache makes TableExists, GetColumnList or GetIndexList
    ''' answer from old data.
    ''' </summary>
    Private Schema_Tables As DataTable = Nothing
    Private Schema_Views As DataTable = Nothing
    Private Schema_Columns As DataTable = Nothing
    Private Schema_IndexColumns As DataTable = Nothing
    Private Schema_Indexes As DataTable = Nothing

    Private dbTimeout As Integer

    ''' <summary>
    ''' One-shot timeout. The next ExecuteReader or ExecuteScalar on a provider other than
    ''' SQL_Server_CE uses it instead of CommandTimeout and then resets it to 0.
    ''' </summary>
    Private dbTimeoutOverride As Integer

    Private dbType As clsDB.enumDBType

    Private dbUserName As String

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Hand-off slot: bwAddTable_DoWork stores the adapter here, and AddTableAsync returns it once
    ''' the worker has finished.
    ''' </summary>
    Private bwAddTableDataAdapter As Common.DbDataAdapter

    ''' <summary>
    ''' Set True by the worker DoWork handlers while they run. AddTableAsync polls it to know when
    ''' the background fill is over.
    ''' </summary>
    Public IsQueryBusy As Boolean
    ''' <summary>
    ''' SQL of the last background command, kept so the completion handler can include it in its
    ''' exception.
    ''' </summary>
    Private QuerySQL As String
    Private WithEvents bwExecuteNonQuery As BackgroundWorker
    Private WithEvents bwExecuteScalar As BackgroundWorker

    ''' <summary>
    ''' Protected so that instances come only from subclasses, normally through GetDataProvider.
    ''' </summary>
    Protected Sub New()

    End Sub

#Region " IDisposable Support "

    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Only records that disposal happened; the connection is not closed here. Callers finish with
    ''' CloseConnection, and a subclass that holds resources can override this method to release
    ''' them.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        If Not disposedValue Then

        End If
        disposedValue = True

    End Sub

#End Region

    Public Event Progress As ProgressEventHandler

    ''' <summary>
    ''' Opens the shared connection and leaves it open, because the transaction lives on that
    ''' connection. Use it with the transaction overloads of ExecuteNonQuery, ExecuteReader and
    ''' ExecuteScalar, which do not close the connection, and finish with EndTransaction. The plain
    ''' ExecuteNonQuery closes the connection, so calling it in between ends the transaction's
    ''' connection.
    ''' </summary>
    Public Function BeginTransaction() As Common.DbTransaction


        OpenConnection()
        Return Connection.BeginTransaction()

    End Function

    ''' <summary>
    ''' Commits or rolls back, then disposes the transaction and sets the caller's variable to
    ''' Nothing. A second call with the same variable therefore does nothing. A Nothing transaction
    ''' is ignored whatever EndTran says. The connection stays open, so call CloseConnection
    ''' afterwards.
    ''' </summary>
    Public Sub EndTransaction(ByRef Trans As Common.DbTransaction, ByVal EndTran As enumEndTransaction)

        If Trans IsNot Nothing Then
            If (Trans Is Nothing) And (EndTran <> enumEndTransaction.None) Then Throw New Exception("EndTransaction called before BeginTransaction")
            Select Case EndTran
                Case enumEndTransaction.Commit
                    Trans.Commit()
                Case enumEndTransaction.Rollback
                    Trans.Rollback()
                ' None skips both branches, so the transaction is only disposed.
                Case clsDB.enumEndTransaction.None

            End Select
            If Trans IsNot Nothing Then Trans.Dispose()
            Trans = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 without running anything when the connection cannot be opened; the cause is in
    ''' LastException. Provider errors are thrown as DbSqlException, so -2 covers only other
    ''' exceptions. The connection is closed on every path.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Function ExecuteNonQuery(ByVal SqlString As String) As Integer
        'Executes an SQL string without returning a reader, rowcount is
        'returned, -2 if an error occurred

        If Not OpenConnection() Then
            Return 0
        End If

        Dim cmd As Common.DbCommand = dbConnection.CreateCommand
        ' For SQLite the parenthesised nested-join form is flattened. "FROM ((A LEFT JOIN B ON x)
        ' LEFT JOIN C ON y) WHERE z" becomes "FROM A LEFT JOIN B ON x LEFT JOIN C ON y WHERE z".
        ' Each Replace acts on the whole string, so a ") LEFT" or ") WHERE" elsewhere in the text
        ' is rewritten too. The JOIN test here is case-sensitive.
        If SqlString.Contains("JOIN") Then
            Select Case dbType
                Case enumDBType.SQLite
                    SqlString = SqlString.Replace("FROM (((", "FROM ")
                    SqlString = SqlString.Replace("FROM ((", "FROM ")
                    SqlString = SqlString.Replace("FROM (", "FROM ")
                    SqlString = SqlString.Replace(") LEFT", " LEFT")
                    SqlString = SqlString.Replace(") GROUP", " GROUP")
                    SqlString = SqlString.Replace(") WHERE", " WHERE")
                    SqlString = SqlString.Replace(") ORDER", " ORDER")
            End Select
        End If
        ' Callers may write the two characters \n (or \N) to stand for a line break. Both become a
        ' carriage return before the command runs.
        cmd.CommandText = SqlString.Replace("\n", vbCr).Replace("\N", vbCr)
        ' The CommandTimeout property applies here, not dbTimeoutOverride. The property reads 0
        ' for SQL_Server_CE.
        cmd.CommandTimeout = CommandTimeout

        LastException = Nothing
        Try
            Dim rc As Integer = cmd.ExecuteNonQuery

            ' Creating a view makes the cached view list stale, so the cache is dropped. Only
            ' statements that begin with CREATE VIEW are detected.
            If SqlString.ToUpper.StartsWith("CREATE VIEW") Then Schema_Views = Nothing
            If Not dbConnection.State = ConnectionState.Closed Then dbConnection.Close()

            Return rc
        Catch ex As Common.DbException
            LastException = ex
            If dbType = enumDBType.Paradox Then
                ' The provider's own message is swapped for the fixed Paradox text; the original
                ' exception stays as the inner exception.
                Throw New DbSqlException(ParadoxMessage, SqlString, ex)
            Else
                Throw New DbSqlException(ex.Message, SqlString, ex)
            End If
        Catch ex As Exception
            ' Non-provider failures become the -2 sentinel that CreateTable, UpgradeTable,
            ' RenameTable and AppendTable test for.
            LastException = ex
            Return -2
        Finally

            cmd.Dispose()
            CloseConnection()

        End Try

    End Function

    ''' <summary>
    ''' Args are merged with String.Format, so literal braces in the SQL must be doubled.
    ''' ExecuteNonQuery("DELETE FROM {0}", "[T]") runs "DELETE FROM [T]".
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Function ExecuteNonQuery(ByVal SqlStringFormat As String, ByVal ParamArray Args() As Object) As Integer
        'Executes an SQL string without returning a reader, rowcount is
        'returned, -2 if an error occurred

        Return Me.ExecuteNonQuery(String.Format(SqlStringFormat, Args))

    End Function

    ''' <summary>
    ''' Same String.Format merge, then the statement runs inside Transaction.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Function ExecuteNonQuery(ByRef Transaction As Common.DbTransaction, ByVal SqlStringFormat As String, ByVal ParamArray Args() As Object) As Integer

        Return Me.ExecuteNonQuery(Transaction, String.Format(SqlStringFormat, Args))

    End Function

    ''' <summary>
    ''' Transaction variant. It does no \n conversion and no SQLite join rewrite, and every
    ''' exception is thrown as DbSqlException instead of returning -2. The connection is left open
    ''' so later statements can join the same transaction. Returns 0 without running when the
    ''' connection cannot be opened.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Function ExecuteNonQuery(ByRef Transaction As Common.DbTransaction, ByVal SqlString As String) As Integer
        'Executes an SQL string within a transaction without returning a reader,
        'rowcount is returned

        If Not OpenConnection() Then
            Return 0
        End If

        Dim cmd As Common.DbCommand = dbConnection.CreateCommand
        cmd.Transaction = Transaction
        cmd.CommandText = SqlString
        cmd.CommandTimeout = CommandTimeout

        LastException = Nothing
        Try
            Dim rc As Integer = cmd.ExecuteNonQuery

            If SqlString.ToUpper.StartsWith("CREATE VIEW") Then Schema_Views = Nothing

            Return rc
        Catch ex As Exception
            LastException = ex
            Throw New DbSqlException(ex.Message, SqlString, ex)
        Finally

            cmd.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns an open reader on the shared connection. Nothing here closes the connection, so the
    ''' caller closes the reader and then calls CloseConnection, or passes
    ''' CommandBehavior.CloseConnection. Returns Nothing when there is no connection object or it
    ''' cannot be opened.
    ''' </summary>
    Public Overloads Overridable Function ExecuteReader(ByRef Trans As Common.DbTransaction, ByVal SqlString As String, Optional ByVal CmdBehavior As CommandBehavior = CommandBehavior.Default) As Common.DbDataReader
        'Executes an SQL string returning a data reader

        If dbConnection Is Nothing Then Return Nothing
        If Not OpenConnection() Then Return Nothing

        Dim cmd As Common.DbCommand = dbConnection.CreateCommand()
        LastException = Nothing

        With cmd
            If Trans IsNot Nothing Then .Transaction = Trans
            .CommandText = SqlString.Replace("\n", vbCr)
            ' A pending override is used once and then cleared. For SQL_Server_CE the override is
            ' left untouched and CommandTimeout applies, which is always 0 there. Setting
            ' CommandTimeoutOverride = 600 gives the next reader 600 seconds and the one after it
            ' the normal value.
            If dbTimeoutOverride <> 0 And dbType <> enumDBType.SQL_Server_CE Then
                .CommandTimeout = dbTimeoutOverride
                dbTimeoutOverride = 0
            Else
                .CommandTimeout = CommandTimeout
            End If
            Try
                Return .ExecuteReader(CmdBehavior)
            Catch ex As Common.DbException
                If dbType = enumDBType.Paradox Then
                    Throw New DbSqlException(ParadoxMessage, SqlString, ex)
                Else
                    Throw New DbSqlException(ex.Message, SqlString, ex)
                End If
            Catch ex As Exception
                LastException = ex
                Throw
            End Try
        End With

    End Function

    ''' <summary>
    ''' Merges Args with String.Format before running the statement inside Trans.
    ''' </summary>
    Public Overloads Function ExecuteReader(ByRef Trans As Common.DbTransaction, ByVal SqlStringFormat As String, ByVal ParamArray Args() As Object) As Common.DbDataReader

        Return Me.ExecuteReader(Trans, String.Format(SqlStringFormat, Args), CommandBehavior.Default)

    End Function

    ''' <summary>
    ''' Fixed text that replaces provider messages for enumDBType.Paradox in the Execute methods and
    ''' AddTable paths.
    ''' </summary>
    Friend Const ParadoxMessage As String = "An error occurred while executing a query. This may be caused by a corrupted table; you should be able to rebuild the table using File | File Management | Explore Database | Compact/Repair." & vbCr & vbCr & "Another possible problem could be that you are logged in as a limited (non-Administrator) user, and the Borland Database Engine is not properly configured. See the WRDB help topic 'Paradox Data Provider'"

    ''' <summary>
    ''' Runs outside any transaction.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Function ExecuteReader(ByVal SqlString As String, Optional ByVal CmdBehavior As CommandBehavior = CommandBehavior.Default) As Common.DbDataReader

        Return ExecuteReader(Nothing, SqlString, CmdBehavior)

    End Function

    Public Overloads Function ExecuteReader(ByVal SqlStringFormat As String, ByVal ParamArray Args() As Object) As Common.DbDataReader

        Return Me.ExecuteReader(String.Format(SqlStringFormat, Args), CommandBehavior.Default)

    End Function

    ''' <summary>
    ''' Returns the first column of the first row. The outer handler catches every failure,
    ''' including the DbSqlException thrown inside, and turns it into Nothing. A failure therefore
    ''' looks like an empty result; LastException tells the two apart. Without a transaction the
    ''' connection is closed afterwards; with one it stays open.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Function ExecuteScalar(ByRef Trans As Common.DbTransaction, ByVal SqlString As String) As Object
        'Executes an SQL string returning the first column of data, Nothing
        'is returned on failure

        Try
            If dbConnection Is Nothing Then Return Nothing
            If Not OpenConnection() Then Return Nothing

            Dim cmd As Common.DbCommand = dbConnection.CreateCommand()
            LastException = Nothing

            With cmd
                .CommandText = SqlString.Replace("\n", vbCr)
                If Trans IsNot Nothing Then .Transaction = Trans
                If dbTimeoutOverride <> 0 And dbType <> enumDBType.SQL_Server_CE Then
                    .CommandTimeout = dbTimeoutOverride
                    dbTimeoutOverride = 0
                Else
                    .CommandTimeout = CommandTimeout
                End If
                Try
                    Return .ExecuteScalar()
                Catch ex As Common.DbException
                    LastException = ex
                    If dbType = enumDBType.Paradox Then
                        Throw New DbSqlException(ParadoxMessage, SqlString, ex)
                    Else
                        Throw New DbSqlException(ex.Message, SqlString, ex)
                    End If
                Catch ex As Exception
                    LastException = ex
                    Throw
                Finally
                    .Dispose()
                    ' Closing only when no transaction is given keeps a transaction's connection
                    ' alive for its next command.
                    If Trans Is Nothing Then dbConnection.Close()
                End Try
            End With

        Catch ex As Exception
            Return Nothing
        Finally
            If Trans Is Nothing Then CloseConnection()
        End Try

    End Function

    Public Overloads Function ExecuteScalar(ByRef Trans As Common.DbTransaction, ByVal SqlStringFormat As String, ByVal ParamArray Args() As Object) As Object

        Return Me.ExecuteScalar(Trans, String.Format(SqlStringFormat, Args))

    End Function

    ''' <summary>
    ''' Runs outside a transaction, so the connection is closed afterwards.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Function ExecuteScalar(ByVal SqlString As String) As Object
        'Executes an SQL string returning the first column of data, Nothing
        'is returned on failure

        Return ExecuteScalar(Nothing, SqlString)

    End Function

    Public Overloads Function ExecuteScalar(ByVal SqlStringFormat As String, ByVal ParamArray Args() As Object) As Object

        Return Me.ExecuteScalar(String.Format(SqlStringFormat, Args))

    End Function

    ''' <summary>
    ''' Statements starting with CREATE, ALTER, DROP or INSERT are reported as valid without
    ''' running, because executing them would change the database. The test reads the raw text, so
    ''' leading whitespace sends such a statement down the execution path instead. Failures return
    ''' False, with the cause in LastException.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Function IsSqlValid(ByVal SqlString As String) As Boolean
        'This routine is used to determine if the SQL typed into the Query
        'Builder page is valid; records found on the table are not returned,
        'merely the string is executed with a where clause that returns no
        'records so that the syntax, tables and fields are checked

        If SqlString.StartsWith("CREATE", StringComparison.OrdinalIgnoreCase) Or SqlString.StartsWith("ALTER", StringComparison.OrdinalIgnoreCase) Or SqlString.StartsWith("DROP", StringComparison.OrdinalIgnoreCase) Or SqlString.StartsWith("INSERT", StringComparison.OrdinalIgnoreCase) Then Return True
        If Not OpenConnection() Then Return False

        Dim cmd As Common.DbCommand = dbConnection.CreateCommand()
        ' The SQL passes through String.Format a second time with no arguments, so it must not
        ' contain brace placeholders. A "{0}" left in the text raises FormatException here, before
        ' the Try.
        SqlString = NullSQLString(SqlString)
        cmd.CommandText = SqlString.Replace("\N", vbCr).Replace("\n", vbCr)
        LastException = Nothing
        Try
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LastException = ex
            Return False
        Finally
            cmd.Dispose()
        End Try

    End Function

    Public Overloads Function IsSqlValid(ByVal SqlStringFormat As String, ByVal ParamArray Args() As Object) As Boolean

        Return IsSqlValid(String.Format(SqlStringFormat, Args))

    End Function

    ''' <summary>
    ''' Returns the statement with a condition that is never true, so running it yields the right
    ''' columns but no rows. AddTable uses it to get a column layout, and IsSqlValid uses it to
    ''' check syntax. SqlStringFormat is merged with Args, which is empty when the function is
    ''' called with one argument.
    ''' </summary>
    Private Function NullSQLString(ByVal SqlStringFormat As String, ByVal ParamArray Args() As String) As String

        Dim s As String = String.Format(SqlStringFormat, Args)
        'The false filter goes into the statement's own WHERE, the last one outside parentheses, and
        'what follows it up to the next clause is bracketed so that an OR cannot get round the filter
        Dim Outside = Function(Pos As Integer) s.Substring(0, Pos).Split("("c).Length = s.Substring(0, Pos).Split(")"c).Length
        ' Searching backward from the last WHERE skips the ones inside subqueries. In "SELECT *
        ' FROM T WHERE A IN (SELECT B FROM U WHERE C=1)" the last WHERE is inside brackets, so the
        ' loop moves on to the earlier one. The search text is "WHERE " with a trailing space, so
        ' a WHERE followed by a line break is not found.
        Dim i As Integer = s.ToUpper.LastIndexOf("WHERE ")
        ' When every WHERE is inside parentheses, the search ends at -1 and the no-WHERE branch
        ' below handles the statement.
        Do While i > 0 AndAlso Not Outside(i)
            i = s.ToUpper.LastIndexOf("WHERE ", i - 1)
        Loop
        If i <> -1 Then
            Dim e As Integer = s.Length
            ' The wrapped part ends at the first GROUP, HAVING, ORDER, LIMIT or UNION that has
            ' whitespace on both sides and lies outside parentheses. If there is none, it runs to
            ' the end of the string.
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(s.Substring(i), "\s(GROUP|HAVING|ORDER|LIMIT|UNION)\s", Text.RegularExpressions.RegexOptions.IgnoreCase)
                If Outside(i + m.Index) Then e = i + m.Index : Exit For
            Next
            ' The ")" is inserted first because it sits later in the string, so the earlier
            ' insertion point i + 6 (just past "WHERE ") keeps its position. In "SELECT * FROM T
            ' WHERE A=1 OR B=2 ORDER BY A", e is the space before ORDER, giving "B=2) ORDER BY A".
            ' The result is "SELECT * FROM T WHERE 'A'='B' AND (A=1 OR B=2) ORDER BY A".
            s = s.Insert(e, ")").Insert(i + 6, "'A'='B' AND (")
        Else
            If s.ToUpper.Contains("GROUP BY ") Then
                ' Regex.Replace changes every GROUP BY, so one inside a subquery also gets the
                ' filter. "SELECT A, COUNT(*) FROM T GROUP BY A" becomes "SELECT A, COUNT(*) FROM
                ' T  WHERE 'A'='B' GROUP BY A".
                s = Text.RegularExpressions.Regex.Replace(s, "GROUP BY ", " WHERE 'A'='B' GROUP BY ", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Else
                ' Skipped when the text contains "OVER" (case-sensitive), because the ORDER BY of
                ' a window function sits inside OVER(...) and must not receive a WHERE. Such
                ' statements get the filter from the LIMIT rule or at the end.
                If s.ToUpper.Contains(" ORDER BY ") AndAlso Not s.Contains("OVER") Then
                    s = Text.RegularExpressions.Regex.Replace(s, "ORDER BY ", " WHERE 'A'='B' ORDER BY ", Text.RegularExpressions.RegexOptions.IgnoreCase)
                Else
                    If s.ToUpper.Contains(" LIMIT ") Then
                        s = Text.RegularExpressions.Regex.Replace(s, " LIMIT ", " WHERE 'A'='B' LIMIT ", Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Else
                        ' With nothing to anchor on, the filter is appended: "SELECT * FROM T"
                        ' becomes "SELECT * FROM T WHERE 'A'='B'".
                        s = s & " WHERE 'A'='B'"
                    End If
                End If
            End If
        End If

        Return s

    End Function

    ''' <summary>
    ''' Worker for AddTableAsync. Its DoWork handler calls AddTable on the worker thread, so
    ''' Progress events from that fill arrive on that thread.
    ''' </summary>
    Private WithEvents bwAddTable As BackgroundWorker

    ''' <summary>
    ''' Fills a new table through AddTableAdapter and adds it to DataSet under TableName, disposing
    ''' and replacing any table of that name. When the fill is cancelled or aborted, the function
    ''' ends with Nothing and DataSet is left unchanged. A Nothing DataSet is created here and
    ''' handed back through the ByRef parameter.
    ''' </summary>
    Public Function AddTable(ByRef DataSet As DataSet, ByVal TableName As String, ByVal SqlString As String, ByVal ParamArray Args() As Object) As Common.DbDataAdapter

        Dim dt As DataTable = New DataTable
        Dim da As Common.DbDataAdapter = AddTableAdapter(dt, SqlString, Args)
        If da Is Nothing Then Exit Function

        If DataSet Is Nothing Then DataSet = New DataSet
        If DataSet.Tables.Contains(TableName) Then
            DataSet.Tables(TableName).Dispose()
            DataSet.Tables.Remove(TableName)
        End If
        dt.TableName = TableName
        DataSet.Tables.Add(dt)

        Return da

    End Function

    ''' <summary>
    ''' Fills through a provider adapter rather than a reader, so the adapter, with its command
    ''' builder attached, can be returned for later use. Rows go into the WithEvents field dt, whose
    ''' RowChanged handler cancels the select command once Cancel has been called. The caller
    ''' receives a copy in Table.
    ''' </summary>
    Public Function AddTableAdapter(ByRef Table As DataTable, ByVal SqlString As String, ByVal ParamArray Args() As Object) As Common.DbDataAdapter
        'Returns a data table from the SQL string, returns Nothing if the
        'operation was cancelled or aborted

        Try
            LastException = Nothing

            ' Args are merged here, so literal braces in the SQL must be doubled.
            SqlString = String.Format(SqlString, Args)
            ' The field, not a local variable, receives the rows so that dt_RowChanged fires for
            ' each row that Fill adds.
            dt = New DataTable

            Select Case dbType
                Case enumDBType.SQLite
                    If SqlString.ToUpper.Contains("JOIN") Then
                        ' A statement ending in ")" that contains "FROM (" is treated as having
                        ' its whole FROM part bracketed. Every "FROM (" loses its bracket and the
                        ' final character is cut off, before the general flattening below.
                        If SqlString.Contains("FROM (") And SqlString.EndsWith(")") Then
                            SqlString = SqlString.Replace("FROM (", "FROM ")
                            SqlString = SqlString.Substring(0, SqlString.Length - 1)
                        End If
                        SqlString = SqlString.Replace("FROM (((", "FROM ")
                        SqlString = SqlString.Replace("FROM ((", "FROM ")
                        SqlString = SqlString.Replace("FROM (", "FROM ")
                        SqlString = SqlString.Replace(") LEFT", " LEFT")
                        SqlString = SqlString.Replace(") GROUP", " GROUP")
                        SqlString = SqlString.Replace(") WHERE", " WHERE")
                        SqlString = SqlString.Replace(") ORDER", " ORDER")
                    End If
            End Select

            db_da = DataAdapter(SqlString)
            ' The returned builder is not kept; the call is made only for its effect on db_da.
            CommandBuilder(db_da)
            ' Columns get ordinary .NET types rather than provider-specific ones.
            db_da.ReturnProviderSpecificTypes = False
            db_da.SelectCommand.CommandTimeout = CommandTimeout
            ' Reset just before Fill, so only a Cancel issued during the fill stops it.
            dbCancelled = False
            db_da.Fill(dt)

            If dbCancelled Then
                Return Nothing
            End If

            ' Closed explicitly, because Fill leaves the connection open when it was already open
            ' before the fill.
            Connection.Close()

            ' The caller gets an independent copy. The field dt is disposed and will be replaced
            ' on the next call.
            Table = dt.Copy
            dt.Dispose()

            Return db_da

        Catch ex As Common.DbException

            LastException = ex
            ' A provider error whose message mentions "aborted" is taken as the result of
            ' cancelling the command, and yields Nothing instead of an exception.
            If Not ex.Message.Contains("aborted") Then Throw New DbSqlException(ex.Message, SqlString, ex)
            Return Nothing
        Catch ex As Exception
            LastException = ex
            Throw
        Finally
            ' Reporting 1 of 1 tells listeners the operation is over, and this also happens after
            ' an exception.
            RaiseProgress(1, 1, "")
        End Try

    End Function

    ''' <summary>
    ''' Empty in the base class; providers may override it for a given adapter.
    ''' </summary>
    Public Overridable Sub CreateAllCommands(ByVal db_da As Common.DbDataAdapter)
    End Sub

    ''' <summary>
    ''' Two passes. First, the always-false form from NullSQLString is filled through an adapter to
    ''' get the column layout with no rows. Then the real SQL is read with a reader and copied row
    ''' by row, so cancellation and a time limit can be checked between rows. Any failure, including
    ''' the timeout, is thrown as DbSqlException. Cancelling, or getting no reader, returns False.
    ''' </summary>
    Public Function AddTable(ByRef Table As DataTable, ByVal SqlString As String, ByVal ParamArray Args() As Object) As Boolean
        'Populates an existing data table object with the contents of the SQL string
        'returning true or false upon success or failure. Progress events are
        'raised while the table is filled.

        Dim dr As Common.DbDataReader = Nothing

        Try
            LastException = Nothing

            SqlString = String.Format(SqlString, Args)
            dt = New DataTable
            dt.Clear()

            Select Case dbType
                Case enumDBType.MySQL
                    ' For MySQL, the first MIN(DATE_TIME) and the first MAX(DATE_TIME), matched
                    ' without regard to case, are wrapped in TIMESTAMP(...). The matched text is
                    ' replaced by the upper-case form, so "SELECT MIN(date_time) FROM R" becomes
                    ' "SELECT TIMESTAMP(MIN(DATE_TIME)) FROM R".
                    For idx As Integer = 1 To 2
                        Dim dt_str As String = Choose(idx, "MIN", "MAX") & "(DATE_TIME)"
                        Dim pos As Integer = SqlString.IndexOf(dt_str, StringComparison.OrdinalIgnoreCase)
                        If pos <> -1 Then
                            SqlString = SqlString.Substring(0, pos) & "TIMESTAMP(" & dt_str & ")" & SqlString.Substring(pos + dt_str.Length)
                        End If
                    Next
                Case enumDBType.SQLite
                    If SqlString.ToUpper.Contains("JOIN") Then
                        If SqlString.Contains("FROM (") And SqlString.EndsWith(")") Then
                            SqlString = SqlString.Replace("FROM (", "FROM ")
                            SqlString = SqlString.Substring(0, SqlString.Length - 1)
                        End If
                        SqlString = SqlString.Replace("FROM (((", "FROM ")
                        SqlString = SqlString.Replace("FROM ((", "FROM ")
                        SqlString = SqlString.Replace("FROM (", "FROM ")
                        SqlString = SqlString.Replace(") LEFT", " LEFT")
                        SqlString = SqlString.Replace(") GROUP", " GROUP")
                        SqlString = SqlString.Replace(") WHERE", " WHERE")
                        SqlString = SqlString.Replace(") ORDER", " ORDER")
                    End If
            End Select

            ' The schema pass runs the same SQL with the false filter, so its columns come in the
            ' same order as the reader's and can be copied by index below.
            Dim SqlStringNull As String = NullSQLString(SqlString)

            db_da = DataAdapter(SqlStringNull)
            CommandBuilder(db_da)
            db_da.ReturnProviderSpecificTypes = False
            db_da.SelectCommand.CommandTimeout = CommandTimeout
            db_da.Fill(dt)

            ' Reset after the schema fill, so a Cancel counts only once rows start streaming.
            dbCancelled = False
            Dim sw As New Stopwatch : sw.Start()
            ' ExecuteReader uses up any pending CommandTimeoutOverride.
            dr = ExecuteReader(SqlString)
            If dr Is Nothing Then Return False

            Dim RecordCount As Long = 0

            While dr.Read
                Dim dtr As DataRow = dt.NewRow
                For idx As Integer = 0 To dt.Columns.Count - 1
                    ' Values are copied by position, which depends on the column order matching
                    ' the schema pass.
                    dtr(idx) = dr.GetValue(idx)
                Next
                dt.Rows.Add(dtr)

                ' The counter is checked before it is increased, so progress and the cancel test
                ' happen at rows 1, 1001, 2001 and so on. Value -1 marks progress with no known
                ' total.
                If RecordCount Mod 1000 = 0 Then
                    RaiseProgress(-1, 0, "Filling table...")
                    If dbCancelled Then
                        Return False
                    End If
                End If

                RecordCount = RecordCount + 1

                ' The limit covers the whole read loop, measured from before ExecuteReader, in
                ' seconds of CommandTimeout; 0 disables it. With CommandTimeout = 30, the
                ' TimeoutException comes on the first row read after 30 s, and the Catch below
                ' rewraps it as DbSqlException.
                If CommandTimeout > 0 AndAlso sw.Elapsed.TotalSeconds > CommandTimeout Then Throw New TimeoutException(String.Format("The command timeout setting ({0} sec) has been exceeded; either narrow your query or increase the setting.", CommandTimeout))

            End While

            ' The copy survives the Finally, which disposes the field dt and the adapter.
            Table = dt.Copy

            Return True

        Catch ex As Exception
            LastException = ex
            Throw New DbSqlException(ex.Message, SqlString, ex)
        Finally

            ' Cleanup runs on every path, including the cancelled return and exceptions. The
            ' connection is closed here because the reader left it open.
            If dt IsNot Nothing Then dt.Dispose()
            If db_da IsNot Nothing Then db_da.Dispose()
            If dr IsNot Nothing Then dr.Dispose()
            CloseConnection()
            RaiseProgress(1, 1, "")
        End Try

    End Function

    ''' <summary>
    ''' Selects every column using the name as given. The name does not go through FullTableName, so
    ''' a name that needs brackets must arrive bracketed.
    ''' </summary>
    Public Function AddTable(ByRef DataSet As DataSet, ByVal TableName As String) As Common.DbDataAdapter

        Return AddTable(DataSet, TableName, String.Format("Select * from {0}", TableName))

    End Function

    ''' <summary>
    ''' Runs AddTable on a background worker but blocks the caller, polling every 500 ms until the
    ''' worker clears IsQueryBusy. Setting Cancelled from another thread, for example from a
    ''' Progress handler, makes it stop waiting and return Nothing. The worker keeps running,
    ''' because CancelAsync only sets CancellationPending. An exception in the worker does not reach
    ''' the caller; it shows up as a Nothing result.
    ''' </summary>
    Public Function AddTableAsync(ByRef DataSet As DataSet, ByVal TableName As String, ByVal SqlString As String) As Common.DbDataAdapter
        ' Reset first, so a cancel left over from an earlier operation does not end this wait
        ' immediately.
        Cancelled = False

        bwAddTable = New BackgroundWorker
        With bwAddTable
            .WorkerSupportsCancellation = True
            ' A VB Collection is indexed from 1, so DoWork reads the data set, name and SQL as
            ' items 1, 2 and 3, in the order they are added here.
            Dim singleparam As New Collection
            singleparam.Add(DataSet)
            singleparam.Add(TableName)
            singleparam.Add(SqlString)
            ' Cleared before the run, so a failed or cancelled fill returns Nothing rather than an
            ' earlier adapter.
            bwAddTableDataAdapter = Nothing
            .RunWorkerAsync(singleparam)
            Do
                Threading.Thread.Sleep(500)
                If Cancelled Then .CancelAsync() : .Dispose() : bwAddTable = Nothing : Cancelled = False : Return Nothing
            Loop While IsQueryBusy
            bwAddTable.Dispose()
            bwAddTable = Nothing
            Return bwAddTableDataAdapter
        End With

    End Function

    ''' <summary>
    ''' Requires both tables to have the same column names in the same order, then copies with
    ''' INSERT ... SELECT *. It returns False only when ExecuteNonQuery reports -2; provider errors
    ''' propagate as DbSqlException.
    ''' </summary>
    Public Function AppendTable(ByVal DestTable As String, ByVal SourceTable As String) As Boolean
        'Appends a short table to a longer table

        Dim Success As Boolean = True
        Dim sCols As List(Of String) = GetColumnList(SourceTable)
        Dim dCols As List(Of String) = GetColumnList(DestTable)

        ' GetColumnList returns an empty list for an unknown table, so two missing tables pass
        ' this comparison and are rejected by the existence check below.
        If sCols.Count <> dCols.Count Then
            Success = False
        Else
            For col As Integer = 0 To sCols.Count - 1
                If sCols(col) <> dCols(col) Then
                    Success = False
                    Exit For
                End If
            Next
        End If

        If Not Success Then Throw New DbSqlException("Source and destination table structures are not identical.")

        ' A view is accepted as the source but not as the destination. The And operator evaluates
        ' every lookup.
        If Not (TableExists(DestTable) And (TableExists(SourceTable) Or ViewExists(SourceTable))) Then Throw New DbSqlException("Source or destination table not found.")
        Return Not (ExecuteNonQuery("INSERT INTO {0} SELECT * FROM {1}", FullTableName(DestTable), FullTableName(SourceTable)) = -2)

    End Function

    ''' <summary>
    ''' Reinterprets the bytes as 4-byte floats in the platform's byte order. The length must be a
    ''' multiple of 4: 8 bytes give 2 values. A length such as 6 sizes the array for one value, and
    ''' BlockCopy then throws ArgumentException.
    ''' </summary>
    Private Function BytesToSingles(ByVal b() As Byte) As Single()
        'Converts a byte array (4 bytes per single value) to a single array

        Dim ar(b.Length / 4 - 1) As Single
        Buffer.BlockCopy(b, 0, ar, 0, b.Length)
        Return ar

    End Function

    ''' <summary>
    ''' Same decoding as BytesToSingles, with values joined by ";". StringBuilder.Append formats
    ''' each value with the current culture, while StringToBytes parses with the invariant culture.
    ''' A round trip therefore needs a culture whose decimal separator is a period.
    ''' </summary>
    Private Function BytesToString(ByVal b() As Byte) As String
        'Converts a byte array (4 bytes per single value) to a delimited string

        Dim ar(b.Length / 4 - 1) As Single
        Buffer.BlockCopy(b, 0, ar, 0, b.Length)
        Dim s As New Text.StringBuilder
        For idx As Integer = 0 To ar.Length - 1
            If idx <> 0 Then s.Append(";")
            s.Append(ar(idx))
        Next
        Return s.ToString

    End Function

    ''' <summary>
    ''' String concatenation operator for the current provider; Unknown gets an empty string.
    ''' </summary>
    Public Function Concat() As String

        Select Case dbType
            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                Return "&"
            Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE
                Return "+"
            Case enumDBType.Oracle, enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.MySQL, enumDBType.SQLite
                Return "||"
            Case Else
                Return ""
        End Select

    End Function

    Public Overridable Function CreateDatabase(ByRef DatabaseName As String) As Boolean
        'This function is to be implemented on a data provider basis

        Throw New NotImplementedException("This data provider does not include a means to perform database creation. This function is provided by the database administrator using separate tools.")

    End Function

    ''' <summary>
    ''' Wraps FieldName in a CAST to the provider's type name. CastAs("Result", enumCastType.Number)
    ''' gives "CAST(Result AS BINARY_DOUBLE)" on Oracle and "CAST(Result AS FLOAT)" on SQL Server.
    ''' String casts carry no length. The type names match those used by GetFieldList.
    ''' </summary>
    Public Function CastAs(ByVal FieldName As String, ByVal CastType As enumCastType) As String

        Dim t As String = ""
        Select Case CastType
            Case clsDB.enumCastType.String_
                Select Case dbType
                    Case enumDBType.SQL_Server_CE
                        t = "NVARCHAR"
                    Case enumDBType.Oracle
                        t = "VARCHAR2"
                    Case enumDBType.MySQL
                        t = "CHAR"
                    Case Else
                        t = "VARCHAR"
                End Select
            Case clsDB.enumCastType.DateTime
                Select Case dbType
                    Case enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.DBase
                        t = "TIMESTAMP"
                    Case enumDBType.Oracle
                        t = "DATE"
                    Case Else
                        t = "DATETIME"
                End Select
            Case clsDB.enumCastType.Number
                Select Case dbType
                    Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                        t = "SINGLE"
                    Case enumDBType.Oracle
                        t = "BINARY_DOUBLE"
                    Case enumDBType.MySQL
                        t = "DECIMAL(12,4)"
                    Case Else
                        t = "FLOAT"
                End Select
            Case clsDB.enumCastType.Integer_
                Select Case dbType
                    Case enumDBType.Oracle
                        t = "NUMBER(8)"
                    Case Else
                        t = "INT"
                End Select
            Case clsDB.enumCastType.Boolean_
                Select Case dbType
                    Case enumDBType.Paradox, enumDBType.Access, enumDBType.SQL_Server, enumDBType.SQL_Server_CE, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                        t = "BIT"
                    Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                        t = "SMALLINT"
                    Case enumDBType.Oracle
                        t = "NUMBER(1)"
                    Case Else
                        t = "BOOL"
                End Select
        End Select
        Return String.Format("CAST({0} AS {1})", FieldName, t)

    End Function

    ''' <summary>
    ''' Builds one column definition ("name TYPE") per template column, in template order, so
    ''' UpgradeTable and CreateTableSQL can match entries to dtTemplate.Columns by index. Names pass
    ''' through GetValidObjectName and AddBrackets. A column type not handled below yields the name
    ''' with no type after it. Any failure is wrapped as "Unable to upgrade table."
    ''' </summary>
    Private Function GetFieldList(ByVal dtTemplate As DataTable) As List(Of String)

        Try
            LastException = Nothing

            Dim ar As List(Of String) = New List(Of String)
            For Each dc As DataColumn In dtTemplate.Columns
                Dim s As String = AddBrackets(GetValidObjectName(dc.ColumnName)) & " "

                ' MaxLength -1 (unlimited) becomes 255, or 254 on DBase. Access switches to MEMO
                ' above 250. Paradox, Excel and the remaining providers use CHAR up to 3
                ' characters and VARCHAR above that, with Paradox and Excel capped at 255. A
                ' Paradox column with MaxLength 2 gives "CHAR(2)"; one with 500 gives
                ' "VARCHAR(255)".
                If dc.DataType Is GetType(String) Then
                    Select Case dbType
                        Case enumDBType.SQL_Server
                            s &= "VARCHAR(" & IIf(dc.MaxLength = -1, 255, dc.MaxLength) & ")"
                        Case enumDBType.SQL_Server_CE
                            s &= "NVARCHAR(" & IIf(dc.MaxLength = -1, 255, dc.MaxLength) & ")"
                        Case enumDBType.Oracle
                            s &= "VARCHAR2(" & IIf(dc.MaxLength = -1, 255, dc.MaxLength) & ")"
                        Case enumDBType.DBase
                            s &= "VARCHAR(" & IIf(dc.MaxLength = -1, 254, dc.MaxLength) & ")"
                        Case enumDBType.Access
                            s &= IIf(dc.MaxLength > 250 Or dc.MaxLength = -1, "MEMO", "VARCHAR(" & IIf(dc.MaxLength = -1, 255, dc.MaxLength) & ")")
                        Case enumDBType.Paradox
                            s &= IIf(dc.MaxLength > 3 Or dc.MaxLength = -1, "VAR", "") & "CHAR(" & IIf(dc.MaxLength = -1 Or dc.MaxLength > 255, 255, dc.MaxLength) & ")"
                        Case enumDBType.Excel
                            s &= IIf(dc.MaxLength > 3 Or dc.MaxLength = -1, "VAR", "") & "CHAR(" & Math.Min(255, IIf(dc.MaxLength = -1, 255, dc.MaxLength)) & ")"
                        Case Else
                            s &= IIf(dc.MaxLength > 3 Or dc.MaxLength = -1, "VAR", "") & "CHAR(" & IIf(dc.MaxLength = -1, 255, dc.MaxLength) & ")"
                    End Select
                Else
                    ' Double, Single and Decimal share one floating type per provider. MySQL's
                    ' DECIMAL(12,4) keeps only 4 decimal places.
                    If dc.DataType Is GetType(Double) Or dc.DataType Is GetType(Single) Or dc.DataType Is GetType(Decimal) Then
                        Select Case dbType
                            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                                s = s & "SINGLE"
                            Case enumDBType.Oracle
                                s = s & "BINARY_DOUBLE"
                            Case enumDBType.MySQL
                                s = s & "DECIMAL(12,4)"
                            Case Else
                                s = s & "FLOAT"
                        End Select
                    Else
                        If dc.DataType Is GetType(Integer) Or dc.DataType Is GetType(Long) Or dc.DataType Is GetType(Short) Or dc.DataType Is GetType(Int32) Then
                            Select Case dbType
                                Case enumDBType.Oracle
                                    s &= "NUMBER(8)"
                                Case Else
                                    s &= "INT"
                            End Select
                        Else
                            If dc.DataType Is GetType(Boolean) Then
                                Select Case dbType
                                    Case enumDBType.Paradox, enumDBType.Access, enumDBType.SQL_Server, enumDBType.SQL_Server_CE, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                                        s = s & "BIT"
                                    Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                                        s = s & "SMALLINT"
                                    Case enumDBType.Oracle
                                        s = s & "NUMBER(1)"
                                    Case Else
                                        s = s & "BOOL"
                                End Select
                            Else
                                If dc.DataType Is GetType(Date) Then
                                    Select Case dbType
                                        Case enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.DBase
                                            s = s & "TIMESTAMP"
                                        Case enumDBType.Oracle
                                            s = s & "DATE"
                                        Case Else
                                            s = s & "DATETIME"
                                    End Select
                                Else
                                    ' Byte arrays map to BLOB on every provider.
                                    If dc.DataType Is GetType(Byte()) Then
                                        s = s & "BLOB"
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ar.Add(s)

            Next

            Return ar
        Catch ex As Exception
            LastException = ex
            Throw New DbSqlException("Unable to upgrade table.", ex)
        End Try

    End Function

    ''' <summary>
    ''' Column names are compared in upper case, with ALTER TABLE used to add and drop columns. Some
    ''' cases go through UpgradeTableBruteForce instead: Paradox always, and on a drop, SQLite, an
    ''' indexed column or the table named "Tracking". A missing table counts as success. The run
    ''' ends by clearing the column and index caches and stamping CREATE_UPDATE.
    ''' </summary>
    Public Function UpgradeTable(ByVal TableName As String, ByVal dtTemplate As DataTable) As Boolean
        'Upgrades a table by inspecting the tables and determining if one or
        'more fields are missing; if so new fields are added if possible, while
        'if older fields need to be removed they are dropped or the table is rebuilt.

        LastException = Nothing

        Dim sqlstring As String = ""

        Try
            If Not TableExists(TableName) Then Return True
            Dim cols As List(Of String) = GetColumnList(TableName)
            Dim fields As List(Of String) = GetFieldList(dtTemplate)


            ' Paradox tables are always rebuilt rather than altered.
            Select Case DatabaseType
                Case enumDBType.Paradox
                    Return UpgradeTableBruteForce(TableName, dtTemplate)
            End Select

            ' Walks backwards so that RemoveAt does not shift entries not yet visited, keeping
            ' fields aligned with the template. With template columns A, B, C and a table holding
            ' A and C, indexes 2 and 0 are removed, leaving only B's definition to add.
            For idx As Integer = dtTemplate.Columns.Count - 1 To 0 Step -1
                If cols.Contains(dtTemplate.Columns(idx).ColumnName.ToUpper) Then fields.RemoveAt(idx)
            Next

            For Each field As String In fields
                Dim s As String = ""
                Select Case DatabaseType
                    ' ADD syntax differs by provider: MySQL and SQLite take ADD COLUMN, and Oracle
                    ' wants the definition in brackets.
                    Case enumDBType.MySQL, enumDBType.SQLite
                        s = "ALTER TABLE {0} ADD COLUMN {1}"
                    Case enumDBType.Oracle
                        s = "ALTER TABLE {0} ADD ({1})"
                    Case Else
                        s = "ALTER TABLE {0} ADD {1}"
                End Select
                sqlstring = String.Format(s, FullTableName(TableName), field)
                ' -2 means a non-provider failure; provider errors already arrive as
                ' DbSqlException.
                If ExecuteNonQuery(sqlstring) = -2 Then Throw New DbSqlException("An error occurred while trying to upgrade the table.", sqlstring)
            Next

            Dim TemplateCols As New List(Of String)
            For i As Integer = 0 To dtTemplate.Columns.Count - 1
                TemplateCols.Add(dtTemplate.Columns(i).ColumnName.ToUpper)
            Next
            For Each ColumnName As String In cols
                If Not TemplateCols.Contains(ColumnName) Then
                    ' An extra column that carries an index, or any extra column in the "Tracking"
                    ' table, triggers a full rebuild. The rebuild's result is ignored and the loop
                    ' carries on with the remaining columns.
                    If GetIndexList(TableName).Contains(ColumnName) Or TableName = "Tracking" Then
                        UpgradeTableBruteForce(TableName, dtTemplate)
                    Else
                        Dim s As String = ""
                        Select Case DatabaseType
                            Case enumDBType.MySQL
                                s = "ALTER TABLE {0} DROP COLUMN {1}"
                            Case enumDBType.Oracle
                                s = "ALTER TABLE {0} DROP ({1})"
                            Case enumDBType.SQLite
                                ' SQLite returns straight after the rebuild, skipping the cache
                                ' reset below; UpgradeTableBruteForce stamps CREATE_UPDATE itself.
                                Return UpgradeTableBruteForce(TableName, dtTemplate)
                            Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE
                                s = "ALTER TABLE {0} DROP COLUMN {1}"
                            Case Else
                                s = "ALTER TABLE {0} DROP {1}"
                        End Select
                        sqlstring = String.Format(s, FullTableName(TableName), ColumnName)
                        If ExecuteNonQuery(sqlstring) = -2 Then Throw New DbSqlException("An error occurred while trying to upgrade the table.", sqlstring)
                    End If
                End If
            Next

            Schema_Columns = Nothing
            Schema_Indexes = Nothing
            Schema_IndexColumns = Nothing

            Return UpdateRecordTimeStamp(TableName)

        Catch ex As DbSqlException

            Throw

        Catch ex As Exception
            LastException = ex
            Throw New DbSqlException("Unable to upgrade table.", sqlstring, ex)
        End Try

    End Function

    ''' <summary>
    ''' The export goes to a temporary file whose name ExportTable returns through the ByRef
    ''' argument. On reload, ImportTable matches columns by the file's header names, so columns new
    ''' in the template receive their defaults. If recreation or import fails, the table has already
    ''' been dropped and the rows remain only in that file.
    ''' </summary>
    Public Function UpgradeTableBruteForce(ByVal TableName As String, ByVal dtTemplate As DataTable) As Boolean
        'Rebuilds the table by exporting it, recreating it from the template and importing the data again

        Dim ExportFileName As String = ""
        If Not ExportTable(TableName, ExportFileName) Then Return False

        DropTable(TableName)
        If Not CreateTable(TableName, dtTemplate) Then Return False

        If Not ImportTable(TableName, ExportFileName, dtTemplate) Then Return False
        If Not UpdateRecordTimeStamp(TableName) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' The stamp is the current time, passed as a date parameter, and the table named Tracking is
    ''' skipped. The command runs with timeout 0, which means no limit. The function returns True
    ''' unless something throws.
    ''' </summary>
    Public Function UpdateRecordTimeStamp(ByVal TableName As String, Optional ByVal WhereClause As String = "") As Boolean
        'Updates the time stamp for all records lacking the timestamp if there
        'is a CREATE_UPDATE DateTime field

        If GetColumnList(TableName).Contains("CREATE_UPDATE") And TableName.ToUpper <> "TRACKING" Then
            Dim sqlstring As String

            RaiseProgress(50, 100, "Updating all records (please stand by, this may take several minutes)...")

            ' Opened directly rather than through OpenConnection, so a connection that cannot be
            ' opened throws here.
            If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()

            sqlstring = String.Format("UPDATE {0} SET CREATE_UPDATE={1} WHERE CREATE_UPDATE IS NULL", FullTableName(TableName), ParameterName("Create_Update"))
            ' Every "WHERE " in WhereClause is removed, ignoring case, before the clause is ANDed
            ' on. "WHERE Agency='X'" gives "... WHERE CREATE_UPDATE IS NULL AND Agency='X'".
            If WhereClause <> "" Then sqlstring = sqlstring & " AND " & Text.RegularExpressions.Regex.Replace(WhereClause, "WHERE ", "", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim cmd As Common.DbCommand = dbConnection.CreateCommand
            With cmd
                .CommandTimeout = 0
                .CommandText = sqlstring
                ' ParameterName gives "@Create_Update" on SQL Server but a bare "?" on the file
                ' providers, where the single parameter binds by position.
                .Parameters.Add(Parameter(cmd, "Create_Update", GetType(Date)))
                .Parameters("Create_Update").Value = Now

                .Prepare()
                .ExecuteNonQuery()
                .Dispose()
            End With
            If Not dbConnection.State = ConnectionState.Closed Then dbConnection.Close()
            RaiseProgress(100, 100, "")

        End If

        Return True

    End Function

    ''' <summary>
    ''' Table and template columns are compared in upper case after GetValidObjectName. Tables with
    ''' ".dbo." in the name are accepted without a check. The second pass excuses template columns
    ''' starting with OBJECT on every provider, and RECID, AGENCY and CREATE_UPDATE on Paradox, so
    ''' those may be missing from the table.
    ''' </summary>
    Public Function CheckTableStructure(ByVal TableName As String, ByVal dtTemplate As DataTable) As Boolean
        'Checks to see if the existing table contains all the necessary columns

        If TableName.ToLower.Contains(".dbo.") Then
            Return True
        End If

        Dim tcol As List(Of String) = GetColumnList(TableName)

        'All columns present in existing table must also be present in the template table
        Dim dcol As New List(Of String)
        For idx As Integer = 0 To dtTemplate.Columns.Count - 1
            dcol.Add(GetValidObjectName(dtTemplate.Columns(idx).ColumnName.ToUpper))
        Next
        For Each colName As String In tcol
            If Not dcol.Contains(colName) Then Return False
        Next

        'Still need to check that existing table columns exist for all columns in dtTemplate
        For Each colName As String In dcol
            If Not ((colName = "RECID" Or colName = "AGENCY" Or colName = "CREATE_UPDATE") And dbType = enumDBType.Paradox) Then
                If Not colName.StartsWith("OBJECT") Then
                    If Not tcol.Contains(colName) Then Return False
                End If
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Builds TEMP_&lt;name&gt; from the template and copies across the columns both share, using
    ''' NULL for new ones. It then drops the original and renames the copy. With old columns A, B
    ''' and template A, C on SQL Server, it runs "INSERT INTO [TEMP_T] (A,C) SELECT A,NULL FROM
    ''' [T]". Columns dropped from the template lose their data.
    ''' </summary>
    Public Function UpgradeDataTable(ByVal TableName As String, ByVal dtTemplate As DataTable) As Boolean
        'This routine can be used as an alternative to UpgradeTable but suffers from lost indexing since table is recreated

        Dim sqlstring As String = ""
        LastException = Nothing
        Try
            If Not TableExists(TableName) Then Return True

            Dim TempTable As String = FullTableName("TEMP_" & RemoveBrackets(TableName))
            ' A TEMP_ table left over from an earlier run is removed first.
            If TableExists(TempTable) Then DropTable(TempTable)

            If Not CreateTable(TempTable, dtTemplate) Then Return False

            Dim cols As List(Of String) = GetColumnList(TableName)
            Dim tcols As List(Of String) = GetColumnList(TempTable)

            Dim ar As String = ""
            For Each col As String In tcols
                If ar <> "" Then ar = ar & ","
                If cols.Contains(col) Then
                    ar = ar & col
                Else
                    ar = ar & "NULL"
                End If
            Next

            ' An empty column list returns before the original table is touched.
            If ar = "" Then Return False

            sqlstring = String.Format("INSERT INTO {0} ({1}) SELECT {2} FROM {3}", TempTable, ArrayToCSV(tcols), ar, FullTableName(TableName))
            If ExecuteNonQuery(sqlstring) = -2 Then Throw New DbSqlException("An error occurred while trying to upgrade the table.", sqlstring)
            DropTable(TableName)
            ' The template is passed on because the Firebird path of RenameTable recreates the
            ' table from it.
            If Not RenameTable(TempTable, TableName, dtTemplate) Then Return False
            UpdateRecordTimeStamp(TableName)

            Schema_Columns = Nothing
            Schema_Indexes = Nothing
            Schema_IndexColumns = Nothing

            Return True

        Catch ex As DbSqlException
            Throw
        Catch ex As Exception
            LastException = ex
            Throw New DbSqlException("Unable to upgrade table.", sqlstring, ex)
        End Try

    End Function

    ''' <summary>
    ''' Always uses square brackets, whatever the provider. WHERE 1=2 gives a view with the
    ''' template's column names and no rows. The trim removes the last ", ", so at least one
    ''' template column is needed for valid SQL.
    ''' </summary>
    Public Function CreateNullViewSQL(ByVal TableName As String, ByVal dtTemplate As DataTable) As String
        'Returns a SQL string creating a nulled data view

        Dim sqlstring As String = String.Format("CREATE VIEW [{0}] AS SELECT ", TableName)
        For Each DC As DataColumn In dtTemplate.Columns
            sqlstring &= String.Format("NULL AS [{0}], ", DC.ColumnName)
        Next
        sqlstring = sqlstring.Substring(0, sqlstring.Length - 2) & " WHERE 1=2"

        Return sqlstring

    End Function

    ''' <summary>
    ''' Columns in dtTemplate.PrimaryKey are marked NOT NULL, except on Paradox and the file
    ''' providers. The key goes into a PRIMARY KEY clause, while DBase, Excel, Text and CSV get no
    ''' key at all. For SQL Server, a key RecID (Integer) and Name (String, MaxLength 50) in table T
    ''' give "CREATE TABLE [T] ([RecID] INT NOT NULL,[Name] VARCHAR(50), PRIMARY KEY (RecID))",
    ''' assuming neither name is a reserved word.
    ''' </summary>
    Public Function CreateTableSQL(ByVal TableName As String, ByVal dtTemplate As DataTable, Optional ByRef SqlStringIndex As String = "") As String
        'Returns a SQL string to create the specified table; a secondary
        'SQL string is used for the index in providers having a separate
        'index creation string.

        Dim sqlstring As String = ""
        Dim fields As List(Of String) = GetFieldList(dtTemplate)

        Dim primarykeys As New List(Of String)
        For i As Integer = 0 To dtTemplate.Columns.Count - 1
            Dim DC As DataColumn = dtTemplate.Columns(i)
            With DC
                If IsPrimaryKey(dtTemplate, DC) Then
                    Select Case dbType
                        Case enumDBType.Paradox, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                        Case Else
                            fields(i) &= " NOT NULL"
                    End Select
                    primarykeys.Add(GetValidObjectName(.ColumnName))
                End If
            End With
        Next

        If primarykeys.Count > 0 Then
            Select Case dbType
                Case enumDBType.Paradox
                    sqlstring = String.Format("CREATE TABLE {0} ({1})", FullTableName(TableName), ArrayToCSV(fields.ToArray))
                    SqlStringIndex = String.Format("CREATE UNIQUE INDEX {0} ON {0} ({1}) WITH PRIMARY", FullTableName(TableName), ArrayToCSV(primarykeys.ToArray))
                Case enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                    sqlstring = String.Format("CREATE TABLE {0} ({1})", FullTableName(TableName), ArrayToCSV(fields.ToArray))
                Case Else
                    sqlstring = String.Format("CREATE TABLE {0} ({1}, PRIMARY KEY ({2}))", FullTableName(TableName), ArrayToCSV(fields), ArrayToCSV(primarykeys))
            End Select
        Else
            sqlstring = String.Format("CREATE TABLE {0} ({1})", FullTableName(TableName), ArrayToCSV(fields))
        End If
        Return sqlstring

    End Function

    ''' <summary>
    ''' An existing table keeps its structure even when it differs from the template. Otherwise, a
    ''' view of the same name is dropped before creating. On Paradox the primary index is created
    ''' only when the table statement did not return -2. The schema caches are cleared whether or
    ''' not creation worked.
    ''' </summary>
    Public Function CreateTable(ByRef TableName As String, ByVal dtTemplate As DataTable) As Boolean
        'Returns true if the table exists and any data has been removed,
        'or returns true or false dependending on whether the table is created

        Dim sqlstringindex As String = ""
        Dim sqlstring As String = CreateTableSQL(TableName, dtTemplate, sqlstringindex)
        LastException = Nothing

        Try
            If TableExists(FullTableName(TableName)) Then
                ExecuteNonQuery("DELETE FROM " & FullTableName(TableName))
                Return True
            Else
                DropView(FullTableName(TableName))
            End If

            Dim rc As Integer
            If sqlstring <> "" Then
                rc = ExecuteNonQuery(sqlstring)
                If dbType = enumDBType.Paradox Then
                    If rc <> -2 Then rc = ExecuteNonQuery(sqlstringindex)
                End If
            Else
                rc = ExecuteNonQuery(sqlstring)
            End If

            Schema_Tables = Nothing
            Schema_Columns = Nothing
            Schema_Indexes = Nothing
            Schema_IndexColumns = Nothing

            If rc = -2 Then Throw New DbSqlException("An error occurred while trying to create the table.", sqlstring)

            Return True
        Catch ex As DbSqlException
            Throw
        Catch ex As Exception
            LastException = ex
            Throw New DbSqlException("Unable to create table.", sqlstring, ex)
        End Try

    End Function

    ''' <summary>
    ''' Parallel-array variant: ColumnNames(i) gets ColumnTypes(i), so both arrays need the same
    ''' length. Strings are fixed at 255 characters (254 on DBase), and no key is declared apart
    ''' from the Paradox case. An existing table is left unchanged and reported as success.
    ''' </summary>
    Public Function CreateTable(ByRef TableName As String, ByVal ColumnNames As String(), ByVal ColumnTypes As enumColType()) As Boolean
        'Table creation; for Paradox a first column named RECID is indexed as a primary key

        Dim sqlstring As String = ""
        LastException = Nothing

        Try
            If TableExists(TableName) Then Return True

            Dim fields As New List(Of String)
            For i As Integer = 0 To ColumnNames.Length - 1
                Dim s As String = GetValidObjectName(ColumnNames(i)) & " "

                If ColumnTypes(i) = clsDB.enumColType.String Then
                    Select Case dbType
                        Case enumDBType.SQL_Server_CE
                            s &= "NVARCHAR(" & 255 & ")"
                        Case enumDBType.DBase
                            s &= "VARCHAR(254)"
                        Case Else
                            s &= "VARCHAR(" & 255 & ")"
                    End Select
                Else
                    If ColumnTypes(i) = clsDB.enumColType.Double Then
                        Select Case dbType
                            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                                s = s & "SINGLE"
                            Case enumDBType.Oracle
                                s = s & "BINARY_DOUBLE"
                            Case enumDBType.MySQL
                                s = s & "DECIMAL(12,4)"
                            Case Else
                                s = s & "FLOAT"
                        End Select
                    Else
                        If ColumnTypes(i) = clsDB.enumColType.Integer Then
                            Select Case dbType
                                Case enumDBType.Oracle
                                    s &= "NUMBER(8)"
                                Case Else
                                    s &= "INT"
                            End Select
                        Else
                            If ColumnTypes(i) = clsDB.enumColType.Boolean Then
                                Select Case dbType
                                    Case enumDBType.Paradox, enumDBType.Access, enumDBType.SQL_Server, enumDBType.SQL_Server_CE, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                                        s = s & "BIT"
                                    Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                                        s = s & "SMALLINT"
                                    Case enumDBType.Oracle
                                        s = s & "NUMBER(1)"
                                    Case Else
                                        s = s & "BOOL"
                                End Select
                            Else
                                If ColumnTypes(i) = clsDB.enumColType.Date Then
                                    Select Case dbType
                                        Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                                            s = s & "TIMESTAMP"
                                        Case enumDBType.Oracle
                                            s = s & "DATE"
                                        Case Else
                                            s = s & "DATETIME"
                                    End Select
                                End If
                            End If
                        End If
                    End If
                End If
                fields.Add(s)
            Next

            sqlstring = String.Format("CREATE TABLE {0} ({1})", FullTableName(TableName), ArrayToCSV(fields))
            Dim rc = ExecuteNonQuery(sqlstring)

            Schema_Tables = Nothing
            Schema_Columns = Nothing
            Schema_Indexes = Nothing
            Schema_IndexColumns = Nothing

            If rc = -2 Then Throw New DbSqlException("An error occurred while trying to create the table.", sqlstring)

            ' On Paradox, a first column named RecID in any case gets "CREATE UNIQUE INDEX [T] ON
            ' [T] (RECID) WITH PRIMARY", with the index taking the table's name.
            If dbType = enumDBType.Paradox And ColumnNames(0).ToUpper = "RECID" Then

                sqlstring = String.Format("CREATE UNIQUE INDEX {0} ON {0} ({1}) WITH PRIMARY", FullTableName(TableName), "RECID")
                If ExecuteNonQuery(sqlstring) = -2 Then Throw New DbSqlException("An error occurred while trying to create the primary index.", sqlstring)
                Return True

            Else

                Return True

            End If
        Catch ex As Exception
            LastException = ex
            Throw
        End Try

    End Function

    ''' <summary>
    ''' The enum ordinal picks the .NET type through Choose: enumColType.Integer (2) gives Choose(3,
    ''' ...) = Integer. GetValues fills only as many values as there are names, so extra reader
    ''' columns are ignored. The reader is closed in the Finally.
    ''' </summary>
    Public Function CreateTable(ByRef DT As DataTable, ByVal ColumnNames As String(), ByVal ColumnTypes As enumColType(), ByVal SqlString As String) As Boolean
        'Adds the columns to the data table and populates it from the SQL string in
        'one routine

        LastException = Nothing

        Dim dataReader As Common.DbDataReader = Nothing
        Try
            For idx As Integer = 0 To ColumnNames.Length - 1
                DT.Columns.Add(ColumnNames(idx), Choose(ColumnTypes(idx) + 1, GetType(String), GetType(Double), GetType(Integer), GetType(Boolean), GetType(Date)))
            Next

            dataReader = Me.ExecuteReader(SqlString)
            While dataReader IsNot Nothing AndAlso dataReader.Read
                Dim vals(ColumnNames.Length - 1) As Object
                dataReader.GetValues(vals)
                DT.Rows.Add(vals)
            End While

            Return True

        Catch ex As Exception
            LastException = ex
            Throw
        Finally
            If dataReader IsNot Nothing Then dataReader.Close()
        End Try

    End Function

    ''' <summary>
    ''' Each value is formatted as an SQL literal according to its runtime type, and the results are
    ''' joined with commas. ValueList("O'Neil", True, 2.5) gives "'O''Neil',1,2.5" on SQL Server.
    ''' Nothing and DBNull are neither String, Boolean nor Date, so they reach Numeric and become
    ''' NULL.
    ''' </summary>
    Public Function ValueList(ByVal ParamArray ObjList() As Object) As String
        'Converts an object array to a delimited string list
        Dim s As String = ""

        For Each o As Object In ObjList
            If s <> "" Then s &= ","
            If TypeOf o Is [String] Then
                s &= TextString(o)
            Else
                If TypeOf o Is Boolean Then
                    s &= Logical(o)
                Else
                    If TypeOf o Is Date Then
                        s &= DateTime(o)
                    Else
                        s &= Numeric(o)
                    End If
                End If
            End If
        Next
        Return s

    End Function

    ''' <summary>
    ''' Missing, non-date and pre-1800 values become NULL. The file providers and Paradox get
    ''' #MM/dd/yyyy HH:mm:ss#, built with the invariant culture. SQLite and MySQL get a quoted
    ''' yyyy-MM-dd HH:mm:ss string, Oracle gets the same inside a TIMESTAMP literal, and the rest
    ''' get a quoted MM/dd/yyyy HH:mm:ss string.
    ''' </summary>
    Public Function [DateTime](ByVal DateTimeValue As Object) As String
        'Converts a date/time value to properly formatted string for SQL
        'Requires date value

        If DateTimeValue Is Nothing OrElse IsDBNull(DateTimeValue) OrElse DateTimeValue.ToString = "" OrElse Not IsDate(DateTimeValue) OrElse
            CDate(DateTimeValue).Year < 1800 Then Return "NULL"
        Select Case dbType
            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "#{0:MM/dd/yyyy HH:mm:ss}#", CDate(DateTimeValue))
            Case enumDBType.SQLite
                Return String.Format("'{0:yyyy-MM-dd HH:mm:ss}'", CDate(DateTimeValue))
            Case enumDBType.Oracle
                Return String.Format("TIMESTAMP '{0:yyyy-MM-dd HH:mm:ss}'", CDate(DateTimeValue))
            Case enumDBType.MySQL
                Return String.Format("'{0:yyyy-MM-dd HH:mm:ss}'", CDate(DateTimeValue))
            Case Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "'{0:MM/dd/yyyy HH:mm:ss}'", CDate(DateTimeValue))
        End Select

    End Function

    ''' <summary>
    ''' Nothing, DBNull and empty strings become NULL. Other values are converted with CStr,
    ''' apostrophes are doubled and the result is quoted: "it's" gives "'it''s'".
    ''' </summary>
    Public Function TextString(ByVal Text As Object) As String
        'Converts text to a properly formatted string for SQL
        'Requires object

        If Text Is Nothing OrElse IsDBNull(Text) OrElse (TypeOf Text Is [String] AndAlso String.IsNullOrEmpty(CStr(Text))) Then Return "NULL"
        Return String.Format("'{0}'", CStr(Text).Replace("'", "''"))

    End Function

    ''' <summary>
    ''' Truncation happens before apostrophes are doubled, so the literal can hold more than
    ''' MaxLength characters. ("O'Neil", 3) keeps "O'N" and returns "'O''N'".
    ''' </summary>
    Public Function TextString(ByVal Text As Object, ByVal MaxLength As Integer) As String
        'Converts text to a properly formatted string for SQL
        'Requires string and numeric

        If Text Is Nothing OrElse IsDBNull(Text) OrElse (TypeOf Text Is [String] AndAlso String.IsNullOrEmpty(CStr(Text))) Then Return "NULL"
        Return String.Format("'{0}'", Left(CStr(Text), MaxLength).Replace("'", "''"))

    End Function

    ''' <summary>
    ''' Returns NULL for Nothing, DBNull, NaN and any value at or below Single.MinValue after
    ''' conversion to Single. Other values are written with the invariant culture, so 1234.5 stays
    ''' "1234.5" whatever the user's locale. Text that is not a number throws from CSng.
    ''' </summary>
    Public Function Numeric(ByVal Value As Object) As String
        'Converts a double to a properly formatted string for SQL
        'Requires double

        If Value Is Nothing OrElse IsDBNull(Value) OrElse CSng(Value) <= Single.MinValue OrElse Double.IsNaN(CDbl(Value)) Then Return "NULL"
        Return CDbl(Value).ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' The value is read through CStr and Boolean.TryParse, so only "True" or "False" text, in any
    ''' case, counts; "1" or "yes" read as False. Most providers get 1 or 0. Access gets True or
    ''' False unquoted, and Unknown gets quoted text.
    ''' </summary>
    Public Function Logical(ByVal True_False As Object) As String
        'Converts a boolean to a properly formatted string for SQL
        'Requires boolean

        If True_False Is Nothing OrElse IsDBNull(True_False) Then Return "NULL"
        Dim _True_False As Boolean = False : Boolean.TryParse(CStr(True_False), _True_False)

        Select Case dbType
            Case enumDBType.Paradox, enumDBType.SQL_Server, enumDBType.SQL_Server_CE, enumDBType.Oracle, enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.MySQL, enumDBType.SQLite, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                Return IIf(_True_False, "1", "0")
            Case enumDBType.Access
                Return _True_False.ToString
            Case Else
                Return IIf(_True_False, "'True'", "'False'")
        End Select

    End Function

    ''' <summary>
    ''' Formats a date column as MM/DD/YYYY text. The Firebird form assembles the parts with EXTRACT
    ''' and CAST, so single-digit months and days are not zero-padded. Unknown returns the field
    ''' unchanged.
    ''' </summary>
    Public Overloads Function DateFormat(ByVal DateTimeFieldName As String) As String

        Select Case dbType
            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                Return String.Format("FORMAT({0},'MM/DD/YYYY')", DateTimeFieldName)
            Case enumDBType.SQLite
                Return String.Format("strftime('%m/%d/%Y',{0})", DateTimeFieldName)
            Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                Return String.Format("CAST(EXTRACT(MONTH FROM {0}) AS VARCHAR(2)) || '/' || CAST(EXTRACT(DAY FROM {0}) AS VARCHAR(2)) || '/' || CAST(EXTRACT(YEAR FROM {0}) AS VARCHAR(4))", DateTimeFieldName)
            Case enumDBType.Oracle
                Return String.Format("TO_CHAR({0},'MM/DD/YYYY')", DateTimeFieldName)
            Case enumDBType.MySQL
                Return String.Format("DATE_FORMAT({0},'%m/%d/%Y')", DateTimeFieldName)
            Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE
                Return String.Format("CONVERT(VARCHAR(10), {0}, 101)", DateTimeFieldName)
            Case Else
                Return DateTimeFieldName
        End Select

    End Function

    ''' <summary>
    ''' The SQL Server branch also adds an alias named after the pattern: YYYYMM gives
    ''' "CONVERT(VARCHAR(6), Date_Time, 112) AS [YYYYMM]", where style 112 is yyyymmdd cut to 6
    ''' characters. The other branches return a bare expression, so callers add their own alias.
    ''' </summary>
    Public Overloads Function DateFormat(ByVal DateTimeFieldName As String, ByVal Format As enumDateFormat) As String

        Dim s As String = ""
        Dim Length As Integer, Style As Integer
        Select Case dbType
            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                Select Case Format
                    Case enumDateFormat.MMDDYYYY
                        s = "MM/DD/YYYY"
                    Case enumDateFormat.MM01YYYY
                        s = "MM/01/YYYY"
                    Case enumDateFormat.YYYYMM
                        s = "YYYYMM"
                End Select
                Return String.Format("FORMAT({0},'{1}')", DateTimeFieldName, s)
            Case enumDBType.SQLite
                Select Case Format
                    Case enumDateFormat.MMDDYYYY
                        s = "%m/%d/%Y"
                    Case enumDateFormat.MM01YYYY
                        s = "%m/01/%Y"
                    Case enumDateFormat.YYYYMM
                        s = "%Y%m"
                End Select
                Return String.Format("strftime('{1}',{0})", DateTimeFieldName, s)
            Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                Select Case Format
                    Case enumDateFormat.MMDDYYYY
                        s = "CAST(EXTRACT(MONTH FROM {0}) AS VARCHAR(2)) || '/' || CAST(EXTRACT(DAY FROM {0}) AS VARCHAR(2)) || '/' || CAST(EXTRACT(YEAR FROM {0}) AS VARCHAR(4))"
                    Case enumDateFormat.MM01YYYY
                        s = "CAST(EXTRACT(MONTH FROM {0}) AS VARCHAR(2)) || '/01/' || CAST(EXTRACT(YEAR FROM {0}) AS VARCHAR(4))"
                    Case enumDateFormat.YYYYMM
                        s = "CAST(EXTRACT(YEAR FROM {0}) AS VARCHAR(4)) || CAST(EXTRACT(MONTH FROM {0}) AS VARCHAR(2))"
                End Select
                Return String.Format(s, DateTimeFieldName)
            Case enumDBType.Oracle
                Select Case Format
                    Case enumDateFormat.MMDDYYYY
                        s = "MM/DD/YYYY"
                    Case enumDateFormat.MM01YYYY
                        s = "MM/01/YYYY"
                    Case enumDateFormat.YYYYMM
                        s = "YYYYMM"
                End Select
                Return String.Format("TO_CHAR({0},'{1}')", DateTimeFieldName, s)
            Case enumDBType.MySQL
                Select Case Format
                    Case enumDateFormat.MMDDYYYY
                        s = "%m/%d/%Y"
                    Case enumDateFormat.MM01YYYY
                        s = "%m/01/%Y"
                    Case enumDateFormat.YYYYMM
                        s = "%Y%m"
                End Select
                Return String.Format("DATE_FORMAT({0},'{1}')", DateTimeFieldName, s)
            Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE
                Select Case Format
                    Case enumDateFormat.MMDDYYYY
                        s = "MM/DD/YYYY"
                        Length = 10
                        Style = 101
                    Case enumDateFormat.MM01YYYY
                        s = "MM/01/YYYY"
                        Length = 10
                        Style = 101
                    Case enumDateFormat.YYYYMM
                        s = "YYYYMM"
                        Length = 6
                        Style = 112
                End Select
                Return String.Format("CONVERT(VARCHAR({1}), {0}, {3}) AS [{2}]", DateTimeFieldName, Length, s, Style)
            Case Else
                Return DateTimeFieldName
        End Select

    End Function

    ''' <summary>
    ''' Converts a numeric column to text. NumDecimals 2 gives FORMAT(x,'#.00') on the file
    ''' providers and CAST(CAST(x AS DECIMAL(20,2)) AS VARCHAR) on SQL Server. The padded pattern
    ''' always keeps at least one digit, so 0 still gives '#.0'. The Oracle mask allows ten integer
    ''' digits, and SQLite's ROUND returns a number rather than text.
    ''' </summary>
    Public Function NumberFormat(ByVal NumericFieldName As String, ByVal NumDecimals As Integer) As String
        'This format is for compatibility with existing WRDB functions; note that most providers will not correctly trim the number of decimal places

        Select Case dbType
            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                'SELECT FORMAT(6.66666, '#.00')  = 6.67
                Return String.Format("FORMAT({0},'#.{1}')", NumericFieldName, "0".PadRight(NumDecimals, "0"c))
            Case enumDBType.SQLite
                Return String.Format("ROUND({0},{1})", NumericFieldName, NumDecimals)
            Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                'SELECT CAST(CAST(6.66666 AS DECIMAL(20,2)) AS VARCHAR(20)) = 6.67
                Return String.Format("CAST(CAST({0} AS DECIMAL(20,{1})) AS VARCHAR(20))", NumericFieldName, NumDecimals)
            Case enumDBType.Oracle
                Return String.Format("TRIM(TO_CHAR({0},'9999999999.{1}'))", NumericFieldName, "9".PadRight(NumDecimals, "9"c))
            Case enumDBType.MySQL
                Return String.Format("CAST(CAST({0} AS DECIMAL(20,{1})) AS CHAR)", NumericFieldName, NumDecimals)
            Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE
                Return String.Format("CAST(CAST({0} AS DECIMAL(20,{1})) AS VARCHAR)", NumericFieldName, NumDecimals)
            Case Else
                Return NumericFieldName
        End Select

    End Function

    ''' <summary>
    ''' Writes a table, view or query result as tab-delimited text in the layout ImportTable reads:
    ''' a header of column names, then one line per row, with RECID always left out. Booleans are
    ''' written as 1 or 0 and dates as yyyy-MM-dd HH:mm:ss. Numbers are rounded to 6 places
    ''' (3.14159265 gives 3.141593). Strings lose tabs and line breaks. Returns False if the source
    ''' is missing, cannot be read, or the run is cancelled.
    ''' </summary>
    Public Overridable Function ExportTable(ByVal TableName As String, ByRef ExportFileName As String, Optional ByVal SQLString As String = "", Optional ByVal UseCurrentCulture As Boolean = False) As Boolean

        If Not (TableExists(TableName) Or ViewExists(TableName)) Then Return False

        Dim writer As IO.StreamWriter = Nothing
        Dim dr As Common.DbDataReader = Nothing

        Try
            Cancelled = False
            If Not OpenConnection() Then Return False
            RaiseProgress(0, 100, String.Format("Exporting {0}...", Proper(TableName)))

            Dim RecordCount As Long
            ' Without SQLString the whole table is read and the total row count is known. With
            ' SQLString, RecordCount is -1 and the progress text shows no total. TableName must
            ' still name an existing table or view, because of the check at the top.
            If sqlstring = "" Then
                RecordCount = GetRecordCount(TableName)
                sqlstring = String.Format("SELECT * FROM {0}", FullTableName(TableName))
            Else
                RecordCount = -1
            End If

            Try
                ' A failing query is reported as False rather than as an exception.
                dr = Me.ExecuteReader(sqlstring, CommandBehavior.Default)
            Catch ex As Exception
                Return False
            End Try

            If dr Is Nothing Then Return False

            Dim vals() As Object = New Object(dr.FieldCount - 1) {}
            ' An empty name is replaced with a new temporary file name and handed back through the
            ' ByRef argument; UpgradeTableBruteForce relies on this.
            If ExportFileName = "" Then ExportFileName = My.Computer.FileSystem.GetTempFileName
            writer = New IO.StreamWriter(ExportFileName, False)

            Dim idx As Long = 0
            ' This local dt hides the WithEvents field, so row events and fill cancellation play
            ' no part here. Its rows describe the result columns in order.
            Dim dt As DataTable = dr.GetSchemaTable
            Dim ObjectType_Column As Integer = -1
            Dim firstfield As Boolean = False
            For col As Integer = 0 To dt.Rows.Count - 1
                Dim colname As String = dt.Rows(col).Item("ColumnName")
                If colname.ToUpper <> "RECID" Then
                    writer.Write(IIf(firstfield, vbTab, "") & colname)
                    firstfield = True
                End If
                ' The Object_Type column, found ignoring case, supplies the file extension for
                ' byte-array values.
                If String.Equals(colname, "Object_Type", StringComparison.OrdinalIgnoreCase) Then ObjectType_Column = col
            Next
            writer.WriteLine()

            Dim StartTime As Date = Now
            While dr.Read

                ' Progress is raised for the first row and then at most about once per second,
                ' which is also where a pending cancel is noticed.
                If idx = 0 OrElse Now.Subtract(StartTime).TotalSeconds > 1 Then
                    RaiseProgress(idx, RecordCount, String.Format("Extracting record {0:N0}{1}{2}", idx, IIf(RecordCount = -1, "", " of " & RecordCount.ToString("N0")), IIf(TableName = "", "", " from " & TableName)))

                    If Cancelled Then
                        writer.Close()
                        dr.Close()
                        dr.Dispose()
                        Return False
                    End If
                    StartTime = Now
                End If

                idx += 1

                If vals Is Nothing Then vals = New Object(dr.FieldCount - 1) {}
                Try
                    ' If the whole row cannot be read, each column is fetched on its own and any
                    ' unreadable value becomes DBNull, so one bad value does not stop the export.
                    dr.GetValues(vals)
                Catch ex As Exception
                    For i As Integer = 0 To dt.Rows.Count - 1
                        Try
                            vals(i) = dr.GetValue(i)
                        Catch ex2 As Exception
                            vals(i) = DBNull.Value
                        End Try
                    Next
                End Try

                ' Holds the row's "Date_Time" value when that column comes before the byte-array
                ' column, and is passed to SaveBlob. It is reset for every row.
                Dim dtDateTime As Date = Nothing

                firstfield = False
                For col As Int16 = 0 To vals.Length - 1

                    If dt.Rows(col).Item("ColumnName").ToUpper <> "RECID" Then

                        If firstfield Then writer.Write(vbTab)

                        If TypeOf (vals(col)) Is Boolean Then
                            writer.Write(IIf(CBool(vals(col)), 1, 0))
                        Else
                            If TypeOf (vals(col)) Is Date Then
                                writer.Write(String.Format("{0:yyyy-MM-dd HH:mm:ss}", vals(col)))
                                If dt.Rows(col).Item("ColumnName") = "Date_Time" Then dtDateTime = vals(col)
                            Else
                                If TypeOf (vals(col)) Is String Then
                                    Dim export_str As String = DirectCast(TestNull(vals(col), ""), String).Replace(vbTab, "").Replace(vbCr, "").Replace(vbLf, "")
                                    ' Doubling the quotes and wrapping the field matches the
                                    ' HasFieldsEnclosedInQuotes parsing in ImportTable: a"b is
                                    ' written as "a""b".
                                    If export_str.Contains("""") Then export_str = """" & export_str.Replace("""", """""") & """"
                                    writer.Write(export_str)
                                Else
                                    If TypeOf (vals(col)) Is Byte() Then
                                        If ObjectType_Column <> -1 Then
                                            Dim ObjectType As String = CStr(TestNull(vals(ObjectType_Column), ""))
                                            ' Byte arrays go to a side file next to the export,
                                            ' named after it with the zero-based row number and
                                            ' the object type. Export file out\Exp.txt, row 0 and
                                            ' type PDF give out\Exp0.pdf, and ImportTable rebuilds
                                            ' the same name from RecordCount - 2. The text field
                                            ' itself stays empty. Without an Object_Type column
                                            ' the value is not written anywhere.
                                            Dim DestFileName As String = String.Format("{0}\{1}{2}.{3}", IO.Path.GetDirectoryName(ExportFileName), IO.Path.GetFileNameWithoutExtension(ExportFileName), idx - 1, ObjectType.ToLower)
                                            clsBlob.SaveBlob(ObjectType, DestFileName, vals(col), dtDateTime)
                                        End If
                                    Else
                                        If IsDBNull(vals(col)) Then
                                            writer.Write("")
                                        Else
                                            If UseCurrentCulture Then
                                                ' When UseCurrentCulture is True, the current
                                                ' culture formats the number; otherwise the
                                                ' invariant culture does, which is the form
                                                ' ImportTable parses.
                                                writer.Write(Math.Round(Val(vals(col)), 6).ToString(System.Globalization.CultureInfo.CurrentCulture))
                                            Else
                                                writer.Write(Math.Round(Val(vals(col)), 6).ToString(System.Globalization.CultureInfo.InvariantCulture))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        firstfield = True

                    End If

                Next
                writer.WriteLine()

                ' A second cancel test after each complete line. The Finally closes the file and
                ' the reader.
                If Cancelled Then
                    Return False
                End If

            End While

            Return True

        Catch ex As Exception
            Throw

        Finally

            If writer IsNot Nothing Then
                writer.Close() : writer.Dispose()
            End If
            If dr IsNot Nothing Then
                dr.Close() : dr.Dispose()
            End If
            CloseConnection()
            ' Raised directly, so listeners always see 100 of 100 when the export ends, whether it
            ' succeeded, was cancelled or failed.
            RaiseEvent Progress(Me, 100, 100, "")

        End Try

    End Function

    ''' <summary>
    ''' A name starting with "(" is a derived table and passes unchanged. SQL Server turns Results
    ''' into [Results], and Paradox turns results.db into [RESULTS]. Oracle with DatabaseName WQ
    ''' turns Results into "WQ"."RESULTS", prefixing the schema and quoting each part. Firebird and
    ''' MySQL names are used as given.
    ''' </summary>
    Public Overridable Function FullTableName(ByVal TblName As String) As String
        'Some data providers such as Access use fully qualified names, certain
        'logic must be applied to build the table name
        If TblName.StartsWith("(") Then Return TblName

        Select Case dbType
            Case enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.MySQL
                Return TblName
            Case enumDBType.Oracle
                Return AddBrackets(RemoveBrackets(DatabaseName & "." & TableName(TblName)))
            Case enumDBType.Paradox
                Return "[" & RemoveBrackets(TblName.ToUpper.Replace(".DB", "")) & "]"
            Case Else
                Return AddBrackets(RemoveBrackets(TblName))
        End Select

    End Function

    ''' <summary>
    ''' "WQ.Results" gives "Results", and "DB.DBO.T" drops ".DBO" and gives "T". Only the upper-case
    ''' ".DBO" is removed, and only the second dotted part is kept.
    ''' </summary>
    Public Function TableName(ByVal FullTableName As String) As String
        'Some data providers such as Access use fully qualified names, certain
        'logic must be applied to extract only the table name

        Dim s As String = RemoveBrackets(FullTableName)
        If Not s.StartsWith("(") AndAlso s.Contains(".") Then s = s.Replace(".DBO", "").Split(".")(1)
        Return s

    End Function

    ''' <summary>
    ''' Only the provider's quote characters are removed; any schema prefix stays.
    ''' </summary>
    Public Function DB_TableName(ByVal FullTableName As String) As String
        'Some data providers such as Access use fully qualified names, certain
        'logic must be applied to extract only the table name

        Return RemoveBrackets(FullTableName)

    End Function

    ''' <summary>
    ''' Reads the Columns schema into Schema_Columns and filters it for the table, ignoring case and
    ''' also accepting "_name" on Excel. Columns are ordered by Ordinal_Position, keeping the first
    ''' name when a position repeats. Names come back in upper case through GetValidObjectName, the
    ''' same form GetFieldList produces. A failure gives an empty list with the cause in
    ''' LastException. Nothing comes back only when the connection cannot be opened.
    ''' </summary>
    Public Overridable Function GetColumnList(ByVal TableName As String) As List(Of String)

        Try
            LastException = Nothing

            TableName = RemoveBrackets(TableName)
            If Schema_Columns Is Nothing Then If Not OpenConnection() Then Return Nothing

            Try
                ' Text, CSV and DBase read the schema for this one table on every call, with the
                ' table name as the third restriction, overwriting the cache. The other providers
                ' read all columns once.
                If dbType = enumDBType.Text Or dbType = enumDBType.CSV Or dbType = enumDBType.DBase Then
                    OpenConnection()
                    Schema_Columns = dbConnection.GetSchema("Columns", {Nothing, Nothing, TableName})
                Else
                    ' For the remaining providers with a database name, the first restriction
                    ' limits the schema to that catalog.
                    If dbDatabaseName = "" OrElse dbType = enumDBType.MySQL OrElse dbType = enumDBType.Oracle Then
                        If Schema_Columns Is Nothing Then Schema_Columns = dbConnection.GetSchema("Columns")
                    Else
                        If Schema_Columns Is Nothing Then Schema_Columns = dbConnection.GetSchema("Columns", {dbDatabaseName})
                    End If
                End If
            Catch ex As Exception
                ' The outer handler just below catches this exception, so callers see an empty
                ' list and find the exception in LastException.
                Throw New ApplicationException("A severe error has occurred while accessing the database schema, indicating that the database has become corrupted. It is recommended that you either restore the database from a recent computer backup or create a new database and restore backup data from your most recent archive.")
            End Try

            Dim ColumnList As New SortedDictionary(Of Integer, String)
            For Each row As DataRow In Schema_Columns.Rows
                Dim TblName As String = CStr(row.Item("Table_Name"))
                Dim ColName As String = CStr(row.Item("Column_Name"))
                Dim OrdPos As Integer = CInt(row.Item("Ordinal_Position"))
                If TblName.Equals(TableName, StringComparison.OrdinalIgnoreCase) OrElse (dbType = enumDBType.Excel And TblName.Equals("_" & TableName, StringComparison.OrdinalIgnoreCase)) Then
                    If Not ColumnList.ContainsKey(OrdPos) Then ColumnList.Add(OrdPos, ColName.ToUpper)
                End If
            Next

            Dim ar As New List(Of String)
            For Each col As KeyValuePair(Of Integer, String) In ColumnList
                ar.Add(GetValidObjectName(col.Value))
            Next

            Return ar
        Catch ex As Exception
            LastException = ex
            Return New List(Of String)
        End Try

    End Function

    ''' <summary>
    ''' Server providers read the IndexColumns schema. The Indexes schema then adds an entry only
    ''' when nothing was found yet: the Column_Name of the first matching row, or "PRIMARYKEY" when
    ''' that column is missing or null. On the other providers the list therefore holds at most one
    ''' entry. IsTableIndexed looks only at whether the count is above 0. The connection is closed
    ''' afterwards.
    ''' </summary>
    Public Overridable Function GetIndexList(ByVal TableName As String) As List(Of String)
        'Returns a list of fields having indexes on them

        Try
            LastException = Nothing
            If Schema_IndexColumns Is Nothing OrElse Schema_Indexes Is Nothing Then If Not OpenConnection() Then Return Nothing

            Dim ar As New List(Of String)
            Select Case dbType
                Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE, enumDBType.Oracle, enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.MySQL, enumDBType.SQLite
                    If Schema_IndexColumns Is Nothing Then Schema_IndexColumns = dbConnection.GetSchema("IndexColumns")
                    For Each row As DataRow In Schema_IndexColumns.Rows
                        Dim TblName As String = CStr(row.Item("Table_Name"))
                        Dim ColName As String = CStr(row.Item("Column_Name"))
                        If TblName.Equals(TableName, StringComparison.OrdinalIgnoreCase) Then ar.Add(ColName.ToUpper)
                    Next
                Case Else
            End Select

            If dbDatabaseName <> "" Then
                If Schema_Indexes Is Nothing Then Schema_Indexes = dbConnection.GetSchema("Indexes", {dbDatabaseName})
            Else
                If Schema_Indexes Is Nothing Then Schema_Indexes = dbConnection.GetSchema("Indexes")
            End If

            For Each row As DataRow In Schema_Indexes.Rows
                Dim TblName As String = CStr(row.Item("Table_Name"))
                Dim ColName As String = "PrimaryKey"
                If Schema_Indexes.Columns.Contains("Column_Name") AndAlso Not IsDBNull(row.Item("Column_Name")) Then ColName = CStr(row.Item("Column_Name"))
                If TblName.Equals(TableName, StringComparison.OrdinalIgnoreCase) AndAlso ar.Count = 0 Then ar.Add(ColName.ToUpper)
            Next

            Return ar
        Catch ex As Exception
            LastException = ex
            Throw
        Finally
            If Not dbConnection.State = ConnectionState.Closed Then dbConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses a fixed 10-second timeout.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Overridable Function GetRecordCount(ByVal TableName As String) As Integer

        Return GetRecordCount(TableName, 10)

    End Function

    ''' <summary>
    ''' The parameter hides the CommandTimeout property, and on SQL_Server_CE it is forced to 0,
    ''' which means no limit. Returns 0 when there is no connection, the table or view is missing,
    ''' or opening fails. Returns -1 on a provider error, and otherwise the COUNT(*) result. A count
    ''' too large for Integer throws from CInt.
    ''' </summary>
    <DebuggerStepThrough()> Public Overloads Overridable Function GetRecordCount(ByVal TableName As String, ByVal CommandTimeout As Integer) As Integer
        'Returns the number of records in the table.  DO NOT USE this function
        'to test for the existence of records, instead use RecordCount > 0 so that
        'the entire record set is not accessed by the engine, which on large tables
        'would cause a great deal of CPU load

        If dbConnection Is Nothing Then Return 0
        If Not TableExists(TableName) AndAlso Not ViewExists(TableName) Then Return 0
        If Not OpenConnection() Then Return 0

        Dim cmd As Common.DbCommand = dbConnection.CreateCommand
        cmd.CommandText = String.Format("SELECT COUNT(*) FROM {0} Dta", FullTableName(TableName))
        If dbType = enumDBType.SQL_Server_CE Then CommandTimeout = 0
        cmd.CommandTimeout = CommandTimeout
        Try
            Return CInt(cmd.ExecuteScalar)
        Catch ex As Common.DbException
            Return -1
        Finally
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct non-null values of one column as strings, in the database's sort order.
    ''' WhereClause is inserted verbatim after the alias Dta, so it must include its own WHERE.
    ''' ("Stations", "Agency", "WHERE Active=1") runs "SELECT DISTINCT Agency FROM [Stations] Dta
    ''' WHERE Active=1 ORDER BY Agency" on SQL Server.
    ''' </summary>
    Public Overridable Function GetRecordList(ByVal TableName As String, ByVal ColumnName As String, Optional ByVal WhereClause As String = "") As List(Of String)

        Dim dr As Common.DbDataReader = Nothing
        LastException = Nothing
        Try
            dr = ExecuteReader("SELECT DISTINCT {0} FROM {1} Dta {2} ORDER BY {0}", ColumnName, FullTableName(TableName), WhereClause)

            Dim rl As New List(Of String)
            While dr IsNot Nothing AndAlso dr.Read
                If Not dr.IsDBNull(0) Then rl.Add(dr.GetValue(0).ToString)
            End While

            Return rl
        Catch ex As Exception
            LastException = ex
            Throw
        Finally
            If dr IsNot Nothing Then dr.Close()
            CloseConnection()
        End Try

    End Function

    ''' <summary>
    ''' The Static list lives per instance and is read from the ReservedWords schema once. It is
    ''' created before the read, so if the read fails it stays empty and later calls return the
    ''' empty list without trying again. The first call needs a connection that can be opened.
    ''' </summary>
    Public Overridable Function GetReservedWords() As List(Of String)
        'This routine returns a string list of reserved words used by
        'the database engine which are specific to each engine; when specifying
        'these words they must be bracketed as determined by the specific database syntax

        Static ReservedWords As List(Of String) = Nothing

        LastException = Nothing

        If ReservedWords Is Nothing Then
            ReservedWords = New List(Of String)
            Try
                Dim dt As DataTable = Nothing
                If Not OpenConnection() Then Return Nothing
                dt = dbConnection.GetSchema("ReservedWords")
                For Each dr As DataRow In dt.Rows
                    ReservedWords.Add(dr.Item("ReservedWord"))
                Next
            Catch ex As Exception
                LastException = ex
                Throw
            End Try
        End If

        Return ReservedWords

    End Function

    ''' <summary>
    ''' GetShortPathName fills a buffer of 259 characters. A zero return is treated as failure and
    ''' raised as IOException.
    ''' </summary>
    Public Function GetShortName(ByVal path As String) As String
        Dim sb As New System.Text.StringBuilder(259)
        Dim returnValue As Integer = GetShortPathName(path, sb, 259)
        If returnValue = 0 Then
            Throw New IO.IOException("Could not retrieve short name", returnValue)
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Database names from the DATABASES schema collection; a provider without that collection
    ''' throws. Returns an empty list when the connection cannot be opened.
    ''' </summary>
    Public Overridable Function GetDatabaseList() As List(Of String)

        Dim dtdatabases As DataTable
        Dim ar As New List(Of String)
        If OpenConnection() Then
            dtdatabases = Connection.GetSchema("DATABASES")
            For Each dr As DataRow In dtdatabases.Rows
                ar.Add(dr("Database_Name").ToString)
            Next
            dtdatabases.Dispose() : dtdatabases = Nothing
            Connection.Close()
        End If
        Return ar

    End Function

    ''' <summary>
    ''' Reads and caches the Tables schema. It keeps rows whose Table_Type is TABLE or BASE TABLE,
    ''' or on Oracle the rows whose Owner equals DatabaseName. Names are Proper-cased, which
    ''' TableExists relies on. An error gives an empty or partial list. The Finally closes the
    ''' shared connection, so calling this while a reader or transaction is using the connection
    ''' closes it under them.
    ''' </summary>
    Public Overridable Function GetTableList() As List(Of String)

        Dim ar As New List(Of String)
        LastException = Nothing
        Try
            If Schema_Tables Is Nothing Then If Not OpenConnection() Then Return ar

            ' Other providers with a database name restrict the read to that catalog and to the
            ' owner TempDBName.
            If dbDatabaseName = "" OrElse dbType = enumDBType.MySQL OrElse dbType = enumDBType.Oracle Or dbType = enumDBType.SQL_Server Then
                If Schema_Tables Is Nothing Then Schema_Tables = dbConnection.GetSchema("Tables")
            Else
                If Schema_Tables Is Nothing Then Schema_Tables = dbConnection.GetSchema("Tables", {dbDatabaseName, TempDBName})
            End If
            For Each row As DataRow In Schema_Tables.Rows
                Dim TblName As String = CStr(row.Item("Table_Name"))
                Dim validtable As Boolean
                Select Case DatabaseType
                    Case enumDBType.Oracle
                        validtable = DatabaseName.Equals(row.Item("Owner").ToString, StringComparison.OrdinalIgnoreCase)
                    Case Else
                        Dim TblType As String = CStr(row.Item("Table_Type"))
                        validtable = TblType.Equals("TABLE", StringComparison.OrdinalIgnoreCase) Or TblType.Equals("BASE TABLE", StringComparison.OrdinalIgnoreCase)
                End Select
                If validtable Then ar.Add(Proper(TblName))

            Next

            Return ar
        Catch ex As Exception
            LastException = ex
            Return ar
        Finally
            If dbConnection IsNot Nothing Then dbConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' The steps run in a fixed order. Brackets are removed, and a blank name becomes NewTable. The
    ''' provider's forbidden characters become "_", the length is cut, an "A" may be prefixed, and
    ''' reserved words are quoted last. On SQL Server, "2nd Sample-Data" becomes "A2nd_Sample_Data".
    ''' On DBase, "Station Results" becomes "Station_Re".
    ''' </summary>
    Public Function GetValidObjectName(ByVal ObjectName As String) As String
        'Provides a filtered table or database object name based on
        'provider restrictions.  This function also checks for SQL reserved
        'word usage as required by some providers.

        Dim NameCheck As String = "", MaxTblLength As Integer = 0, FirstCharMustBeNumeric As Boolean = False, FirstCharMustBeAZ As Boolean = False

        ObjectName = RemoveBrackets(ObjectName)

        Select Case dbType
            Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                NameCheck = "`~!%^&*()-=+[{]}\|;:'"",<.>/? "
                MaxTblLength = 31
                FirstCharMustBeNumeric = False
                FirstCharMustBeAZ = False
            Case enumDBType.SQLite
                NameCheck = "`~!%^&*()-=+[{]}\|;:'"",<.>/? "
                MaxTblLength = 128
                FirstCharMustBeNumeric = False
                FirstCharMustBeAZ = False
            Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE
                NameCheck = "`~!%^&*()-=+[{]}\|;:'"",<.>/? "
                MaxTblLength = 128
                FirstCharMustBeNumeric = False
                FirstCharMustBeAZ = False
            Case enumDBType.Oracle
                NameCheck = "`~!@#$%^&*()-=+[{]}\|;:'"",<.>/? "
                MaxTblLength = 30
                FirstCharMustBeNumeric = False
                FirstCharMustBeAZ = False
            Case enumDBType.MySQL
                NameCheck = "`~!%^&*()-=+[{]}\|;:'"",<.>/? "
                MaxTblLength = 64
                FirstCharMustBeNumeric = True
                FirstCharMustBeAZ = False
            Case enumDBType.Access, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                NameCheck = "`|#*.!"
                MaxTblLength = 64
                FirstCharMustBeNumeric = True
                FirstCharMustBeAZ = True
            Case enumDBType.DBase
                NameCheck = "`|#*.! "
                MaxTblLength = 10
                FirstCharMustBeNumeric = True
                FirstCharMustBeAZ = True
            Case enumDBType.Paradox
                NameCheck = "`|#*.!)("
                MaxTblLength = 25
                FirstCharMustBeNumeric = True
                FirstCharMustBeAZ = True
        End Select

        ObjectName = ObjectName.Trim
        If ObjectName = "" Then ObjectName = "NewTable"

        For Each c As Char In NameCheck.ToCharArray
            ObjectName = ObjectName.Replace(CStr(c), "_")
        Next
        ObjectName = ObjectName.Substring(0, Math.Min(ObjectName.Length, MaxTblLength))

        ' Where FirstCharMustBeNumeric is set, MySQL prefixes only a name made entirely of digits
        ' ("123" gives "A123"), and the file providers and Paradox add nothing. The other
        ' providers prefix any name that does not start with a letter A to Z.
        If FirstCharMustBeNumeric Then
            If Not FirstCharMustBeAZ AndAlso IsNumeric(ObjectName) Then ObjectName = "A" & ObjectName
        Else
            Dim firstchar = ObjectName.Substring(0, 1).ToUpper
            If firstchar.ToUpper < "A" Or firstchar.ToUpper > "Z" Then ObjectName = "A" & ObjectName
        End If

        ' The reserved word list comes from the database, so the first call needs a working
        ' connection. A quoted name keeps its quotes in the result.
        If GetReservedWords().Contains(ObjectName.ToUpper) Then
            Select Case DatabaseType
                Case enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.Oracle
                    ObjectName = """" & ObjectName & """"
                Case enumDBType.MySQL
                    ObjectName = "`" & ObjectName & "`"
                Case Else
                    ObjectName = "[" & ObjectName & "]"
            End Select
        End If

        Return ObjectName

    End Function

    Public Function GetValidTableName(ByVal TableName As String) As String
        'This routine receives the name of a table entered by the user and
        'transforms it to reconcile invalid characters, and to truncate the
        'length according to the limits of the particular data provider
        'by calling GetValidObjectName()
        'Note that TempDB is a special case employed by WRDB to store temporary
        'tables in SQL Server; if this name is given it is retained as is

        If TableName.StartsWith(TempDBName, StringComparison.OrdinalIgnoreCase) Then Return TableName
        ' Apostrophes are stripped after GetValidObjectName, so reserved-word quoting, which never
        ' uses apostrophes, is kept.
        Return GetValidObjectName(TableName).Replace("'", "")

    End Function

    ''' <summary>
    ''' Returns the database's view names, Proper-cased and cached in Schema_Views. Providers
    ''' without views get an empty list, and Nothing comes back when the connection cannot be
    ''' opened. The name column is View_Name on Oracle and Firebird and Table_Name elsewhere. The
    ''' connection is closed afterwards.
    ''' </summary>
    Public Overridable Function GetViewList() As List(Of String)

        Try
            LastException = Nothing
            If Not OpenConnection() Then Return Nothing
            If dbType = enumDBType.SQL_Server_CE Or dbType = enumDBType.Excel Or dbType = enumDBType.CSV Or dbType = enumDBType.DBase Or dbType = enumDBType.Paradox Or dbType = enumDBType.Text Then Return New List(Of String)

            If dbDatabaseName = "" OrElse dbType = enumDBType.MySQL OrElse dbType = enumDBType.Oracle Then
                If Schema_Views Is Nothing Then Schema_Views = dbConnection.GetSchema("Views")
            Else
                If Schema_Views Is Nothing Then Schema_Views = dbConnection.GetSchema("Views", {dbDatabaseName})
            End If

            Dim NameColumn As String = ""
            Select Case dbType
                Case enumDBType.Oracle, enumDBType.Firebird, enumDBType.Firebird_Embedded
                    NameColumn = "View_Name"
                Case Else
                    NameColumn = "Table_Name"
            End Select
            Dim ar As New List(Of String)
            For Each row As DataRow In Schema_Views.Rows
                Dim ViewName As String = CStr(row.Item(NameColumn))
                ar.Add(Proper(ViewName))
            Next

            Return ar
        Catch ex As Exception
            LastException = ex
            Throw
        Finally
            If Not dbConnection.State = ConnectionState.Closed Then dbConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Tables first, then views, in one list.
    ''' </summary>
    Public Function GetTableViewList() As List(Of String)

        Dim ar As List(Of String) = GetTableList()
        If ar Is Nothing Then Return Nothing
        ar.AddRange(GetViewList)
        Return ar

    End Function

    ''' <summary>
    ''' Reads the layout ExportTable writes. Before handling any row it prepares or clears the
    ''' target table, maps file, table and template columns onto each other, and starts one
    ''' transaction for the whole file. Failed lines are skipped and the rest are committed at the
    ''' end. Setting Cancelled rolls back all uncommitted lines and returns False. The validated
    ''' table name comes back through the ByRef argument.
    ''' </summary>
    Public Overridable Function ImportTable(ByRef TableName As String, ByVal ImportFileName As String, ByVal dtTemplate As DataTable, Optional ByVal Append_Update As Boolean = False, Optional ByVal AppendOnly As Boolean = False) As Boolean
        'Imports data from a tab delimited text file using prepared insert
        'and update commands; the first line holds the field names, empty
        'strings become null values if not required, and lines that cannot
        'be imported are written to an error report

        Dim reader As IO.StreamReader = Nothing
        Dim writer As IO.StreamWriter = Nothing
        Dim tran As Common.DbTransaction = Nothing
        Dim tfp As FileIO.TextFieldParser = Nothing
        Try
            Cancelled = False
            If Not My.Computer.FileSystem.FileExists(ImportFileName) Then Return False
            reader = New IO.StreamReader(ImportFileName)
            ' Only the header is read here. When nothing follows it and the table exists, the
            ' table is left as it is, data included, and True is returned.
            reader.ReadLine()
            If reader.EndOfStream And TableExists(TableName) Then
                reader.Close()
                Return True
            End If
            reader.Close()

            reader = New IO.StreamReader(ImportFileName)
            tfp = New FileIO.TextFieldParser(reader)
            tfp.TextFieldType = FileIO.FieldType.Delimited
            tfp.Delimiters = New String() {vbTab}
            ' Lines starting with # or ; are skipped as comments. Fields are trimmed and may be
            ' enclosed in quotes.
            tfp.CommentTokens = New String() {"#", ";"}
            tfp.TrimWhiteSpace = True
            tfp.HasFieldsEnclosedInQuotes = True

            If tfp.EndOfData Then
                Return True
            End If

            Dim FieldNameList As New List(Of String)
            FieldNameList.AddRange(tfp.ReadFields)
            For item As Integer = 0 To FieldNameList.Count - 1
                FieldNameList(item) = FieldNameList(item).ToUpper
            Next

            ' Progress is reported as bytes read against the file length, so it follows the
            ' reader's buffered position rather than exact lines.
            Dim flength As Long = reader.BaseStream.Length
            Dim anyerrorposted As Boolean = False
            If Not My.Computer.FileSystem.DirectoryExists(TempPath) Then My.Computer.FileSystem.CreateDirectory(TempPath)
            ' The report is named after the table and overwritten on each import. Its header
            ' repeats the file's columns between a line number and the error message.
            Dim rptErrorFileName As String = String.Format("{0}\{1}_Errors.txt", TempPath, TableName)
            writer = New IO.StreamWriter(rptErrorFileName, False)
            writer.Write("Line Number" & vbTab)
            For Each ColName As String In FieldNameList
                writer.Write(ColName & vbTab)
            Next
            writer.WriteLine("Error Message")

            ' The name may change here, and the caller's variable receives the new form.
            TableName = GetValidTableName(TableName)
            If TableName = "" Then Return False
            ' Replace mode creates a missing table or deletes every row of an existing one.
            ' Append/update mode only creates a missing table.
            If Not Append_Update Then
                If Not TableExists(TableName) Then
                    If Not CreateTable(TableName, dtTemplate) Then Return False
                Else
                    RaiseProgress(0, 100, String.Format("Clearing data from {0}...", TableName))
                    ExecuteNonQuery("DELETE FROM {0}", FullTableName(TableName))
                End If
            Else
                If Not TableExists(TableName) Then If Not CreateTable(TableName, dtTemplate) Then Return False
            End If

            Dim TableIndexed As Boolean = IsTableIndexed(TableName)

            Dim RecordCount As Integer = 1
            RaiseProgress(0, 100, String.Format("Importing data into {0}...", TableName))

            Dim ImportFields As List(Of String) = GetColumnList(TableName)
            ' In append/update mode, RECID values continue from the table's current maximum plus
            ' one; otherwise numbering starts at 1. The counter goes up once per file line, failed
            ' lines included.
            Dim RecId As Integer = 1 : If Append_Update And ImportFields.Contains("RECID") Then RecId = TestNull(ExecuteScalar("SELECT MAX(RecID) FROM {0}", FullTableName(TableName)), 0) + 1

            'Get the table fields for the insertsql and updatesql commands
            Dim TableFields As New List(Of String)
            Dim PrimaryFields As New List(Of String)
            ' TableFields follows dtTemplate.Columns by index, with names in the
            ' GetValidObjectName form used for matching. PrimaryFields holds the plain upper-case
            ' key names.
            For idx As Int16 = 0 To dtTemplate.Columns.Count - 1
                Dim DC As DataColumn = dtTemplate.Columns(idx)
                With DC
                    TableFields.Add(GetValidObjectName(.ColumnName.ToUpper))
                    If IsPrimaryKey(dtTemplate, idx) Then
                        PrimaryFields.Add(.ColumnName.ToUpper)
                    End If
                End With
            Next

            Dim ObjectTypePos As Integer = -1
            Dim ObjectValuePos As Integer = -1
            ' These template positions are later used as indexes into insertcmd.Parameters, which
            ' follow the table's column order. The two orders must agree for the blob columns to
            ' be filled.
            For Each strval As String In TableFields
                If String.Equals(strval, "Object_Type", StringComparison.OrdinalIgnoreCase) Then ObjectTypePos = TableFields.IndexOf(strval)
                If String.Equals(strval, "Object_Value", StringComparison.OrdinalIgnoreCase) Then ObjectValuePos = TableFields.IndexOf(strval)
            Next

            ' For each file column: its template index (-1 when the template lacks the column),
            ' whether it is a key column, and its .NET type.
            Dim FieldTemplateIndex(FieldNameList.Count - 1) As Integer

            Dim ismandatory(FieldNameList.Count - 1) As Boolean
            Dim fieldtypes(FieldNameList.Count - 1) As Type
            For i As Integer = 0 To FieldTemplateIndex.Length - 1
                FieldTemplateIndex(i) = TableFields.IndexOf(GetValidObjectName(FieldNameList(i)))
                If FieldTemplateIndex(i) <> -1 Then
                    ismandatory(i) = IsPrimaryKey(dtTemplate, FieldTemplateIndex(i))
                    fieldtypes(i) = dtTemplate.Columns(FieldTemplateIndex(i)).DataType
                End If
            Next

            ' For each table column: its template index. A table column missing from the template
            ' stops the import before anything is written.
            Dim ColumnTemplateIndex(ImportFields.Count - 1) As Integer
            Dim ColumnIsMandatory(ImportFields.Count - 1) As Boolean
            For i As Integer = 0 To ColumnTemplateIndex.Length - 1
                ColumnTemplateIndex(i) = TableFields.IndexOf(GetValidObjectName(ImportFields(i)))
                If ColumnTemplateIndex(i) = -1 Then
                    'Table field is not present in the template table
                    Throw New ApplicationException(String.Format("An invalid field name ({0}) was found in the import file ({1}); import operation was aborted.", ImportFields(i), TableName))
                End If
            Next

            ' For each file column: the parameter index it fills. RECID in the file is always
            ' ignored so that the counter supplies it. File columns the table lacks get -1 and are
            ' skipped.
            Dim FieldColumnIndex(FieldNameList.Count - 1) As Integer
            For i As Integer = 0 To FieldColumnIndex.Length - 1
                If FieldNameList(i) = "RECID" Then FieldColumnIndex(i) = -1 Else FieldColumnIndex(i) = ImportFields.IndexOf(GetValidObjectName(FieldNameList(i)))
            Next

            If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()
            ' One transaction covers the whole import, except on Oracle, where it is renewed every
            ' 5000 lines below.
            tran = dbConnection.BeginTransaction
            Dim insertcmd As Common.DbCommand = dbConnection.CreateCommand
            Dim updatecmd As Common.DbCommand = dbConnection.CreateCommand
            Dim checkcmd As Common.DbCommand = dbConnection.CreateCommand

            Dim InsertSQL As String = String.Format("INSERT INTO {0} ({1}) VALUES (", FullTableName(TableName), ArrayToCSV(ImportFields.ToArray))
            Dim UpdateSQL As String = String.Format("UPDATE {0} SET ", FullTableName(TableName))
            Dim CheckSQL As String = String.Format("SELECT COUNT(*) FROM {0} ", FullTableName(TableName))
            Dim WhereClause As String = ""
            Dim WhereParameters As New List(Of Common.DbParameter)
            Dim CheckParameters As New List(Of Common.DbParameter)

            For dtIdx As Integer = 0 To ImportFields.Count - 1
                Dim dc As DataColumn = dtTemplate.Columns(ColumnTemplateIndex(dtIdx))
                ' One upper-case parameter per table column is added to both commands, so insert
                ' and update parameters share an index with ImportFields. On the file providers
                ' every placeholder is "?", and values bind in this order.
                Dim parm As String = ParameterName(dc.ColumnName).ToUpper
                insertcmd.Parameters.Add(Parameter(insertcmd, parm, dc.DataType, dc.MaxLength))
                updatecmd.Parameters.Add(Parameter(updatecmd, parm, dc.DataType, dc.MaxLength))
                InsertSQL = InsertSQL & IIf(dtIdx = 0, "", ", ") & parm
                UpdateSQL = UpdateSQL & IIf(dtIdx = 0, "", ", ") & dc.ColumnName & "=" & parm
                ' A WHERE term is built for every key column that the file supplies. On SQL Server
                ' the update reads "UPDATE [T] SET Station_ID=@STATION_ID, ... WHERE Station_ID =
                ' @STATION_ID". The "_Key" parameters are appended after all SET parameters, so
                ' positional providers see them in WHERE order.
                If FieldNameList.Contains(ImportFields(dtIdx)) AndAlso PrimaryFields.Contains(ImportFields(dtIdx)) Then
                    WhereClause = WhereClause & IIf(WhereClause = "", " WHERE ", " AND ") & dc.ColumnName & " = " & parm
                    WhereParameters.Add(Parameter(updatecmd, parm & "_Key", dc.DataType, dc.MaxLength))
                    CheckParameters.Add(Parameter(checkcmd, parm, dc.DataType, dc.MaxLength))
                End If
                dc = Nothing
            Next
            For Each p As Common.DbParameter In WhereParameters
                updatecmd.Parameters.Add(p)
            Next
            For Each p As Common.DbParameter In CheckParameters
                checkcmd.Parameters.Add(p)
            Next
            InsertSQL = InsertSQL & ")"
            UpdateSQL = UpdateSQL & WhereClause
            CheckSQL = CheckSQL & WhereClause

            ' Each command is prepared once and reused for every line with fresh values.
            With insertcmd
                .Transaction = tran
                .Connection = dbConnection
                .CommandText = InsertSQL
                .Prepare()
            End With

            With updatecmd
                .Transaction = tran
                .Connection = dbConnection
                .CommandText = UpdateSQL
                .Prepare()
            End With

            With checkcmd
                .Transaction = tran
                .Connection = dbConnection
                .CommandText = CheckSQL
                .Prepare()
            End With

            Dim fileposition As Long = reader.BaseStream.Position
            Dim st As Date = Now
            Do
                ' RecordCount starts at 1 and is raised before each data line, so the first data
                ' line counts as 2, its line number in the file after the header. The error report
                ' uses this number, and blobs are looked up with RecordCount - 2, the zero-based
                ' row number ExportTable used.
                RecordCount += 1
                If tfp.EndOfData Then Exit Do

                'Get default values
                fileposition = reader.BaseStream.Position

                Dim fieldindex As Integer = 0
                ' Every parameter is first reset to the template column's default, or DBNull, with
                ' RECID getting the counter. Values from the previous line therefore never carry
                ' over into columns this file leaves out. Size is the column's MaxLength, with -1
                ' becoming 0.
                For dtIdx As Integer = 0 To ImportFields.Count - 1
                    Dim dc As DataColumn = dtTemplate.Columns(ColumnTemplateIndex(dtIdx))
                    If dc.ColumnName.ToUpper = "RECID" Then
                        insertcmd.Parameters(fieldindex).Value = RecId
                    Else
                        insertcmd.Parameters(fieldindex).Value = IIf(ColumnIsMandatory(dtIdx), "", TestNull(dc.DefaultValue, DBNull.Value))
                    End If
                    insertcmd.Parameters(fieldindex).Size = Math.Max(dc.MaxLength, 0)
                    updatecmd.Parameters(fieldindex).Value = insertcmd.Parameters(fieldindex).Value
                    updatecmd.Parameters(fieldindex).Size = Math.Max(dc.MaxLength, 0)
                    fieldindex = fieldindex + 1
                    dc = Nothing
                Next

                Try
                    'Put the data in the destination fields with correct type

                    Dim vals() As String = tfp.ReadFields()
                    WhereParameters.Clear() : CheckParameters.Clear()
                    Dim FilledInWhereClause As Boolean = False
                    Dim dtDateTime As Date = Nothing
                    For dtIdx As Integer = 0 To vals.Length - 1
                        If FieldColumnIndex(dtIdx) <> -1 Then
                            ' An empty value in a non-key column, or "<NULL>" in any case, becomes
                            ' DBNull. Empty key values go on to the type conversions.
                            If (vals(dtIdx) = "" AndAlso Not ismandatory(dtIdx)) OrElse String.Equals(vals(dtIdx).ToUpper, "<NULL>", StringComparison.OrdinalIgnoreCase) Then
                                insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = DBNull.Value
                            Else
                                If fieldtypes(dtIdx) Is GetType(Date) Then
                                    Dim dval As Date = Nothing
                                    ' Dates are parsed with the invariant culture. Text that does
                                    ' not parse becomes DBNull without an error line.
                                    If Date.TryParse(vals(dtIdx), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dval) Then
                                        insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = dval
                                    Else
                                        insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = DBNull.Value
                                    End If
                                Else
                                    If fieldtypes(dtIdx) Is GetType(Boolean) Then
                                        ' A value starting with T, or "1", means True; one
                                        ' starting with F, or "0", means False. Anything else is
                                        ' also False, so "yes" is stored as False.
                                        If vals(dtIdx).StartsWith("T", StringComparison.OrdinalIgnoreCase) Or vals(dtIdx) = "1" Then
                                            vals(dtIdx) = "True"
                                        Else
                                            If vals(dtIdx).StartsWith("F", StringComparison.OrdinalIgnoreCase) Or vals(dtIdx) = "0" Then
                                                vals(dtIdx) = "False"
                                            Else
                                                vals(dtIdx) = "False" 'SQL server does not take empty or <NULL> so set it to false
                                            End If
                                        End If
                                        insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = TestNull(CBool(vals(dtIdx)), DBNull.Value)
                                    Else
                                        If fieldtypes(dtIdx) Is GetType(Integer) Then
                                            ' Integer, Double and Single values are parsed with
                                            ' the invariant culture. Text that cannot be parsed
                                            ' throws, and the Catch below logs the line and moves
                                            ' on.
                                            insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = TestNull(Integer.Parse(vals(dtIdx), System.Globalization.CultureInfo.InvariantCulture), DBNull.Value)
                                        Else
                                            If fieldtypes(dtIdx) Is GetType(Double) Then
                                                insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = TestNull([Double].Parse(vals(dtIdx), System.Globalization.CultureInfo.InvariantCulture), DBNull.Value)
                                            Else
                                                If fieldtypes(dtIdx) Is GetType(Single) Then
                                                    insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = TestNull([Single].Parse(vals(dtIdx), System.Globalization.CultureInfo.InvariantCulture), DBNull.Value)
                                                Else
                                                    If fieldtypes(dtIdx) Is GetType(String) Then
                                                        ' Apostrophes become backticks, and the text is cut
                                                        ' to the parameter Size when it has one. With Size
                                                        ' 10, "O'Neil station" is stored as "O`Neil sta".
                                                        vals(dtIdx) = vals(dtIdx).Replace("'", "`")
                                                        insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = TestNull(Left(vals(dtIdx), If(insertcmd.Parameters(FieldColumnIndex(dtIdx)).Size > 0, insertcmd.Parameters(FieldColumnIndex(dtIdx)).Size, vals(dtIdx).Length)), "")
                                                    Else
                                                        insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value = TestNull(vals(dtIdx), DBNull.Value)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' The update parameter mirrors the insert value, and key columns are
                            ' gathered for the existence check.
                            updatecmd.Parameters(FieldColumnIndex(dtIdx)).Value = insertcmd.Parameters(FieldColumnIndex(dtIdx)).Value
                            If ismandatory(dtIdx) Then
                                WhereParameters.Add(updatecmd.Parameters(FieldColumnIndex(dtIdx)))
                                CheckParameters.Add(updatecmd.Parameters(FieldColumnIndex(dtIdx)))
                                FilledInWhereClause = True
                            End If
                        End If
                    Next

                    ' When both Object_Type and Object_Value exist, the bytes come from the side
                    ' file ExportTable wrote. Its name is built from the import file, the
                    ' zero-based row number and the object type. When no data is loaded, both
                    ' columns are set to DBNull.
                    If ObjectTypePos <> -1 And ObjectValuePos <> -1 Then

                        Dim obtype As String = CStr(TestNull(insertcmd.Parameters(ObjectTypePos).Value, ""))
                        Dim datatype As clsBlob.enumObjectType = clsBlob.ObjectType(obtype)
                        Dim datasize As Integer = 0
                        Dim fname As String = String.Format("{0}\{1}{2}.{3}", IO.Path.GetDirectoryName(ImportFileName), IO.Path.GetFileNameWithoutExtension(ImportFileName), RecordCount - 2, obtype)
                        Dim blob As Byte() = clsBlob.LoadBlob(datatype, fname, dtDateTime, datasize)
                        If blob IsNot Nothing Then
                            insertcmd.Parameters(ObjectTypePos).Value = clsBlob.ObjectName(datatype)
                            insertcmd.Parameters(ObjectValuePos).Value = blob
                        Else
                            insertcmd.Parameters(ObjectTypePos).Value = DBNull.Value
                            insertcmd.Parameters(ObjectValuePos).Value = DBNull.Value
                        End If

                    End If

                    ' A plain insert is used unless append/update mode is on, the table has an
                    ' index and the file supplies key columns. In that case COUNT(*) on the key
                    ' decides. With AppendOnly only missing rows are inserted; otherwise existing
                    ' rows are updated and missing ones inserted.
                    If Append_Update Then
                        If TableIndexed Then
                            If CheckParameters.Count > 0 Then
                                If FilledInWhereClause Then
                                    For c As Integer = 0 To CheckParameters.Count - 1
                                        checkcmd.Parameters(c).Value = CheckParameters(c).Value
                                    Next
                                    Dim rows As Integer = checkcmd.ExecuteScalar
                                    If AppendOnly Then
                                        If rows = 0 Then insertcmd.ExecuteNonQuery()
                                    Else
                                        Dim s As String = updatecmd.CommandText
                                        If rows = 0 Then
                                            insertcmd.ExecuteNonQuery()
                                        Else
                                            updatecmd.ExecuteNonQuery()
                                        End If
                                        Try
                                            updatecmd.CommandText = s
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    insertcmd.ExecuteNonQuery()
                                End If
                            Else
                                insertcmd.ExecuteNonQuery()
                            End If
                        Else
                            insertcmd.ExecuteNonQuery()
                        End If
                    Else
                        insertcmd.ExecuteNonQuery()
                    End If

                    ' On Oracle the work is committed every 5000 lines and a new transaction is
                    ' started. A later cancel or failed commit then reverts only the lines since
                    ' the last batch.
                    If DatabaseType = enumDBType.Oracle AndAlso RecordCount Mod 5000 = 0 Then
                        tran.Commit()
                        tran = dbConnection.BeginTransaction
                    End If

                Catch ex As FileIO.MalformedLineException
                    ' The raw text of the malformed line goes into the report. The "\t" markers
                    ' become tabs after formatting, so the report stays tab-delimited.
                    LastException = ex
                    anyerrorposted = True
                    writer.WriteLine(String.Format("{0}\t{1}\t{2}", RecordCount, tfp.ErrorLine, ex.Message).Replace("\t", vbTab))

                Catch ex As Exception
                    LastException = ex
                    anyerrorposted = True
                    writer.WriteLine(String.Format("{0}\t{1}\t{2}", RecordCount, "Unexpected error", ex.Message).Replace("\t", vbTab))

                Finally
                    Dim et As Date = Now
                    Dim ds As TimeSpan = et.Subtract(st)

                    ' Progress is raised at most every half second.
                    If ds.TotalSeconds > 0.5 Then
                        RaiseProgress(fileposition, flength, String.Format("Importing line {0:N0} into {1}", RecordCount, TableName))
                        st = Now
                    End If
                End Try

                ' Cancel rolls back everything not yet committed, closes the files and the
                ' connection, and returns False.
                If Cancelled Then
                    reader.Close() : reader.Dispose()
                    writer.Close() : writer.Dispose()
                    tran.Rollback() : tran.Dispose() : tran = Nothing
                    dbConnection.Close()

                    Return False
                End If

                RecId = RecId + 1
            Loop Until tfp.EndOfData
            writer.Close()
            Try
                ' A failed commit is rolled back and rethrown, so none of the uncommitted lines
                ' stay.
                tran.Commit()
            Catch ex As Exception
                tran.Rollback()
                Throw
            End Try

            tran.Dispose() : tran = Nothing

            reader.Close()
            reader.Dispose()
            dbConnection.Close()
            ' Imported rows get their CREATE_UPDATE stamp after the commit, outside the
            ' transaction.
            UpdateRecordTimeStamp(TableName)

            RaiseEvent Progress(Me, 100, 100, "")
            ' The report opens in the program associated with its file type, only when some line
            ' failed.
            If anyerrorposted Then Process.Start(rptErrorFileName)

            Return True

        Catch ex As Exception
            Throw
        Finally
            ' The Finally repeats the cleanup for early returns and exceptions; an uncommitted
            ' transaction is disposed here.
            If tran IsNot Nothing Then tran.Dispose() : tran = Nothing
            If reader IsNot Nothing Then reader.Close() : reader.Dispose()
            If writer IsNot Nothing Then writer.Close() : writer.Dispose()
            dbConnection.Close()
            RaiseEvent Progress(Me, 100, 100, "")
        End Try

    End Function

    ''' <summary>
    ''' A column number beyond the last column gives False; negative numbers are not screened.
    ''' </summary>
    Public Function IsPrimaryKey(ByVal dt As DataTable, ByVal columnNum As Integer) As Boolean

        If columnNum <= dt.Columns.Count - 1 Then Return IsPrimaryKey(dt, dt.Columns(columnNum))
        Return False

    End Function

    ''' <summary>
    ''' Membership is tested by reference against dt.PrimaryKey, so the column must belong to dt.
    ''' </summary>
    Public Function IsPrimaryKey(ByVal dt As DataTable, ByVal column As DataColumn) As Boolean

        Return (Array.IndexOf(dt.PrimaryKey, column) <> -1)

    End Function

    ''' <summary>
    ''' Returns True when the connection is already open or opens now. Returns False, with the cause
    ''' in LastException, when opening fails or an Oracle connection has no schema name. It waits
    ''' while the connection is still connecting. dbConnection must already exist.
    ''' </summary>
    Public Overridable Function OpenConnection() As Boolean

        LastException = Nothing
        While dbConnection.State = ConnectionState.Connecting : Thread.Sleep(500) : End While

        If dbConnection.State <> ConnectionState.Open Then

            If dbType = enumDBType.Oracle And String.IsNullOrEmpty(DatabaseName.Trim) Then
                LastException = New DbSqlException("Unable to connect to Oracle database on server because a schema name has not been specified.")
                Return False
            End If

            Try
                dbConnection.Open()
                Return True

            Catch ex As Exception
                With dbConnection
                    ' The message names the server, database and state the connection reported.
                    LastException = New DbSqlException("Unable to open connection to database; this may be due to an outage on the database server, entry of an invalid password, or if using a file-based database, the database file being opened by another user (or yourself)." & vbCrLf & vbCrLf &
                                                       String.Format("Server: {0}, Database: {1}, State: {2}", .DataSource, .Database, .State), ex)
                    Return False
                End With
            End Try

        End If

        Return True

    End Function

    ''' <summary>
    ''' Does nothing when there is no connection or it is already closed.
    ''' </summary>
    Public Sub CloseConnection()

        If dbConnection IsNot Nothing AndAlso Not dbConnection.State = ConnectionState.Closed Then dbConnection.Close()

    End Sub

    Public Overridable Function ParameterName(ByVal ColumnName As String) As String

        Select Case dbType
            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                Return "?"
            Case enumDBType.Oracle
                Return ":" & ColumnName
            Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE, enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.SQLite
                Return "@" & ColumnName
            Case enumDBType.MySQL
                Return "?" & ColumnName
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Quotes each part of a comma list or dotted name in the provider's style, after removing
    ''' existing quotes. "Station_ID,Result" becomes "[Station_ID],[Result]" on SQL Server, and
    ''' Oracle also upper-cases, so "wq.results" becomes "WQ"."RESULTS". A comma list is not also
    ''' split on dots, and a space after a comma stays inside the brackets. Text starting with "("
    ''' passes unchanged.
    ''' </summary>
    Public Function AddBrackets(ByVal fieldlist As String) As String

        If fieldlist.StartsWith("(") Then Return fieldlist

        Dim fieldnames As String() = If(fieldlist.Contains(","), fieldlist.Split(","c), fieldlist.Split("."c))
        Dim s As String = ""
        For idx As Integer = 0 To fieldnames.Length - 1
            If idx > 0 Then s = s & IIf(fieldlist.Contains(","), ",", ".")
            fieldnames(idx) = RemoveBrackets(fieldnames(idx))
            Select Case DatabaseType
                Case enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.Oracle
                    s = s & """" & fieldnames(idx).ToUpper & """"
                Case enumDBType.MySQL
                    s = s & "`" & fieldnames(idx) & "`"
                Case Else
                    s = s & "[" & fieldnames(idx) & "]"
            End Select
        Next
        Return s

    End Function

    ''' <summary>
    ''' Removes only the current provider's quote characters: double quotes on Firebird and Oracle,
    ''' backticks on MySQL, and square brackets otherwise. Nothing and "" come back unchanged.
    ''' </summary>
    Public Function RemoveBrackets(ByVal s As String) As String

        If String.IsNullOrEmpty(s) Then Return s
        Select Case DatabaseType
            Case enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.Oracle
                Return s.Replace("""", "")
            Case enumDBType.MySQL
                Return s.Replace("`", "")
            Case Else
                Return s.Replace("[", "").Replace("]", "")
        End Select

    End Function

    ''' <summary>
    ''' Firebird and MySQL return the number 0, which the String return type turns into the text
    ''' "0".
    ''' </summary>
    Public Function RecordID() As String
        'Returns the function needed to recordnumber records, based on
        'the data provider type

        Select Case dbType
            Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE
                Return "ROW_NUMBER() OVER (ORDER BY (SELECT 0))"
            Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                Return 0
            Case enumDBType.MySQL
                Return 0
            Case enumDBType.Oracle
                Return "ROWNUM"
            Case Else
                Throw New ApplicationException("Invalid provider type passed to RecordID routine.")
        End Select

    End Function

    ''' <summary>
    ''' Returns False when NewName already exists or OldName does not. Firebird copies the rows into
    ''' a new table built from dtTemplate and drops the old one. SQL Server calls sp_RENAME with the
    ''' names in single quotes. Access copies with SELECT INTO and drops the old table, and the rest
    ''' use ALTER TABLE ... RENAME TO. The schema caches are cleared on every path.
    ''' </summary>
    Public Overridable Function RenameTable(ByVal OldName As String, ByVal NewName As String, Optional ByVal dtTemplate As DataTable = Nothing) As Boolean
        'Renames a database table pointed at by OldName to NewName

        Try
            If TableExists(NewName) Or Not TableExists(OldName) Then Return False

            Select Case DatabaseType
                Case enumDBType.Firebird, enumDBType.Firebird_Embedded
                    If dtTemplate Is Nothing Then Throw New Exception("The data table template must be passed to Firebird's RenameTable function.")
                    If Not CreateTable(NewName, dtTemplate) Then Return False
                    If Not AppendTable(NewName, OldName) Then Return False
                    DropTable(OldName)
                    Return True
                Case enumDBType.SQL_Server, enumDBType.SQL_Server_CE
                    Return Not (ExecuteNonQuery("sp_RENAME '{0}','{1}'", OldName, NewName) = -2)
                Case enumDBType.Access
                    If ExecuteNonQuery("SELECT * INTO {0} FROM {1}", AddBrackets(NewName), AddBrackets(OldName)) <> -2 Then
                        DropTable(OldName)
                        Return True
                    Else
                        Return False
                    End If
                Case Else
                    Return Not (ExecuteNonQuery("ALTER TABLE {0} RENAME TO {1}", OldName, NewName) = -2)
            End Select
        Catch ex As Exception
            LastException = ex
            Throw
        Finally
            Schema_Tables = Nothing
            Schema_Columns = Nothing
            Schema_Indexes = Nothing
            Schema_IndexColumns = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces TableName with the contents of dt. The table is dropped, recreated from dt's
    ''' columns and filled with one literal INSERT per row inside a transaction. Strings are quoted
    ''' with doubled apostrophes, so a null string becomes ''. Dates go through DateTime, booleans
    ''' become 1 or 0, nulls and NaN become NULL, and other values use invariant formatting. An
    ''' insert affecting no rows, a cancel or an exception leaves the table created but empty.
    ''' </summary>
    Public Function SaveTable(ByVal TableName As String, ByVal dt As DataTable) As Boolean

        Dim tran As Common.DbTransaction = Nothing
        Dim cmd As Common.DbCommand = Nothing
        Try
            Cancelled = False
            DropTable(TableName)
            If Not CreateTable(TableName, dt) Then Return False
            ' Opened after CreateTable, whose commands close the connection when they finish.
            Connection.Open()
            tran = Connection.BeginTransaction
            cmd = Connection.CreateCommand
            cmd.Transaction = tran : cmd.Connection = Connection
            For idx As Integer = 0 To dt.Rows.Count - 1
                Dim sqlstring As New Text.StringBuilder(String.Format("INSERT INTO {0} VALUES (", FullTableName(TableName)))
                For Each dc As DataColumn In dt.Columns
                    With dc
                        If Not sqlstring.ToString.EndsWith("(") Then sqlstring.Append(",")
                        If .DataType Is GetType(String) Then
                            sqlstring.Append(String.Format("'{0}'", dt.Rows(idx).Item(dc).ToString.Replace("'", "''")))
                        Else
                            If .DataType Is GetType(Date) Then
                                If dt.Rows(idx).IsNull(dc) Then
                                    sqlstring.Append("NULL")
                                Else
                                    sqlstring.Append(DateTime(dt.Rows(idx).Item(dc)))
                                End If
                            Else
                                If .DataType Is GetType(Boolean) Then
                                    If dt.Rows(idx).IsNull(dc) Then
                                        sqlstring.Append("NULL")
                                    Else
                                        sqlstring.Append(String.Format("{0}", IIf(CBool(dt.Rows(idx).Item(dc)), 1, 0)))
                                    End If
                                Else
                                    If dt.Rows(idx).IsNull(dc) OrElse Single.IsNaN(dt.Rows(idx).Item(dc)) OrElse Double.IsNaN(dt.Rows(idx).Item(dc)) Then
                                        sqlstring.Append("NULL")
                                    Else
                                        sqlstring.Append(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}", dt.Rows(idx).Item(dc)))
                                    End If
                                End If
                            End If
                        End If
                    End With
                Next
                sqlstring.Append(")")
                cmd.CommandText = sqlstring.ToString
                If cmd.ExecuteNonQuery = 0 Then Return False
                If Cancelled Then
                    tran.Rollback() : tran.Dispose() : tran = Nothing

                    Return False
                End If
                RaiseEvent Progress(Me, idx, dt.Rows.Count - 1, "Saving " & TableName)
            Next
            tran.Commit() : tran.Dispose() : tran = Nothing

            Return True
        Catch ex As Exception
            LastException = ex
            Throw
        Finally
            'Rows are kept only when all of them went in
            If tran IsNot Nothing Then tran.Rollback() : tran.Dispose()
            If cmd IsNot Nothing Then cmd.Dispose()
            CloseConnection()
        End Try

    End Function

    Private Function SinglesToBytes(ByVal ar As Single()) As Byte()
        'Converts a single array to a byte array (4 bytes per single value)

        Dim b(ar.Length * 4 - 1) As Byte
        Buffer.BlockCopy(ar, 0, b, 0, b.Length)
        Return b

    End Function

    Private Function StringToBytes(ByVal s As String) As Byte()
        'Converts a delimited string to a byte array (4 bytes per single value)

        Dim ar() As String = s.Split(";"c)
        Dim sng(ar.Length - 1) As Single
        For idx As Integer = 0 To sng.Length - 1
            sng(idx) = MyNumber(ar(idx))
        Next
        Dim b(ar.Length * 4 - 1) As Byte
        Buffer.BlockCopy(sng, 0, b, 0, b.Length)
        Return b

    End Function

    Public Overridable Function TableExists(ByVal TblName As String) As Boolean

        Return (TblName.StartsWith("(") OrElse GetTableList.Contains(Proper(TableName(TblName))))

    End Function

    Public Function TableExists(ByVal TableNames() As String) As Boolean

        Dim ar As List(Of String) = GetTableList()
        For Each tbl As String In TableNames
            If Not ar.Contains(Proper(TableName(tbl))) Then Return False
        Next
        Return True

    End Function

    Public Overridable Function ViewExists(ByVal ViewName As String) As Boolean

        If ViewName.ToLower.Contains(".dbo.") Then Return True
        If Not SupportsViews() Then Return False
        Return GetViewList.Contains(Proper(TableName(ViewName)))

    End Function

    Public Overridable Function ViewExists(ByVal ViewNames() As String) As Boolean

        If Not SupportsViews() Then Return False
        Dim ar As List(Of String) = GetViewList()
        For Each vw As String In ViewNames
            If Not ar.Contains(Proper(TableName(vw))) Then Return False
        Next
        Return True

    End Function

    Public Function TableViewExists(ByVal TableViewName As String) As Boolean

        Return (TableExists(TableViewName) Or ViewExists(TableViewName))

    End Function

    Public Function TableViewExists(ByVal TableViewNames() As String) As Boolean
        'Returns true only if all elements in the array exist

        If Not SupportsViews() Then Return TableExists(TableViewNames)
        Dim ar As List(Of String) = GetTableList()
        ar.AddRange(GetViewList)
        For Each tbl As String In TableViewNames
            If Not ar.Contains(Proper(RemoveBrackets(tbl))) Then Return False
        Next
        Return True

    End Function

    Public Function IsTableIndexed(ByVal TableName As String) As Boolean

        Return (GetIndexList(TableName).Count > 0)

    End Function

    Public Overloads Function IsPrimaryKeyRequired() As Boolean
        'Different database systems require a primary key when creating a table or
        'not; note that this refers to the engines capabilities not indexing which
        'is almost always supported

        Select Case dbType
            Case enumDBType.Paradox, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                Return True
            Case Else
                Return False
        End Select

    End Function

    Public Overridable Function TestConnection() As Boolean

        Try
            Select Case dbType
                Case enumDBType.Access, enumDBType.SQL_Server, enumDBType.SQL_Server_CE, enumDBType.Oracle, enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.MySQL, enumDBType.SQLite, enumDBType.DBase, enumDBType.Excel
            End Select

            Select Case dbType

                Case enumDBType.Access, enumDBType.SQL_Server_CE, enumDBType.Firebird_Embedded, enumDBType.SQLite, enumDBType.Excel
                    If Not (My.Computer.FileSystem.FileExists(dbDataSource)) Then Return False
                    If dbConnection IsNot Nothing Then dbConnection.Close()
                    CreateConnection()
                    Try
                        dbConnection.Open()

                        Return True
                    Catch ex As Exception
                        LastException = ex
                        Throw New DbSqlException("Although the database file exists, WRDB was unable to open the connection. This may be due to an invalid password being used, or the database may be corrupted.", ex)
                    Finally
                        dbConnection.Close()
                    End Try
                Case enumDBType.Paradox, enumDBType.DBase, enumDBType.Text, enumDBType.CSV
                    Return My.Computer.FileSystem.DirectoryExists(dbDataSource)
                Case enumDBType.SQL_Server, enumDBType.Oracle, enumDBType.Firebird, enumDBType.MySQL
                    If dbConnection IsNot Nothing Then dbConnection.Close()
                    CreateConnection()
                    Try
                        Return OpenConnection()
                    Catch ex As Exception
                        LastException = ex
                        If dbType = enumDBType.Firebird Then
                            Throw New DbSqlException("Unable to connect to Firebird database on server. Note that you must create the database file on the root directory of the server using a database administrator tool like IBExpert. Thus, this database must be stored on the server as " & DatabaseName.Replace("\", "\\"), ex)
                        Else
                            If dbType = enumDBType.Oracle Then
                                Throw New DbSqlException("Unable to connect to Oracle database on server. Note that you must also install Oracle Database Access Components (ODAC) libraries available from www.Oracle.com (search for 'download ODAC').", ex)
                            Else
                                Return False
                            End If
                        End If
                    Finally
                        CloseConnection()
                    End Try
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            LastException = ex
            Throw ex
        End Try

    End Function

    Public Function TestConnectionQuick(ByVal TimeOut As Integer) As Boolean

        Dim sw As New Stopwatch, result As Boolean = False
        Dim thrd As New Thread(New ThreadStart(Sub()
                                                   Try
                                                       sw.Start()
                                                       result = TestConnection()
                                                   Catch ex As Exception
                                                   End Try
                                               End Sub))
        thrd.IsBackground = True
        thrd.Start()
        While sw.ElapsedMilliseconds < TimeOut * 1000
            If thrd.Join(1) Then Exit While
        End While
        Return result

    End Function

    Public Function UCase() As String

        Select Case DatabaseType
            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                Return "UCASE"
            Case Else
                Return "UPPER"
        End Select

    End Function

    Public Function CaseSQL(ParamArray whenthenclauses As String()) As String

        Dim IsSwitch As Boolean = False
        Select Case DatabaseType
            Case enumDBType.Paradox, enumDBType.Access, enumDBType.DBase, enumDBType.Excel, enumDBType.Text, enumDBType.CSV
                IsSwitch = True
        End Select

        Dim s As String = ""
        For idx As Integer = 0 To whenthenclauses.Length - 2 Step 2
            If IsSwitch Then
                If idx = 0 Then s = "SWITCH ( " Else s = s & ", "
                s = s & whenthenclauses(idx) & ", " & whenthenclauses(idx + 1)
            Else
                If idx = 0 Then s = "CASE"
                s = s & " WHEN " & whenthenclauses(idx) & " THEN " & whenthenclauses(idx + 1)
            End If
        Next
        If whenthenclauses.Length Mod 2 <> 0 Then
            If IsSwitch Then
                s = s & ", True, " & whenthenclauses(whenthenclauses.Length - 1)
            Else
                s = s & " ELSE " & whenthenclauses(whenthenclauses.Length - 1)
            End If
        End If
        If IsSwitch Then
            s = s & " )"
        Else
            s = s & " " & "END"
        End If
        Return s

    End Function

    Private Sub bwAddTable_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwAddTable.DoWork
        'Populates a data set table with the contents of the SQL string in the
        'background worker thread

        Try
            IsQueryBusy = True

            Dim singleparam As Collection = CType(e.Argument, Collection)

            If bwAddTable.CancellationPending Then
                e.Cancel = True
            End If
            bwAddTableDataAdapter = AddTable(singleparam(1), singleparam(2), singleparam(3))
            e.Result = bwAddTableDataAdapter

        Catch ex As Exception
            LastException = ex
            Throw New DbSqlException("Unable to add table.", ex)
        Finally
            'Cleared here, as RunWorkerCompleted may wait for the thread that waits in AddTableAsync
            IsQueryBusy = False
        End Try

    End Sub

    Private Sub bwAddTable_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bwAddTable.RunWorkerCompleted
        IsQueryBusy = False

    End Sub

    Private Sub bwExecuteNonQuery_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwExecuteNonQuery.DoWork

        QuerySQL = CStr(e.Argument)
        IsQueryBusy = True
        e.Result = ExecuteNonQuery(QuerySQL)

    End Sub

    Private Sub bwExecuteNonQuery_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bwExecuteNonQuery.RunWorkerCompleted

        RaiseEvent Progress(Me, 100, 100, "")

        If e.Result = -2 Then Throw New DbSqlException("Unable to execute SQL string.", QuerySQL, e.Error)

        IsQueryBusy = False
        bwExecuteNonQuery.Dispose()
        bwExecuteNonQuery = Nothing

    End Sub

    Private Sub bwExecuteScalar_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwExecuteScalar.DoWork

        QuerySQL = CStr(e.Argument)
        IsQueryBusy = True
        e.Result = ExecuteScalar(QuerySQL)

    End Sub

    Private Sub bwExecuteScalar_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bwExecuteScalar.RunWorkerCompleted

        RaiseEvent Progress(Me, 100, 100, "")
        IsQueryBusy = False

    End Sub

    Private WithEvents dt As DataTable

    Private Sub dt_RowChanged(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles dt.RowChanged

        If dbCancelled AndAlso dbType <> enumDBType.Firebird AndAlso dbType <> enumDBType.Firebird_Embedded Then db_da.SelectCommand.Cancel()

    End Sub

    Private db_da As Common.DbDataAdapter = Nothing

    Public Sub Cancel()

        dbCancelled = True

    End Sub

    Public Sub CloneSelf(ByRef DB As clsDB)

        With DB
            .CommandTimeout = dbTimeout
            .DatabaseName = dbDatabaseName
            .DatabaseType = dbType
            .DataSource = dbDataSource
            .Password = dbPassword
            .UserName = dbUserName
            .CommandTimeout = dbTimeout

            .CreateConnection()
        End With

    End Sub

    Public Sub CreateIndex(ByVal TableName As String, ByVal ColumnName As String, Optional ByVal dtWorkTemplate As DataTable = Nothing)

        If Not TableExists(TableName) Then Exit Sub

        ExecuteNonQuery("CREATE INDEX {0}_{1} ON {2}({1})", TableName, ColumnName, FullTableName(TableName))
        Schema_IndexColumns = Nothing
        Schema_Indexes = Nothing

    End Sub

    Public Sub DropIndex(ByVal TableName As String, ByVal ColumnName As String, Optional ByVal dtTempTemplate As DataTable = Nothing)

        If Not TableExists(TableName) Then Exit Sub

        If Not IsTableIndexed(TableName) Then Exit Sub
        Select Case DatabaseType
            Case enumDBType.Firebird, enumDBType.Firebird_Embedded, enumDBType.SQLite
                ExecuteNonQuery("DROP INDEX {0}_{1}", TableName, ColumnName)
            Case Else
                ExecuteNonQuery("DROP INDEX {0}_{1} ON {2}", TableName, ColumnName, FullTableName(TableName))
        End Select
        Schema_Indexes = Nothing
        Schema_IndexColumns = Nothing

    End Sub

    <DebuggerStepThrough()> Public Function HasTablePermissions() As Boolean

        Select Case dbType
            Case enumDBType.SQL_Server, enumDBType.Oracle, enumDBType.Firebird, enumDBType.MySQL
                If Not TestConnectionQuick(5) Then Return False
                Try
                    If TableExists("WRDBTestTable") Then ExecuteNonQuery("DROP TABLE {0}", "WRDBTestTable")
                    ExecuteNonQuery("CREATE TABLE {0} (TestCol VARCHAR(255))", "WRDBTestTable")
                    Select Case DatabaseType
                        Case enumDBType.SQL_Server
                            ExecuteNonQuery("sp_RENAME '{0}','{0}2'", "WRDBTestTable")
                        Case enumDBType.Firebird
                            'Firebird cannot rename a table (RenameTable copies it instead), so creating and dropping it is the test
                        Case Else
                            ExecuteNonQuery("ALTER TABLE {0} RENAME TO {0}2", "WRDBTestTable")
                    End Select
                    Return True
                Catch ex As Exception
                    Return False
                Finally
                    Try
                        Schema_Tables = Nothing
                        If TableExists("WRDBTestTable") Then DropTable("WRDBTestTable")
                        If TableExists("WRDBTestTable2") Then DropTable("WRDBTestTable2")
                    Catch ex As Exception
                    End Try
                End Try
            Case Else
                Return True
        End Select

    End Function

    <DebuggerStepThrough()> Public Function HasViewPermissions() As Boolean

        Select Case dbType
            Case enumDBType.SQL_Server, enumDBType.Oracle, enumDBType.Firebird, enumDBType.MySQL
                If Not TestConnectionQuick(5) Then Return False
                Try
                    If ViewExists("WRDBTestView") Then ExecuteNonQuery("DROP VIEW {0}", "WRDBTestView")
                    Dim ar As List(Of String) = GetTableList()
                    If ar.Count = 0 Then Return False
                    Dim tbl As String = ar(0)
                    ExecuteNonQuery("CREATE VIEW {0} AS SELECT * FROM {1}", "WRDBTestView", tbl)
                    ExecuteNonQuery("DROP VIEW {0}", "WRDBTestView")
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            Case Else
                Return True
        End Select

    End Function

    Public Function SupportsViews() As Boolean

        Select Case DatabaseType
            Case enumDBType.Paradox, enumDBType.SQL_Server_CE, enumDBType.Excel, enumDBType.CSV, enumDBType.DBase, enumDBType.Text
                Return False
            Case Else
                Return True
        End Select

    End Function

    Public Function SupportsSubqueries() As Boolean

        Return True

    End Function

    <DebuggerStepThrough()> Public Sub DropTable(ByVal TableName As String)

        DropView(TableName)
        If TableExists(TableName) Then
            ExecuteNonQuery("DROP TABLE {0}", FullTableName(TableName))
            Schema_Tables = Nothing

            Schema_Columns = Nothing
            Schema_Indexes = Nothing
            Schema_IndexColumns = Nothing
        End If

    End Sub

    Public Sub DropView(ByVal ViewName As String)

        If ViewExists(ViewName) Then
            Try
                ExecuteNonQuery("DROP VIEW {0}", ViewName)
                Schema_Views = Nothing

                Schema_Columns = Nothing
                Schema_Indexes = Nothing
                Schema_IndexColumns = Nothing
            Catch ex As Exception
                LastException = ex
            End Try
        End If

    End Sub

    Public Sub RaiseProgress(ByVal Value As Long, ByVal MaxValue As Long, Optional ByVal ProgressText As String = "")

        RaiseEvent Progress(Me, Value, MaxValue, ProgressText)

    End Sub

    Public Overridable Sub RepairDatabase(Optional ByVal Interactive As Boolean = False)
        'This function is to be implemented on a data provider basis, but
        'is very rarely employed

        Throw New DbSqlException("This data provider does not include a means to perform database compaction or repair. This function is provided by the database administrator using separate tools.")

    End Sub

    Public Property Cancelled() As Boolean
        Get
            Return dbCancelled
        End Get
        Set(ByVal Value As Boolean)
            dbCancelled = Value
        End Set
    End Property

    Public Property CommandTimeout() As Integer
        Get
            If dbType = enumDBType.SQL_Server_CE Then Return 0
            Return dbTimeout
        End Get
        Set(ByVal Value As Integer)
            dbTimeout = Value
        End Set
    End Property

    Public WriteOnly Property CommandTimeoutOverride() As Integer
        Set(ByVal Value As Integer)
            dbTimeoutOverride = Value
        End Set
    End Property

    Public Property Connection() As Common.DbConnection
        Get
            Return dbConnection
        End Get
        Set(ByVal Value As Common.DbConnection)
            dbConnection = Value
        End Set
    End Property

    Public Property DatabaseName() As String
        Get
            Select Case dbType
                Case enumDBType.SQL_Server, enumDBType.Oracle, enumDBType.Firebird, enumDBType.MySQL
                    Return dbDatabaseName
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal Value As String)
            dbDatabaseName = Value
        End Set
    End Property

    Public Overridable Property DatabaseType() As enumDBType
        Get
            Return dbType
        End Get
        Set(ByVal Value As enumDBType)
            dbType = Value
        End Set
    End Property

    Public Property DataSource() As String
        Get
            Return dbDataSource
        End Get
        Set(ByVal Value As String)
            dbDataSource = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return dbPassword
        End Get
        Set(ByVal Value As String)
            dbPassword = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return dbUserName
        End Get
        Set(ByVal Value As String)
            dbUserName = Value
        End Set
    End Property

    Public Function Proper(ByVal s As String) As String

        Dim ar() As Char = s.ToLower.ToCharArray
        For idx As Integer = 0 To ar.Length - 1
            If idx = 0 OrElse " |\;_(".Contains(CStr(ar(idx - 1))) Then
                ar(idx) = Char.ToUpper(ar(idx))
            End If
        Next
        Return New String(ar)

    End Function

    Public Function MyNumber(ByVal Number As String) As Double

        Return Double.Parse(Number, System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Overloads Function ArrayToCSV(ByVal ar() As String, Optional ByVal AddTextDelimiters As Boolean = False) As String

        Dim s As String = ""
        Dim d As String = IIf(AddTextDelimiters, "'", "")
        For Each itm As String In ar
            s = s & IIf(s = "", "", ",") & d & itm.Trim & d
        Next
        Return s

    End Function

    Public Overloads Function ArrayToCSV(ByVal List As List(Of String), Optional ByVal AddTextDelimiters As Boolean = False) As String

        Return ArrayToCSV(List.ToArray, AddTextDelimiters)

    End Function

    Public Function ExecuteSQL(SQLType As enumSQLType, ProgressText As String, SQLString As String, ParamArray Args As Object()) As Object
        'This function executes a scalar, reader, or non-query command in a separate
        'thread while progress events are raised, so that the caller is kept informed
        'during long running commands

        'Note that SQL Server CE cannot make reentrant calls, so its commands
        'are executed in the current thread

        If DatabaseType = enumDBType.SQL_Server_CE Then
            Select Case SQLType
                Case enumSQLType.Scalar
                    Return ExecuteScalar(SQLString, Args)
                Case enumSQLType.Reader
                    Return ExecuteReader(SQLString, Args)
                Case enumSQLType.NonQuery
                    Return ExecuteNonQuery(SQLString, Args)
                Case Else
            End Select
            Exit Function
        End If

        Dim result As Object = Nothing
        Dim thrdException As Exception = Nothing

        Dim sw As New Stopwatch : sw.Start()
        Dim thrd As New Threading.Thread(New Threading.ThreadStart(Sub()
                                                                       Try
                                                                           Select Case SQLType
                                                                               Case enumSQLType.Scalar
                                                                                   result = ExecuteScalar(SQLString, Args)
                                                                               Case enumSQLType.Reader
                                                                                   result = ExecuteReader(SQLString, Args)
                                                                               Case enumSQLType.NonQuery
                                                                                   result = ExecuteNonQuery(SQLString, Args)
                                                                           End Select
                                                                       Catch ex As Exception
                                                                           thrdException = ex
                                                                       End Try
                                                                   End Sub))
        thrd.IsBackground = True
        thrd.Start()
        RaiseProgress(0, 10, ProgressText)
        Do While CommandTimeout = 0 OrElse sw.Elapsed.TotalSeconds < CommandTimeout
            If thrd.Join(1) Then Exit Do
            RaiseProgress(-1, 10, ProgressText)
            If Cancelled Then thrd.Abort() : Exit Do
        Loop
        sw.Stop()
        RaiseProgress(10, 10, ProgressText)

        'An error in the thread is raised here, in the caller's thread
        If thrdException IsNot Nothing Then Throw thrdException
        Return result

    End Function

End Class
