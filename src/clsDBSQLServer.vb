' Gives the clsDB database layer its SQL Server behaviour: it builds SqlClient connections,
' adapters, command builders and typed parameters, creates databases through master, and
' bulk-loads tab-delimited text files into tables. ImportTable passes templates without a RECID
' column to the base class and otherwise picks a loader by the ImportRoutine constant. Each loader
' checks the file, creates or clears the target table, fills a DataTable from the file and pushes
' it with SqlBulkCopy over the inherited dbConnection. The class-level StreamReader sr is shared
' by the CSV loaders and the RowChanged handler, so it must be open on the import file while rows
' load. All three loaders close the connection and report progress 100 in their Finally blocks.
Option Explicit On
Option Compare Binary

Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports LumenWorks.Framework.IO.Csv


Public Class clsDBSQLServer
	Inherits clsDB

	''' <summary>
	''' Selects the loader used by ImportTable: Original and TFP both lead to ImportTableTFP, CSV to
	''' ImportTableCSV and CSVHuge to ImportTableCSVHuge.
	''' </summary>
	Enum enumImportRoutine
		Original = 0			'Use the template DataTable, but not the TextFieldParser
		TFP = 1					'Only works on files that are compliant to the Text Field Parser standard
		CSV = 2					'Use the CSV reader
		''' <summary>
		''' Streams records one at a time and sends them in batches, instead of loading the whole
		''' file before sending.
		''' </summary>
		CSVHuge = 3
	End Enum

	''' <summary>
	''' This is a compile-time constant, so ImportTable always takes the CSVHuge branch; editing
	''' this value is how another loader is selected.
	''' </summary>
	Const ImportRoutine As enumImportRoutine = enumImportRoutine.CSVHuge

	''' <summary>
	''' Shared by ImportTableCSV, ImportTableCSVHuge and RowChanged. RowChanged reads its position
	''' and length for progress, so it must be open on the import file whenever that handler can
	''' fire.
	''' </summary>
	Private sr As StreamReader = Nothing

    Public Sub New()
		MyBase.New()
	End Sub
	''' <summary>
	''' Creates a blank SQL Server instance and passes it to CloneSelf before returning it, so the
	''' copy keeps these SQL Server overrides.
	''' </summary>
	Public Overrides Function Clone() As clsDB
		Dim db As clsDB = New clsDBSQLServer
		Me.CloneSelf(db)
		Return db
	End Function
	''' <summary>
	''' The adapter must be a SqlDataAdapter; any other DbDataAdapter makes the CType throw
	''' InvalidCastException.
	''' </summary>
	Public Overrides Function CommandBuilder(ByVal da As System.Data.Common.DbDataAdapter) As System.Data.Common.DbCommandBuilder
		Return New SqlClient.SqlCommandBuilder(CType(da, SqlClient.SqlDataAdapter))
	End Function
	''' <summary>
	''' Replaces the commands set by the base call with ones the builder generates from the
	''' adapter's SelectCommand. Clones are stored, so the adapter keeps commands of its own after
	''' the builder is disposed below.
	''' </summary>
	Public Overrides Sub CreateAllCommands(ByVal db_da As System.Data.Common.DbDataAdapter)
		MyBase.CreateAllCommands(db_da)
		'Warning!!! Don't use the command builder in production, for testing or developing purposes only
		Dim cb As New SqlClient.SqlCommandBuilder(CType(db_da, SqlClient.SqlDataAdapter))
		db_da.InsertCommand = cb.GetInsertCommand().Clone
		db_da.UpdateCommand = cb.GetUpdateCommand().Clone
		db_da.DeleteCommand = cb.GetDeleteCommand().Clone
		cb.Dispose()
		cb = Nothing
	End Sub
    ''' <summary>
    ''' Returns Nothing while no connection has been created, so callers must check the result; the
    ''' connection must be a SqlConnection.
    ''' </summary>
    Public Overrides Function DataAdapter(ByVal SqlString As String) As System.Data.Common.DbDataAdapter
        If Connection Is Nothing Then Return Nothing
        Return New SqlClient.SqlDataAdapter(SqlString, CType(Connection, SqlClient.SqlConnection))
    End Function
	Public Overrides Function Parameter(ByRef Command As System.Data.Common.DbCommand, ByVal ParameterName As String, ByVal DataType As System.Type, Optional ByVal Size As Short = 0) As System.Data.Common.DbParameter
		If Connection Is Nothing Then Return Nothing
		Dim dbtType As SqlDbType
        If DataType Is GetType(String) Then
            dbtType = SqlDbType.VarChar
        ElseIf DataType Is GetType(DateTime) Then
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
		Dim p As SqlClient.SqlParameter = CType(Command.CreateParameter(), SqlClient.SqlParameter)
		With p
			.ParameterName = ParameterName
			.SqlDbType = dbtType
			If Size > 0 Then
				.Size = Size
			End If
			.Value = DBNull.Value
		End With
		Return p
	End Function
	''' <summary>
	''' Builds the connection string from the inherited settings but does not open it. The 5-second
	''' ConnectTimeout makes an unreachable server fail quickly when the connection is later opened.
	''' </summary>
	Public Overrides Sub CreateConnection()
		Try
			Dim csb As SqlConnectionStringBuilder
            csb = New SqlConnectionStringBuilder()
            csb.DataSource = DataSource
            csb.InitialCatalog = DatabaseName
            ' This is a comparison, not an assignment: integrated Windows security is used exactly
            ' when UserName is empty, and only otherwise are UserID and Password set.
            csb.IntegratedSecurity = UserName = ""
            If Not csb.IntegratedSecurity Then
                csb.UserID = UserName
                csb.Password = Password
            End If
            csb.ConnectTimeout = 5
            Connection = New SqlClient.SqlConnection(csb.ConnectionString)
            csb = Nothing
		Catch ex As Exception
			Throw
		End Try
	End Sub
	''' <summary>
	''' Either returns True or throws. Any failure is wrapped in an ApplicationException that names
	''' the database and keeps the original error as its inner exception.
	''' </summary>
	Public Overrides Function CreateDatabase(ByRef DatabaseName As String) As Boolean
		Dim csb As SqlConnectionStringBuilder = New SqlConnectionStringBuilder()
		csb.DataSource = DataSource
		' Connects to master because the new database does not exist yet, with the same login as
		' CreateConnection.
		csb.InitialCatalog = "master"
		csb.IntegratedSecurity = UserName = ""
		If Not csb.IntegratedSecurity Then
			csb.UserID = UserName
			csb.Password = Password
		End If
		Dim Conn As SqlConnection = New SqlConnection(csb.ConnectionString)
		' A database name can't be a parameter, so it is bracketed with each ] doubled; e.g.
		' Sales]X becomes [Sales]]X].
		Dim cmd As SqlCommand = New SqlCommand("CREATE DATABASE [" & Replace(DatabaseName, "]", "]]") & "]", Conn)
		Try
			Conn.Open()
			cmd.ExecuteNonQuery()
			Return True
		Catch ex As Exception
			Throw New ApplicationException("Unable to create SQL Server database: " & DatabaseName, ex)
		Finally
			cmd.Dispose()
			Conn.Close()
			Conn.Dispose()
		End Try
	End Function
	''' <summary>
	''' TableName is ByRef, and each loader replaces it with the result of GetValidTableName, so the
	''' caller sees the name actually used.
	''' </summary>
	Public Overrides Function ImportTable(ByRef TableName As String, ByVal ImportFileName As String, ByVal dtTemplate As System.Data.DataTable, Optional ByVal Append_Update As Boolean = False, Optional ByVal AppendOnly As Boolean = False) As Boolean
		If Not dtTemplate.Columns.Contains("RECID") Then
			Return MyBase.ImportTable(TableName, ImportFileName, dtTemplate, Append_Update, AppendOnly)
		End If
		If ImportRoutine = enumImportRoutine.Original Then
			Return ImportTableTFP(TableName, ImportFileName, dtTemplate, Append_Update, AppendOnly)
		ElseIf ImportRoutine = enumImportRoutine.TFP Then
			Return ImportTableTFP(TableName, ImportFileName, dtTemplate, Append_Update, AppendOnly)
		ElseIf ImportRoutine = enumImportRoutine.CSV Then
			Return ImportTableCSV(TableName, ImportFileName, dtTemplate, Append_Update, AppendOnly)
		ElseIf ImportRoutine = enumImportRoutine.CSVHuge Then
			Return ImportTableCSVHuge(TableName, ImportFileName, dtTemplate, Append_Update, AppendOnly)
		End If
	End Function
	''' <summary>
	''' Reads the file with TextFieldParser and converts each field to its template column type
	''' itself, adding rows to a clone of the template that is bulk-copied every 5000 rows. A line
	''' that fails to parse or convert is written with its line number to a tab-separated errors
	''' file in modDB.TempPath, and that file is opened with Process.Start after the load if any
	''' line failed.
	''' </summary>
	Private Function ImportTableTFP(ByRef TableName As String, ByVal ImportFileName As String, ByVal dtTemplate As System.Data.DataTable, Optional ByVal Append_Update As Boolean = False, Optional ByVal AppendOnly As Boolean = False) As Boolean
		' This local reader shadows the class-level sr, so RowChanged never sees this file.
		Dim sr As System.IO.StreamReader = Nothing
		Dim swErrs As StreamWriter = Nothing
		Dim trans As DbTransaction = Nothing
		Dim tfp As Microsoft.VisualBasic.FileIO.TextFieldParser = Nothing
		Dim sqlBC As SqlBulkCopy = Nothing
		Dim dt As DataTable = Nothing
		Try
			Cancelled = False
			If Not My.Computer.FileSystem.FileExists(ImportFileName) Then Return Nothing
			sr = New StreamReader(ImportFileName)
			' Reading the header and then testing EndOfStream detects a header-only file; if the
			' table exists, it is left unchanged and True is returned. The reader is reopened
			' afterwards so the parser starts at the header again.
			sr.ReadLine()
			If sr.EndOfStream And TableExists(TableName) Then
				sr.Close()
				Return True
			End If
			sr.Close()
			sr = New StreamReader(ImportFileName)

			tfp = New Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
			tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
			tfp.Delimiters = New String() {vbTab}
			' Lines starting with # or ; are skipped as comments; fields are trimmed and may be
			' quoted.
			tfp.CommentTokens = New String() {"#", ";"}
			tfp.TrimWhiteSpace = True
			tfp.HasFieldsEnclosedInQuotes = True
			' An empty file, or one whose only line is the header, returns True before any table
			' work.
			If tfp.EndOfData Then Return True
			Dim fields As New List(Of String)
			' Header names are uppercased so they match the uppercased template names built below.
			fields.AddRange(tfp.ReadFields)
			For k As Integer = 0 To fields.Count - 1
				fields(k) = fields(k).ToUpper
			Next
			If tfp.EndOfData Then Return True
			Dim FileSize As Long = sr.BaseStream.Length
			Dim HadErrors As Boolean = False
			If Not My.Computer.FileSystem.DirectoryExists(modDB.TempPath) Then My.Computer.FileSystem.CreateDirectory(modDB.TempPath)
			' One errors file per table, overwritten on each import; its header row is Line
			' Number, the file's columns, then Error Message.
			Dim ErrorFileName$ = String.Format("{0}\{1}_Errors.txt", modDB.TempPath, TableName)
			swErrs = New StreamWriter(ErrorFileName, False)
			swErrs.Write("Line Number" & vbTab)
			For Each p In fields
				swErrs.Write(p & vbTab)
			Next
            swErrs.WriteLine("Error Message")

			TableName = GetValidTableName(TableName)
			If TableName = "" Then Return False
			' Without Append_Update, an existing table is emptied with DELETE before loading; with
			' it, new rows are added to the existing ones. In both modes a missing table is
			' created from the template, and a failed create returns False.
			If Not Append_Update Then
				If Not TableExists(TableName) Then
					If CreateTable(TableName, dtTemplate) Then
						'All is well. Table was created
					Else
						Return False
					End If
				Else
					RaiseProgress(0, 100, String.Format("Clearing data from {0}...", TableName))
					ExecuteNonQuery("DELETE FROM {0}", FullTableName(TableName))
				End If
			Else
				If Not TableExists(TableName) Then
					If Not CreateTable(TableName, dtTemplate) Then
						Return False
					End If
				End If
			End If
			Dim IsIndexed As Boolean = IsTableIndexed(TableName)
			Dim i As Integer = 1
			RaiseProgress(0, 100, String.Format("Importing data into {0}...", TableName))
			Dim ColList As List(Of String) = GetColumnList(TableName)
			Dim RecordNumber = 1
			' When appending, RECID numbering continues past the current maximum, with 0 as the
			' fallback for an empty table; e.g. a MAX(RecID) of 120 gives 121 to the first new
			' row.
			If Append_Update And ColList.Contains("RECID") Then RecordNumber += TestNull(ExecuteScalar("SELECT MAX(RecID) FROM {0}", FullTableName(TableName)), 0)

			' For each file column k, aintLookupIndex(k) is the position of the matching template
			' column, or -1 when the template has no such column; aIsPK, aType and
			' aintLookupMaxLength hold that column's key flag, type and MaxLength, so each row
			' needs only array lookups.
			Dim aintLookupIndex(fields.Count - 1) As Integer
			Dim aintLookupMaxLength(fields.Count - 1) As Integer
			Dim lstColumnsFromTemplate As New List(Of String)
			Dim lstPKsFromTemplate As New List(Of String)
			For c As Short = 0 To dtTemplate.Columns.Count - 1
				With dtTemplate.Columns(c)
					lstColumnsFromTemplate.Add(GetValidObjectName(.ColumnName.ToUpper))
					If IsPrimaryKey(dtTemplate, c) Then lstPKsFromTemplate.Add(.ColumnName.ToUpper)
				End With
			Next
			Dim aIsPK(fields.Count - 1) As Boolean
			Dim aType(fields.Count - 1) As Type
			For k As Integer = 0 To aintLookupIndex.Length - 1
				aintLookupIndex(k) = lstColumnsFromTemplate.IndexOf(GetValidObjectName(fields(k)))
				If aintLookupIndex(k) <> -1 Then
					aIsPK(k) = IsPrimaryKey(dtTemplate, aintLookupIndex(k))
					aType(k) = dtTemplate.Columns(aintLookupIndex(k)).DataType
					aintLookupMaxLength(k) = dtTemplate.Columns(aintLookupIndex(k)).MaxLength
				End If
			Next


			' The bulk copy takes a table lock, and since trans is Nothing it is not enlisted in
			' any transaction.
			sqlBC = New SqlBulkCopy(CType(dbConnection, SqlConnection), SqlBulkCopyOptions.TableLock, CType(trans, SqlTransaction))
			sqlBC.DestinationTableName = TableName
			' Clone copies the template's columns and constraints but no rows, so every batch has
			' the template's shape.
			dt = dtTemplate.Clone()

			If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()
			Dim Position As Long = sr.BaseStream.Position
			Dim LastUpdate As DateTime = Now
			Do
				' Because i starts at 1 and is incremented after this check, the first flush
				' happens when i reaches 5000 and holds 4999 rows; each later flush holds up to
				' 5000.
				If i Mod 5000 = 0 Then
					sqlBC.WriteToServer(dt)
					dt.Clear()
				End If
				i += 1
				Dim dr As DataRow = dt.NewRow
				' The position is taken before the line is read. StreamReader buffers ahead of the
				' parser, so the value is only an estimate of progress.
				Position = sr.BaseStream.Position

				If dtTemplate.Columns.Contains("RECID") Then dr("RECID") = RecordNumber

				Try
					' Fields are matched to the header by position j. A line with more fields than
					' the header indexes past fields and is logged by the general Catch.
					Dim inLine$() = tfp.ReadFields

					'Loop through each column of the input file...
					For j = 0 To inLine.Length - 1
						Dim fldIn As String = fields(j)
						'...and check to see if there is a corresponding column in the template table
						If aintLookupIndex(j) <> -1 Then
							' An empty field becomes NULL unless its column is a primary key, in
							' which case the empty text goes on to the conversions below. The text
							' <NULL> becomes NULL in any letter case for every column.
							If (inLine(j) = "" AndAlso Not aIsPK(j)) OrElse String.Equals(inLine(j).ToUpper, "<NULL>", StringComparison.OrdinalIgnoreCase) Then
								dr(fldIn) = DBNull.Value
							ElseIf aType(j) Is GetType(String) Then
								' Single quotes become backticks and the text is cut to the
								' template MaxLength; e.g. O'Neil with MaxLength 4 becomes O`Ne.
								inLine(j) = inLine(j).Replace("'", "`")
								dr(fldIn) = TestNull(Left(inLine(j), aintLookupMaxLength(j)), "")
							ElseIf aType(j) Is GetType(Double) Then
								' Numbers are parsed with the invariant culture, so a dot is the
								' decimal separator; a bad number throws, and the line goes to the
								' errors file.
								dr(fldIn) = TestNull(Double.Parse(inLine(j), System.Globalization.CultureInfo.InvariantCulture))
							ElseIf aType(j) Is GetType(DateTime) Then
								Dim dval As DateTime = Date.MinValue
								' A date that can't be parsed becomes NULL instead of an error.
								If Date.TryParse(inLine(j), System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dval) Then
									dr(fldIn) = dval
								Else
									dr(fldIn) = DBNull.Value
								End If
							ElseIf aType(j) Is GetType(Boolean) Then
								' A value starting with T, or equal to 1, becomes True; anything
								' else becomes False, including empty primary-key text.
								If inLine(j).StartsWith("T", StringComparison.OrdinalIgnoreCase) Or inLine(j) = "1" Then
									inLine(j) = "True"
								ElseIf inLine(j).StartsWith("F", StringComparison.OrdinalIgnoreCase) Or inLine(j) = "0" Then
									inLine(j) = "False"
								Else
									inLine(j) = "False"
								End If
								dr(fldIn) = TestNull(CType(inLine(j), Boolean))
							ElseIf aType(j) Is GetType(Single) Then
								dr(fldIn) = TestNull(Single.Parse(inLine(j), System.Globalization.CultureInfo.InvariantCulture))
							ElseIf aType(j) Is GetType(Integer) Then
								dr(fldIn) = TestNull(Integer.Parse(inLine(j), System.Globalization.CultureInfo.InvariantCulture))
							Else
								dr(fldIn) = TestNull(inLine(j))
							End If
						End If
					Next

					dt.Rows.Add(dr)
				Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
					LastException = ex
					HadErrors = True
					' "\t" is literal text in a VB string, so Replace turns it into real tabs that
					' line up with the errors file's columns.
					swErrs.WriteLine(String.Format("{0}\t{1}\t{2}", i, tfp.ErrorLine, ex.Message).Replace("\t", vbTab))
				Catch ex As Exception
					LastException = ex
					HadErrors = True
					swErrs.WriteLine(String.Format("{0}\t{1}\t{2}", i, "Unexpected error", ex.Message).Replace("\t", vbTab))
				Finally
					' Progress is raised at most every half second, so listeners are not flooded
					' with one event per line.
					If Now.Subtract(LastUpdate).TotalSeconds > 0.5 Then
						RaiseProgress(Position, FileSize, String.Format("Importing line {0:N0} into {1}", i, TableName))
						LastUpdate = Now
					End If
				End Try
				' Cancelled is checked after every line. A cancel returns False, and batches
				' already sent stay in the table.
				If Cancelled Then
					sr.Close() : sr.Dispose()
					swErrs.Close() : swErrs.Dispose()
					dbConnection.Close()
					Return False
				End If
				RecordNumber += 1
			Loop Until tfp.EndOfData

            ' Sends the last partial batch.
            sqlBC.WriteToServer(dt)
            sqlBC.Close()
            swErrs.Close()
			' The errors file is opened with its associated program only when at least one line
			' failed.
			If HadErrors Then Process.Start(ErrorFileName)
			sr.Close() : sr.Dispose()  'Dispose of the StreamReader
			dbConnection.Close()  'Close the connection to the server
			UpdateRecordTimeStamp(TableName)
			RaiseProgress(100, 100)
            Return True
		Catch ex As Exception
			Throw
        Finally
            If dt IsNot Nothing Then dt.Dispose()
			If trans IsNot Nothing Then trans.Dispose()
			trans = Nothing
			If sr IsNot Nothing Then sr.Close() : sr.Dispose()
			If swErrs IsNot Nothing Then swErrs.Close() : swErrs.Dispose()
			dbConnection.Close()
			RaiseProgress(100, 100)
		End Try

	End Function
	''' <summary>
	''' Loads the whole file into memory through the CSV reader, with columns named from the header.
	''' It then rewrites Boolean text and RECID numbers row by row and sends everything in a single
	''' bulk copy. RowChanged is attached to the table, so progress is reported while Load reads
	''' rows.
	''' </summary>
	Private Function ImportTableCSV(ByRef TableName As String, ByVal ImportFileName As String, ByVal dtTemplate As System.Data.DataTable, Optional ByVal Append_Update As Boolean = False, Optional ByVal AppendOnly As Boolean = False) As Boolean
		Dim swErrs As StreamWriter = Nothing
		Dim trans As DbTransaction = Nothing
		Dim csv As CsvReader = Nothing
		Dim sqlBC As SqlBulkCopy = Nothing
		Dim dt As DataTable = Nothing
		Try
			Cancelled = False
			TableName = GetValidTableName(TableName)
			If TableName = "" Then Return False
			' The file is checked before the table is created or cleared, so a missing file or
			' one with only a header leaves an existing table as it was.
			If Not My.Computer.FileSystem.FileExists(ImportFileName) Then Return Nothing
			' Uses the class-level sr, which RowChanged reads during dt.Load below.
			sr = New StreamReader(ImportFileName)
			sr.ReadLine()
			If sr.EndOfStream And TableExists(TableName) Then
				sr.Close()
				Return True
			End If
			sr.Close()
			If Not Append_Update Then
				If Not TableExists(TableName) Then
					If CreateTable(TableName, dtTemplate) Then
						'All is well. Table was created
					Else
						Return False
					End If
				Else
					RaiseProgress(0, 100, String.Format("Clearing data from {0}...", TableName))
					ExecuteNonQuery("DELETE FROM {0}", FullTableName(TableName))
				End If
			Else
				If Not TableExists(TableName) Then
					If Not CreateTable(TableName, dtTemplate) Then
						Return False
					End If
				End If
			End If
			RaiseProgress(0, 100, String.Format("Importing data into {0}", TableName))


			sr = New StreamReader(ImportFileName)
			' Arguments: the file has a header row, tab delimiter, double quote as both quote and
			' escape character, # for comments, every value trimmed, a 4096-character buffer.
			csv = New CsvReader(sr, True, vbTab(0), """"c, """"c, "#"c, ValueTrimmingOptions.All, 4096, Nothing)
			' A short record gets Nothing for its missing fields instead of an error; other parse
			' errors throw out of the import.
			csv.MissingFieldAction = MissingFieldAction.ReplaceByNull
			csv.DefaultParseErrorAction = ParseErrorAction.ThrowException
			If csv.EndOfStream Then Return True


			dt = New DataTable(TableName)
			AddHandler dt.RowChanged, AddressOf RowChanged
			' Each row added by Load raises RowChanged, which drives progress during this step.
			dt.Load(csv)
			If dtTemplate.Columns.Contains("RECID") Then
				If Not dt.Columns.Contains("RECID") Then dt.Columns.Add("RECID", GetType(Integer))
			End If


			If Not Append_Update Then
				If Not TableExists(TableName) Then
					If CreateTable(TableName, dtTemplate) Then
						'All is well. Table was created
					Else
						Return False
					End If
				Else
					RaiseProgress(0, 100, String.Format("Clearing data from {0}...", TableName))
					ExecuteNonQuery("DELETE FROM {0}", FullTableName(TableName))
				End If
			Else
				If Not TableExists(TableName) Then
					If Not CreateTable(TableName, dtTemplate) Then
						Return False
					End If
				End If
			End If


			Dim RecordNumber As Integer = 1
			If dtTemplate.Columns.Contains("RECID") Then
				If Append_Update Then
					If dt.Columns.Contains("RECID") Then
						RecordNumber += TestNull(ExecuteScalar("SELECT MAX(RecID) FROM {0}", FullTableName(TableName)), 0)
					End If
				End If
			End If
			' For each template column of Boolean type, the text is rewritten to True or False,
			' with unknown values as False. A RECID column, whether from the file or added above,
			' is renumbered from RecordNumber; e.g. starting at 1 with three rows gives 1, 2, 3.
			For x As Integer = 0 To dt.Columns.Count - 1
				Dim strColumnName As String = dt.Columns(x).ColumnName
				If dtTemplate.Columns.Contains(strColumnName) Then
					If dtTemplate.Columns(strColumnName).DataType Is GetType(Boolean) Then
						dt.Columns(x).ReadOnly = False
						For Each dr As DataRow In dt.Rows

							Select Case dr(x).ToString.ToUpper
								Case "0", "F", "FALSE"
									dr(x) = "False"
								Case "1", "T", "TRUE"
									dr(x) = "True"
								Case Else
									dr(x) = "False"
							End Select
						Next
					End If
				End If
				If strColumnName.ToUpper = "RECID" Then
					For Each dr As DataRow In dt.Rows
						dr("RECID") = RecordNumber
						RecordNumber += 1
					Next
				End If

			Next

			If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()
			sqlBC = New SqlBulkCopy(CType(dbConnection, SqlConnection), SqlBulkCopyOptions.TableLock, CType(trans, SqlTransaction))
			sqlBC.DestinationTableName = TableName


			' Each mapping pairs a DataTable ordinal with the destination column's position in
			' GetColumnList, matching names with brackets removed.
			For Each ColName In GetColumnList(TableName)
				If dt.Columns.Contains(RemoveBrackets(ColName)) Then sqlBC.AddColumnMapping(dt.Columns.IndexOf(RemoveBrackets(ColName)), GetColumnList(TableName).IndexOf(ColName))
			Next


			sqlBC.WriteToServer(dt)
            sqlBC.Close()
			sr.Close() : sr.Dispose()  'Dispose of the StreamReader
			dbConnection.Close()  'Close the connection to the server
			UpdateRecordTimeStamp(TableName)
			RaiseProgress(100, 100)
            Return True
		Catch ex As Exception
			Throw
        Finally
            If dt IsNot Nothing Then dt.Dispose()
			If trans IsNot Nothing Then trans.Dispose()
			trans = Nothing
			If sr IsNot Nothing Then sr.Close() : sr.Dispose()
			If swErrs IsNot Nothing Then swErrs.Close() : swErrs.Dispose()
			dbConnection.Close()
			RaiseProgress(100, 100)
		End Try

    End Function
    ''' <summary>
    ''' Streams the file record by record into a DataTable whose file columns all hold text, and
    ''' flushes it in batches so memory stays bounded however long the file is. Only Boolean values
    ''' and added RECID numbers are set here; every other value is left to the bulk copy to convert.
    ''' </summary>
    Private Function ImportTableCSVHuge(ByRef TableName As String, ByVal ImportFileName As String, ByVal dtTemplate As System.Data.DataTable, Optional ByVal Append_Update As Boolean = False, Optional ByVal AppendOnly As Boolean = False) As Boolean
		Dim swErrs As StreamWriter = Nothing
		Dim trans As DbTransaction = Nothing
		Dim csv As CsvReader = Nothing
		Dim sqlBC As SqlBulkCopy = Nothing
        Dim dt As DataTable = Nothing
        ' Saved so the Finally block can restore the application culture that is changed below.
        Dim CurrentThreadCulture As String = My.Application.Culture.Name
        Try
            RaiseProgress(0, 100, String.Format("Importing data into {0}", TableName))
			Cancelled = False
			TableName = GetValidTableName(TableName)
			If TableName = "" Then Return False
			' The file is checked before the table is created or cleared.
			If Not My.Computer.FileSystem.FileExists(ImportFileName) Then Return Nothing
			sr = New StreamReader(ImportFileName)

			csv = New CsvReader(sr, True, vbTab(0), """"c, """"c, "#"c, ValueTrimmingOptions.All, 4096, Nothing)
			csv.MissingFieldAction = MissingFieldAction.ReplaceByNull
			csv.DefaultParseErrorAction = ParseErrorAction.ThrowException
			' If the reader reports end of stream at once, True is returned before the table is
			' touched.
			If csv.EndOfStream Then Return True
			If Not Append_Update Then
				If Not TableExists(TableName) Then
					If CreateTable(TableName, dtTemplate) Then
						'All is well. Table was created
					Else
						Return False
					End If
				Else
					RaiseProgress(0, 100, String.Format("Clearing data from {0}...", TableName))
					' Empties the table in chunks of 50,000 rows. The leading SELECT sets
					' @@ROWCOUNT to 1 so the loop body runs at least once, and the loop stops when
					' a DELETE removes nothing. Each chunk keeps log use and lock time per
					' statement smaller than one large DELETE would.
					ExecuteNonQuery("SELECT 'Starting'; WHILE @@ROWCOUNT <> 0 DELETE TOP (50000) FROM " & FullTableName(TableName))
				End If
			Else
				If Not TableExists(TableName) Then
					If Not CreateTable(TableName, dtTemplate) Then
						Return False
					End If
				End If
			End If
			Dim RecordNumber As Integer = 1
			If Append_Update And dtTemplate.Columns.Contains("RECID") Then
				' When appending, numbering starts one past the current maximum; e.g. MAX(RecID)
				' of 500 gives 501 to the first new row.
				RecordNumber += TestNull(ExecuteScalar("SELECT MAX(RecID) FROM {0}", FullTableName(TableName)), 0)
			End If



			dt = New DataTable(TableName)

			' Each file column becomes a DataTable column. lstDataTypes holds the template type
			' for each file column, or String when the template lacks that column, and is used
			' only to find Boolean columns. An added RECID column has no entry, but the
			' intRecIDColumn branch handles it before the list is read.
			Dim intFieldCount As Integer = csv.FieldCount
            Dim strFieldHeaders() As String = csv.GetFieldHeaders
            Dim intRecIDColumn As Integer = -1
            Dim lstDataTypes As New List(Of System.Type)
			For x As Integer = 0 To intFieldCount - 1
				dt.Columns.Add(strFieldHeaders(x))
                If dtTemplate.Columns.Contains(strFieldHeaders(x)) Then
                    lstDataTypes.Add(dtTemplate.Columns(strFieldHeaders(x)).DataType)
                Else
                    lstDataTypes.Add(GetType(String))
                End If
			Next
            If dtTemplate.Columns.Contains("RECID") Then
                ' intRecIDColumn stays -1 when the file has its own RECID column, so those file values
                ' are copied instead of being numbered.
                If Not dt.Columns.Contains("RECID") Then
                    dt.Columns.Add("RECID", GetType(Integer))
                    intRecIDColumn = dt.Columns.IndexOf("RECID")
                End If
            End If

            If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()
            sqlBC = New SqlBulkCopy(CType(dbConnection, SqlConnection), SqlBulkCopyOptions.TableLock, CType(trans, SqlTransaction))
            sqlBC.DestinationTableName = TableName


            ' Each destination column is mapped from the file column with the same name once
            ' brackets are removed, so the order of columns in the file does not matter; a
            ' column that the file lacks is left to its default.
            For Each ColName In GetColumnList(TableName)
                If dt.Columns.Contains(RemoveBrackets(ColName)) Then sqlBC.AddColumnMapping(dt.Columns.IndexOf(RemoveBrackets(ColName)), GetColumnList(TableName).IndexOf(ColName))
            Next

            ' Every batch is converted under the invariant culture; the previous culture is put
            ' back in Finally.
            My.Application.ChangeCulture(System.Globalization.CultureInfo.InvariantCulture.Name)
            Dim LineNumber As Integer = 0
            Dim LastUpdate As DateTime = Now
            Do While csv.ReadNextRecord
                With dt
                    Dim dr As DataRow = .NewRow
                    For x As Integer = 0 To dt.Columns.Count - 1
                        If x = intRecIDColumn Then
                            dr(x) = RecordNumber
                            RecordNumber += 1
                        Else
                            If lstDataTypes(x) Is GetType(Boolean) Then
                                ' Known Boolean spellings become True or False text; anything else
                                ' becomes NULL here, whereas the other loaders use False.
                                Select Case UCase(csv.Item(x))
                                    Case "0", "F", "FALSE"
                                        dr(x) = "False"
                                    Case "1", "T", "TRUE"
                                        dr(x) = "True"
                                    Case Else
                                        dr(x) = DBNull.Value
                                End Select
                            Else
                                ' Blank, whitespace-only and missing values become NULL; other values
                                ' are passed as text and converted by the bulk copy to the destination
                                ' column types.
                                If Trim(csv.Item(x)) = "" Then
                                    dr(x) = DBNull.Value
                                Else
                                    dr(x) = csv.Item(x)
                                End If
                            End If
                        End If
                    Next
                    .Rows.Add(dr)


                    ' LineNumber counts the rows before this one, so the first flush happens after
                    ' 100,001 rows; each later flush sends 100,000 rows.
                    If LineNumber Mod 100000 = 0 And LineNumber <> 0 Then
                        sqlBC.WriteToServer(dt)
                        dt.Clear()
                    End If
                    If Now.Subtract(LastUpdate).TotalSeconds > 0.5 Then
                        ' BaseStream.Position runs ahead of the parser by the reader's buffers, so
                        ' the reported fraction of the file is approximate.
                        RaiseProgress(sr.BaseStream.Position, sr.BaseStream.Length, String.Format("Importing line {0:N0} into {1}", LineNumber, TableName))
                        LastUpdate = Now
                    End If
                    LineNumber += 1
                End With
            Loop
            ' Sends the rows left since the last flush.
            sqlBC.WriteToServer(dt)
            sqlBC.Close()

            sr.Close() : sr.Dispose()  'Dispose of the StreamReader
            dbConnection.Close()  'Close the connection to the server
            UpdateRecordTimeStamp(TableName)
            RaiseProgress(100, 100)
            Return True
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success, failure and early return: the culture is put back, the connection
            ' is always closed and progress always ends at 100.
            My.Application.ChangeCulture(CurrentThreadCulture)
            If dt IsNot Nothing Then dt.Dispose()
            If trans IsNot Nothing Then trans.Dispose()
            trans = Nothing
            If sr IsNot Nothing Then sr.Close() : sr.Dispose()
            If swErrs IsNot Nothing Then swErrs.Close() : swErrs.Dispose()
            dbConnection.Close()
            RaiseProgress(100, 100)
        End Try

    End Function
	''' <summary>
	''' Handles RowChanged for the table filled by ImportTableCSV's Load and reports progress from
	''' the class-level sr at most every half second. LastUpdate is Static, so the throttle carries
	''' across calls and across imports.
	''' </summary>
	Private Sub RowChanged(sender As Object, e As DataRowChangeEventArgs)
		Static LastUpdate As DateTime = Now
		Dim TempDT As DataTable = CType(sender, DataTable)
		If Now.Subtract(LastUpdate).TotalSeconds > 0.5 Then
			RaiseProgress(sr.BaseStream.Position, sr.BaseStream.Length, String.Format("Importing line {0:N0} into {1}", TempDT.Rows.Count, TempDT.TableName))
			LastUpdate = Now
		End If
	End Sub


	Public Sub test()

	End Sub

End Class
