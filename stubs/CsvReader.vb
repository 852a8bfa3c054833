' Stand-in for LumenWorks.Framework.IO.Csv, which no package registry serves: a small working
' delimited-file reader with only the members that clsDBSQLServer calls, and the IDataReader that
' DataTable.Load reads.
Imports System.Data
Imports System.IO

Namespace LumenWorks.Framework.IO.Csv

    ''' <summary>
    ''' Only None and All exist in this stub; the library also has UnquotedOnly and QuotedOnly.
    ''' </summary>
    Public Enum ValueTrimmingOptions
        None
        All
    End Enum

    ''' <summary>
    ''' The library also offers ReplaceByEmpty.
    ''' </summary>
    Public Enum MissingFieldAction
        ParseError
        ReplaceByNull
    End Enum

    ''' <summary>
    ''' The library also has RaiseEvent and AdvanceToNextLine; this stub never reads
    ''' DefaultParseErrorAction, so a malformed line always throws.
    ''' </summary>
    Public Enum ParseErrorAction
        ThrowException
    End Enum

    ''' <summary>
    ''' Reads one record a line: fields split on the delimiter, a quoted field may hold the
    ''' delimiter and doubled quotes, lines starting with the comment character and empty lines
    ''' are skipped. A record with fewer fields than the header fills them with Nothing when
    ''' MissingFieldAction is ReplaceByNull; a malformed line throws.
    ''' </summary>
    Public Class CsvReader
        Implements IDataReader

        Private ReadOnly Reader As TextReader
        Private ReadOnly Delimiter, Quote, Escape, Comment As Char
        Private ReadOnly Trimming As ValueTrimmingOptions
        Private Headers() As String
        Private Fields() As String
        Private NextFields() As String
        Private LineNumber As Long

        Public Property MissingFieldAction As MissingFieldAction = MissingFieldAction.ParseError
        Public Property DefaultParseErrorAction As ParseErrorAction = ParseErrorAction.ThrowException

        ''' <summary>
        ''' BufferSize and the last argument are accepted for the caller's sake; lines are read
        ''' whole.
        ''' </summary>
        Public Sub New(ByVal Reader As TextReader, ByVal HasHeaders As Boolean, ByVal Delimiter As Char, ByVal Quote As Char, ByVal Escape As Char, ByVal Comment As Char, ByVal Trimming As ValueTrimmingOptions, ByVal BufferSize As Integer, ByVal Unused As String)
            Me.Reader = Reader
            Me.Delimiter = Delimiter : Me.Quote = Quote : Me.Escape = Escape : Me.Comment = Comment
            Me.Trimming = Trimming
            NextFields = ReadLineFields()
            If HasHeaders AndAlso NextFields IsNot Nothing Then
                Headers = NextFields
                NextFields = ReadLineFields()
            ElseIf NextFields IsNot Nothing Then
                Headers = Enumerable.Range(0, NextFields.Length).Select(Function(i) "Column" & i).ToArray
            Else
                Headers = New String() {}
            End If
        End Sub

        Public ReadOnly Property EndOfStream As Boolean
            Get
                Return NextFields Is Nothing
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount
            Get
                Return Headers.Length
            End Get
        End Property

        Public Function GetFieldHeaders() As String()
            Return CType(Headers.Clone, String())
        End Function

        Public Function ReadNextRecord() As Boolean
            If NextFields Is Nothing Then Return False
            Dim Record = NextFields
            If Record.Length <> Headers.Length Then
                If Record.Length > Headers.Length OrElse MissingFieldAction <> MissingFieldAction.ReplaceByNull Then
                    Throw New FormatException(String.Format("Line {0} has {1} fields where {2} are expected.", LineNumber, Record.Length, Headers.Length))
                End If
                Array.Resize(Record, Headers.Length)
            End If
            Fields = Record
            NextFields = ReadLineFields()
            Return True
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Integer) As String
            Get
                Return Fields(Index)
            End Get
        End Property

        ''' <summary>
        ''' Splits the next line that is not a comment or empty, or gives Nothing at the end.
        ''' </summary>
        Private Function ReadLineFields() As String()
            Dim Line As String
            ' Each record is one line here, so a quoted field cannot hold a line break, unlike the
            ' library, which by default reads a quoted field across lines.
            Do
                Line = Reader.ReadLine
                LineNumber += 1
                If Line Is Nothing Then Return Nothing
            Loop While Line.Trim = "" OrElse Line.StartsWith(Comment)

            Dim Result As New List(Of String)
            Dim Pos As Integer = 0
            Do
                Dim Value As New Text.StringBuilder
                While Trimming = ValueTrimmingOptions.All AndAlso Pos < Line.Length AndAlso Line(Pos) = " "c
                    Pos += 1
                End While
                If Pos < Line.Length AndAlso Line(Pos) = Quote Then
                    Pos += 1
                    Do
                        If Pos >= Line.Length Then Throw New FormatException(String.Format("Line {0} has an unclosed quote.", LineNumber))
                        If Line(Pos) = Escape AndAlso Pos + 1 < Line.Length AndAlso Line(Pos + 1) = Quote Then
                            Value.Append(Quote) : Pos += 2
                        ElseIf Line(Pos) = Quote Then
                            Pos += 1 : Exit Do
                        Else
                            Value.Append(Line(Pos)) : Pos += 1
                        End If
                    Loop
                    While Pos < Line.Length AndAlso Line(Pos) <> Delimiter
                        If Line(Pos) <> " "c Then Throw New FormatException(String.Format("Line {0} has text after a closing quote.", LineNumber))
                        Pos += 1
                    End While
                    Result.Add(Value.ToString)
                Else
                    Dim EndPos As Integer = Line.IndexOf(Delimiter, Pos)
                    If EndPos = -1 Then EndPos = Line.Length
                    Dim Text As String = Line.Substring(Pos, EndPos - Pos)
                    Result.Add(If(Trimming = ValueTrimmingOptions.All, Text.Trim, Text))
                    Pos = EndPos
                End If
                If Pos >= Line.Length Then Exit Do
                Pos += 1 ' past the delimiter
                If Pos = Line.Length Then Result.Add("") : Exit Do
            Loop
            Return Result.ToArray
        End Function

#Region "IDataReader, as DataTable.Load reads it"
        Public Function Read() As Boolean Implements IDataReader.Read
            Return ReadNextRecord()
        End Function

        Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
            Return Headers(i)
        End Function

        Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
            Return Array.FindIndex(Headers, Function(h) String.Equals(h, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetFieldType(ByVal i As Integer) As Type Implements IDataRecord.GetFieldType
            Return GetType(String)
        End Function

        Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
            If Fields(i) Is Nothing Then Return DBNull.Value
            Return Fields(i)
        End Function

        Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
            Dim Count As Integer = Math.Min(values.Length, Headers.Length)
            For i As Integer = 0 To Count - 1
                values(i) = GetValue(i)
            Next
            Return Count
        End Function

        Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return Fields(i) Is Nothing
        End Function

        Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
            Return Fields(i)
        End Function

        Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
            Dim Schema As New DataTable("SchemaTable")
            Schema.Columns.Add("ColumnName", GetType(String))
            Schema.Columns.Add("ColumnOrdinal", GetType(Integer))
            Schema.Columns.Add("ColumnSize", GetType(Integer))
            Schema.Columns.Add("DataType", GetType(Type))
            For Each Flag As String In {"AllowDBNull", "IsKey", "IsUnique", "IsLong", "IsReadOnly", "IsRowVersion", "IsAutoIncrement"}
                Schema.Columns.Add(Flag, GetType(Boolean))
            Next
            For i As Integer = 0 To Headers.Length - 1
                Schema.Rows.Add(Headers(i), i, -1, GetType(String), True, False, False, False, False, False, False)
            Next
            Return Schema
        End Function

        Public Function NextResult() As Boolean Implements IDataReader.NextResult
            Return False
        End Function

        Public Sub Close() Implements IDataReader.Close
            Closed = True
        End Sub
        Private Closed As Boolean

        Public ReadOnly Property IsClosed As Boolean Implements IDataReader.IsClosed
            Get
                Return Closed
            End Get
        End Property

        Public ReadOnly Property Depth As Integer Implements IDataReader.Depth
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property RecordsAffected As Integer Implements IDataReader.RecordsAffected
            Get
                Return -1
            End Get
        End Property

        Private ReadOnly Property ItemByName(ByVal name As String) As Object Implements IDataRecord.Item
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Private ReadOnly Property ItemByIndex(ByVal i As Integer) As Object Implements IDataRecord.Item
            Get
                Return GetValue(i)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ' The typed getters are not read by DataTable.Load: every field is text.
        Private Function NotText() As Exception
            Return New NotSupportedException("CsvReader fields are text; use GetValue or GetString.")
        End Function
        ''' <summary>
        ''' Every typed getter throws NotSupportedException in this stub, while the library converts
        ''' the field's text to the requested type.
        ''' </summary>
        Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
            Throw NotText()
        End Function
        Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
            Throw NotText()
        End Function
        Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
            Throw NotText()
        End Function
        Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
            Throw NotText()
        End Function
        Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
            Throw NotText()
        End Function
        Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
            Throw NotText()
        End Function
        Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
            Return "String"
        End Function
        Public Function GetDateTime(ByVal i As Integer) As Date Implements IDataRecord.GetDateTime
            Throw NotText()
        End Function
        Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Throw NotText()
        End Function
        Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
            Throw NotText()
        End Function
        Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
            Throw NotText()
        End Function
        Public Function GetGuid(ByVal i As Integer) As Guid Implements IDataRecord.GetGuid
            Throw NotText()
        End Function
        Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
            Throw NotText()
        End Function
        Public Function GetInt32(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32
            Throw NotText()
        End Function
        Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
            Throw NotText()
        End Function
#End Region
    End Class

End Namespace
