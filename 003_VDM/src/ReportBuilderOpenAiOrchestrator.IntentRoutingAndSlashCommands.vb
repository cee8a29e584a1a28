' Routing checks for Report Builder turns. These methods read the Intent Agent payload and the
' per-chat state kept in BuilderChatContextRegistry, and decide whether a turn runs the opened
' report, runs or previews the current SQL, retrieves saved examples, validates schema or only
' answers. State changes always follow the same order: TryGet the chat's BuilderChatContext,
' change its fields, then Upsert it back; a chat with no registered entry is left unchanged. A
' polished saved-example answer is also checked against the facts it was built from, and the
' deterministic fallback text is used when the numbered items disagree. Much of the other work is
' passed to helper types such as SavedExampleRendering, OpenedReportRuns, SlashCommandRouting,
' RequestFocus and SqlRevisionSafety.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    Private Shared Function BuildSavedExamplesFactsForPolishing(candidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String) As String
        Return SavedExampleRendering.BuildFactsForPolishing(candidates, searchText)
    End Function

    ''' <summary>
    ''' Lets the shared polisher rewrite the answer, then accepts the result only if the numbered
    ''' saved examples still agree with the facts. If they don't, the caller gets fallbackAnswer, so
    ''' a model-rewritten list can never change how many examples are shown. ConfigureAwait(False)
    ''' means the code after the await does not need the caller's synchronization context.
    ''' </summary>
    Private Async Function TryPolishSavedExamplesAnswerAsync(context As ReportBuilderRequestContext, purpose As String, factsText As String, fallbackAnswer As String, cancellationToken As CancellationToken) As Task(Of String)
        Dim polishedAnswer As String = Await TryPolishStructuredAnswerAsync(context, purpose, factsText, fallbackAnswer, cancellationToken) _
            .ConfigureAwait(False)
        ' The contract check alone decides between the polished and the fallback text; a polished
        ' answer that is null or blank also passes here.
        If IsPolishedSavedExamplesAnswerContractCompliant(factsText, polishedAnswer) Then Return polishedAnswer
        Return fallbackAnswer
    End Function

    ''' <summary>
    ''' Returns True to accept and False to reject. Only narrowed category/search facts with at
    ''' least one numbered candidate are checked. Example: facts list "1. ", "2. ", "3. ". An answer
    ''' headed "**Matching examples (3 of 10)**" with three numbered items passes. The same answer
    ''' headed "(2)", or showing only two items, is rejected.
    ''' </summary>
    Private Shared Function IsPolishedSavedExamplesAnswerContractCompliant(factsText As String, polishedAnswer As String) As Boolean
        ' With no facts or no answer there is nothing to compare against, so the text is accepted
        ' as it is.
        If String.IsNullOrWhiteSpace(factsText) OrElse String.IsNullOrWhiteSpace(polishedAnswer) Then Return True
        ' Other output modes, such as full listings, are not count-checked at all.
        If factsText.IndexOf("Output mode: narrowed category/search results", StringComparison.OrdinalIgnoreCase) < 0 Then Return True
        Dim candidateCount As Integer = CountAuthoritativeSavedExampleCandidates(factsText)
        ' Zero candidates means neither marker was found or nothing was numbered, so no count can
        ' be enforced.
        If candidateCount <= 0 Then Return True
        ' A heading that states a different number fails even if the list itself has the right
        ' length.
        If HasMismatchedSavedExampleDisplayCount(polishedAnswer, candidateCount) Then Return False
        Return CountDisplayedNarrowedSavedExamples(polishedAnswer) = candidateCount
    End Function

    ''' <summary>
    ''' Counts numbered candidates in the facts text. The "Authoritative matched candidate
    ''' examples." marker is searched first and the "may be numbered" marker is the fallback. If
    ''' neither is present the result is 0, which the caller treats as nothing to enforce.
    ''' </summary>
    Private Shared Function CountAuthoritativeSavedExampleCandidates(factsText As String) As Integer
        Dim candidateStart As Integer = factsText.IndexOf("Authoritative matched candidate examples.", StringComparison.OrdinalIgnoreCase)
        If candidateStart < 0 Then
            candidateStart = factsText.IndexOf("Candidate examples that may be numbered in the final answer.", StringComparison.OrdinalIgnoreCase)
        End If
        If candidateStart < 0 Then Return 0
        ' (?m) makes ^ match at every line start, and \s* allows indented items. Every line from
        ' the marker to the end of the text that starts with digits, a dot and whitespace is
        ' counted.
        Return Regex.Matches(factsText.Substring(candidateStart), "(?m)^\s*\d+\.\s+").Count
    End Function

    ''' <summary>
    ''' Scans three bold heading forms and captures the stated count in group 1. The first two forms
    ''' must start a line; the third may appear anywhere. In "(4 of 12)" only the 4 is compared.
    ''' Headings without a number do not match, so they never count as a mismatch.
    ''' </summary>
    Private Shared Function HasMismatchedSavedExampleDisplayCount(polishedAnswer As String, expectedCount As Integer) As Boolean
        For Each pattern As String In {"(?im)^\s*\*\*Saved examples (?:matching|using)[^\r\n]*\((\d+)\)\*\*", "(?im)^\s*\*\*Matching examples(?: shown)?\s*\((\d+)(?:\s+of\s+\d+)?\)\*\*", "(?i)\*\*(\d+)\s+matching examples\*\*"}
            For Each displayedMatch As Match In Regex.Matches(polishedAnswer, pattern)
                Dim displayedCount As Integer
                ' Any single heading that disagrees is enough to report a mismatch; headings whose
                ' count equals expectedCount are ignored.
                If Integer.TryParse(displayedMatch.Groups(1).Value, displayedCount) AndAlso displayedCount <> expectedCount Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Counts numbered items after the first "Matching examples" in the answer. Up to two leading
    ''' asterisks are allowed, so bold items like "**1. Name**" count. Without that phrase the
    ''' result is 0, which fails the equality check whenever candidates were expected.
    ''' </summary>
    Private Shared Function CountDisplayedNarrowedSavedExamples(polishedAnswer As String) As Integer
        Dim displayedStart As Integer = polishedAnswer.IndexOf("Matching examples", StringComparison.OrdinalIgnoreCase)
        If displayedStart < 0 Then Return 0
        Return Regex.Matches(polishedAnswer.Substring(displayedStart), "(?m)^\s*\*{0,2}\d+\.\s+").Count
    End Function

    Private Shared Function BuildSavedExamplesAnswerBootstrap() As String
        Return SavedExampleRendering.BuildAnswerBootstrap()
    End Function

    Private Shared Function BuildAmbiguousSavedExampleQueryAnswer(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As String
        Return SavedExampleRendering.BuildAmbiguousAnswer(candidates)
    End Function

    Private Shared Function BuildSavedExampleQueryReviewExplanation(candidate As SavedExampleQueryCandidate) As String
        Return SavedExampleRendering.BuildReviewExplanation(candidate)
    End Function

    ''' <summary>
    ''' Surrounds both strings with spaces and escapes the phrase, so it matches only as a whole
    ''' space-delimited phrase, ignoring case. Example: " run report now " contains " report ", but
    ''' "reports" or "report," does not match "report". Blank text or a blank phrase returns False.
    ''' </summary>
    Private Shared Function ContainsNormalizedPhrase(text As String, phrase As String) As Boolean
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(phrase) Then Return False
        Return Regex.IsMatch($" {text} ", $" {Regex.Escape(phrase)} ", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function TryBuildOpenedReportRunResponse(context As ReportBuilderRequestContext, responseId As String, Optional suppliedRunSql As String = "") As ChatResponse
        Return OpenedReportRuns.TryBuildResponse(context, responseId, suppliedRunSql)
    End Function

    Private Shared Function QueueOpenedReportRun(chatId As String, sqlToApplyBeforeRun As String) As Boolean
        Return OpenedReportRuns.QueueRun(chatId, sqlToApplyBeforeRun)
    End Function

    ''' <summary>
    ''' Returns the pending unbounded SQL waiting for approval, trimmed. It returns "" when there is
    ''' no request, no chat id or no registry entry, and the sibling resolvers follow the same rule.
    ''' </summary>
    Private Shared Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return ""
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return ""
        Return If(builderContext.PendingUnboundedSql, "").Trim()
    End Function

    Private Shared Function ResolvePendingUnboundedQueryAction(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return ""
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return ""
        Return If(builderContext.PendingUnboundedQueryAction, "").Trim()
    End Function

    ''' <summary>
    ''' The ByRef output is reset first so a failed lookup never leaves an earlier value behind.
    ''' When the entry exists but has no rejected SQL, the method returns False but builderContext
    ''' still holds that entry.
    ''' </summary>
    Private Shared Function TryGetPendingRejectedSqlCorrectionContext(context As ReportBuilderRequestContext, ByRef builderContext As BuilderChatContext) As Boolean
        builderContext = Nothing
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return False
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return False
        Return Not String.IsNullOrWhiteSpace(builderContext.PendingCorrectionRejectedSql)
    End Function

    ''' <summary>
    ''' Gathers candidate SQL in priority order: the request's own last applied SQL, the registry
    ''' copy's last applied SQL, then the registry's last generated SQL. It returns the first
    ''' candidate that LooksLikeReadOnlySql accepts. Blank entries stay in the list and are left to
    ''' that check. If none passes, the result is Nothing rather than "".
    ''' </summary>
    Private Shared Function ResolveLastAppliedConversationSql(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""

        Dim candidates As New List(Of String)()
        If context.WorkingContext IsNot Nothing AndAlso context.WorkingContext.CurrentSqlState IsNot Nothing Then
            candidates.Add(If(context.WorkingContext.CurrentSqlState.LastAppliedSql, "").Trim())
        End If

        If Not String.IsNullOrWhiteSpace(context.ChatId) Then
            Dim builderContext As BuilderChatContext = Nothing
            If BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) AndAlso builderContext IsNot Nothing Then
                If builderContext.WorkingContext IsNot Nothing AndAlso builderContext.WorkingContext.CurrentSqlState IsNot Nothing Then
                    candidates.Add(If(builderContext.WorkingContext.CurrentSqlState.LastAppliedSql, "").Trim())
                End If
                candidates.Add(If(builderContext.LastGeneratedSql, "").Trim())
            End If
        End If

        Return candidates.FirstOrDefault(Function(candidate) LooksLikeReadOnlySql(candidate))
    End Function

    Private Shared Function ResolvePendingUnboundedUserRequest(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return ""
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return ""
        Return If(builderContext.PendingUnboundedUserRequest, "").Trim()
    End Function

    ''' <summary>
    ''' An approved unbounded query is reused only while it still describes the current query. That
    ''' holds when no report SQL is open, or when its normalized signature matches the opened report
    ''' SQL or the existing conversation SQL. Otherwise it returns "", so an approval given for one
    ''' query does not carry over to a different one.
    ''' </summary>
    Private Shared Function ResolveApprovedUnboundedSql(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return ""
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return ""
        Dim approvedSql As String = If(builderContext.LastApprovedUnboundedSql, "").Trim()
        If String.IsNullOrWhiteSpace(approvedSql) Then Return ""
        ' With no opened report SQL there is nothing to compare, so the approval is returned as it
        ' stands.
        If String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then Return approvedSql
        If String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(context.CurrentOpenedReportSql), ConnectionKnowledgeStore.NormalizeExampleSqlSignature(approvedSql), StringComparison.OrdinalIgnoreCase) Then Return approvedSql
        If String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(ResolveExistingConversationSql(context)), ConnectionKnowledgeStore.NormalizeExampleSqlSignature(approvedSql), StringComparison.OrdinalIgnoreCase) Then Return approvedSql
        Return ""
    End Function

    ''' <summary>
    ''' Overload for callers that have only a chat id. It passes Nothing as the request context and
    ''' a fixed reason code to the lifecycle service, then Upserts so the cleared state is stored in
    ''' the registry.
    ''' </summary>
    Private Shared Sub ClearPendingUnboundedRunSql(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then Return
        ReportBuilderStateLifecycleService.ClearPendingUnboundedSql(Nothing, context, "clear_chat_pending_unbounded_sql")
        BuilderChatContextRegistry.Upsert(context)
    End Sub

    ''' <summary>
    ''' Request-aware overload. It passes the caller's reason code and request context on to the
    ''' lifecycle service before writing the entry back.
    ''' </summary>
    Private Shared Sub ClearPendingUnboundedRunSql(context As ReportBuilderRequestContext, reasonCode As String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return
        ReportBuilderStateLifecycleService.ClearPendingUnboundedSql(context, builderContext, reasonCode)
        BuilderChatContextRegistry.Upsert(builderContext)
    End Sub

    ''' <summary>
    ''' Copies this turn's resolved routing fields into the chat entry, trimmed and with null stored
    ''' as "", so they are kept for later turns. A chat with no registry entry is skipped without
    ''' error.
    ''' </summary>
    Private Shared Sub PersistIntentRouting(context As ReportBuilderRequestContext)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return
        builderContext.LastQueryAction = If(context.QueryAction, "").Trim()
        builderContext.LastPendingUnboundedAction = If(context.PendingUnboundedAction, "").Trim()
        builderContext.LastCurrentSqlEditKind = If(context.CurrentSqlEditKind, "").Trim()
        builderContext.LastEffectiveUserRequest = If(context.EffectiveUserRequest, "").Trim()
        BuilderChatContextRegistry.Upsert(builderContext)
    End Sub

    Private Shared Sub PersistConversationTaskFrame(context As ReportBuilderRequestContext, payload As IntentAgentPayload, resolvedIntent As String, reasonCode As String)
        ConversationTaskFrames.Persist(context, payload, resolvedIntent, reasonCode)
    End Sub

    Private Shared Sub RestoreIntentRouting(context As ReportBuilderRequestContext, builderContext As BuilderChatContext)
        ConversationTaskFrames.RestoreIntentRouting(context, builderContext)
    End Sub

    ''' <summary>
    ''' Decides whether the payload means running the opened report as saved. A preview-sample
    ''' request is excluded first. Example: openedReportAction "run" with queryAction "none" returns
    ''' True. queryAction "run_current_sql" with pendingUnboundedAction "preview_sample" returns
    ''' False at the first check.
    ''' </summary>
    Private Shared Function IsOpenedReportRunIntent(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If IsCurrentSqlPreviewSampleIntent(payload) Then Return False
        ' For a report that is not an advanced query, a run_full approval whose pending SQL came
        ' from building, modifying or retrieving a query is an approval of that new SQL, not a run
        ' of the opened report.
        If String.Equals(If(payload.pendingUnboundedAction, "").Trim(), "run_full", StringComparison.OrdinalIgnoreCase) _
           AndAlso Not context.OpenedReportUsesAdvancedQuery Then
            Dim pendingQueryAction As String = ResolvePendingUnboundedQueryAction(context)
            If String.Equals(pendingQueryAction, "build_new", StringComparison.OrdinalIgnoreCase) _
               OrElse String.Equals(pendingQueryAction, "modify_current", StringComparison.OrdinalIgnoreCase) _
               OrElse String.Equals(pendingQueryAction, "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        End If
        Dim openedReportAction As String = If(payload.openedReportAction, "").Trim().ToLowerInvariant()
        Dim queryAction As String = If(payload.queryAction, "").Trim()
        ' A plain "run" counts only when no competing query action, or run_opened_report itself,
        ' comes with it.
        If String.Equals(openedReportAction, "run", StringComparison.OrdinalIgnoreCase) AndAlso (IsEmptyOrNone(queryAction) OrElse String.Equals(queryAction, "run_opened_report", StringComparison.OrdinalIgnoreCase)) Then Return True
        ' Running the current SQL counts only when there is no unbounded decision pending or the
        ' user approved run_full.
        If String.Equals(queryAction, "run_current_sql", StringComparison.OrdinalIgnoreCase) _
           AndAlso (IsEmptyOrNone(payload.pendingUnboundedAction) OrElse String.Equals(If(payload.pendingUnboundedAction, "").Trim(), "run_full", StringComparison.OrdinalIgnoreCase)) Then Return True
        Return String.Equals(queryAction, "run_opened_report", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A preview is run_current_sql marked preview_sample in either the pending-unbounded field or
    ''' the safety-decision field; either field is enough.
    ''' </summary>
    Private Shared Function IsCurrentSqlPreviewSampleIntent(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        If Not String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return String.Equals(If(payload.pendingUnboundedAction, "").Trim(), "preview_sample", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(If(payload.safetyDecisionIntent, "").Trim(), "preview_sample", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsRetrieveSavedExampleQueryIntent(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        Return String.Equals(If(payload.queryAction, "").Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Schema validation counts only when no query action accompanies it, so a validate-plus-edit
    ''' payload is routed elsewhere.
    ''' </summary>
    Private Shared Function IsOpenedReportSchemaValidationIntent(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        If Not String.Equals(If(payload.openedReportAction, "").Trim(), "validate_schema", StringComparison.OrdinalIgnoreCase) Then Return False
        Return IsEmptyOrNone(payload.queryAction)
    End Function

    Private Shared Function IsRunCurrentSqlIntent(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        Return String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Decides whether a modify_current or build_new revision should run right after it is applied.
    ''' That needs openedReportAction "run". When unbounded SQL is still awaiting approval, only an
    ''' explicit run_full lets the run go ahead.
    ''' </summary>
    Private Shared Function ShouldRunCurrentSqlRevisionAfterApply(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        Dim queryAction As String = If(payload.queryAction, "").Trim()
        If Not String.Equals(queryAction, "modify_current", StringComparison.OrdinalIgnoreCase) _
           AndAlso Not String.Equals(queryAction, "build_new", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not String.Equals(If(payload.openedReportAction, "").Trim(), "run", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) _
           AndAlso Not String.Equals(If(payload.pendingUnboundedAction, "").Trim(), "run_full", StringComparison.OrdinalIgnoreCase) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Records the run-after-apply request on both the request context and the registry entry,
    ''' stamped with the chat's LatestUserRequestRevision at the time it is marked, and logs the
    ''' event. If the chat has no registry entry, nothing is set, including the request's
    ''' OpenedReportRunRequested.
    ''' </summary>
    Private Shared Sub MarkPendingCurrentSqlRevisionRunAfterApply(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return
        context.OpenedReportRunRequested = True
        builderContext.PendingCurrentSqlRevisionRunRequested = True
        builderContext.PendingCurrentSqlRevisionRunRequestRevision = builderContext.LatestUserRequestRevision
        BuilderChatContextRegistry.Upsert(builderContext)
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.current_sql_revision_run_after_apply_requested", New With {
            .queryAction = If(context.QueryAction, "").Trim(),
            .intentOpenedReportAction = If(payload?.openedReportAction, "").Trim(),
            .latestUserRequestRevision = builderContext.LatestUserRequestRevision,
            .effectiveRequest = BuildEffectiveTaskRequest(context)
        }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Covers the advanced-query case that IsOpenedReportRunIntent leaves out. It needs a run_full
    ''' approval, a pending action that was a run of the current SQL or the opened report, an
    ''' advanced-query report in "normal-run" mode, and stored pending SQL. Every condition must
    ''' hold.
    ''' </summary>
    Private Shared Function IsPendingUnboundedRunIntent(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If Not String.Equals(If(payload.pendingUnboundedAction, "").Trim(), "run_full", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim pendingQueryAction As String = ResolvePendingUnboundedQueryAction(context)
        If Not String.Equals(pendingQueryAction, "run_current_sql", StringComparison.OrdinalIgnoreCase) _
           AndAlso Not String.Equals(pendingQueryAction, "run_opened_report", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return context.OpenedReportUsesAdvancedQuery _
               AndAlso String.Equals(context.OpenedReportRunMode, "normal-run", StringComparison.OrdinalIgnoreCase) _
               AndAlso Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context))
    End Function

    ''' <summary>
    ''' Detects a payload that ignored pending unbounded SQL. Unbounded SQL must be pending, and the
    ''' payload must have no pending decision and no opened-report, query, memory or feedback
    ''' action. It must also be a plain "answer" that asks a clarification question. Only then does
    ''' the routing need repair.
    ''' </summary>
    Private Shared Function ShouldRepairPendingUnboundedRouting(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then Return False
        Dim pendingUnboundedAction As String = If(payload.pendingUnboundedAction, "").Trim()
        If Not String.IsNullOrWhiteSpace(pendingUnboundedAction) AndAlso Not String.Equals(pendingUnboundedAction, "none", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not IsEmptyOrNone(payload.openedReportAction) OrElse Not IsEmptyOrNone(payload.queryAction) OrElse Not IsEmptyOrNone(payload.memoryAction) OrElse Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) Then Return False
        If Not String.Equals(If(payload.intent, "").Trim(), "answer", StringComparison.OrdinalIgnoreCase) Then Return False
        Return Not String.IsNullOrWhiteSpace(payload.clarificationQuestion)
    End Function

    ''' <summary>
    ''' Successful-query feedback is used only when the turn is a promotion_response and no query,
    ''' opened-report, pending-unbounded or memory action competes with it. Otherwise it returns "",
    ''' so the feedback is ignored for this turn. The value returned is lowercased.
    ''' </summary>
    Private Shared Function ResolveSuccessfulQueryFeedbackActionForHandling(payload As IntentAgentPayload) As String
        If payload Is Nothing Then Return ""

        Dim feedbackAction As String = If(payload.successfulQueryFeedbackAction, "").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(feedbackAction) OrElse String.Equals(feedbackAction, "none", StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If

        If Not String.Equals(If(payload.latestTurnDisposition, "").Trim(), "promotion_response", StringComparison.OrdinalIgnoreCase) _
           OrElse Not IsEmptyOrNone(payload.queryAction) _
           OrElse Not IsEmptyOrNone(payload.openedReportAction) _
           OrElse Not IsEmptyOrNone(payload.pendingUnboundedAction) _
           OrElse Not IsEmptyOrNone(payload.memoryAction) Then
            Return ""
        End If

        Return feedbackAction
    End Function

    ''' <summary>
    ''' Null, whitespace and "none" in any casing all count as empty.
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim cleaned As String = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(cleaned) OrElse String.Equals(cleaned, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Lets a failed Intent Agent call fall back to a plain answer, but only for voice handoffs
    ''' with a report or query that can be explained. An explain slash command always qualifies;
    ''' other slash commands never do. Example: "Explain this report's totals" returns True, while
    ''' "Explain yourself" and "Why is this report slow" return False.
    ''' </summary>
    Friend Shared Function ShouldFallbackIntentFailureToAnswer(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse Not context.IsVoiceWorkflowHandoff Then Return False
        If context.SlashCommand IsNot Nothing AndAlso context.SlashCommand.IsSlashCommand AndAlso Not IsExplainSlashCommand(context) Then Return False
        If Not HasExplainableReportOrQueryContext(context) Then Return False

        Dim requestText As String = If(context.EffectiveUserRequest, "").Trim()
        ' The effective request is preferred, and the raw latest message is used only when it is
        ' blank.
        If String.IsNullOrWhiteSpace(requestText) Then requestText = If(context.LatestUserMessage, "").Trim()
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        If IsExplainSlashCommand(context) Then Return True
        If Not requestText.StartsWith("Explain ", StringComparison.OrdinalIgnoreCase) Then Return False
        ' These are plain substring tests, so "fields" and "SQL" inside longer words also match.
        Return requestText.IndexOf("report", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse requestText.IndexOf("query", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse requestText.IndexOf("sql", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse requestText.IndexOf("field", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function BuildIntentFailureAnswerFallbackPayload(context As ReportBuilderRequestContext) As IntentAgentPayload
        Dim requestText As String = NormalizeEffectiveUserRequest(context, If(context?.LatestUserMessage, ""))
        Dim state As ReportBuilderConversationTaskFrame = context?.ConversationState
        Return New IntentAgentPayload With {
            .intent = "answer",
            .summary = "Recovered from an Intent Agent failure for a voice explanatory current-report follow-up. Continue through the Answer Agent without changing SQL or running the report.",
            .openedReportAction = "none",
            .queryAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .rejectedQueryFeedbackAction = "none",
            .pendingStateTarget = "none",
            .requiresSchemaLookup = False,
            .userCorrectionTarget = "none",
            .savedExampleReferenceKind = "none",
            .currentSqlEditKind = "none",
            .safetyDecisionIntent = "none",
            .followUpMode = "uses_prior_request",
            .latestTurnDisposition = "answer_request",
            .latestTurnActionEvidence = If(context?.LatestUserMessage, "").Trim(),
            .effectiveUserRequest = requestText,
            .stateAction = "answer_side_question",
            .stateActiveObjective = If(state?.ActiveObjective, ""),
            .stateTaskSummary = If(state?.TaskSummary, ""),
            .stateConstraints = New List(Of String)(If(state?.Constraints, New List(Of String))),
            .stateUnresolvedAsks = New List(Of String),
            .stateConfidence = 70,
            .stateReason = "Intent Agent failure recovered for a voice explanatory report-context follow-up.",
            .savedExampleMode = "none",
            .savedExampleSourceKind = "all",
            .savedExampleSearchText = "",
            .clarificationQuestion = ""
        }
    End Function

    ''' <summary>
    ''' Maps the intent to one of three routes. Anything unrecognized, including null or blank,
    ''' becomes "answer". Example: " Query " becomes "query", and "sql" becomes "answer".
    ''' </summary>
    Private Shared Function NormalizeIntent(context As ReportBuilderRequestContext, intent As String) As String
        Dim normalized As String = If(intent, "").Trim().ToLowerInvariant()
        If String.Equals(normalized, "schema", StringComparison.OrdinalIgnoreCase) Then Return "schema"
        If String.Equals(normalized, "query", StringComparison.OrdinalIgnoreCase) Then Return "query"
        If String.Equals(normalized, "answer", StringComparison.OrdinalIgnoreCase) Then Return "answer"
        Return "answer"
    End Function

    Private Shared Function NormalizeSlashCommandRouting(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As String
        Return SlashCommandRouting.Normalize(context, payload)
    End Function

    Private Shared Function IsSlashRunCommandBlockedByPendingUnboundedSql(context As ReportBuilderRequestContext) As Boolean
        Return SlashCommandRouting.IsRunCommandBlockedByPendingUnboundedSql(context)
    End Function

    Private Shared Function IsSlashRunCommand(context As ReportBuilderRequestContext) As Boolean
        Return SlashCommandRouting.IsRunCommand(context)
    End Function

    Private Shared Function IsExplainSlashCommand(context As ReportBuilderRequestContext) As Boolean
        Return SlashCommandRouting.IsExplainCommand(context)
    End Function

    Private Shared Function HasExplainableReportOrQueryContext(context As ReportBuilderRequestContext) As Boolean
        Return RequestFocus.HasExplainableReportOrQueryContext(context)
    End Function

    Private Shared Function BuildExplainCurrentReportOrQueryContext(context As ReportBuilderRequestContext) As String
        Return RequestFocus.BuildExplainCurrentReportOrQueryContext(context)
    End Function

    ''' <summary>
    ''' For a run slash command, takes read-only SQL from the command argument first. Otherwise it
    ''' replaces the run token in the latest message with a space and tries again. It returns "" for
    ''' other commands, or when no read-only SQL is found.
    ''' </summary>
    Private Shared Function TryExtractDirectSqlForSlashRun(context As ReportBuilderRequestContext) As String
        If Not IsSlashRunCommand(context) Then Return ""

        Dim argumentSql As String = ExtractReadOnlySqlFromMessage(context.SlashCommand.ArgumentText)
        If Not String.IsNullOrWhiteSpace(argumentSql) Then Return argumentSql.Trim()

        Dim latestMessageSql As String = ExtractReadOnlySqlFromMessage(SlashRunCommandTokenPattern.Replace(If(context.LatestUserMessage, ""), " ").Trim())
        If Not String.IsNullOrWhiteSpace(latestMessageSql) Then Return latestMessageSql.Trim()

        Return ""
    End Function

    Private Shared Function SlashCommandArgumentRequestsExecutableSql(argumentText As String) As Boolean
        Return ReportBuilderSlashCommandRoutingService.ArgumentRequestsExecutableSql(argumentText)
    End Function

    Friend Shared Function NormalizeEffectiveUserRequest(context As ReportBuilderRequestContext, effectiveUserRequest As String) As String
        Return RequestFocus.NormalizeEffectiveUserRequest(context, effectiveUserRequest)
    End Function

    ''' <summary>
    ''' True exactly when a bare-schema retrieval plan can be built; the plan itself is thrown away.
    ''' </summary>
    Private Shared Function IsBareSchemaSlashCommand(context As ReportBuilderRequestContext) As Boolean
        Return RequestFocus.TryBuildBareSchemaSlashCommandRetrievalPlan(context) IsNot Nothing
    End Function

    Private Shared Function TryBuildBareSchemaSlashCommandRetrievalPlan(context As ReportBuilderRequestContext) As SchemaLookupRetrievalPlanPayload
        Return RequestFocus.TryBuildBareSchemaSlashCommandRetrievalPlan(context)
    End Function

    ''' <summary>
    ''' Decides whether the prompt for parameter values can be skipped. That is possible only for an
    ''' opened report with enabled parameters when no values were supplied. Every placeholder in the
    ''' SQL must be one of the report's enabled parameters. After that, the request's run state or
    ''' query action decides the result.
    ''' </summary>
    Private Shared Function ShouldBypassParameterizedValueRequest(context As ReportBuilderRequestContext, sql As String) As Boolean
        If context Is Nothing OrElse Not context.OpenedReportHasEnabledParameters Then Return False
        If If(context.SuppliedVdmParameterValues, New List(Of VdmParameterValuePayload)()).Count > 0 Then Return False
        Dim placeholders As List(Of String) = ExtractVdmParameterPlaceholders(sql)
        If placeholders.Count > 0 AndAlso Not ReportBuilderVdmParameterCoverage.CoversAllPlaceholders(placeholders, context.OpenedReportEnabledParameterNames) Then Return False
        ' When a run was requested, skipping is allowed if the SQL carries placeholders or has the
        ' same normalized signature as the opened report SQL.
        If context.OpenedReportRunRequested Then
            Return placeholders.Count > 0 OrElse String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sql), ConnectionKnowledgeStore.NormalizeExampleSqlSignature(context.CurrentOpenedReportSql), StringComparison.OrdinalIgnoreCase)
        End If
        If String.Equals(If(context.QueryAction, ""), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        ' Only modify_current gets the final check; any other action keeps the parameter request.
        If Not String.Equals(If(context.QueryAction, ""), "modify_current", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim currentPlaceholders As List(Of String) = ExtractVdmParameterPlaceholders(context.CurrentOpenedReportSql)
        ' The edit must keep exactly the opened report's placeholders. Example: current {A,B} and
        ' proposed {A,B} returns True; proposed {A} returns False; a current query with no
        ' placeholders returns False.
        If currentPlaceholders.Count = 0 OrElse placeholders.Count <> currentPlaceholders.Count Then Return False
        Return currentPlaceholders.All(Function(placeholder) placeholders.Contains(placeholder))
    End Function

    Private Shared Function ShouldBypassUnboundedQueryGuard(context As ReportBuilderRequestContext, sql As String) As Boolean
        Return SqlRevisionSafety.ShouldBypassUnboundedQueryGuard(context, sql)
    End Function

    ''' <summary>
    ''' True when the proposed SQL is only the current SQL with supplied parameter values filled in.
    ''' There are two ways to show this: it matches the active artifact already marked
    ''' parameters_resolved, or applying the supplied values to the current SQL reproduces its
    ''' signature.
    ''' </summary>
    Private Shared Function IsSuppliedParameterValueRevision(context As ReportBuilderRequestContext, sql As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(sql) _
           OrElse If(context.SuppliedVdmParameterValues, New List(Of VdmParameterValuePayload)()).Count = 0 Then Return False

        Dim lastArtifact As ReportBuilderActiveQueryArtifact = context.WorkingContext?.ActiveQueryArtifact
        If lastArtifact IsNot Nothing _
           AndAlso String.Equals(If(lastArtifact.LastDisposition, "").Trim(), "parameters_resolved", StringComparison.OrdinalIgnoreCase) _
           AndAlso Not String.IsNullOrWhiteSpace(lastArtifact.CurrentSql) _
           AndAlso String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(lastArtifact.CurrentSql), ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sql), StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim currentSql As String = ResolveCurrentSqlForModification(context)
        If String.IsNullOrWhiteSpace(currentSql) OrElse ExtractVdmParameterPlaceholders(currentSql).Count = 0 Then Return False

        Dim appliedSql As String = ApplySuppliedVdmParameterValues(context, currentSql)
        ' If applying the values left the SQL unchanged, no value was substituted, so this cannot
        ' be a parameter-value revision.
        If String.IsNullOrWhiteSpace(appliedSql) OrElse String.Equals(appliedSql, currentSql, StringComparison.Ordinal) Then Return False

        Return String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(appliedSql), ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sql), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsSameScopeProjectionRevisionOfApprovedUnboundedSql(approvedSql As String, proposedSql As String) As Boolean
        Return SqlRevisionSafety.IsSameScopeProjectionRevisionOfApprovedUnboundedSql(approvedSql, proposedSql)
    End Function

    Private Shared Function ExtractTopLevelResultSetScope(sql As String) As String
        Return SqlRevisionSafety.ExtractTopLevelResultSetScope(sql)
    End Function

    Private Shared Function ResolveTopLevelCardinalityClass(sql As String) As String
        Return SqlRevisionSafety.ResolveTopLevelCardinalityClass(sql)
    End Function

    Private Shared Function DescribeUnsafeConstantJoinPredicate(sql As String) As String
        Return SqlRevisionSafety.DescribeUnsafeConstantJoinPredicate(sql)
    End Function

    Private Shared Function CountUnsafeConstantJoinPredicates(sql As String) As Integer
        Return SqlRevisionSafety.CountUnsafeConstantJoinPredicates(sql)
    End Function
End Class
