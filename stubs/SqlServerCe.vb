' Stand-in for System.Data.SqlServerCe (SQL Server Compact), which no package registry serves and
' whose engine is Windows-only native code. It holds the types that clsDBSQLServerCE uses: a
' database file is created and opened, commands create parameters, and running SQL throws.
Imports System.Data.Common
Imports System.IO

Namespace System.Data.SqlServerCe

    Public Class SqlCeException
        Inherits DbException

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class SqlCeInvalidDatabaseFormatException
        Inherits SqlCeException

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Friend Module SqlCeStandIn
        Friend Function NoEngine() As SqlCeException
            Return New SqlCeException("The SQL Server Compact engine is not part of this stand-in: database files are created and opened, but no SQL runs.")
        End Function
    End Module

    Public Class SqlCeConnectionStringBuilder
        Inherits DbConnectionStringBuilder

        Public Sub New()
        End Sub

        Public Sub New(ByVal ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Public Property DataSource As String
            Get
                Return If(ContainsKey("Data Source"), CStr(Me("Data Source")), "")
            End Get
            Set(value As String)
                Me("Data Source") = value
            End Set
        End Property

        Public Property Password As String
            Get
                Return If(ContainsKey("Password"), CStr(Me("Password")), "")
            End Get
            Set(value As String)
                Me("Password") = value
            End Set
        End Property
    End Class

    Public Class SqlCeEngine
        Implements IDisposable

        Private ReadOnly FileName As String

        Public Sub New(ByVal ConnectionString As String)
            FileName = New SqlCeConnectionStringBuilder(ConnectionString).DataSource
        End Sub

        ''' <summary>
        ''' Writes an empty file rather than a database, unlike SQL Server Compact, which builds a
        ''' real database file here.
        ''' </summary>
        Public Sub CreateDatabase()
            If File.Exists(FileName) Then Throw New SqlCeException(String.Format("The database file already exists. [ Data Source = {0} ]", FileName))
            File.WriteAllBytes(FileName, New Byte() {})
        End Sub

        ''' <summary>
        ''' Files made by this stand-in are always in the current format.
        ''' </summary>
        Public Sub Upgrade()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlCeConnection
        Inherits DbConnection

        Private Builder As New SqlCeConnectionStringBuilder
        Private ConnectionState As ConnectionState = ConnectionState.Closed

        Public Sub New(ByVal ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return Builder.ConnectionString
            End Get
            Set(value As String)
                Builder = New SqlCeConnectionStringBuilder(value)
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Builder.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "stand-in"
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return ConnectionState
            End Get
        End Property

        ''' <summary>
        ''' Only checks that the file exists; the engine also checks the file's format and throws
        ''' SqlCeInvalidDatabaseFormatException for a file it cannot read.
        ''' </summary>
        Public Overrides Sub Open()
            If Not File.Exists(DataSource) Then Throw New SqlCeException(String.Format("The database file cannot be found. Check the path to the database. [ Data Source = {0} ]", DataSource))
            ConnectionState = ConnectionState.Open
        End Sub

        Public Overrides Sub Close()
            ConnectionState = ConnectionState.Closed
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw NoEngine()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Throw NoEngine()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCeCommand("", Me)
        End Function
    End Class

    Public Class SqlCeCommand
        Inherits DbCommand

        Public Sub New(ByVal CommandText As String, ByVal Connection As SqlCeConnection)
            Me.CommandText = CommandText
            DbConnection = Connection
        End Sub

        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction

        ''' <summary>
        ''' Reading Parameters throws in this stub, so no parameter can be added to a command, while
        ''' the library gives a parameter collection.
        ''' </summary>
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Throw NoEngine()
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqlCeParameter
        End Function

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
            Throw NoEngine()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Throw NoEngine()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Throw NoEngine()
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Throw NoEngine()
        End Function
    End Class

    Public Class SqlCeParameter
        Inherits DbParameter

        Public Property SqlDbType As SqlDbType = SqlDbType.NVarChar
        Public Overrides Property DbType As DbType = DbType.String
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property Value As Object

        Public Overrides Sub ResetDbType()
            DbType = DbType.String
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Inherits DbDataAdapter

        Public Sub New(ByVal SelectCommandText As String, ByVal Connection As SqlCeConnection)
            SelectCommand = New SqlCeCommand(SelectCommandText, Connection)
        End Sub
    End Class

    Public Class SqlCeCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New(ByVal Adapter As SqlCeDataAdapter)
            DataAdapter = Adapter
        End Sub

        Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal row As DataRow, ByVal statementType As StatementType, ByVal whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(ByVal parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(ByVal parameterName As String) As String
            Return "@" & parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(ByVal parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function

        Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
        End Sub
    End Class

End Namespace
