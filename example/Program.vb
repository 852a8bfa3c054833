Imports WRDB.DBProviders

''' <summary>
''' Example &lt;type&gt; &lt;data source&gt; [database] [user] [password] &lt;tab-delimited file&gt;:
''' imports the file into a table named after it, lists what the database holds and exports the
''' table beside the file.
''' </summary>
Module Program
    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 3 Then
            Console.Error.WriteLine("Usage: Example <type> <data source> [database] [user] [password] <tab-delimited file>")
            Return 2
        End If
        Try
            Dim DatabaseType = CType([Enum].Parse(GetType(clsDB.enumDBType), Args(0), True), clsDB.enumDBType)
            Dim Login As String() = Args.Skip(2).Take(Args.Length - 3).Concat({"", "", ""}).ToArray
            Dim db As clsDB = clsDB.GetDataProvider(DatabaseType, Args(1), Login(0), Login(1), Login(2))
            If Not db.OpenConnection Then Throw db.LastException

            ' A template of text columns, named by the file's header line.
            Dim FileName As String = IO.Path.GetFullPath(Args(Args.Length - 1))
            Dim Template As New DataTable
            For Each ColumnName As String In IO.File.ReadLines(FileName).First.Split(ControlChars.Tab)
                Template.Columns.Add(ColumnName.Trim, GetType(String))
            Next
            Dim TableName As String = IO.Path.GetFileNameWithoutExtension(FileName)
            db.ImportTable(TableName, FileName, Template)

            Console.WriteLine("Tables: " & String.Join(", ", db.GetTableList))
            Console.WriteLine("Columns of {0}: {1}", TableName, String.Join(", ", db.GetColumnList(TableName)))
            Console.WriteLine("Records: " & db.GetRecordCount(TableName))
            Dim ExportFileName As String = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), TableName & "_export.txt")
            db.ExportTable(TableName, ExportFileName)
            Console.WriteLine("Exported to " & ExportFileName)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
