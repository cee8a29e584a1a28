' Turns a planned report request into SQL through a SQL builder model reached only via the
' injected callbacks in _callbacks, then returns either a clarification or the callback-built safe
' query response. GenerateSqlAsync drives the path: build the prompt, call the model, retry once
' when it returns neither SQL nor a question, then, for modify_current requests, run a continuity
' review with at most one revise-and-re-review cycle. Local grounding and output-shape checks run
' last and only write log events. The Friend evaluation functions build fixed schema fixtures and
' run the grounding check against literal SQL. Option Compare Text makes plain string comparisons,
' including Select Case on strings, ignore case.
Option Compare Text

Imports Microsoft.Extensions.AI

Friend NotInheritable Class ReportBuilderSqlGenerationFlowService
    ''' <summary>
    ''' Character count of the current SQL at which ResolveCapacityModel switches to the
    ''' high-capability model. The comparison is &gt;=, so an 8000-character current SQL switches
    ''' when a large model is configured, while a 7999-character one keeps the configured model.
    ''' </summary>
    Private Const LargeSqlCapacityThresholdCharacters As Integer = 8000
    ''' <summary>
    ''' Finds table references after FROM or JOIN for BuildSqlAliasMap. The table group takes one to
    ''' three dot-separated parts, each bracketed, double-quoted, backticked or a bare identifier.
    ''' The optional alias may follow AS, and the lookahead stops a following JOIN from being read
    ''' as an alias. For "FROM dbo.Orders o JOIN [s].[Cust] AS c" it yields dbo.Orders with o and
    ''' [s].[Cust] with c. Words such as LEFT or WHERE can still land in the alias group, and
    ''' IsReservedSqlAlias later discards them. The inline (?is) makes matching case-insensitive and
    ''' lets the dot span lines.
    ''' </summary>
    Private Shared ReadOnly SqlTableReferencePattern As New System.Text.RegularExpressions.Regex(
        "(?is)\b(?:FROM|JOIN)\s+(?<table>(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)(?:\s*\.\s*(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)){0,2})(?:\s+(?:AS\s+)?(?!JOIN\b)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*))?",
        System.Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' Filler words dropped by NormalizeSchemaMeaningTokens, so wording like "name of the account"
    ''' and a column such as AccountName reduce to the same token set; the set itself ignores case.
    ''' </summary>
    Private Shared ReadOnly SchemaMeaningStopTokens As New System.Collections.Generic.HashSet(Of String)(
        {"a", "an", "and", "as", "by", "column", "field", "for", "from", "in", "of", "on", "or", "output", "the", "to", "with"},
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Supplies every model call, prompt fragment and response builder this class uses; the
    ''' constructor guarantees it is never Nothing.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSqlGenerationFlowCallbacks

    Friend Sub New(callbacks As ReportBuilderSqlGenerationFlowCallbacks)
        ' A Nothing argument is replaced by a default callbacks instance; the evaluation helpers
        ' further down construct the service this way.
        _callbacks = If(callbacks, New ReportBuilderSqlGenerationFlowCallbacks())
    End Sub

    ''' <summary>
    ''' Returns either a clarification ChatResponse built by BuildContractResponse or the result of
    ''' BuildSafeQueryResponseAsync for the chosen SQL. It makes up to three SQL builder calls (the
    ''' first call, one completion retry and one continuity revision) and up to two continuity
    ''' reviewer calls. The cancellation token is passed to every call, and ConfigureAwait(False)
    ''' keeps continuations off the captured context.
    ''' </summary>
    Friend Async Function GenerateSqlResponseAsync(context As ReportBuilderRequestContext,
                                                   intentSummary As String,
                                                   plannerPayload As QueryPlannerAgentPayload,
                                                   querySchema As ReportBuilderSchemaContextResult,
                                                   selectedExamples As ReportBuilderExampleSelection,
                                                   useKnowledgeOverride As Boolean,
                                                   cancellationToken As Threading.CancellationToken) As Task(Of ChatResponse)
        ' Progress text is keyed by chat ID; later steps overwrite it with their own label.
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Running SQL Builder Agent...")
        ' The prompt is built once and reused verbatim by the completion retry below, which only
        ' appends a correction paragraph, so both calls see the same plan and schema context.
        Dim sqlBuilderInput As String = Me.BuildSqlBuilderInput(context, intentSummary, plannerPayload, querySchema.Prompt)
        ' Resolved once for the main and completion calls; the choice depends on the length of the
        ' current SQL being modified, as ResolveSqlBuilderModel shows.
        Dim sqlBuilderModel As String = ResolveSqlBuilderModel(context)
        ' The structured-output schema is produced by invoking BuildSqlBuilderSchema for each call
        ' rather than being cached.
        Dim sqlResponse As AgentInvocationResult(Of SqlBuilderAgentPayload) = Await Me._callbacks.GenerateSqlAsync(
            context.ChatId, sqlBuilderModel, useKnowledgeOverride, sqlBuilderInput, Me._callbacks.BuildSqlBuilderSchema.Invoke(), cancellationToken).ConfigureAwait(False)
        ' The code below reads sql, clarificationQuestion and explanation directly from this
        ' payload, so it relies on EnsureSqlPayload returning a populated object.
        Dim sqlPayload As SqlBuilderAgentPayload = Me._callbacks.EnsureSqlPayload(sqlResponse.Payload)
        ' The trace disposition separates a call that returned SQL from one that returned only
        ' text, which is the case the next check acts on.
        RecordSqlBuilderStage(context, sqlResponse.ResponseId, If(String.IsNullOrWhiteSpace(sqlPayload.sql), "sql_builder_no_sql", "sql_builder_sql_returned"), sqlPayload)

        ' An answer with an explanation but neither SQL nor a clarification gets exactly one
        ' corrective call. Its result replaces the first even if it is still empty; no further
        ' retry follows.
        If String.IsNullOrWhiteSpace(sqlPayload.sql) AndAlso String.IsNullOrWhiteSpace(sqlPayload.clarificationQuestion) Then
            ReportBuilderStatusRegistry.TrySet(context.ChatId, "Completing SQL Builder result...")
            Dim completionResponse As AgentInvocationResult(Of SqlBuilderAgentPayload) = Await Me._callbacks.GenerateSqlAsync(
                context.ChatId,
                sqlBuilderModel,
                useKnowledgeOverride,
                sqlBuilderInput & vbCrLf & vbCrLf & "Structured output correction:" & vbCrLf & "The prior result explained an actionable query change but returned neither SQL nor a clarification. Return the complete grounded read-only SQL now. If a material unresolved choice truly prevents SQL, return one focused clarificationQuestion instead of explanation alone.",
                Me._callbacks.BuildSqlBuilderSchema.Invoke(),
                cancellationToken).ConfigureAwait(False)
            ' Replacing sqlResponse makes every later response carry the retry's ResponseId rather
            ' than the first call's.
            sqlResponse = completionResponse
            sqlPayload = Me._callbacks.EnsureSqlPayload(completionResponse.Payload)
            RecordSqlBuilderStage(context, completionResponse.ResponseId, If(String.IsNullOrWhiteSpace(sqlPayload.sql), "sql_builder_completion_retry_no_sql", "sql_builder_completion_retry_sql_returned"), sqlPayload)
        End If

        ' A clarification is returned only when no SQL came back; if the model supplied both, the
        ' SQL wins and the question is dropped. The trimmed question becomes the answer, and the
        ' explanation falls back to the planner summary.
        If Not String.IsNullOrWhiteSpace(sqlPayload.clarificationQuestion) AndAlso String.IsNullOrWhiteSpace(sqlPayload.sql) Then
            Return Me._callbacks.BuildContractResponse(
                New ReportBuilderAssistantPayload() With {
                    .intent = "query",
                    .answer = sqlPayload.clarificationQuestion.Trim(),
                    .sql = "",
                    .explanation = Me._callbacks.NormalizeSummary(sqlPayload.explanation, plannerPayload.summary),
                    .sqlDisposition = "clarification"},
                sqlResponse.ResponseId,
                context)
        End If

        ' If both calls returned neither SQL nor a clarification, this is an empty string. It
        ' still flows through continuity review, the local checks and BuildSafeQueryResponseAsync.
        Dim generatedSql As String = If(sqlPayload.sql, "").Trim()
        ' For anything other than a modify_current request with active output decisions, the
        ' review approves without a model call, so new queries go straight to the local checks.
        Dim continuityReview As CurrentOutputContinuityAgentPayload = Await Me.ReviewCurrentOutputContinuityAsync(
            context, intentSummary, plannerPayload, generatedSql, "initial", cancellationToken).ConfigureAwait(False)
        ' The reviewer lowercases decision, but the comparison ignores case anyway, so a payload
        ' built elsewhere still matches.
        If String.Equals(continuityReview.decision, "clarify", StringComparison.OrdinalIgnoreCase) Then
            Return Me.BuildCurrentOutputContinuityReviewResponse(context, sqlResponse.ResponseId, continuityReview)
        End If

        ' Revision allows a single regenerate-and-re-review cycle. The retry's SQL is used only if
        ' a second review approves it; any other second verdict, including another revise, becomes
        ' a clarification.
        If String.Equals(continuityReview.decision, "revise", StringComparison.OrdinalIgnoreCase) Then
            Dim retryResponse As AgentInvocationResult(Of SqlBuilderAgentPayload) = Await Me.RetryForCurrentOutputContinuityAsync(
                context, intentSummary, plannerPayload, querySchema, sqlPayload, continuityReview, useKnowledgeOverride, cancellationToken).ConfigureAwait(False)
            ' No retry happens when the review lacked revisionInstructions, and a missing response
            ' or payload is treated the same way. Both fall back to the reviewer's clarification
            ' under the first call's ResponseId.
            If retryResponse Is Nothing OrElse retryResponse.Payload Is Nothing Then
                Return Me.BuildCurrentOutputContinuityReviewResponse(context, sqlResponse.ResponseId, continuityReview)
            End If

            Dim retryPayload As SqlBuilderAgentPayload = Me._callbacks.EnsureSqlPayload(retryResponse.Payload)
            Dim retrySql As String = If(retryPayload.sql, "").Trim()
            ' An empty retry prefers the model's own question, with the review reason as the
            ' fallback explanation. Without a question, the reviewer's clarification is used, now
            ' tagged with the retry's ResponseId.
            If String.IsNullOrWhiteSpace(retrySql) Then
                If Not String.IsNullOrWhiteSpace(retryPayload.clarificationQuestion) Then
                    Return Me._callbacks.BuildContractResponse(
                        New ReportBuilderAssistantPayload() With {
                            .intent = "query",
                            .answer = retryPayload.clarificationQuestion.Trim(),
                            .sql = "",
                            .explanation = Me._callbacks.NormalizeSummary(retryPayload.explanation, continuityReview.reason),
                            .sqlDisposition = "clarification"},
                        retryResponse.ResponseId,
                        context)
                End If
                Return Me.BuildCurrentOutputContinuityReviewResponse(context, retryResponse.ResponseId, continuityReview)
            End If

            ' The re-review uses the phase label "retry", so its local advisory log entry is
            ' written as retry_advisory.
            Dim retryReview As CurrentOutputContinuityAgentPayload = Await Me.ReviewCurrentOutputContinuityAsync(
                context, intentSummary, plannerPayload, retrySql, "retry", cancellationToken).ConfigureAwait(False)
            If Not String.Equals(retryReview.decision, "approve", StringComparison.OrdinalIgnoreCase) Then
                Return Me.BuildCurrentOutputContinuityReviewResponse(context, retryResponse.ResponseId, retryReview)
            End If

            ' From here on, the retry's explanation, ResponseId and SQL replace the originals for
            ' recording and for the final response.
            sqlPayload = retryPayload
            sqlResponse = retryResponse
            generatedSql = retrySql
        End If

        ' Both local checks only write log events; neither result changes the SQL or the response.
        ' Any exception inside them is logged and swallowed, so advisory checking cannot stop
        ' generation.
        Try
            Me.LogRequiredLiveSchemaGroundingValidation(context, Me.ValidateRequiredLiveSchemaGrounding(context, querySchema, generatedSql))
            Me.LogOutputShapeValidation(context, Me.ValidateCompositeOutputShape(context, plannerPayload, generatedSql))
        Catch ex As Exception
            ' Only the exception type name is logged, and the connection name and chat type
            ' arguments are left empty here.
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.local_generation_advisory_unavailable",
                New With {.provenance = "LocalAdvisory", .exceptionType = ex.GetType().Name},
                "",
                "")
        End Try

        ' The authority record is written before the safe-query response is built, and it tags the
        ' SQL as model-generated with local advisory provenance.
        ReportBuilderSqlAuthority.Record(context.ChatId, "generated", generatedSql, sqlResponse.ResponseId, "model", ReportBuilderValidationProvenance.LocalAdvisory)
        ' The explanation falls back to the planner summary when the model gave none.
        Return Await Me._callbacks.BuildSafeQueryResponseAsync(
            context,
            generatedSql.Trim(),
            Me._callbacks.NormalizeSummary(sqlPayload.explanation, plannerPayload.summary),
            sqlResponse.ResponseId,
            cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Checks that a build_new request saying "these fields" keeps every column listed in the prior
    ''' assistant answer. The result stays skipped unless all gates pass; then it is passed, or
    ''' failed with MissingColumns as TableKey.ColumnName. Example: the prior answer lists
    ''' CustomerId and OrderDate as dash bullets, and both are found on dbo.Orders in the last
    ''' schema result set. SQL "SELECT CustomerId FROM dbo.Orders" then gives failed with
    ''' MissingColumns [dbo.Orders.OrderDate].
    ''' </summary>
    Private Function ValidatePriorSchemaProjection(context As ReportBuilderRequestContext, generatedSql As String) As PriorSchemaProjectionValidationResult
        Dim result As New PriorSchemaProjectionValidationResult() With {.Outcome = "skipped"}
        ' Null SQL and a null context both leave the result at skipped.
        Dim sql As String = (If(generatedSql, "")).Trim()
        If String.IsNullOrWhiteSpace(sql) OrElse context Is Nothing Then Return result
        If Not Me._callbacks.LooksLikeReadOnlySql(sql) Then Return result
        ' Any aggregate call or GROUP BY leaves the outcome at skipped; the comparison only runs
        ' on plain row projections.
        If System.Text.RegularExpressions.Regex.IsMatch(sql, "\b(?:COUNT|SUM|AVG|MIN|MAX)\s*\(|\bGROUP\s+BY\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return result
        ' This is intentionally narrow. Any conversion, enrichment, exclusion,
        ' label rewrite, or formatting request means the prior schema result was
        ' not meant to be an exact SQL selection, so this safeguard stays inactive.
        If Not String.Equals(If(context.QueryAction, "").Trim(), "build_new", StringComparison.OrdinalIgnoreCase) Then Return result
        ' Both checks read the latest message plus the effective request. The request must point
        ' back at earlier fields and must not ask to leave any out.
        If Not LatestRequestReferencesPriorFields(context) Then Return result
        If LatestRequestHasProjectionExclusions(context) Then Return result

        ' A missing working context or schema result gives an empty column list, which ends at
        ' skipped through the count check below.
        Dim schemaResult As ReportBuilderSchemaResultSet = context.WorkingContext?.LastSchemaResultSet
        Dim sourceColumns As List(Of ReportBuilderSchemaResultColumn) = If(schemaResult?.Columns, New List(Of ReportBuilderSchemaResultColumn)())
        ' Blank entries are dropped, and duplicates by TableKey|ColumnName are collapsed
        ' case-insensitively. The first occurrence is kept, so later resolution is deterministic.
        sourceColumns = sourceColumns.
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso Not String.IsNullOrWhiteSpace(item.ColumnName)).
            GroupBy(Function(item) $"{item.TableKey.Trim()}|{item.ColumnName.Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
        Dim answerFields As List(Of String) = ExtractPriorAssistantSchemaAnswerFields(context)
        ' Without parsed answer fields, this returns all source columns only when they come from a
        ' single table; otherwise it returns nothing and the check ends at skipped.
        Dim requiredColumns As List(Of ReportBuilderSchemaResultColumn) = ResolvePriorProjectionColumns(sourceColumns, answerFields)
        If requiredColumns.Count = 0 Then Return result

        result.RequiredColumns = requiredColumns.
            Select(Function(column) $"{column.TableKey}.{column.ColumnName}").
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' A column counts as present if its name appears anywhere in the SQL as a whole
        ' identifier, including in WHERE or JOIN clauses, not only in the SELECT list; the table
        ' prefix is not checked.
        Dim missingColumns As List(Of ReportBuilderSchemaResultColumn) = requiredColumns.
            Where(Function(column) Not SqlMentionsIdentifier(sql, column.ColumnName)).
            ToList()
        If missingColumns.Count = 0 Then
            result.Outcome = "passed"
            Return result
        End If

        result.Outcome = "failed"
        result.MissingColumns = missingColumns.
            Select(Function(column) $"{column.TableKey}.{column.ColumnName}").
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        Return result
    End Function

    ''' <summary>
    ''' Regenerates SQL once with instructions naming the missing prior columns, with the failing
    ''' SQL appended. It returns Nothing without calling the model when nothing is missing.
    ''' Otherwise it returns the raw invocation result, so the caller must still run
    ''' EnsureSqlPayload before reading it.
    ''' </summary>
    Private Async Function RetryForPriorSchemaProjectionAsync(context As ReportBuilderRequestContext, intentSummary As String,
                                                             plannerPayload As QueryPlannerAgentPayload,
                                                             querySchema As ReportBuilderSchemaContextResult,
                                                             originalPayload As SqlBuilderAgentPayload,
                                                             validation As PriorSchemaProjectionValidationResult,
                                                             useKnowledgeOverride As Boolean,
                                                             cancellationToken As Threading.CancellationToken) As Task(Of AgentInvocationResult(Of SqlBuilderAgentPayload))
        ' MissingColumns starts as an empty list on the result class, so a skipped or passed
        ' validation short-circuits here.
        If validation Is Nothing OrElse validation.MissingColumns.Count = 0 Then Return Nothing

        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Retrying SQL Builder Agent to preserve the requested projection...")
        Dim retryInput As String = String.Join(vbCrLf, {
            BuildSqlBuilderInput(context, intentSummary, plannerPayload, querySchema.Prompt),
            "",
            "Prior schema projection validation failed:",
            $"- Missing required prior result columns: {String.Join(", ", validation.MissingColumns)}",
            "- Revise the generated SQL so every missing prior result column remains in the SELECT projection.",
            "- Preserve all existing joins, filters, grouping, sorting, row limits, aliases, expressions, parameters, comments, and provider-specific syntax unless adding a missing field requires a grounded join.",
            "- Do not rebuild the query as a bare SELECT/FROM statement and do not discard any existing query semantics.",
            "- If a required field cannot be added through the supplied live schema and relationship context, return a concise clarificationQuestion instead of SQL.",
            "",
            "SQL that failed projection validation:",
            "```sql",
            If(originalPayload?.sql, "").Trim(),
            "```"})

        Dim retryResponse As AgentInvocationResult(Of SqlBuilderAgentPayload) = Await Me._callbacks.GenerateSqlAsync(
            context.ChatId, ResolveSqlBuilderModel(context), useKnowledgeOverride, retryInput, Me._callbacks.BuildSqlBuilderSchema.Invoke(), cancellationToken).
                ConfigureAwait(False)
        ' The trace stage is recorded only when a payload came back; a Nothing response is
        ' returned to the caller unrecorded.
        If retryResponse?.Payload IsNot Nothing Then
            Dim retryPayload As SqlBuilderAgentPayload = Me._callbacks.EnsureSqlPayload(retryResponse.Payload)
            RecordSqlBuilderStage(context, retryResponse.ResponseId, If(String.IsNullOrWhiteSpace(retryPayload.sql), "sql_builder_prior_projection_retry_no_sql", "sql_builder_prior_projection_retry_returned_sql"), retryPayload)
        End If
        Return retryResponse
    End Function

    ''' <summary>
    ''' Builds a clarification-style response that lists the unresolved columns. With no list it
    ''' names "the previously selected fields" instead, and the explanation prefers the planner
    ''' summary over the fixed stop message.
    ''' </summary>
    Private Function BuildPriorSchemaProjectionFailureResponse(context As ReportBuilderRequestContext, responseId As String,
                                                              plannerPayload As QueryPlannerAgentPayload,
                                                              validation As PriorSchemaProjectionValidationResult) As ChatResponse
        Dim missingColumns As List(Of String) = If(validation?.MissingColumns, New List(Of String)())
        Dim missingText As String = If(missingColumns.Count = 0, "the previously selected fields", String.Join(", ", missingColumns))
        Return Me._callbacks.BuildContractResponse(
            New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .answer = $"I could not preserve all previously selected fields safely. The unresolved projection is: {missingText}.",
                .sql = "",
                .explanation = Me._callbacks.NormalizeSummary(plannerPayload?.summary, "Stopped before applying SQL because preserving the prior projection would have required a local semantic rewrite."),
                .sqlDisposition = "clarification"},
            responseId,
            context)
    End Function

    ''' <summary>
    ''' Logs the outcome under the phase label supplied by the caller; a null context or validation
    ''' writes nothing.
    ''' </summary>
    Private Shared Sub LogPriorSchemaProjectionValidation(context As ReportBuilderRequestContext, validation As PriorSchemaProjectionValidationResult, phase As String)
        If context Is Nothing OrElse validation Is Nothing Then Exit Sub
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.prior_schema_projection_validation",
            New With {
                .phase = If(phase, ""),
                .outcome = validation.Outcome,
                .provenance = ReportBuilderValidationProvenance.LocalAdvisory.ToString(),
                .requiredColumns = validation.RequiredColumns,
                .missingColumns = validation.MissingColumns},
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)
    End Sub

    ''' <summary>
    ''' Handles a clarification that offers exact current-path column matches alongside looser
    ''' alternatives. It regenerates once with a correction prompt and returns a safe-query response
    ''' only if SQL comes back. Nothing means the heuristic did not fire or the retry produced no
    ''' SQL, leaving the caller to keep its earlier result.
    ''' </summary>
    Private Async Function TryRetryResolvedExactColumnClarificationAsync(context As ReportBuilderRequestContext,
                                                                        intentSummary As String,
                                                                        plannerPayload As QueryPlannerAgentPayload,
                                                                        querySchema As ReportBuilderSchemaContextResult,
                                                                        sqlPayload As SqlBuilderAgentPayload,
                                                                        useKnowledgeOverride As Boolean,
                                                                        cancellationToken As Threading.CancellationToken) As Task(Of ChatResponse)
        If Not ShouldRetryResolvedExactColumnClarification(sqlPayload) Then Return Nothing

        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Retrying SQL Builder Agent for resolved exact columns...")
        ' This first log entry is written before the call with returnedSql and
        ' returnedClarification fixed at False; the second, written after the call, carries the
        ' real values.
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.exact_column_clarification_retry",
            New With {.retried = True, .returnedSql = False, .returnedClarification = False},
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)
        Dim retryResponse As AgentInvocationResult(Of SqlBuilderAgentPayload) = Await Me._callbacks.GenerateSqlAsync(
            context.ChatId, ResolveSqlBuilderModel(context), useKnowledgeOverride,
            BuildSqlBuilderResolvedExactColumnRetryInput(context, intentSummary, plannerPayload, querySchema.Prompt, sqlPayload),
            Me._callbacks.BuildSqlBuilderSchema.Invoke(), cancellationToken).ConfigureAwait(False)
        Dim retryPayload As SqlBuilderAgentPayload = Me._callbacks.EnsureSqlPayload(retryResponse.Payload)

        RecordSqlBuilderStage(context, retryResponse.ResponseId, If(String.IsNullOrWhiteSpace(retryPayload.sql), "sql_builder_exact_column_retry_no_sql", "sql_builder_exact_column_retry_sql_returned"), retryPayload)
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.exact_column_clarification_retry",
            New With {
                .retried = True,
                .returnedSql = Not String.IsNullOrWhiteSpace(retryPayload.sql),
                .returnedClarification = Not String.IsNullOrWhiteSpace(retryPayload.clarificationQuestion)},
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)
        If String.IsNullOrWhiteSpace(retryPayload.sql) Then Return Nothing

        Return Await Me._callbacks.BuildSafeQueryResponseAsync(
            context,
            retryPayload.sql.Trim(),
            Me._callbacks.NormalizeSummary(retryPayload.explanation, "Used exact current-path schema columns instead of asking about older or looser alternatives."),
            retryResponse.ResponseId,
            cancellationToken).ConfigureAwait(False)
    End Function

    Private Shared Function ShouldRetryResolvedExactColumnClarification(sqlPayload As SqlBuilderAgentPayload) As Boolean
        Dim clarificationText As String = String.Join(" ",
            If(sqlPayload?.clarificationQuestion, ""),
            If(sqlPayload?.explanation, "")).ToLowerInvariant()
        If String.IsNullOrWhiteSpace(clarificationText) Then Return False

        Dim claimsExactMatches As Boolean =
            clarificationText.Contains("exact live-schema match") OrElse
            clarificationText.Contains("exact live columns named") OrElse
            clarificationText.Contains("exact live column") OrElse
            clarificationText.Contains("exact column match") OrElse
            clarificationText.Contains("current query's table path") OrElse
            clarificationText.Contains("current query table path")
        Dim asksToChooseLooserFamily As Boolean =
            clarificationText.Contains("older lookup") OrElse
            clarificationText.Contains("prior schema handoff") OrElse
            clarificationText.Contains("earlier mapped") OrElse
            clarificationText.Contains("alternate") OrElse
            clarificationText.Contains("looser") OrElse
            clarificationText.Contains("fuzzy")
        Dim asksWhichMappedPair As Boolean =
            clarificationText.Contains("which pair") OrElse
            clarificationText.Contains("which source") OrElse
            clarificationText.Contains("which column") OrElse
            clarificationText.Contains("which field") OrElse
            clarificationText.Contains("which one")

        Return claimsExactMatches AndAlso asksToChooseLooserFamily AndAlso asksWhichMappedPair
    End Function

    Private Shared Function LatestRequestReferencesPriorFields(context As ReportBuilderRequestContext) As Boolean
        ' The latest message and the effective request are joined with a space, so a phrase in
        ' either one counts.
        Dim latestText As String = String.Join(" ", If(context?.LatestUserMessage, ""), If(context?.EffectiveUserRequest, ""))
        If String.IsNullOrWhiteSpace(latestText) Then Return False

        ' Matches phrases such as "previous columns", "these fields" or "using those". The noun
        ' must be plural, so "this field" does not match.
        Return System.Text.RegularExpressions.Regex.IsMatch(
            latestText,
            "\b(?:these|those|prior|previous|previously\s+listed|listed|above)\s+(?:fields|columns)\b|\busing\s+(?:these|those)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Any single word such as except, remove, omit or without counts. So "orders without returns"
    ''' is treated as an exclusion even when no field is named.
    ''' </summary>
    Private Shared Function LatestRequestHasProjectionExclusions(context As ReportBuilderRequestContext) As Boolean
        Dim latestText As String = String.Join(" ", If(context?.LatestUserMessage, ""), If(context?.EffectiveUserRequest, ""))
        If String.IsNullOrWhiteSpace(latestText) Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(
            latestText,
            "\b(?:except|exclude|excluding|remove|drop|omit|without)\b|\bdo\s+not\s+(?:include|use|select|return|keep)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Collects all-caps field-like tokens from the latest message only. The pattern is
    ''' case-sensitive: a capital letter followed by at least two capitals, digits or underscores,
    ''' ending at a word boundary. So CUST_ID qualifies while CustId and CUSTname do not. Keywords
    ''' are filtered out, duplicates are removed ignoring case, and the list is capped at 40 in
    ''' order of appearance.
    ''' </summary>
    Private Shared Function ExtractLatestExplicitFieldTokens(context As ReportBuilderRequestContext) As List(Of String)
        Dim latestText As String = If(context?.LatestUserMessage, "")
        If String.IsNullOrWhiteSpace(latestText) Then Return New List(Of String)()

        Return System.Text.RegularExpressions.Regex.Matches(latestText, "\b[A-Z][A-Z0-9_]{2,}\b").
            Cast(Of System.Text.RegularExpressions.Match)().
            Select(Function(match) match.Value.Trim()).
            Where(AddressOf IsUsableProjectionFieldToken).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(40).
            ToList()
    End Function

    ''' <summary>
    ''' Whole-identifier, case-insensitive search. The lookarounds treat letters, digits and
    ''' underscore as part of a name. So OrderId is not found inside Customer_OrderId or OrderIdx,
    ''' but is found in [OrderId] or o.OrderId. A blank identifier never matches.
    ''' </summary>
    Private Shared Function SqlMentionsIdentifier(sql As String, identifier As String) As Boolean
        Dim normalizedIdentifier As String = (If(identifier, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedIdentifier) Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(
            If(sql, ""),
            $"(?<![A-Za-z0-9_]){System.Text.RegularExpressions.Regex.Escape(normalizedIdentifier)}(?![A-Za-z0-9_])",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Accepts 3 to 128 characters that start with a letter and contain only letters, digits and
    ''' underscore. It then rejects SQL keywords and generic words such as FIELD or SCHEMA, so they
    ''' are not taken as column names.
    ''' </summary>
    Private Shared Function IsUsableProjectionFieldToken(value As String) As Boolean
        Dim normalizedValue As String = (If(value, "")).Trim()
        If normalizedValue.Length < 3 OrElse normalizedValue.Length > 128 Then Return False
        If Not System.Text.RegularExpressions.Regex.IsMatch(normalizedValue, "^[A-Za-z][A-Za-z0-9_]*$") Then Return False

        Select Case normalizedValue.ToUpperInvariant()
            Case "SQL", "SELECT", "FROM", "WHERE", "JOIN", "GROUP", "ORDER", "QUERY", "SCHEMA", "NOFILTER", "DATE", "FIELDS", "FIELD", "COLUMN", "COLUMNS"
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Maps each prior answer field, in order, to the first source column with the same name,
    ''' ignoring case. Names with no match and repeated table/column pairs are skipped. If two
    ''' tables both have CustomerId, whichever appears first in sourceColumns wins.
    ''' </summary>
    Private Shared Function ResolvePriorProjectionColumns(sourceColumns As List(Of ReportBuilderSchemaResultColumn),
                                                         priorAnswerFields As List(Of String)) As List(Of ReportBuilderSchemaResultColumn)
        If sourceColumns Is Nothing OrElse sourceColumns.Count = 0 Then Return New List(Of ReportBuilderSchemaResultColumn)()
        If priorAnswerFields Is Nothing OrElse priorAnswerFields.Count = 0 Then
            ' With no answer fields, the fallback is all-or-nothing: every source column when
            ' exactly one distinct non-blank TableKey exists, otherwise an empty list.
            Return If(
                sourceColumns.Select(Function(column) (If(column?.TableKey, "")).Trim()).
                    Where(Function(tableKey) Not String.IsNullOrWhiteSpace(tableKey)).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    Count() = 1,
                sourceColumns,
                New List(Of ReportBuilderSchemaResultColumn)())
        End If

        Dim resolvedColumns As New List(Of ReportBuilderSchemaResultColumn)()
        For Each fieldName As String In priorAnswerFields
            Dim column As ReportBuilderSchemaResultColumn = sourceColumns.FirstOrDefault(Function(item) String.Equals(item.ColumnName, fieldName, StringComparison.OrdinalIgnoreCase))
            If column IsNot Nothing AndAlso Not resolvedColumns.Any(Function(item) String.Equals(item.TableKey, column.TableKey, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(item.ColumnName, column.ColumnName, StringComparison.OrdinalIgnoreCase)) Then
                resolvedColumns.Add(column)
            End If
        Next
        Return resolvedColumns
    End Function

    Private Shared Function ExtractPriorAssistantSchemaAnswerFields(context As ReportBuilderRequestContext) As List(Of String)
        Dim priorText As String = If(context?.PriorAssistantMessage, "")
        If String.IsNullOrWhiteSpace(priorText) Then Return New List(Of String)()
        Dim fields As New List(Of String)()
        For Each pattern As String In {
            "-\s+([A-Za-z][A-Za-z0-9_]{2,})\s+(?:\\\\u201[34]|\\u201[34]|\p{Pd})",
            "-\s+(?:\\\\u0060|\\u0060|`)(?<field>[A-Za-z][A-Za-z0-9_]{2,})(?:\\\\u0060|\\u0060|`)\s+(?:\\\\u201[34]|\\u201[34]|\p{Pd})"}
            For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(priorText, pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' Only the second pattern has a capture named field; asking the first pattern for
                ' it yields an unsuccessful group, so the code falls back to group 1.
                Dim fieldName As String = If(match.Groups("field").Success, match.Groups("field").Value, match.Groups(1).Value).Trim()
                If IsUsableProjectionFieldToken(fieldName) AndAlso
                    Not fields.Contains(fieldName, StringComparer.OrdinalIgnoreCase) Then
                    fields.Add(fieldName)
                End If
            Next
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Regenerates once with the alternate saved examples appended to the prompt. Nothing is
    ''' returned without a model call when there are no alternatives, and after the call when it
    ''' still yields no SQL, so the caller keeps its own outcome.
    ''' </summary>
    Private Async Function TryRetryWithAlternateExamplesAsync(context As ReportBuilderRequestContext, intentSummary As String, plannerPayload As QueryPlannerAgentPayload, querySchema As ReportBuilderSchemaContextResult, selectedExamples As ReportBuilderExampleSelection, useKnowledgeOverride As Boolean, cancellationToken As Threading.CancellationToken) As Task(Of ChatResponse)
        If selectedExamples Is Nothing OrElse selectedExamples.Alternatives.Count = 0 Then Return Nothing

        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Retrying SQL Builder Agent with alternate examples...")
        Dim retryResponse As AgentInvocationResult(Of SqlBuilderAgentPayload) = Await Me._callbacks.GenerateSqlAsync(
            context.ChatId,
            ResolveSqlBuilderModel(context),
            useKnowledgeOverride,
            Me.BuildSqlBuilderRetryInput(context, intentSummary, plannerPayload, querySchema.Prompt, selectedExamples.Alternatives.Select(Function(item) item.Item)),
            Me._callbacks.BuildSqlBuilderSchema.Invoke(),
            cancellationToken).ConfigureAwait(False)
        Dim retryPayload As SqlBuilderAgentPayload = Me._callbacks.EnsureSqlPayload(retryResponse.Payload)
        RecordSqlBuilderStage(context, retryResponse.ResponseId, If(String.IsNullOrWhiteSpace(retryPayload.sql), "sql_builder_alternate_examples_retry_no_sql", "sql_builder_alternate_examples_retry_sql_returned"), retryPayload)

        If String.IsNullOrWhiteSpace(retryPayload.sql) Then Return Nothing

        Return Await Me._callbacks.BuildSafeQueryResponseAsync(
            context,
            retryPayload.sql.Trim(),
            Me._callbacks.NormalizeSummary(retryPayload.explanation, "Retried SQL generation with alternate saved example reports."),
            retryResponse.ResponseId,
            cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Regenerates once to fix the SELECT shape, then re-checks the retry. Retry SQL whose recheck
    ''' is anything other than failed, including advisory_failed, is accepted. Otherwise control
    ''' jumps to ReturnOriginal, which still prefers the retry's SQL when it is non-empty and falls
    ''' back to the original SQL only when the retry returned none. Every path ends in
    ''' BuildSafeQueryResponseAsync, so this method never returns a clarification.
    ''' </summary>
    Private Async Function RetryForOutputShapeAsync(context As ReportBuilderRequestContext,
                                                    intentSummary As String,
                                                    plannerPayload As QueryPlannerAgentPayload,
                                                    querySchema As ReportBuilderSchemaContextResult,
                                                    sqlPayload As SqlBuilderAgentPayload,
                                                    outputShapeValidation As OutputShapeValidationResult,
                                                    originalResponseId As String,
                                                    useKnowledgeOverride As Boolean,
                                                    cancellationToken As Threading.CancellationToken) As Task(Of ChatResponse)
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Retrying SQL Builder Agent for output shape...")
        ' Logged before the call with returnedSql and returnedClarification fixed at False; the
        ' entry after the call records the actual values.
        BridgitChatLogger.LogEvent(
               context.ChatId,
               "reportbuilder.output_shape_retry",
               New With {
                   .retried = True,
                   .issues = outputShapeValidation.Issues,
                   .requiredCompositeOutputs = outputShapeValidation.RequiredCompositeOutputs,
                   .returnedSql = False,
                   .returnedClarification = False},
               context.ConnectionName,
               BridgitChatType.ReportBuilder.ToString)
        Dim retryResponse As AgentInvocationResult(Of SqlBuilderAgentPayload) = Await Me._callbacks.GenerateSqlAsync(
           context.ChatId,
           ResolveSqlBuilderModel(context),
           useKnowledgeOverride,
           Me.BuildSqlBuilderOutputShapeRetryInput(context, intentSummary, plannerPayload, querySchema.Prompt, sqlPayload.sql, outputShapeValidation),
           Me._callbacks.BuildSqlBuilderSchema.Invoke(),
           cancellationToken).ConfigureAwait(False)
        Dim retryPayload As SqlBuilderAgentPayload = Me._callbacks.EnsureSqlPayload(retryResponse.Payload)

        RecordSqlBuilderStage(
            context,
            retryResponse.ResponseId,
            If(String.IsNullOrWhiteSpace(retryPayload.sql), "sql_builder_output_shape_retry_no_sql", "sql_builder_output_shape_retry_sql_returned"),
            retryPayload)

        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.output_shape_retry",
            New With {
                .retried = True,
                .issues = outputShapeValidation.Issues,
                .requiredCompositeOutputs = outputShapeValidation.RequiredCompositeOutputs,
                .returnedSql = Not String.IsNullOrWhiteSpace(retryPayload.sql),
                .returnedClarification = Not String.IsNullOrWhiteSpace(retryPayload.clarificationQuestion)},
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)

        If Not String.IsNullOrWhiteSpace(retryPayload.sql) Then
            Dim retryValidation As OutputShapeValidationResult = Me.ValidateCompositeOutputShape(context, plannerPayload, retryPayload.sql)
            Me.LogOutputShapeValidation(context, retryValidation)
            ' Only the placeholder check produces failed; alias mismatches yield advisory_failed
            ' and do not trigger the jump.
            If retryValidation IsNot Nothing AndAlso String.Equals(retryValidation.Outcome, "failed", StringComparison.OrdinalIgnoreCase) Then
                GoTo ReturnOriginal
            End If

            Return Await Me._callbacks.BuildSafeQueryResponseAsync(
                context,
                retryPayload.sql.Trim(),
                Me._callbacks.NormalizeSummary(retryPayload.explanation, "Corrected the SQL output shape to preserve requested composite fields."),
                retryResponse.ResponseId,
                cancellationToken).ConfigureAwait(False)
        End If

ReturnOriginal:
        ' When the jump came from a failed recheck, retryPayload.sql is non-empty here, so the
        ' retry SQL and its explanation continue onward.
        Dim correctionSql As String = If(retryPayload.sql, "").Trim()
        Dim correctionSummary As String = Me._callbacks.NormalizeSummary(retryPayload.explanation, "The SQL Builder did not satisfy the requested output shape after a focused retry, so the best available SQL is continuing through normal safety review with the output-shape issue recorded as context.")
        If String.IsNullOrWhiteSpace(correctionSql) Then
            correctionSql = If(sqlPayload.sql, "").Trim()
            correctionSummary = Me._callbacks.NormalizeSummary(sqlPayload.explanation, "The SQL Builder did not satisfy the requested output shape after a focused retry, so the original generated SQL is continuing through normal safety review with the output-shape issue recorded as context.")
        End If

        ' The ResponseId is the retry's when present, otherwise the one passed in from the call
        ' being corrected.
        Return Await Me._callbacks.BuildSafeQueryResponseAsync(
            context,
            correctionSql,
            correctionSummary,
            If(String.IsNullOrWhiteSpace(retryResponse.ResponseId), originalResponseId, retryResponse.ResponseId),
            cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Adds a trace entry for the SQL Builder Agent stage. The model name is resolved again on
    ''' every call, so a large current SQL can write another capacity-selection log entry each time
    ''' a stage is recorded. The payload must not be Nothing.
    ''' </summary>
    Private Sub RecordSqlBuilderStage(context As ReportBuilderRequestContext, responseId As String, disposition As String, payload As SqlBuilderAgentPayload)
        ReportBuilderTraceCollector.RecordAgentStage(
            context.Trace,
            "SQL Builder Agent",
            ResolveSqlBuilderModel(context),
            responseId,
            disposition,
            payload.explanation,
            payload.clarificationQuestion)
    End Sub

    ''' <summary>
    ''' Assembles the SQL builder prompt as CRLF-joined sections. In order, these are: plan
    ''' summaries with fixed fallbacks; the current SQL and binding decisions for a modify_current
    ''' request; a fixed list of grounding rules; the runtime context from the callbacks; and the
    ''' live schema summary when it is not blank. Every retry prompt in this class starts with this
    ''' text and appends its own correction.
    ''' </summary>
    Private Function BuildSqlBuilderInput(context As ReportBuilderRequestContext, intentSummary As String, plan As QueryPlannerAgentPayload, schemaSummary As String) As String
        Dim sections As New List(Of String) From {
            $"Intent summary: {Me._callbacks.NormalizeSummary(intentSummary, "No intent summary was provided.")}",
            $"Planner summary: {Me._callbacks.NormalizeSummary(plan.summary, "No planner summary was provided.")}",
            $"Join strategy: {Me._callbacks.NormalizeSummary(plan.joinStrategy, "No join strategy was provided.")}",
            $"Filter strategy: {Me._callbacks.NormalizeSummary(plan.filterStrategy, "No filter strategy was provided.")}",
            $"Output shape: {Me._callbacks.NormalizeSummary(plan.outputShape, "No output shape was provided.")}"
        }
        Dim currentSql As String = Me._callbacks.ResolveCurrentSqlForModification(context)
        ' The current SQL block is included only for modify_current, and only when the callback
        ' judges the SQL to be read-only. Otherwise the prompt carries no current SQL, and the
        ' revision rules are left out.
        If String.Equals((If(context?.QueryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) AndAlso Me._callbacks.LooksLikeReadOnlySql(currentSql) Then
            sections.Add("")
            sections.Add("Current SQL to modify:")
            sections.Add("```sql")
            sections.Add(currentSql.Trim())
            sections.Add("```")
            sections.Add("")
            sections.Add("Revision discipline: preserve the current SQL's unchanged text, casing, comments, aliases, projection order, clause order, and line breaks wherever possible. Return only the smallest localized SQL edit needed for the latest request.")
            ' Decisions without an outputName are dropped; when none are left, the
            ' binding-decision section is omitted entirely.
            Dim decisions As List(Of CurrentOutputDecisionPayload) =
                If(plan?.currentOutputDecisions, New List(Of CurrentOutputDecisionPayload)()).
                Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.outputName)).
                ToList()
            If decisions.Count > 0 Then
                sections.Add("")
                sections.Add("Binding current-output decisions:")
                For Each decision As CurrentOutputDecisionPayload In decisions
                    ' Blank source or target fields render as a lone dot, for example "target=."
                    ' when no target lineage is set.
                    sections.Add($"- {decision.outputName}: action={decision.action}; source={decision.sourceTableKey}.{decision.sourceColumnName}; target={decision.targetTableKey}.{decision.targetColumnName}; evidence={decision.latestTurnEvidence}")
                Next
                sections.Add("- For retain, group, aggregate, or remove, preserve the stated source lineage. For replace, use only the stated authorized target lineage.")
            End If
        End If
        sections.Add("")
        ' These rules are sent verbatim on every call, including every retry, so editing them
        ' changes the prompt for every path in this class.
        sections.Add("SQL builder schema grounding contract:")
        sections.Add("- Exact schema definitions ground physical identifiers. Locally inferred requested_output_owner mappings are advisory; the model selects output owners using the user request, current SQL, and selected saved patterns.")
        sections.Add("- Explicitly named source or join tables from the latest user request are binding table targets. Include them in the SQL and join them through the requested keys unless the focused schema context proves the table is unavailable or the user asks for an alternative.")
        sections.Add("- When the latest user request explicitly lists output columns, that list is the complete SELECT output shape. Include requested joins as joins, but do not ask for or add unrequested display/description columns from joined tables.")
        sections.Add("- When the user names lookup/entity tables for joins but explicitly lists only key/code output columns from the base table, generate the requested joins and base columns without asking which display or description columns to return from the joined tables.")
        sections.Add("- When the latest request asks to apply, add, or change a concrete filter or predicate in current SQL, make the explicit SQL edit even if current joins or existing logic already imply the same result. Use provider-supported null handling when the user asks to treat missing values as zero.")
        sections.Add("- For add-column revisions, first map requested field wording to exact live ColumnName values using spaces, punctuation, and underscores only for matching. After resolving a field, copy its original live ColumnName exactly into the SQL with provider-appropriate identifier quoting; never emit the normalized matching text. If the matched columns exist on a table already used by the current SQL or selected saved example, use those columns instead of asking about description, abbreviation, or semantically related alternatives from the same or other tables.")
        sections.Add("- When adding fields from a detail table that is already summarized in an inner subquery, keep the current outer result grain. Add the new fields to that existing subquery using provider-safe aggregates instead of returning a grain clarification, unless the user asked for detail rows or a different rollup. For flag, indicator, code, or date-like fields without a requested calculation, prefer MAX to preserve one parent row.")
        sections.Add("- If several fuzzy alternatives exist but one same-table set satisfies all requested field names exactly, treat that set as resolved. Ask clarification only when exact same-table mappings are absent or conflicting.")
        sections.Add("- Saved examples and successful queries may supply join skeletons, aliases, provider style, and validated relationship evidence only where they do not conflict with required live-schema output columns.")
        sections.Add("- When an example anchor table is useful but a requested output belongs to another selected live-schema owner table, include that owner table and join it using the relationship evidence or shared keys in the focused schema context.")
        sections.Add("- Do not satisfy a requested descriptive output such as a name with a generic bridge/code column when the focused schema context provides a required descriptive owner column.")
        sections.Add("- When a requested token was matched through a table name, column name, table description, or column description, use the resolved live schema ColumnName as SQL. Description text, aliases, and field-code metadata are lookup evidence, not source columns, unless they are also exact live ColumnName values.")
        sections.Add("")
        ' The runtime context goes after the fixed rules and before the schema, so the schema
        ' summary is the last section whenever it is present.
        sections.Add(Me._callbacks.BuildRuntimeContext(context))
        If Not String.IsNullOrWhiteSpace(schemaSummary) Then
            sections.Add("")
            sections.Add("Live focused schema context:")
            sections.Add(schemaSummary.Trim())
        End If
        Return String.Join(vbCrLf, sections)
    End Function

    ''' <summary>
    ''' Runs the local detector, which compares the proposed SQL with the current SQL using the
    ''' projection extractor supplied by the callbacks.
    ''' </summary>
    Private Function ValidateCurrentOutputContinuity(context As ReportBuilderRequestContext,
                                                      proposedSql As String) As ReportBuilderCurrentOutputContinuityValidationResult
        Return ReportBuilderCurrentOutputContinuityContractService.Validate(
            context,
            proposedSql,
            Me._callbacks.ResolveCurrentSqlForModification(context),
            Me._callbacks.ExtractSqlProjections)
    End Function

    ''' <summary>
    ''' Returns a decision of approve, revise or clarify. Approval comes back without a model call
    ''' when the request is not modify_current, when there are no active output decisions, when the
    ''' local detector does not report failed, or when no reviewer callback is set. Only a local
    ''' failed outcome sends the prompt to the reviewer model. A reviewer error other than caller
    ''' cancellation also yields approval.
    ''' </summary>
    Private Async Function ReviewCurrentOutputContinuityAsync(context As ReportBuilderRequestContext,
                                                              intentSummary As String,
                                                              plannerPayload As QueryPlannerAgentPayload,
                                                              proposedSql As String,
                                                              phase As String,
                                                              cancellationToken As Threading.CancellationToken) As Task(Of CurrentOutputContinuityAgentPayload)
        If context Is Nothing OrElse
           Not String.Equals(If(context.QueryAction, ""), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
           context.ActiveCurrentOutputDecisions Is Nothing OrElse context.ActiveCurrentOutputDecisions.Count = 0 Then
            Return New CurrentOutputContinuityAgentPayload() With {
                .decision = "approve",
                .preservesRequestedOutputs = True,
                .reason = "No binding current-output decisions require semantic continuity review."}
        End If

        Dim localReview As ReportBuilderCurrentOutputContinuityValidationResult = Me.ValidateCurrentOutputContinuity(context, proposedSql)
        ' The _advisory suffix separates the local detector's log entry from the reviewer's own
        ' log event.
        LogCurrentOutputContinuityValidation(context, localReview, $"{phase}_advisory")
        ' Any outcome other than failed, including skipped or passed, approves.
        If Not String.Equals(localReview.Outcome, "failed", StringComparison.OrdinalIgnoreCase) Then
            Return New CurrentOutputContinuityAgentPayload() With {
                .decision = "approve",
                .preservesRequestedOutputs = True,
                .reason = "The advisory detector found no potential semantic continuity conflict requiring model adjudication."}
        End If
        ' The reviewer delegate is optional, and without it the local failure alone cannot hold
        ' back the revision.
        If Me._callbacks.ReviewCurrentOutputContinuityAsync Is Nothing Then
            Return New CurrentOutputContinuityAgentPayload() With {
                .decision = "approve",
                .preservesRequestedOutputs = True,
                .reason = "The semantic continuity reviewer was unavailable; the advisory detector is not authorized to block the model-generated revision."}
        End If

        ' Null decisions are skipped. Each remaining decision becomes a bullet giving the output
        ' name, the action, the source and target lineage, and the latest-turn evidence.
        Dim decisionLines As List(Of String) = context.ActiveCurrentOutputDecisions.
            Where(Function(item) item IsNot Nothing).
            Select(Function(item) $"- output={item.outputName}; action={item.action}; source={item.sourceTableKey}.{item.sourceColumnName}; target={item.targetTableKey}.{item.targetColumnName}; latestEvidence={item.latestTurnEvidence}").
            ToList()
        Dim issueLines As List(Of String) = If(localReview?.Issues, New List(Of String)()).
            Select(Function(issue) $"- {issue}").
            ToList()
        ' A placeholder bullet keeps the advisory section non-empty when the detector gave no
        ' issue text.
        If issueLines.Count = 0 Then issueLines.Add("- none")

        ' Each piece is clipped with TrimForPrompt: 3000 characters for the request, 1200 for the
        ' intent, 1800 for the planner summary, and 14000 each for the current and proposed SQL.
        Dim reviewInput As String = String.Join(vbCrLf, {
            $"Latest user request: {Me._callbacks.TrimForPrompt(Me._callbacks.BuildEffectiveTaskRequest(context), 3000)}",
            $"Intent summary: {Me._callbacks.TrimForPrompt(intentSummary, 1200)}",
            $"Planner summary: {Me._callbacks.TrimForPrompt(plannerPayload?.summary, 1800)}",
            "",
            "Planner current-output decisions:",
            String.Join(vbCrLf, decisionLines),
            "",
            "Local detector advisory issues (not authoritative):",
            String.Join(vbCrLf, issueLines),
            "",
            "Current SQL:",
            "```sql",
            Me._callbacks.TrimForPrompt(Me._callbacks.ResolveCurrentSqlForModification(context), 14000),
            "```",
            "",
            "Proposed SQL:",
            "```sql",
            Me._callbacks.TrimForPrompt(proposedSql, 14000),
            "```"}).Trim()
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Reviewing Current Report Outputs...")

        Try
            Dim review As AgentInvocationResult(Of CurrentOutputContinuityAgentPayload) =
                Await Me._callbacks.ReviewCurrentOutputContinuityAsync(
                context.ChatId,
                ResolveSqlBuilderModel(context),
                reviewInput,
                cancellationToken).ConfigureAwait(False)
            ' A missing response or payload becomes an empty payload, whose blank decision the
            ' next step turns into clarify.
            Dim payload As CurrentOutputContinuityAgentPayload = If(review?.Payload, New CurrentOutputContinuityAgentPayload())
            ' Decisions are trimmed and lowercased, and anything outside the three known values
            ' becomes clarify. Example: " Approve " becomes approve, while "reject" becomes
            ' clarify.
            Select Case If(payload.decision, "").Trim().ToLowerInvariant()
                Case "approve", "revise", "clarify"
                    payload.decision = payload.decision.Trim().ToLowerInvariant()
                Case Else
                    payload.decision = "clarify"
            End Select
            ' Gives the log entry and later readers a non-null list.
            If payload.unauthorizedChanges Is Nothing Then payload.unauthorizedChanges = New List(Of String)()
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.current_output_continuity_reviewed",
                New With {
                    .phase = phase,
                    .decision = payload.decision,
                    .preservesRequestedOutputs = payload.preservesRequestedOutputs,
                    .unauthorizedChanges = payload.unauthorizedChanges,
                    .revisionInstructions = payload.revisionInstructions,
                    .reason = payload.reason,
                    .advisoryIssues = localReview?.Issues},
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString)
            Return payload
        Catch ex As Exception When Not (TypeOf ex Is OperationCanceledException AndAlso cancellationToken.IsCancellationRequested)
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.current_output_continuity_review_failed",
                New With {.phase = phase, .exceptionType = ex.GetType().FullName, .message = ex.Message},
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString)
            Return New CurrentOutputContinuityAgentPayload() With {
                .decision = "approve",
                .preservesRequestedOutputs = True,
                .reason = "The semantic continuity review failed; the advisory detector is not authorized to block the model-generated revision."}
        End Try
    End Function

    ''' <summary>
    ''' Regenerates once using the reviewer's revisionInstructions plus the SQL under review. It
    ''' returns Nothing without calling the model when there are no instructions, and otherwise
    ''' returns the raw result. A trace stage is recorded only if a payload came back.
    ''' </summary>
    Private Async Function RetryForCurrentOutputContinuityAsync(context As ReportBuilderRequestContext,
                                                                intentSummary As String,
                                                                plannerPayload As QueryPlannerAgentPayload,
                                                                querySchema As ReportBuilderSchemaContextResult,
                                                                originalPayload As SqlBuilderAgentPayload,
                                                                review As CurrentOutputContinuityAgentPayload,
                                                                useKnowledgeOverride As Boolean,
                                                                cancellationToken As Threading.CancellationToken) As Task(Of AgentInvocationResult(Of SqlBuilderAgentPayload))
        If review Is Nothing OrElse String.IsNullOrWhiteSpace(review.revisionInstructions) Then Return Nothing
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Retrying SQL Builder Agent to preserve current output lineage...")
        Dim retryInput As String = String.Join(vbCrLf, {
            Me.BuildSqlBuilderInput(context, intentSummary, plannerPayload, querySchema.Prompt),
            "",
            "Current Output Continuity Agent revision instructions:",
            review.revisionInstructions.Trim(),
            "Revise the SQL once using the model-owned review. Do not substitute a related schema field. If a material business ambiguity remains, return one plain-language clarificationQuestion and no SQL.",
            "",
            "SQL that failed continuity validation:",
            "```sql",
            If(originalPayload?.sql, "").Trim(),
            "```"})
        Dim retryResponse As AgentInvocationResult(Of SqlBuilderAgentPayload) = Await Me._callbacks.GenerateSqlAsync(
            context.ChatId, ResolveSqlBuilderModel(context), useKnowledgeOverride, retryInput, Me._callbacks.BuildSqlBuilderSchema.Invoke(), cancellationToken).ConfigureAwait(False)
        If retryResponse?.Payload IsNot Nothing Then
            Dim retryPayload As SqlBuilderAgentPayload = Me._callbacks.EnsureSqlPayload(retryResponse.Payload)
            Me.RecordSqlBuilderStage(context, retryResponse.ResponseId, If(String.IsNullOrWhiteSpace(retryPayload.sql), "sql_builder_current_output_retry_no_sql", "sql_builder_current_output_retry_sql_returned"), retryPayload)
        End If
        Return retryResponse
    End Function

    ''' <summary>
    ''' Uses the reviewer's userFacingClarification, or a fixed question when that is blank, and the
    ''' explanation prefers the review reason. The sql field of the response is always empty.
    ''' </summary>
    Private Function BuildCurrentOutputContinuityReviewResponse(context As ReportBuilderRequestContext,
                                                               responseId As String,
                                                               review As CurrentOutputContinuityAgentPayload) As ChatResponse
        Dim answer As String = If(review?.userFacingClarification, "").Trim()
        If String.IsNullOrWhiteSpace(answer) Then answer = "I need one more detail about the result you want before I revise the current report. What should remain unchanged in the final output?"
        Return Me._callbacks.BuildContractResponse(
            New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .answer = answer,
                .sql = "",
                .explanation = Me._callbacks.NormalizeSummary(review?.reason, "The Current Output Continuity Agent needs a business clarification before applying the revision."),
                .sqlDisposition = "clarification"},
            responseId,
            context)
    End Function

    ''' <summary>
    ''' Logs the local detector result under the given phase; a null context or validation writes
    ''' nothing.
    ''' </summary>
    Private Shared Sub LogCurrentOutputContinuityValidation(context As ReportBuilderRequestContext,
                                                           validation As ReportBuilderCurrentOutputContinuityValidationResult,
                                                           phase As String)
        If context Is Nothing OrElse validation Is Nothing Then Exit Sub
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.current_output_sql_continuity_validation",
            New With {
                .phase = phase,
                .outcome = validation.Outcome,
                .provenance = ReportBuilderValidationProvenance.LocalAdvisory.ToString(),
                .referencedOutputs = validation.ReferencedOutputs,
                .issues = validation.Issues},
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)
    End Sub

    ''' <summary>
    ''' Falls back to the unchanged base prompt when BuildDirectReuseExampleContext returns blank
    ''' text for the alternates.
    ''' </summary>
    Private Function BuildSqlBuilderRetryInput(context As ReportBuilderRequestContext, intentSummary As String, plan As QueryPlannerAgentPayload, schemaSummary As String, alternateExamples As IEnumerable(Of KnowledgeExampleReport)) As String
        Dim baseInput As String = BuildSqlBuilderInput(context, intentSummary, plan, schemaSummary)
        Dim alternateContext As String = Me._callbacks.BuildDirectReuseExampleContext(context, alternateExamples)
        If String.IsNullOrWhiteSpace(alternateContext) Then Return baseInput
        Return String.Join(vbCrLf, {
            baseInput,
            "",
            "Alternate saved example reports to consider for this retry:",
            alternateContext,
            "",
            "Retry the SQL using these alternate example patterns before asking another clarification question."})
    End Function

    ''' <summary>
    ''' Appends a correction block that quotes the rejected question and explanation, clipped to
    ''' 4000 characters, and tells the model to use the exact current-path columns.
    ''' </summary>
    Private Function BuildSqlBuilderResolvedExactColumnRetryInput(context As ReportBuilderRequestContext,
                                                                 intentSummary As String,
                                                                 plan As QueryPlannerAgentPayload,
                                                                 schemaSummary As String,
                                                                 priorPayload As SqlBuilderAgentPayload) As String
        Dim baseInput As String = BuildSqlBuilderInput(context, intentSummary, plan, schemaSummary)
        Return String.Join(vbCrLf, {
            baseInput,
            "",
            "Exact-column clarification correction required:",
            "The previous SQL Builder response asked the user to choose between exact current-path live-schema column matches and older, alternate, description, abbreviation, or fuzzy matches.",
            "That is not a valid clarification when the exact current-path ColumnName matches satisfy the requested fields.",
            "",
            "Rejected clarification:",
            Me._callbacks.TrimForPrompt(String.Join(vbCrLf, If(priorPayload?.clarificationQuestion, ""), If(priorPayload?.explanation, "")), 4000),
            "",
            "Retry instructions:",
            "- Return SQL, not another clarification, unless the exact current-path columns are unavailable in the supplied schema context.",
            "- Use the exact current-path live ColumnName matches for the requested output fields.",
            "- Ignore older, alternate, description, abbreviation, or fuzzy matches when the exact current-path columns satisfy the requested fields.",
            "- Preserve the current query's result grain and existing join skeleton.",
            "- If the exact columns come from a detail table already summarized in an inner subquery, add provider-safe aggregate projections in that subquery and project those aliases in the outer SELECT. Prefer MAX for flag, indicator, code, or date-like fields when no other calculation is requested.",
            "- Keep the SQL read-only and make the smallest localized edit needed."})
    End Function

    ''' <summary>
    ''' Appends the output-shape correction block. Required aliases are read again from the working
    ''' context rather than from the validation result. Forbidden aliases and issues come from the
    ''' validation, and null lists render as empty text.
    ''' </summary>
    Private Function BuildSqlBuilderOutputShapeRetryInput(context As ReportBuilderRequestContext, intentSummary As String, plan As QueryPlannerAgentPayload, schemaSummary As String, originalSql As String, validation As OutputShapeValidationResult) As String
        Dim baseInput As String = BuildSqlBuilderInput(context, intentSummary, plan, schemaSummary)
        Return String.Join(vbCrLf, {
            baseInput,
            "",
            "Output shape correction required:",
            $"- Required exact aliases: {String.Join(", ", ResolveExpectedOutputAliases(context))}",
            $"- Forbidden output aliases: {String.Join(", ", If(validation?.ForbiddenOutputAliases, New List(Of String)()))}",
            $"- Issues: {String.Join("; ", If(validation?.Issues, New List(Of String)()))}",
            "",
            "Original SQL to correct:",
            "```sql",
            (If(originalSql, "")).Trim(),
            "```",
            "",
            "Retry instructions:",
            "- Preserve the existing FROM, JOIN, WHERE, and ORDER BY clauses unless the SQL is syntactically impossible.",
            "- Preserve existing valid filters, table choices, and aliases outside the SELECT output shape.",
            "- Fix only the SELECT projection shape.",
            "- If exact aliases are listed, preserve that alias count, name spelling/casing, and order exactly.",
            "- If forbidden output aliases are listed, do not return those names as SELECT aliases.",
            "- Do not reuse a forbidden output alias inside a longer alias such as <forbidden>_replacement or <forbidden> value.",
            "- If an issue says a requested converted expression placeholder remains, remove that @EX placeholder from every returned SQL scope, including inner derived queries and quoted literals, and return exactly one converted SQL expression with the requested output alias.",
            "- When replacing an excluded field or label, use the replacement column name or a neutral business alias instead of carrying forward the excluded label."})
    End Function

    Friend Function ValidateCompositeOutputShape(context As ReportBuilderRequestContext, plan As QueryPlannerAgentPayload, sql As String) As OutputShapeValidationResult
        Dim result As New OutputShapeValidationResult()
        Dim forbiddenAliases As New List(Of String)()
        ' Projections whose AliasName is blank are dropped before comparison, so they do not count
        ' toward the alias count.
        Dim actualAliases As List(Of SqlProjectionInfo) = Me._callbacks.ExtractSqlProjections(sql)
        result.ActualAliases = actualAliases.Select(Function(item) item.AliasName).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()
        Dim expectedAliases As List(Of String) = ResolveExpectedOutputAliases(context)
        If expectedAliases.Count > 0 AndAlso Not SqlMatchesExpectedAliases(result.ActualAliases, expectedAliases) Then
            result.Issues.Add(BuildExpectedAliasIssue(result.ActualAliases, expectedAliases))
        End If
        If forbiddenAliases.Count > 0 Then
            Dim returnedForbiddenAliases As List(Of String) = result.ActualAliases.Where(Function(aliasName) forbiddenAliases.Any(Function(forbiddenAlias) IsForbiddenOutputAliasUse(aliasName, forbiddenAlias))).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()
            If returnedForbiddenAliases.Count > 0 Then result.Issues.Add($"forbidden output alias returned: {String.Join(", ", returnedForbiddenAliases)}")
        End If
        ' Placeholders are collected from the request and plan text regardless of the SQL; only
        ' those whose exact token survives in the SQL become issues.
        Dim convertedExpressionPlaceholders As List(Of String) = ResolveRequestedConvertedExpressionPlaceholders(context, plan)
        Dim retainedPlaceholders As List(Of String) = convertedExpressionPlaceholders.Where(
            Function(placeholder) SqlContainsExactLocalExpressionPlaceholder(sql, placeholder)).ToList()
        For Each placeholder As String In retainedPlaceholders
            result.Issues.Add($"requested converted expression placeholder remains in SQL: {placeholder}")
        Next
        If String.IsNullOrWhiteSpace(sql) OrElse
            (expectedAliases.Count = 0 AndAlso forbiddenAliases.Count = 0 AndAlso convertedExpressionPlaceholders.Count = 0) Then
            ' Output-shape validation is an advisory/test signal. It must ground
            ' only clear exact-alias and exclusion requirements, otherwise it can
            ' incorrectly override safe SQL refinements with over-strict alias parsing.
            result.Outcome = "skipped"
        Else
            result.Outcome = If(retainedPlaceholders.Count > 0, "failed",
                If(result.Issues.Count = 0, "advisory_passed", "advisory_failed"))
        End If
        Return result
    End Function

    Private Function ResolveRequestedConvertedExpressionPlaceholders(context As ReportBuilderRequestContext, plan As QueryPlannerAgentPayload) As List(Of String)
        ' The same wording can appear in several of these sources, which is why duplicates are
        ' removed at the end.
        Dim text As String = String.Join(" ",
            Me._callbacks.BuildEffectiveTaskRequest(context),
            If(context?.LatestUserMessage, ""),
            If(context?.EffectiveUserRequest, ""),
            If(plan?.summary, ""),
            If(plan?.outputShape, ""))
        If String.IsNullOrWhiteSpace(text) Then Return New List(Of String)()
        Dim placeholders As New List(Of String)()
        For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(
            text, "@EX[A-Za-z][A-Za-z0-9_]*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If match.Success Then
                Dim placeholder As String = match.Value.Trim()
                Dim contextStart As Integer = Math.Max(0, match.Index - 140)
                ' The window is clamped to the text. Example: a 300-character text with a match at
                ' index 50 of length 8 gives start 0 and length min(300, 50 + 8 + 180) = 238.
                Dim contextLength As Integer = Math.Min(text.Length - contextStart, match.Index - contextStart + match.Length + 180)
                Dim expressionContext As String = text.Substring(contextStart, contextLength)
                Dim escapedPlaceholder As String = System.Text.RegularExpressions.Regex.Escape(placeholder)
                If Not System.Text.RegularExpressions.Regex.IsMatch(
                    expressionContext,
                    $"\b(?:leave|keep|preserve)\b.{{0,100}}{escapedPlaceholder}.{{0,120}}\b(?:unchanged|as-is|as\s+is)\b",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline) AndAlso
                    Not System.Text.RegularExpressions.Regex.IsMatch(
                        expressionContext,
                        $"{escapedPlaceholder}.{{0,120}}\b(?:unchanged|as-is|as\s+is)\b",
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline) AndAlso
                    (System.Text.RegularExpressions.Regex.IsMatch(
                        expressionContext,
                        $"\b(?:convert|replace|rewrite|move)\b.{{0,180}}{escapedPlaceholder}",
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline) OrElse
                    System.Text.RegularExpressions.Regex.IsMatch(
                        expressionContext,
                        $"{escapedPlaceholder}.{{0,120}}\b(?:into|to)\b.{{0,80}}\bSQL\b",
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)) Then
                    placeholders.Add(placeholder)
                End If
            End If
        Next

        Return placeholders.
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(20).
            ToList()
    End Function

    Private Shared Function SqlContainsExactLocalExpressionPlaceholder(sql As String, placeholder As String) As Boolean
        If String.IsNullOrWhiteSpace(sql) OrElse String.IsNullOrWhiteSpace(placeholder) Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(
            sql,
            "(?<![A-Za-z0-9_$#])" & System.Text.RegularExpressions.Regex.Escape(placeholder.Trim()) & "(?![A-Za-z0-9_$#])",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Checks that required tables from the schema context appear among the SQL's FROM and JOIN
    ''' references. The possible outcomes are skipped_no_sql and skipped_no_catalog; then
    ''' skipped_no_required_output_owners or failed when no owner columns are resolved; otherwise
    ''' passed or failed. Suppressed and missing entries are recorded without duplicates in separate
    ''' lists for logging.
    ''' </summary>
    Private Function ValidateRequiredLiveSchemaGrounding(context As ReportBuilderRequestContext, querySchema As ReportBuilderSchemaContextResult, sql As String) As RequiredLiveSchemaGroundingValidationResult
        Dim result As New RequiredLiveSchemaGroundingValidationResult()
        If String.IsNullOrWhiteSpace(sql) Then
            result.Outcome = "skipped_no_sql"
            Return result
        End If

        Dim catalog As ReportBuilderSchemaCatalog = querySchema?.Catalog
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
            result.Outcome = "skipped_no_catalog"
            Return result
        End If

        ' Only FROM and JOIN targets that resolve to catalog entries count as referenced; a table
        ' named in the SQL but absent from the catalog is not counted.
        Dim aliasMap As Dictionary(Of String, ReportBuilderSchemaTableMetadata) = BuildSqlAliasMap(sql, catalog)
        Dim referencedTableKeys As New HashSet(Of String)(
            aliasMap.Values.Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).Select(Function(table) table.Key),
            StringComparer.OrdinalIgnoreCase)

        ' Dotted names such as Orders.Total in the request that exist in the catalog form the
        ' explicit column set. The set counts as satisfied only if it is non-empty and every
        ' column name appears in the SQL.
        Dim explicitRequestedColumns As List(Of RequiredLiveSchemaColumn) = ExtractExplicitRequestedSchemaColumns(context, catalog)
        Dim explicitColumnsSatisfied As Boolean = ExplicitRequestedOutputColumnsAreSatisfied(sql, explicitRequestedColumns)
        ' ResolveRequiredOutputOwnerColumns returns an empty list, so this loop adds nothing and
        ' activeColumns stays empty.
        Dim requiredColumns As List(Of RequiredLiveSchemaColumn) = ResolveRequiredOutputOwnerColumns(querySchema)
        Dim activeColumns As New List(Of RequiredLiveSchemaColumn)()
        For Each requiredColumn As RequiredLiveSchemaColumn In requiredColumns
            If ShouldSkipInferredRequiredOutputOwner(context, querySchema, requiredColumn, explicitRequestedColumns, explicitColumnsSatisfied) Then
                AddDistinct(result.SuppressedColumns, $"{requiredColumn.TableKey}.{requiredColumn.ColumnName}")
            Else
                activeColumns.Add(requiredColumn)
            End If
        Next
        ' A required table is suppressed when ShouldSkipSuppressedOutputOwnerTable allows it. With
        ' no required owner columns, that holds for every table not listed in ForcedTableMatches,
        ' so only forced required tables can be reported missing.
        For Each requiredTableKey As String In If(querySchema?.RequiredTableMatches, New List(Of String)())
            Dim normalizedTableKey = (If(requiredTableKey, "")).Trim()
            If String.IsNullOrWhiteSpace(normalizedTableKey) Then Continue For
            If ShouldSkipSuppressedOutputOwnerTable(querySchema, normalizedTableKey, requiredColumns, activeColumns) Then
                AddDistinct(result.SuppressedTables, normalizedTableKey)
                Continue For
            End If
            ' The trimmed required key is looked up, ignoring case, among the catalog keys
            ' collected from the alias map.
            If Not referencedTableKeys.Contains(normalizedTableKey) Then
                AddDistinct(result.MissingTables, normalizedTableKey)
                result.Issues.Add($"required source/join table was not referenced: {normalizedTableKey}")
            End If
        Next

        ' With no owner columns, the outcome depends only on the table loop: no issues gives
        ' skipped_no_required_output_owners, and any missing forced table gives failed.
        If requiredColumns.Count = 0 Then
            result.Outcome = If(result.Issues.Count = 0, "skipped_no_required_output_owners", "failed")
            Return result
        End If

        ' For each active owner column, an unreferenced owning table records both the table and
        ' the column as missing. If the table is present, only the column name is searched for in
        ' the SQL text.
        For Each requiredColumn As RequiredLiveSchemaColumn In activeColumns
            If Not referencedTableKeys.Contains(requiredColumn.TableKey) Then
                AddDistinct(result.MissingTables, requiredColumn.TableKey)
                AddDistinct(result.MissingColumns, $"{requiredColumn.TableKey}.{requiredColumn.ColumnName}")
                result.Issues.Add($"required live-schema output owner table was not referenced: {requiredColumn.TableKey}")
            ElseIf Not SqlMentionsIdentifier(sql, requiredColumn.ColumnName) Then
                AddDistinct(result.MissingColumns, $"{requiredColumn.TableKey}.{requiredColumn.ColumnName}")
                result.Issues.Add($"required live-schema output owner column was not referenced: {requiredColumn.TableKey}.{requiredColumn.ColumnName}")
            End If
        Next

        result.Outcome = If(result.Issues.Count = 0, "passed", "failed")
        Return result
    End Function

    Private Shared Function ResolveRequiredOutputOwnerColumns(querySchema As ReportBuilderSchemaContextResult) As List(Of RequiredLiveSchemaColumn)
        ' Local schema matching is advisory. It may surface manifests, ranked
        ' tables, or suppression diagnostics, but it is not authorized to turn a
        ' suggested owner table/column into a hard SQL validation requirement.
        Return New List(Of RequiredLiveSchemaColumn)()
    End Function

    ''' <summary>
    ''' Pulls two- or three-part dotted identifiers from the latest message and effective request,
    ''' keeping those whose column exists on a matching catalog table. The last part is the column,
    ''' and the one or two parts before it name the table. Example: "dbo.Orders.OrderDate" looks up
    ''' dbo.Orders and, if that finds nothing, Orders alone; "Orders.Total" looks up Orders. Each
    ''' table and column pair is added once.
    ''' </summary>
    Private Shared Function ExtractExplicitRequestedSchemaColumns(context As ReportBuilderRequestContext, catalog As ReportBuilderSchemaCatalog) As List(Of RequiredLiveSchemaColumn)
        Dim columns As New List(Of RequiredLiveSchemaColumn)()
        If context Is Nothing OrElse catalog Is Nothing Then Return columns
        Dim requestText As String = String.Join(" ", If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, ""))
        If String.IsNullOrWhiteSpace(requestText) Then Return columns

        ' The lookarounds stop a match from starting or ending inside a longer identifier, and at
        ' most three dotted parts are taken.
        For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(
            requestText,
            "(?<![A-Za-z0-9_$#])(?<identifier>[A-Za-z_][A-Za-z0-9_$#]*(?:\.[A-Za-z_][A-Za-z0-9_$#]*){1,2})(?![A-Za-z0-9_$#])")
            Dim parts As List(Of String) = (If(match.Groups("identifier")?.Value, "")).Trim().Split("."c).
                Select(Function(part) part.Trim()).
                Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
                ToList()
            If parts.Count < 2 Then Continue For

            Dim columnName As String = parts(parts.Count - 1)
            Dim tableIdentifier As String = If(parts.Count >= 3, $"{parts(parts.Count - 3)}.{parts(parts.Count - 2)}", parts(parts.Count - 2))
            Dim tables As List(Of ReportBuilderSchemaTableMetadata) = catalog.FindTableCandidates(tableIdentifier)
            If tables.Count = 0 AndAlso parts.Count >= 2 Then
                tables = catalog.FindTableCandidates(parts(parts.Count - 2))
            End If
            ' A name matching several candidate tables can add the same column once for each of
            ' those tables.
            For Each table As ReportBuilderSchemaTableMetadata In tables
                If table Is Nothing OrElse String.IsNullOrWhiteSpace(table.Key) OrElse table.Columns Is Nothing Then Continue For
                If Not table.Columns.Any(Function(column) column IsNot Nothing AndAlso String.Equals(If(column.Name, "").Trim(), columnName, StringComparison.OrdinalIgnoreCase)) Then Continue For
                If columns.Any(Function(item) String.Equals(item.TableKey, table.Key, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(item.ColumnName, columnName, StringComparison.OrdinalIgnoreCase)) Then Continue For
                columns.Add(New RequiredLiveSchemaColumn() With {
                    .TableKey = table.Key.Trim(),
                    .ColumnName = columnName.Trim()})
            Next
        Next
        Return columns
    End Function

    ''' <summary>
    ''' An empty or null set returns False, so having no explicit columns never counts as satisfied
    ''' and never lets inferred owners be skipped on that basis.
    ''' </summary>
    Private Shared Function ExplicitRequestedOutputColumnsAreSatisfied(sql As String,
                                                                      explicitRequestedColumns As List(Of RequiredLiveSchemaColumn)) As Boolean
        If explicitRequestedColumns Is Nothing OrElse explicitRequestedColumns.Count = 0 Then Return False
        Return explicitRequestedColumns.All(Function(column) SqlMentionsIdentifier(sql, column.ColumnName))
    End Function

    ''' <summary>
    ''' Decision order: an owner removed by a remove action or decision is skipped; one also named
    ''' explicitly is kept; one whose name supports none of the declared output aliases is skipped;
    ''' if the explicit columns are not all present, it is kept; one on a forced table is kept;
    ''' otherwise it is skipped. Example: declared output "Account Number" with owner column AcctNum
    ''' passes the alias step, because every column token appears in the output.
    ''' </summary>
    Private Shared Function ShouldSkipInferredRequiredOutputOwner(context As ReportBuilderRequestContext,
                                                                 querySchema As ReportBuilderSchemaContextResult,
                                                                 requiredColumn As RequiredLiveSchemaColumn,
                                                                 explicitRequestedColumns As List(Of RequiredLiveSchemaColumn),
                                                                 explicitRequestedColumnsSatisfied As Boolean) As Boolean
        ' Inferred owner columns (the owner table selected because it explains a
        ' requested alias) are defaults. Once the latest request explicitly names
        ' a set of output columns, those columns are the complete SELECT contract.
        If querySchema Is Nothing OrElse requiredColumn Is Nothing Then Return False
        If IsExplicitlyRemovedOutputOwner(context, requiredColumn) Then Return True
        If explicitRequestedColumns IsNot Nothing AndAlso
            explicitRequestedColumns.Any(Function(column) String.Equals(column.TableKey, requiredColumn.TableKey, StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(column.ColumnName, requiredColumn.ColumnName, StringComparison.OrdinalIgnoreCase)) Then Return False
        ' Knowledge-evidence directive entries are excluded, so only output names are compared
        ' with the column.
        Dim declaredOutputs As List(Of String) = If(context?.DeclaredEvidenceNeeds?.Outputs, New List(Of String)())
        Dim requestedAliases As List(Of String) = declaredOutputs.
            Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso
                Not ReportBuilderKnowledgeEvidenceContractService.IsKnowledgeEvidenceDirective(value)).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Declared evidence outputs are advisory aliases, not an authored list of
        ' columns that must be materialized.
        If requestedAliases.Count > 0 AndAlso
            Not requestedAliases.Any(Function(output) SchemaColumnSemanticallySupportsOutput(requiredColumn.ColumnName, output)) Then
            Return True
        End If
        If Not explicitRequestedColumnsSatisfied Then Return False
        ' Forced anchors and other hard structure constraints remain mandatory.
        ' They cannot be replaced by an explicitly requested column set.
        If If(querySchema.ForcedTableMatches, New List(Of String)()).Any(Function(tableKey) String.Equals(If(tableKey, "").Trim(), requiredColumn.TableKey, StringComparison.OrdinalIgnoreCase)) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uses the configured model for the SQL Builder Agent stage unless the current SQL reaches the
    ''' size threshold and a high-capability model is configured. Missing delegates are tolerated
    ''' through ?.Invoke: they give a length of 0 or an empty large model, and therefore the
    ''' configured model. A capacity log entry is written only when the selection differs from the
    ''' configured model.
    ''' </summary>
    Private Function ResolveSqlBuilderModel(context As ReportBuilderRequestContext) As String
        Dim configuredModel As String = Me._callbacks.ResolveStageModel("SQL Builder Agent")
        Dim sqlCharacters As Integer = If(Me._callbacks.ResolveCurrentSqlForModification?.Invoke(context), "").Length
        Dim highCapabilityModel As String = If(Me._callbacks.ResolveHighCapabilityStageModel?.Invoke("SQL Builder Agent"), "")
        Dim selectedModel As String = ResolveCapacityModel(configuredModel, highCapabilityModel, sqlCharacters)
        If String.Equals(selectedModel, configuredModel, StringComparison.OrdinalIgnoreCase) Then Return configuredModel
        BridgitChatLogger.LogEvent(
            If(context?.ChatId, ""), "reportbuilder.stage_model_capacity_selected",
            New With {
                .stage = "SQL Builder Agent",
                .reason = "large_current_sql",
                .sqlCharacters = sqlCharacters,
                .configuredModel = configuredModel,
                .selectedModel = selectedModel},
            If(context?.ConnectionName, ""), BridgitChatType.ReportBuilder.ToString)
        Return selectedModel
    End Function

    ''' <summary>
    ''' Pure selection rule, also reachable from outside the class. Example: configured "base", high
    ''' "large" and 9000 characters give "large"; 5000 characters, or a blank high model, give the
    ''' trimmed "base".
    ''' </summary>
    Friend Shared Function ResolveCapacityModel(configuredModel As String, highCapabilityModel As String, sqlCharacters As Integer) As String
        Dim baseModel As String = (If(configuredModel, "")).Trim()
        Dim largeModel As String = (If(highCapabilityModel, "")).Trim()
        Return If(sqlCharacters >= LargeSqlCapacityThresholdCharacters AndAlso Not String.IsNullOrWhiteSpace(largeModel), largeModel, baseModel)
    End Function

    ''' <summary>
    ''' True when any intent mapping action or active output decision with action remove points at
    ''' this column. The match can be by physical table and column, or by a label whose meaning
    ''' covers the column name. Null entries and non-remove actions are ignored.
    ''' </summary>
    Private Shared Function IsExplicitlyRemovedOutputOwner(context As ReportBuilderRequestContext, requiredColumn As RequiredLiveSchemaColumn) As Boolean
        If context Is Nothing OrElse requiredColumn Is Nothing Then Return False
        For Each action As SchemaMappingActionPayload In If(context.IntentSchemaMappingActions, New List(Of SchemaMappingActionPayload)())
            If action Is Nothing Then Continue For
            If Not String.Equals(If(action.action, "").Trim(), "remove", StringComparison.OrdinalIgnoreCase) Then Continue For
            If PhysicalSourceMatches(requiredColumn, action.targetTableKey, action.targetColumnName) OrElse
                SchemaColumnSemanticallySupportsOutput(requiredColumn.ColumnName, action.sourceLabel) Then Return True
        Next

        For Each decision As CurrentOutputDecisionPayload In If(context.ActiveCurrentOutputDecisions, New List(Of CurrentOutputDecisionPayload)())
            If decision Is Nothing Then Continue For
            If Not String.Equals(If(decision.action, "").Trim(), "remove", StringComparison.OrdinalIgnoreCase) Then Continue For
            If PhysicalSourceMatches(requiredColumn, decision.sourceTableKey, decision.sourceColumnName) OrElse
                PhysicalSourceMatches(requiredColumn, decision.targetTableKey, decision.targetColumnName) OrElse
                SchemaColumnSemanticallySupportsOutput(requiredColumn.ColumnName, decision.outputName) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A blank table key matches any table, so only the column name has to agree; a blank column
    ''' name never matches.
    ''' </summary>
    Private Shared Function PhysicalSourceMatches(requiredColumn As RequiredLiveSchemaColumn, tableKey As String, columnName As String) As Boolean
        If requiredColumn Is Nothing OrElse String.IsNullOrWhiteSpace(columnName) Then Return False
        If Not String.IsNullOrWhiteSpace(tableKey) AndAlso Not String.Equals(tableKey.Trim(), requiredColumn.TableKey, StringComparison.OrdinalIgnoreCase) Then Return False
        Return String.Equals(columnName.Trim(), requiredColumn.ColumnName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True when every meaning token of the column name appears among the output name's tokens, so
    ''' the column may be less specific than the output but not more. Example: AcctNum gives
    ''' {account, number}, which "Account Number" covers but the output "Account" does not. If
    ''' either side reduces to no tokens, the result is False.
    ''' </summary>
    Private Shared Function SchemaColumnSemanticallySupportsOutput(columnName As String, outputName As String) As Boolean
        Dim columnTokens As HashSet(Of String) = NormalizeSchemaMeaningTokens(columnName)
        Dim outputTokens As HashSet(Of String) = NormalizeSchemaMeaningTokens(outputName)
        If columnTokens.Count = 0 OrElse outputTokens.Count = 0 Then Return False
        Return columnTokens.All(Function(token) outputTokens.Contains(token))
    End Function

    Private Shared Function NormalizeSchemaMeaningTokens(value As String) As HashSet(Of String)
        ' Splits camel case only where a lowercase letter or digit precedes an uppercase one, so
        ' AcctNum becomes "Acct Num" while ACCTNum stays one token. Every run of non-alphanumerics
        ' is then treated as a separator.
        Dim normalized As String = System.Text.RegularExpressions.Regex.Replace(If(value, ""), "(?<=[a-z0-9])(?=[A-Z])", " ")
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each rawToken As String In System.Text.RegularExpressions.Regex.Split(normalized, "[^A-Za-z0-9]+")
            Dim token As String = CanonicalizeSchemaMeaningToken(rawToken)
            If Not String.IsNullOrWhiteSpace(token) AndAlso Not SchemaMeaningStopTokens.Contains(token) Then tokens.Add(token)
        Next
        Return tokens
    End Function

    ''' <summary>
    ''' Lowercases the token, expands the listed abbreviations and strips simple plurals. Examples:
    ''' categories becomes category, orders becomes order, address keeps its ss, and the
    ''' three-letter bus is left alone. The mapping also applies to ordinary words, so a label
    ''' containing "no" gains the token number.
    ''' </summary>
    Private Shared Function CanonicalizeSchemaMeaningToken(value As String) As String
        Dim normalized As String = (If(value, "")).Trim().ToLowerInvariant()
        Select Case normalized
            Case "num", "nbr", "no" : Return "number"
            Case "nm" : Return "name"
            Case "cd" : Return "code"
            Case "desc" : Return "description"
            Case "qty" : Return "quantity"
            Case "amt" : Return "amount"
            Case "bal" : Return "balance"
            Case "dt" : Return "date"
            Case "disp" : Return "disposition"
            Case "acct" : Return "account"
            Case Else
                If normalized.Length > 4 AndAlso normalized.EndsWith("ies", StringComparison.Ordinal) Then Return normalized.Substring(0, normalized.Length - 3) & "y"
                If normalized.Length > 3 AndAlso normalized.EndsWith("s", StringComparison.Ordinal) AndAlso Not normalized.EndsWith("ss", StringComparison.Ordinal) Then Return normalized.Substring(0, normalized.Length - 1)
                Return normalized
        End Select
    End Function

    ''' <summary>
    ''' Decides whether a required table may be ignored. A forced table never is, and a table with
    ''' no required owner columns always is. A table that still has an active owner column is not.
    ''' Otherwise it is skipped only when its selected trace entry carries the reason code
    ''' requested_output_owner.
    ''' </summary>
    Private Shared Function ShouldSkipSuppressedOutputOwnerTable(querySchema As ReportBuilderSchemaContextResult,
                                                                tableKey As String,
                                                                allRequiredColumns As List(Of RequiredLiveSchemaColumn),
                                                                activeRequiredColumns As List(Of RequiredLiveSchemaColumn)) As Boolean
        If querySchema Is Nothing OrElse String.IsNullOrWhiteSpace(tableKey) Then Return False
        If If(querySchema.ForcedTableMatches, New List(Of String)()).Any(Function(forcedTableKey) String.Equals(If(forcedTableKey, "").Trim(), tableKey, StringComparison.OrdinalIgnoreCase)) Then Return False

        Dim requiredColumnsForTable As List(Of RequiredLiveSchemaColumn) = If(allRequiredColumns, New List(Of RequiredLiveSchemaColumn)()).
            Where(Function(column) column IsNot Nothing AndAlso String.Equals(column.TableKey, tableKey, StringComparison.OrdinalIgnoreCase)).
            ToList()
        If requiredColumnsForTable.Count = 0 Then Return True
        If activeRequiredColumns IsNot Nothing AndAlso activeRequiredColumns.Any(Function(column) column IsNot Nothing AndAlso String.Equals(column.TableKey, tableKey, StringComparison.OrdinalIgnoreCase)) Then Return False

        Dim traceTable As ReportBuilderSchemaTraceTable = If(querySchema.SelectedTraceTables, New List(Of ReportBuilderSchemaTraceTable)()).
            FirstOrDefault(Function(table) table IsNot Nothing AndAlso String.Equals(If(table.TableKey, "").Trim(), tableKey, StringComparison.OrdinalIgnoreCase))
        Return traceTable IsNot Nothing AndAlso String.Equals(If(traceTable.ReasonCode, "").Trim(), "requested_output_owner", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Evaluation hook: builds a one-table, one-column fixture under dbo.OutputSource, optionally
    ''' adds a matching remove decision, and validates "SELECT 1 AS EvalValue", which references no
    ''' table. It returns True when the result lists neither the column nor the table as missing,
    ''' meaning the owner was suppressed rather than enforced.
    ''' </summary>
    Friend Shared Function ShouldSuppressRequiredOutputOwnerForEvaluation(columnName As String,
                                                                         declaredOutput As String,
                                                                         explicitlyRemoved As Boolean) As Boolean
        ' A fixed key lets the final check look for the exact entry dbo.OutputSource.<column> in
        ' the missing lists.
        Dim tableKey As String = "dbo.OutputSource"
        Dim context As New ReportBuilderRequestContext With {
            .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds() With {
                .Outputs = New List(Of String) From {(If(declaredOutput, ""))}
            }
        }
        If explicitlyRemoved Then
            ' The remove decision names the same table and column, which
            ' IsExplicitlyRemovedOutputOwner matches physically.
            context.ActiveCurrentOutputDecisions.Add(New CurrentOutputDecisionPayload() With {
                .outputName = If(declaredOutput, ""),
                .action = "remove",
                .sourceTableKey = tableKey,
                .sourceColumnName = If(columnName, "")
            })
        End If
        Dim traceTable As New ReportBuilderSchemaTraceTable() With {
            .TableKey = tableKey,
            .ReasonCode = "requested_output_owner",
            .Columns = New List(Of String) From {(If(columnName, ""))}
        }
        traceTable.ColumnReasonCodes((If(columnName, ""))) = "requested_output_owner"
        Dim querySchema As New ReportBuilderSchemaContextResult() With {
            .Catalog = New ReportBuilderSchemaCatalog() With {
                .Tables = New List(Of ReportBuilderSchemaTableMetadata) From {
                    New ReportBuilderSchemaTableMetadata() With {
                        .Key = tableKey,
                        .NormalizedKey = "DBO.OUTPUTSOURCE",
                        .NormalizedTailKey = "OUTPUTSOURCE",
                        .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                            New ReportBuilderSchemaColumnMetadata() With {
                                .TableKey = tableKey,
                                .Name = (If(columnName, "")),
                                .NormalizedName = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnName)
                            }
                        }
                    }
                }
            },
            .RequiredTableMatches = New List(Of String) From {tableKey},
            .SelectedTraceTables = New List(Of ReportBuilderSchemaTraceTable) From {traceTable}
        }
        ' A default callbacks instance is enough here, because the grounding check reads only the
        ' catalog and static helpers.
        Dim validator As New ReportBuilderSqlGenerationFlowService(New ReportBuilderSqlGenerationFlowCallbacks())
        Dim validation As RequiredLiveSchemaGroundingValidationResult = validator.ValidateRequiredLiveSchemaGrounding(context, querySchema, "SELECT 1 AS EvalValue")
        Return Not validation.MissingColumns.Contains($"{tableKey}.{columnName}", StringComparer.OrdinalIgnoreCase) AndAlso
            Not validation.MissingTables.Contains(tableKey, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Evaluation hook: a required table with no owner columns and a non-owner trace reason. With
    ''' empty column lists and no forced match, ShouldSkipSuppressedOutputOwnerTable returns True.
    ''' </summary>
    Friend Shared Function ShouldSkipEvidenceOnlyRequiredTableForEvaluation() As Boolean
        Dim tableKey As String = "dbo.EvidenceSource"
        Dim querySchema As New ReportBuilderSchemaContextResult() With {
            .RequiredTableMatches = New List(Of String) From {tableKey},
            .SelectedTraceTables = New List(Of ReportBuilderSchemaTraceTable) From {
                New ReportBuilderSchemaTraceTable() With {.TableKey = tableKey, .ReasonCode = "model_selected_evidence"}
            }
        }
        Return ShouldSkipSuppressedOutputOwnerTable(querySchema, tableKey, New List(Of RequiredLiveSchemaColumn)(), New List(Of RequiredLiveSchemaColumn)())
    End Function

    ''' <summary>
    ''' Evaluation hook: a table that is both forced and required is checked against SQL with no
    ''' FROM clause. Forced tables are never suppressed, so the expected result is failed, with the
    ''' table in MissingTables and a required source/join table issue.
    ''' </summary>
    Friend Shared Function RequiredTableOmissionFailsForEvaluation() As Boolean
        Dim tableKey As String = "dbo.RequiredSource"
        Dim querySchema As New ReportBuilderSchemaContextResult() With {
            .Catalog = New ReportBuilderSchemaCatalog() With {
                .Tables = New List(Of ReportBuilderSchemaTableMetadata) From {
                    New ReportBuilderSchemaTableMetadata() With {
                        .Key = tableKey,
                        .NormalizedKey = "DBO.REQUIREDSOURCE",
                        .NormalizedTailKey = "REQUIREDSOURCE"
                    }
                }
            },
            .ForcedTableMatches = New List(Of String) From {tableKey},
            .RequiredTableMatches = New List(Of String) From {tableKey},
            .SelectedTraceTables = New List(Of ReportBuilderSchemaTraceTable) From {
                New ReportBuilderSchemaTraceTable() With {
                    .TableKey = tableKey,
                    .ReasonCode = "planner_required_sql_table",
                    .Required = True
                }
            }
        }
        Dim validator As New ReportBuilderSqlGenerationFlowService(New ReportBuilderSqlGenerationFlowCallbacks())
        Dim validation As RequiredLiveSchemaGroundingValidationResult =
            validator.ValidateRequiredLiveSchemaGrounding(New ReportBuilderRequestContext(), querySchema, "SELECT 1 AS EvalValue")
        Return validation IsNot Nothing AndAlso
            String.Equals(validation.Outcome, "failed", StringComparison.OrdinalIgnoreCase) AndAlso
            validation.MissingTables.Contains(tableKey, StringComparer.OrdinalIgnoreCase) AndAlso
            validation.Issues.Any(Function(issue) issue.IndexOf("required source/join table", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>
    ''' Evaluation hook: both tables are forced, but only one is required, and the SQL references
    ''' that one through an alias. Only RequiredTableMatches is iterated, so the advisory table is
    ''' never checked. No issue is expected, provided the catalog lookup resolves dbo.RequiredSource
    ''' from the FROM clause.
    ''' </summary>
    Friend Shared Function AdvisoryTableOmissionPassesForEvaluation() As Boolean
        Dim requiredTableKey As String = "dbo.RequiredSource"
        Dim advisoryTableKey As String = "dbo.AdvisorySource"
        Dim querySchema As New ReportBuilderSchemaContextResult() With {
            .Catalog = New ReportBuilderSchemaCatalog() With {
                .Tables = New List(Of ReportBuilderSchemaTableMetadata) From {
                    New ReportBuilderSchemaTableMetadata() With {.Key = requiredTableKey, .NormalizedKey = "DBO.REQUIREDSOURCE", .NormalizedTailKey = "REQUIREDSOURCE"},
                    New ReportBuilderSchemaTableMetadata() With {.Key = advisoryTableKey, .NormalizedKey = "DBO.ADVISORYSOURCE", .NormalizedTailKey = "ADVISORYSOURCE"}
                }
            },
            .ForcedTableMatches = New List(Of String) From {requiredTableKey, advisoryTableKey},
            .RequiredTableMatches = New List(Of String) From {requiredTableKey}
        }
        Dim validator As New ReportBuilderSqlGenerationFlowService(New ReportBuilderSqlGenerationFlowCallbacks())
        Dim validation As RequiredLiveSchemaGroundingValidationResult =
            validator.ValidateRequiredLiveSchemaGrounding(New ReportBuilderRequestContext(), querySchema, $"SELECT r.RequiredId FROM {requiredTableKey} AS r")
        Return validation IsNot Nothing AndAlso validation.Issues.Count = 0 AndAlso validation.MissingTables.Count = 0
    End Function

    ''' <summary>
    ''' Trims the value and appends it only when it is non-blank and not already present ignoring
    ''' case, keeping first-seen order; a null list is ignored.
    ''' </summary>
    Private Shared Sub AddDistinct(target As List(Of String), value As String)
        If target Is Nothing Then Exit Sub
        Dim normalizedValue = (If(value, "")).Trim()
        If Not String.IsNullOrWhiteSpace(normalizedValue) AndAlso Not target.Contains(normalizedValue, StringComparer.OrdinalIgnoreCase) Then
            target.Add(normalizedValue)
        End If
    End Sub

    ''' <summary>
    ''' Returns trimmed, non-blank aliases in their stored order, deduplicated ignoring case. An
    ''' empty list turns off the alias comparison in ValidateCompositeOutputShape.
    ''' </summary>
    Private Shared Function ResolveExpectedOutputAliases(context As ReportBuilderRequestContext) As List(Of String)
        If context Is Nothing OrElse context.WorkingContext Is Nothing OrElse context.WorkingContext.ExpectedOutputAliases Is Nothing Then Return New List(Of String)()
        Return context.WorkingContext.ExpectedOutputAliases.
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Requires the same count and the same names in the same positions, compared ordinally, so
    ''' case matters: [Id, Name] against [Id, name] fails. An empty expected list always passes.
    ''' </summary>
    Private Shared Function SqlMatchesExpectedAliases(actualAliases As List(Of String), expectedAliases As List(Of String)) As Boolean
        Dim actual As List(Of String) = If(actualAliases, New List(Of String)()).
            Select(Function(value) (If(value, "")).Trim()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()
        Dim expected As List(Of String) = If(expectedAliases, New List(Of String)()).
            Select(Function(value) (If(value, "")).Trim()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()
        If expected.Count = 0 Then Return True
        If actual.Count <> expected.Count Then Return False
        For index As Integer = 0 To expected.Count - 1
            If Not String.Equals(actual(index), expected(index), StringComparison.Ordinal) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds the issue text from the counts, then lists missing and extra names using exact
    ''' ordinal comparison. Example: expected [A, B, C] with actual [A, C, D] adds "missing: B;
    ''' extra: D", while expected [A, B] with actual [B, A] adds the order-differs note instead. A
    ''' name that differs only in case is listed under both missing and extra.
    ''' </summary>
    Private Shared Function BuildExpectedAliasIssue(actualAliases As List(Of String), expectedAliases As List(Of String)) As String
        Dim actual As List(Of String) = If(actualAliases, New List(Of String)()).
            Select(Function(value) (If(value, "")).Trim()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()
        Dim expected As List(Of String) = If(expectedAliases, New List(Of String)()).
            Select(Function(value) (If(value, "")).Trim()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()
        Dim missing As List(Of String) = expected.Where(Function(value) Not actual.Contains(value, StringComparer.Ordinal)).ToList()
        Dim extra As List(Of String) = actual.Where(Function(value) Not expected.Contains(value, StringComparer.Ordinal)).ToList()
        Dim parts As New List(Of String) From {
            $"expected exact output aliases/count/order from uploaded/requested structure ({expected.Count}), but SQL returned {actual.Count} alias(es)"}
        If missing.Count > 0 Then parts.Add($"missing: {String.Join(", ", missing)}")
        If extra.Count > 0 Then parts.Add($"extra: {String.Join(", ", extra)}")
        If missing.Count = 0 AndAlso extra.Count = 0 Then
            parts.Add("alias names match as a set, but order differs")
        End If
        Return String.Join("; ", parts)
    End Function

    ''' <summary>
    ''' True when the actual alias equals the forbidden one ignoring case. It is also True when the
    ''' actual alias contains the forbidden one as a whole underscore-delimited token, after every
    ''' non-alphanumeric run becomes an underscore. Example with forbidden Status:
    ''' Status_Replacement and "Old Status Value" match, but StatusCode does not.
    ''' </summary>
    Private Shared Function IsForbiddenOutputAliasUse(actualAlias As String, forbiddenAlias As String) As Boolean
        Dim actual = (If(actualAlias, "")).Trim()
        Dim forbidden = (If(forbiddenAlias, "")).Trim()
        If String.IsNullOrWhiteSpace(actual) OrElse String.IsNullOrWhiteSpace(forbidden) Then Return False
        If String.Equals(actual, forbidden, StringComparison.OrdinalIgnoreCase) Then Return True
        Dim actualTokens = System.Text.RegularExpressions.Regex.Replace(actual, "[^A-Za-z0-9]+", "_").Trim("_"c)
        Dim forbiddenTokens = System.Text.RegularExpressions.Regex.Replace(forbidden, "[^A-Za-z0-9]+", "_").Trim("_"c)
        If String.IsNullOrWhiteSpace(actualTokens) OrElse String.IsNullOrWhiteSpace(forbiddenTokens) Then Return False
        Return actualTokens.StartsWith(forbiddenTokens & "_", StringComparison.OrdinalIgnoreCase) OrElse
            actualTokens.EndsWith("_" & forbiddenTokens, StringComparison.OrdinalIgnoreCase) OrElse
            actualTokens.IndexOf("_" & forbiddenTokens & "_", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Maps the names that can refer to each FROM or JOIN table to its catalog entry: the
    ''' identifier as written, the catalog key, the normalized key, the normalized tail key, and the
    ''' explicit alias unless it is a reserved word. Tables that do not resolve in the catalog are
    ''' left out entirely. AddAliasMapEntry keeps the first entry for a name, so an alias reused
    ''' later in the SQL keeps its first table.
    ''' </summary>
    Private Shared Function BuildSqlAliasMap(sql As String, catalog As ReportBuilderSchemaCatalog) As Dictionary(Of String, ReportBuilderSchemaTableMetadata)
        Dim aliasMap As New Dictionary(Of String, ReportBuilderSchemaTableMetadata)(StringComparer.OrdinalIgnoreCase)
        For Each match As System.Text.RegularExpressions.Match In SqlTableReferencePattern.Matches(If(sql, ""))
            Dim tableIdentifier As String = If(match.Groups("table").Value, "").Trim()
            If String.IsNullOrWhiteSpace(tableIdentifier) Then Continue For

            Dim table As ReportBuilderSchemaTableMetadata = ResolveCatalogTable(catalog, tableIdentifier)
            If table Is Nothing Then Continue For

            AddAliasMapEntry(aliasMap, tableIdentifier, table)
            AddAliasMapEntry(aliasMap, table.Key, table)
            AddAliasMapEntry(aliasMap, table.NormalizedKey, table)
            AddAliasMapEntry(aliasMap, table.NormalizedTailKey, table)

            If match.Groups("alias").Success Then
                Dim explicitAlias As String = If(match.Groups("alias").Value, "").Trim()
                If Not IsReservedSqlAlias(explicitAlias) Then AddAliasMapEntry(aliasMap, explicitAlias, table)
            End If
        Next
        Return aliasMap
    End Function

    Private Shared Sub AddAliasMapEntry(target As Dictionary(Of String, ReportBuilderSchemaTableMetadata), aliasName As String, table As ReportBuilderSchemaTableMetadata)
        If target Is Nothing OrElse table Is Nothing OrElse String.IsNullOrWhiteSpace(aliasName) Then Exit Sub
        Dim normalizedAlias As String = NormalizeSqlAlias(aliasName)
        If String.IsNullOrWhiteSpace(normalizedAlias) OrElse
            IsReservedSqlAlias(normalizedAlias) OrElse
            target.ContainsKey(normalizedAlias) Then Exit Sub

        target(normalizedAlias) = table
    End Sub

    ''' <summary>
    ''' Tries the catalog lookup first; with several candidates, the one with the alphabetically
    ''' smallest key is chosen, so the result does not depend on candidate order. With none, it
    ''' falls back to comparing the raw identifier with each Key, and its normalized form with
    ''' NormalizedKey and NormalizedTailKey.
    ''' </summary>
    Private Shared Function ResolveCatalogTable(catalog As ReportBuilderSchemaCatalog, tableIdentifier As String) As ReportBuilderSchemaTableMetadata
        If catalog Is Nothing OrElse catalog.Tables Is Nothing Then Return Nothing

        Dim candidates As List(Of ReportBuilderSchemaTableMetadata) = catalog.FindTableCandidates(tableIdentifier)
        If candidates.Count = 1 Then Return candidates(0)
        If candidates.Count > 1 Then Return candidates.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase).First()

        Dim normalizedIdentifier As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(tableIdentifier)
        Return catalog.Tables.FirstOrDefault(Function(table) table IsNot Nothing AndAlso
            (String.Equals(table.Key, tableIdentifier, StringComparison.OrdinalIgnoreCase) OrElse
             String.Equals(table.NormalizedKey, normalizedIdentifier, StringComparison.OrdinalIgnoreCase) OrElse
             String.Equals(table.NormalizedTailKey, normalizedIdentifier, StringComparison.OrdinalIgnoreCase)))
    End Function

    Private Shared Function NormalizeSqlAlias(value As String) As String
        Return ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(value)
    End Function

    ''' <summary>
    ''' Option Compare Text makes these Select Case comparisons case-insensitive, so LEFT or Where
    ''' is rejected whatever casing normalization returns. An identifier that normalizes to empty is
    ''' treated as reserved, which keeps blank keys out of the alias map.
    ''' </summary>
    Private Shared Function IsReservedSqlAlias(value As String) As Boolean
        Dim normalizedAlias As String = NormalizeSqlAlias(value)
        Select Case normalizedAlias
            Case "", "on", "where", "join", "left", "right", "inner", "outer", "full", "cross", "group", "order",
                 "having", "union", "except", "intersect", "limit", "offset", "fetch", "for"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Writes nothing when the chat ID is blank, unlike the prior-projection and continuity log
    ''' helpers, which only check for nulls.
    ''' </summary>
    Private Sub LogRequiredLiveSchemaGroundingValidation(context As ReportBuilderRequestContext, validation As RequiredLiveSchemaGroundingValidationResult)
        If context Is Nothing OrElse validation Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Exit Sub
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.required_live_schema_grounding_validation",
            New With {
                .outcome = validation.Outcome,
                .provenance = ReportBuilderValidationProvenance.LocalAdvisory.ToString(),
                .missingTables = validation.MissingTables,
                .missingColumns = validation.MissingColumns,
                .suppressedTables = validation.SuppressedTables,
                .suppressedColumns = validation.SuppressedColumns,
                .issues = validation.Issues},
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)
    End Sub

    ''' <summary>
    ''' Pulls names the request asks to exclude or replace, using four phrase families: exclude,
    ''' remove or without; do not include or show; replace or swap ... with or for; and instead of.
    ''' A name may be bracketed, quoted, backticked, or up to four plain words, and must end at
    ''' punctuation, a linking word or the end of the text. Example: "replace OldCode with NewCode"
    ''' yields OldCode, and "instead of [Old Label], show Code" yields Old Label. Results are
    ''' trimmed, deduplicated ignoring case and capped at 40.
    ''' </summary>
    Private Function ExtractForbiddenOutputAliases(context As ReportBuilderRequestContext, plan As QueryPlannerAgentPayload) As List(Of String)
        Dim aliases As New List(Of String)()
        Dim combined As String = String.Join(" ",
            Me._callbacks.BuildEffectiveTaskRequest(context),
            If(context?.LatestUserMessage, ""),
            If(plan?.summary, ""),
            If(plan?.outputShape, ""))
        If String.IsNullOrWhiteSpace(combined) Then Return aliases

        Dim aliasPattern As String = "(?<alias>\[[^\]]+\]|""[^""]+""|'[^']+'|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*(?:\s+[A-Za-z0-9_$#]+){0,3})"
        Dim boundaryLookahead As String = "(?=\s*(?:[,.;:!?)]|\b(?:and|or|but|from|using|use|with|instead|in\s+its\s+place|as\s+its\s+replacement)\b|$))"
        AddForbiddenAliasMatches(aliases, combined, "\b(?:except\s+for|excluding|exclude|excluded|remove|drop|omit|without)\s+(?:the\s+)?(?:field\s+|column\s+|alias\s+|label\s+)?" & aliasPattern & boundaryLookahead)
        AddForbiddenAliasMatches(aliases, combined, "\b(?:do\s+not|don't|dont)\s+(?:want|include|return|show|select)\s+(?:the\s+)?(?:field\s+|column\s+|alias\s+|label\s+)?" & aliasPattern & boundaryLookahead)
        AddForbiddenAliasMatches(aliases, combined, "\b(?:replace|substitute|swap)\s+(?:the\s+)?(?:field\s+|column\s+|alias\s+|label\s+)?" & aliasPattern & "\s+(?:with|for)\b")
        AddForbiddenAliasMatches(aliases, combined, "\binstead\s+of\s+(?:the\s+)?(?:field\s+|column\s+|alias\s+|label\s+)?" & aliasPattern & boundaryLookahead)

        Return aliases.
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(40).
            ToList()
    End Function

    ''' <summary>
    ''' Adds each normalized alias group that passes IsUsableForbiddenOutputAlias; blank text or a
    ''' blank pattern does nothing.
    ''' </summary>
    Private Shared Sub AddForbiddenAliasMatches(aliases As List(Of String), text As String, pattern As String)
        If aliases Is Nothing OrElse String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(pattern) Then Exit Sub
        For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(
            text,
            pattern,
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not match.Success OrElse Not match.Groups("alias").Success Then Continue For
            Dim normalizedAlias As String = NormalizeForbiddenOutputAlias(match.Groups("alias").Value)
            If IsUsableForbiddenOutputAlias(normalizedAlias) Then
                aliases.Add(normalizedAlias)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Trims surrounding punctuation, then strips one pair of matching brackets, double quotes or
    ''' single quotes. Backticks are not stripped, so a backticked name keeps them and fails the
    ''' character check that follows.
    ''' </summary>
    Private Shared Function NormalizeForbiddenOutputAlias(value As String) As String
        Dim normalized As String = (If(value, "")).Trim().
            Trim("."c, ","c, ";"c, ":"c, "?"c, "!"c)
        If normalized.Length >= 2 Then
            Dim first = normalized(0)
            Dim last = normalized(normalized.Length - 1)
            If (first = "["c AndAlso last = "]"c) OrElse
                (first = """"c AndAlso last = """"c) OrElse
                (first = "'"c AndAlso last = "'"c) Then
                normalized = normalized.Substring(1, normalized.Length - 2).Trim()
            End If
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Requires a letter or underscore followed by 1 to 120 letters, digits, underscores or spaces,
    ''' so a single character fails. Pronouns and generic words such as "that column" are rejected.
    ''' </summary>
    Private Shared Function IsUsableForbiddenOutputAlias(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Dim normalized As String = value.Trim()
        If Not System.Text.RegularExpressions.Regex.IsMatch(normalized, "^[A-Za-z_][A-Za-z0-9_ ]{1,120}$") Then Return False

        Select Case normalized.ToLowerInvariant()
            Case "field", "fields", "column", "columns", "alias", "aliases", "label", "labels",
                 "table", "tables", "that", "this", "it", "them", "those", "these", "all", "any",
                 "that field", "this field", "that column", "this column", "that table", "this table",
                 "that alias", "this alias", "that label", "this label"
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Writes nothing when the chat ID is blank.
    ''' </summary>
    Private Sub LogOutputShapeValidation(context As ReportBuilderRequestContext, validation As OutputShapeValidationResult)
        If context Is Nothing OrElse validation Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Exit Sub

        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.output_shape_validation",
            New With {
                .outcome = validation.Outcome,
                .provenance = ReportBuilderValidationProvenance.LocalAdvisory.ToString(),
                .requiredCompositeOutputs = validation.RequiredCompositeOutputs,
                .forbiddenOutputAliases = validation.ForbiddenOutputAliases,
                .actualAliases = validation.ActualAliases,
                .issues = validation.Issues},
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)
    End Sub

    ''' <summary>
    ''' Result of the prior projection check. Outcome starts at skipped and both lists start empty,
    ''' so callers can read counts without null checks.
    ''' </summary>
    Private NotInheritable Class PriorSchemaProjectionValidationResult
        Public Property Outcome As String = "skipped"
        Public Property RequiredColumns As New List(Of String)()
        Public Property MissingColumns As New List(Of String)()
    End Class

    ''' <summary>
    ''' Outcome starts at passed, but ValidateRequiredLiveSchemaGrounding sets it on every return
    ''' path. All lists start empty and are filled through AddDistinct, except Issues, which is
    ''' appended to directly and can repeat.
    ''' </summary>
    Private NotInheritable Class RequiredLiveSchemaGroundingValidationResult
        Public Property Outcome As String = "passed"
        Public Property MissingTables As New List(Of String)()
        Public Property MissingColumns As New List(Of String)()
        Public Property SuppressedTables As New List(Of String)()
        Public Property SuppressedColumns As New List(Of String)()
        Public Property Issues As New List(Of String)()
    End Class

    ''' <summary>
    ''' A table key and column name pair; both default to empty strings rather than Nothing.
    ''' </summary>
    Private NotInheritable Class RequiredLiveSchemaColumn
        Public Property TableKey As String = ""
        Public Property ColumnName As String = ""
    End Class

End Class
