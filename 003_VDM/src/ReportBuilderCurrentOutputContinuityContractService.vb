' Checks that a proposed SQL revision keeps the planner's per-output decisions when the current
' query is being modified. Validate runs only for the modify_current action and gets the
' projections of both SQL texts through a delegate the caller supplies. For each decision it finds
' the matching output in each list by alias, by whole expression or by trailing column name.
' Lineage checks need the column to appear in the expression, then resolve the table through
' FROM/JOIN tables and aliases read by one shared regex. Every helper works on the SQL text alone
' and keeps no state between calls; the result collects issue messages and an outcome.
Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Outcome stays "skipped" when Validate returns early; otherwise it becomes "passed", "failed" or
''' "unable_to_verify".
''' </summary>
Friend NotInheritable Class ReportBuilderCurrentOutputContinuityValidationResult
    Public Property Outcome As String = "skipped"
    Public Property ReferencedOutputs As List(Of String) = New List(Of String)()
    Public Property Issues As List(Of String) = New List(Of String)()
End Class

Friend NotInheritable Class ReportBuilderCurrentOutputContinuityContractService
    ''' <summary>
    ''' Captures the table after FROM or JOIN as up to three dot-separated parts, each bare or
    ''' wrapped in brackets, double quotes or backticks, plus an optional alias with or without AS;
    ''' the lookahead stops a following JOIN, WHERE, ON or GROUP from being taken as the alias. For
    ''' example "FROM sales.Orders o WHERE" gives table sales.Orders and alias o.
    ''' </summary>
    Private Shared ReadOnly TableReferencePattern As New Regex(
        "(?is)\b(?:FROM|JOIN)\s+" &
        "(?<table>(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)(?:\s*\.\s*(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)){0,2})" &
        "(?:\s+(?:AS\s+)?(?!(?:JOIN|WHERE|ON|GROUP)\b)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*))?",
        RegexOptions.Compiled)

    ''' <summary>
    ''' Strips one matching pair of outer quotes, brackets or backticks and trims again, so "
    ''' [Amount] " becomes "Amount"; Nothing becomes empty, and a single character is returned
    ''' unchanged because at least two are needed for a pair.
    ''' </summary>
    Friend Shared Function NormalizeCurrentOutputReference(value As String) As String
        Dim normalized = (If(value, "")).Trim()
        If normalized.Length >= 2 AndAlso
           ((normalized(0) = "'"c AndAlso normalized(normalized.Length - 1) = "'"c) OrElse
            (normalized(0) = "["c AndAlso normalized(normalized.Length - 1) = "]"c) OrElse
            (normalized(0) = "`"c AndAlso normalized(normalized.Length - 1) = "`"c) OrElse
            (normalized(0) = """"c AndAlso normalized(normalized.Length - 1) = """"c)) Then
            normalized = normalized.Substring(1, normalized.Length - 2).Trim()
        End If
        Return normalized
    End Function

    Friend Shared Function IsAdvancedQueryExpressionReference(value As String) As Boolean
        Return Regex.IsMatch(NormalizeCurrentOutputReference(value), "^@EX[A-Za-z_][A-Za-z0-9_$#]*$", RegexOptions.IgnoreCase)
    End Function

    Friend Shared Function CurrentOutputReferencesMatch(left As String, right As String) As Boolean
        Return String.Equals(
            NormalizeCurrentOutputIdentity(left),
            NormalizeCurrentOutputIdentity(right),
            StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Shared Function Validate(
            context As ReportBuilderRequestContext,
            proposedSql As String,
            currentSql As String,
            extractProjections As Func(Of String, List(Of SqlProjectionInfo))) As ReportBuilderCurrentOutputContinuityValidationResult
        Dim result As New ReportBuilderCurrentOutputContinuityValidationResult()
        ' A missing input, or any QueryAction other than modify_current, returns the result with
        ' no issues and the outcome still "skipped".
        If context Is Nothing OrElse
           Not String.Equals(If(context.QueryAction, ""), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(proposedSql) OrElse
           String.IsNullOrWhiteSpace(currentSql) OrElse
           extractProjections Is Nothing Then
            Return result
        End If

        ' Decisions with no output name are dropped; if none remain, the result is also returned
        ' as skipped.
        Dim decisions = If(context.ActiveCurrentOutputDecisions, New List(Of CurrentOutputDecisionPayload)()).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.outputName)).
            ToList()
        If decisions.Count = 0 Then
            Return result
        End If

        ' Duplicates are removed only from the reported list; the loop below still visits every
        ' decision, including repeated names.
        result.ReferencedOutputs = decisions.
            Select(Function(item) item.outputName.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        ' A Nothing return from the delegate is treated as an empty list, which leaves every
        ' decision unresolved against the current SQL.
        Dim currentProjections = If(extractProjections.Invoke(currentSql), New List(Of SqlProjectionInfo)())
        Dim proposedProjections = If(extractProjections.Invoke(proposedSql), New List(Of SqlProjectionInfo)())
        Dim unresolvedCount As Integer = 0

        For Each decision In decisions
            Dim outputName = decision.outputName.Trim()
            Dim action = (If(decision.action, "")).Trim().ToLowerInvariant()
            Dim currentProjection = FindOutputProjection(currentProjections, outputName)
            Dim finalProjection = FindOutputProjection(proposedProjections, outputName)
            ' An output that cannot be found in the current SQL is counted separately, so the
            ' outcome can tell "unable to verify" apart from "failed".
            If currentProjection Is Nothing Then
                result.Issues.Add($"current SQL output `{outputName}` could not be resolved for continuity validation")
                unresolvedCount += 1
                Continue For
            End If

            ' An action not listed here adds no issue once the current output has been resolved.
            Select Case action
                Case "remove"
                    If finalProjection IsNot Nothing Then
                        result.Issues.Add($"`{outputName}` was planned for removal but remains in the final projection")
                    End If
                ' A replacement must exist, name the target column and trace back to the target
                ' table; the ElseIf chain reports only the first check that fails.
                Case "replace"
                    If finalProjection Is Nothing Then
                        result.Issues.Add($"replacement output `{outputName}` is missing from the final projection")
                    ElseIf String.IsNullOrWhiteSpace(decision.targetColumnName) OrElse
                           Not ExpressionMentionsIdentifier(finalProjection.Expression, decision.targetColumnName) Then
                        result.Issues.Add($"replacement output `{outputName}` does not use the authorized target column `{decision.targetColumnName}`")
                    ElseIf Not ProjectionUsesLineage(finalProjection.Expression, proposedSql, decision.targetTableKey, decision.targetColumnName) Then
                        result.Issues.Add($"replacement output `{outputName}` does not use the authorized target lineage `{decision.targetTableKey}.{decision.targetColumnName}`")
                    End If
                ' Source lineage is checked against both the current and the proposed SQL, so a
                ' planner claim that was already wrong is reported apart from a change made by the
                ' revision.
                Case "retain", "group", "aggregate"
                    If finalProjection Is Nothing Then
                        result.Issues.Add($"referenced current output `{outputName}` is missing from the final projection")
                        Continue For
                    End If
                    If Not ProjectionUsesLineage(currentProjection.Expression, currentSql, decision.sourceTableKey, decision.sourceColumnName) Then
                        result.Issues.Add($"planner source lineage for `{outputName}` does not match the current SQL")
                    End If
                    If Not ProjectionUsesLineage(finalProjection.Expression, proposedSql, decision.sourceTableKey, decision.sourceColumnName) Then
                        result.Issues.Add($"final SQL changed `{outputName}` away from `{decision.sourceTableKey}.{decision.sourceColumnName}`")
                    End If
                    ' The GROUP BY check looks only for the column name, not for its table.
                    If String.Equals(action, "group", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not GroupByUsesLineage(proposedSql, decision.sourceColumnName) Then
                        result.Issues.Add($"`{outputName}` was planned as group but its physical column is absent from GROUP BY")
                    End If
                    ' Aggregation is detected by a call to one of the listed functions anywhere in
                    ' the final expression.
                    If String.Equals(action, "aggregate", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not Regex.IsMatch(If(finalProjection.Expression, ""), "\b(?:SUM|COUNT|AVG|MIN|MAX|STDEV|STDDEV|VAR|VARIANCE)\s*\(", RegexOptions.IgnoreCase) Then
                        result.Issues.Add($"`{outputName}` was planned as aggregate but its final expression is not aggregated")
                    End If
            End Select
        Next

        ' Example: two decisions, one unresolved and one clean, give one issue and an unresolved
        ' count of one, so "unable_to_verify". If the second also failed there would be two issues
        ' against one unresolved, so "failed".
        result.Outcome = If(result.Issues.Count = 0,
            "passed",
            If(result.Issues.Count = unresolvedCount, "unable_to_verify", "failed"))
        Return result
    End Function

    ''' <summary>
    ''' Returns the first projection whose alias, whole expression or last dotted identifier has the
    ''' same identity as the output name; for example, expression o.[Amount] with no alias matches
    ''' output "Amount". Nothing entries are skipped, and a Nothing list yields Nothing.
    ''' </summary>
    Private Shared Function FindOutputProjection(
            projections As IEnumerable(Of SqlProjectionInfo),
            outputName As String) As SqlProjectionInfo
        Dim sought = NormalizeCurrentOutputIdentity(outputName)
        Return If(projections, Enumerable.Empty(Of SqlProjectionInfo)()).
            FirstOrDefault(Function(item)
                               If item Is Nothing Then Return False
                               If String.Equals(NormalizeCurrentOutputIdentity(item.AliasName), sought, StringComparison.OrdinalIgnoreCase) Then
                                   Return True
                               End If
                               Dim expression = (If(item.Expression, "")).Trim()
                               If String.Equals(NormalizeCurrentOutputIdentity(expression), sought, StringComparison.OrdinalIgnoreCase) Then
                                   Return True
                               End If
                               ' Takes the final segment after the last dot, with optional
                               ' quoting; an expression such as SUM(x) fails this match, so it is
                               ' found only through its alias.
                               Dim nameMatch = Regex.Match(expression, "(?:^|\.)(?:\[|""|`)?(?<name>[A-Za-z_][A-Za-z0-9_$#]*)(?:\]|""|`)?$")
                               Return nameMatch.Success AndAlso
                                      String.Equals(NormalizeCurrentOutputIdentity(nameMatch.Groups("name").Value), sought, StringComparison.OrdinalIgnoreCase)
                           End Function)
    End Function

    Private Shared Function NormalizeCurrentOutputIdentity(value As String) As String
        Dim normalized = NormalizeCurrentOutputReference(value)
        If normalized.StartsWith("@EX", StringComparison.OrdinalIgnoreCase) AndAlso normalized.Length > 3 Then
            normalized = normalized.Substring(3)
        End If
        Return NormalizeIdentifier(normalized)
    End Function

    ''' <summary>
    ''' The column must appear as a whole identifier in the expression, and with no table key that
    ''' alone is enough. Otherwise a qualifier.column reference to that column must resolve through
    ''' the alias map to a table that matches the key. If none does, the fallback below accepts any
    ''' FROM/JOIN table in the SQL that matches the key.
    ''' </summary>
    Private Shared Function ProjectionUsesLineage(
            expression As String,
            sql As String,
            tableKey As String,
            columnName As String) As Boolean
        If String.IsNullOrWhiteSpace(expression) OrElse
           String.IsNullOrWhiteSpace(columnName) OrElse
           Not ExpressionMentionsIdentifier(expression, columnName) Then
            Return False
        End If
        If String.IsNullOrWhiteSpace(tableKey) Then
            Return True
        End If

        Dim normalizedTable = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(tableKey)
        Dim normalizedTail = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tableKey.Split("."c).LastOrDefault())
        Dim aliasMap = BuildAliasMap(sql)
        For Each qualifiedMatch As Match In Regex.Matches(
                expression,
                "(?<qual>[A-Za-z_][A-Za-z0-9_$#]*)\s*\.\s*(?:\[|""|`)?(?<column>[A-Za-z_][A-Za-z0-9_$#]*)(?:\]|""|`)?",
                RegexOptions.IgnoreCase)
            If String.Equals(NormalizeIdentifier(qualifiedMatch.Groups("column").Value), NormalizeIdentifier(columnName), StringComparison.OrdinalIgnoreCase) Then
                Dim resolvedTable As String = Nothing
                If aliasMap.TryGetValue(NormalizeIdentifier(qualifiedMatch.Groups("qual").Value), resolvedTable) AndAlso
                   TableIdentifiersMatch(resolvedTable, normalizedTable, normalizedTail) Then
                    Return True
                End If
            End If
        Next
        ' This fallback also accepts an unqualified column, so a plain column in a single-table
        ' query passes when its table is present.
        Return TableReferencePattern.Matches(If(sql, "")).
            Cast(Of Match)().
            Any(Function(tableMatch) TableIdentifiersMatch(tableMatch.Groups("table").Value, normalizedTable, normalizedTail))
    End Function

    ''' <summary>
    ''' Maps the last dotted part of each table, and its alias if present, to the full table text; a
    ''' later match overwrites an earlier one for the same key. For example "FROM sales.Orders o"
    ''' maps both Orders and o to sales.Orders.
    ''' </summary>
    Private Shared Function BuildAliasMap(sql As String) As Dictionary(Of String, String)
        Dim aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each tableMatch As Match In TableReferencePattern.Matches(If(sql, ""))
            Dim table = tableMatch.Groups("table").Value
            If String.IsNullOrWhiteSpace(table) Then Continue For
            aliases(NormalizeIdentifier(table.Split("."c).LastOrDefault())) = table
            If tableMatch.Groups("alias").Success Then
                aliases(NormalizeIdentifier(tableMatch.Groups("alias").Value)) = table
            End If
        Next
        Return aliases
    End Function

    ''' <summary>
    ''' Two names match on the whole normalized name or on the last dotted part alone, so dbo.Orders
    ''' and Orders count as the same table.
    ''' </summary>
    Private Shared Function TableIdentifiersMatch(candidate As String, normalizedTable As String, normalizedTail As String) As Boolean
        Dim candidateTable = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(candidate)
        Dim candidateTail = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(candidate.Split("."c).LastOrDefault())
        Return String.Equals(candidateTable, normalizedTable, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidateTail, normalizedTail, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The lazy body runs from the first GROUP BY up to HAVING, ORDER BY, a set operator or the end
    ''' of the text.
    ''' </summary>
    Private Shared Function GroupByUsesLineage(sql As String, columnName As String) As Boolean
        Dim groupByMatch = Regex.Match(
            If(sql, ""),
            "(?is)\bGROUP\s+BY\b(?<body>[\s\S]*?)(?=\bHAVING\b|\bORDER\s+BY\b|\bUNION\b|\bINTERSECT\b|\bEXCEPT\b|$)")
        Return groupByMatch.Success AndAlso ExpressionMentionsIdentifier(groupByMatch.Groups("body").Value, columnName)
    End Function

    ''' <summary>
    ''' The escaped identifier must not be next to other identifier characters, though brackets,
    ''' quotes or backticks may wrap it; so Amount matches [Amount] and t.Amount but not AmountDue.
    ''' A blank identifier always returns False.
    ''' </summary>
    Private Shared Function ExpressionMentionsIdentifier(expression As String, identifier As String) As Boolean
        If String.IsNullOrWhiteSpace(identifier) Then Return False
        Return Regex.IsMatch(
            If(expression, ""),
            "(?<![A-Za-z0-9_$#])(?:\[|""|`)?" & Regex.Escape(identifier.Trim()) & "(?:\]|""|`)?(?![A-Za-z0-9_$#])",
            RegexOptions.IgnoreCase)
    End Function

    Private Shared Function NormalizeIdentifier(value As String) As String
        Return ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(If(value, ""))
    End Function
End Class
