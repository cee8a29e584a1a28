' Decides whether an intent-recovery pass should run after the Intent Agent's structured payload
' has been routed, and returns a trigger carrying a reason code and summary. EvaluateTrigger runs
' its checks in a fixed order and stops at the first match. A contradiction inside the payload's
' own fields is checked first, ahead of routing overrides and the feature flag. After that come
' early exits for an override, a disabled flag or an actionable schema route, then suppressed
' fallbacks and mismatches against the context's conversation frame. All private predicates share
' IsEmptyOrNone, so "none" counts as empty. NormalizeRecoveryAction and BuildRecoveryReasonCode
' turn a recovery decision into a bounded action and a composite code.
Option Compare Text

Friend NotInheritable Class ReportBuilderIntentRecoveryService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns at most one trigger, the first that matches. For example, a payload with
    ''' workflowPath "build_query" and queryAction "none" yields the contract-mismatch trigger even
    ''' when an override reason is supplied.
    ''' </summary>
    Friend Shared Function EvaluateTrigger(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload,
            resolvedIntent As String,
            routingOverrideReason As String,
            suppressedModelFallbackReasonCode As String,
            featureFlags As ReportBuilderFeatureFlags) As ReportBuilderIntentRecoveryTrigger
        ' The helpers below read context and payload members without null checks, so this guard
        ' covers them.
        If context Is Nothing OrElse payload Is Nothing Then Return NoTrigger()

        Dim structuredMismatch = DescribeStructuredContractMismatch(context, payload, resolvedIntent)
        If Not String.IsNullOrWhiteSpace(structuredMismatch) Then
            Return Trigger("intent_recovery_structured_contract_mismatch", structuredMismatch)
        End If
        ' Any non-blank override reason ends evaluation here. Every check after the contract check
        ' is skipped.
        If Not String.IsNullOrWhiteSpace(routingOverrideReason) Then Return NoTrigger()
        ' Missing flags are treated as enabled. Only an explicit False disables recovery.
        If featureFlags IsNot Nothing AndAlso Not featureFlags.EnableIntentRecovery Then Return NoTrigger()
        ' A schema route that has schema evidence and no other action counts as already
        ' actionable, so no recovery runs.
        If HasActionableSchemaRoute(payload, resolvedIntent) Then Return NoTrigger()

        If Not String.IsNullOrWhiteSpace(suppressedModelFallbackReasonCode) Then
            Return Trigger(
                "intent_recovery_model_fallback_suppressed",
                $"A local semantic fallback ({suppressedModelFallbackReasonCode.Trim()}) was suppressed by the model-first default; recover only if the structured model route is incomplete, contradictory, or unsafe to continue.")
        End If
        ' These mismatch checks are mutually prioritised. Only the earliest one that holds is
        ' reported, even if later ones also hold.
        If HasPendingClarificationResumeMismatch(context, payload, resolvedIntent) Then
            Return Trigger("intent_recovery_pending_clarification_mismatch", "A pending query clarification exists, but the normalized route did not resume the pending query task.")
        End If
        If HasSchemaLookupMismatch(context, payload, resolvedIntent) Then
            Return Trigger("intent_recovery_schema_lookup_mismatch", "The route retained schema-lookup evidence but would not enter the schema-grounded path.")
        End If
        If HasActiveTaskFeedbackMismatch(context, payload) Then
            Return Trigger("intent_recovery_active_task_feedback", "The latest turn is classified as feedback only while a durable ReportBuilder task frame remains active.")
        End If
        If HasLowConfidenceActiveTaskMismatch(context, payload) Then
            Return Trigger("intent_recovery_low_confidence_active_task", "The Intent Agent reported low state confidence while a durable ReportBuilder task frame remains active.")
        End If
        If HasVoiceHandoffNoActionMismatch(context, payload) Then
            Return Trigger("intent_recovery_voice_handoff_no_action", "A Talk to Bridgit handoff reached the chat workflow without an actionable route while durable task state is active.")
        End If

        Return NoTrigger()
    End Function

    ''' <summary>
    ''' Collects every contradiction, not just the first. An empty result means the fields are
    ''' consistent. Null payload fields become "" and are trimmed before comparison.
    ''' </summary>
    Private Shared Function DescribeStructuredContractMismatch(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload,
            resolvedIntent As String) As String
        Dim issues As New List(Of String)()
        Dim workflowPath = If(payload?.workflowPath, "").Trim()
        Dim queryAction = If(payload?.queryAction, "").Trim()
        Dim openedReportAction = If(payload?.openedReportAction, "").Trim()
        Dim savedExampleMode = If(payload?.savedExampleMode, "").Trim()
        Dim stateAction = If(payload?.stateAction, "").Trim()
        Dim blockingReason = If(payload?.blockingReason, "").Trim()

        ' A blank workflowPath is a contract failure on its own, so any payload without it
        ' triggers recovery.
        If String.IsNullOrWhiteSpace(workflowPath) Then
            issues.Add("workflowPath is missing")
        End If

        ' A queryAction of blank or "none" means no action. Any other value requires
        ' resolvedIntent "query".
        If Not IsEmptyOrNone(queryAction) Then
            If Not String.Equals(If(resolvedIntent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) Then
                issues.Add("an executable queryAction conflicts with a non-query intent")
            End If
        End If

        If String.Equals(queryAction, "modify_current", StringComparison.OrdinalIgnoreCase) Then
            If String.IsNullOrWhiteSpace(context?.CurrentOpenedReportSql) Then
                issues.Add("queryAction=modify_current was selected even though no current opened-report SQL is available")
            End If
        End If

        If String.Equals(workflowPath, "schema_lookup", StringComparison.OrdinalIgnoreCase) Then
            If Not IsEmptyOrNone(queryAction) OrElse Not IsEmptyOrNone(openedReportAction) Then
                issues.Add("workflowPath=schema_lookup conflicts with a query or opened-report action")
            End If
        End If

        ' A blocking reason is allowed only with the blocked or clarify paths. For example,
        ' blockingReason "x" with workflowPath "build_query" adds "blockingReason=x conflicts with
        ' actionable workflowPath=build_query".
        If Not IsEmptyOrNone(blockingReason) AndAlso
           Not String.Equals(workflowPath, "blocked", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(workflowPath, "clarify", StringComparison.OrdinalIgnoreCase) Then
            issues.Add($"blockingReason={blockingReason} conflicts with actionable workflowPath={workflowPath}")
        End If

        If String.Equals(workflowPath, "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(queryAction, "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) Then
            issues.Add("workflowPath=retrieve_saved_example requires queryAction=retrieve_saved_example")
        End If

        If String.Equals(queryAction, "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) AndAlso IsEmptyOrNone(savedExampleMode) Then
            issues.Add("queryAction=retrieve_saved_example requires a structured savedExampleMode")
        End If

        ' The retrieve mode needs a well-formed knowledge reference such as
        ' "knowledge:example_report:42". A blank or malformed reference adds an issue.
        If String.Equals(queryAction, "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(savedExampleMode, "retrieve", StringComparison.OrdinalIgnoreCase) AndAlso
           Not IsSavedExampleKnowledgeReference(payload.savedExamplePrimaryReference) Then
            issues.Add("savedExampleMode=retrieve requires exactly one valid savedExamplePrimaryReference from the supplied knowledge candidate manifest")
        End If

        ' build_query accepts only build_new or modify_current. Blank and "none" both fail.
        If String.Equals(workflowPath, "build_query", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(queryAction, "build_new", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(queryAction, "modify_current", StringComparison.OrdinalIgnoreCase) Then
            issues.Add("workflowPath=build_query requires a build or current-query revision action")
        End If

        ' All of these must hold: the turn is repair feedback, current SQL exists, the correction
        ' targets current_sql, and stateAction resumes or continues the task.
        Dim repairContinuesPendingSql = context.IsRepairFeedback AndAlso
                                        Not String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) AndAlso
                                        (String.Equals(If(payload.userCorrectionTarget, "").Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) AndAlso
                                        (String.Equals(stateAction, "resume_pending", StringComparison.OrdinalIgnoreCase) OrElse
                                         String.Equals(stateAction, "continue_task", StringComparison.OrdinalIgnoreCase)))
        ' This fails when the action is not modify_current or when the intent is not query.
        If repairContinuesPendingSql AndAlso
           (Not String.Equals(queryAction, "modify_current", StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(If(resolvedIntent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase)) Then
            issues.Add("repair feedback targets current SQL and resumes the pending task, but no current-SQL modification action was selected")
        End If

        ' Flags a lookup marked as answer-side that still carries an executable query action.
        If payload.requiresSchemaLookup AndAlso
           String.Equals(If(resolvedIntent, "").Trim(), "answer", StringComparison.OrdinalIgnoreCase) AndAlso
           Not IsEmptyOrNone(queryAction) Then
            issues.Add("an answer-side schema lookup conflicts with executable query routing")
        End If

        ' The issues are joined with "; " inside a fixed preamble and closing instruction, which
        ' become the trigger summary.
        If issues.Count = 0 Then Return ""
        Return "The Intent Agent returned contradictory structured workflow fields. " &
               String.Join("; ", issues) &
               ". Determine the intended workflow from the complete conversation and application state."
    End Function

    ''' <summary>
    ''' Restricts the recovery action to four known values. Anything else, including null, maps to
    ''' continue_original. For example, " Ask_Clarification " becomes "ask_clarification".
    ''' </summary>
    Friend Shared Function NormalizeRecoveryAction(value As String) As String
        Dim normalized = If(value, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "continue_original", "use_recovered_intent", "ask_clarification", "answer_only"
                Return normalized
            Case Else
                Return "continue_original"
        End Select
    End Function

    ''' <summary>
    ''' Appends the normalised action to the trigger's reason. For example, reason
    ''' "intent_recovery_schema_lookup_mismatch" with action "bogus" gives
    ''' "intent_recovery_schema_lookup_mismatch_continue_original". With no trigger or a blank
    ''' reason, the trimmed fallback is returned, or "" if the fallback is null.
    ''' </summary>
    Friend Shared Function BuildRecoveryReasonCode(
            trigger As ReportBuilderIntentRecoveryTrigger,
            recoveryAction As String,
            fallback As String) As String
        Dim triggerReason = If(trigger?.ReasonCode, "").Trim()
        Dim normalizedAction = NormalizeRecoveryAction(recoveryAction)
        If Not String.IsNullOrWhiteSpace(triggerReason) Then
            Return $"{triggerReason}_{normalizedAction}"
        End If
        Return If(fallback, "").Trim()
    End Function

    ''' <summary>
    ''' Applies only while a clarification question is pending. Any of four fields can signal a
    ''' resume. It is a mismatch when the pending target is not the clarification and the route is
    ''' either not a query or has no query action.
    ''' </summary>
    Private Shared Function HasPendingClarificationResumeMismatch(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload,
            resolvedIntent As String) As Boolean
        If String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion) Then Return False

        Dim latestTurnDisposition = If(payload.latestTurnDisposition, "").Trim()
        Dim stateAction = If(payload.stateAction, "").Trim()
        Dim resumesPendingClarification =
            String.Equals(latestTurnDisposition, "clarification_response", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(stateAction, "continue_task", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(stateAction, "resume_pending", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(If(payload.followUpMode, "").Trim(), "uses_prior_request", StringComparison.OrdinalIgnoreCase)
        If Not resumesPendingClarification Then Return False

        Return Not String.Equals(If(payload.pendingStateTarget, "").Trim(), "pending_query_clarification", StringComparison.OrdinalIgnoreCase) AndAlso
               (Not String.Equals(resolvedIntent, "query", StringComparison.OrdinalIgnoreCase) OrElse IsEmptyOrNone(payload.queryAction))
    End Function

    ''' <summary>
    ''' The payload asks for a schema lookup, but the intent is neither schema nor query, yet there
    ''' is schema evidence. That evidence is a complete prior result set, a correction aimed at a
    ''' schema object, or a pending target of prior results.
    ''' </summary>
    Private Shared Function HasSchemaLookupMismatch(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload,
            resolvedIntent As String) As Boolean
        If Not payload.requiresSchemaLookup Then Return False
        If String.Equals(resolvedIntent, "schema", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(resolvedIntent, "query", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return HasCompleteLastSchemaResultSet(context) OrElse
               String.Equals(If(payload.userCorrectionTarget, "").Trim(), "schema_object", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(If(payload.pendingStateTarget, "").Trim(), "prior_schema_results", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Triggers when the turn is classified as feedback only, no action field of any kind is set,
    ''' and there is prior conversation: either an assistant message or a last effective request.
    ''' </summary>
    Private Shared Function HasActiveTaskFeedbackMismatch(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload) As Boolean
        If Not HasActiveTaskFrame(context) Then Return False
        If Not String.Equals(If(payload.latestTurnDisposition, "").Trim(), "feedback_only", StringComparison.OrdinalIgnoreCase) Then Return False

        If Not IsEmptyOrNone(payload.queryAction) OrElse
           Not IsEmptyOrNone(payload.openedReportAction) OrElse
           Not IsEmptyOrNone(payload.pendingUnboundedAction) OrElse
           Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.rejectedQueryFeedbackAction) Then
            Return False
        End If

        Return Not String.IsNullOrWhiteSpace(context.PriorAssistantMessage) OrElse
               Not String.IsNullOrWhiteSpace(context.ConversationState?.LastEffectiveUserRequest)
    End Function

    Private Shared Function HasLowConfidenceActiveTaskMismatch(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload) As Boolean
        If Not HasActiveTaskFrame(context) Then Return False
        ' Only confidences from 1 to 45 inclusive count. Zero or negative values and anything
        ' above 45 skip this check, so 45 triggers and 46 does not.
        If payload.stateConfidence <= 0 OrElse payload.stateConfidence > 45 Then Return False

        Return IsEmptyOrNone(payload.queryAction) AndAlso
               IsEmptyOrNone(payload.openedReportAction) AndAlso
               IsEmptyOrNone(payload.pendingUnboundedAction) AndAlso
               IsEmptyOrNone(payload.memoryAction)
    End Function

    ''' <summary>
    ''' Rechecks the schema route using the payload's own intent rather than the resolved one. The
    ''' early exit in EvaluateTrigger used the resolved intent.
    ''' </summary>
    Private Shared Function HasVoiceHandoffNoActionMismatch(
            context As ReportBuilderRequestContext,
            payload As IntentAgentPayload) As Boolean
        If Not context.IsVoiceWorkflowHandoff Then Return False
        If Not HasActiveTaskFrame(context) Then Return False
        If HasActionableSchemaRoute(payload, If(payload?.intent, "")) Then Return False

        Return IsEmptyOrNone(payload.queryAction) AndAlso
               IsEmptyOrNone(payload.openedReportAction) AndAlso
               IsEmptyOrNone(payload.pendingUnboundedAction) AndAlso
               IsEmptyOrNone(payload.memoryAction) AndAlso
               IsEmptyOrNone(payload.successfulQueryFeedbackAction) AndAlso
               IsEmptyOrNone(payload.rejectedQueryFeedbackAction)
    End Function

    ''' <summary>
    ''' A frame is active if any of its four fields is filled. An ActiveObjective of "none" does not
    ''' count.
    ''' </summary>
    Private Shared Function HasActiveTaskFrame(context As ReportBuilderRequestContext) As Boolean
        Dim frame = context?.ConversationState
        Return frame IsNot Nothing AndAlso (
                   Not IsEmptyOrNone(frame.ActiveObjective) OrElse
                   Not String.IsNullOrWhiteSpace(frame.TaskSummary) OrElse
                   Not String.IsNullOrWhiteSpace(frame.PendingStateId) OrElse
                   Not String.IsNullOrWhiteSpace(frame.LastEffectiveUserRequest))
    End Function

    ''' <summary>
    ''' All three must hold: the route is schema by resolved intent, payload intent or workflow
    ''' path; some schema evidence is present; and no query, report, memory or feedback action is
    ''' set.
    ''' </summary>
    Private Shared Function HasActionableSchemaRoute(payload As IntentAgentPayload, resolvedIntent As String) As Boolean
        If payload Is Nothing Then Return False
        Dim schemaRoute =
            String.Equals(If(resolvedIntent, "").Trim(), "schema", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(If(payload.intent, "").Trim(), "schema", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(If(payload.workflowPath, "").Trim(), "schema_lookup", StringComparison.OrdinalIgnoreCase)
        If Not schemaRoute Then Return False

        Dim routeHasSchemaPayload =
            payload.requiresSchemaLookup OrElse
            String.Equals(If(payload.pendingStateTarget, "").Trim(), "prior_schema_results", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(If(payload.userCorrectionTarget, "").Trim(), "schema_object", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(If(payload.latestTurnDisposition, "").Trim(), "schema_question", StringComparison.OrdinalIgnoreCase) OrElse
            HasAny(payload.evidenceFields) OrElse
            HasAny(payload.evidenceTables) OrElse
            HasAny(payload.evidenceOutputs)
        If Not routeHasSchemaPayload Then Return False

        Return IsEmptyOrNone(payload.queryAction) AndAlso
               IsEmptyOrNone(payload.openedReportAction) AndAlso
               IsEmptyOrNone(payload.pendingUnboundedAction) AndAlso
               IsEmptyOrNone(payload.memoryAction) AndAlso
               IsEmptyOrNone(payload.successfulQueryFeedbackAction) AndAlso
               IsEmptyOrNone(payload.rejectedQueryFeedbackAction)
    End Function

    ''' <summary>
    ''' Returns False for null and for collections whose entries are all blank.
    ''' </summary>
    Private Shared Function HasAny(values As IEnumerable(Of String)) As Boolean
        Return values IsNot Nothing AndAlso values.Any(Function(value) Not String.IsNullOrWhiteSpace(value))
    End Function

    ''' <summary>
    ''' A result set counts as complete only if it is flagged complete and has at least one column.
    ''' </summary>
    Private Shared Function HasCompleteLastSchemaResultSet(context As ReportBuilderRequestContext) As Boolean
        Dim resultSet = context?.WorkingContext?.LastSchemaResultSet
        Return resultSet IsNot Nothing AndAlso resultSet.IsComplete AndAlso resultSet.Columns IsNot Nothing AndAlso resultSet.Columns.Count > 0
    End Function

    ''' <summary>
    ''' "None" matches in any case and with surrounding spaces.
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim normalized = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(normalized) OrElse String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Keeps the text before the first "|" and splits it on ":", requiring exactly three parts.
    ''' "knowledge:successful_query:abc|x" passes. "knowledge:example_report:" fails because the id
    ''' is blank, and null fails because it yields a single part.
    ''' </summary>
    Private Shared Function IsSavedExampleKnowledgeReference(reference As String) As Boolean
        Dim segments = If(reference, "").Split("|"c)(0).Split(":"c)
        If segments.Length <> 3 OrElse Not String.Equals(segments(0).Trim(), "knowledge", StringComparison.OrdinalIgnoreCase) Then Return False
        Return (String.Equals(segments(1).Trim(), "example_report", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(segments(1).Trim(), "successful_query", StringComparison.OrdinalIgnoreCase)) AndAlso
               Not String.IsNullOrWhiteSpace(segments(2))
    End Function

    ''' <summary>
    ''' Builds an invoking trigger with both texts trimmed and nulls turned into "".
    ''' </summary>
    Private Shared Function Trigger(reasonCode As String, summary As String) As ReportBuilderIntentRecoveryTrigger
        Return New ReportBuilderIntentRecoveryTrigger With {
            .ShouldInvoke = True,
            .ReasonCode = If(reasonCode, "").Trim(),
            .Summary = If(summary, "").Trim()
        }
    End Function

    ''' <summary>
    ''' Uses the defaults: ShouldInvoke False and empty strings.
    ''' </summary>
    Private Shared Function NoTrigger() As ReportBuilderIntentRecoveryTrigger
        Return New ReportBuilderIntentRecoveryTrigger()
    End Function

End Class
