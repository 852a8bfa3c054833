Imports System.Data.Common
Imports System.Data.OleDb

''' <summary>
''' What the Jet / ACE OLE DB providers (Access, Excel, dBase, Paradox, Text and CSV) share. Each
''' of them gives its own connection string; DataSource is the database or workbook file, or the
''' folder holding the dBase, Paradox, text or CSV files.
''' </summary>
Public MustInherit Class clsDBOleDb
    Inherits clsDB

    Protected Const JetProvider As String = "Microsoft.Jet.OLEDB.4.0"
    Protected Const ACEProvider As String = "Microsoft.ACE.OLEDB.12.0"

    Public Overrides Function CommandBuilder(ByVal da As DbDataAdapter) As DbCommandBuilder
        Return New OleDbCommandBuilder(CType(da, OleDbDataAdapter))
    End Function

    Public Overrides Function DataAdapter(ByVal SqlString As String) As DbDataAdapter
        If Connection Is Nothing Then Return Nothing
        Return New OleDbDataAdapter(SqlString, CType(Connection, OleDbConnection))
    End Function

    Public Overrides Function Parameter(ByRef Command As DbCommand, ByVal ParameterName As String, ByVal DataType As Type, Optional ByVal Size As Short = 0) As DbParameter
        If Connection Is Nothing Then Return Nothing
        Dim Param As DbParameter = NewParameter(Command, ParameterName, DataType, Size)
        ' The engine takes dates as OLE dates; DBTimeStamp would carry fractions it refuses.
        If DataType Is GetType(Date) Then CType(Param, OleDbParameter).OleDbType = OleDbType.Date
        Return Param
    End Function

    Protected Sub CreateOleDbConnection(ByVal Provider As String, ByVal ExtendedProperties As String)
        Dim CSB As New OleDbConnectionStringBuilder
        CSB.Provider = Provider
        CSB.DataSource = DataSource
        If ExtendedProperties <> "" Then CSB("Extended Properties") = ExtendedProperties
        If Password <> "" Then CSB("Jet OLEDB:Database Password") = Password
        Connection = New OleDbConnection(CSB.ConnectionString)
    End Sub
End Class
