Imports System.Data.Common
Imports System.Data.OracleClient

''' <summary>
''' Oracle provider. DataSource is the server's service name and DatabaseName the schema.
''' </summary>
Public Class clsDBOracle
    Inherits clsDB

    ''' <summary>
    ''' A new Oracle provider is filled by CloneSelf from this one, which keeps the concrete type
    ''' behind the clsDB result.
    ''' </summary>
    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBOracle
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    Public Overrides Function CommandBuilder(ByVal da As DbDataAdapter) As DbCommandBuilder
        ' Throws InvalidCastException unless da is an OracleDataAdapter, such as one made by
        ' DataAdapter here.
        Return New OracleCommandBuilder(CType(da, OracleDataAdapter))
    End Function

    Public Overrides Function DataAdapter(ByVal SqlString As String) As DbDataAdapter
        If Connection Is Nothing Then Return Nothing
        Return New OracleDataAdapter(SqlString, CType(Connection, OracleConnection))
    End Function

    Public Overrides Function Parameter(ByRef Command As DbCommand, ByVal ParameterName As String, ByVal DataType As Type, Optional ByVal Size As Short = 0) As DbParameter
        ' Gives Nothing when no connection has been created; otherwise NewParameter builds the
        ' parameter, with no Oracle-specific change of type.
        If Connection Is Nothing Then Return Nothing
        Return NewParameter(Command, ParameterName, DataType, Size)
    End Function

    ''' <summary>
    ''' Only the service name, user and password go into the connection string; the connection is
    ''' created here but not opened.
    ''' </summary>
    Public Overrides Sub CreateConnection()
        Dim CSB As New OracleConnectionStringBuilder
        CSB.DataSource = DataSource
        CSB.UserID = UserName
        CSB.Password = Password
        Connection = New OracleConnection(CSB.ConnectionString)
    End Sub
End Class
