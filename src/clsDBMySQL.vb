Imports System.Data.Common
Imports MySql.Data.MySqlClient

''' <summary>
''' MySQL provider. DataSource is the server and DatabaseName the database on it.
''' </summary>
Public Class clsDBMySQL
    Inherits clsDB

    ''' <summary>
    ''' Builds a new MySQL provider and lets CloneSelf fill it from this one, so the copy keeps its
    ''' concrete type while callers see only clsDB.
    ''' </summary>
    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBMySQL
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    ''' <summary>
    ''' The cast throws InvalidCastException unless da is a MySqlDataAdapter, so the adapter should
    ''' come from DataAdapter on a MySQL provider.
    ''' </summary>
    Public Overrides Function CommandBuilder(ByVal da As DbDataAdapter) As DbCommandBuilder
        Return New MySqlCommandBuilder(CType(da, MySqlDataAdapter))
    End Function

    Public Overrides Function DataAdapter(ByVal SqlString As String) As DbDataAdapter
        ' Gives Nothing until CreateConnection has set Connection.
        If Connection Is Nothing Then Return Nothing
        Return New MySqlDataAdapter(SqlString, CType(Connection, MySqlConnection))
    End Function

    Public Overrides Function Parameter(ByRef Command As DbCommand, ByVal ParameterName As String, ByVal DataType As Type, Optional ByVal Size As Short = 0) As DbParameter
        If Connection Is Nothing Then Return Nothing
        Return NewParameter(Command, ParameterName, DataType, Size)
    End Function

    Public Overrides Sub CreateConnection()
        Dim CSB As New MySqlConnectionStringBuilder
        CSB.Server = DataSource
        CSB.Database = DatabaseName
        CSB.UserID = UserName
        CSB.Password = Password
        ' CUInt throws OverflowException for a negative CommandTimeout, because the builder takes
        ' an unsigned count of seconds.
        CSB.DefaultCommandTimeout = CUInt(CommandTimeout)
        Connection = New MySqlConnection(CSB.ConnectionString)
    End Sub
End Class
