''' <summary>
''' Splits a statement on spaces only, so tabs and line breaks do not separate tokens. Keywords
''' are recognised only as whole space-delimited tokens.
''' </summary>
Public Class clsSQLParser
    Public Enum enumQueryType
        Create
        Delete
        Drop
        Insert
        [Select]
        Update

        'Used when an unsupported query type is discovered.
        Unknown
        'Used when a base error is encountered during parsing.
        ParseError
    End Enum

    Private SQLString As String = Nothing
    Private SQLTokens() As String = Nothing
    Private _LastParseError As String = ""
    Public Property Fields As String = ""
    Public Property From As String = ""
    Public Property Table As String = ""
    Public Property Where As String = ""
    Public Property OrderBy As String
    Public Property GroupBy As String
    Public Property Having As String
    Public Property LastParseError As String
        Get
            Return _LastParseError
        End Get
        Set(value As String)
            _LastParseError = value

            ' Each assignment is also appended to ParseErrors, which keeps the full history
            ' while this property holds the latest one.
            ParseErrors.Add(_LastParseError)
        End Set
    End Property
    Public Property ParseErrors As System.Collections.Generic.List(Of String) = New List(Of String)

    Public Sub New(ByVal SQLString As String)
        Me.SQLString = SQLString

        SQLTokens = SQLString.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Sub

    Public Function QueryType() As enumQueryType
        ' An empty or all-space statement has no tokens and reports ParseError.
        If SQLTokens.Length = 0 Then
            Return enumQueryType.ParseError
        End If

        ' Only the first token decides the type.
        Select Case SQLTokens(0).ToUpper
            Case "CREATE"
                Return enumQueryType.Create
            Case "DELETE"
                Return enumQueryType.Delete
            Case "DROP"
                Return enumQueryType.Drop
            Case "INSERT"
                Return enumQueryType.Insert
            Case "SELECT"
                Return enumQueryType.Select
            Case "UPDATE"
                Return enumQueryType.Update

            Case Else
                Return enumQueryType.Unknown
        End Select
    End Function

    Public Function ParseSelect() As Boolean
        'Returns True if parse successful or False if an error encountered.

        'Ensure there are sufficient data before proceeding.
        If QueryType() <> enumQueryType.Select Then
            Return False
        End If

        'Basic implementation of SELECT parsing to populate FIELDS, FROM and WHERE components of the base query. This is not a complete implementation
        'and is only intended to provide a basic filter set on certain database browse procedures. Ignores DISTINCT/UNIQUE/ALL tokens.
        For TokenNum As Integer = 0 To SQLTokens.Length - 1
            Select Case SQLTokens(TokenNum).ToUpper
                Case "SELECT"
                    Fields = ParsePhrase(TokenNum, {"DISTINCT", "UNIQUE", "ALL"}, {"FROM", "INTO"})
                    If Fields = "" Then
                        LastParseError = "Unable to parse field list."
                        Return False
                    End If

                Case "INTO"
                    LastParseError = "SELECT INTO queries are not supported."
                    Return False

                Case "FROM"
                    From = ParsePhrase(TokenNum, Nothing, {"WHERE", "GROUP", "HAVING", "ORDER", "UNION"})
                    ' The table comes from the start of the FROM phrase.
                    If From <> "" Then
                        If From.StartsWith("(") Then
                            ' "(SELECT a FROM b) t" gives "(SELECT a FROM b)", cut at the
                            ' first closing parenthesis, so nested parentheses end it early.
                            Table = From.Substring(0, From.IndexOf(")") + 1)
                        ElseIf From.StartsWith("[") Then
                            Table = From.Substring(0, From.IndexOf("]") + 1)
                        ElseIf From.StartsWith("""") Then
                            ' The search starts at index 1 so the opening quote is not taken
                            ' as the closing one.
                            Table = From.Substring(0, From.IndexOf("""", 1) + 1)
                        Else
                            Dim words As String() = From.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

                            ' "Orders o" gives Orders. "Orders AS o" and "Orders o, Items i"
                            ' have more than two words and are rejected.
                            If words.Length <= 2 Then
                                Table = words(0)
                            Else
                                LastParseError = "Unable to parse table in FROM list: " & From
                                Return False
                            End If
                        End If
                    Else
                        LastParseError = "Unable to parse FROM list."
                        Return False
                    End If

                Case "WHERE"
                    Where = ParsePhrase(TokenNum, Nothing, {"GROUP", "HAVING", "ORDER", "UNION"})

                Case "GROUP"
                    'Synchronize Tokencounter with start of parse.
                    TokenNum += 1

                    GroupBy = ParsePhrase(TokenNum, Nothing, {"HAVING", "ORDER", "UNION"})

                Case "HAVING"
                    Having = ParsePhrase(TokenNum, Nothing, {"ORDER", "UNION"})

                Case "ORDER"
                    'Synchronize tokencounter with start of parse.
                    TokenNum += 1

                    OrderBy = ParsePhrase(TokenNum, Nothing, {"UNION"})
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Collects tokens after tokenNum until a following keyword comes next at parenthesis depth
    ''' zero, or the tokens run out. It leaves tokenNum on the last collected token, so the
    ''' caller's loop increment lands on the ending keyword.
    ''' </summary>
    Private Function ParsePhrase(ByRef tokenNum As Integer, IgnoredTokens As String(), FollowingTokens As String()) As String
        Dim Phrase As String = ""

        Dim ParsedIgnoredTokens As New List(Of String)
        If IgnoredTokens IsNot Nothing Then ParsedIgnoredTokens.AddRange(IgnoredTokens)
        Dim ParsedFollowingTokens As New List(Of String)
        If FollowingTokens IsNot Nothing Then ParsedFollowingTokens.AddRange(FollowingTokens)

        Dim ParenCheck As Integer = 0

        Do
            ' Advances before reading, so the keyword at the starting position is never part
            ' of the phrase; a keyword that ends the statement gives an empty phrase.
            tokenNum += 1
            If tokenNum > SQLTokens.Length - 1 Then Return Phrase

            'Skip ignored token.
            For Each Token As String In ParsedIgnoredTokens
                If Token.Equals(SQLTokens(tokenNum), StringComparison.InvariantCultureIgnoreCase) Then
                    Continue Do
                End If
            Next

            'Add token to phrase list.
            If Not ParsedIgnoredTokens.Contains(SQLTokens(tokenNum).ToUpper) Then
                Phrase &= IIf(Phrase = "", "", " ") & SQLTokens(tokenNum)
            End If

            'Check for end of token list
            If tokenNum >= SQLTokens.Length - 1 Then
                Return Phrase
            End If

            ' Depth is counted per token, not per character. A token holding both "(" and ")"
            ' leaves the depth unchanged.
            If SQLTokens(tokenNum).Contains("(") Then
                ParenCheck += 1
            End If

            If SQLTokens(tokenNum).Contains(")") Then
                ParenCheck -= 1
            End If

            ' Keywords inside parentheses, such as a subquery's FROM, do not end the phrase.
            If ParsedFollowingTokens.Contains(SQLTokens(tokenNum + 1).ToUpper) AndAlso ParenCheck = 0 Then
                Exit Do
            End If
        Loop

        Return Phrase
    End Function
End Class
