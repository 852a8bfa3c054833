''' <summary>
''' Holds shared helpers for the database classes: a Win32 short-path import, null and empty
''' normalisation, provider-neutral parameter creation, comma joining, SQL line-breaking for
''' display, and culture-based date formats. The functions keep no shared state. TempPath is
''' computed once, when the module is first used.
''' </summary>
Module modDB
    Friend Const REGAPP As String = "WRDB"

    ''' <summary>
    ''' The Win32 call writes into shortname, up to maxlen characters, and returns the length; it
    ''' returns 0 on failure.
    ''' </summary>
    Friend Declare Auto Function GetShortPathName Lib "kernel32.dll" (ByVal path As String, ByVal shortname As System.Text.StringBuilder, ByVal maxlen As Integer) As Integer

    Friend TempPath As String = String.Format("{0}\WRDB", My.Computer.FileSystem.SpecialDirectories.Temp)

    Friend Function Is64BitProcess() As Boolean
        Return Environment.Is64BitProcess
    End Function

    Friend Function TestNull(ByVal Value As Object, Optional ByVal DefaultValue As Object = Nothing) As Object
        ' DBNull, Nothing and "" return DefaultValue. Anything else comes back unchanged, so " "
        ' and 0 are kept.
        If IsDBNull(Value) OrElse IsNothing(Value) OrElse (TypeOf Value Is String AndAlso Value = "") Then
            Return DefaultValue
        Else
            Return Value
        End If
    End Function

    ''' <summary>
    ''' Creates a parameter on the command for the providers that map the CLR type through the
    ''' generic DbType. Only the types below are mapped, and any other type throws; Byte() carries
    ''' the objects that ImportTable reads through clsBlob. The value starts as DBNull, so a
    ''' parameter left unset sends NULL.
    ''' </summary>
    Friend Function NewParameter(ByVal Command As Common.DbCommand, ByVal ParameterName As String, ByVal DataType As Type, ByVal Size As Short) As Common.DbParameter
        Dim dbtType As DbType
        Select Case DataType
            Case GetType(String)
                dbtType = DbType.String
            Case GetType(Date)
                dbtType = DbType.DateTime
            Case GetType(Double)
                dbtType = DbType.Double
            Case GetType(Integer)
                dbtType = DbType.Int32
            Case GetType(Boolean)
                dbtType = DbType.Boolean
            Case GetType(Short)
                dbtType = DbType.Int16
            Case GetType(Byte())
                dbtType = DbType.Binary
            Case Else
                Throw New ApplicationException("Invalid type passed to Parameter")
        End Select

        ' CreateParameter does not add the parameter to Command.Parameters, so the caller must add
        ' it.
        Dim Param As Common.DbParameter = Command.CreateParameter
        With Param
            .ParameterName = ParameterName
            .DbType = dbtType
            If Size > 0 Then .Size = Size
            .Value = DBNull.Value
        End With
        Return Param
    End Function

    Friend Function ArrayToCSV(ByVal ar() As String) As String
        ' The function name serves as the accumulator. Each item is trimmed and comma-joined, so
        ' {" a","b "} gives "a,b". Empty leading items leave no comma: {"", "b"} gives "b". An
        ' empty array gives "", and a Nothing item throws on Trim.
        ArrayToCSV = ""
        For Each sValue As String In ar
            ArrayToCSV &= IIf(ArrayToCSV = "", "", ",") & sValue.Trim
        Next
    End Function
    Friend Function ArrayToCSV(ByVal List As List(Of String)) As String
        Return ArrayToCSV(List.ToArray)
    End Function

    Friend Function FormatSQL(ByVal Sql As String) As String
        Dim TestSql As String
        ' Only upper-case keywords with single spaces on both sides match. For example, "SELECT a
        ' FROM t WHERE x=1" becomes three lines, with FROM and WHERE indented two spaces. AND is
        ' indented four spaces, and UNION sits on its own line.
        TestSql = Sql.Replace(" FROM ", vbLf & "  FROM ")
        TestSql = TestSql.Replace(" WHERE ", vbLf & "  WHERE ")
        TestSql = TestSql.Replace(" AND ", vbLf & "    AND ")
        TestSql = TestSql.Replace(" ORDER ", vbLf & "  ORDER ")
        TestSql = TestSql.Replace(" GROUP ", vbLf & "  GROUP ")
        TestSql = TestSql.Replace(" LEFT OUTER JOIN ", vbLf & "  LEFT OUTER JOIN ")
        TestSql = TestSql.Replace(" UNION ", vbLf & "UNION" & vbLf)
        Return TestSql
    End Function

#Region "Language Specific"
    Friend Function MyDateTimeFormat() As String
        ' The time is 24-hour, so en-US gives "MM/dd/yyyy HH:mm".
        Return MyDateFormat() & " HH:mm"

    End Function
    Friend Function MyDateFormat() As String
        Dim dfi = My.Application.Culture.DateTimeFormat

        ' en-US gets zero-padded month and day with a four-digit year. Every other culture uses
        ' its own ShortDatePattern.
        Return IIf(My.Application.Culture.Name = "en-US", _
                  "MM/dd/yyyy", _
                  dfi.ShortDatePattern)
    End Function
#End Region

End Module
