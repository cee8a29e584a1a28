' Decides on each planner turn whether the user is answering a pending query clarification. If so,
' it rewrites the intent payload in place so the stored query action resumes; if the turn has
' clearly moved on, it clears the pending clarification. Normalize is the entry point. It combines
' three signals: explicit reply flags on the payload, a task-continuation check against the
' conversation state, and a text match between the prior assistant message and the pending
' question. Host callbacks supply state-action normalization, the pending unbounded SQL lookup,
' clearing, and summary fallback, and each private wrapper still works when its callback is
' missing.
Imports System.Text.RegularExpressions

''' <summary>
''' Any property may be left Nothing, and the matching wrapper in the service then uses a local
''' default or does nothing.
''' </summary>
Friend NotInheritable Class ReportBuilderPendingQueryClarificationRoutingCallbacks
    Friend Property NormalizeStateAction As Func(Of String, IntentAgentPayload, String)
    Friend Property ResolvePendingUnboundedRunSql As Func(Of ReportBuilderRequestContext, String)
    Friend Property ClearPendingQueryClarification As Action(Of ReportBuilderRequestContext)
    Friend Property NormalizeSummary As Func(Of String, String, String)
End Class

Friend NotInheritable Class ReportBuilderPendingQueryClarificationRoutingService
    Private ReadOnly _callbacks As ReportBuilderPendingQueryClarificationRoutingCallbacks

    Friend Sub New(callbacks As ReportBuilderPendingQueryClarificationRoutingCallbacks)
        ' A null argument becomes an empty callback set, so the wrappers only ever test individual
        ' properties and never the container.
        _callbacks = If(callbacks, New ReportBuilderPendingQueryClarificationRoutingCallbacks())
    End Sub

    Friend Sub Normalize(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        ' A non-blank pending unbounded run SQL makes this method do nothing, so that pending
        ' state is left to the unbounded routing instead.
        If context Is Nothing OrElse payload Is Nothing OrElse
                String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion) OrElse
                Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then Exit Sub

        Dim action = NormalizeStateAction(payload.stateAction, payload)
        ' Side questions leave the clarification in place, so it can still be resumed on a later
        ' turn.
        If String.Equals(action, "answer_side_question", StringComparison.OrdinalIgnoreCase) Then Exit Sub

        ' The second form needs both the pending_query_clarification target and the reply flag;
        ' either one alone does not count as a reply.
        Dim replyToPendingQuestion =
            String.Equals(action, "resume_pending", StringComparison.OrdinalIgnoreCase) OrElse
            (String.Equals((If(payload.pendingStateTarget, "")).Trim(), "pending_query_clarification", StringComparison.OrdinalIgnoreCase) _
             AndAlso payload.isReplyToPendingQuestion)
        Dim taskContinuation = IsPendingQueryClarificationTaskContinuation(context, payload, action)

        ' With none of the three signals, the clarification is cleared only for a standalone
        ' follow-up; otherwise it is kept for a later turn.
        If Not replyToPendingQuestion AndAlso Not taskContinuation AndAlso
                Not PriorAssistantMatchesPendingQueryClarification(context) Then
            If String.Equals((If(payload.followUpMode, "")).Trim(), "standalone", StringComparison.OrdinalIgnoreCase) Then
                ClearPendingQueryClarification(context)
            End If
            Exit Sub
        End If

        ' Any memory, feedback or opened-report action that is not blank or "none", or a run of
        ' the current SQL or opened report, means the turn does other work. The clarification is
        ' then dropped even if the turn looked like a reply.
        If Not IsEmptyOrNone(payload.memoryAction) OrElse
                Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
                Not IsEmptyOrNone(payload.openedReportAction) OrElse
                String.Equals((If(payload.queryAction, "")).Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals((If(payload.queryAction, "")).Trim(), "run_opened_report", StringComparison.OrdinalIgnoreCase) Then
            ClearPendingQueryClarification(context)
            Exit Sub
        End If

        ' This is reached with no reply flag or continuation only when the prior assistant text
        ' matched. A standalone request that does not overlap the stored request still clears the
        ' state.
        If Not replyToPendingQuestion AndAlso Not taskContinuation _
                AndAlso String.Equals((If(payload.followUpMode, "")).Trim(), "standalone", StringComparison.OrdinalIgnoreCase) _
                AndAlso Not EffectiveRequestReferencesPendingQueryClarification(context, payload) Then
            ClearPendingQueryClarification(context)
            Exit Sub
        End If

        ' If none of these hold, for example a prior-message match with a follow-up mode other
        ' than uses_prior_request, the payload and state are left unchanged.
        If replyToPendingQuestion OrElse taskContinuation _
                OrElse String.Equals((If(payload.followUpMode, "")).Trim(), "uses_prior_request", StringComparison.OrdinalIgnoreCase) _
                OrElse EffectiveRequestReferencesPendingQueryClarification(context, payload) Then
            Dim resumedAction = If(context.PendingQueryClarificationAction, "").Trim()
            ' A blank or "none" stored action resumes as build_new.
            If String.IsNullOrWhiteSpace(resumedAction) OrElse String.Equals(resumedAction, "none", StringComparison.OrdinalIgnoreCase) Then
                resumedAction = "build_new"
            End If
            ' Schema lookup, preview and the clarification question are switched off so the
            ' planner runs the resumed query instead of asking again.
            payload.pendingStateTarget = "pending_query_clarification"
            payload.isReplyToPendingQuestion = True
            payload.requiresSchemaLookup = False
            payload.intent = "query"
            payload.queryAction = resumedAction
            payload.pendingUnboundedAction = "none"
            payload.previewRowCount = 0
            payload.clarificationQuestion = ""
            payload.effectiveUserRequest = BuildPendingQueryClarificationEffectiveRequest(context, payload.effectiveUserRequest)
            payload.summary = NormalizeSummary(payload.summary, "Resuming the pending ReportBuilder query after the user answered the planner clarification.")
            BridgitChatLogger.LogEvent(context.ChatId,
                                       "reportbuilder.pending_query_clarification_resumed",
                                       New With {context.PendingQueryClarificationQuestion, payload.queryAction, payload.effectiveUserRequest},
                                       context.ConnectionName,
                                       BridgitChatType.ReportBuilder.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Requires all of these: the conversation state's pending id is pending_query_clarification,
    ''' the action is not side question, switch or close, and the disposition is
    ''' clarification_response or pending_decision. It then also needs either continue_task or
    ''' uses_prior_request. A missing ConversationState reads as "" and returns False.
    ''' </summary>
    Private Function IsPendingQueryClarificationTaskContinuation(context As ReportBuilderRequestContext,
                                                               payload As IntentAgentPayload,
                                                               stateAction As String) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If Not String.Equals((If(context.ConversationState?.PendingStateId, "")).Trim(),
                             "pending_query_clarification",
                             StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If String.Equals((If(stateAction, "")).Trim(), "answer_side_question", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals((If(stateAction, "")).Trim(), "switch_task", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals((If(stateAction, "")).Trim(), "close_pending", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim disposition = (If(payload.latestTurnDisposition, "")).Trim()
        If Not String.Equals(disposition, "clarification_response", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(disposition, "pending_decision", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return String.Equals((If(stateAction, "")).Trim(), "continue_task", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals((If(payload.followUpMode, "")).Trim(), "uses_prior_request", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Both texts go through NormalizePendingClarificationText first, so the case-sensitive
    ''' Contains calls compare lowercase text. For example, a pending "Which year?" becomes "which
    ''' year", which is inside "sure which year" from "Sure — which year?".
    ''' </summary>
    Private Shared Function PriorAssistantMatchesPendingQueryClarification(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then Return False
        Dim pendingQuestion = NormalizePendingClarificationText(context.PendingQueryClarificationQuestion)
        Dim priorAssistant = NormalizePendingClarificationText(context.PriorAssistantMessage)
        If String.IsNullOrWhiteSpace(pendingQuestion) OrElse String.IsNullOrWhiteSpace(priorAssistant) Then
            Return False
        End If

        Return String.Equals(priorAssistant, pendingQuestion, StringComparison.OrdinalIgnoreCase) _
            OrElse priorAssistant.Contains(pendingQuestion) _
            OrElse pendingQuestion.Contains(priorAssistant)
    End Function

    ''' <summary>
    ''' A substring match in either direction returns True first. Otherwise at least two distinct
    ''' tokens of four or more characters must be shared. For example, "sales by region 2023" has
    ''' the tokens sales, region and 2023, and "region sales for march" shares two of them, so the
    ''' result is True.
    ''' </summary>
    Private Shared Function EffectiveRequestReferencesPendingQueryClarification(context As ReportBuilderRequestContext,
                                                                               payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False

        Dim pendingRequest = NormalizePendingClarificationText(context.PendingQueryClarificationEffectiveRequest)
        Dim currentRequest = NormalizePendingClarificationText(payload.effectiveUserRequest)
        If String.IsNullOrWhiteSpace(pendingRequest) OrElse String.IsNullOrWhiteSpace(currentRequest) Then
            Return False
        End If

        If currentRequest.Contains(pendingRequest) OrElse pendingRequest.Contains(currentRequest) Then
            Return True
        End If

        Dim pendingTokens = Regex.Matches(pendingRequest, "\b[A-Za-z0-9_]{4,}\b") _
            .Cast(Of Match)() _
            .Select(Function(m) m.Value) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
        If pendingTokens.Count = 0 Then Return False

        Dim currentTokens = New HashSet(Of String)(
            Regex.Matches(currentRequest, "\b[A-Za-z0-9_]{4,}\b").Cast(Of Match)().Select(Function(m) m.Value),
            StringComparer.OrdinalIgnoreCase)

        ' The pending tokens are already distinct ignoring case, so a repeated word counts once
        ' toward the threshold of two.
        Return pendingTokens.Where(Function(token) currentTokens.Contains(token)).Count() >= 2
    End Function

    ''' <summary>
    ''' Keeps the model's request when it differs from the raw user message, which means it was
    ''' already rewritten. Otherwise it appends the answer to the stored request, so "monthly sales"
    ''' plus "2023" gives "monthly sales Clarification supplied by user: 2023".
    ''' </summary>
    Private Function BuildPendingQueryClarificationEffectiveRequest(context As ReportBuilderRequestContext,
                                                                   effectiveUserRequest As String) As String
        Dim currentRequest = (If(effectiveUserRequest, "")).Trim()
        Dim latestUserMessage = (If(If(context Is Nothing, Nothing, context.LatestUserMessage), "")).Trim()
        Dim pendingRequest = (If(If(context Is Nothing, Nothing, context.PendingQueryClarificationEffectiveRequest), "")).Trim()

        If Not String.IsNullOrWhiteSpace(currentRequest) _
            AndAlso Not String.Equals(currentRequest, latestUserMessage, StringComparison.OrdinalIgnoreCase) Then
            Return currentRequest
        End If

        If Not String.IsNullOrWhiteSpace(pendingRequest) AndAlso
           Not String.IsNullOrWhiteSpace(latestUserMessage) Then
            Return $"{pendingRequest} Clarification supplied by user: {latestUserMessage}"
        End If

        ' The fallback chain is current request, then stored request, then the latest message,
        ' under the default NormalizeSummary.
        Return NormalizeSummary(currentRequest, NormalizeSummary(pendingRequest, latestUserMessage))
    End Function

    ''' <summary>
    ''' Lowercases the text and turns each run of characters outside a-z, 0-9 and underscore into
    ''' one space, so "Which Year?" becomes "which year" and non-ASCII letters become spaces.
    ''' </summary>
    Private Shared Function NormalizePendingClarificationText(value As String) As String
        Dim normalized = (If(value, "")).Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""
        Return Regex.Replace(normalized, "[^a-z0-9_]+", " ").Trim()
    End Function

    ''' <summary>
    ''' Without a callback, the raw action is only trimmed; a Nothing result from the callback
    ''' becomes "".
    ''' </summary>
    Private Function NormalizeStateAction(value As String, payload As IntentAgentPayload) As String
        If _callbacks.NormalizeStateAction Is Nothing Then Return (If(value, "")).Trim()
        Return If(_callbacks.NormalizeStateAction.Invoke(value, payload), "").Trim()
    End Function

    Private Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedRunSql Is Nothing Then Return ""
        Return If(_callbacks.ResolvePendingUnboundedRunSql.Invoke(context), "").Trim()
    End Function

    Private Sub ClearPendingQueryClarification(context As ReportBuilderRequestContext)
        _callbacks.ClearPendingQueryClarification?.Invoke(context)
    End Sub

    ''' <summary>
    ''' The default returns the trimmed primary text, or the trimmed fallback when the primary is
    ''' blank.
    ''' </summary>
    Private Function NormalizeSummary(primary As String, fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            Dim value = (If(primary, "")).Trim()
            If String.IsNullOrWhiteSpace(value) Then value = (If(fallback, "")).Trim()
            Return value
        End If
        Return If(_callbacks.NormalizeSummary.Invoke(primary, fallback), "").Trim()
    End Function

    ''' <summary>
    ''' Treats Nothing, whitespace and "none" in any case alike, because the payload uses "none" to
    ''' mean no action.
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim normalized = (If(value, "")).Trim()
        Return String.IsNullOrWhiteSpace(normalized) OrElse
            String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
