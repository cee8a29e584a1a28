''' <summary>
''' Splits one line of SQL into coloured tokens for the rich-edit query editor. The state carries
''' an open block comment, string, quoted identifier or Access date literal on to the next line.
''' With a highlighted word only that word is shown as a keyword; filter mode knows only the
''' words of a DataSet filter expression. {?Name}, @name and :name are parameters; any other
''' {...} is a VDM token.
''' </summary>
Friend NotInheritable Class SqlSyntaxTokenizer

    ''' <summary>
    ''' Matched case-insensitively, and consulted only when no highlighted word is given and filter
    ''' mode is off.
    ''' </summary>
    Private Shared ReadOnly SqlKeywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IN", "IS", "NULL", "LIKE", "BETWEEN", "EXISTS", "AS", "ON",
        "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "APPLY", "UNION", "ALL", "DISTINCT", "TOP", "GROUP",
        "BY", "HAVING", "ORDER", "ASC", "DESC", "CASE", "WHEN", "THEN", "ELSE", "END", "INSERT", "INTO", "VALUES",
        "UPDATE", "SET", "DELETE", "CREATE", "ALTER", "DROP", "TABLE", "VIEW", "INDEX", "WITH", "OVER", "PARTITION",
        "LIMIT", "OFFSET", "FETCH", "NEXT", "ROWS", "ONLY", "EXCEPT", "INTERSECT", "TRUE", "FALSE", "DECLARE", "BEGIN",
        "EXEC", "EXECUTE", "PROCEDURE", "FUNCTION", "RETURN", "IF", "WHILE", "TRANSFORM", "PIVOT", "UNPIVOT", "ESCAPE"}

    ''' <summary>
    ''' In filter mode this set replaces SqlKeywords, and data types are not checked at all.
    ''' </summary>
    Private Shared ReadOnly FilterKeywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "AND", "OR", "NOT", "IN", "IS", "NULL", "LIKE", "BETWEEN", "TRUE", "FALSE"}

    Private Shared ReadOnly DataTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "INT", "INTEGER", "SMALLINT", "BIGINT", "TINYINT", "BIT", "DECIMAL", "NUMERIC", "NUMBER", "MONEY", "FLOAT",
        "REAL", "DOUBLE", "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "VARCHAR2", "NVARCHAR2", "TEXT", "NTEXT", "MEMO",
        "DATE", "DATETIME", "DATETIME2", "SMALLDATETIME", "TIME", "TIMESTAMP", "BINARY", "VARBINARY", "IMAGE",
        "UNIQUEIDENTIFIER", "BOOLEAN", "CURRENCY", "LONG", "SINGLE", "BYTE", "XML"}

    ''' <summary>
    ''' The class has only shared members, so it is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The state comes in from the previous line and goes out for the next one, so lines must be
    ''' tokenized in order. Whitespace yields no token. For example, the line 'it''s gives one
    ''' StringLiteral token at 0 with length 6, and the state stays SingleQuotedString because the
    ''' closing quote is never found.
    ''' </summary>
    Public Shared Function Tokenize(text As String, ByRef state As SqlTokenizerState, accessDb As Boolean, highlightedWord As String, filterMode As Boolean) As List(Of SqlTextToken)
        Dim tokens As New List(Of SqlTextToken)()
        ' A Nothing line skips the loop, returning no tokens and leaving the state as it was.
        Dim n = If(text, "").Length
        Dim i = 0
        While i < n
            Dim start = i
            ' An open construct from an earlier line consumes text up to its closer, or to the
            ' line end. Continue While then resumes normal scanning after the closer.
            Select Case state
                Case SqlTokenizerState.BlockComment
                    i = CloseAt(text, i, "*/", state)
                    tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.Comment))
                    Continue While
                Case SqlTokenizerState.SingleQuotedString
                    i = CloseQuoted(text, i, "'"c, state)
                    tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.StringLiteral))
                    Continue While
                Case SqlTokenizerState.DoubleQuotedIdentifier
                    i = CloseQuoted(text, i, """"c, state)
                    tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.Identifier))
                    Continue While
                Case SqlTokenizerState.AccessDateLiteral
                    i = CloseAt(text, i, "#", state)
                    tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.StringLiteral))
                    Continue While
            End Select

            Dim c = text(i)
            ' ChrW(0) stands in past the line end, so the two-character checks below fail without
            ' extra bounds tests.
            Dim nextChar = If(i + 1 < n, text(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nextChar = "-"c Then
                ' A line comment takes the rest of the line and never changes the state.
                tokens.Add(New SqlTextToken(i, n - i, SqlTokenKind.Comment))
                i = n
            ElseIf c = "/"c AndAlso nextChar = "*"c Then
                state = SqlTokenizerState.BlockComment
                i = CloseAt(text, i + 2, "*/", state)
                tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.Comment))
            ElseIf c = "'"c Then
                state = SqlTokenizerState.SingleQuotedString
                i = CloseQuoted(text, i + 1, "'"c, state)
                tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.StringLiteral))
            ElseIf c = """"c Then
                state = SqlTokenizerState.DoubleQuotedIdentifier
                i = CloseQuoted(text, i + 1, """"c, state)
                tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.Identifier))
            ElseIf c = "#"c AndAlso accessDb Then
                state = SqlTokenizerState.AccessDateLiteral
                i = CloseAt(text, i + 1, "#", state)
                tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.StringLiteral))
            ElseIf c = "["c OrElse c = "`"c Then
                ' Unlike quoted strings, bracketed and backtick identifiers never carry over to
                ' the next line. An unclosed one runs to the line end with the state unchanged.
                Dim close = text.IndexOf(If(c = "["c, "]"c, "`"c), i + 1)
                i = If(close < 0, n, close + 1)
                tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.Identifier))
            ElseIf c = "{"c Then
                Dim close = text.IndexOf("}"c, i + 1)
                i = If(close < 0, n, close + 1)
                ' Only the character right after the brace decides the kind: {?Name} is a
                ' Parameter and {Name} is a VdmToken.
                tokens.Add(New SqlTextToken(start, i - start, If(nextChar = "?"c, SqlTokenKind.Parameter, SqlTokenKind.VdmToken)))
            ElseIf (c = "@"c OrElse c = ":"c) AndAlso (Char.IsLetter(nextChar) OrElse nextChar = "_"c OrElse nextChar = "@"c) Then
                i = WordEnd(text, i + 1)
                tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.Parameter))
            ElseIf c = "?"c Then
                i += 1
                tokens.Add(New SqlTextToken(start, 1, SqlTokenKind.Parameter))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nextChar)) Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "."c)
                    i += 1
                End While
                tokens.Add(New SqlTextToken(start, i - start, SqlTokenKind.Number))
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                i = WordEnd(text, i)
                Dim word = text.Substring(start, i - start)
                tokens.Add(New SqlTextToken(start, i - start, ClassifyWord(word, text, i, highlightedWord, filterMode)))
            Else
                i += 1
                tokens.Add(New SqlTextToken(start, 1, SqlTokenKind.Operator))
            End If
        End While
        Return tokens
    End Function

    Private Shared Function ClassifyWord(word As String, text As String, wordEnd As Integer, highlightedWord As String, filterMode As Boolean) As SqlTokenKind
        If Not String.IsNullOrEmpty(highlightedWord) Then
            Return If(String.Equals(word, highlightedWord, StringComparison.OrdinalIgnoreCase), SqlTokenKind.Keyword, SqlTokenKind.PlainText)
        End If
        ' Keywords are tested before the parenthesis check, so EXISTS ( stays a Keyword.
        If If(filterMode, FilterKeywords, SqlKeywords).Contains(word) Then Return SqlTokenKind.Keyword
        ' Checked before the parenthesis test, so VARCHAR(50) is a DataType rather than a
        ' Function.
        If Not filterMode AndAlso DataTypes.Contains(word) Then Return SqlTokenKind.DataType
        ' A word followed (after any blanks) by an opening parenthesis is a function call.
        Dim j = wordEnd
        ' Only spaces are skipped, not tabs. A parenthesis on a following line is never seen,
        ' because each call sees one line.
        While j < text.Length AndAlso text(j) = " "c
            j += 1
        End While
        If j < text.Length AndAlso text(j) = "("c Then Return SqlTokenKind.Function
        Return SqlTokenKind.Identifier
    End Function

    Private Shared Function WordEnd(text As String, i As Integer) As Integer
        ' The first character was already checked by the caller; later characters may also be
        ' digits, _, $ or @.
        While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "_"c OrElse text(i) = "$"c OrElse text(i) = "@"c)
            i += 1
        End While
        Return i
    End Function

    ''' <summary>The index after the closing text, or the line end with the state left open.</summary>
    Private Shared Function CloseAt(text As String, i As Integer, closing As String, ByRef state As SqlTokenizerState) As Integer
        ' When the closer is missing, the state is left untouched, so the construct continues on
        ' the next line.
        Dim close = text.IndexOf(closing, i, StringComparison.Ordinal)
        If close < 0 Then Return text.Length
        state = SqlTokenizerState.Normal
        Return close + closing.Length
    End Function

    ''' <summary>Like CloseAt, but a doubled quote stands for one quote inside the literal.</summary>
    Private Shared Function CloseQuoted(text As String, i As Integer, quote As Char, ByRef state As SqlTokenizerState) As Integer
        ' For example, in a'' b' scanned from index 1, the doubled quote at index 2 is skipped as
        ' one quote, and the result is 6, just past the final quote.
        While i < text.Length
            If text(i) = quote Then
                If i + 1 < text.Length AndAlso text(i + 1) = quote Then
                    i += 2
                    Continue While
                End If
                state = SqlTokenizerState.Normal
                Return i + 1
            End If
            i += 1
        End While
        Return text.Length
    End Function

End Class
