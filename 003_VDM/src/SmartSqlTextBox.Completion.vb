' Describes the SQL around a caret for code completion: the partial token being typed, any dotted
' qualifier before it, the clause the caret sits in, and the tables the statement references.
' Analyze clamps the caret and cuts the text before it. SetCurrentToken must run before
' SetQualifier, because the qualifier scan starts just left of CurrentTokenStart. A small
' tokenizer drops whitespace, string literals, comments and most symbols, keeping identifiers and
' the punctuation . , ( ). DetermineClause scans those tokens backward from the caret, while
' FindReferencedTables scans the reference text forward. Every member is shared and keeps no state
' between calls.
Option Compare Text

#Region "Completion Context"

Public NotInheritable Class SqlCompletionContextAnalyzer

#Region "Members"

    ''' <summary>
    ''' Keywords after which a table source follows; DetermineClause reports FromSource when one of
    ''' them is the nearest keyword before the caret, and FindReferencedTables starts parsing a
    ''' table after each one.
    ''' </summary>
    Private Shared ReadOnly TableIntroducers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "FROM", "JOIN", "UPDATE", "INTO", "APPLY"}
    ''' <summary>
    ''' These count only when the next token is JOIN or APPLY: in "LEFT OUTER JOIN t", LEFT is
    ''' passed over because OUTER follows it, and OUTER then starts the table source.
    ''' </summary>
    Private Shared ReadOnly JoinModifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS"}
    ''' <summary>
    ''' Words that end a table reference instead of naming its alias, so "FROM t WHERE" gives t no
    ''' alias. This is needed because IsIdentifierToken accepts keywords as identifiers.
    ''' </summary>
    Private Shared ReadOnly AliasStopWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "ON", "WHERE", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS",
        "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "AND", "OR",
        "WHEN", "THEN", "ELSE", "END", "APPLY", "PIVOT", "UNPIVOT", "OPTION",
        "FOR", "FETCH", "OFFSET", "LIMIT", "WINDOW", "QUALIFY", "SELECT",
        "FROM", "AS", "BY", "OVER", "PARTITION", "ROWS", "RANGE", "CURRENT",
        "FOLLOWING", "PRECEDING", "SET", "VALUES", "USING"}

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Private so that no instances can be created; callers use the shared members.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Types"

    ''' <summary>
    ''' Holds the raw token text with its delimiters, so "[dbo]" stays bracketed until
    ''' NormalizeIdentifier strips it.
    ''' </summary>
    Private Class SqlToken

#Region "Constructors"

        Public Sub New(value As String)
            _Value = value
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Value As String

#End Region

    End Class

#End Region

#Region "Functions"

    ''' <summary>
    ''' The caret is clamped into the text, so -5 becomes 0 and 100 on a 10-character text becomes
    ''' 10. The clause and current token come only from the text before the caret. Table references
    ''' come from referenceSqlText when one is given, for example the whole statement, and otherwise
    ''' from the same text before the caret.
    ''' </summary>
    Public Shared Function Analyze(sqlText As String, caretPosition As Integer, Optional referenceSqlText As String = Nothing) As SqlCompletionContext
        Dim text As String = If(sqlText, String.Empty)
        Dim position As Integer = Math.Max(0, Math.Min(caretPosition, text.Length))
        Dim beforeCaret As String = text.Substring(0, position)
        Dim referenceText As String = If(referenceSqlText, beforeCaret)

        Dim context As SqlCompletionContext = SqlCompletionContext.Empty(position)
        SetCurrentToken(beforeCaret, context)
        SetQualifier(beforeCaret, context)

        Dim tokens As List(Of SqlToken) = Tokenize(beforeCaret)
        context.Clause = DetermineClause(tokens)
        context.ReferencedTables = FindReferencedTables(Tokenize(referenceText))

        Return context
    End Function

    ''' <summary>
    ''' Walks left from the caret over identifier characters. For "SELECT col" with the caret at 10,
    ''' the walk stops at the space at 6, giving start 7, length 3 and token "col". If the caret
    ''' follows a space, the length is 0 and CurrentToken is left as set by Empty.
    ''' </summary>
    Private Shared Sub SetCurrentToken(beforeCaret As String, context As SqlCompletionContext)
        Dim start As Integer = beforeCaret.Length - 1
        Do While start >= 0 AndAlso IsIdentifierPart(beforeCaret(start))
            start -= 1
        Loop

        context.CurrentTokenStart = start + 1
        context.CurrentTokenLength = beforeCaret.Length - context.CurrentTokenStart
        IncludeUnclosedDelimitedIdentifierStart(beforeCaret, context)

        If context.CurrentTokenLength > 0 Then
            context.CurrentToken = beforeCaret.Substring(context.CurrentTokenStart, context.CurrentTokenLength)
        End If

        context.IsParameterContext = context.CurrentToken.StartsWith("?", StringComparison.Ordinal)

        ' Without widening, the character before the token stopped the walk, so it cannot be "?".
        ' This test therefore matters only after an unclosed delimiter was included: "?[ab" gives
        ' the token "[ab" with "?" before it.
        If Not context.IsParameterContext AndAlso context.CurrentTokenStart > 0 Then
            context.IsParameterContext = (beforeCaret(context.CurrentTokenStart - 1) = "?"c)
        End If
    End Sub

    ''' <summary>
    ''' Widens the token to include an opening [, " or ` directly before it, but only when no
    ''' matching closer follows that opener. "[Orde" then yields "[Orde" and "[Orde]x" leaves "x"
    ''' alone. Tokens that are empty or start at 0 are not changed.
    ''' </summary>
    Private Shared Sub IncludeUnclosedDelimitedIdentifierStart(beforeCaret As String, context As SqlCompletionContext)
        If context.CurrentTokenStart <= 0 OrElse context.CurrentTokenLength <= 0 Then
            Return
        End If

        Dim delimiterIndex As Integer = context.CurrentTokenStart - 1
        Dim openingChar As Char = beforeCaret(delimiterIndex)
        Dim closingChar As Char

        Select Case openingChar
            Case "["c
                closingChar = "]"c
            Case """"c, "`"c
                closingChar = openingChar
            Case Else
                Return
        End Select

        If beforeCaret.IndexOf(closingChar, delimiterIndex + 1) < 0 Then
            context.CurrentTokenStart = delimiterIndex
            context.CurrentTokenLength = beforeCaret.Length - context.CurrentTokenStart
        End If
    End Sub

    ''' <summary>
    ''' Collects dotted parts leftward from a dot just before the token, allowing whitespace around
    ''' the dots. In "dbo . Orders.Na", Orders and then dbo are pushed, and the stack lists them as
    ''' ["dbo", "Orders"] in source order, with delimiters kept. A dot with no identifier before it
    ''' still sets IsAfterDot and leaves the list empty.
    ''' </summary>
    Private Shared Sub SetQualifier(beforeCaret As String, context As SqlCompletionContext)
        Dim index As Integer = context.CurrentTokenStart - 1
        If index < 0 OrElse beforeCaret(index) <> "."c Then
            Return
        End If

        context.IsAfterDot = True
        index -= 1
        Dim qualifierParts As New Stack(Of String)()

        While index >= 0
            Do While index >= 0 AndAlso Char.IsWhiteSpace(beforeCaret(index))
                index -= 1
            Loop

            ' After the whitespace skip, index may be -1; ReadIdentifierBackward then returns -1
            ' and the walk ends.
            Dim identifierEnd As Integer = index
            Dim identifierStart As Integer = ReadIdentifierBackward(beforeCaret, index)
            If identifierStart < 0 Then
                Exit While
            End If

            qualifierParts.Push(beforeCaret.Substring(identifierStart, identifierEnd - identifierStart + 1))
            index = identifierStart - 1

            Do While index >= 0 AndAlso Char.IsWhiteSpace(beforeCaret(index))
                index -= 1
            Loop

            If index < 0 OrElse beforeCaret(index) <> "."c Then
                Exit While
            End If

            index -= 1
        End While

        context.QualifierParts = qualifierParts.ToList()
    End Sub

    ''' <summary>
    ''' Returns the start index of the identifier that ends at endIndex, or -1 when there is none.
    ''' For a delimited name it looks for the nearest opener to the left, so "[Order Details]" is
    ''' read whole, spaces included.
    ''' </summary>
    Private Shared Function ReadIdentifierBackward(text As String, endIndex As Integer) As Integer
        If endIndex < 0 Then
            Return -1
        End If

        Select Case text(endIndex)
            Case "]"c
                Return FindDelimitedIdentifierStart(text, endIndex, "["c)
            Case """"c
                Return FindDelimitedIdentifierStart(text, endIndex, """"c)
            Case "`"c
                Return FindDelimitedIdentifierStart(text, endIndex, "`"c)
        End Select

        If Not IsIdentifierPart(text(endIndex)) Then
            Return -1
        End If

        Dim index As Integer = endIndex
        Do While index >= 0 AndAlso IsIdentifierPart(text(index))
            index -= 1
        Loop

        Return index + 1
    End Function

    ''' <summary>
    ''' Returns the nearest earlier opener, or -1 when there is none, which ends the qualifier walk.
    ''' </summary>
    Private Shared Function FindDelimitedIdentifierStart(text As String, endIndex As Integer, openingChar As Char) As Integer
        For index As Integer = endIndex - 1 To 0 Step -1
            If text(index) = openingChar Then
                Return index
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' The keyword nearest the caret decides the clause. "SELECT a FROM t WHERE x" gives
    ''' Expression, "SELECT a, " gives SelectList, and "ORDER BY" gives Expression through ORDER.
    ''' With no keyword the result is Unknown.
    ''' </summary>
    Private Shared Function DetermineClause(tokens As List(Of SqlToken)) As SqlCompletionClause
        For index As Integer = tokens.Count - 1 To 0 Step -1
            Dim tokenValue As String = tokens(index).Value

            If TableIntroducers.Contains(tokenValue) Then
                Return SqlCompletionClause.FromSource
            End If

            If IsCteNameContext(tokens, index) Then
                Return SqlCompletionClause.FromSource
            End If

            If String.Equals(tokenValue, "SELECT", StringComparison.OrdinalIgnoreCase) Then
                Return SqlCompletionClause.SelectList
            End If

            If String.Equals(tokenValue, "WHERE", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tokenValue, "ON", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tokenValue, "HAVING", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tokenValue, "GROUP", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tokenValue, "ORDER", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tokenValue, "SET", StringComparison.OrdinalIgnoreCase) Then
                Return SqlCompletionClause.Expression
            End If
        Next

        Return SqlCompletionClause.Unknown
    End Function

    ''' <summary>
    ''' True when tokenIndex is a WITH that has no AS after it at parenthesis depth 0. "WITH cte" is
    ''' true, because a CTE name is being typed, while "WITH cte (a, b) AS" is false. Depth is kept
    ''' from going below zero by Math.Max.
    ''' </summary>
    Private Shared Function IsCteNameContext(tokens As List(Of SqlToken), tokenIndex As Integer) As Boolean
        If tokenIndex < 0 OrElse tokenIndex >= tokens.Count OrElse
           Not String.Equals(tokens(tokenIndex).Value, "WITH", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim parenthesisDepth As Integer = 0
        For index As Integer = tokenIndex + 1 To tokens.Count - 1
            Dim tokenValue As String = tokens(index).Value

            If tokenValue = "(" Then
                parenthesisDepth += 1
            ElseIf tokenValue = ")" Then
                parenthesisDepth = Math.Max(0, parenthesisDepth - 1)
            End If

            If parenthesisDepth = 0 AndAlso String.Equals(tokenValue, "AS", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Each parse call advances index past what it consumed through ByRef, and the loop carries on
    ''' from there. "FROM a x, b JOIN c" yields a with alias x, then b, then c. A failed parse
    ''' leaves index on the failing token, which the loop then examines.
    ''' </summary>
    Private Shared Function FindReferencedTables(tokens As List(Of SqlToken)) As List(Of SqlReferencedTable)
        Dim result As New List(Of SqlReferencedTable)()
        Dim index As Integer = 0

        Do While index < tokens.Count
            Dim tokenValue As String = tokens(index).Value
            Dim isFromToken As Boolean = String.Equals(tokenValue, "FROM", StringComparison.OrdinalIgnoreCase)
            Dim startsTableSource As Boolean = TableIntroducers.Contains(tokenValue)

            If Not startsTableSource AndAlso JoinModifiers.Contains(tokenValue) AndAlso index + 1 < tokens.Count Then
                If String.Equals(tokens(index + 1).Value, "JOIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(tokens(index + 1).Value, "APPLY", StringComparison.OrdinalIgnoreCase) Then
                    index += 1
                    startsTableSource = True
                End If
            End If

            If startsTableSource Then
                index += 1

                If isFromToken Then
                    ParseReferencedTableList(tokens, index, result)
                Else
                    ParseReferencedTable(tokens, index, result)
                End If
            Else
                index += 1
            End If
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Parses a comma-separated list after FROM and stops at the first failed item or the first
    ''' token that is not a comma.
    ''' </summary>
    Private Shared Sub ParseReferencedTableList(tokens As List(Of SqlToken), ByRef index As Integer, result As List(Of SqlReferencedTable))
        Do While index < tokens.Count
            If Not ParseReferencedTable(tokens, index, result) Then
                Exit Do
            End If

            If index >= tokens.Count OrElse tokens(index).Value <> "," Then
                Exit Do
            End If

            index += 1
        Loop
    End Sub

    ''' <summary>
    ''' A parenthesized derived table is skipped whole and adds no entry, but it returns True so a
    ''' list keeps going; any alias after it is left for the caller. In "srv.db.dbo.t" only the last
    ''' two parts are kept, as schema dbo and table t. "[dbo].[Orders] AS o" gives schema "dbo",
    ''' table "Orders" and alias "o".
    ''' </summary>
    Private Shared Function ParseReferencedTable(tokens As List(Of SqlToken), ByRef index As Integer, result As List(Of SqlReferencedTable)) As Boolean
        If index >= tokens.Count Then
            Return False
        End If

        If tokens(index).Value = "(" Then
            index = SkipParenthesized(tokens, index)
            Return True
        End If

        Dim parts As New List(Of String)()
        If Not IsIdentifierToken(tokens(index)) Then
            Return False
        End If

        parts.Add(tokens(index).Value)
        index += 1

        ' A dot must be followed by an identifier, so a trailing "dbo." gives a table named "dbo"
        ' and leaves index on the dot.
        Do While index + 1 < tokens.Count AndAlso
                 tokens(index).Value = "." AndAlso IsIdentifierToken(tokens(index + 1))
            parts.Add(tokens(index + 1).Value)
            index += 2
        Loop

        Dim table As New SqlReferencedTable()
        If parts.Count >= 2 Then
            table.SchemaName = NormalizeIdentifier(parts(parts.Count - 2))
            table.TableName = NormalizeIdentifier(parts(parts.Count - 1))
        Else
            table.TableName = NormalizeIdentifier(parts(0))
        End If

        If index < tokens.Count AndAlso String.Equals(tokens(index).Value, "AS", StringComparison.OrdinalIgnoreCase) Then
            index += 1
        End If

        If index < tokens.Count AndAlso IsIdentifierToken(tokens(index)) AndAlso Not AliasStopWords.Contains(tokens(index).Value) Then
            table.AliasName = NormalizeIdentifier(tokens(index).Value)
            index += 1
        End If

        ' A name that normalizes to "" (for example "[]") is not added, yet True is still returned
        ' so parsing continues.
        If table.TableName <> "" Then
            result.Add(table)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Strips a matching delimiter pair and then any single leftover opener or closer. "[Orders]"
    ''' becomes "Orders", the unclosed "[Ord" becomes "Ord", and "[[x]]" becomes "x". Null becomes
    ''' "".
    ''' </summary>
    Public Shared Function NormalizeIdentifier(value As String) As String
        Dim result As String = If(value, "").Trim()

        If result.Length >= 2 AndAlso
           ((result.StartsWith("[") AndAlso result.EndsWith("]")) OrElse
            (result.StartsWith("""") AndAlso result.EndsWith("""")) OrElse
            (result.StartsWith("`") AndAlso result.EndsWith("`"))) Then
            result = result.Substring(1, result.Length - 2)
        End If

        If result.StartsWith("[") OrElse result.StartsWith("""") OrElse result.StartsWith("`") Then
            result = result.Substring(1)
        End If

        If result.EndsWith("]") OrElse result.EndsWith("""") OrElse result.EndsWith("`") Then
            result = result.Substring(0, result.Length - 1)
        End If

        Return result
    End Function

    ''' <summary>
    ''' startIndex is on "(". Returns the index after the matching ")", so "( SELECT ( y ) ) z"
    ''' returns the index of z. When the parentheses are unbalanced it returns tokens.Count, which
    ''' consumes the rest.
    ''' </summary>
    Private Shared Function SkipParenthesized(tokens As List(Of SqlToken), startIndex As Integer) As Integer
        Dim depth As Integer = 0
        For index As Integer = startIndex To tokens.Count - 1
            If tokens(index).Value = "(" Then
                depth += 1
            End If

            If tokens(index).Value = ")" Then
                depth -= 1
                If depth = 0 Then
                    Return index + 1
                End If
            End If
        Next

        Return tokens.Count
    End Function

    ''' <summary>
    ''' Produces identifiers, including delimited and keyword ones, plus . , ( ) tokens. Operators
    ''' are dropped one character at a time, and so are digits that begin a word, so "123" yields
    ''' nothing and "1a" yields "a".
    ''' </summary>
    Private Shared Function Tokenize(text As String) As List(Of SqlToken)
        Dim tokens As New List(Of SqlToken)()
        Dim index As Integer = 0

        Do While index < text.Length
            Dim ch As Char = text(index)

            If Char.IsWhiteSpace(ch) Then
                index += 1
            ElseIf ch = "'"c Then
                ' String contents never become tokens, so keywords inside literals cannot change
                ' the clause or the table list.
                index = SkipSingleQuotedString(text, index)
            ElseIf ch = "-"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "-"c Then
                index = SkipLineComment(text, index + 2)
            ElseIf ch = "/"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "*"c Then
                index = SkipBlockComment(text, index + 2)
            ElseIf IsIdentifierStart(ch) OrElse ch = "["c OrElse ch = """"c OrElse ch = "`"c Then
                Dim start As Integer = index
                index = ReadIdentifier(text, index)
                tokens.Add(New SqlToken(text.Substring(start, index - start)))
            ElseIf ch = "."c OrElse ch = ","c OrElse ch = "("c OrElse ch = ")"c Then
                tokens.Add(New SqlToken(ch.ToString()))
                index += 1
            Else
                index += 1
            End If
        Loop

        Return tokens
    End Function

    ''' <summary>
    ''' Returns the exclusive end index. An unterminated delimited name runs to the end of the text.
    ''' </summary>
    Private Shared Function ReadIdentifier(text As String, startIndex As Integer) As Integer
        Select Case text(startIndex)
            Case "["c
                Return ReadDelimitedIdentifier(text, startIndex, "]"c)
            Case """"c
                Return ReadDelimitedIdentifier(text, startIndex, """"c)
            Case "`"c
                Return ReadDelimitedIdentifier(text, startIndex, "`"c)
        End Select

        Dim index As Integer = startIndex
        Do While index < text.Length AndAlso IsIdentifierPart(text(index))
            index += 1
        Loop

        Return index
    End Function

    Private Shared Function ReadDelimitedIdentifier(text As String, startIndex As Integer, endChar As Char) As Integer
        For index As Integer = startIndex + 1 To text.Length - 1
            If text(index) = endChar Then
                Return index + 1
            End If
        Next

        Return text.Length
    End Function

    ''' <summary>
    ''' A doubled quote inside a literal, as in 'it''s', is skipped as an escape. An unterminated
    ''' literal runs to the end of the text.
    ''' </summary>
    Private Shared Function SkipSingleQuotedString(text As String, startIndex As Integer) As Integer
        Dim index As Integer = startIndex + 1
        Do While index < text.Length
            If text(index) = "'"c Then
                If index + 1 < text.Length AndAlso text(index + 1) = "'"c Then
                    index += 2
                Else
                    Return index + 1
                End If
            Else
                index += 1
            End If
        Loop

        Return text.Length
    End Function

    ''' <summary>
    ''' Stops at CR or LF without consuming it, so the tokenizer's whitespace branch handles the
    ''' newline.
    ''' </summary>
    Private Shared Function SkipLineComment(text As String, startIndex As Integer) As Integer
        Dim index As Integer = startIndex
        Do While index < text.Length AndAlso text(index) <> ControlChars.Cr AndAlso text(index) <> ControlChars.Lf
            index += 1
        Loop

        Return index
    End Function

    Private Shared Function SkipBlockComment(text As String, startIndex As Integer) As Integer
        For index As Integer = startIndex To text.Length - 2
            If text(index) = "*"c AndAlso text(index + 1) = "/"c Then
                Return index + 2
            End If
        Next

        Return text.Length
    End Function

    ''' <summary>
    ''' Any token other than the four punctuation tokens counts, keywords included. Under Option
    ''' Compare Text these &lt;&gt; tests ignore case.
    ''' </summary>
    Private Shared Function IsIdentifierToken(token As SqlToken) As Boolean
        Return token IsNot Nothing AndAlso
               token.Value <> "" AndAlso
               token.Value <> "." AndAlso
               token.Value <> "," AndAlso
               token.Value <> "(" AndAlso
               token.Value <> ")"
    End Function

    ''' <summary>
    ''' Digits and "$" may not start an identifier. "?" may start one, so "?name" is read as a
    ''' single token.
    ''' </summary>
    Private Shared Function IsIdentifierStart(ch As Char) As Boolean
        Return Char.IsLetter(ch) OrElse ch = "_"c OrElse ch = "@"c OrElse ch = "#"c OrElse ch = "?"c
    End Function

    ''' <summary>
    ''' Also checked when walking backward from the caret, so the characters listed here mark where
    ''' the current token and each qualifier begin.
    ''' </summary>
    Private Shared Function IsIdentifierPart(ch As Char) As Boolean
        Return Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "@"c OrElse ch = "#"c OrElse ch = "?"c OrElse ch = "$"c
    End Function

#End Region

End Class

#End Region
