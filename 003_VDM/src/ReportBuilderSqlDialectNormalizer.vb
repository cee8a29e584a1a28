' Double-quotes projection aliases that mix upper- and lowercase letters, working one line at a
' time. The public entry point splits the text into lines. For each line, the code before any --
' is run through a single end-anchored alias regex, and the comment text is appended back
' unchanged. The lines are then rejoined with the input's line-ending style.
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSqlDialectNormalizer

    ''' <summary>
    ''' Matches only an AS alias at the very end of a line's code part, optionally followed by a
    ''' comma and spaces. So "x AS TotalSales," matches, but "x AS TotalSales FROM t" on one line
    ''' does not.
    ''' </summary>
    Private Shared ReadOnly ProjectionAliasPattern As New Regex(
        "(?<prefix>\bAS\s+)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*)(?<suffix>\s*,?\s*)$",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Sub New()
    End Sub

    Friend Shared Function QuotePostgreSqlMixedCaseOutputAliases(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return If(sql, "")

        ' CRLF is kept if any CRLF appears; otherwise lines rejoin with LF, so lone CR endings
        ' become LF.
        Dim newline = If(sql.IndexOf(vbCrLf, StringComparison.Ordinal) >= 0, vbCrLf, vbLf)
        Dim lines = sql.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split({vbLf}, StringSplitOptions.None)

        For i = 0 To lines.Length - 1
            lines(i) = QuotePostgreSqlMixedCaseAliasLine(lines(i))
        Next

        Return String.Join(newline, lines)
    End Function

    Private Shared Function QuotePostgreSqlMixedCaseAliasLine(line As String) As String
        If String.IsNullOrWhiteSpace(line) Then Return If(line, "")

        Dim commentIndex = line.IndexOf("--", StringComparison.Ordinal)
        Dim codePart = If(commentIndex >= 0, line.Substring(0, commentIndex), line)
        Dim commentPart = If(commentIndex >= 0, line.Substring(commentIndex), "")

        Dim normalizedCodePart = ProjectionAliasPattern.Replace(
            codePart,
            Function(match)
                Dim aliasName = match.Groups("alias").Value
                If Not RequiresQuotedPostgreSqlAlias(aliasName) Then Return match.Value

                ' Any embedded double quotes are doubled; for example, TotalSales becomes
                ' "TotalSales".
                Return match.Groups("prefix").Value & """" & aliasName.Replace("""", """""") & """" & match.Groups("suffix").Value
            End Function)

        Return normalizedCodePart & commentPart
    End Function

    ''' <summary>
    ''' Needs at least one uppercase and one lowercase character: TOTAL and total stay unquoted,
    ''' Total is quoted.
    ''' </summary>
    Private Shared Function RequiresQuotedPostgreSqlAlias(aliasName As String) As Boolean
        Dim value = If(aliasName, "")
        If String.IsNullOrWhiteSpace(value) Then Return False

        ' PostgreSQL folds unquoted aliases to lowercase, so mixed-case business
        ' columns must be quoted in the generated projection.
        Return value.Any(Function(ch) Char.IsUpper(ch)) And value.Any(Function(ch) Char.IsLower(ch))
    End Function

End Class
