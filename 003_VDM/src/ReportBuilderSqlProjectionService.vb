' Turns a SQL query's top-level select list into projection records holding each item's
' expression, alias and normalized forms of both. The select clause comes from a delegate supplied
' through ReportBuilderSqlProjectionCallbacks; without one, extraction yields an empty list. The
' clause is cut at top-level commas, and each piece is split into expression and alias by an
' explicit AS or a trailing word. NormalizeText then produces comparison keys from both parts.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSqlProjectionCallbacks
    Public Property ExtractTopLevelSelectClause As Func(Of String, String)
End Class

Friend NotInheritable Class ReportBuilderSqlProjectionService
    Private ReadOnly _callbacks As ReportBuilderSqlProjectionCallbacks

    Public Sub New(callbacks As ReportBuilderSqlProjectionCallbacks)
        ' A null callbacks object is replaced by an empty one, so later calls need no null check
        ' and simply find no delegate.
        _callbacks = If(callbacks, New ReportBuilderSqlProjectionCallbacks())
    End Sub

    Friend Function Extract(sql As String) As List(Of SqlProjectionInfo)
        Dim result As List(Of SqlProjectionInfo) = New List(Of SqlProjectionInfo)()
        Dim selectClause As String = ExtractTopLevelSelectClause(sql)
        If String.IsNullOrWhiteSpace(selectClause) Then
            Return result
        End If

        For Each projectionText As String In SplitTopLevelSelectItems(selectClause)
            Dim projection As SqlProjectionInfo = ParseProjection(projectionText)
            If projection IsNot Nothing Then
                result.Add(projection)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Lower-cases, strips one level of brackets and double quotes from delimited names and removes
    ''' all whitespace, so "[Total Amount]", "Total Amount" in double quotes and "totalamount" all
    ''' give "totalamount".
    ''' </summary>
    Friend Function NormalizeText(value As String) As String
        Dim normalized As String = (If(value, "")).Trim().ToLowerInvariant()
        Dim bracketAwareNormalized As String = Regex.Replace(normalized, "\[[^\]]+\]", Function(m) Regex.Replace(m.Value.Trim("["c, "]"c), "\s+", ""))
        Return Regex.Replace(Regex.Replace(bracketAwareNormalized, """([^""]+)""", Function(m) Regex.Replace(m.Groups(1).Value, "\s+", "")), "\s+", "")
    End Function

    ''' <summary>
    ''' Tracks parenthesis depth and single-quoted literals, with '' as an escaped quote, so only
    ''' commas outside both split items; "a, 'x,y' AS b, f(1,2)" gives three items. An unbalanced
    ''' ")" never drives depth below zero, and empty items are dropped.
    ''' </summary>
    Private Shared Function SplitTopLevelSelectItems(selectClause As String) As List(Of String)
        Dim result As List(Of String) = New List(Of String)()
        If String.IsNullOrWhiteSpace(selectClause) Then
            Return result
        End If

        Dim depth As Integer = 0
        Dim inLiteral As Boolean = False
        Dim itemStart As Integer = 0
        For index As Integer = 0 To selectClause.Length - 1
            Dim value As Char = selectClause(index)
            If value = "'"c Then
                If inLiteral AndAlso index + 1 < selectClause.Length AndAlso selectClause(index + 1) = "'"c Then
                    ' Advancing the loop variable skips the second quote of the pair so the
                    ' literal stays open.
                    index += 1
                    Continue For
                End If

                inLiteral = Not inLiteral
                Continue For
            End If

            If inLiteral Then
                Continue For
            End If

            If value = "("c Then
                depth += 1
            ElseIf value = ")"c AndAlso depth > 0 Then
                depth -= 1
            ElseIf value = ","c AndAlso depth = 0 Then
                Dim itemText As String = selectClause.Substring(itemStart, index - itemStart).Trim()
                If Not String.IsNullOrWhiteSpace(itemText) Then
                    result.Add(itemText)
                End If
                itemStart = index + 1
            End If
        Next

        Dim lastItem As String = selectClause.Substring(itemStart).Trim()
        If Not String.IsNullOrWhiteSpace(lastItem) Then
            result.Add(lastItem)
        End If

        Return result
    End Function

    Private Function ParseProjection(projectionText As String) As SqlProjectionInfo
        Dim text As String = (If(projectionText, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then
            Return Nothing
        End If

        Dim aliasName As String = ""
        Dim expressionText As String = text
        ' The lazy expression takes the first AS whose remainder is a complete alias, so in
        ' "CAST(a AS int) AS b" the inner AS fails because ")" cannot be in an alias, and the
        ' alias is b. An unquoted explicit alias may contain spaces, as in "SUM(x) AS Total
        ' Sales".
        Dim explicitMatch As Match = Regex.Match(text, "(?is)^(?<expr>.+?)\s+AS\s+(?<alias>\[[^\]]+\]|""[^""]+""|[A-Za-z_][A-Za-z0-9_ ]*)\s*$")
        If explicitMatch.Success Then
            expressionText = explicitMatch.Groups("expr").Value.Trim()
            aliasName = StripAliasDelimiters(explicitMatch.Groups("alias").Value)
        Else
            ' Without AS, the alias must be one final word or one delimited name, as in "COUNT(*)
            ' cnt"; text with no whitespace, such as "t.col", does not match.
            Dim implicitMatch As Match = Regex.Match(text, "(?is)^(?<expr>.+?)\s+(?<alias>\[[^\]]+\]|""[^""]+""|[A-Za-z_][A-Za-z0-9_]*)\s*$")
            If implicitMatch.Success Then
                Dim potentialExpression As String = implicitMatch.Groups("expr").Value.Trim()
                ' A trailing word is not taken as an alias when it, or the text before it, is or
                ' ends in WHEN, THEN, ELSE or END.
                If Not Regex.IsMatch(potentialExpression, "\s(?:WHEN|THEN|ELSE|END)$", RegexOptions.IgnoreCase) AndAlso
                   Not Regex.IsMatch(implicitMatch.Groups("alias").Value, "^(?:WHEN|THEN|ELSE|END)$", RegexOptions.IgnoreCase) Then
                    expressionText = potentialExpression
                    aliasName = StripAliasDelimiters(implicitMatch.Groups("alias").Value)
                End If
            End If
        End If

        ' With no alias found, the expression text doubles as the alias, so "CASE WHEN a THEN 1
        ' END" keeps the whole item as both.
        If String.IsNullOrWhiteSpace(aliasName) Then
            aliasName = expressionText
        End If

        Return New SqlProjectionInfo() With {
            .AliasName = aliasName,
            .Expression = expressionText,
            .NormalizedAlias = NormalizeText(aliasName),
            .NormalizedExpression = NormalizeText(expressionText)
        }
    End Function

    ''' <summary>
    ''' Removes one pair of brackets or double quotes and trims inside; anything else is returned
    ''' trimmed but otherwise unchanged.
    ''' </summary>
    Private Shared Function StripAliasDelimiters(value As String) As String
        Dim text As String = (If(value, "")).Trim()
        If text.Length >= 2 AndAlso
           ((text.StartsWith("[", StringComparison.Ordinal) AndAlso text.EndsWith("]", StringComparison.Ordinal)) OrElse
            (text.StartsWith("""", StringComparison.Ordinal) AndAlso text.EndsWith("""", StringComparison.Ordinal))) Then
            Return text.Substring(1, text.Length - 2).Trim()
        End If
        Return text
    End Function

    ''' <summary>
    ''' Returns "" when no delegate was supplied, which makes Extract return an empty list.
    ''' </summary>
    Private Function ExtractTopLevelSelectClause(sql As String) As String
        If _callbacks.ExtractTopLevelSelectClause Is Nothing Then
            Return ""
        End If

        Return _callbacks.ExtractTopLevelSelectClause.Invoke(sql)
    End Function
End Class
