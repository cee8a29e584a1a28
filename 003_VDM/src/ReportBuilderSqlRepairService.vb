' Repairs report SQL that failed validation. It sends feedback and a schema prompt to a repair
' agent through a callback bundle, then returns either the corrected query through the callbacks
' or a clarification payload with empty SQL. The manual path makes one agent call, gated by a
' per-chat automatic attempt count. The pre-apply path loops, re-validates each result and rejects
' formatting-only changes until it reaches a limit of two attempts. Both paths share repair-chain
' state in BuilderChatContextRegistry, keyed by chat ID: ownership is set up first, the chain is
' rechecked after the agent call and the explanation call so a newer user turn supersedes stale
' results, and each returned SQL is recorded with its signature and a count. Private helpers can
' also rewrite unbound column qualifiers by matching FROM/JOIN sources to tables in the schema
' catalog.
Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.AI

Friend NotInheritable Class ReportBuilderSqlRepairService

    ''' <summary>
    ''' Callback members invoked through ?. or guarded by Is Nothing checks are optional. The agent
    ''' runner, the explanation builders, the safe query builder and the contract response builder
    ''' are invoked directly.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSqlRepairCallbacks
    ''' <summary>
    ''' Limit shared by both paths. The manual path refuses once the chain's stored automatic count
    ''' reaches 2, and the pre-apply loop stops after its second consumed attempt.
    ''' </summary>
    Private Const MaxAutomaticRepairAttempts As Integer = 2

    ''' <summary>
    ''' A Nothing bundle is replaced by a default instance, so _callbacks itself is never Nothing
    ''' after construction.
    ''' </summary>
    Friend Sub New(callbacks As ReportBuilderSqlRepairCallbacks)
        _callbacks = If(callbacks, New ReportBuilderSqlRepairCallbacks())
    End Sub

    ''' <summary>
    ''' Runs one repair-agent pass for repair feedback already on the context. It returns a safe
    ''' query response for changed SQL, or a clarification payload with empty SQL. The gate reads
    ''' RepairAutomaticAttemptCount, which EnsureRepairOwnershipContext copies from the registry, so
    ''' attempts made by earlier requests in the same chain count toward the limit.
    ''' </summary>
    Friend Async Function BuildManualRepairFeedbackResponseAsync(context As ReportBuilderRequestContext,
                                                                 responseId As String,
                                                                 cancellationToken As Threading.CancellationToken) As Task(Of ChatResponse)
        ' Any pending clarification is cleared before anything else, including when the limit
        ' check below returns early.
        _callbacks.ClearPendingQueryClarification?.Invoke(context)
        ' Must run before the limit check, because it loads or resets the chain and copies the
        ' stored automatic count onto the context.
        EnsureRepairOwnershipContext(context)
        ' Example: with two recorded automatic returns in this chain the count is 2, so the agent
        ' is not called and the user is asked to confirm the result shape or give the SQL change.
        If context.RepairAutomaticAttemptCount >= MaxAutomaticRepairAttempts Then
            Return BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .answer = "Automatic repair has already tried multiple times. Confirm the exact result shape or provide the specific SQL change you want so I can continue without looping.",
                .sql = "",
                .explanation = "Stopped automatic SQL repair after repeated validation failures.",
                .sqlDisposition = "clarification"
            }, responseId, context)
        End If
        ' The attempt number used in traces is one past the recorded returns; for example, 1
        ' recorded return gives attempt 2.
        context.RepairAttemptCount = context.RepairAutomaticAttemptCount + 1
        Dim schemaPrompt = Await BuildManualRepairSchemaPromptAsync(context, cancellationToken).ConfigureAwait(False)
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Running SQL Repair Agent...")
        Dim repair = Await _callbacks.RunRepairAgentAsync(context, schemaPrompt, cancellationToken).ConfigureAwait(False)
        ' A newer user turn, a different conversation instance or a replaced chain may have
        ' arrived while the agent ran. In that case the stale result is dropped with a superseded
        ' response instead of being applied.
        If Not IsRepairResultCurrent(context) Then Return BuildSupersededRepairResponse(context, repair.ResponseId)
        Dim payload = EnsurePayload(repair.Payload)
        ' The outcome label is chosen by priority: returned SQL wins over a clarification
        ' question, which wins over an empty response. Math.Max keeps the traced attempt at 1 or
        ' more.
        ReportBuilderTraceCollector.RecordRepair(
            context.Trace,
            True,
            Math.Max(1, context.RepairAttemptCount),
            If(Not String.IsNullOrWhiteSpace(payload.sql), "sql_returned", If(Not String.IsNullOrWhiteSpace(payload.clarificationQuestion), "clarification", "empty_response")),
            "manual_repair_agent",
            payload.explanation)
        ' A clarification question from the agent takes precedence over any SQL it also returned.
        If Not String.IsNullOrWhiteSpace(payload.clarificationQuestion) Then
            Return BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .answer = payload.clarificationQuestion.Trim(),
                .sql = "",
                .explanation = NormalizeSummary(payload.explanation, "The validation feedback was not enough to repair the SQL safely."),
                .sqlDisposition = "clarification"
            }, repair.ResponseId, context)
        End If
        ' Nothing becomes an empty string before trimming. Blank SQL with no clarification
        ' question ends in a clarification asking the user for direction.
        Dim repairedSql = If(payload.sql, "").Trim()
        If String.IsNullOrWhiteSpace(repairedSql) Then
            Return BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .answer = "Automatic repair did not return corrected SQL. Confirm the exact result shape or provide the specific SQL change you want next.",
                .sql = "",
                .explanation = NormalizeSummary(payload.explanation, "The repair stage did not return corrected SQL."),
                .sqlDisposition = "clarification"
            }, repair.ResponseId, context)
        End If
        ' Rejects only when the pending failure came from the database and the result differs from
        ' the failed SQL by formatting alone, since running it again would repeat the same
        ' database error.
        If IsUnchangedFailedRepairSql(context, repairedSql) Then
            ReportBuilderTraceCollector.RecordRepair(
                context.Trace,
                True,
                Math.Max(1, context.RepairAttemptCount),
                "unchanged_sql",
                "manual_repair_returned_failed_sql",
                "The SQL Repair Agent returned the same SQL tokens that previously failed.")
            BridgitChatLogger.LogEvent(context.ChatId,
                                       "reportbuilder.repair_unchanged_failed_sql_rejected",
                                       New With {
                                           .RepairChainId = If(context.RepairChainId, ""),
                                           .SourceUserRequestRevision = context.RepairSourceUserRequestRevision
                                       },
                                       context.ConnectionName,
                                       BridgitChatType.ReportBuilder.ToString)
            Return BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .answer = "Automatic repair returned the same SQL that the database rejected, so I did not apply or run it again. Provide the specific SQL change, or ask me to try a different provider-compatible expression.",
                .sql = "",
                .explanation = NormalizeSummary(payload.explanation, "Rejected an unchanged repair result to prevent repeating the same database failure."),
                .sqlDisposition = "clarification"
            }, repair.ResponseId, context)
        End If
        ' Builds the user-facing explanation; the applied-query explanation from the callbacks is
        ' passed in as its fallback text.
        Dim explanationText = Await _callbacks.BuildQueryResponseExplanationAsync(
            context,
            repairedSql,
            _callbacks.BuildAppliedQueryExplanation(context, "Updated the query and applied it to the report."),
            cancellationToken).ConfigureAwait(False)
        ' Checked again because the explanation call also awaits, and the chain may have moved on
        ' in the meantime.
        If Not IsRepairResultCurrent(context) Then Return BuildSupersededRepairResponse(context, repair.ResponseId)
        ' Recorded only after both currency checks pass, so a superseded result does not raise the
        ' chain's automatic count.
        MarkAutomaticRepairReturned(context, repairedSql)
        Return Await _callbacks.BuildSafeQueryResponseAsync(context,
                                                            repairedSql,
                                                            explanationText,
                                                            repair.ResponseId,
                                                            cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Tries to repair freshly generated SQL before it is applied. Returns Nothing when there is no
    ''' context or validation, or when the authority reports the failure as not automatically
    ''' repairable, so the caller handles it. Otherwise it returns a safe query response, a
    ''' superseded response or an exhausted clarification. Cancellation of the given token
    ''' propagates.
    ''' </summary>
    Friend Async Function TryRepairInvalidGeneratedSqlAsync(context As ReportBuilderRequestContext,
                                                            failedSql As String,
                                                            explanation As String,
                                                            responseId As String,
                                                            validation As ReportBuilderTypeValidationResult,
                                                            cancellationToken As Threading.CancellationToken) As Task(Of ChatResponse)
        If context Is Nothing OrElse validation Is Nothing Then Return Nothing
        If Not ReportBuilderSqlAuthority.CanAutomaticallyRepair(validation) Then Return Nothing
        EnsureRepairOwnershipContext(context, failedSql)

        ' Captured so the Finally block can restore the context to what the caller passed in,
        ' since the loop overwrites these fields on each attempt.
        Dim originalFeedback = context.RepairFeedback
        Dim originalRepairFeedback = context.IsRepairFeedback
        Dim originalAttempts = context.RepairAttemptCount
        ' These three track the SQL currently under repair and its failure. After a repaired SQL
        ' fails revalidation they move to that SQL, so the next prompt describes the newest
        ' failure.
        Dim validationInFailedSql = validation
        Dim explanationInFailedSql = explanation
        Dim appliedSqlInFailedSql = failedSql
        Dim lastResponseId = responseId
        Dim retryGuidance As String = ""
        ' Counts from 1; each rejected attempt increments it until it reaches
        ' MaxAutomaticRepairAttempts.
        Dim consumedAttempts As Integer = 1

        Try
            ' Marks the context as carrying repair feedback for the agent call; the Finally block
            ' restores the previous value.
            context.IsRepairFeedback = True

            While True
                ' Example: a caller count of 0 gives 1 on the first pass and 2 on the second.
                context.RepairAttemptCount = Math.Max(1, originalAttempts + consumedAttempts)
                ' Rebuilt on every pass so the retry guidance from the previous rejection, and any
                ' updated validation, reach the agent.
                context.RepairFeedback = BuildPreApplyRepairFeedback(validationInFailedSql,
                                                                    appliedSqlInFailedSql,
                                                                    explanationInFailedSql,
                                                                    retryGuidance)
                Dim schemaPrompt = Await BuildPreApplyRepairSchemaPromptAsync(context,
                                                                              validationInFailedSql,
                                                                              appliedSqlInFailedSql,
                                                                              cancellationToken).ConfigureAwait(False)
                ReportBuilderStatusRegistry.TrySet(context.ChatId, "Running SQL Repair Agent...")
                Dim repair = Await _callbacks.RunRepairAgentAsync(context, schemaPrompt, cancellationToken).ConfigureAwait(False)
                ' Exits without applying anything if a newer turn or chain replaced this one while
                ' the agent ran.
                If Not IsRepairResultCurrent(context) Then Return BuildSupersededRepairResponse(context, repair.ResponseId)
                ' Keeps the most recent non-blank response ID, so the final responses refer to the
                ' latest agent reply.
                If Not String.IsNullOrWhiteSpace(repair.ResponseId) Then lastResponseId = repair.ResponseId
                Dim payload = EnsurePayload(repair.Payload)
                ReportBuilderTraceCollector.RecordRepair(
                    context.Trace,
                    True,
                    Math.Max(1, context.RepairAttemptCount),
                    If(Not String.IsNullOrWhiteSpace(payload.sql), "sql_returned", If(Not String.IsNullOrWhiteSpace(payload.clarificationQuestion), "clarification", "empty_response")),
                    "preapply_repair_agent",
                    payload.explanation)
                Dim repairedSql = If(payload.sql, "").Trim()
                ' An empty result is retried with guidance unless this was the last allowed
                ' attempt. Trace: consumed 1 is below 2, so it becomes 2 and the loop runs again;
                ' on a second empty result, 2 >= 2 returns the exhausted response.
                If String.IsNullOrWhiteSpace(repairedSql) Then
                    retryGuidance = "The prior repair attempt returned no corrected SQL. Return a complete corrected read-only statement. Rebuild the affected expression from the closest grounded example or use a simpler semantically equivalent expression while preserving the user's objective."
                    If consumedAttempts >= MaxAutomaticRepairAttempts Then
                        Return BuildAutomaticRepairExhaustedResponse(context, validationInFailedSql, payload.explanation, lastResponseId, MaxAutomaticRepairAttempts)
                    End If
                    consumedAttempts += 1
                    Continue While
                End If
                ' Compared with the SQL currently under repair, which may be an earlier repair
                ' rather than the caller's SQL. A change only to formatting or the terminator
                ' counts as no change.
                If Not IsSubstantiveRepairChange(appliedSqlInFailedSql, repairedSql) Then
                    ' A rejected no-op is still recorded in the registry: it counts toward the
                    ' chain's automatic attempts, and its signature becomes the last returned one.
                    MarkAutomaticRepairReturned(context, repairedSql)
                    ReportBuilderTraceCollector.RecordRepair(
                        context.Trace,
                        True,
                        context.RepairAttemptCount,
                        "unchanged_sql",
                        "preapply_repair_noop_rejected",
                        "The SQL Repair Agent returned only whitespace, formatting, or terminator changes and did not correct the validation failure.")
                    BridgitChatLogger.LogEvent(context.ChatId,
                                               "reportbuilder.preapply_repair_noop_rejected",
                                               New With {
                                                   .Attempt = consumedAttempts,
                                                   .MaximumAttempts = MaxAutomaticRepairAttempts,
                                                   .ValidationSummary = If(validationInFailedSql?.Summary, "")
                                               },
                                               context.ConnectionName,
                                               BridgitChatType.ReportBuilder.ToString)
                    retryGuidance = "The prior repair was rejected because it made no substantive SQL change and did not correct the validation failure. Do not return the same SQL with only formatting or a semicolon. Use the exact validation locations below, and rebuild the affected expression from grounded example SQL or a simpler equivalent when necessary."
                    If consumedAttempts >= MaxAutomaticRepairAttempts Then
                        Return BuildAutomaticRepairExhaustedResponse(context, validationInFailedSql, payload.explanation, lastResponseId, MaxAutomaticRepairAttempts)
                    End If
                    consumedAttempts += 1
                    Continue While
                End If
                Dim repairedExplanation = NormalizeSummary(payload.explanation,
                    "Repaired the query after the prior safety or request-specific review requested a correction.")
                ' Recorded before revalidation, so a result that then fails still counts as an
                ' automatic return.
                MarkAutomaticRepairReturned(context, repairedSql)

                ' When no validator callback is set, or it returns Nothing, the repaired SQL is
                ' treated as allowed.
                Dim secondDecision = _callbacks.ValidateRepairedSql?.Invoke(context, repairedSql, repairedExplanation)
                If secondDecision IsNot Nothing AndAlso
                    secondDecision.Outcome <> ReportBuilderSqlSafetyOutcome.Allow Then
                    ReportBuilderTraceCollector.RecordRepair(
                        context.Trace,
                        True,
                        context.RepairAttemptCount,
                        "validation_failed",
                        "preapply_repair_revalidation_failed",
                        secondDecision.Explanation)
                    ' Takes the validator's full result when one is given; otherwise only the
                    ' Summary is overwritten on the object held in validationInFailedSql.
                    If secondDecision.Validation IsNot Nothing Then
                        validationInFailedSql = secondDecision.Validation
                    ElseIf Not String.IsNullOrWhiteSpace(secondDecision.Explanation) Then
                        validationInFailedSql.Summary = secondDecision.Explanation
                    End If
                    explanationInFailedSql = secondDecision.Explanation
                    appliedSqlInFailedSql = repairedSql
                    retryGuidance = "The prior repair changed the SQL but still failed independent validation. Correct the exact remaining issue locations below. If the affected expression remains fragile, rebuild it from the closest grounded example or use a simpler semantically equivalent form while preserving the requested outputs and filters."
                    If consumedAttempts >= MaxAutomaticRepairAttempts Then
                        Return BuildAutomaticRepairExhaustedResponse(context, validationInFailedSql, repairedExplanation, lastResponseId, MaxAutomaticRepairAttempts)
                    End If
                    consumedAttempts += 1
                    Continue While
                End If

                ' Builds the explanation for the final response, with the repair agent's
                ' normalized explanation as its fallback.
                Dim explanationText = Await _callbacks.BuildQueryResponseExplanationAsync(
                    context,
                    repairedSql,
                    repairedExplanation, cancellationToken).ConfigureAwait(False)
                ' Checked again after the last await, before anything is returned for applying.
                If Not IsRepairResultCurrent(context) Then Return BuildSupersededRepairResponse(context, lastResponseId)
                ReportBuilderTraceCollector.RecordRepair(
                    context.Trace,
                    True,
                    context.RepairAttemptCount,
                    "validated",
                    "preapply_repair_validated",
                    explanationText)
                Return Await _callbacks.BuildSafeQueryResponseAsync(context,
                                                                    repairedSql,
                                                                    explanationText,
                                                                    lastResponseId,
                                                                    cancellationToken).ConfigureAwait(False)
            End While
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            Throw
        Catch ex As Exception
            ReportBuilderTraceCollector.RecordRepair(
                context.Trace,
                True,
                Math.Max(1, context.RepairAttemptCount),
                "exception",
                "preapply_repair_exception",
                ex.Message)
            ' The Catch runs before Finally, so RepairAttemptCount still holds the loop value.
            ' Example: original 3, failing during the second pass (count 5) gives 2; when the
            ' count still equals the original, the result is clamped to 1.
            Dim failedAttempts = Math.Max(1, context.RepairAttemptCount - originalAttempts)
            Return BuildAutomaticRepairExhaustedResponse(context,
                                                         validation,
                                                         ex.Message,
                                                         responseId,
                                                         failedAttempts)
        Finally
            ' Restores the caller's feedback fields and attempt count on every exit. Registry
            ' updates made during the loop are not undone.
            context.IsRepairFeedback = originalRepairFeedback
            context.RepairFeedback = originalFeedback
            context.RepairAttemptCount = originalAttempts
        End Try
    End Function


    ''' <summary>
    ''' Builds the agent's feedback block as lines joined by CRLF: optional retry guidance, the
    ''' validation summary, structured issue details, the failed SQL in a sql fence, and the
    ''' builder's explanation. Blank guidance adds an empty line instead of a heading, and a missing
    ''' issue-details callback gives a fixed placeholder line.
    ''' </summary>
    Private Function BuildPreApplyRepairFeedback(validation As ReportBuilderTypeValidationResult,
                                                 failedSql As String,
                                                 explanation As String,
                                                 Optional retryGuidance As String = "") As String
        Return String.Join(vbCrLf, New String() {
            "Generated SQL failed pre-apply validation or requested-edit review. Repair it before it can be returned or applied.",
            "",
            If(String.IsNullOrWhiteSpace(retryGuidance), "",
               "Required recovery for this attempt:" & vbCrLf & retryGuidance.Trim() & vbCrLf),
            "Validation summary:",
            NormalizeSummary(If(validation?.Summary, ""), "The generated SQL did not pass schema-aware validation."),
            "",
            If(_callbacks.BuildValidationIssueDetails Is Nothing, "Structured validation issues: none supplied.", _callbacks.BuildValidationIssueDetails(validation)),
            "",
            "Failed generated SQL:",
            "```sql",
            If(failedSql, "").Trim(),
            "```",
            "",
            "Original builder explanation:",
            NormalizeSummary(explanation, "No builder explanation was provided.")
        })
    End Function

    ''' <summary>
    ''' Logs the stop and returns a clarification with empty SQL, telling the user the current query
    ''' was not changed. The count chooses singular or plural: 1 gives "attempt", 2 gives
    ''' "attempts".
    ''' </summary>
    Private Function BuildAutomaticRepairExhaustedResponse(context As ReportBuilderRequestContext,
                                                           validation As ReportBuilderTypeValidationResult,
                                                           repairExplanation As String,
                                                           responseId As String,
                                                           attemptCount As Integer) As ChatResponse
        Dim summary As String = NormalizeSummary(If(validation?.Summary, ""), "The generated SQL still did not pass independent validation.")
        Dim attemptLabel As String = If(attemptCount = 1, "attempt", "attempts")
        BridgitChatLogger.LogEvent(If(context?.ChatId, ""),
                                   "reportbuilder.automatic_repair_exhausted",
                                   New With {
                                       .Attempts = attemptCount,
                                       .ValidationSummary = summary,
                                       .RepairExplanation = If(repairExplanation, ""),
                                       .AutomaticallyStopped = True,
                                       .UserActionRequired = True
                                   },
                                   If(context?.ConnectionName, ""),
                                   BridgitChatType.ReportBuilder.ToString)
        Return BuildContractResponse(New ReportBuilderAssistantPayload() With {
            .intent = "query",
            .answer = $"I couldn't safely produce a valid corrected query after {attemptCount} automatic repair {attemptLabel}. Your current query was not changed. I kept the original request, grounded context, and failed draft, so I can retry from the closest grounded example or build a simpler equivalent without starting over.",
            .sql = "",
            .explanation = summary,
            .sqlDisposition = "clarification"
        },
        responseId,
        context)
    End Function
    ''' <summary>
    ''' Every contract payload built in this class passes through this one callback.
    ''' </summary>
    Private Function BuildContractResponse(payload As ReportBuilderAssistantPayload,
                                           responseId As String,
                                           context As ReportBuilderRequestContext) As ChatResponse
        Return _callbacks.BuildContractResponse(payload, responseId, context)
    End Function
    ''' <summary>
    ''' Works out which repair chain this request belongs to, keeps it in the per-chat registry
    ''' entry, and copies the chain ID, source conversation instance, source revision and automatic
    ''' count onto the context. Without a chat ID or a registry entry it does nothing, and those
    ''' context fields stay as they were.
    ''' </summary>
    Private Shared Sub EnsureRepairOwnershipContext(context As ReportBuilderRequestContext,
                                                    Optional failedSql As String = "")
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return
        Dim builderContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) AndAlso builderContext IsNot Nothing Then
            Dim registeredFailedSql = ResolveRepairFailedSql(context, builderContext, failedSql)
            Dim turnEnvelope = context.TurnEnvelope
            ' A new explicit turn is a typed or voice interaction whose positive revision equals
            ' the latest revision in the registry.
            Dim isNewExplicitTurn = turnEnvelope IsNot Nothing AndAlso
                (String.Equals(turnEnvelope.InteractionMode, "typed", StringComparison.OrdinalIgnoreCase) OrElse
                 String.Equals(turnEnvelope.InteractionMode, "voice", StringComparison.OrdinalIgnoreCase)) AndAlso
                turnEnvelope.UserRequestRevision > 0 AndAlso
                turnEnvelope.UserRequestRevision = builderContext.LatestUserRequestRevision
            ' True when the pending chain was started in the current conversation instance; two
            ' blank IDs also compare equal.
            Dim hasCurrentTurnOwnership = String.Equals(
                If(builderContext.PendingRepairConversationInstanceId, ""),
                If(builderContext.ConversationInstanceId, ""),
                StringComparison.Ordinal)
            ' Example: a chain started at revision 4, then the user types again at revision 5,
            ' which is the latest. The old chain's signatures and counts are cleared, so the new
            ' request gets a fresh attempt budget.
            If isNewExplicitTurn AndAlso
                hasCurrentTurnOwnership AndAlso
                turnEnvelope.UserRequestRevision > builderContext.PendingRepairSourceUserRequestRevision Then
                builderContext.PendingRepairChainId = ""
                builderContext.PendingRepairRootSqlSignature = ""
                builderContext.PendingRepairLastReturnedSqlSignature = ""
                builderContext.PendingRepairAutomaticAttemptCount = 0
                builderContext.PendingRepairAttemptCount = 0
                context.RepairAttemptCount = 0
            End If
            ' Starts a chain when none exists, including right after the reset above, stamping it
            ' with the current conversation instance and the latest revision.
            If String.IsNullOrWhiteSpace(builderContext.PendingRepairChainId) Then
                builderContext.PendingRepairChainId = Guid.NewGuid().ToString("N")
                builderContext.PendingRepairConversationInstanceId = ("" & builderContext.ConversationInstanceId).Trim()
                builderContext.PendingRepairSourceUserRequestRevision = builderContext.LatestUserRequestRevision
            End If
            ' Failed SQL is filled in only when the stored value is blank, so SQL already
            ' registered is kept.
            If String.IsNullOrWhiteSpace(builderContext.PendingRepairFailedSql) AndAlso
                Not String.IsNullOrWhiteSpace(registeredFailedSql) Then
                builderContext.PendingRepairFailedSql = registeredFailedSql
            End If
            ' The root signature comes from the stored failed SQL, which may still be blank if no
            ' candidate was found.
            If String.IsNullOrWhiteSpace(builderContext.PendingRepairRootSqlSignature) Then
                builderContext.PendingRepairRootSqlSignature = ReportBuilderSqlAuthority.Signature(builderContext.PendingRepairFailedSql)
            End If
            ' Saved before the values are copied to the context, so the registry and the context
            ' hold the same chain.
            BuilderChatContextRegistry.Upsert(builderContext)
            context.RepairChainId = builderContext.PendingRepairChainId
            context.RepairSourceConversationInstanceId = builderContext.PendingRepairConversationInstanceId
            context.RepairSourceUserRequestRevision = builderContext.PendingRepairSourceUserRequestRevision
            context.RepairAutomaticAttemptCount = builderContext.PendingRepairAutomaticAttemptCount
            context.RepairContinuationChoiceRequired = False
        End If
    End Sub

    ''' <summary>
    ''' Picks the first candidate that is non-blank after trimming, in this order: explicit failed
    ''' SQL, pending failed SQL, the opened report's SQL, the current report query, the last
    ''' generated SQL, the last workflow result. Example: explicit "  " with pending "SELECT 1"
    ''' gives "SELECT 1"; if all are blank the result is Nothing.
    ''' </summary>
    Private Shared Function ResolveRepairFailedSql(context As ReportBuilderRequestContext,
                                                   builderContext As BuilderChatContext,
                                                   failedSql As String) As String
        Return {
            failedSql,
            builderContext?.PendingRepairFailedSql,
            context?.CurrentOpenedReportSql,
            builderContext?.CurrentReportQuerySql,
            builderContext?.LastGeneratedSql,
            builderContext?.LastWorkflowResultSql
        }.Select(Function(value) If(value, "").Trim()).
          FirstOrDefault(Function(value) Not String.IsNullOrWhiteSpace(value))
    End Function
    ''' <summary>
    ''' Applies the same precedence to plain strings by wrapping them in new context objects;
    ''' Nothing inputs become empty strings first.
    ''' </summary>
    Friend Shared Function ResolveRepairFailedSqlForEvaluation(explicitFailedSql As String,
                                                               pendingFailedSql As String,
                                                               currentOpenedReportSql As String,
                                                               currentReportQuerySql As String,
                                                               lastGeneratedSql As String,
                                                               lastWorkflowResultSql As String) As String
        Return ResolveRepairFailedSql(New ReportBuilderRequestContext() With {
                .CurrentOpenedReportSql = If(currentOpenedReportSql, "")
            },
            New BuilderChatContext() With {
                .PendingRepairFailedSql = If(pendingFailedSql, ""),
                .CurrentReportQuerySql = If(currentReportQuerySql, ""),
                .LastGeneratedSql = If(lastGeneratedSql, ""),
                .LastWorkflowResultSql = If(lastWorkflowResultSql, "")
            },
            explicitFailedSql)
    End Function

    ''' <summary>
    ''' A result is current only when the registry entry exists, the conversation instance matches
    ''' the source instance, no later user revision has arrived, and the pending chain ID matches. A
    ''' blank source instance, a source revision of 0 or a blank chain ID skips that check. Example:
    ''' source revision 3 with latest revision 4 gives False.
    ''' </summary>
    Private Shared Function IsRepairResultCurrent(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return False
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return False
        Dim sourceInstance = ("" & context.RepairSourceConversationInstanceId).Trim()
        Dim currentInstance = ("" & builderContext.ConversationInstanceId).Trim()
        If Not String.IsNullOrWhiteSpace(sourceInstance) AndAlso
            Not String.Equals(sourceInstance, currentInstance, StringComparison.Ordinal) Then Return False
        If context.RepairSourceUserRequestRevision > 0 AndAlso
            builderContext.LatestUserRequestRevision > context.RepairSourceUserRequestRevision Then Return False
        Return String.IsNullOrWhiteSpace(context.RepairChainId) OrElse
               String.Equals(("" & builderContext.PendingRepairChainId).Trim(), context.RepairChainId.Trim(), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Logs the source and current revisions, then returns an answer-intent payload whose text
    ''' fields are all empty and whose disposition is superseded. The current revision stays 0 when
    ''' the registry entry cannot be read.
    ''' </summary>
    Private Function BuildSupersededRepairResponse(context As ReportBuilderRequestContext,
                                                   responseId As String) As ChatResponse
        Dim currentRevision As Long = 0
        Dim builderContext As BuilderChatContext = Nothing
        If context IsNot Nothing AndAlso BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) AndAlso
           builderContext IsNot Nothing Then currentRevision = builderContext.LatestUserRequestRevision
        BridgitChatLogger.LogEvent(If(context?.ChatId, ""),
                                   "reportbuilder.repair_result_superseded",
                                   New With {
                                       .RepairChainId = If(context?.RepairChainId, ""),
                                       .SourceUserRequestRevision = If(context?.RepairSourceUserRequestRevision, 0L),
                                       .CurrentUserRequestRevision = currentRevision
                                   },
                                   If(context?.ConnectionName, ""),
                                   BridgitChatType.ReportBuilder.ToString)
        Return BuildContractResponse(New ReportBuilderAssistantPayload() With {
                                         .intent = "answer",
                                         .answer = "",
                                         .sql = "",
                                         .explanation = "",
                                         .sqlDisposition = "superseded"
                                     }, responseId, context)
    End Function

    ''' <summary>
    ''' Records that automatic repair returned SQL: it stores the SQL's signature as the last
    ''' returned one and raises the automatic count, with a floor of 1 (0 becomes 1). Skipped for
    ''' blank SQL, or when the registry's chain differs from a non-blank chain ID on the context, so
    ''' a replaced chain's counts are left alone.
    ''' </summary>
    Private Shared Sub MarkAutomaticRepairReturned(context As ReportBuilderRequestContext,
                                                   repairedSql As String)
        If context Is Nothing OrElse
           String.IsNullOrWhiteSpace(context.ChatId) OrElse
           String.IsNullOrWhiteSpace(repairedSql) Then Return
        Dim builderContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) AndAlso builderContext IsNot Nothing Then
            If String.IsNullOrWhiteSpace(context.RepairChainId) OrElse
                String.Equals(If(builderContext.PendingRepairChainId, ""), context.RepairChainId, StringComparison.Ordinal) Then
                builderContext.PendingRepairLastReturnedSqlSignature = ReportBuilderSqlAuthority.Signature(repairedSql)
                builderContext.PendingRepairAutomaticAttemptCount = Math.Max(1, builderContext.PendingRepairAutomaticAttemptCount + 1)
                BuilderChatContextRegistry.Upsert(builderContext)
                ' Keeps the context's copy equal to the registry value for later limit checks.
                context.RepairAutomaticAttemptCount = builderContext.PendingRepairAutomaticAttemptCount
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only for failures from database validation or execution that have stored feedback and
    ''' failed SQL on a current chain, and only when the candidate differs from that failed SQL in
    ''' formatting alone, as judged by the SQL authority.
    ''' </summary>
    Private Shared Function IsUnchangedFailedRepairSql(context As ReportBuilderRequestContext,
                                                       repairedSql As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse String.IsNullOrWhiteSpace(repairedSql) Then Return False
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return False
        Dim source = If(builderContext.PendingRepairValidationSource, "")
        If Not {"database_validation", "database_execution"}.Contains(source, StringComparer.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(builderContext.PendingRepairFeedback) OrElse
           String.IsNullOrWhiteSpace(builderContext.PendingRepairFailedSql) OrElse
           Not IsRepairResultCurrent(context) Then Return False
        Return ReportBuilderSqlAuthority.FormattingEquivalent(builderContext.PendingRepairFailedSql, repairedSql)
    End Function

    ''' <summary>
    ''' Blank repaired SQL never counts as a change; otherwise any difference that
    ''' FormattingEquivalent does not ignore counts.
    ''' </summary>
    Friend Shared Function IsSubstantiveRepairChange(failedSql As String,
                                                     repairedSql As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(repairedSql) AndAlso
               Not ReportBuilderSqlAuthority.FormattingEquivalent(failedSql, repairedSql)
    End Function

    ''' <summary>
    ''' Returns an empty prompt when the manual schema callback is not set.
    ''' </summary>
    Private Async Function BuildManualRepairSchemaPromptAsync(context As ReportBuilderRequestContext,
                                                              cancellationToken As Threading.CancellationToken) As Task(Of String)
        If _callbacks.BuildManualRepairSchemaPromptAsync Is Nothing Then Return ""
        Dim prompt = Await _callbacks.BuildManualRepairSchemaPromptAsync(context, cancellationToken).ConfigureAwait(False)
        Return prompt
    End Function

    ''' <summary>
    ''' Returns an empty prompt when the pre-apply schema callback is not set; otherwise it passes
    ''' the validation and failed SQL through.
    ''' </summary>
    Private Async Function BuildPreApplyRepairSchemaPromptAsync(context As ReportBuilderRequestContext,
                                                                validation As ReportBuilderTypeValidationResult,
                                                                failedSql As String,
                                                                cancellationToken As Threading.CancellationToken) As Task(Of String)
        If _callbacks.BuildPreApplyRepairSchemaPromptAsync Is Nothing Then Return ""
        Dim prompt = Await _callbacks.BuildPreApplyRepairSchemaPromptAsync(context, validation, failedSql, cancellationToken).ConfigureAwait(False)
        Return prompt
    End Function

    ''' <summary>
    ''' Without a callback: the trimmed primary if it is non-blank, otherwise the trimmed fallback.
    ''' Example: "  " with "x" gives "x"; if both are Nothing the result is empty.
    ''' </summary>
    Private Function NormalizeSummary(primary As String, fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            Dim normalizedPrimary = If(primary, "").Trim()
            If Not String.IsNullOrWhiteSpace(normalizedPrimary) Then Return normalizedPrimary
            Return If(fallback, "").Trim()
        End If
        Return _callbacks.NormalizeSummary(primary, fallback)
    End Function

    ''' <summary>
    ''' The local fallback cuts the text only when maxLength is positive: "abcdef" with 3 gives
    ''' "abc", 0 returns the text whole, and Nothing becomes empty.
    ''' </summary>
    Private Function TrimForPrompt(value As String, maxLength As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Dim source = If(value, "")
            If maxLength > 0 AndAlso source.Length > maxLength Then Return source.Substring(0, maxLength)
            Return source
        End If
        Return _callbacks.TrimForPrompt(value, maxLength)
    End Function

    ''' <summary>
    ''' Replaces Nothing with a new default payload so callers can read its fields directly; the New
    ''' constraint allows the generic construction.
    ''' </summary>
    Private Shared Function EnsurePayload(Of TPayload As New)(payload As TPayload) As TPayload
        If payload Is Nothing Then payload = New TPayload()
        Return payload
    End Function

    ''' <summary>
    ''' Rewrites column references whose qualifier validation reported as unbound, using an alias
    ''' taken from the statement's FROM/JOIN sources. Returns an empty string when there is no
    ''' context, connection, SQL or qualifying issue, when a column cannot be tied to exactly one
    ''' table, or when the final SQL is unchanged.
    ''' </summary>
    Private Shared Async Function TryRepairUnboundSourceQualifiersAsync(context As ReportBuilderRequestContext,
                                                                        failedSql As String,
                                                                        validation As ReportBuilderTypeValidationResult,
                                                                        cancellationToken As Threading.CancellationToken) As Task(Of String)
        If context Is Nothing OrElse
           validation?.Issues Is Nothing OrElse
           String.IsNullOrWhiteSpace(context.ConnectionName) OrElse
           String.IsNullOrWhiteSpace(failedSql) Then Return ""
        ' Handles only issues with the unbound_source_qualifier rule code that also name a column.
        Dim unboundIssues = validation.Issues.
            Where(Function(issue) issue IsNot Nothing AndAlso
                                  String.Equals(If(issue.RuleCode, ""), "unbound_source_qualifier", StringComparison.OrdinalIgnoreCase) AndAlso
                                  Not String.IsNullOrWhiteSpace(issue.ColumnName)).
            ToList()
        If unboundIssues.Count = 0 Then Return ""

        ' Loads the schema catalog for the connection; with no tables, or no recognizable sources,
        ' nothing can be resolved.
        Dim catalog = Await New ReportBuilderSchemaContextService().BuildCatalogAsync(context.ConnectionName, cancellationToken, False, Nothing).ConfigureAwait(False)
        If catalog?.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then Return ""
        Dim sourceAliases = BuildSqlSourceAliasMap(failedSql, catalog)
        If sourceAliases.Count = 0 Then Return ""

        Dim repairedSql = failedSql
        For Each issue In unboundIssues
            ' A column name that normalizes to blank stops the whole rewrite.
            Dim unqualifiedName = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(issue.ColumnName)
            If String.IsNullOrWhiteSpace(unqualifiedName) Then Return ""
            ' Sources whose table has the column, ordered with explicit aliases first, then
            ' shorter alias, then alphabetical, so the first one is the preferred qualifier.
            Dim matchingSources = sourceAliases.Values.
                Where(Function(source) source?.Table?.Columns IsNot Nothing AndAlso
                                       source.Table.Columns.Any(Function(column) String.Equals(column.NormalizedName, unqualifiedName, StringComparison.OrdinalIgnoreCase))).
                OrderByDescending(Function(source) source.IsExplicitAlias).
                ThenBy(Function(source) source.AliasName.Length).
                ThenBy(Function(source) source.AliasName, StringComparer.OrdinalIgnoreCase).
                ToList()
            ' Distinct table keys among those sources, so one table reached through several
            ' aliases counts once.
            Dim matchingAliases = matchingSources.
                Select(Function(source) If(source.Table?.Key, "")).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()
            ' Gives up on the whole rewrite when no source, or more than one distinct table, has
            ' the column. Example: a CustomerId column present in two different source tables
            ' returns empty.
            If matchingSources.Count = 0 OrElse matchingAliases.Count <> 1 Then Return ""

            Dim sourceAlias = matchingSources.First.AliasName
            ' Replacements build on each other, so each issue's rewrite applies to the result of
            ' the earlier ones.
            repairedSql = ReplaceQualifiedColumnReference(repairedSql, issue.SqlFragment, issue.ColumnName, sourceAlias)
            ' With a single issue, a replacement that changed nothing means the fragment was not
            ' found, so the rewrite is abandoned.
            If String.Equals(repairedSql, failedSql, StringComparison.Ordinal) AndAlso unboundIssues.Count = 1 Then Return ""
        Next

        ' Empty when the final SQL equals the input.
        Return If(String.Equals(repairedSql, failedSql, StringComparison.Ordinal), "", repairedSql)
    End Function

    ''' <summary>
    ''' One FROM/JOIN source: the name it can be referenced by, its catalog table, and whether that
    ''' name was an explicit alias.
    ''' </summary>
    Private NotInheritable Class SqlSourceAlias
        Friend Property AliasName As String = ""
        Friend Property Table As ReportBuilderSchemaTableMetadata
        Friend Property IsExplicitAlias As Boolean
    End Class

    ''' <summary>
    ''' Maps each name a statement's sources can be qualified by to its catalog table, keyed
    ''' case-insensitively. Tables not found in the catalog are skipped.
    ''' </summary>
    Private Shared Function BuildSqlSourceAliasMap(sql As String,
                                                   catalog As ReportBuilderSchemaCatalog) As Dictionary(Of String, SqlSourceAlias)
        Dim aliases As New Dictionary(Of String, SqlSourceAlias)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(sql) OrElse catalog?.Tables Is Nothing Then Return aliases
        ' An identifier token: bracketed, double-quoted, backtick-quoted, or bare starting with a
        ' letter or underscore.
        Dim tokenPattern = "(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)"
        ' A table reference of one to three dot-separated tokens, such as db.dbo.Orders; the
        ' doubled braces survive String.Format as a quantifier.
        Dim tableReferencePattern = String.Format(
            "{0}(?:\s*\.\s*{0}){{0,2}}",
            tokenPattern)
        ' Captures the table after FROM or JOIN and an optional alias, with or without AS. The
        ' lookahead keeps JOIN from being read as an alias, and the inline options make matching
        ' case-insensitive and single-line.
        Dim sourcePattern As New Regex(
            String.Format("(?is)\b(?:FROM|JOIN)\s+(?<table>{0})(?:\s+(?:AS\s+)?(?!JOIN\b)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*))?",
                          tableReferencePattern),
            RegexOptions.Compiled)
        For Each sourceMatch As Match In sourcePattern.Matches(sql)
            Dim table = ResolveCatalogTable(catalog, sourceMatch.Groups("table").Value)
            If table Is Nothing Then Continue For
            ' Other keywords such as WHERE or LEFT can still land in the alias group, so they are
            ' discarded. Example: "FROM Orders WHERE" registers Orders under its tail and full
            ' keys.
            Dim aliasName = ("" & sourceMatch.Groups("alias").Value).Trim()
            If IsSqlAliasKeyword(aliasName) Then aliasName = ""
            ' An explicit alias is the only name registered; without one, both the table's tail
            ' key and full key are registered as implicit names.
            If Not String.IsNullOrWhiteSpace(aliasName) Then
                AddSqlSourceAlias(aliases, aliasName, table, isExplicitAlias:=True)
            Else
                AddSqlSourceAlias(aliases, table.NormalizedTailKey, table, isExplicitAlias:=False)
                AddSqlSourceAlias(aliases, table.NormalizedKey, table, isExplicitAlias:=False)
            End If
        Next
        Return aliases
    End Function

    ''' <summary>
    ''' Adds under the normalized name only when that name is free, so the first source to claim a
    ''' name keeps it. AliasName keeps the trimmed original spelling.
    ''' </summary>
    Private Shared Sub AddSqlSourceAlias(aliases As IDictionary(Of String, SqlSourceAlias),
                                         aliasName As String,
                                         table As ReportBuilderSchemaTableMetadata,
                                         isExplicitAlias As Boolean)
        If aliases Is Nothing OrElse table Is Nothing Then Return
        Dim normalizedAlias = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(aliasName)
        If String.IsNullOrWhiteSpace(normalizedAlias) OrElse aliases.ContainsKey(normalizedAlias) Then Return
        aliases(normalizedAlias) = New SqlSourceAlias() With {.AliasName = aliasName.Trim(),
                                                              .Table = table,
                                                              .IsExplicitAlias = isExplicitAlias}
    End Sub

    ''' <summary>
    ''' Returns the first catalog table whose normalized key, tail key or normalized composite key
    ''' equals the identifier, or whose tail key equals the identifier's last dot segment, so a
    ''' tail-only match takes whichever such table comes first in the catalog.
    ''' </summary>
    Private Shared Function ResolveCatalogTable(catalog As ReportBuilderSchemaCatalog,
                                                tableIdentifier As String) As ReportBuilderSchemaTableMetadata
        If catalog?.Tables Is Nothing OrElse String.IsNullOrWhiteSpace(tableIdentifier) Then Return Nothing
        Dim normalized = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(tableIdentifier)
        Dim tailName = normalized.Split("."c).LastOrDefault()
        Return catalog.Tables.FirstOrDefault(Function(table) table IsNot Nothing AndAlso
                                                             (String.Equals(table.NormalizedKey,
                                                                             normalized,
                                                                             StringComparison.OrdinalIgnoreCase) OrElse
                                                              String.Equals(table.NormalizedTailKey,
                                                                            normalized,
                                                                            StringComparison.OrdinalIgnoreCase) OrElse
                                                              String.Equals(table.NormalizedTailKey,
                                                                            tailName,
                                                                            StringComparison.OrdinalIgnoreCase) OrElse
                                                              String.Equals(ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(table.Key),
                                                                            normalized,
                                                                            StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>
    ''' Replaces each occurrence of the rejected qualifier.column in the SQL with
    ''' replacementAlias.column, ignoring case and allowing whitespace around the dot. Returns the
    ''' SQL unchanged when any input is blank or the fragment does not have the qualifier.column
    ''' form.
    ''' </summary>
    Private Shared Function ReplaceQualifiedColumnReference(sql As String,
                                                            rejectedFragment As String,
                                                            columnName As String,
                                                            replacementAlias As String) As String
        If String.IsNullOrWhiteSpace(sql) OrElse
            String.IsNullOrWhiteSpace(rejectedFragment) OrElse
            String.IsNullOrWhiteSpace(columnName) OrElse
            String.IsNullOrWhiteSpace(replacementAlias) Then Return sql
        ' The qualifier may have several dot-separated parts; the last token after a dot is taken
        ' as the column.
        Dim fragmentMatch = Regex.Match(rejectedFragment,
                                        "^\s*(?<qualifier>(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)(?:\s*\.\s*(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*))*)\s*\.\s*(?<column>\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)\s*$",
                                        RegexOptions.IgnoreCase)
        If Not fragmentMatch.Success Then Return sql
        ' Delimiters are stripped from the qualifier before it is escaped into the search pattern.
        Dim rejectedQualifier = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(fragmentMatch.Groups("qualifier").Value)
        Dim rejectedColumn = fragmentMatch.Groups("column").Value.Trim()
        If String.IsNullOrWhiteSpace(rejectedQualifier) OrElse
            String.IsNullOrWhiteSpace(rejectedColumn) Then Return sql
        Dim columnPattern = String.Format(
            "(?is)\b{0}\s*\.\s*(?<column>{1})\b",
            Regex.Escape(rejectedQualifier),
            Regex.Escape(rejectedColumn))
        ' Example: the fragment "x.Total" with alias "o" turns "x . Total" into "o.Total"; the
        ' column keeps the spelling found in the SQL.
        Return Regex.Replace(
            sql,
            columnPattern,
            Function(columnMatch) String.Format("{0}.{1}", replacementAlias, columnMatch.Groups("column").Value),
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Words that can follow a table name without being an alias; blank text is not treated as a
    ''' keyword.
    ''' </summary>
    Private Shared Function IsSqlAliasKeyword(value As String) As Boolean
        Dim text = ("" & value).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return {"INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "WHERE",
                "GROUP", "ORDER", "ON", "WITH", "UNION", "HAVING"}.
            Contains(text, StringComparer.OrdinalIgnoreCase)
    End Function
End Class
