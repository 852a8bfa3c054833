' Implements clsDB for SQL Server Compact. CreateConnection builds Connection from DataSource and
' Password, opens it once to check or upgrade the file, and leaves it closed. DataAdapter and
' Parameter return Nothing until Connection is set. CommandBuilder expects an adapter of this
' provider, such as the one DataAdapter returns.
Imports System.Data.Common
Imports System.Data.SqlServerCe

Public Class clsDBSQLServerCE
    Inherits clsDB

    Public Overrides Function Clone() As clsDB
        ' Building the clone as clsDBSQLServerCE keeps these overrides on the copy, which is then
        ' passed to CloneSelf.
        Dim cToClone As clsDB = New clsDBSQLServerCE
        CloneSelf(cToClone)
        Return cToClone
    End Function

    Public Overrides Function CommandBuilder(da As System.Data.Common.DbDataAdapter) As System.Data.Common.DbCommandBuilder
        ' The CType throws InvalidCastException if da came from another provider.
        Return New SqlCeCommandBuilder(CType(da, SqlCeDataAdapter))
    End Function

    Public Overrides Function DataAdapter(ByVal SqlString As String) As System.Data.Common.DbDataAdapter
        If Me.Connection Is Nothing Then Return Nothing
        Return New SqlCeDataAdapter(SqlString, CType(Me.Connection, SqlCeConnection))
    End Function

    Public Overrides Function Parameter(ByRef Command As System.Data.Common.DbCommand,
                                        ByVal ParameterName As String, ByVal DataType As Type,
                                        Optional ByVal Size As Short = 0) As System.Data.Common.DbParameter

        If Me.Connection Is Nothing Then Return Nothing

        ' Only these six CLR types map; any other type throws, including Byte(), which
        ' NewParameter in modDB accepts.
        Dim dbtType As System.Data.SqlDbType
        If DataType Is GetType(String) Then
            dbtType = SqlDbType.NVarChar
        ElseIf DataType Is GetType(Date) Then
            dbtType = SqlDbType.DateTime
        ElseIf DataType Is GetType(Double) Then
            dbtType = SqlDbType.Float
        ElseIf DataType Is GetType(Integer) Then
            dbtType = SqlDbType.Int
        ElseIf DataType Is GetType(Boolean) Then
            dbtType = SqlDbType.Bit
        ElseIf DataType Is GetType(Short) Then
            dbtType = SqlDbType.SmallInt
        Else
            Throw New ApplicationException("Invalid type passed to Parameter")
        End If
        ' Casting to SqlCeParameter assumes Command is a SQL CE command. The parameter is only
        ' created here, and the caller must add it to the command.
        Parameter = Command.CreateParameter
        With CType(Parameter, SqlCeParameter)
            .ParameterName = ParameterName
            .SqlDbType = dbtType
            ' The default Size of 0 leaves the provider's size, and the value starts as DBNull, so
            ' an unset parameter sends NULL.
            If Size > 0 Then .Size = Size
            .Value = System.DBNull.Value
        End With

    End Function

    Public Overrides Sub CreateConnection()
        Try
            Dim sb As New SqlCeConnectionStringBuilder
            sb.DataSource = Me.DataSource
            sb.Password = Me.Password
            ' The size setting is appended after the builder's output. It raises the engine's
            ' database size limit, in megabytes.
            Me.Connection = New SqlCeConnection(sb.ConnectionString & ";Max Database Size = 4000")
            Try
                Me.Connection.Open()
            Catch ex As SqlCeInvalidDatabaseFormatException
                ' An old-format file is upgraded in place, without the size setting. The
                ' connection is not reopened afterwards.
                Dim compact As New SqlCeEngine(sb.ConnectionString)
                compact.Upgrade()
                compact.Dispose()
            Catch ex2 As SqlCeException
                ' A missing file exits quietly, so CreateDatabase can still run. The Finally block
                ' still closes the connection, and any other CE error is rethrown.
                If ex2.Message.Contains("cannot be found") Then Exit Sub
                Throw
            Finally
                Me.Connection.Close()
            End Try
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The file created is DataSource; DatabaseName only appears in the error message. The function
    ''' returns True or throws, never False.
    ''' </summary>
    Public Overrides Function CreateDatabase(ByRef DatabaseName As String) As Boolean
        Dim cs As New SqlCeConnectionStringBuilder
        cs.DataSource = Me.DataSource
        cs.Password = Me.Password
        Try
            Using en As New SqlCeEngine(cs.ConnectionString)
                en.CreateDatabase()
            End Using
            Return True
        Catch ex As Exception
            Throw New ApplicationException("Unable to create SQL Server CE database: " & DatabaseName, ex)
        End Try
    End Function
End Class
