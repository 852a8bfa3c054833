Imports System.Data.Common
Imports Mono.Data.Sqlite

''' <summary>
''' SQLite provider. DataSource is the database file.
''' </summary>
Public Class clsDBSQLite
    Inherits clsDB

    ''' <summary>
    ''' CloneSelf fills a new SQLite provider from this one.
    ''' </summary>
    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBSQLite
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    Public Overrides Function CommandBuilder(ByVal da As DbDataAdapter) As DbCommandBuilder
        ' The cast needs a SqliteDataAdapter, so pass adapters made by DataAdapter on this
        ' provider.
        Return New SqliteCommandBuilder(CType(da, SqliteDataAdapter))
    End Function

    Public Overrides Function DataAdapter(ByVal SqlString As String) As DbDataAdapter
        ' Gives Nothing until CreateConnection has set Connection.
        If Connection Is Nothing Then Return Nothing
        Return New SqliteDataAdapter(SqlString, CType(Connection, SqliteConnection))
    End Function

    Public Overrides Function Parameter(ByRef Command As DbCommand, ByVal ParameterName As String, ByVal DataType As Type, Optional ByVal Size As Short = 0) As DbParameter
        ' Gives Nothing without a connection; otherwise NewParameter builds the parameter.
        If Connection Is Nothing Then Return Nothing
        Return NewParameter(Command, ParameterName, DataType, Size)
    End Function

    ''' <summary>
    ''' Only the file path goes into the connection string, so the user name, password and command
    ''' timeout are not used for SQLite.
    ''' </summary>
    Public Overrides Sub CreateConnection()
        Dim CSB As New SqliteConnectionStringBuilder
        CSB.DataSource = DataSource
        Connection = New SqliteConnection(CSB.ConnectionString)
    End Sub
End Class
