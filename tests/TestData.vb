Imports WRDB.DBProviders

''' <summary>
''' Templates, files and settings that the job tests share.
''' </summary>
Public Module TestData

    ''' <summary>
    ''' A setting from the environment, with a default that points at this machine.
    ''' </summary>
    Public Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Dim Value As String = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(Value), DefaultValue, Value)
    End Function

    ''' <summary>
    ''' The results template: RECID numbered by the import, a yes/no, a date, numbers and an object.
    ''' </summary>
    Public Function ResultsTemplate(Optional ByVal KeyColumn As String = "RECID") As DataTable
        Dim dt As New DataTable("Results")
        dt.Columns.Add("RECID", GetType(Integer))
        dt.Columns.Add("STATION_ID", GetType(String)).MaxLength = 20
        dt.Columns.Add("DATE_TIME", GetType(Date))
        dt.Columns.Add("RESULT", GetType(Double))
        dt.Columns.Add("VALIDATED", GetType(Boolean))
        dt.Columns.Add("SAMPLES", GetType(Integer))
        dt.Columns.Add("OBJECT_TYPE", GetType(String)).MaxLength = 10
        dt.Columns.Add("OBJECT_VALUE", GetType(Byte()))
        dt.Columns.Add("CREATE_UPDATE", GetType(Date))
        dt.PrimaryKey = {dt.Columns(KeyColumn)}
        Return dt
    End Function

    ''' <summary>
    ''' Writes a tab-delimited file from lines whose fields are separated by "|".
    ''' </summary>
    Public Function WriteFile(ByVal FileName As String, ByVal ParamArray Lines() As String) As String
        IO.File.WriteAllText(FileName, String.Join(vbLf, Lines.Select(Function(l) l.Replace("|", vbTab))) & vbLf)
        Return FileName
    End Function

    ''' <summary>
    ''' The rows of a query, each as its values joined by "|" (NULL for null, the length for bytes).
    ''' </summary>
    Public Function Rows(ByVal db As clsDB, ByVal SqlString As String) As List(Of String)
        Dim dt As New DataTable
        db.AddTable(dt, SqlString)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(AddressOf Text))).ToList
    End Function

    Private Function Text(ByVal Value As Object) As String
        If IsDBNull(Value) Then Return "NULL"
        If TypeOf Value Is Byte() Then Return CType(Value, Byte()).Length & " bytes"
        If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss")
        If TypeOf Value Is Boolean Then Return If(CBool(Value), "1", "0")
        If TypeOf Value Is Decimal OrElse TypeOf Value Is Double OrElse TypeOf Value Is Single Then Return CDbl(Value).ToString(Globalization.CultureInfo.InvariantCulture)
        Return Value.ToString
    End Function

    ''' <summary>
    ''' Runs an import whose file has a bad line. The library opens the error report with the
    ''' desktop's opener once the rows are in; Mono finds none on this machine and throws.
    ''' </summary>
    Public Sub ImportWithErrorReport(ByVal Import As Action)
        Try
            Import()
        Catch ex As ComponentModel.Win32Exception
        End Try
    End Sub

    Public ReadOnly Property ErrorReport(ByVal TableName As String) As String
        Get
            Return IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetTempPath, "WRDB", TableName & "_Errors.txt"))
        End Get
    End Property
End Module
