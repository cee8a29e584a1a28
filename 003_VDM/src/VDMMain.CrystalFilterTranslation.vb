' Turns a Crystal Reports record selection formula into a SQL filter and splices it into an
' advanced query's text. AppendCrystalFilterToAdvancedQuery drives the work:
' BuildCrystalAdvancedQueryFilter picks the formula text, strips // comments and collapses
' whitespace, then NormalizeCrystalFilterReferencesForAdvancedQuery rewrites it in a fixed chain
' of regex passes. The chain expands formulas, unwraps braces, maps table prefixes to aliases and
' swaps Crystal functions for SQL ones. Each pass depends on the text shape left by the passes
' before it. A subreport's link to a parent field can become an IN subquery built from the
' parent's SQL, which reenters the same append routine one level deep.
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Falls through QueryTableName, then ReportName, then ControlName, taking the first that is
    ''' not blank. Each is cleaned by NormalizeCrystalMultiQueryTableName. A null subreport, or one
    ''' with all three blank, yields "Subreport".
    ''' </summary>
    Private Function GetCrystalSubreportQueryTableName(ByVal subreport As CrystalSubreportInfo) As String
        If subreport Is Nothing Then
            Return "Subreport"
        End If

        If Not String.IsNullOrWhiteSpace(subreport.QueryTableName) Then
            Return NormalizeCrystalMultiQueryTableName(subreport.QueryTableName)
        End If

        If Not String.IsNullOrWhiteSpace(subreport.ReportName) Then
            Return NormalizeCrystalMultiQueryTableName(subreport.ReportName)
        End If

        If Not String.IsNullOrWhiteSpace(subreport.ControlName) Then
            Return NormalizeCrystalMultiQueryTableName(subreport.ControlName)
        End If

        Return "Subreport"
    End Function
    ''' <summary>
    ''' Swaps each character that is not a letter, digit or underscore for "_", merges runs of
    ''' underscores and trims them from both ends. "Sales Report (2)" becomes "Sales_Report__2_",
    ''' then "Sales_Report_2_", then "Sales_Report_2". "***" shrinks to "" and falls back to
    ''' "Subreport".
    ''' </summary>
    Private Function NormalizeCrystalMultiQueryTableName(ByVal value As String) As String
        Dim result As String = Regex.Replace(If(value, ""), "[^\p{L}\p{Nd}_]", "_")
        result = Regex.Replace(result, "_+", "_").Trim("_"c)

        If String.IsNullOrWhiteSpace(result) Then
            Return "Subreport"
        End If

        Return result
    End Function




    ''' <summary>
    ''' Blank SQL and a blank translated filter both return the input unchanged. Otherwise the
    ''' filter is ANDed with an existing top-level WHERE or opens a new one. For example, "SELECT *
    ''' FROM T ORDER BY A;" with filter "X = 1" becomes "SELECT * FROM T", a new line "WHERE X = 1",
    ''' a new line "ORDER BY A", then ";".
    ''' </summary>
    Private Function AppendCrystalFilterToAdvancedQuery _
        (ByVal sql As String, ByVal importResult As CrystalImportResult,
         Optional ByVal parentImportResult As CrystalImportResult = Nothing) As String

        If String.IsNullOrWhiteSpace(sql) Then
            Return sql
        End If

        Dim filterExpression As String = BuildCrystalAdvancedQueryFilter(importResult, parentImportResult)

        If String.IsNullOrWhiteSpace(filterExpression) Then
            Return sql
        End If

        Dim trimmed As String = sql.Trim()
        ' The trailing semicolon is taken off so the boundary search and the append work on the
        ' bare statement, and it is put back at the very end after any ORDER BY.
        Dim endsWithSemicolon As Boolean = trimmed.EndsWith(";", StringComparison.Ordinal)

        If endsWithSemicolon Then
            trimmed = trimmed.Substring(0, trimmed.Length - 1).TrimEnd()
        End If

        ' The filter goes in front of the first GROUP BY, HAVING or ORDER BY found at the top level
        ' of the text, outside parentheses. With none of them it goes at the end.
        Dim whereBoundaryMatch As Match = FindCrystalTopLevelSqlMatch(trimmed, "\b(group\s+by|having|order\s+by)\b")
        Dim insertionIndex As Integer

        If whereBoundaryMatch.Success Then
            insertionIndex = whereBoundaryMatch.Index
        Else
            insertionIndex = trimmed.Length
        End If

        ' Only the text before the insertion point is checked for WHERE, so a WHERE after GROUP BY
        ' or inside a subquery does not turn the filter into an AND.
        Dim whereClauseStart As String = trimmed.Substring(0, insertionIndex).TrimEnd()
        Dim restOfStatement As String = trimmed.Substring(insertionIndex).TrimStart()

        Dim builder As New StringBuilder(whereClauseStart)

        If FindCrystalTopLevelSqlMatch(whereClauseStart, "\bwhere\b").Success Then
            builder.AppendLine()
            ' Parentheses keep an OR inside the filter from binding with the existing WHERE
            ' conditions.
            builder.Append("  AND (")
            builder.Append(filterExpression)
            builder.Append(")")
        Else
            builder.AppendLine()
            builder.Append("WHERE ")
            builder.Append(filterExpression)
        End If

        If Not String.IsNullOrWhiteSpace(restOfStatement) Then
            builder.AppendLine()
            builder.Append(restOfStatement)
        End If

        If endsWithSemicolon Then
            builder.Append(";")
        End If

        Return builder.ToString()
    End Function


    ''' <summary>
    ''' Returns the first case-insensitive match whose start index
    ''' ReportBuilderSqlShapeService.IsTopLevelSqlIndex accepts. With none, it returns Match.Empty,
    ''' whose Success is False, so callers only test Success.
    ''' </summary>
    Private Function FindCrystalTopLevelSqlMatch(ByVal sql As String, ByVal pattern As String) As Match
        For Each candidate As Match In Regex.Matches(sql, pattern, RegexOptions.IgnoreCase)
            If ReportBuilderSqlShapeService.IsTopLevelSqlIndex(sql, candidate.Index) Then
                Return candidate
            End If
        Next

        Return Match.Empty
    End Function

    ''' <summary>
    ''' Prefers AdvancedFiltering and falls back to RecordSelectionFormulaRaw when that is blank. A
    ''' null importResult, or text that is empty once comments are gone, gives "".
    ''' </summary>
    Private Function BuildCrystalAdvancedQueryFilter _
        (ByVal importResult As CrystalImportResult,
         Optional ByVal parentImportResult As CrystalImportResult = Nothing) As String

        If importResult Is Nothing Then
            Return ""
        End If

        Dim filter As String = If(importResult.AdvancedFiltering, "")

        If String.IsNullOrWhiteSpace(filter) Then
            filter = If(importResult.RecordSelectionFormulaRaw, "")
        End If

        If String.IsNullOrWhiteSpace(filter) Then
            Return ""
        End If

        ' Comments must go while line breaks still exist, because a // left in the joined single
        ' line would swallow every condition after it.
        filter = RemoveCrystalLineComments(filter)

        If String.IsNullOrWhiteSpace(filter) Then
            Return ""
        End If

        ' Line breaks become spaces and whitespace runs collapse to one space. Later regex passes
        ' use \s+ and single-space forms, and this gives them one predictable spacing.
        filter = filter.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        filter = Regex.Replace(filter, "\s+", " ")

        Return NormalizeCrystalFilterReferencesForAdvancedQuery _
            (filter, importResult, parentImportResult)

    End Function

    ''' <summary>
    ''' Splits on any of CRLF, CR or LF and strips each line's comment. Lines that end up blank are
    ''' dropped and the rest are joined with Environment.NewLine, right-trimmed.
    ''' </summary>
    Private Function RemoveCrystalLineComments(ByVal filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then
            Return filter
        End If

        Dim lines As String() = filter.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, StringSplitOptions.None)
        Dim builder As New StringBuilder()

        For Each line As String In lines
            Dim cleanLine As String = RemoveCrystalLineComment(line)

            If Not String.IsNullOrWhiteSpace(cleanLine) Then
                If builder.Length > 0 Then
                    builder.AppendLine()
                End If

                builder.Append(cleanLine.TrimEnd())
            End If
        Next

        Return builder.ToString()
    End Function


    ''' <summary>
    ''' Scans left to right and tracks whether the scan is inside single or double quotes, so a //
    ''' inside a string literal is kept. For example, "T.Url = 'a//b' // note" returns "T.Url =
    ''' 'a//b' ". The loop stops one character early because line(i + 1) must exist.
    ''' </summary>
    Private Function RemoveCrystalLineComment(ByVal line As String) As String
        If String.IsNullOrEmpty(line) Then
            Return line
        End If

        Dim insideSingleQuote As Boolean = False
        Dim insideDoubleQuote As Boolean = False

        For i As Integer = 0 To line.Length - 2
            Dim currentChar As Char = line(i)

            If currentChar = "'"c AndAlso Not insideDoubleQuote Then
                insideSingleQuote = Not insideSingleQuote
            ElseIf currentChar = """"c AndAlso Not insideSingleQuote Then
                insideDoubleQuote = Not insideDoubleQuote
            ElseIf currentChar = "/"c AndAlso line(i + 1) = "/"c AndAlso Not insideSingleQuote AndAlso Not insideDoubleQuote Then
                Return line.Substring(0, i)
            End If
        Next

        Return line
    End Function
    Private Function NormalizeCrystalFilterReferencesForAdvancedQuery _
        (ByVal filter As String, ByVal importResult As CrystalImportResult,
         Optional ByVal parentImportResult As CrystalImportResult = Nothing) As String
        If String.IsNullOrWhiteSpace(filter) Then
            Return filter
        End If

        filter = ReplaceCrystalFormulaReferencesForAdvancedQuery _
            (filter, If(importResult Is Nothing, Nothing, importResult.Formulas))

        filter = NormalizeCrystalBracedReferences(filter)
        filter = NormalizeCrystalSubreportParentFieldFilters _
            (filter, parentImportResult)
        filter = NormalizeCrystalSubreportLinkParameterReferences(filter)
        filter = NormalizeCrystalFilterParameterReferences(filter)

        If importResult IsNot Nothing AndAlso importResult.Tables IsNot Nothing Then
            For Each importedTable As CrystalTableInfo In importResult.Tables
                If importedTable Is Nothing _
                    OrElse String.IsNullOrWhiteSpace(importedTable.TableAlias) Then

                    Continue For
                End If

                ' For each table with an alias, every prefix from GetCrystalFilterTablePrefixes
                ' that is followed by "." is rewritten to the quoted alias. The lookbehind stops a
                ' match that starts in the middle of a word or right after "]".
                Dim alias_name As String = QuoteCrystalSqlIdentifier(importedTable.TableAlias)

                ' Longest prefix first. If a table had the prefixes "Orders" and "dbo.Orders",
                ' handling the short one first would turn "dbo.Orders.ID" into "dbo.<alias>.ID",
                ' because "." does not block the lookbehind.
                For Each prefix As String In GetCrystalFilterTablePrefixes(importedTable) _
                    .OrderByDescending(Function(item) item.Length)

                    filter = Regex.Replace(filter,
                        "(?<![\w\]])" & Regex.Escape(prefix) & "\.",
                        alias_name & ".",
                        RegexOptions.IgnoreCase)
                Next
            Next

            filter = NormalizeCrystalFilterFieldReferences _
                (filter, importResult.Tables)
        End If

        filter = NormalizeCrystalHasValueFilters(filter)
        filter = NormalizeCrystalFormulaSyntaxForAdvancedQuery(filter)
        filter = NormalizeCrystalInParameterReferences(filter)

        Return filter
    End Function
    Private Function ReplaceCrystalFormulaReferencesForAdvancedQuery _
        (ByVal filter As String, ByVal formulas As IEnumerable(Of CrystalFormulaInfo)) As String

        If String.IsNullOrWhiteSpace(filter) OrElse formulas Is Nothing Then
            Return filter
        End If

        For Each formula As CrystalFormulaInfo In formulas _
            .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Name)) _
            .OrderByDescending(Function(item) item.Name.Length)

            Dim formula_expression As String =
                If(formula.Text, "").Trim()

            If String.IsNullOrWhiteSpace(formula_expression) Then
                formula_expression =
                    If(formula.FormulaName, formula.Name).Trim()
            End If

            formula_expression = formula_expression.TrimEnd(";"c).Trim()

            ' "$" is doubled because Regex.Replace reads "$" in a replacement string as a group
            ' substitution.
            Dim replacement As String = ("(" & formula_expression & ")").Replace("$", "$$")

            Dim formula_name As String =
                Regex.Escape(formula.Name.Trim())

            filter = Regex.Replace(filter,
                "\{\@\s*" & formula_name & "\s*\}",
                replacement,
                RegexOptions.IgnoreCase)

            ' The lookahead stops "@Total" from matching inside "@TotalTax", and the lookbehind
            ' stops it from matching after a word character or "]".
            filter = Regex.Replace(filter,
                "(?<![\w\]])@" & formula_name & "(?![\w\]])",
                replacement,
                RegexOptions.IgnoreCase)
        Next

        Return filter

    End Function
    ''' <summary>
    ''' For each table with an alias, every raw-alias.field occurrence is fed through the table's
    ''' prefixes, longest first, via Aggregate. Each prefix's replacement works on the previous
    ''' result, and a prefix that does not match leaves the text as it was.
    ''' </summary>
    Private Function NormalizeCrystalFilterFieldReferences _
        (ByVal filter As String, ByVal importedTables As IEnumerable(Of CrystalTableInfo)) As String

        If String.IsNullOrWhiteSpace(filter) OrElse importedTables Is Nothing Then
            Return filter
        End If

        For Each importedTable As CrystalTableInfo In importedTables
            Dim alias_name As String = Nothing

            If Not String.IsNullOrWhiteSpace(importedTable?.TableAlias) Then
                alias_name = QuoteCrystalSqlIdentifier(importedTable.TableAlias)

                filter = Regex.Replace(filter,
                    "(?<![\w\]])" & Regex.Escape(importedTable.TableAlias) & "\.(?<field>\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)",
                    Function(match As Match)
                        Return GetCrystalFilterTablePrefixes(importedTable).
                        Select(Function(prefix) Regex.Escape(prefix)).
                        Where(Function(prefix) Not String.IsNullOrWhiteSpace(prefix)).
                        OrderByDescending(Function(item) item.Length).
                        Aggregate(match.Value,
                                  Function(current, prefix)
                                      Return Regex.Replace(current,
                                      "(?<![\w\]])" & prefix & "\.(?<field>\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)",
                                      alias_name & ".${field}",
                                      RegexOptions.IgnoreCase)
                                  End Function)
                    End Function,
        RegexOptions.IgnoreCase)

                ' Rewrites quoted-alias.field to itself. Because the match ignores case, an
                ' occurrence written in a different case takes the quoted alias's exact spelling.
                filter = Regex.Replace(filter,
        "(?<![\w\]])" & Regex.Escape(alias_name) & "\.(?<field>\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)",
        alias_name & ".${field}",
        RegexOptions.IgnoreCase)
            End If
        Next

        Return filter

    End Function

    ''' <summary>
    ''' Parameters go first: "{?Start Date}" becomes "?Start_Date?". Any other braced text, such as
    ''' "{Orders.ID}", is left as "Orders.ID". "{?}" with a blank name is kept by the first pass and
    ''' then reduced to "?" by the second.
    ''' </summary>
    Private Function NormalizeCrystalBracedReferences(ByVal filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then
            Return filter
        End If

        filter = Regex.Replace(filter, "\{\?([^{}]+)\}", Function(match As Match)
                                                             Dim paramName As String = match.Groups(1).Value.Trim()

                                                             If String.IsNullOrWhiteSpace(paramName) Then
                                                                 Return match.Value
                                                             End If

                                                             Return "?" & paramName.Replace(" ", "_") & "?"
                                                         End Function)

        Return Regex.Replace(filter, "\{([^{}]+)\}", Function(match As Match)
                                                         Return match.Groups(1).Value.Trim()
                                                     End Function)

    End Function

    ''' <summary>
    ''' Drops the "Pm-" marker from subreport link parameters and turns spaces into underscores. The
    ''' first pass handles "?Pm-?Region?", which the braced pass builds from "{?Pm-?Region}". The
    ''' second handles "?Pm-Region?". A name containing a dot matches neither pattern and stays as
    ''' it is.
    ''' </summary>
    Private Function NormalizeCrystalSubreportLinkParameterReferences(ByVal filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then
            Return filter
        End If

        filter = Regex.Replace(filter,
            "\?Pm-\?(?<parameter>[^?]+)\?",
            Function(match As Match)
                Dim parameterName As String =
                    match.Groups("parameter").Value.Trim().
                    Replace(" ", "_")

                If String.IsNullOrWhiteSpace(parameterName) Then
                    Return match.Value
                End If

                Return "?" & parameterName & "?"
            End Function,
            RegexOptions.IgnoreCase)

        Return Regex.Replace(filter,
            "\?Pm-(?<parameter>[A-Za-z_][A-Za-z0-9_]*)\?",
            Function(match As Match)
                Dim parameterName As String =
                    match.Groups("parameter").Value.Trim().
                    Replace(" ", "_")

                If String.IsNullOrWhiteSpace(parameterName) Then
                    Return match.Value
                End If

                Return "?" & parameterName & "?"
            End Function,
            RegexOptions.IgnoreCase)

    End Function

    ''' <summary>
    ''' Matches child.field = ?Pm-parentTable.parentField?, where either side of the child reference
    ''' may be bracketed. When the parent yields a subquery it rewrites this as child IN (subquery).
    ''' Otherwise it rebuilds the equality with normalized spacing. Without a parent import the
    ''' filter is returned untouched.
    ''' </summary>
    Private Function NormalizeCrystalSubreportParentFieldFilters _
        (ByVal filter As String, ByVal parentImportResult As CrystalImportResult) As String

        If String.IsNullOrWhiteSpace(filter) OrElse parentImportResult Is Nothing Then
            Return filter
        End If

        Return Regex.Replace(filter,
            "(?<child>(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)\s*\.\s*(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*))\s*=\s*\?Pm-(?<parentTable>[A-Za-z_][A-Za-z0-9_]*)\.(?<parentField>[A-Za-z_][A-Za-z0-9_]*)\?",
            Function(match As Match)
                Dim child_field As String = match.Groups("child").Value
                Dim parent_field As String = match.Groups("parentField").Value
                Dim parent_subquery As String =
                    BuildCrystalParentFieldSubquery(parentImportResult, parent_field)

                If String.IsNullOrWhiteSpace(parent_subquery) Then
                    Return child_field & " = ?Pm-" &
                        match.Groups("parentTable").Value &
                        "." & parent_field & "?"
                End If

                Return child_field & " IN (" & parent_subquery & ")"
            End Function,
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Runs the parent's SQL through AppendCrystalFilterToAdvancedQuery with no grandparent, so the
    ''' parent's own filter applies but nesting stops at one level. It then wraps the result as
    ''' SELECT DISTINCT field FROM (parent) AS CrystalParent WHERE field IS NOT NULL, both
    ''' identifiers quoted. The parent SQL must return a column named parentField.
    ''' </summary>
    Private Function BuildCrystalParentFieldSubquery _
        (ByVal parentImportResult As CrystalImportResult, ByVal parentField As String) As String

        If parentImportResult Is Nothing OrElse
            String.IsNullOrWhiteSpace(parentImportResult.SqlQueryString) OrElse
            String.IsNullOrWhiteSpace(parentField) Then

            Return ""
        End If

        Dim parent_sql As String =
            AppendCrystalFilterToAdvancedQuery(parentImportResult.SqlQueryString.Trim(), parentImportResult, Nothing)

        If String.IsNullOrWhiteSpace(parent_sql) Then
            Return ""
        End If

        parent_sql = EnrichCrystalAdvancedQueryWithSelectedConnectionViewDefinitions _
            (parent_sql, parentImportResult).Trim()

        parent_sql = parent_sql.TrimEnd(";"c).Trim()

        ' A derived table can't keep its ORDER BY unless TOP, OFFSET or LIMIT goes with it.
        Dim parent_order_by As Match = FindCrystalTopLevelSqlMatch(parent_sql, "\border\s+by\b")

        ' ORDER BY is kept only when a leading SELECT TOP or SELECT DISTINCT TOP, or an OFFSET or
        ' LIMIT after the ORDER BY, is present. Otherwise everything from ORDER BY on is cut off.
        If parent_order_by.Success AndAlso
            Not Regex.IsMatch(parent_sql, "^\s*select\s+(distinct\s+)?top\b", RegexOptions.IgnoreCase) AndAlso
            Not Regex.IsMatch(parent_sql.Substring(parent_order_by.Index), "\b(offset|limit)\b", RegexOptions.IgnoreCase) Then

            parent_sql = parent_sql.Substring(0, parent_order_by.Index).TrimEnd()
        End If

        Dim quoted_field As String = QuoteCrystalSqlIdentifier(parentField)

        Return "SELECT DISTINCT " & quoted_field &
            " FROM (" & parent_sql & ") AS " &
            QuoteCrystalSqlIdentifier("CrystalParent") &
            " WHERE " & quoted_field & " IS NOT NULL"

    End Function


    ''' <summary>
    ''' Trims each ?name? and turns inner spaces into underscores, so "? Start Date ?" becomes
    ''' "?Start_Date?". Question marks pair up left to right, and a pair holding only whitespace is
    ''' kept as it is.
    ''' </summary>
    Private Function NormalizeCrystalFilterParameterReferences(ByVal filter As String) As String
        Return Regex.Replace(filter,
            "\?([^?]+)\?",
            Function(match As Match)
                Dim parameterName As String = match.Groups(1).Value.Trim()

                If String.IsNullOrWhiteSpace(parameterName) Then
                    Return match.Value
                End If

                parameterName = parameterName.Replace(" ", "_")
                Return "?" & parameterName & "?"
            End Function)
    End Function


    ''' <summary>
    ''' The combined form is rewritten before the bare forms, and not HasValue before HasValue.
    ''' Otherwise a shorter pattern would consume part of a longer one. For example, "not
    ''' HasValue(?R?) OR T.R IN ?R?" becomes "(?R? IS NULL OR ?R? = '' OR T.R IN (?R?))".
    ''' </summary>
    Private Function NormalizeCrystalHasValueFilters(ByVal filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then
            Return filter
        End If

        filter = Regex.Replace(filter,
            "\bnot\s+HasValue\s*\(\s*(?<param>\?[^?]+\?)\s*\)\s+OR\s+(?<field>[A-Za-z0-9_\[\]\.]+)\s+\bIN\s+\k<param>",
            Function(match As Match)
                Dim param As String = match.Groups("param").Value
                Dim field As String = match.Groups("field").Value
                Return "(" & param & " IS NULL OR " & param & " = '' OR " & field & " IN (" & param & "))"
            End Function,
            RegexOptions.IgnoreCase)

        filter = Regex.Replace(filter,
            "\bnot\s+HasValue\s*\(\s*(?<param>\?[^?]+\?)\s*\)",
            Function(match As Match)
                Dim param As String = match.Groups("param").Value
                Return "(" & param & " IS NULL OR " & param & " = '')"
            End Function,
            RegexOptions.IgnoreCase)

        filter = Regex.Replace(filter,
            "\bHasValue\s*\(\s*(?<param>\?[^?]+\?)\s*\)",
            Function(match As Match)
                Dim param As String = match.Groups("param").Value
                Return "(" & param & " IS NOT NULL AND " & param & " <> '')"
            End Function,
            RegexOptions.IgnoreCase)

        Return filter
    End Function


    ''' <summary>
    ''' Date functions run before range filters so that Date(...) is already a quoted literal that
    ''' the range pattern's '[^']*' alternative accepts. The \b boundaries keep CurrentDate from
    ''' matching inside CurrentDateTime.
    ''' </summary>
    Private Function NormalizeCrystalFormulaSyntaxForAdvancedQuery(ByVal filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then
            Return filter
        End If

        filter = NormalizeCrystalDateFunctions(filter)
        filter = NormalizeCrystalRangeFilters(filter)
        filter = NormalizeCrystalIsNullFunctions(filter)
        filter = NormalizeCrystalStringAndNumberFunctions(filter)
        filter = NormalizeCrystalBooleanLiterals(filter)
        filter = NormalizeCrystalBooleanParameterComparisons(filter)
        filter = NormalizeCrystalNotFieldReferences(filter)

        filter = NormalizeCrystalIfThenElseFilters(filter)
        filter = NormalizeCrystalBareBooleanFieldReferences(filter)
        filter = NormalizeCrystalLikeWildcards(filter)

        filter = Regex.Replace(filter, "\bCurrentDateTime\b", "GETDATE()", RegexOptions.IgnoreCase)
        filter = Regex.Replace(filter, "\bCurrentDate\b", "@Date", RegexOptions.IgnoreCase)

        Return filter
    End Function


    ''' <summary>
    ''' A four-digit year with one- or two-digit month and day becomes a quoted yyyy-MM-dd literal
    ''' under the invariant culture, with DateTime adding HH:mm:ss. Out-of-range parts, such as
    ''' month 13, make the Date constructor throw. The catch then leaves the original call text in
    ''' place.
    ''' </summary>
    Private Function NormalizeCrystalDateFunctions(ByVal filter As String) As String
        filter = Regex.Replace(filter,
            "\bDate\s*\(\s*(?<year>\d{4})\s*,\s*(?<month>\d{1,2})\s*,\s*(?<day>\d{1,2})\s*\)",
            Function(match As Match)
                Dim year As Integer
                Dim month As Integer
                Dim day As Integer

                If Integer.TryParse(match.Groups("year").Value, year) AndAlso
                    Integer.TryParse(match.Groups("month").Value, month) AndAlso
                    Integer.TryParse(match.Groups("day").Value, day) Then

                    Try
                        Return "'" & New Date(year, month, day).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "'"
                    Catch
                    End Try
                End If

                Return match.Value
            End Function,
            RegexOptions.IgnoreCase)

        Return Regex.Replace(filter,
            "\bDateTime\s*\(\s*(?<year>\d{4})\s*,\s*(?<month>\d{1,2})\s*,\s*(?<day>\d{1,2})\s*,\s*(?<hour>\d{1,2})\s*,\s*(?<minute>\d{1,2})\s*,\s*(?<second>\d{1,2})\s*\)",
            Function(match As Match)
                Dim year As Integer
                Dim month As Integer
                Dim day As Integer
                Dim hour As Integer
                Dim minute As Integer
                Dim second As Integer

                If Integer.TryParse(match.Groups("year").Value, year) AndAlso
                    Integer.TryParse(match.Groups("month").Value, month) AndAlso
                    Integer.TryParse(match.Groups("day").Value, day) AndAlso
                    Integer.TryParse(match.Groups("hour").Value, hour) AndAlso
                    Integer.TryParse(match.Groups("minute").Value, minute) AndAlso
                    Integer.TryParse(match.Groups("second").Value, second) Then

                    Try
                        Return "'" & New Date(year, month, day, hour, minute, second).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
                    Catch
                    End Try
                End If

                Return match.Value
            End Function,
            RegexOptions.IgnoreCase)
    End Function


    Private Function NormalizeCrystalRangeFilters(ByVal filter As String) As String
        Return Regex.Replace(filter,
            "(?<field>[A-Za-z0-9_\[\]\.]+)\s+\bIN\s+(?<start>'[^']*'|@Date|GETDATE\(\)|\?[^?]+\?|[A-Za-z0-9_\[\]\.]+)\s+\bTO\s+(?<end>'[^']*'|@Date|GETDATE\(\)|\?[^?]+\?|[A-Za-z0-9_\[\]\.]+)",
            Function(match As Match)
                Return match.Groups("field").Value &
                    " BETWEEN " &
                    match.Groups("start").Value &
                    " AND " &
                    match.Groups("end").Value
            End Function,
            RegexOptions.IgnoreCase)
    End Function


    ''' <summary>
    ''' The negated form is rewritten first. If it were not, the plain pattern would match inside it
    ''' and leave "not (x IS NULL)". Only simple operands are recognized: identifiers, brackets,
    ''' dots and "?". A call with a nested expression inside is left unchanged.
    ''' </summary>
    Private Function NormalizeCrystalIsNullFunctions(ByVal filter As String) As String
        filter = Regex.Replace(filter,
            "\bnot\s+IsNull\s*\(\s*(?<expr>[A-Za-z0-9_\[\]\.\?]+)\s*\)",
            Function(match As Match)
                Dim expr As String = match.Groups("expr").Value
                Return "(" & expr & " IS NOT NULL)"
            End Function,
            RegexOptions.IgnoreCase)

        Return Regex.Replace(filter,
            "\bIsNull\s*\(\s*(?<expr>[A-Za-z0-9_\[\]\.\?]+)\s*\)",
            Function(match As Match)
                Dim expr As String = match.Groups("expr").Value
                Return "(" & expr & " IS NULL)"
            End Function,
            RegexOptions.IgnoreCase)
    End Function


    ''' <summary>
    ''' UpperCase and LowerCase are renamed at their opening parenthesis, so any argument works.
    ''' ToNumber and ToText match only simple operands. TRY_CONVERT gives NULL instead of an error
    ''' when a value does not convert.
    ''' </summary>
    Private Function NormalizeCrystalStringAndNumberFunctions(ByVal filter As String) As String
        filter = Regex.Replace(filter, "\bUpperCase\s*\(", "UPPER(", RegexOptions.IgnoreCase)
        filter = Regex.Replace(filter, "\bLowerCase\s*\(", "LOWER(", RegexOptions.IgnoreCase)

        filter = Regex.Replace(filter,
            "\bToNumber\s*\(\s*(?<expr>[A-Za-z0-9_\[\]\.\?]+)\s*\)",
            Function(match As Match)
                Dim expr As String = match.Groups("expr").Value
                Return "TRY_CONVERT(decimal(38, 10), " & expr & ")"
            End Function,
            RegexOptions.IgnoreCase)

        filter = Regex.Replace(filter,
            "\bToText\s*\(\s*(?<expr>[A-Za-z0-9_\[\]\.\?]+)\s*\)",
            Function(match As Match)
                Dim expr As String = match.Groups("expr").Value
                Return "CAST(" & expr & " AS varchar(max))"
            End Function,
            RegexOptions.IgnoreCase)

        Return filter
    End Function

    ''' <summary>
    ''' True and False are rewritten only next to =, &lt;&gt; or !=, on either side, becoming 1 and
    ''' 0. The \b keeps names such as TrueValue unchanged, and a bare True with no comparison is
    ''' left as it is.
    ''' </summary>
    Private Function NormalizeCrystalBooleanLiterals(ByVal filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then
            Return filter
        End If

        filter = Regex.Replace(filter, "(?<op>=|<>|!=)\s*True\b", "${op} 1", RegexOptions.IgnoreCase)
        filter = Regex.Replace(filter, "(?<op>=|<>|!=)\s*False\b", "${op} 0", RegexOptions.IgnoreCase)
        filter = Regex.Replace(filter, "\bTrue\s*(?<op>=|<>|!=)", "1 ${op}", RegexOptions.IgnoreCase)
        filter = Regex.Replace(filter, "\bFalse\s*(?<op>=|<>|!=)", "0 ${op}", RegexOptions.IgnoreCase)

        Return filter
    End Function

End Class
