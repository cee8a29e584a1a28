' Reflows a SQL string into an indented, multi-line layout for display in an editor.
' FormatForEditor drives the pipeline. Text that holds a -- line comment only gets its line
' endings unified. Otherwise, whitespace outside literals, quoted or bracketed identifiers and
' block comments is collapsed, the text is split into tokens, and one pass over the tokens writes
' clause keywords, commas and parentheses into a StringBuilder. The emitting helpers share that
' builder and a lineStart offset, passed ByRef where they move it, which marks where the current
' line's content begins after its indent. Option Compare Text makes the = comparisons on strings
' here ignore case.
Option Compare Text

Imports System.Text

Friend NotInheritable Class SqlDisplayFormatter

    ''' <summary>
    ''' Tracks which top-level clause the formatter is in, so commas and AND/OR know whether to
    ''' break lines. Only the select list, GROUP BY and ORDER BY put each comma-separated item on
    ''' its own line, and only WHERE, ON and HAVING break before AND/OR.
    ''' </summary>
    Private Enum SqlClause
        None
        WithClause
        SelectList
        FromClause
        JoinClause
        OnClause
        WhereClause
        GroupByClause
        HavingClause
        OrderByClause
        UnionClause
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing or whitespace-only input. Example: "select a,b from t where x=1 and
    ''' y=2" becomes the lines "SELECT", "    a,", "    b", "FROM t", "WHERE x=1", "    AND y=2".
    ''' The keywords come out upper-cased because the clause branches write their constants rather
    ''' than the input token.
    ''' </summary>
    Public Shared Function FormatForEditor(sql As String) As String
        ' A -- comment runs to the end of its line, so collapsing newlines would pull the
        ' following SQL into the comment. Such text is returned with only its line endings unified
        ' and its ends trimmed.
        If ContainsSqlLineComment(sql) Then
            Return NormalizeLineEndings(sql)
        End If

        Dim normalizedSql = NormalizeWhitespacePreservingLiterals(sql)
        If String.IsNullOrWhiteSpace(normalizedSql) Then
            Return ""
        End If

        Dim tokens = Tokenize(normalizedSql)
        If tokens.Count = 0 Then
            Return normalizedSql.Trim()
        End If

        Dim builder As New StringBuilder()
        Dim currentClause = SqlClause.None
        ' Current parenthesis depth, never below zero. Clause keywords, joins and unions are
        ' recognised only at depth 0.
        Dim indentLevel = 0
        ' Builder offset where the current line's content starts, just after its indent. When
        ' builder.Length equals lineStart the line is still empty, which the helpers use to avoid
        ' blank lines and leading spaces.
        Dim lineStart = 0
        ' Indexed by parenthesis depth, with entry 0 unused. An entry becomes True once a block
        ' comment appears at that depth, which switches that depth and every deeper one to
        ' multi-line layout.
        Dim parenthesisMultiline As New List(Of Boolean)
        ' AppendOpeningParenthesis reads previousUpper to decide whether a space goes before "(".
        Dim previousToken = ""
        Dim previousUpper = ""

        Dim index = 0
        While index < tokens.Count
            Dim token = tokens(index)
            Dim tokenUpper = token.ToUpperInvariant()

            ' Commas arrive from Tokenize as their own tokens. AppendText drops a space left
            ' before the comma. The comma then ends the line only for top-level select, GROUP BY
            ' and ORDER BY lists; inside parentheses, as in COUNT(a, b), and in other clauses it
            ' is followed by one space.
            If IsComma(token) Then
                AppendText(builder, ",", lineStart)
                previousToken = token
                previousUpper = tokenUpper

                Select Case currentClause
                    Case SqlClause.SelectList, SqlClause.GroupByClause, SqlClause.OrderByClause
                        If indentLevel = 0 Then
                            StartIndentedLine(builder, 1, lineStart)
                        Else
                            AppendSpace(builder)
                        End If
                    Case Else
                        AppendSpace(builder)
                End Select

                index += 1
                Continue While
            End If

            ' A new parenthesis level starts in single-line layout; only a block comment inside it
            ' switches it.
            If IsOpeningParenthesis(token) Then
                AppendOpeningParenthesis(builder, previousToken, previousUpper, lineStart)
                indentLevel += 1
                SetParenthesisMultiline(parenthesisMultiline, indentLevel, False)
                previousToken = token
                previousUpper = tokenUpper
                index += 1
                Continue While
            End If

            ' An unmatched ")" is still written but leaves the depth at zero, so later keywords
            ' are still treated as top-level.
            If IsClosingParenthesis(token) Then
                AppendText(builder, ")", lineStart)
                ' Clearing the flag of the level being closed keeps a later parenthesis at the
                ' same depth from inheriting multi-line layout.
                If indentLevel > 0 Then
                    SetParenthesisMultiline(parenthesisMultiline, indentLevel, False)
                End If

                If indentLevel > 0 Then
                    indentLevel -= 1
                End If

                previousToken = token
                previousUpper = tokenUpper
                index += 1
                Continue While
            End If

            ' A block comment inside parentheses goes on its own line, one level deeper than the
            ' depth. From then on, this level and any nested one put subquery keywords and
            ' AND/OR/CASE parts on separate lines. At depth 0 a block comment instead falls
            ' through to the ordinary token path.
            If indentLevel > 0 AndAlso IsBlockCommentToken(token) Then
                SetParenthesisMultiline(parenthesisMultiline, indentLevel, True)
                StartLineIfNeeded(builder, indentLevel + 1, lineStart)
                AppendBlockComment(builder, token, indentLevel + 1, lineStart)
                ' A fresh line always follows the comment, so the next token cannot land on the
                ' comment's closing line.
                StartIndentedLine(builder, indentLevel + 1, lineStart)
                previousToken = token
                previousUpper = tokenUpper
                index += 1
                Continue While
            End If

            ' This branch runs only once a block comment has switched this level or an enclosing
            ' one. Subquery keywords then begin a line at depth+1 and keep their input case,
            ' because AppendTokenPhrase copies the tokens as they are while the match itself
            ' ignores case.
            If indentLevel > 0 AndAlso IsCurrentOrParentMultilineExpression(parenthesisMultiline, indentLevel) Then
                Dim subqueryPhrase = MatchAnyPhrase(tokens, index, {"SELECT", "FROM", "WHERE", "GROUP BY", "HAVING", "ORDER BY"})
                If subqueryPhrase IsNot Nothing Then
                    StartLineIfNeeded(builder, indentLevel + 1, lineStart)
                    ' Number of tokens the phrase spans, e.g. 2 for "GROUP BY", used both to copy
                    ' them and to advance index.
                    Dim subqueryTokenCount = subqueryPhrase.Split(" "c).Length
                    AppendTokenPhrase(builder, tokens, index, subqueryTokenCount)
                    AppendSpace(builder)
                    previousToken = subqueryPhrase
                    previousUpper = subqueryPhrase
                    index += subqueryTokenCount
                    Continue While
                End If

                If String.Equals(tokenUpper, "AND", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(tokenUpper, "OR", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(tokenUpper, "WHEN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(tokenUpper, "THEN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(tokenUpper, "ELSE", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(tokenUpper, "END", StringComparison.OrdinalIgnoreCase) Then

                    ' END lines up one level deeper than the depth and the other keywords two
                    ' levels deeper. At depth 1, END therefore starts at 8 spaces and WHEN or AND
                    ' at 12.
                    Dim multilineIndentLevel = If(String.Equals(tokenUpper, "END", StringComparison.OrdinalIgnoreCase), indentLevel + 1, indentLevel + 2)
                    StartLineIfNeeded(builder, multilineIndentLevel, lineStart)
                    AppendToken(builder, token, previousToken, previousUpper, lineStart)
                    previousToken = token
                    previousUpper = tokenUpper
                    index += 1
                    Continue While
                End If
            End If

            ' The top-level branches below write the keyword's upper-case constant on a new line
            ' at column 0 (ON one level in). Inside parentheses that are not multi-line, the same
            ' words fall through and are appended as ordinary tokens in their input case.
            If indentLevel = 0 AndAlso TryMatchPhrase(tokens, index, "WITH") Then
                StartClause(builder, "WITH", 0, lineStart)
                currentClause = SqlClause.WithClause
                previousToken = "WITH"
                previousUpper = "WITH"
                index += 1
                Continue While
            End If

            ' The first select item starts on its own indented line, matching the layout commas
            ' give to later items.
            If indentLevel = 0 AndAlso TryMatchPhrase(tokens, index, "SELECT") Then
                StartClause(builder, "SELECT", 0, lineStart)
                currentClause = SqlClause.SelectList
                StartIndentedLine(builder, 1, lineStart)
                previousToken = "SELECT"
                previousUpper = "SELECT"
                index += 1
                Continue While
            End If

            If indentLevel = 0 AndAlso TryMatchPhrase(tokens, index, "FROM") Then
                StartClause(builder, "FROM", 0, lineStart)
                currentClause = SqlClause.FromClause
                previousToken = "FROM"
                previousUpper = "FROM"
                index += 1
                Continue While
            End If

            ' A phrase matches only when each of its words is a consecutive token, so "LEFT OUTER
            ' JOIN" is found by its own entry and never by "LEFT JOIN". A bare JOIN is tried last.
            Dim joinPhrase = MatchAnyPhrase(tokens, index, {
                "INNER JOIN",
                "LEFT OUTER JOIN",
                "RIGHT OUTER JOIN",
                "FULL OUTER JOIN",
                "LEFT JOIN",
                "RIGHT JOIN",
                "FULL JOIN",
                "CROSS JOIN",
                "JOIN"})
            If indentLevel = 0 AndAlso joinPhrase IsNot Nothing Then
                StartClause(builder, joinPhrase, 0, lineStart)
                currentClause = SqlClause.JoinClause
                previousToken = joinPhrase
                previousUpper = joinPhrase
                ' Advance by the phrase's word count, e.g. 3 for "LEFT OUTER JOIN".
                index += joinPhrase.Split(" "c).Length
                Continue While
            End If

            ' ON starts its own line, indented one level under its join.
            If indentLevel = 0 AndAlso TryMatchPhrase(tokens, index, "ON") Then
                StartClause(builder, "ON", 1, lineStart)
                currentClause = SqlClause.OnClause
                previousToken = "ON"
                previousUpper = "ON"
                index += 1
                Continue While
            End If

            If indentLevel = 0 AndAlso TryMatchPhrase(tokens, index, "WHERE") Then
                StartClause(builder, "WHERE", 0, lineStart)
                currentClause = SqlClause.WhereClause
                previousToken = "WHERE"
                previousUpper = "WHERE"
                index += 1
                Continue While
            End If

            ' "GROUP" and "BY" are separate tokens, so index advances by 2.
            If indentLevel = 0 AndAlso TryMatchPhrase(tokens, index, "GROUP BY") Then
                StartClause(builder, "GROUP BY", 0, lineStart)
                currentClause = SqlClause.GroupByClause
                previousToken = "GROUP BY"
                previousUpper = "GROUP BY"
                index += 2
                Continue While
            End If

            If indentLevel = 0 AndAlso TryMatchPhrase(tokens, index, "HAVING") Then
                StartClause(builder, "HAVING", 0, lineStart)
                currentClause = SqlClause.HavingClause
                previousToken = "HAVING"
                previousUpper = "HAVING"
                index += 1
                Continue While
            End If

            If indentLevel = 0 AndAlso TryMatchPhrase(tokens, index, "ORDER BY") Then
                StartClause(builder, "ORDER BY", 0, lineStart)
                currentClause = SqlClause.OrderByClause
                previousToken = "ORDER BY"
                previousUpper = "ORDER BY"
                index += 2
                Continue While
            End If

            ' UNION ALL must come before UNION. MatchAnyPhrase returns the first hit, and UNION
            ' alone would leave ALL as an ordinary token after it.
            Dim unionPhrase = MatchAnyPhrase(tokens, index, {
                "UNION ALL",
                "UNION",
                "INTERSECT",
                "EXCEPT"})
            If indentLevel = 0 AndAlso unionPhrase IsNot Nothing Then
                StartClause(builder, unionPhrase, 0, lineStart)
                currentClause = SqlClause.UnionClause
                previousToken = unionPhrase
                previousUpper = unionPhrase
                index += unionPhrase.Split(" "c).Length
                Continue While
            End If

            ' AND/OR in these clauses start a line indented one level and are written upper-cased
            ' from tokenUpper.
            If currentClause = SqlClause.WhereClause OrElse currentClause = SqlClause.OnClause OrElse currentClause = SqlClause.HavingClause Then
                If String.Equals(tokenUpper, "AND", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(tokenUpper, "OR", StringComparison.OrdinalIgnoreCase) Then

                    StartClause(builder, tokenUpper, 1, lineStart)
                    previousToken = token
                    previousUpper = tokenUpper
                    index += 1
                    Continue While
                End If
            End If

            ' Everything else, such as identifiers, operators, literals and block comments outside
            ' parentheses, is appended with at most one separating space.
            AppendToken(builder, token, previousToken, previousUpper, lineStart)
            previousToken = token
            previousUpper = tokenUpper
            index += 1
        End While

        ' Trim removes what a trailing keyword leaves behind: a lone "select" produces "SELECT"
        ' plus a line break and indent, which trim to "SELECT".
        Return builder.ToString().Trim()
    End Function

    Private Shared Function ContainsSqlLineComment(sql As String) As Boolean
        Dim text = If(sql, "")
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim inSingleQuote = False
        Dim inDoubleQuote = False
        Dim inBracket = False
        Dim inBlockComment = False

        Dim index = 0
        While index < text.Length
            Dim current = text(index)

            If inBlockComment Then
                If current = "*"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "/"c Then
                    index += 2
                    inBlockComment = False
                    Continue While
                End If

                index += 1
                Continue While
            End If

            If inSingleQuote Then
                If current = "'"c Then
                    ' A doubled '' inside a literal is an escaped quote, not its end, so 'it''s'
                    ' stays one literal.
                    If index + 1 < text.Length AndAlso text(index + 1) = "'"c Then
                        index += 2
                        Continue While
                    End If

                    inSingleQuote = False
                End If

                index += 1
                Continue While
            End If

            If inDoubleQuote Then
                If current = """"c Then inDoubleQuote = False
                index += 1
                Continue While
            End If

            If inBracket Then
                If current = "]"c Then inBracket = False
                index += 1
                Continue While
            End If

            If current = "'"c Then
                inSingleQuote = True
                index += 1
                Continue While
            End If

            If current = """"c Then
                inDoubleQuote = True
                index += 1
                Continue While
            End If

            If IsBracketIdentifierStart(text, index) Then
                inBracket = True
                index += 1
                Continue While
            End If

            If current = "-"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "-"c Then
                Return True
            End If

            If current = "/"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "*"c Then
                inBlockComment = True
                index += 2
                Continue While
            End If

            index += 1
        End While

        Return False
    End Function

    ''' <summary>
    ''' Unifies CRLF, lone CR and LF to CRLF and trims the ends. CRLF is replaced first so it does
    ''' not turn into two line breaks.
    ''' </summary>
    Private Shared Function NormalizeLineEndings(sql As String) As String
        Dim text = (If(sql, "")).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""
        Return text.Replace(vbLf, vbCrLf)
    End Function

    ''' <summary>
    ''' Copies the text, turning each run of whitespace outside literals, quoted and bracketed
    ''' identifiers and block comments into one space. Whitespace inside those is copied unchanged,
    ''' newlines included. Leading whitespace is dropped because pendingSpace stays False while the
    ''' builder is empty. Example: "SELECT  a,\r\n  b" becomes "SELECT a, b".
    ''' </summary>
    Private Shared Function NormalizeWhitespacePreservingLiterals(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Dim builder As New StringBuilder(sql.Length)
        Dim inSingleQuote = False
        Dim inDoubleQuote = False
        Dim inBracket = False
        Dim inBlockComment = False
        Dim pendingSpace = False

        Dim index = 0
        While index < sql.Length
            Dim current = sql(index)

            If inBlockComment Then
                builder.Append(current)
                If current = "*"c AndAlso index + 1 < sql.Length AndAlso sql(index + 1) = "/"c Then
                    builder.Append("/"c)
                    index += 1
                    inBlockComment = False
                End If

                index += 1
                Continue While
            End If

            If inSingleQuote Then
                builder.Append(current)
                If current = "'"c Then
                    If index + 1 < sql.Length AndAlso sql(index + 1) = "'"c Then
                        builder.Append("'"c)
                        index += 1
                    Else
                        inSingleQuote = False
                    End If
                End If

                index += 1
                Continue While
            End If

            If inDoubleQuote Then
                builder.Append(current)
                If current = """"c Then inDoubleQuote = False
                index += 1
                Continue While
            End If

            If inBracket Then
                builder.Append(current)
                If current = "]"c Then inBracket = False
                index += 1
                Continue While
            End If

            If Char.IsWhiteSpace(current) Then
                pendingSpace = builder.Length > 0
                index += 1
                Continue While
            End If

            ' The collapsed space is written only when a non-space character follows, so a
            ' trailing run produces nothing.
            If pendingSpace AndAlso builder.Length > 0 Then
                builder.Append(" "c)
                pendingSpace = False
            End If

            If current = "/"c AndAlso index + 1 < sql.Length AndAlso sql(index + 1) = "*"c Then
                builder.Append("/"c)
                builder.Append("*"c)
                index += 1
                inBlockComment = True
                index += 1
                Continue While
            End If

            builder.Append(current)
            Select Case current
                Case "'"c
                    inSingleQuote = True
                Case """"c
                    inDoubleQuote = True
                Case "["c
                    ' A [ counts as a bracketed identifier only when IsBracketIdentifierStart
                    ' accepts it; otherwise whitespace after it is still collapsed.
                    If IsBracketIdentifierStart(sql, index) Then inBracket = True
            End Select

            index += 1
        End While

        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Whitespace separates tokens, and commas and parentheses always become single-character
    ''' tokens. Each literal, quoted identifier, bracketed identifier and block comment becomes one
    ''' token including its delimiters, ended as soon as its closing character is read. Example:
    ''' "COUNT(x),'a b'" gives "COUNT", "(", "x", ")", "," and "'a b'".
    ''' </summary>
    Private Shared Function Tokenize(sql As String) As List(Of String)
        Dim tokens As New List(Of String)
        Dim current As New StringBuilder()
        Dim inSingleQuote = False
        Dim inDoubleQuote = False
        Dim inBracket = False
        Dim inBlockComment = False

        Dim index = 0
        While index < sql.Length
            Dim letter = sql(index)

            If inBlockComment Then
                current.Append(letter)
                If letter = "*"c AndAlso index + 1 < sql.Length AndAlso sql(index + 1) = "/"c Then
                    current.Append("/"c)
                    index += 1
                    inBlockComment = False
                    AddToken(tokens, current)
                End If

                index += 1
                Continue While
            End If

            If inSingleQuote Then
                current.Append(letter)
                If letter = "'"c Then
                    If index + 1 < sql.Length AndAlso sql(index + 1) = "'"c Then
                        current.Append("'"c)
                        index += 1
                    Else
                        inSingleQuote = False
                        AddToken(tokens, current)
                    End If
                End If

                index += 1
                Continue While
            End If

            If inDoubleQuote Then
                current.Append(letter)
                If letter = """"c Then
                    inDoubleQuote = False
                    AddToken(tokens, current)
                End If

                index += 1
                Continue While
            End If

            If inBracket Then
                current.Append(letter)
                If letter = "]"c Then
                    inBracket = False
                    AddToken(tokens, current)
                End If

                index += 1
                Continue While
            End If

            If Char.IsWhiteSpace(letter) Then
                AddToken(tokens, current)
                index += 1
                Continue While
            End If

            If letter = "/"c AndAlso index + 1 < sql.Length AndAlso sql(index + 1) = "*"c Then
                AddToken(tokens, current)
                current.Append("/"c)
                current.Append("*"c)
                index += 1
                inBlockComment = True
                index += 1
                Continue While
            End If

            ' A quote in the middle of a word flushes the pending text, so the literal is its own
            ' token, unless the quote follows a letter, which keeps prefixed literals such as N'x'
            ' together.
            If letter = "'"c Then
                If current.Length = 0 OrElse Not Char.IsLetter(current(current.Length - 1)) Then
                    AddToken(tokens, current)
                End If
                current.Append(letter)
                inSingleQuote = True
                index += 1
                Continue While
            End If

            If letter = """"c Then
                AddToken(tokens, current)
                current.Append(letter)
                inDoubleQuote = True
                index += 1
                Continue While
            End If

            ' A bracketed identifier also flushes pending text, so dbo.[t] yields "dbo." and
            ' "[t]".
            If IsBracketIdentifierStart(sql, index) Then
                AddToken(tokens, current)
                current.Append(letter)
                inBracket = True
                index += 1
                Continue While
            End If

            If letter = ","c OrElse letter = "("c OrElse letter = ")"c Then
                AddToken(tokens, current)
                tokens.Add(CStr(letter))
                index += 1
                Continue While
            End If

            current.Append(letter)
            index += 1
        End While

        ' Flush the last word, since no delimiter follows it.
        AddToken(tokens, current)
        Return tokens
    End Function

    ''' <summary>
    ''' Empty builders are skipped, so consecutive delimiters never add empty tokens.
    ''' </summary>
    Private Shared Sub AddToken(tokens As List(Of String), builder As StringBuilder)
        If builder.Length = 0 Then Return

        tokens.Add(builder.ToString())
        builder.Clear()
    End Sub

    ''' <summary>
    ''' Returns the first phrase, in the given order, that matches at startIndex, or Nothing.
    ''' Callers list longer phrases before their prefixes.
    ''' </summary>
    Private Shared Function MatchAnyPhrase(tokens As IList(Of String), startIndex As Integer, phrases As IEnumerable(Of String)) As String
        For Each phrase In phrases
            If TryMatchPhrase(tokens, startIndex, phrase) Then Return phrase
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Compares each space-separated word of the phrase with the next token, ignoring case
    ''' ordinally. Returns False when fewer tokens remain than the phrase has words, e.g. "ORDER" as
    ''' the last token does not match "ORDER BY".
    ''' </summary>
    Private Shared Function TryMatchPhrase(tokens As IList(Of String), startIndex As Integer, phrase As String) As Boolean
        Dim parts = phrase.Split(" "c)
        If startIndex + parts.Length > tokens.Count Then Return False

        For partIndex = 0 To parts.Length - 1
            If Not String.Equals(tokens(startIndex + partIndex), parts(partIndex), StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Ends the current line (dropping one trailing space), indents four spaces per level, and
    ''' writes the keyword plus a space. lineStart then points at the keyword, so the line counts as
    ''' non-empty. No line break goes before the very first clause, so the output does not start
    ''' with a blank line.
    ''' </summary>
    Private Shared Sub StartClause(builder As StringBuilder, clauseText As String, indentLevel As Integer, ByRef lineStart As Integer)
        If builder.Length > 0 Then
            TrimTrailingSpace(builder)
            builder.AppendLine()
        End If

        builder.Append(New String(" "c, indentLevel * 4))
        lineStart = builder.Length
        builder.Append(clauseText)
        builder.Append(" "c)
    End Sub

    ''' <summary>
    ''' Works like StartClause without text: afterwards builder.Length equals lineStart, which marks
    ''' the new line as empty.
    ''' </summary>
    Private Shared Sub StartIndentedLine(builder As StringBuilder, indentLevel As Integer, ByRef lineStart As Integer)
        If builder.Length > 0 Then
            TrimTrailingSpace(builder)
            builder.AppendLine()
        End If

        builder.Append(New String(" "c, indentLevel * 4))
        lineStart = builder.Length
    End Sub

    ''' <summary>
    ''' Breaks only when the current line holds something past its indent, so repeated requests
    ''' never leave blank lines.
    ''' </summary>
    Private Shared Sub StartLineIfNeeded(builder As StringBuilder, indentLevel As Integer, ByRef lineStart As Integer)
        If builder Is Nothing OrElse builder.Length <= lineStart Then Return

        StartIndentedLine(builder, indentLevel, lineStart)
    End Sub

    ''' <summary>
    ''' Separates the token with one space unless it is first on its line or follows a space or "(".
    ''' This keeps calls as COUNT(x) rather than COUNT( x).
    ''' </summary>
    Private Shared Sub AppendToken(builder As StringBuilder, token As String, previousToken As String, previousUpper As String, lineStart As Integer)
        If builder.Length > lineStart Then
            Select Case builder(builder.Length - 1)
                Case " "c, "("c
                    ' No extra space before tokens immediately following these characters.
                Case Else
                    builder.Append(" "c)
            End Select
        End If

        builder.Append(token)
    End Sub

    ''' <summary>
    ''' Writes the tokens separated by single spaces, in their original case.
    ''' </summary>
    Private Shared Sub AppendTokenPhrase(builder As StringBuilder, tokens As IList(Of String), startIndex As Integer, tokenCount As Integer)
        For tokenOffset = 0 To tokenCount - 1
            If tokenOffset > 0 Then AppendSpace(builder)
            builder.Append(tokens(startIndex + tokenOffset))
        Next
    End Sub

    Private Shared Sub AppendBlockComment(builder As StringBuilder, token As String, indentLevel As Integer, ByRef lineStart As Integer)
        Dim formattedComment = FormatBlockComment(token, indentLevel)
        builder.Append(formattedComment)

        Dim newLineIndex = formattedComment.LastIndexOf(vbLf, StringComparison.Ordinal)
        If newLineIndex >= 0 Then
            Dim trailingLength = formattedComment.Length - newLineIndex - 1
            lineStart = builder.Length - trailingLength
        End If
    End Sub

    Private Shared Function FormatBlockComment(token As String, indentLevel As Integer) As String
        Dim text = If(token, "")
        If text.Length <= 140 OrElse Not text.StartsWith("/*", StringComparison.Ordinal) OrElse Not text.EndsWith("*/", StringComparison.Ordinal) Then
            Return text
        End If

        Dim commentBody = text.Substring(2, text.Length - 4).Trim()
        If String.IsNullOrWhiteSpace(commentBody) Then Return text

        Dim indent = New String(" "c, indentLevel * 4)
        Dim commentLinePrefix = indent & " * "
        Dim lines = WrapCommentText(commentBody, Math.Max(72, 112 - commentLinePrefix.Length))

        Dim builder As New StringBuilder()
        builder.Append("/*")
        For Each line In lines
            builder.AppendLine()
            builder.Append(commentLinePrefix)
            builder.Append(line)
        Next
        builder.AppendLine()
        builder.Append(indent)
        builder.Append("*/")

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Wraps greedily. Words, split on space, tab, CR and LF with empties dropped, are added while
    ''' the line stays within width, and a word longer than width sits alone on an over-long line.
    ''' At width 10, "aaaa bbbb cc" gives "aaaa bbbb" (9 characters) and "cc", since 9 + 1 + 2 = 12
    ''' exceeds 10.
    ''' </summary>
    Private Shared Function WrapCommentText(text As String, width As Integer) As List(Of String)
        Dim tokens = (If(text, "")).Split({" "c, ChrW(9), ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        Dim result As New List(Of String)
        Dim current As New StringBuilder()

        For Each token In tokens
            If current.Length = 0 Then
                current.Append(token)
            ElseIf current.Length + 1 + token.Length > width Then
                result.Add(current.ToString())
                current.Clear()
                current.Append(token)
            Else
                current.Append(" "c)
                current.Append(token)
            End If
        Next

        If current.Length > 0 Then result.Add(current.ToString())
        Return result
    End Function

    ''' <summary>
    ''' Attaches "(" directly to the preceding text, as in COUNT(, but after IN, EXISTS or NOT
    ''' writes "IN (". No space is added when the line is empty or already ends in a space, as after
    ''' a comma or a clause keyword.
    ''' </summary>
    Private Shared Sub AppendOpeningParenthesis(builder As StringBuilder, previousToken As String, previousUpper As String, lineStart As Integer)
        If builder.Length = 0 Then
            builder.Append("("c)
            Return
        End If

        Dim last = builder(builder.Length - 1)
        If builder.Length > lineStart AndAlso last <> " "c Then
            If String.Equals(previousUpper, "IN", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(previousUpper, "EXISTS", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(previousUpper, "NOT", StringComparison.OrdinalIgnoreCase) Then

                builder.Append(" "c)
            End If
        End If

        builder.Append("("c)
    End Sub

    ''' <summary>
    ''' Before a comma, one space left by the previous step is removed, so the text reads "x,"
    ''' rather than "x ,".
    ''' </summary>
    Private Shared Sub AppendText(builder As StringBuilder, text As String, lineStart As Integer)
        If builder.Length > lineStart AndAlso builder(builder.Length - 1) = " "c AndAlso text = "," Then
            builder.Length -= 1
        End If

        builder.Append(text)
    End Sub

    ''' <summary>
    ''' Adds a space only when the text does not already end in a space or a line feed, so it
    ''' neither doubles spaces nor starts a line with one.
    ''' </summary>
    Private Shared Sub AppendSpace(builder As StringBuilder)
        If builder.Length > 0 AndAlso builder(builder.Length - 1) <> " "c AndAlso CStr(builder(builder.Length - 1)) <> vbLf Then
            builder.Append(" "c)
        End If
    End Sub

    ''' <summary>
    ''' Removes at most one trailing space before a line break.
    ''' </summary>
    Private Shared Sub TrimTrailingSpace(builder As StringBuilder)
        If builder IsNot Nothing AndAlso builder.Length > 0 AndAlso builder(builder.Length - 1) = " "c Then
            builder.Length -= 1
        End If
    End Sub

    ''' <summary>
    ''' Grows the list with False entries until index depth exists, then sets it. Depth 0 and below
    ''' are ignored, so entry 0 stays unused.
    ''' </summary>
    Private Shared Sub SetParenthesisMultiline(parenthesisMultiline As List(Of Boolean), depth As Integer, value As Boolean)
        If depth <= 0 Then Return

        While parenthesisMultiline.Count <= depth
            parenthesisMultiline.Add(False)
        End While

        parenthesisMultiline(depth) = value
    End Sub

    ''' <summary>
    ''' Checks the given depth and every enclosing one down to 1. Math.Min covers depths the list
    ''' never grew to, which read as not multi-line.
    ''' </summary>
    Private Shared Function IsCurrentOrParentMultilineExpression(parenthesisMultiline As IList(Of Boolean), depth As Integer) As Boolean
        If parenthesisMultiline Is Nothing OrElse depth <= 0 Then Return False

        For index = Math.Min(depth, parenthesisMultiline.Count - 1) To 1 Step -1
            If parenthesisMultiline(index) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' A [ starts a bracketed identifier only when followed by something other than whitespace, a
    ''' quote or "(". "[Order]" qualifies, while "[ " and a final "[" do not and are treated as
    ''' ordinary characters.
    ''' </summary>
    Private Shared Function IsBracketIdentifierStart(text As String, index As Integer) As Boolean
        If String.IsNullOrEmpty(text) OrElse index < 0 OrElse index >= text.Length Then Return False
        If text(index) <> "["c Then Return False
        If index + 1 >= text.Length Then Return False

        Dim nextLetter = text(index + 1)
        Return Not Char.IsWhiteSpace(nextLetter) AndAlso nextLetter <> "'"c AndAlso nextLetter <> """"c AndAlso nextLetter <> "("c
    End Function

    Private Shared Function IsComma(token As String) As Boolean
        Return String.Equals(token, ",", StringComparison.Ordinal)
    End Function

    Private Shared Function IsBlockCommentToken(token As String) As Boolean
        Dim text = (If(token, "")).Trim()
        Return text.StartsWith("/*", StringComparison.Ordinal) AndAlso text.EndsWith("*/", StringComparison.Ordinal)
    End Function

    Private Shared Function IsOpeningParenthesis(token As String) As Boolean
        Return String.Equals(token, "(", StringComparison.Ordinal)
    End Function

    Private Shared Function IsClosingParenthesis(token As String) As Boolean
        Return String.Equals(token, ")", StringComparison.Ordinal)
    End Function

End Class
