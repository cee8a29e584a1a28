' Builds repair prompts, turns SQL safety decisions into assistant payloads, and produces early
' "blocked" replies for the ReportBuilder orchestrator. Both repair-prompt builders follow the
' same order: run a fresh manual-repair schema lookup, copy its summary, payload and guidance,
' record the decision on the generation trace, then hand everything to BuildRepairPrompt. Safety
' results go from the unbounded-query guard through EvaluateUnboundedQueryForSafety to a
' ReportBuilderSqlSafetyDecision, and BuildAssistantPayloadFromSqlSafetyDecision decides from its
' outcome whether SQL reaches the payload. Chat-level state lives in a BuilderChatContext taken
' from BuilderChatContextRegistry; each method that changes it calls Upsert afterwards. Option
' Compare Text makes the file's `=` and Select Case string comparisons case-insensitive.
Option Compare Text

Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Builds the prompt for a manual repair that has no failed SQL. When schemaLookupCoordinator
    ''' is Nothing, the lookup and trace steps are skipped and all three schema strings reach
    ''' BuildRepairPrompt as empty strings.
    ''' </summary>
    Private Shared Async Function BuildManualRepairSchemaPromptAsync(
            context As ReportBuilderRequestContext,
            schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
            cancellationToken As CancellationToken) As Task(Of String)

        ' These start as empty strings, not Nothing, so BuildRepairPrompt always receives non-null
        ' text even when no lookup runs.
        Dim schemaLookupSummary As String = ""
        Dim schemaContextPayload As String = ""
        Dim schemaContextGuidance As String = ""

        If schemaLookupCoordinator IsNot Nothing Then
            ' The lookup must finish before the coordinator properties below are read, because
            ' they are read straight after this await. ConfigureAwait(False) lets the method
            ' continue without the captured synchronization context.
            Await schemaLookupCoordinator.RunForManualRepairAsync(context, cancellationToken).ConfigureAwait(False)
            schemaLookupSummary = schemaLookupCoordinator.LastLookupSummary
            schemaContextPayload = schemaLookupCoordinator.NormalizedSchemaContextPayload
            schemaContextGuidance = schemaLookupCoordinator.LastSchemaContextGuidance

            ' Trace fields are written only when every link in the chain is present and the lookup
            ' produced a Decision. If there is no Decision, the summary, payload and guidance are
            ' still used, but the trace is left unchanged.
            If context IsNot Nothing AndAlso
               context.Trace IsNot Nothing AndAlso
               context.Trace.Generation IsNot Nothing AndAlso
               schemaLookupCoordinator.Decision IsNot Nothing Then

                context.Trace.Generation.SchemaScope = schemaLookupCoordinator.Decision.Scope.ToString()
                context.Trace.Generation.SchemaProfileId = schemaLookupCoordinator.Decision.ProfileId
                context.Trace.Generation.NormalizedSchemaContext = schemaContextPayload

                ' SchemaFieldCount is set only when a schema was actually selected; otherwise any
                ' earlier value on the trace stays.
                If schemaLookupCoordinator.SelectionResult IsNot Nothing AndAlso
                   schemaLookupCoordinator.SelectionResult.SelectedSchema IsNot Nothing Then
                    context.Trace.Generation.SchemaFieldCount = schemaLookupCoordinator.SelectionResult.SelectedSchema.TotalFieldCount
                End If
            End If
        End If

        ' The failed SQL and its note are passed as empty strings here. The pre-apply variant
        ' below passes failedSql and a validation sentence in the same two positions.
        Return BuildRepairPrompt(
            context,
            "",
            "",
            "Repair did not complete. The provider either returned an unusable response or the structural repair did not complete cleanly. A fresh schema lookup was run before this repair attempt where required.",
            schemaLookupSummary,
            "",
            "",
            schemaContextPayload,
            schemaContextGuidance)
    End Function

    ''' <summary>
    ''' Runs the same lookup and trace steps as BuildManualRepairSchemaPromptAsync. The difference
    ''' is that the prompt carries failedSql and says validation failed, so the repair starts from
    ''' the rejected query.
    ''' </summary>
    Private Shared Async Function BuildPreApplyRepairSchemaPromptAsync(
            context As ReportBuilderRequestContext,
            schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
            validation As ReportBuilderTypeValidationResult,
            failedSql As String,
            cancellationToken As CancellationToken) As Task(Of String)

        Dim schemaLookupSummary As String = ""
        Dim schemaContextPayload As String = ""
        Dim schemaContextGuidance As String = ""

        If schemaLookupCoordinator IsNot Nothing Then
            Await schemaLookupCoordinator.RunForManualRepairAsync(context, cancellationToken).ConfigureAwait(False)
            schemaLookupSummary = schemaLookupCoordinator.LastLookupSummary
            schemaContextPayload = schemaLookupCoordinator.NormalizedSchemaContextPayload
            schemaContextGuidance = schemaLookupCoordinator.LastSchemaContextGuidance

            If context IsNot Nothing AndAlso
               context.Trace IsNot Nothing AndAlso
               context.Trace.Generation IsNot Nothing AndAlso
               schemaLookupCoordinator.Decision IsNot Nothing Then

                context.Trace.Generation.SchemaScope = schemaLookupCoordinator.Decision.Scope.ToString()
                context.Trace.Generation.SchemaProfileId = schemaLookupCoordinator.Decision.ProfileId
                context.Trace.Generation.NormalizedSchemaContext = schemaContextPayload

                If schemaLookupCoordinator.SelectionResult IsNot Nothing AndAlso
                   schemaLookupCoordinator.SelectionResult.SelectedSchema IsNot Nothing Then
                    context.Trace.Generation.SchemaFieldCount = schemaLookupCoordinator.SelectionResult.SelectedSchema.TotalFieldCount
                End If
            End If
        End If

        Return BuildRepairPrompt(
            context,
            failedSql,
            "Validation did not pass, so the SQL must be repaired from the validation feedback before it is shown to the user.",
            "Validation did not pass. A fresh schema lookup was run before this repair attempt where required.",
            schemaLookupSummary,
            "",
            "",
            schemaContextPayload,
            schemaContextGuidance)
    End Function

    ''' <summary>
    ''' Returns True only when the issue list is non-empty and every issue is non-null with one of
    ''' the three listed rule codes, compared after trimming and ignoring case. For example, issues
    ''' [derived_table_projection_gap, dangling_select_projection] give True, while
    ''' [derived_table_projection_gap, invalid_column] give False.
    ''' </summary>
    Private Shared Function IsSelfContainedStructuralRepair(validation As ReportBuilderTypeValidationResult) As Boolean
        ' This guard is needed because All returns True for an empty list; without it, a
        ' validation with no issues would count as a structural repair.
        If validation?.Issues Is Nothing OrElse validation.Issues.Count = 0 Then
            Return False
        End If

        Return validation.Issues.All(Function(issue)
                                         Return issue IsNot Nothing AndAlso
                                                (String.Equals((If(issue.RuleCode, "")).Trim(), "derived_table_projection_gap", StringComparison.OrdinalIgnoreCase) OrElse
                                                 String.Equals((If(issue.RuleCode, "")).Trim(), "same_select_derived_alias_reference", StringComparison.OrdinalIgnoreCase) OrElse
                                                 String.Equals((If(issue.RuleCode, "")).Trim(), "dangling_select_projection", StringComparison.OrdinalIgnoreCase))
                                     End Function)
    End Function

    ''' <summary>
    ''' Turns the unbounded-query guard's result into one of two outcomes, Passed or Clarification.
    ''' A Nothing guard result means the guard had nothing to say, so the original SQL passes
    ''' trimmed, with the explanation defaulted to empty.
    ''' </summary>
    Private Shared Function EvaluateUnboundedQueryForSafety(
        context As ReportBuilderRequestContext,
        sql As String,
        explanation As String) As ReportBuilderSqlSafetyDecision

        Dim unboundedDecision = ApplyUnboundedQueryGuard(context, sql, explanation)
        If unboundedDecision Is Nothing Then
            Return New ReportBuilderSqlSafetyDecision With {
                .Outcome = ReportBuilderSqlSafetyOutcome.Passed,
                .Sql = (If(sql, "")).Trim(),
                .Explanation = If(explanation, ""),
                .ReasonCode = "passed"
            }
        End If

        ' A clarification question takes precedence over any SQL the guard returned. Sql is not
        ' copied, so a Clarification decision carries the question as its Answer and no query.
        If Not String.IsNullOrWhiteSpace(unboundedDecision.ClarificationQuestion) Then
            Return New ReportBuilderSqlSafetyDecision With {
                .Outcome = ReportBuilderSqlSafetyOutcome.Clarification,
                .Answer = unboundedDecision.ClarificationQuestion,
                .Explanation = unboundedDecision.Explanation,
                .Disposition = "clarification",
                .ReasonCode = "unbounded_query_clarification"
            }
        End If

        ' The guard's own Sql and Explanation are used as they are, with no trimming or null
        ' defaulting, unlike the Nothing branch above.
        Return New ReportBuilderSqlSafetyDecision With {
            .Outcome = ReportBuilderSqlSafetyOutcome.Passed,
            .Sql = unboundedDecision.Sql,
            .Explanation = unboundedDecision.Explanation,
            .ReasonCode = "passed"
        }
    End Function

    ''' <summary>
    ''' Maps a safety outcome to the assistant payload. Passed and PreviewOnly keep the trimmed SQL;
    ''' Clarification and every other outcome clear sql. Only the Case Else branch switches intent
    ''' to "answer". Semantic warnings default to a new empty list, so the payload never carries
    ''' Nothing for them.
    ''' </summary>
    Private Shared Function BuildAssistantPayloadFromSqlSafetyDecision(decision As ReportBuilderSqlSafetyDecision) As ReportBuilderAssistantPayload
        ' With no decision, the payload holds no SQL and is marked as a clarification with a fixed
        ' retry message.
        If decision Is Nothing Then
            Return New ReportBuilderAssistantPayload With {
                .intent = "query",
                .answer = "Review the generated SQL or retry the request; the SQL safety stage did not return a decision.",
                .sql = "",
                .explanation = "The SQL safety stage did not return a decision.",
                .sqlDisposition = "clarification"
            }
        End If

        Select Case decision.Outcome
            Case ReportBuilderSqlSafetyOutcome.Passed
                Return New ReportBuilderAssistantPayload With {
                    .intent = "query",
                    .answer = If(decision.Answer, ""),
                    .sql = (If(decision.Sql, "")).Trim(),
                    .explanation = If(decision.Explanation, ""),
                    .sqlDisposition = If(decision.Disposition, ""),
                    .semanticWarnings = If(decision.SemanticWarnings, New List(Of String)())
                }

            ' NormalizeSummary is given "clarification" as the fallback disposition for this
            ' outcome.
            Case ReportBuilderSqlSafetyOutcome.Clarification
                Return New ReportBuilderAssistantPayload With {
                    .intent = "query",
                    .answer = If(decision.Answer, ""),
                    .sql = "",
                    .explanation = If(decision.Explanation, ""),
                    .sqlDisposition = NormalizeSummary(decision.Disposition, "clarification"),
                    .semanticWarnings = If(decision.SemanticWarnings, New List(Of String)())
                }

            ' Preview-only decisions keep their SQL for display and use "preview_only" as the
            ' fallback disposition.
            Case ReportBuilderSqlSafetyOutcome.PreviewOnly
                Return New ReportBuilderAssistantPayload With {
                    .intent = "query",
                    .answer = If(decision.Answer, ""),
                    .sql = (If(decision.Sql, "")).Trim(),
                    .explanation = If(decision.Explanation, ""),
                    .sqlDisposition = NormalizeSummary(decision.Disposition, "preview_only"),
                    .semanticWarnings = If(decision.SemanticWarnings, New List(Of String)())
                }

            ' Any other outcome becomes a plain answer. The SQL is dropped and the disposition is
            ' copied unchanged, with no fallback.
            Case Else
                Return New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = If(decision.Answer, ""),
                    .sql = "",
                    .explanation = If(decision.Explanation, ""),
                    .sqlDisposition = If(decision.Disposition, ""),
                    .semanticWarnings = If(decision.SemanticWarnings, New List(Of String)())
                }
        End Select
    End Function

    ''' <summary>
    ''' Gives the fallback answer a fixed default telling the user the SQL was loaded into Advanced
    ''' Query but not run.
    ''' </summary>
    Private Shared Function BuildBlockedSqlPreviewAnswer(fallback As String) As String
        Return NormalizeSummary(fallback,
                                "I loaded the generated SQL into Advanced Query for review, but did not run it because validation failed.")
    End Function

    ''' <summary>
    ''' Combines the validation summary with a fixed note. For example, a summary of "Unknown column
    ''' total" yields "Unknown column total", a blank line, then "The SQL was loaded for review
    ''' only…".
    ''' </summary>
    Private Shared Function BuildBlockedSqlPreviewExplanation(validationSummary As String, fallback As String) As String
        Dim summary = NormalizeSummary(validationSummary, fallback)
        ' If NormalizeSummary still returns blank text, the raw fallback is used. When the
        ' fallback is also blank, the result begins with two line breaks before the fixed note.
        If String.IsNullOrWhiteSpace(summary) Then
            summary = fallback
        End If

        Return $"{summary}{vbCrLf}{vbCrLf}The SQL was loaded for review only. Auto Run was bypassed by the active safety or request-specific review."
    End Function

    ''' <summary>
    ''' Returns the generation flow's ChatResponse unchanged; this method adds no handling of its
    ''' own around that call.
    ''' </summary>
    Private Async Function BuildOpenedReportSchemaValidationAnswerAsync(
            context As ReportBuilderRequestContext,
            intentSummary As String,
            responseId As String,
            cancellationToken As CancellationToken) As Task(Of ChatResponse)

        ' Model-only generation: no planner, schema context or saved examples. The generation flow
        ' runs the SQL safety evaluation on the returned SQL before it replies.
        Return Await CreateSqlGenerationFlowService().GenerateSqlResponseAsync(context,
                                                                              intentSummary,
                                                                              New QueryPlannerAgentPayload(),
                                                                              New ReportBuilderSchemaContextResult(),
                                                                              New ReportBuilderExampleSelection(),
                                                                              False,
                                                                              cancellationToken).ConfigureAwait(False)
    End Function

    Private Async Function TryHandleRejectedSqlCorrectionIntentAsync(
            context As ReportBuilderRequestContext,
            intentPayload As IntentAgentPayload,
            responseId As String,
            schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
            cancellationToken As CancellationToken) As Task(Of ChatResponse)

        ' The pending rejected-SQL correction is handled by TryHandlePendingRejectedSqlCorrectionAsync.
        Return Await TryHandlePendingRejectedSqlCorrectionAsync(context, intentPayload, responseId, schemaLookupCoordinator, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Accepts only "repair" or "cancel", trimmed and lower-cased, so " Repair " becomes "repair".
    ''' Any other text, including Nothing, returns an empty string.
    ''' </summary>
    Private Shared Function NormalizeRejectedQueryFeedbackAction(value As String) As String
        Select Case (If(value, "")).Trim().ToLowerInvariant()
            Case "repair", "cancel"
                Return (If(value, "")).Trim().ToLowerInvariant()
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Moves a pending rejected-SQL correction into pending-repair state. The request context is
    ''' flagged as repair feedback on attempt 1, the builder context receives the pending-repair
    ''' fields, and then the correction is cleared and the chat context saved. Nothing happens if
    ''' either argument is Nothing.
    ''' </summary>
    Private Shared Sub PrepareRejectedSqlCorrectionRepairContext(context As ReportBuilderRequestContext,
                                                                 builderContext As BuilderChatContext)
        If context Is Nothing OrElse builderContext Is Nothing Then Return

        context.IsRepairFeedback = True
        context.IsRejectedSqlCorrectionFeedback = True
        context.PendingRejectedSqlCorrectionExists = True
        context.RepairAttemptCount = 1
        ' The effective request becomes the original request that produced the rejected SQL. The
        ' user's latest message is not used here; it goes into RepairFeedback and
        ' PendingRepairFeedback instead.
        context.EffectiveUserRequest = (If(builderContext.PendingCorrectionOriginalRequest, "")).Trim()
        ' This call and the PendingCorrection* reads below all happen before
        ' ClearPendingRejectedSqlCorrection is called at the end of the method.
        context.RepairFeedback = BuildRejectedSqlCorrectionFeedback(builderContext, context.LatestUserMessage)

        If context.Trace?.Request IsNot Nothing Then
            context.Trace.Request.IsRepairFeedback = True
        End If

        ' Trim is called directly on PendingCorrectionRejectedSql, so that field must not be
        ' Nothing when this method runs.
        builderContext.PendingRepairFailedSql = builderContext.PendingCorrectionRejectedSql.Trim()
        builderContext.PendingRepairFeedback = (If(context.LatestUserMessage, "")).Trim()
        builderContext.PendingRepairValidationSource = "user_declined_validated_execution"
        builderContext.PendingRepairConnectionName = (If(builderContext.ConnectionName, "")).Trim()
        ' The chat-level attempt count goes up by one but never below 1. For example, 0 becomes 1,
        ' 2 becomes 3, and -5 becomes 1.
        builderContext.PendingRepairAttemptCount = Math.Max(1, builderContext.PendingRepairAttemptCount + 1)
        ' Keeps the correction's original creation time when one is set; otherwise the current UTC
        ' time is used.
        builderContext.PendingRepairCreatedAtUtc = If(builderContext.PendingCorrectionCreatedAtUtc, Date.UtcNow)

        ' LastEffectiveUserRequest is overwritten only with non-blank text, so a blank original
        ' request leaves the previous value in place.
        If Not String.IsNullOrWhiteSpace(context.EffectiveUserRequest) Then
            builderContext.LastEffectiveUserRequest = context.EffectiveUserRequest.Trim()
        End If

        ClearPendingRejectedSqlCorrection(builderContext, context)
        ' Upsert runs after every field change and after the clear, so the registry stores the
        ' final state of the builder context.
        BuilderChatContextRegistry.Upsert(builderContext)
    End Sub

    Private Async Function BuildManualRepairFeedbackResponseAsync(
            context As ReportBuilderRequestContext,
            schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
            responseId As String,
            cancellationToken As CancellationToken) As Task(Of ChatResponse)

        ' The SQL repair service owns manual repair; it is wired with this request's coordinator.
        Return Await New ReportBuilderSqlRepairService(BuildSqlRepairCallbacks(schemaLookupCoordinator)).BuildManualRepairFeedbackResponseAsync(context, responseId, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Builds the plain-text review context for an opened report. It contains a fixed header, the
    ''' profile, view, outcome, scope and summary, a fixed set of answer rules, and then issue and
    ''' deferred-fragment sections only when they have entries. Lines are joined with CRLF.
    ''' </summary>
    Private Shared Function BuildOpenedReportSchemaValidationContext(context As ReportBuilderRequestContext,
                                                                     validation As ReportBuilderTypeValidationResult) As String
        ' Outcome is the enum member name in lower case, or "model_review_required" when no
        ' validation result exists.
        Dim outcome = If(validation Is Nothing, "model_review_required", validation.Outcome.ToString().ToLowerInvariant())
        Dim summary = (If(validation?.Summary, "")).Trim()

        If String.IsNullOrWhiteSpace(summary) Then
            summary = "Deterministic local schema validation is disabled. Review the opened report SQL against the supplied active schema context using the model path."
        End If

        ' A missing validation result or ValidationScope prints as "unavailable". Connection and
        ' view names print as empty text when they, or the context, are Nothing.
        Dim lines As New List(Of String) From {
            "Opened report schema review against the active connection profile:",
            $"- Active connection profile: {(If(context?.ConnectionName, "")).Trim()}",
            $"- Opened report/view: {(If(context?.ViewName, "")).Trim()}",
            $"- Local validation outcome: {outcome}",
            $"- Validation scope: {(If(validation?.ValidationScope, "unavailable")).Trim().ToLowerInvariant()}",
            $"- Review summary: {summary}",
            "",
            "Answer rules:",
            "- Use the supplied live schema context, opened-report SQL, current report context, and selected knowledge to review schema compatibility.",
            "- Do not claim the report is invalid merely because deterministic local validation is disabled.",
            "- If the supplied schema context proves every referenced table and field is present, say the opened report appears schema-compatible with the active profile. Mention that runtime permissions, parameter values, and provider-specific execution behavior can still fail at run time.",
            "- If the supplied schema context proves referenced tables or fields are missing, list the missing or invalid objects and explain the concern.",
            "- If the supplied schema context is insufficient to decide, say what additional schema context is needed.",
            "- Do not base the decision on the report's saved connection name alone. The decision must come from model review of the supplied schema context."
        }

        If validation IsNot Nothing AndAlso validation.Issues IsNot Nothing AndAlso validation.Issues.Count > 0 Then
            lines.Add("")
            lines.Add("Validation issues:")
            ' ToFeedbackLine is called on each issue without a null check, so the issue list must
            ' not contain Nothing entries here.
            For Each issue In validation.Issues
                lines.Add($"- {issue.ToFeedbackLine()}")
            Next
        End If

        If validation IsNot Nothing AndAlso validation.SkippedFragments IsNot Nothing AndAlso validation.SkippedFragments.Count > 0 Then
            lines.Add("")
            lines.Add("Deferred complex fragments:")
            ' A Nothing fragment still produces a line, printed as "- " with nothing after it.
            For Each fragment In validation.SkippedFragments
                lines.Add($"- {(If(fragment, "")).Trim()}")
            Next
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Gives one line per issue in a fixed key=value form, for example "- rule=invalid_column;
    ''' table=orders; column=total; fragment=…; hint=…". Every field is trimmed, and Nothing prints
    ''' as empty. When there are no issues, a single fixed sentence is returned instead.
    ''' </summary>
    Private Shared Function BuildValidationIssueDetails(validation As ReportBuilderTypeValidationResult) As String
        If validation Is Nothing OrElse validation.Issues Is Nothing OrElse validation.Issues.Count = 0 Then
            Return "Structured validation issues: none supplied."
        End If

        Dim lines As New List(Of String) From {
            "Structured validation issues:",
            "- Treat only these listed fragments as reported by validation.",
            "- If a revised SQL no longer has join-key/table issues listed here, preserve the revised joins while repairing remaining listed fragments."
        }
        ' Issues are not null-checked in this loop, so every entry must be non-Nothing.
        For Each issue In validation.Issues
            lines.Add($"- rule={(If(issue.RuleCode, "")).Trim()}; table={(If(issue.TableKey, "")).Trim()}; column={(If(issue.ColumnName, "")).Trim()}; fragment={FormatValidationIssueFragment(issue.SqlFragment)}; hint={(If(issue.Hint, "")).Trim()}")
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' A trimmed fragment of up to 800 characters is returned as is. An 801-character fragment is
    ''' replaced by a pointer, so a long failed query is not repeated once per issue.
    ''' </summary>
    Private Shared Function FormatValidationIssueFragment(fragment As String) As String
        Dim value = (If(fragment, "")).Trim()
        If value.Length <= 800 Then
            Return value
        End If

        Return "[full failed SQL is supplied once in the Failed generated SQL section below]"
    End Function

    ''' <summary>
    ''' Picks the user-facing text when automatic repair produced no SQL. The three cases are: no
    ''' issues, every issue being a distinct invalid column, or anything else, which falls back to
    ''' the validation summary.
    ''' </summary>
    Private Shared Function BuildValidationFailureAnswer(validation As ReportBuilderTypeValidationResult) As String
        If validation Is Nothing OrElse validation.Issues Is Nothing OrElse validation.Issues.Count = 0 Then
            Return "Automatic repair did not return corrected SQL from validation feedback. Review the generated SQL or provide the exact SQL change to continue."
        End If

        ' Builds "table.column" and strips dots from the ends. For example, table "" and column
        ' "total" give ".total", which becomes "total". When both parts are empty the result is
        ' "", which the next filter drops. Duplicates are removed ignoring case.
        Dim invalidColumns = validation.Issues _
            .Where(Function(issue) issue IsNot Nothing AndAlso String.Equals(If(issue.RuleCode, ""), "invalid_column", StringComparison.OrdinalIgnoreCase)) _
            .Select(Function(issue) $"{If(issue.TableKey, "").Trim()}.{If(issue.ColumnName, "").Trim()}".Trim("."c)) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        ' The column message is used only when the count of distinct columns equals the issue
        ' count. Two invalid_column issues on orders.total give 1 versus 2, so the summary is used
        ' instead. A single issue of any other rule has the same effect.
        If invalidColumns.Count > 0 AndAlso invalidColumns.Count = validation.Issues.Count Then
            Return $"The validation feedback did not report a join-structure issue; the remaining issue is invalid column reference(s): {String.Join(", ", invalidColumns)}."
        End If

        Return NormalizeSummary(validation.Summary, "Automatic repair did not return corrected SQL from validation feedback.")
    End Function

    ''' <summary>
    ''' The repair service does the repair. Afterwards, if the generation trace reports a successful
    ''' schema lookup, the context is marked as having applied the lookup decision. context is
    ''' dereferenced without a null check, so it must not be Nothing.
    ''' </summary>
    Private Async Function TryRepairInvalidGeneratedSqlAsync(
        context As ReportBuilderRequestContext,
        failedSql As String,
        explanation As String,
        responseId As String,
        validation As ReportBuilderTypeValidationResult,
        cancellationToken As CancellationToken) As Task(Of ChatResponse)

        ' The SQL repair service repairs the generated query from the validation feedback.
        Dim response = Await CreateSqlRepairService().TryRepairInvalidGeneratedSqlAsync(context, failedSql, explanation, responseId, validation, cancellationToken).ConfigureAwait(False)

        If context.Trace?.Generation IsNot Nothing AndAlso context.Trace.Generation.SchemaLookupSucceeded = True Then
            context.SchemaLookupDecisionApplied = True
            ' An existing lookup summary is kept. The fixed sentence is given to NormalizeSummary
            ' as the fallback for when the summary is blank.
            context.Trace.Generation.SchemaLookupResultSummary = NormalizeSummary(
                If(context.Trace.Generation.SchemaLookupResultSummary, ""),
                "Structured compiler repair used the supplied validation feedback and trusted schema context.")
        End If

        Return response
    End Function

    ''' <summary>
    ''' Binds the guard service to this class's shared helpers through delegates. A new callbacks
    ''' object is built on every call.
    ''' </summary>
    Private Shared Function BuildUnboundedQueryGuardCallbacks() As ReportBuilderUnboundedQueryGuardCallbacks
        Return New ReportBuilderUnboundedQueryGuardCallbacks With {
            .NormalizeSummary = Function(value, fallback) NormalizeSummary(value, fallback),
            .BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx),
            .ShouldBypassUnboundedQueryGuard = Function(ctx, candidateSql) ShouldBypassUnboundedQueryGuard(ctx, candidateSql),
            .ClearPendingUnboundedRunSql = Sub(ctx, reasonCode) ClearPendingUnboundedRunSql(ctx, reasonCode)
        }
    End Function

    ''' <summary>
    ''' A Nothing result from the guard is read by EvaluateUnboundedQueryForSafety as a pass with
    ''' the original SQL.
    ''' </summary>
    Private Shared Function ApplyUnboundedQueryGuard(context As ReportBuilderRequestContext,
                                                     sql As String,
                                                     explanation As String) As ReportBuilderUnboundedQueryDecision

        Return ReportBuilderUnboundedQueryGuardService.ApplyGuard(context, sql, explanation, BuildUnboundedQueryGuardCallbacks())
    End Function

    Private Shared Sub StoreApprovedUnboundedSql(context As ReportBuilderRequestContext, sql As String)
        ReportBuilderUnboundedQueryGuardService.StoreApprovedUnboundedSql(context, sql)
    End Sub

    ''' <summary>
    ''' Returns without storing anything if the context, its chat id or the question is blank, or if
    ''' the registry has no builder context for the chat. Otherwise the lifecycle service stores the
    ''' clarification and the builder context is saved again.
    ''' </summary>
    Private Shared Sub StorePendingQueryClarification(context As ReportBuilderRequestContext,
                                                      question As String,
                                                      effectiveRequest As String,
                                                      queryAction As String,
                                                      plannerSummary As String)

        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse String.IsNullOrWhiteSpace(question) Then Return

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return

        ' The query action falls back to "build_new" when it is blank or "none" in any case. For
        ' example, " None " becomes build_new, while " refine " becomes "refine".
        Dim normalizedQueryAction = (If(queryAction, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedQueryAction) OrElse String.Equals(normalizedQueryAction, "none", StringComparison.OrdinalIgnoreCase) Then
            normalizedQueryAction = "build_new"
        End If

        ReportBuilderStateLifecycleService.StorePendingQueryClarification(
            context,
            builderContext,
            question,
            effectiveRequest,
            normalizedQueryAction,
            plannerSummary,
            "planner_clarification_store",
            Function(value, fallback) NormalizeSummary(value, fallback),
            Function(ctx) BuildEffectiveTaskRequest(ctx))
        BuilderChatContextRegistry.Upsert(builderContext)
    End Sub

    ''' <summary>
    ''' Clears a pending clarification for one request. When the chat has a registry entry, the
    ''' builder context is cleared as well and saved. When it does not, the lifecycle service is
    ''' still called with Nothing as the builder, so request-side state is cleared too.
    ''' </summary>
    Private Shared Sub ClearPendingQueryClarification(context As ReportBuilderRequestContext)
        If context Is Nothing Then Return

        Dim builderContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) Then
            ReportBuilderStateLifecycleService.ClearPendingQueryClarification(context, builderContext, "clear_request_pending_clarification")
            BuilderChatContextRegistry.Upsert(builderContext)
        Else
            ReportBuilderStateLifecycleService.ClearPendingQueryClarification(context, Nothing, "clear_request_pending_clarification")
        End If
    End Sub

    ''' <summary>
    ''' Chat-id overload. It acts only when the registry holds a non-null context, passes Nothing
    ''' for the request, and uses its own reason code.
    ''' </summary>
    Private Shared Sub ClearPendingQueryClarification(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim builderContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, builderContext) AndAlso builderContext IsNot Nothing Then
            ReportBuilderStateLifecycleService.ClearPendingQueryClarification(Nothing, builderContext, "clear_chat_pending_clarification")
            BuilderChatContextRegistry.Upsert(builderContext)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing, letting the caller go on, unless the intent's workflowPath is "blocked" and
    ''' its blockingReason is "unsafe_run" (trimmed, ignoring case). When both match, it clears the
    ''' task frame, logs the event, and returns an answer with no SQL.
    ''' </summary>
    Private Shared Function TryBuildStructuredIntentBlockedResponse(
        context As ReportBuilderRequestContext,
        intentPayload As IntentAgentPayload,
        responseId As String) As ChatResponse

        If context Is Nothing OrElse intentPayload Is Nothing Then Return Nothing
        If Not String.Equals((If(intentPayload.workflowPath, "")).Trim(), "blocked", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals((If(intentPayload.blockingReason, "")).Trim(), "unsafe_run", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        ClearConversationTaskFrame(context, "structured_unsafe_request_blocked")
        ' The logged payload is an anonymous object carrying the intent's workflow path, blocking
        ' reason and summary.
        BridgitChatLogger.LogEvent(context.ChatId,
                                   "reportbuilder.structured_unsafe_request_blocked",
                                   New With {intentPayload.workflowPath, intentPayload.blockingReason, intentPayload.summary},
                                   context.ConnectionName,
                                   BridgitChatType.ReportBuilder.ToString())

        Return BuildContractResponse(
            New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = ReportBuilderSqlSafetyService.BuildReadOnlySqlBlockedAnswer(),
                .sql = "",
                .explanation = NormalizeSummary(intentPayload.summary,
                                               "The Intent Agent identified a database-changing request that ReportBuilder cannot perform."),
                .sqlDisposition = ""
            },
            responseId,
            context)
    End Function

    ''' <summary>
    ''' Scans the request text for a destructive or mutating SQL request. A preview-sample intent,
    ''' or a blank description, returns Nothing. Unlike the structured block above, this method also
    ''' clears the pending clarification, and it leaves sqlDisposition at its default. context is
    ''' used without a null check once a destructive request is found.
    ''' </summary>
    Private Shared Function TryBuildDestructiveSqlRequestBlockedResponse(
        context As ReportBuilderRequestContext,
        intentPayload As IntentAgentPayload,
        responseId As String) As ChatResponse

        If IsCurrentSqlPreviewSampleIntent(intentPayload) Then Return Nothing

        Dim destructiveRequest = ReportBuilderSqlSafetyService.DescribeDestructiveSqlRequest(
            BuildDestructiveSqlRequestSafetyText(context, intentPayload))
        If String.IsNullOrWhiteSpace(destructiveRequest) Then Return Nothing

        ' Both the pending clarification and the conversation task frame are cleared before
        ' logging. The structured-intent block above clears only the task frame.
        ClearPendingQueryClarification(context)
        ClearConversationTaskFrame(context, "destructive_sql_request_blocked")
        BridgitChatLogger.LogEvent(context.ChatId,
                                   "reportbuilder.destructive_sql_request_blocked",
                                   New With {destructiveRequest, context.LatestUserMessage, context.EffectiveUserRequest, context.QueryAction},
                                   context.ConnectionName,
                                   BridgitChatType.ReportBuilder.ToString())

        Return BuildContractResponse(
            New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = ReportBuilderSqlSafetyService.BuildReadOnlySqlBlockedAnswer(),
                .sql = "",
                .explanation = "Blocked a request to generate destructive or mutating SQL before schema lookup, planning, or SQL generation."
            },
            responseId,
            context)
    End Function

End Class
