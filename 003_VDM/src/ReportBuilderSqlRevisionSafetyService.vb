' Checks SQL that the report builder proposes or is about to modify, using text heuristics and
' regular expressions. It flags name-style aliases bound to identifier columns, and duplicate
' expressions carrying conflicting aliases. It also flags constant join predicates, retained
' output aliases whose source expression changed, and raw date fields left in place when a month
' or year grain was requested. It decides whether an unbounded query may skip the guard because it
' only revises an approved or opened query without widening scope or row cardinality. All SQL
' parsing, read-only detection and request-state lookups go through delegates on the callbacks
' object given to the constructor; a missing delegate makes its wrapper return an empty or
' negative value, so the dependent checks report no issue or False. Results are lists of anonymous
' reason objects, message strings where empty means no issue, or Boolean decisions.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions

''' <summary>
''' Holds no state besides the callbacks reference set once in the constructor, so each result
''' depends only on the arguments and on what the delegates return.
''' </summary>
Friend NotInheritable Class ReportBuilderSqlRevisionSafetyService

    ''' <summary>
    ''' Never Nothing after construction, so wrappers only null-check the individual delegates on
    ''' it.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSqlRevisionSafetyCallbacks

    Friend Sub New(callbacks As ReportBuilderSqlRevisionSafetyCallbacks)
        ' A Nothing argument is replaced by a fresh callbacks instance, which keeps every later
        ' member access on _callbacks free of a null check.
        _callbacks = If(callbacks, New ReportBuilderSqlRevisionSafetyCallbacks())
    End Sub

    ''' <summary>
    ''' Runs two passes over the projections of the SQL being modified and returns anonymous objects
    ''' carrying a reasonCode. The first pass looks for one expression projected under both a name
    ''' alias and an identifier alias. The second pass runs only if the first finds nothing, and
    ''' looks for a single name alias whose expression looks like an id, number or code column.
    ''' Blank context, a blank message, a message without verification wording, non-read-only
    ''' current SQL or no projections all return the empty list.
    ''' </summary>
    Friend Function DetectCurrentSqlProjectionChallenge(context As ReportBuilderRequestContext) As List(Of Object)
        Dim projectionIssues As New List(Of Object)()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.LatestUserMessage) Then
            Return projectionIssues
        End If

        Dim normalizedMessage = context.LatestUserMessage
        ' Only messages that ask to check or confirm a binding go on. "check which column customer
        ' name uses" passes, while "add a total column" returns nothing.
        If Not Regex.IsMatch(normalizedMessage, "\b(?:check|verify|confirm|looks?\s+like|seems?\s+like|using|mapped|mapping|bound|alias)\b", RegexOptions.IgnoreCase) Then
            Return projectionIssues
        End If

        ' The SQL examined is the current query resolved from the context, not a proposed
        ' revision.
        Dim currentSql = ResolveCurrentSqlForModification(context)
        If Not LooksLikeReadOnlySql(currentSql) Then
            Return projectionIssues
        End If

        Dim projections = ExtractSqlProjections(currentSql)
        If projections.Count = 0 Then
            Return projectionIssues
        End If

        ' Tokens named in the request narrow which aliases matter. When the set is empty, the
        ' first pass treats every alias group as requested (see the If below), but the second pass
        ' then skips every projection because nothing can match.
        Dim requestFieldTokens = ExtractKnowledgeFieldTokens(normalizedMessage)
        ' Groups are keyed by the normalized expression, compared case-insensitively, and only
        ' groups with more than one projection are kept. For example, "c.cust_no AS [Customer
        ' Name], c.cust_no AS [Customer Number]" forms one group of two.
        Dim duplicateExpressionGroups = projections _
            .Where(Function(item) Not String.IsNullOrWhiteSpace(item.NormalizedExpression)) _
            .GroupBy(Function(item) item.NormalizedExpression, StringComparer.OrdinalIgnoreCase) _
            .Where(Function(group) group.Count() > 1) _
            .ToList()

        For Each group In duplicateExpressionGroups
            Dim aliasNames = group _
                .Select(Function(item) item.AliasName) _
                .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
            ' The same alias repeated on one expression is not a conflict, so at least two
            ' distinct non-blank aliases are required.
            If aliasNames.Count < 2 Then
                Continue For
            End If

            Dim aliasTokens = aliasNames.SelectMany(Function(aliasName) ExtractKnowledgeFieldTokens(aliasName)).ToList()
            Dim aliasHasRequestedToken = If(requestFieldTokens.Count = 0,
                                            True,
                                            aliasTokens.Any(Function(token) requestFieldTokens.Contains(token)))
            ' Both regexes match whole words, and underscore counts as a word character. An alias
            ' "Customer Name" therefore matches \bname\b, but "customer_name" does not, so
            ' snake_case aliases only reach this check through the second pass.
            Dim conflictingSemanticAliases = aliasNames.Any(Function(aliasName) Regex.IsMatch(aliasName, "\bname\b", RegexOptions.IgnoreCase)) AndAlso
                                             aliasNames.Any(Function(aliasName) Regex.IsMatch(aliasName, "\b(?:number|num|id|code)\b", RegexOptions.IgnoreCase))
            If Not aliasHasRequestedToken OrElse Not conflictingSemanticAliases Then
                Continue For
            End If

            ' Only the first projection's raw expression is reported, since every member of the
            ' group normalizes to the same text.
            projectionIssues.Add(New With {
                .reasonCode = "duplicate_projection_expression_for_different_aliases",
                .aliases = aliasNames,
                .expression = group.First().Expression
            })
        Next

        ' Returning here keeps the second pass from adding overlapping findings for aliases
        ' already reported.
        If projectionIssues.Count > 0 Then
            Return projectionIssues
        End If

        For Each projection In projections
            Dim tokens = ExtractKnowledgeFieldTokens(projection.AliasName)
            ' The alias must share a token with the request and contain the token "name" itself;
            ' aliases whose only tokens are unrelated to the message are ignored.
            If tokens.Count = 0 OrElse
               Not tokens.Any(Function(token) requestFieldTokens.Contains(token)) OrElse
               Not tokens.Contains("name") Then
                Continue For
            End If

            ' The expression must have an id, num, number or code segment bounded by the start,
            ' the end, a dot or an underscore, and no "name", "nam" or "nm" anywhere. "c.cust_id"
            ' qualifies. "c.cust_name_id" does not, because it contains "name".
            If Regex.IsMatch(projection.NormalizedExpression, "(?:^|\.|_)(?:id|num|number|code)(?:$|\.|_)", RegexOptions.IgnoreCase) AndAlso
               Not Regex.IsMatch(projection.NormalizedExpression, "name|nam|nm", RegexOptions.IgnoreCase) Then
                projectionIssues.Add(New With {
                    .reasonCode = "name_alias_uses_identifier_expression",
                    .aliasName = projection.AliasName,
                    .expression = projection.Expression
                })
            End If
        Next

        Return projectionIssues
    End Function

    ''' <summary>
    ''' Checks run in order, and the first decisive one wins. A supplied-parameter revision approves
    ''' at once. An opened advanced report that the user asked to run is judged only by signature
    ''' equality with its own SQL. Otherwise the proposal must revise the approved unbounded SQL,
    ''' either with the same scope or as the same current query, without widening cardinality.
    ''' </summary>
    Friend Function ShouldBypassUnboundedQueryGuard(context As ReportBuilderRequestContext, sql As String) As Boolean
        If context Is Nothing Then
            Return False
        End If
        If _callbacks.IsSuppliedParameterValueRevision IsNot Nothing AndAlso
           _callbacks.IsSuppliedParameterValueRevision.Invoke(context, sql) Then
            Return True
        End If

        ' When both flags are set, the result is returned here even if it is False, so the
        ' approved-SQL checks below are not consulted for an opened advanced report run.
        If context.OpenedReportUsesAdvancedQuery AndAlso context.OpenedReportRunRequested Then
            Return String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sql),
                                 ConnectionKnowledgeStore.NormalizeExampleSqlSignature(context.CurrentOpenedReportSql),
                                 StringComparison.OrdinalIgnoreCase)
        End If

        ' Without an approved unbounded query there is nothing to compare against, so the guard
        ' stays in force.
        Dim approvedSql = ResolveApprovedUnboundedSql(context)
        If String.IsNullOrWhiteSpace(approvedSql) Then
            Return False
        End If

        Return IsSameScopeProjectionRevisionOfApprovedUnboundedSql(approvedSql, sql) OrElse
               IsSameApprovedCurrentSqlRevision(context, approvedSql, sql)
    End Function

    ''' <summary>
    ''' Applies only to "modify_current" requests. The query being modified must have the same
    ''' normalized signature as the approved SQL, so the approval still covers it. The proposal is
    ''' then accepted when its cardinality class is the same as or narrower than the approved one.
    ''' </summary>
    Private Function IsSameApprovedCurrentSqlRevision(context As ReportBuilderRequestContext, approvedSql As String, proposedSql As String) As Boolean
        If context Is Nothing OrElse
           Not String.Equals(If(context.QueryAction, "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If String.IsNullOrWhiteSpace(approvedSql) OrElse String.IsNullOrWhiteSpace(proposedSql) OrElse
           Not LooksLikeReadOnlySql(approvedSql) OrElse Not LooksLikeReadOnlySql(proposedSql) Then
            Return False
        End If

        Dim currentSql = ResolveCurrentSqlForModification(context)
        If String.IsNullOrWhiteSpace(currentSql) OrElse
           Not String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(currentSql),
                             ConnectionKnowledgeStore.NormalizeExampleSqlSignature(approvedSql),
                             StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return IsSameOrNarrowerApprovedCardinalityRevision(approvedSql, proposedSql)
    End Function

    ''' <summary>
    ''' Accepts a proposal that keeps the approved query's top-level scope, meaning its FROM text
    ''' and everything after it up to GROUP BY, HAVING or ORDER BY. This lets the select list change
    ''' while joins and filters stay as approved. Both queries must be read-only, must yield at
    ''' least one projection and must pass the cardinality rule.
    ''' </summary>
    Friend Function IsSameScopeProjectionRevisionOfApprovedUnboundedSql(approvedSql As String,
                                                                        proposedSql As String) As Boolean
        If String.IsNullOrWhiteSpace(approvedSql) OrElse String.IsNullOrWhiteSpace(proposedSql) Then
            Return False
        End If

        If Not LooksLikeReadOnlySql(approvedSql) OrElse Not LooksLikeReadOnlySql(proposedSql) Then
            Return False
        End If

        Dim approvedScope = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(ExtractTopLevelResultSetScope(approvedSql))
        Dim proposedScope = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(ExtractTopLevelResultSetScope(proposedSql))
        If String.IsNullOrWhiteSpace(approvedScope) OrElse
           String.IsNullOrWhiteSpace(proposedScope) OrElse
           Not String.Equals(approvedScope, proposedScope, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim approvedProjections = ExtractSqlProjections(approvedSql)
        Dim proposedProjections = ExtractSqlProjections(proposedSql)
        If approvedProjections.Count = 0 OrElse proposedProjections.Count = 0 Then
            Return False
        End If

        Return IsSameOrNarrowerApprovedCardinalityRevision(approvedSql, proposedSql)
    End Function

    ''' <summary>
    ''' Equal classes pass. The only change allowed between classes is approved "detail" to proposed
    ''' "aggregate" over the same scope. "SELECT * FROM t WHERE x = 1" revised to "SELECT COUNT(*)
    ''' FROM t WHERE x = 1" passes, while the reverse direction returns False.
    ''' </summary>
    Private Function IsSameOrNarrowerApprovedCardinalityRevision(approvedSql As String,
                                                                 proposedSql As String) As Boolean
        Dim approvedCardinality = ResolveTopLevelCardinalityClass(approvedSql)
        Dim proposedCardinality = ResolveTopLevelCardinalityClass(proposedSql)
        If String.Equals(approvedCardinality, proposedCardinality, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals(approvedCardinality, "detail", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(proposedCardinality, "aggregate", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(ExtractTopLevelResultSetScope(approvedSql)),
                             ConnectionKnowledgeStore.NormalizeExampleSqlSignature(ExtractTopLevelResultSetScope(proposedSql)),
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Takes the text returned by ExtractTopLevelFromAndTail and cuts it at the earliest top-level
    ''' GROUP BY, HAVING or ORDER BY. "FROM orders o WHERE o.total &gt; 0 GROUP BY o.cust ORDER BY
    ''' 1" becomes "FROM orders o WHERE o.total &gt; 0".
    ''' </summary>
    Friend Function ExtractTopLevelResultSetScope(sql As String) As String
        Dim scope = ExtractTopLevelFromAndTail(sql)
        If String.IsNullOrWhiteSpace(scope) Then Return ""

        Dim cutIndex As Integer = -1
        ' All three keywords are searched and the smallest index kept, so a HAVING that appears
        ' without a GROUP BY still ends the scope.
        For Each keyword In New String() {"GROUP BY", "HAVING", "ORDER BY"}
            Dim keywordIndex = FindTopLevelKeyword(scope, keyword, 0)
            If keywordIndex >= 0 Then
                If cutIndex < 0 OrElse keywordIndex < cutIndex Then
                    cutIndex = keywordIndex
                End If
            End If
        Next
        If cutIndex >= 0 Then
            scope = scope.Substring(0, cutIndex).Trim()
        End If
        Return scope
    End Function

    ''' <summary>
    ''' Returns "unknown" only for blank input. A top-level GROUP BY, or any listed aggregate call
    ''' in the top-level select clause, gives "aggregate"; anything else is "detail". The regex also
    ''' matches windowed calls such as "SUM(x) OVER (...)".
    ''' </summary>
    Friend Function ResolveTopLevelCardinalityClass(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return "unknown"
        If FindTopLevelKeyword(sql, "GROUP BY", 0) >= 0 Then Return "aggregate"

        Dim selectClause = ExtractTopLevelSelectClause(sql)
        If Regex.IsMatch(selectClause,
                         "(?is)\b(?:COUNT|SUM|AVG|MIN|MAX|STDEV|STDDEV|VAR|VARIANCE)\s*\(") Then
            Return "aggregate"
        End If

        Return "detail"
    End Function

    ''' <summary>
    ''' Matches a JOIN followed, within 600 characters, by ON and a comparison of two literals that
    ''' is false, or by the keyword FALSE, optionally in parentheses. A predicate further than 600
    ''' characters from its JOIN keyword is not found.
    ''' </summary>
    Private Shared ReadOnly ConstantFalseJoinPredicatePattern As New Regex(
        "(?is)\bJOIN\b[\s\S]{0,600}?\bON\s*(?:\(?\s*(?:1\s*=\s*0|0\s*=\s*1|1\s*<>\s*1|0\s*<>\s*0|1\s*!=\s*1|0\s*!=\s*0|FALSE)\s*\)?)\b",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Same shape as the false pattern, but for comparisons that are always true, or the keyword
    ''' TRUE.
    ''' </summary>
    Private Shared ReadOnly ConstantTrueJoinPredicatePattern As New Regex(
        "(?is)\bJOIN\b[\s\S]{0,600}?\bON\s*(?:\(?\s*(?:1\s*=\s*1|0\s*=\s*0|1\s*<>\s*0|0\s*<>\s*1|1\s*!=\s*0|0\s*!=\s*1|TRUE)\s*\)?)\b",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' The false pattern is tested first, so SQL containing both kinds reports only
    ''' "constant_false_join_predicate".
    ''' </summary>
    Friend Function DescribeUnsafeConstantJoinPredicate(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return ""
        If ConstantFalseJoinPredicatePattern.IsMatch(sql) Then Return "constant_false_join_predicate"
        If ConstantTrueJoinPredicatePattern.IsMatch(sql) Then Return "constant_true_join_predicate"
        Return ""
    End Function

    ''' <summary>
    ''' Adds the non-overlapping match counts of the two patterns; blank SQL counts as zero.
    ''' </summary>
    Friend Function CountUnsafeConstantJoinPredicates(sql As String) As Integer
        If String.IsNullOrWhiteSpace(sql) Then Return 0
        Return ConstantFalseJoinPredicatePattern.Matches(sql).Count +
               ConstantTrueJoinPredicatePattern.Matches(sql).Count
    End Function

    ''' <summary>
    ''' Returns a message for the first expression group that carries both a descriptive alias
    ''' (name, label, description, desc, title) and an identifier alias (number, num, id, code, key,
    ''' identifier). Groups are not filtered by size here, but requiring two distinct aliases has
    ''' the same effect. The alias vocabulary is wider than the one used in
    ''' DetectCurrentSqlProjectionChallenge.
    ''' </summary>
    Friend Function DetectConflictingDuplicateProjectionAliases(sql As String) As String
        Dim projections = ExtractSqlProjections(sql)
        If projections.Count < 2 Then Return ""

        Dim duplicateExpressionGroups = projections _
                .Where(Function(item) Not String.IsNullOrWhiteSpace(item.NormalizedExpression)) _
                .GroupBy(Function(item) item.NormalizedExpression, StringComparer.OrdinalIgnoreCase)

        For Each group In duplicateExpressionGroups
            Dim aliasValues = group _
                    .Select(Function(item) item.AliasName) _
                    .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                    .Distinct(StringComparer.OrdinalIgnoreCase) _
                    .ToList()
            If aliasValues.Count < 2 Then Continue For

            Dim hasNameAlias = aliasValues.Any(Function(aliasName) Regex.IsMatch(aliasName, "\b(?:name|label|description|desc|title)\b", RegexOptions.IgnoreCase))
            Dim hasIdentifierAlias = aliasValues.Any(Function(aliasName) Regex.IsMatch(aliasName, "\b(?:number|num|id|code|key|identifier)\b", RegexOptions.IgnoreCase))
            If hasNameAlias AndAlso hasIdentifierAlias Then
                Return String.Format("The expression `{0}` is projected with conflicting semantic aliases: {1}.",
                                     group.First().Expression,
                                     String.Join(", ", aliasValues))
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Pairs current and proposed projections by normalized output name and reports the first
    ''' retained name whose source expression no longer normalizes to the same text, unless the
    ''' request asked for that change. Output names that were added or dropped are ignored.
    ''' Non-"modify_current" requests, non-read-only current SQL, or either side having no
    ''' projections return empty.
    ''' </summary>
    Friend Function DetectRetainedOutputAliasLineageChange(context As ReportBuilderRequestContext,
                                                          proposedSql As String) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(proposedSql) Then
            Return ""
        End If

        ' Unlike IsSameApprovedCurrentSqlRevision, this comparison does not trim QueryAction.
        If Not String.Equals(context.QueryAction, "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If

        Dim currentSql = ResolveCurrentSqlForModification(context)
        If String.IsNullOrWhiteSpace(currentSql) OrElse Not LooksLikeReadOnlySql(currentSql) Then
            Return ""
        End If

        Dim currentLineage = BuildProjectionLineageMap(currentSql)
        Dim proposedLineage = BuildProjectionLineageMap(proposedSql)
        If currentLineage.Count = 0 OrElse proposedLineage.Count = 0 Then
            Return ""
        End If

        For Each entry In currentLineage
            Dim proposedProjection As SqlProjectionInfo = Nothing
            If Not proposedLineage.TryGetValue(entry.Key, proposedProjection) OrElse proposedProjection Is Nothing Then
                Continue For
            End If

            Dim currentProjection = entry.Value
            If currentProjection Is Nothing OrElse ProjectionLineageEquivalent(currentProjection.Expression, proposedProjection.Expression) Then
                Continue For
            End If

            ' The alias is used when present, otherwise the raw expression, matching how
            ' BuildProjectionLineageMap keyed the entry.
            Dim outputName = ResolveProjectionOutputName(currentProjection)
            If IsRetainedAliasLineageChangeExplicitlyRequested(context, outputName, currentProjection.Expression, proposedProjection.Expression) Then
                Continue For
            End If

            ' The message lines are joined with CRLF, and the trailing Trim only affects the ends
            ' of the combined text.
            Return String.Join(vbCrLf, New String() {
                "The generated SQL changed the source expression for an existing output alias that was retained from the opened query.",
                $"Output alias: {outputName}",
                $"Original expression: {currentProjection.Expression}",
                $"Generated expression: {proposedProjection.Expression}",
                "This is logged for review only; retained alias source changes are allowed when the SQL otherwise passes safety and validation."
            }).Trim()
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Combines the latest message with the effective request; String.Join treats a Nothing part as
    ''' empty. Month is tested before year, so a request that matches both grain patterns is only
    ''' checked at month grain.
    ''' </summary>
    Friend Function DetectRequestedDateGrainFieldIssue(context As ReportBuilderRequestContext,
                                                      proposedSql As String) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(proposedSql) Then
            Return ""
        End If

        Dim requestText = String.Join(" ", {context.LatestUserMessage, context.EffectiveUserRequest}).Trim()
        If HasRequestedDateGrainContext(requestText, "month", "(?:month|monthly)") Then
            Return DetectRequestedDateGrainFieldIssue(context, proposedSql, requestText, "month")
        End If
        If HasRequestedDateGrainContext(requestText, "year", "(?:year|yearly|annual|annually)") Then
            Return DetectRequestedDateGrainFieldIssue(context, proposedSql, requestText, "year")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Passes straight to DetectRequestedDateGrainFieldIssue, so it reports year-grain problems as
    ''' well as month-grain ones.
    ''' </summary>
    Friend Function DetectRequestedMonthGrainDateFieldIssue(context As ReportBuilderRequestContext,
                                                           proposedSql As String) As String
        Return DetectRequestedDateGrainFieldIssue(context, proposedSql)
    End Function

    ''' <summary>
    ''' Recognizes three phrasings: "by" or "per" directly before the grain word, a grouping verb
    ''' within 80 characters before it, or the grain word within 80 characters before a grouping
    ''' verb. For month only, a relative phrase such as "last month" near the grouping verb reads as
    ''' a date filter and returns False immediately. So "summarize sales for last month" is False,
    ''' while "group sales by month" is True from the first test.
    ''' </summary>
    Private Shared Function HasRequestedDateGrainContext(requestText As String, grain As String, grainPattern As String) As Boolean
        If String.IsNullOrWhiteSpace(requestText) OrElse String.IsNullOrWhiteSpace(grain) OrElse String.IsNullOrWhiteSpace(grainPattern) Then
            Return False
        End If

        If Regex.IsMatch(requestText, "\b(?:by|per)\s+" & grainPattern & "\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        Dim groupingVerb = "\b(?:group(?:ed|ing)?|bucket|grain|breakdown|summari[sz]e|aggregate)\b"
        If Regex.IsMatch(requestText, groupingVerb & "[\s\S]{0,80}\b" & grainPattern & "\b", RegexOptions.IgnoreCase) Then
            If String.Equals(grain, "month", StringComparison.OrdinalIgnoreCase) AndAlso
               Regex.IsMatch(requestText, groupingVerb & "[\s\S]{0,80}\b(?:last|this|previous|next)\s+month\b", RegexOptions.IgnoreCase) Then
                Return False
            End If
            Return True
        End If

        If Regex.IsMatch(requestText, "\b" & grainPattern & "\b[\s\S]{0,80}" & groupingVerb, RegexOptions.IgnoreCase) Then
            If String.Equals(grain, "month", StringComparison.OrdinalIgnoreCase) AndAlso
               Regex.IsMatch(requestText, "\b(?:last|this|previous|next)\s+month\b[\s\S]{0,80}" & groupingVerb, RegexOptions.IgnoreCase) Then
                Return False
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The request's date-like field names, filtered as the comment below explains, are candidates.
    ''' Filters are hidden by the validation surface, and every accepted grain expression around
    ''' each candidate is removed. If a candidate still appears anywhere, the raw field is treated
    ''' as grouped or projected. With a month request, "SELECT DATE_TRUNC('month', o.order_date),
    ''' COUNT(*) ... GROUP BY DATE_TRUNC('month', o.order_date)" leaves no order_date and returns
    ''' empty, while "GROUP BY o.order_date" returns the message.
    ''' </summary>
    Private Function DetectRequestedDateGrainFieldIssue(context As ReportBuilderRequestContext,
                                                        proposedSql As String,
                                                        requestText As String,
                                                        grain As String) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(proposedSql) OrElse String.IsNullOrWhiteSpace(grain) Then
            Return ""
        End If
        ' Field names are identifiers containing date, dte or dt. A table qualifier is dropped.
        ' Names already carrying a _month or _year suffix, or absent from the SQL, are excluded.
        ' When the request names no such field, date-like names from the SQL outside WHERE are
        ' used instead.
        Dim requestedDateFields = Regex.Matches(requestText,
                                                "\b(?:[A-Za-z_][A-Za-z0-9_]*\.)?([A-Za-z_][A-Za-z0-9_]*(?:date|dte|dt)[A-Za-z0-9_]*)\b",
                                                RegexOptions.IgnoreCase) _
            .Cast(Of Match)() _
            .Select(Function(regexMatch) regexMatch.Groups(1).Value.Trim()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Where(Function(value) Not IsDerivedDateGrainName(value)) _
            .Where(Function(value) Regex.IsMatch(proposedSql, "\b" & Regex.Escape(value) & "\b", RegexOptions.IgnoreCase)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        If requestedDateFields.Count = 0 Then
            ' The fallback scans the same WHERE-stripped surface, so date columns that appear only
            ' in filters are never picked.
            requestedDateFields = ExtractDateFieldNamesFromSql(BuildDateGrainValidationSurface(proposedSql))
        End If
        If requestedDateFields.Count = 0 Then Return ""

        Dim validationSql = BuildDateGrainValidationSurface(proposedSql)
        For Each fieldName In requestedDateFields
            Dim escapedField = Regex.Escape(fieldName)
            validationSql = RemoveAcceptedDateGrainExpressions(validationSql, escapedField, grain)
        Next

        ' An optional table qualifier is allowed before the name, so "o.order_date" and
        ' "order_date" both count as still present.
        Dim rawDateFieldStillProjected = requestedDateFields.Any(Function(fieldName)
                                                                      Return Regex.IsMatch(validationSql,
                                                                                          "\b(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & Regex.Escape(fieldName) & "\b",
                                                                                          RegexOptions.IgnoreCase)
                                                                  End Function)
        If Not rawDateFieldStillProjected Then Return ""

        Return $"The request asks for {grain}-level date grouping, but the generated SQL appears to group by a raw date field instead of a {grain}-grain expression."
    End Function

    ''' <summary>
    ''' Deletes accepted grain expressions that wrap the given field, which must already be
    ''' regex-escaped. Any grain other than "month" gets the year rules. For month, any FORMAT or
    ''' CONVERT call that mentions the field is accepted whatever its format argument. For year, the
    ''' call must also contain yyyy, yy or year.
    ''' </summary>
    Private Shared Function RemoveAcceptedDateGrainExpressions(sql As String, escapedField As String, grain As String) As String
        Dim validationSql = If(sql, "")
        If String.Equals(grain, "month", StringComparison.OrdinalIgnoreCase) Then
            validationSql = Regex.Replace(validationSql,
                                          "\bDATE_TRUNC\s*\(\s*'month'\s*,\s*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*\)(?:::\s*date)?",
                                          "",
                                          RegexOptions.IgnoreCase)
            validationSql = Regex.Replace(validationSql,
                                          "\bDATEFROMPARTS\s*\(\s*YEAR\s*\(\s*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*\)\s*,\s*MONTH\s*\(\s*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*\)\s*,\s*1\s*\)",
                                          "",
                                          RegexOptions.IgnoreCase)
            validationSql = Regex.Replace(validationSql,
                                          "\b(?:FORMAT|CONVERT)\s*\([^\)]*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "[^\)]*\)",
                                          "",
                                          RegexOptions.IgnoreCase)
            Return validationSql
        End If

        validationSql = Regex.Replace(validationSql,
                                      "\bDATE_TRUNC\s*\(\s*'year'\s*,\s*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*\)(?:::\s*date)?",
                                      "",
                                      RegexOptions.IgnoreCase)
        validationSql = Regex.Replace(validationSql,
                                      "\bDATEFROMPARTS\s*\(\s*YEAR\s*\(\s*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*\)\s*,\s*1\s*,\s*1\s*\)",
                                      "",
                                      RegexOptions.IgnoreCase)
        validationSql = Regex.Replace(validationSql,
                                      "\bYEAR\s*\(\s*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*\)",
                                      "",
                                      RegexOptions.IgnoreCase)
        validationSql = Regex.Replace(validationSql,
                                      "\bDATEPART\s*\(\s*(?:year|yy|yyyy)\s*,\s*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*\)",
                                      "",
                                      RegexOptions.IgnoreCase)
        validationSql = Regex.Replace(validationSql,
                                      "\bEXTRACT\s*\(\s*YEAR\s+FROM\s+(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*\)",
                                      "",
                                      RegexOptions.IgnoreCase)
        validationSql = Regex.Replace(validationSql,
                                      "\bTO_CHAR\s*\(\s*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "\s*,\s*'Y{2,4}'\s*\)",
                                      "",
                                      RegexOptions.IgnoreCase)
        validationSql = Regex.Replace(validationSql,
                                      "\b(?:FORMAT|CONVERT)\s*\([^\)]*(?:[A-Za-z_][A-Za-z0-9_]*\.)?" & escapedField & "[^\)]*(?:yyyy|yy|year)[^\)]*\)",
                                      "",
                                      RegexOptions.IgnoreCase)
        Return validationSql
    End Function

    Private Shared Function BuildDateGrainValidationSurface(sql As String) As String
        Dim validationSql = If(sql, "")
        If String.IsNullOrWhiteSpace(validationSql) Then Return ""

        Return Regex.Replace(
            validationSql,
            "\bWHERE\b[\s\S]*?(?=\bGROUP\s+BY\b|\bORDER\s+BY\b|\bHAVING\b|\bUNION\b|\bINTERSECT\b|\bEXCEPT\b|$)",
            " WHERE ",
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Uses the same identifier pattern as the request scan, keeps names in order of first
    ''' appearance and removes duplicates case-insensitively.
    ''' </summary>
    Private Shared Function ExtractDateFieldNamesFromSql(sql As String) As List(Of String)
        If String.IsNullOrWhiteSpace(sql) Then
            Return New List(Of String)()
        End If

        Return Regex.Matches(sql,
                             "\b(?:[A-Za-z_][A-Za-z0-9_]*\.)?([A-Za-z_][A-Za-z0-9_]*(?:date|dte|dt)[A-Za-z0-9_]*)\b",
                             RegexOptions.IgnoreCase) _
            .Cast(Of Match)() _
            .Select(Function(regexMatch) regexMatch.Groups(1).Value.Trim()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Where(Function(value) Not IsDerivedDateGrainName(value)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' True for names that end in a date token followed by _month or _year, with the date token at
    ''' the start or after an underscore. "order_date_month" and "date_year" are True. "order_date"
    ''' and "orderdate_month" are False.
    ''' </summary>
    Private Shared Function IsDerivedDateGrainName(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Return Regex.IsMatch(value.Trim(),
                             "(?:^|_)(?:date|dte|dt)_(?:month|year)$",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Keys are normalized output names, compared case-insensitively. When two projections share an
    ''' output name, the first one is kept, and projections with a blank name are skipped.
    ''' </summary>
    Private Function BuildProjectionLineageMap(sql As String) As Dictionary(Of String, SqlProjectionInfo)
        Dim lineage As New Dictionary(Of String, SqlProjectionInfo)(StringComparer.OrdinalIgnoreCase)
        For Each projection In ExtractSqlProjections(sql)
            If projection Is Nothing Then
                Continue For
            End If
            Dim outputName = ResolveProjectionOutputName(projection)
            Dim normalizedOutputName = NormalizeProjectionOutputName(outputName)
            If String.IsNullOrWhiteSpace(normalizedOutputName) OrElse lineage.ContainsKey(normalizedOutputName) Then
                Continue For
            End If
            lineage(normalizedOutputName) = projection
        Next
        Return lineage
    End Function

    ''' <summary>
    ''' An unaliased projection such as "o.total" is named by its trimmed expression text.
    ''' </summary>
    Private Shared Function ResolveProjectionOutputName(projection As SqlProjectionInfo) As String
        If projection Is Nothing Then Return ""

        Dim aliasText = If(projection.AliasName, "").Trim()
        If Not String.IsNullOrWhiteSpace(aliasText) Then
            Return aliasText
        End If
        Return If(projection.Expression, "").Trim()
    End Function

    ''' <summary>
    ''' Goes through NormalizeSqlProjectionText, so without that delegate output names are only
    ''' trimmed before the case-insensitive dictionary lookup.
    ''' </summary>
    Private Function NormalizeProjectionOutputName(value As String) As String
        Return NormalizeSqlProjectionText(value)
    End Function

    ''' <summary>
    ''' Both sides are normalized by the same delegate and compared ignoring case, so only
    ''' differences that the delegate keeps count as a lineage change.
    ''' </summary>
    Private Function ProjectionLineageEquivalent(leftExpression As String, rightExpression As String) As Boolean
        Return String.Equals(NormalizeSqlProjectionText(leftExpression), NormalizeSqlProjectionText(rightExpression), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Also reads the prior substantive user message, so a request made one turn earlier still
    ''' counts. There are three ways to pass. A verb such as change or use may appear within 120
    ''' characters before the output name ("change revenue to use net sales"). The change may be an
    ''' aggregate adaptation the request asked for. Or it may be a formatting adaptation the request
    ''' asked for.
    ''' </summary>
    Private Shared Function IsRetainedAliasLineageChangeExplicitlyRequested(context As ReportBuilderRequestContext,
                                                                           outputName As String,
                                                                           currentExpression As String,
                                                                           proposedExpression As String) As Boolean
        If context Is Nothing Then Return False

        Dim requestText = String.Join(" ", {context.LatestUserMessage, context.EffectiveUserRequest, context.PriorSubstantiveUserMessage}).Trim()
        If String.IsNullOrWhiteSpace(requestText) Then Return False

        Dim normalizedOutputName = If(outputName, "").Trim()
        If Not String.IsNullOrWhiteSpace(normalizedOutputName) AndAlso
           Regex.IsMatch(requestText, "\b(?:replace|redefine|change|switch|use)\b[\s\S]{0,120}\b" & Regex.Escape(normalizedOutputName) & "\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        If IsExplicitAggregateLineageRedefinition(requestText, normalizedOutputName, currentExpression, proposedExpression) Then
            Return True
        End If
        If IsExplicitFormattingLineageRedefinition(requestText, normalizedOutputName, currentExpression, proposedExpression) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Needs formatting wording in the request, and a proposed expression that only wraps the
    ''' current one in CAST, CONVERT, ROUND or FORMAT. The request must also mention one of the
    ''' output name's tokens, optionally plural, or a generic word such as column or amount. An
    ''' output name without usable tokens passes. For alias "net_revenue" the token is "revenue", so
    ''' "round the revenues to 2 decimals" passes.
    ''' </summary>
    Private Shared Function IsExplicitFormattingLineageRedefinition(requestText As String, outputName As String, currentExpression As String, proposedExpression As String) As Boolean
        If String.IsNullOrWhiteSpace(requestText) OrElse String.IsNullOrWhiteSpace(currentExpression) OrElse String.IsNullOrWhiteSpace(proposedExpression) Then
            Return False
        End If

        Dim formattingRequestPattern = "\b(?:format(?:ted|ting)?|decimal(?:s)?|d\s*2|two\s+decimals?|2\s+decimals?|scale|precision|cast|convert|rounded?|rounding|display)\b"
        If Not Regex.IsMatch(requestText, formattingRequestPattern, RegexOptions.IgnoreCase) Then
            Return False
        End If
        If Not IsFormattingAdaptationOfRetainedExpression(currentExpression, proposedExpression) Then
            Return False
        End If

        Dim outputTokens = ExtractIdentifierTokens(outputName)
        If outputTokens.Count = 0 Then Return True
        Return outputTokens.Any(Function(token) Regex.IsMatch(requestText, "\b" & Regex.Escape(token) & "s?\b", RegexOptions.IgnoreCase)) OrElse
               Regex.IsMatch(requestText, "\b(?:field|column|value|amount|number|metric|measure|output|result)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Needs aggregate wording in the request, including the spelling "aggrigate", and a proposed
    ''' expression that adapts the current one by aggregation. Unlike the formatting check, an
    ''' output name without tokens does not pass automatically; the request must then name a
    ''' calculation, metric, measure or summary basis.
    ''' </summary>
    Private Shared Function IsExplicitAggregateLineageRedefinition(requestText As String, outputName As String, currentExpression As String, proposedExpression As String) As Boolean
        If String.IsNullOrWhiteSpace(requestText) OrElse String.IsNullOrWhiteSpace(currentExpression) OrElse String.IsNullOrWhiteSpace(proposedExpression) Then
            Return False
        End If

        Dim aggregateRequestPattern = "\b(?:aggrigat(?:e|ed|ion)|aggregat(?:e|ed|ion)|group(?:ed)?\s+by|combine(?:d)?|one\s+row\s+per|summar(?:y|ize|ized|ise|ised)|sum(?:med)?|total(?:ed)?)\b"
        If Not Regex.IsMatch(requestText, aggregateRequestPattern, RegexOptions.IgnoreCase) Then
            Return False
        End If
        If Not IsAggregateAdaptationOfRetainedExpression(currentExpression, proposedExpression) Then
            Return False
        End If

        Dim outputTokens = ExtractIdentifierTokens(outputName)
        If outputTokens.Count > 0 AndAlso
           outputTokens.Any(Function(token) Regex.IsMatch(requestText, "\b" & Regex.Escape(token) & "s?\b", RegexOptions.IgnoreCase)) Then
            Return True
        End If

        Return Regex.IsMatch(requestText, "\b(?:calculation|metric|measure|source\s+logic|based\s+on\s+(?:the\s+)?(?:summary|summarized|aggregate|aggregated|sum|summed|total))\b",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' "o.amount" against "SUM(o.amount)" normalizes to the same text and passes because the
    ''' proposal contains an aggregate call. "o.qty * o.price" against "SUM(o.qty * o.price)" does
    ''' not normalize equal, since only a bare column is unwrapped. It still passes the fallback:
    ''' both use the distinct references {o.qty, o.price} and neither has numeric literals.
    ''' </summary>
    Private Shared Function IsAggregateAdaptationOfRetainedExpression(currentExpression As String, proposedExpression As String) As Boolean
        Dim normalizedCurrent = NormalizeAggregateAdaptedExpression(currentExpression)
        Dim normalizedProposed = NormalizeAggregateAdaptedExpression(proposedExpression)
        If String.IsNullOrWhiteSpace(normalizedCurrent) OrElse String.IsNullOrWhiteSpace(normalizedProposed) Then
            Return False
        End If
        If String.Equals(normalizedCurrent, normalizedProposed, StringComparison.OrdinalIgnoreCase) Then
            Return Regex.IsMatch(proposedExpression, "\b(?:SUM|AVG|MIN|MAX)\s*\(", RegexOptions.IgnoreCase)
        End If
        If Not Regex.IsMatch(proposedExpression, "\b(?:SUM|AVG|MIN|MAX)\s*\(", RegexOptions.IgnoreCase) Then
            Return False
        End If

        Dim currentReferences = ExtractQualifiedColumnReferences(currentExpression)
        Dim proposedReferences = ExtractQualifiedColumnReferences(proposedExpression)
        If currentReferences.Count = 0 OrElse proposedReferences.Count = 0 OrElse currentReferences.Count <> proposedReferences.Count Then
            Return False
        End If
        If currentReferences.Any(Function(reference) Not proposedReferences.Contains(reference)) Then
            Return False
        End If

        Return String.Equals(NormalizeNumericLiteralSignature(currentExpression), NormalizeNumericLiteralSignature(proposedExpression), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' After the trailing alias is removed, the replace is repeated until nothing changes, so
    ''' nested wrappers peel one per pass. "MAX(SUM(o.x))" becomes "MAX(o.x)" and then "o.x". All
    ''' whitespace is removed last, so spacing differences never matter.
    ''' </summary>
    Private Shared Function NormalizeAggregateAdaptedExpression(expression As String) As String
        Dim normalized = If(expression, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        normalized = Regex.Replace(normalized,
                                   "(?is)\s+AS\s+(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_]*)\s*$",
                                   "")

        Dim previous As String = Nothing
        Do
            previous = normalized
            normalized = Regex.Replace(normalized,
                                       "\b(?:SUM|AVG|MIN|MAX)\s*\(\s*((?:[A-Za-z_][A-Za-z0-9_]*\.)?[A-Za-z_][A-Za-z0-9_]*)\s*\)",
                                       "$1",
                                       RegexOptions.IgnoreCase)
        Loop While Not String.Equals(normalized, previous, StringComparison.Ordinal)

        Return Regex.Replace(normalized, "\s+", "").Trim()
    End Function

    ''' <summary>
    ''' The proposed side must have lost at least one formatting wrapper. The current side may also
    ''' be wrapped. "o.amount" against "ROUND(o.amount, 2)" gives equal cores and passes. "o.a +
    ''' o.b" against "CAST(o.b + o.a AS decimal(18,2))" has equal references but literal signatures
    ''' "" and "18|2", so it fails.
    ''' </summary>
    Private Shared Function IsFormattingAdaptationOfRetainedExpression(currentExpression As String, proposedExpression As String) As Boolean
        Dim currentStripped = False
        Dim proposedStripped = False
        Dim normalizedCurrent = NormalizeFormattingAdaptedExpression(currentExpression, currentStripped)
        Dim normalizedProposed = NormalizeFormattingAdaptedExpression(proposedExpression, proposedStripped)
        If Not proposedStripped OrElse String.IsNullOrWhiteSpace(normalizedCurrent) OrElse String.IsNullOrWhiteSpace(normalizedProposed) Then
            Return False
        End If
        If String.Equals(normalizedCurrent, normalizedProposed, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim currentReferences = ExtractQualifiedColumnReferences(currentExpression)
        Dim proposedReferences = ExtractQualifiedColumnReferences(proposedExpression)
        If currentReferences.Count = 0 OrElse proposedReferences.Count = 0 OrElse currentReferences.Count <> proposedReferences.Count Then
            Return False
        End If
        If currentReferences.Any(Function(reference) Not proposedReferences.Contains(reference)) Then
            Return False
        End If

        Return String.Equals(NormalizeNumericLiteralSignature(currentExpression), NormalizeNumericLiteralSignature(proposedExpression), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The flag is only ever OR-ed to True, so callers must initialise it to False. It ends True if
    ''' any layer was removed. "ROUND(CAST(o.x AS decimal(18,2)), 2) AS amt" loses its alias, then
    ''' ROUND, then CAST, and returns "o.x" with the flag set.
    ''' </summary>
    Private Shared Function NormalizeFormattingAdaptedExpression(expression As String, ByRef strippedFormattingWrapper As Boolean) As String
        Dim normalized = If(expression, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        normalized = StripProjectionAlias(normalized)
        Dim previous As String = Nothing
        Do
            previous = normalized
            Dim stripped As Boolean = False
            normalized = StripOuterFormattingWrapper(normalized, stripped)
            strippedFormattingWrapper = strippedFormattingWrapper OrElse stripped
        Loop While Not String.Equals(normalized, previous, StringComparison.Ordinal)

        Return Regex.Replace(normalized, "\s+", "").Trim()
    End Function

    Private Shared Function StripProjectionAlias(value As String) As String
        Return Regex.Replace(If(value, "").Trim(),
                             "(?is)\s+AS\s+(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_]*)\s*$",
                             "").Trim()
    End Function

    ''' <summary>
    ''' Removes one layer per call, after peeling redundant outer parentheses. CAST keeps the value
    ''' before its last " AS ". CONVERT keeps its second argument, the value in CONVERT(type,
    ''' value[, style]). ROUND and FORMAT keep their first argument. Every function form needs at
    ''' least two arguments, so "ROUND(x)" is returned unchanged.
    ''' </summary>
    Private Shared Function StripOuterFormattingWrapper(value As String, ByRef stripped As Boolean) As String
        stripped = False
        Dim normalized = StripBalancedOuterParentheses(If(value, "").Trim())
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        ' The greedy group runs to the last " AS " before the type, so a value that itself
        ' contains " AS " stays whole.
        Dim castMatch = Regex.Match(normalized,
                                    "(?is)^(?:TRY_)?CAST\s*\(\s*(.+)\s+AS\s+[^()]+(?:\([^)]*\))?\s*\)$")
        If castMatch.Success Then
            stripped = True
            Return castMatch.Groups(1).Value.Trim()
        End If

        Dim convertArgs = TryExtractFunctionArguments(normalized, "(?:TRY_)?CONVERT")
        If convertArgs.Count >= 2 Then
            stripped = True
            Return convertArgs(1).Trim()
        End If

        Dim roundArgs = TryExtractFunctionArguments(normalized, "ROUND")
        If roundArgs.Count >= 2 Then
            stripped = True
            Return roundArgs(0).Trim()
        End If

        Dim formatArgs = TryExtractFunctionArguments(normalized, "FORMAT")
        If formatArgs.Count >= 2 Then
            stripped = True
            Return formatArgs(0).Trim()
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Returns an empty list unless the text starts with the function name and "(" and ends with
    ''' the ")" that closes it, so "ROUND(a, 2) + ROUND(b, 2)" gives none. Commas split arguments
    ''' only at depth 0, so "decimal(18,2)" stays one argument.
    ''' </summary>
    Private Shared Function TryExtractFunctionArguments(value As String, functionNamePattern As String) As List(Of String)
        Dim args As New List(Of String)()
        Dim expressionText = If(value, "").Trim()
        ' functionNamePattern is inserted as regex text, which lets "(?:TRY_)?CONVERT" cover both
        ' spellings.
        Dim openMatch = Regex.Match(expressionText, "(?is)^" & functionNamePattern & "\s*\(")
        If Not openMatch.Success OrElse Not expressionText.EndsWith(")", StringComparison.Ordinal) Then
            Return args
        End If

        Dim inner = expressionText.Substring(openMatch.Length, expressionText.Length - openMatch.Length - 1)
        Dim depth = 0
        Dim start = 0
        For idx = 0 To inner.Length - 1
            Dim ch = inner(idx)
            If ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                If depth = 0 Then Return New List(Of String)()
                depth -= 1
            ElseIf ch = ","c AndAlso depth = 0 Then
                args.Add(inner.Substring(start, idx - start).Trim())
                start = idx + 1
            End If
        Next
        ' The last argument is added after the loop, so "ROUND(x)" yields one argument and
        ' "ROUND()" one empty argument; callers that require two treat both as no wrapper.
        args.Add(inner.Substring(start).Trim())
        Return args
    End Function

    ''' <summary>
    ''' Peels matching outer pairs repeatedly, so "((o.x))" becomes "o.x". "(a)+(b)" is left alone
    ''' because its first parenthesis closes before the end.
    ''' </summary>
    Private Shared Function StripBalancedOuterParentheses(value As String) As String
        Dim normalized = If(value, "").Trim()
        Dim changed As Boolean
        Do
            changed = False
            If normalized.Length >= 2 AndAlso normalized(0) = "("c AndAlso normalized(normalized.Length - 1) = ")"c AndAlso HasBalancedOuterParentheses(normalized) Then
                normalized = normalized.Substring(1, normalized.Length - 2).Trim()
                changed = True
            End If
        Loop While changed
        Return normalized
    End Function

    ''' <summary>
    ''' True only when the opening parenthesis closes at the last character. For "(a)+(b)" the depth
    ''' reaches zero at index 2, so the result is False.
    ''' </summary>
    Private Shared Function HasBalancedOuterParentheses(value As String) As Boolean
        Dim depth = 0
        For idx = 0 To value.Length - 1
            Dim ch = value(idx)
            If ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                depth -= 1
                If depth = 0 AndAlso idx < value.Length - 1 Then
                    Return False
                End If
                If depth < 0 Then
                    Return False
                End If
            End If
        Next
        Return depth = 0
    End Function

    ''' <summary>
    ''' Only qualifier.column pairs are collected, lowercased. Unqualified columns give an empty
    ''' set, so "amount" against "SUM(amount)" fails the reference count test in both adaptation
    ''' checks.
    ''' </summary>
    Private Shared Function ExtractQualifiedColumnReferences(value As String) As HashSet(Of String)
        Return Regex.Matches(If(value, ""), "\b[A-Za-z_][A-Za-z0-9_]*\.[A-Za-z_][A-Za-z0-9_]*\b") _
            .Cast(Of Match)() _
            .Select(Function(regexMatch) regexMatch.Value.Trim().ToLowerInvariant()) _
            .Where(Function(reference) Not String.IsNullOrWhiteSpace(reference)) _
            .ToHashSet(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Collects free-standing numbers in order, skipping digits that are part of identifiers such
    ''' as "col2", and joins them with "|". "ROUND(o.x * 1.5, 2)" gives "1.5|2".
    ''' </summary>
    Private Shared Function NormalizeNumericLiteralSignature(value As String) As String
        Dim literals = Regex.Matches(If(value, ""), "(?<![A-Za-z0-9_])\d+(?:\.\d+)?(?![A-Za-z0-9_])") _
            .Cast(Of Match)() _
            .Select(Function(regexMatch) regexMatch.Value.Trim()) _
            .ToList()
        Return String.Join("|", literals)
    End Function

    ''' <summary>
    ''' Splits on any non-alphanumeric character, lowercases, and keeps tokens of at least four
    ''' characters. "net_revenue_pct" yields only "revenue".
    ''' </summary>
    Private Shared Function ExtractIdentifierTokens(value As String) As List(Of String)
        Return Regex.Matches(If(value, ""), "[A-Za-z][A-Za-z0-9]*") _
            .Cast(Of Match)() _
            .Select(Function(regexMatch) regexMatch.Value.Trim().ToLowerInvariant()) _
            .Where(Function(token) token.Length >= 4 AndAlso
                                   Not String.Equals(token, "pct", StringComparison.OrdinalIgnoreCase)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    Private Function ResolveApprovedUnboundedSql(context As ReportBuilderRequestContext) As String
        ' An absent delegate gives "", which leaves the unbounded-query guard in force unless an
        ' earlier check approved the query.
        Return If(_callbacks.ResolveApprovedUnboundedSql Is Nothing, "", _callbacks.ResolveApprovedUnboundedSql.Invoke(context))
    End Function

    Private Function LooksLikeReadOnlySql(value As String) As Boolean
        ' An absent delegate makes every SQL look non-read-only, so all checks that require
        ' read-only SQL return empty or False.
        Return _callbacks.LooksLikeReadOnlySql IsNot Nothing AndAlso _callbacks.LooksLikeReadOnlySql.Invoke(value)
    End Function

    Private Function ExtractTopLevelFromAndTail(sql As String) As String
        ' An absent delegate gives an empty scope, which makes
        ' IsSameScopeProjectionRevisionOfApprovedUnboundedSql return False.
        Return If(_callbacks.ExtractTopLevelFromAndTail Is Nothing, "", _callbacks.ExtractTopLevelFromAndTail.Invoke(sql))
    End Function

    Private Function FindTopLevelKeyword(text As String, keyword As String, startIndex As Integer) As Integer
        ' An absent delegate gives -1 (not found), so scopes are never cut and GROUP BY never
        ' marks a query as aggregate.
        Return If(_callbacks.FindTopLevelKeyword Is Nothing, -1, _callbacks.FindTopLevelKeyword.Invoke(text, keyword, startIndex))
    End Function

    Private Function ExtractTopLevelSelectClause(sql As String) As String
        ' An absent delegate gives "", so cardinality can only become "aggregate" through a
        ' top-level GROUP BY.
        Return If(_callbacks.ExtractTopLevelSelectClause Is Nothing, "", _callbacks.ExtractTopLevelSelectClause.Invoke(sql))
    End Function

    Private Function ExtractSqlProjections(sql As String) As List(Of SqlProjectionInfo)
        ' An absent delegate gives an empty list, and every projection-based detector then reports
        ' nothing.
        Return If(_callbacks.ExtractSqlProjections Is Nothing, New List(Of SqlProjectionInfo)(), _callbacks.ExtractSqlProjections.Invoke(sql))
    End Function

    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        ' An absent delegate gives "", which stops the checks that work on the current query.
        Return If(_callbacks.ResolveCurrentSqlForModification Is Nothing, "", _callbacks.ResolveCurrentSqlForModification.Invoke(context))
    End Function

    Private Function NormalizeSqlProjectionText(value As String) As String
        ' Without the delegate, values are only trimmed, so lineage comparisons become exact text
        ' matches apart from case.
        Return If(_callbacks.NormalizeSqlProjectionText Is Nothing, If(value, "").Trim(), _callbacks.NormalizeSqlProjectionText.Invoke(value))
    End Function

    Private Function ExtractKnowledgeFieldTokens(value As String) As HashSet(Of String)
        ' An absent delegate gives an empty case-insensitive set, which makes the second
        ' projection pass of DetectCurrentSqlProjectionChallenge match nothing.
        Return If(_callbacks.ExtractKnowledgeFieldTokens Is Nothing, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), _callbacks.ExtractKnowledgeFieldTokens.Invoke(value))
    End Function

End Class
