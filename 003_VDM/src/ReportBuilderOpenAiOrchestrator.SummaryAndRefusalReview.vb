' Prepares the inputs and fallbacks for two agent-driven stages. The first summarizes a successful
' query for knowledge storage. The second reviews SQL that the safety check refused. For the
' summary stage, the payload SQL is parsed into output columns, tables, join predicates and
' top-level WHERE/ORDER BY text. These pieces go either into a labelled prompt for an agent or
' into a deterministic title and description. For refusal review, a gate decides whether to ask
' the agent, the agent's answer is reduced to a fixed set of actions, and only specific refusal
' reasons may be overridden. The file also packages shared helpers as callback objects for the
' safety and intent-normalization services.
Option Compare Text

Imports System.Data
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Builds a summary without any agent by using only the parsed SQL and the request text. Each
    ''' projection contributes its trimmed alias, or its trimmed expression when the alias is blank.
    ''' Blanks are dropped, and the list is de-duplicated case-insensitively. So two projections
    ''' aliased Total and total produce a single Total.
    ''' </summary>
    Private Shared Function BuildFallbackSuccessfulQuerySummary(context As ReportBuilderRequestContext, payload As ReportBuilderAssistantPayload) As SuccessfulQuerySummaryAgentPayload
        Dim sql = (If(payload?.sql, "")).Trim()
        ' The request text is taken from the first non-blank of the built task request, the
        ' effective request and the latest message. It feeds only the search phrases, not the
        ' title or description.
        Dim renderingTitle = ReportBuilderKnowledgeContextRenderingService.CleanSuccessfulQueryMetadataText(
            FirstNonEmpty(BuildEffectiveTaskRequest(context), If(context?.EffectiveUserRequest, ""), If(context?.LatestUserMessage, "")))
        Dim projections = ExtractSqlProjections(sql)
        Dim outputColumns = projections.
            Select(Function(item)
                       Dim aliasName = (If(item.AliasName, "")).Trim()
                       If Not String.IsNullOrWhiteSpace(aliasName) Then
                           Return aliasName
                       End If

                       Return (If(item.Expression, "")).Trim()
                   End Function).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Top-level tables are preferred. Full-statement extraction is used only when the top
        ' level yields none.
        Dim tables = ReportBuilderSqlShapeService.ExtractTopLevelSqlTableSequence(sql)
        If tables.Count = 0 Then
            tables = ReportBuilderSqlShapeService.ExtractSqlTableSequence(sql)
        End If

        Dim title = BuildFallbackSuccessfulQueryTitle(outputColumns, tables)
        Dim outputSummary = If(outputColumns.Count > 0,
                               $"Returns {String.Join(", ", outputColumns)}.",
                               "")
        Dim whereClause = ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(sql)
        Dim orderByClause = ReportBuilderSqlShapeService.ExtractTopLevelOrderByClause(sql)
        ' WHERE and ORDER BY each add a labelled item only when present. The same list feeds both
        ' the description and filterSummary.
        Dim filterItems As New List(Of String)
        If Not String.IsNullOrWhiteSpace(whereClause) Then filterItems.Add($"Filters: {whereClause.Trim()}")
        If Not String.IsNullOrWhiteSpace(orderByClause) Then filterItems.Add($"Ordering: {orderByClause.Trim()}")

        Dim tableSuffix = If(tables.Count > 0, $" using {String.Join(", ", tables)}", "")
        Dim outputSuffix = If(outputColumns.Count > 0, $" with {String.Join(", ", outputColumns)}", "")
        ' The description is normally the output sentence plus the filter items. The second text
        ' is used only when both are empty, which means outputColumns is empty. In that case
        ' outputSuffix is blank, and the result reads "Query using Orders." or just "Query."
        Dim description = FirstNonEmpty(
            String.Join(" ",
                        {outputSummary, String.Join(" ", filterItems)}.
                        Where(Function(item) Not String.IsNullOrWhiteSpace(item))).Trim(),
            $"Query{tableSuffix}{outputSuffix}.")
        ' Search phrases combine the request text, title, description, the column names and the
        ' table names. The knowledge store normalizes them.
        Return New SuccessfulQuerySummaryAgentPayload With {
            .title = title,
            .description = description,
            .outputSummary = outputSummary,
            .filterSummary = String.Join(" ", filterItems),
            .searchPhrases = ConnectionKnowledgeStore.NormalizeKnowledgeSearchPhrases(
                {renderingTitle, title, description, String.Join(" ", outputColumns), String.Join(" ", tables)})
        }
    End Function

    ''' <summary>
    ''' Chooses the title by priority: output columns first, then table names, then a fixed phrase.
    ''' For example, columns Customer and Total give "Query with Customer, Total". No columns but
    ''' table Orders gives "Query Orders". Nothing usable gives "Saved query pattern". Null inputs
    ''' are treated as empty.
    ''' </summary>
    Private Shared Function BuildFallbackSuccessfulQueryTitle(projections As IEnumerable(Of String), tables As IEnumerable(Of String)) As String
        Dim outputColumns = If(projections, Enumerable.Empty(Of String)()).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            ToList()
        If outputColumns.Count > 0 Then
            Return $"Query with {String.Join(", ", outputColumns)}"
        End If

        Dim sourceNames = If(tables, Enumerable.Empty(Of String)()).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            ToList()
        If sourceNames.Count > 0 Then
            Return $"Query {String.Join(", ", sourceNames)}"
        End If

        Return "Saved query pattern"
    End Function

    ''' <summary>
    ''' Collapses runs of whitespace to single spaces. It then rejects text that reads like session
    ''' history or an instruction, returning empty. "Fixed the date filter" is rejected for the
    ''' whole word "fixed". "Sort by total" is rejected because it starts with "sort". "Monthly
    ''' sales by region" is returned unchanged.
    ''' </summary>
    Private Shared Function NormalizeDurableSuccessfulQuerySummaryText(value As String, titleOnly As Boolean) As String
        Dim text = Regex.Replace((If(value, "")).Trim(), "\s+", " ")
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        Dim lowered = text.ToLowerInvariant()
        ' Word boundaries mean only whole words match. "fixes" or "approvals" do not trigger the
        ' rule, but "fix" or "approval" anywhere in the text do.
        Dim sessionHistoryPattern = "\b(?:approved|approval|chat|current query|fix|fixed|kept|removed|requested|retry|" &
            "rerun|successful|validated|worked)\b"
        If Regex.IsMatch(lowered, sessionHistoryPattern, RegexOptions.IgnoreCase) Then
            Return ""
        End If

        ' This pattern is anchored at the start, so these words reject text only when they open
        ' it. "Sales that closed" is kept.
        Dim commandPattern = "^(?:sort|test|fix|retry|rerun|change|modify|update|remove|add|keep|use|run|pull|that|this)\b"
        If Regex.IsMatch(lowered, commandPattern, RegexOptions.IgnoreCase) Then
            Return ""
        End If

        Return text
    End Function

    ''' <summary>
    ''' Returns the first argument that is non-blank after trimming, in its trimmed form. A Nothing
    ''' array, or all-blank values, yields an empty string.
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values As String()) As String
        If values Is Nothing Then
            Return ""
        End If

        For Each value In values
            Dim candidate = (If(value, "")).Trim()
            If Not String.IsNullOrWhiteSpace(candidate) Then
                Return candidate
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Composes the prompt text for the summary agent as labelled sections separated by CRLF. It
    ''' reuses the same column and table extraction as the fallback summary, so both paths describe
    ''' the same query shape.
    ''' </summary>
    Private Shared Function BuildSuccessfulQuerySummaryInput(context As ReportBuilderRequestContext, payload As ReportBuilderAssistantPayload) As String
        Dim sql = (If(payload?.sql, "")).Trim()
        Dim projections = ExtractSqlProjections(sql)
        Dim outputColumns = projections.
            Select(Function(item)
                       Dim aliasName = (If(item.AliasName, "")).Trim()
                       If Not String.IsNullOrWhiteSpace(aliasName) Then
                           Return aliasName
                       End If

                       Return (If(item.Expression, "")).Trim()
                   End Function).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        Dim tables = ReportBuilderSqlShapeService.ExtractTopLevelSqlTableSequence(sql)
        If tables.Count = 0 Then
            tables = ReportBuilderSqlShapeService.ExtractSqlTableSequence(sql)
        End If

        Dim joinPredicates = ReportBuilderSqlShapeService.ExtractTopLevelJoinPredicates(sql)

        ' Empty sections get an explicit marker ("none captured" or "none") instead of a blank.
        ' Tables are joined with " -> " to keep their extracted order. Each join predicate becomes
        ' its own "- " bullet line. The SQL is fenced as a sql code block.
        Dim summaryInput = String.Join(vbCrLf, New String() {
            "Original/effective user request:",
            NormalizeSummary(ReportBuilderKnowledgeContextRenderingService.CleanSuccessfulQueryMetadataText(
                FirstNonEmpty(BuildEffectiveTaskRequest(context), If(context?.EffectiveUserRequest, ""), If(context?.LatestUserMessage, ""))),
                            "No user request was captured."),
            "",
            "Builder explanation:",
            NormalizeSummary(If(payload?.explanation, ""), "No explanation was captured."),
            "",
            "Result columns:",
            If(outputColumns.Count = 0, "none captured", String.Join(", ", outputColumns)),
            "",
            "Referenced tables:",
            If(tables.Count = 0, "none captured", String.Join(" -> ", tables)),
            "",
            "Join predicates:",
            If(joinPredicates.Count > 0, String.Join(vbCrLf, joinPredicates.Select(Function(item) "- " & item)), "none captured"),
            "",
            "Where clause:",
            NormalizeSummary(ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(sql), "none"),
            "",
            "Order by:",
            NormalizeSummary(ReportBuilderSqlShapeService.ExtractTopLevelOrderByClause(sql), "none"),
            "",
            "SQL:",
            "```sql",
            (If(sql, "")).Trim(),
            "```"
        })

        Return summaryInput
    End Function

    ''' <summary>
    ''' Decides whether a refused query deserves an agent review. It requires a context, a decision
    ''' and non-blank SQL. It also requires an outcome other than Allowed and a reason other than
    ''' the explicit non-read-only block. Finally, the SQL must be read-only for the connection's
    ''' provider, so write-capable SQL is never sent to review.
    ''' </summary>
    Private Shared Function ShouldRunRefusalReview(context As ReportBuilderRequestContext,
                                                   sql As String,
                                                   decision As ReportBuilderSqlSafetyDecision) As Boolean
        If context Is Nothing OrElse decision Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        If decision.Outcome = ReportBuilderSqlSafetyOutcome.Allowed Then
            Return False
        End If

        If String.Equals(If(decision.ReasonCode, ""), "non_readonly_sql_blocked", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider(ResolveProviderKind(context), sql)
    End Function

    ''' <summary>
    ''' Runs the "Refusal Review Agent" stage under the chat's id with the stage's configured model,
    ''' prompt, input text and response schema. Any missing invocation or payload turns into an
    ''' exception rather than a null result, so callers must catch it.
    ''' </summary>
    Private Async Function TryInvokeRefusalReviewAgentAsync(context As ReportBuilderRequestContext,
                                                            sql As String,
                                                            explanation As String,
                                                            decision As ReportBuilderSqlSafetyDecision,
                                                            cancellationToken As Threading.CancellationToken) As Task(Of RefusalReviewAgentPayload)
        Dim invocation = Await InvokeAgentAsync(Of RefusalReviewAgentPayload)(
            context?.ChatId,
            "Refusal Review Agent",
            "refusal-review",
            ResolveStageModel("Refusal Review Agent"),
            ReportBuilderPromptCatalog.RefusalReviewAgent(),
            BuildRefusalReviewInput(context, sql, explanation, decision),
            BuildRefusalReviewSchema(),
            cancellationToken).ConfigureAwait(False)
        Dim review = invocation?.Payload
        If review IsNot Nothing Then
            Return review
        End If

        Throw New InvalidOperationException("Refusal review did not return a usable result.")
    End Function

    ''' <summary>
    ''' Renders the review input as markdown-style sections. Each decision field defaults to empty
    ''' when the decision or the field is Nothing, so the section labels always appear even without
    ''' a decision.
    ''' </summary>
    Private Shared Function BuildRefusalReviewInput(context As ReportBuilderRequestContext,
                                                    sql As String,
                                                    explanation As String,
                                                    decision As ReportBuilderSqlSafetyDecision) As String
        Dim effectiveRequest = If(context?.EffectiveUserRequest, "")
        Dim latestRequest = If(context?.LatestUserMessage, "")
        Dim outcome = ""
        Dim reasonCode = ""
        Dim disposition = ""
        Dim answer = ""
        Dim explanationText = ""
        Dim validationSummary = ""
        If decision IsNot Nothing Then
            outcome = decision.Outcome.ToString()
            reasonCode = If(decision.ReasonCode, "")
            disposition = If(decision.Disposition, "")
            answer = If(decision.Answer, "")
            explanationText = If(decision.Explanation, "")
            validationSummary = If(decision.Validation?.Summary, "")
        End If

        Dim lines As New List(Of String) From {
            "## User Request",
            NormalizeSummary(effectiveRequest, latestRequest),
            "",
            "## Latest User Message",
            latestRequest,
            "",
            "## Query Context",
            $"Query action: {If(context?.QueryAction, "")}",
            $"Current SQL edit kind: {If(context?.CurrentSqlEditKind, "")}",
            $"Pending unbounded action: {If(context?.PendingUnboundedAction, "")}",
            "",
            "## Safety Decision",
            $"Outcome: {outcome}",
            $"Reason code: {reasonCode}",
            $"Disposition: {disposition}",
            "Answer:",
            answer,
            "Explanation:",
            explanationText,
            "",
            "## Validation Summary",
            validationSummary,
            "",
            "## Builder Explanation",
            If(explanation, ""),
            "",
            "## Generated SQL",
            "```sql",
            (If(sql, "")).Trim(),
            "```"
        }

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Accepts only the five known review actions. Each is returned trimmed and lowercased, so "
    ''' Apply " becomes "apply". Anything else, including Nothing, becomes an empty string for
    ''' callers to treat as no usable action.
    ''' </summary>
    Private Shared Function NormalizeRefusalReviewAction(value As String) As String
        Select Case (If(value, "")).Trim().ToLowerInvariant()
            Case "apply", "repair_again", "preview_only", "ask_clarification", "hard_block"
                Return (If(value, "")).Trim().ToLowerInvariant()
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Lets reviewed SQL replace a refusal only in narrow cases. The SQL must be read-only for the
    ''' provider, and the refusal reason must be one of the two raw-date-field grain codes, compared
    ''' trimmed and case-insensitively. Every other reason returns False, whatever the review said.
    ''' </summary>
    Private Shared Function CanApplyReviewedSql(context As ReportBuilderRequestContext,
                                                sql As String,
                                                decision As ReportBuilderSqlSafetyDecision) As Boolean
        If context Is Nothing OrElse decision Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        If Not ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider(ResolveProviderKind(context), sql) Then
            Return False
        End If

        Select Case (If(decision.ReasonCode, "")).Trim().ToLowerInvariant()
            Case "requested_month_grain_raw_date_field",
                 "requested_date_grain_raw_date_field"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Exposes this class's shared helpers to the safety service as delegates. The service can then
    ''' run orchestrator-specific checks and build blocked-preview text without referencing the
    ''' orchestrator directly.
    ''' </summary>
    Private Shared Function BuildSqlSafetyCallbacks() As ReportBuilderSqlSafetyCallbacks
        Return New ReportBuilderSqlSafetyCallbacks With {
            .ClearPendingQueryClarification = Sub(ctx) ClearPendingQueryClarification(ctx),
            .BuildBlockedSqlPreviewAnswer = Function(fallback) BuildBlockedSqlPreviewAnswer(fallback),
            .BuildBlockedSqlPreviewExplanation = Function(validationSummary, fallback) BuildBlockedSqlPreviewExplanation(validationSummary, fallback),
            .DescribeUnsafeConstantJoinPredicate = Function(candidateSql) DescribeUnsafeConstantJoinPredicate(candidateSql),
            .CountUnsafeConstantJoinPredicates = Function(candidateSql) CountUnsafeConstantJoinPredicates(candidateSql),
            .DetectConflictingDuplicateProjectionAliases = Function(candidateSql) DetectConflictingDuplicateProjectionAliases(candidateSql),
            .DetectRetainedOutputAliasLineageChange = Function(ctx, candidateSql) DetectRetainedOutputAliasLineageChange(ctx, candidateSql),
            .DetectRequestedMonthGrainDateFieldIssue = Function(ctx, candidateSql) DetectRequestedMonthGrainDateFieldIssue(ctx, candidateSql),
            .ResolveGroundedProjectionForRepair = Function(ctx, outputName) ResolveGroundedProjectionForRepair(ctx, outputName),
            .EvaluateUnboundedQuery = Function(ctx, candidateSql, candidateExplanation) EvaluateUnboundedQueryForSafety(ctx, candidateSql, candidateExplanation)
        }
    End Function

    ''' <summary>
    ''' Recovers the original expression for an output name so a repair can restore it. It searches
    ''' the opened report's SQL first, then the existing conversation SQL, skipping blank and
    ''' identical sources. A projection matches when its alias matches the name case-insensitively,
    ''' or its column name when the alias is Nothing.
    ''' </summary>
    Private Shared Function ResolveGroundedProjectionForRepair(context As ReportBuilderRequestContext, outputName As String) As String
        Dim targetName = (If(outputName, "")).Trim()
        If String.IsNullOrWhiteSpace(targetName) Then
            Return ""
        End If

        Dim sourceSqlValues As String() = {
            If(context?.CurrentOpenedReportSql, ""),
            ResolveExistingConversationSql(context)
        }
        For Each sourceSql In sourceSqlValues.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.Ordinal)
            Dim projections = ExtractSqlProjections(sourceSql)
            Dim matched = projections.FirstOrDefault(Function(item) String.Equals((If(item.AliasName, item.ColumnName)).Trim(), targetName, StringComparison.OrdinalIgnoreCase))
            If matched IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(matched.Expression) Then
                ' The alias keeps its own casing. For example, a request for "revenue" against
                ' "SUM(o.Total) AS Revenue" returns "SUM(o.Total) AS Revenue". A match without an
                ' alias uses the requested name as the new alias.
                Dim replacementName = If(String.IsNullOrWhiteSpace(matched.AliasName), targetName, matched.AliasName.Trim())
                Return $"{matched.Expression.Trim()} AS {replacementName}"
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Wires the intent-normalization helpers into the callback object used by the
    ''' intent-normalization service, in the same way as the safety callbacks.
    ''' </summary>
    Private Shared Function BuildIntentNormalizationCallbacks() As ReportBuilderIntentNormalizationCallbacks
        Return New ReportBuilderIntentNormalizationCallbacks With {
            .NormalizeSlashCommandRouting = Function(context, payload) NormalizeSlashCommandRouting(context, payload),
            .NormalizeIntent = Function(context, intent) NormalizeIntent(context, intent),
            .NormalizeEffectiveUserRequest = Function(context, effectiveUserRequest) NormalizeEffectiveUserRequest(context, effectiveUserRequest),
            .NormalizeVdmParameterValues = Function(values) NormalizeVdmParameterValues(values),
            .NormalizeSavedExampleMode = Function(value) NormalizeSavedExampleMode(value),
            .ClearPendingAssistantOffer = Sub(context) ClearPendingAssistantOffer(context)
        }
    End Function

End Class
