' Prepares and finishes report-builder chat turns: it classifies user text, strips internal
' markers from user messages, and runs a discovery step that either answers the user directly or
' hands a reshaped request on for building. Discovery state is kept per chat id in the shared
' `_reportBuilderDiscoveryActiveByChatId` map, and other per-chat state lives in the builder
' context, status and run registries, all keyed by the same chat id.
' `TryCreateReportDiscoveryTurnAsync` updates that state before it chooses between handoff
' messages and a rendered reply. The message-diff helpers find which messages a new request added
' to a stored session. Later steps dispatch queued work after a response, resolve inner clients
' cached by key, model and chat type, and turn report-builder contracts into display text.
Imports System.ClientModel
Imports System.ClientModel.Primitives
Imports System.IO
Imports System.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Mime.MediaTypeNames
Imports System.Net.Mime
Imports Microsoft.Extensions.AI
Imports Microsoft.Extensions.DependencyInjection
Imports OpenAI.Files
Imports OpenAI.Responses
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat.Widget.Internal
Imports System.Collections.Concurrent
Imports System.Threading.Tasks

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' Trims and lowercases the text first. A greeting or acknowledgement at the very start rejects
    ''' the whole text, even if query words follow, so "thanks, show me sales" returns False.
    ''' Otherwise any whole-word keyword anywhere makes it True, so "list customers" returns True.
    ''' Blank text returns False.
    ''' </summary>
    Private Shared Function IsLikelyReportBuilderQueryRequest(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim normalized = text.Trim().ToLowerInvariant()
        ' The word boundary keeps longer words from counting as greetings: "history of orders" is
        ' not rejected by "hi", because the next character is "s".
        If Regex.IsMatch(normalized, "^(hi|hello|hey|thanks|thank you|ok|okay|perfect|sounds good)\b") Then
            Return False
        End If

        ' The "top" phrase needs a number, so "top 10 customers" matches and "top customers" does
        ' not. The "add ... to query" phrase allows any text between "add" and "to".
        Return Regex.IsMatch(
            normalized,
            "\b(query|sql|report|select|show|list|count|sum|average|avg|group by|order by|where|join|filter|rows|top\s+\d+|give me|create|build|write|revise|update|add .* to (the )?query)\b",
            RegexOptions.IgnoreCase
        )
    End Function

    ''' <summary>
    ''' Picks the most specific setup message. A null settings object or a blank vector store id
    ''' gives the first message, a present store without system card metadata gives the second, and
    ''' anything else gives the generic one. A blank connection name reads as "this connection".
    ''' </summary>
    Private Shared Function BuildMissingReportBuilderKnowledgeMessage(knowledge As ReportBuilderKnowledgeSettings) As String
        Dim connectionName = If(knowledge?.ConnectionName, "").Trim()
        If String.IsNullOrWhiteSpace(connectionName) Then
            connectionName = "this connection"
        End If

        If knowledge Is Nothing OrElse String.IsNullOrWhiteSpace(knowledge.VectorStoreId) Then
            Return $"I need a linked knowledge store before I can safely help with queries for {connectionName}. Open Edit Knowledge for this connection, create the vector store, generate the system card, and then try again."
        End If

        If Not HasSystemCardMetadata(knowledge) Then
            Return $"I need a system card before I can safely help with queries for {connectionName}. Open Edit Knowledge for this connection, generate the system card, and then try again."
        End If

        Return $"I need the knowledge setup completed before I can safely help with queries for {connectionName}. Open Edit Knowledge for this connection, make sure the vector store and system card are both available, and then try again."
    End Function

    ''' <summary>
    ''' Chats of any other type get back the same sequence untouched. For report-builder chats, null
    ''' entries are dropped and every non-user message or marker-free user message is passed through
    ''' as the same instance.
    ''' </summary>
    Private Shared Function SanitizeReportBuilderMessages(messages As IEnumerable(Of ChatMessage), settings As BridgeitSettings) As IEnumerable(Of ChatMessage)
        If messages Is Nothing Then Return Array.Empty(Of ChatMessage)()
        If settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then Return messages

        Dim sanitized As New List(Of ChatMessage)

        For Each message In messages
            If message Is Nothing Then Continue For

            Dim messageText = message.Text

            ' Only user messages that contain at least one of the three internal markers are
            ' rewritten.
            If message.Role = ChatRole.User AndAlso
               Not String.IsNullOrWhiteSpace(messageText) AndAlso
               ContainsReportBuilderInternalMarker(messageText) Then

                Dim voiceWorkflowRequest As String = Nothing
                ' A voice handoff is reduced to its embedded request alone. Any other marked
                ' message keeps all of its text and loses only the marker strings.
                If TryExtractReportBuilderVoiceWorkflowRequest(messageText, voiceWorkflowRequest) Then
                    messageText = voiceWorkflowRequest
                Else
                    messageText = StripReportBuilderInternalMarkers(messageText)
                End If
                ' The replacement message is built from role and text alone, so the other contents
                ' and properties of the original message are not carried over.
                sanitized.Add(New ChatMessage(message.Role, messageText))
            Else
                sanitized.Add(message)
            End If
        Next

        Return sanitized
    End Function

    ''' <summary>
    ''' Uses ordinal, case-sensitive matching for each marker, so a marker with different casing is
    ''' not detected.
    ''' </summary>
    Private Shared Function ContainsReportBuilderInternalMarker(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False

        Return text.Contains(ReportBuilderHiddenFeedbackMarker, StringComparison.Ordinal) _
            OrElse text.Contains(ReportBuilderDiscoveryRequestMarker, StringComparison.Ordinal) _
            OrElse text.Contains(ReportBuilderVoiceWorkflowHandoffMarker, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Removes every occurrence of each marker. Null input becomes an empty string.
    ''' </summary>
    Private Shared Function StripReportBuilderInternalMarkers(text As String) As String
        Return If(text, "").Replace(ReportBuilderHiddenFeedbackMarker, "") _
                .Replace(ReportBuilderDiscoveryRequestMarker, "") _
                .Replace(ReportBuilderVoiceWorkflowHandoffMarker, "")
    End Function

    ''' <summary>
    ''' Succeeds only when the text is a voice handoff and holds a non-blank request after the first
    ''' "Workflow request:" label, which is matched without regard to case. For example, "Voice-mode
    ''' workflow handoff. Workflow request: ```text show sales ```" yields "show sales". The output
    ''' is set to "" first, so callers never see a stale value when this returns False.
    ''' </summary>
    Private Shared Function TryExtractReportBuilderVoiceWorkflowRequest(text As String, ByRef request As String) As Boolean
        request = ""

        Dim normalized = If(text, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return False

        Dim stripped = StripReportBuilderInternalMarkers(normalized).Trim()
        ' A handoff is recognized either by the marker in the raw text or by the plain-text
        ' heading, so a message that has lost its marker still qualifies.
        Dim isVoiceHandoff = normalized.Contains(ReportBuilderVoiceWorkflowHandoffMarker, StringComparison.Ordinal) _
                             OrElse stripped.StartsWith("Voice-mode workflow handoff.", StringComparison.OrdinalIgnoreCase)
        If Not isVoiceHandoff Then Return False

        Dim markerIndex = stripped.IndexOf("Workflow request:", StringComparison.OrdinalIgnoreCase)
        If markerIndex < 0 Then Return False

        request = stripped.Substring(markerIndex + "Workflow request:".Length).Trim()

        ' Unwraps one code fence and an optional "text" language tag directly after the opening
        ' fence, then removes a closing fence if one is present.
        If request.StartsWith("```", StringComparison.Ordinal) Then
            request = request.Substring(3).Trim()
            If request.StartsWith("text", StringComparison.OrdinalIgnoreCase) Then
                request = request.Substring(4).Trim()
            End If
        End If
        If request.EndsWith("```", StringComparison.Ordinal) Then
            request = request.Substring(0, request.Length - 3).Trim()
        End If

        Return Not String.IsNullOrWhiteSpace(request)
    End Function

    ''' <summary>
    ''' Walks the messages from newest to oldest, skipping null messages and non-user messages.
    ''' Blank user messages are also skipped, so only the newest user message with text decides the
    ''' result.
    ''' </summary>
    Private Shared Function HasReportDiscoveryRequest(messages As IEnumerable(Of ChatMessage)) As Boolean
        If messages Is Nothing Then
            Return False
        End If

        For Each message In messages.Reverse()
            If message Is Nothing OrElse message.Role <> ChatRole.User Then
                Continue For
            End If

            Dim messageText = If(message.Text, "")
            If messageText.Contains(ReportBuilderDiscoveryRequestMarker, StringComparison.Ordinal) Then
                Return True
            End If

            If Not String.IsNullOrWhiteSpace(messageText) Then
                Return False
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Only the presence of the key matters; the stored value is never read.
    ''' </summary>
    Private Shared Function IsReportDiscoveryActive(chatId As String) As Boolean
        If String.IsNullOrWhiteSpace(chatId) Then Return False
        Return _reportBuilderDiscoveryActiveByChatId.ContainsKey(chatId)
    End Function

    ''' <summary>
    ''' Keeps discovery active while it still needs the user or is about to build. That means a next
    ''' action of "ask_clarification" or "build_query", or at least one non-blank unresolved
    ''' question. Every other outcome removes the entry, including a null payload or "schema_lookup"
    ''' with no questions.
    ''' </summary>
    Private Shared Sub UpdateReportDiscoveryState(chatId As String, payload As ReportBuilderDiscoveryPayload)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim suggestedNextAction = If(payload?.suggestedNextAction, "").Trim()
        Dim hasQuestions = payload?.unresolvedQuestions IsNot Nothing AndAlso payload.unresolvedQuestions.Any(Function(question) Not String.IsNullOrWhiteSpace(question))

        If String.Equals(suggestedNextAction, "ask_clarification", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(suggestedNextAction, "build_query", StringComparison.OrdinalIgnoreCase) OrElse
           hasQuestions Then
            _reportBuilderDiscoveryActiveByChatId(chatId) = True
            Return
        End If

        Dim ignored As Boolean
        _reportBuilderDiscoveryActiveByChatId.TryRemove(chatId, ignored)
    End Sub

    ''' <summary>
    ''' Removes the chat's discovery flag; a missing entry is not an error.
    ''' </summary>
    Private Shared Sub ClearReportDiscoveryState(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim ignored As Boolean
        _reportBuilderDiscoveryActiveByChatId.TryRemove(chatId, ignored)
    End Sub

    ''' <summary>
    ''' Records the effective request only when it is non-blank and the chat already has a
    ''' registered builder context. The context is written back through Upsert so the registry holds
    ''' the change.
    ''' </summary>
    Private Shared Sub CaptureReportDiscoveryOutcome(chatId As String, payload As ReportBuilderDiscoveryPayload)
        If String.IsNullOrWhiteSpace(chatId) OrElse payload Is Nothing Then Return

        Dim effectiveRequest = If(payload.effectiveUserRequest, "").Trim()
        If String.IsNullOrWhiteSpace(effectiveRequest) Then Return

        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            context.LastEffectiveUserRequest = effectiveRequest
            BuilderChatContextRegistry.Upsert(context)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the discovery stage yields no payload.
    ''' </summary>
    Private Async Function TryCreateReportDiscoveryTurnAsync(chatId As String, originalMessages As IReadOnlyList(Of ChatMessage), settings As BridgeitSettings, cancellationToken As CancellationToken) As Task(Of ReportDiscoveryTurnResult)
        Dim discovery = Await RunReportDiscoveryStageAsync(chatId, originalMessages, settings, cancellationToken)
        If discovery Is Nothing OrElse discovery.Payload Is Nothing Then Return Nothing

        Dim response As ChatResponse

        ' State is updated before the handoff decision, so it is recorded whether this turn hands
        ' off or replies.
        UpdateReportDiscoveryState(chatId, discovery.Payload)
        CaptureReportDiscoveryOutcome(chatId, discovery.Payload)

        If ShouldHandOffReportDiscovery(discovery.Payload) Then
            Dim handoffMessages = BuildReportDiscoveryHandoffMessages(originalMessages, discovery.Payload)
            ' The handoff list always ends with one user message, so a count above one means at
            ' least one system message was found. Without system messages, the turn falls through
            ' to a displayed reply instead.
            If handoffMessages IsNot Nothing AndAlso handoffMessages.Count > 1 Then
                Return New ReportDiscoveryTurnResult With {
                    .HandoffMessages = handoffMessages
                }
            End If
        End If

        response = New ChatResponse(New ChatMessage(ChatRole.Assistant, BuildReportDiscoveryResponseText(discovery.Payload))) With {
            .CreatedAt = discovery.ResponseDate,
            .ResponseId = discovery.ResponseId
        }

        Return New ReportDiscoveryTurnResult With {
            .Response = response
        }
    End Function

    ''' <summary>
    ''' Hands off only when the payload has a non-blank effective request and the next action is
    ''' "build_query" or "schema_lookup" (case-insensitive). A null payload returns False.
    ''' </summary>
    Friend Shared Function ShouldHandOffReportDiscovery(payload As ReportBuilderDiscoveryPayload) As Boolean
        Dim nextAction = If(payload?.suggestedNextAction, "").Trim()
        Dim effectiveRequest = If(payload?.effectiveUserRequest, "").Trim()

        If String.IsNullOrWhiteSpace(effectiveRequest) Then
            Return False
        End If

        Return String.Equals(nextAction, "build_query", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(nextAction, "schema_lookup", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Keeps the source system messages in their original order and drops every earlier user and
    ''' assistant turn. It then appends one user message carrying the effective request, or a
    ''' default instruction when that request is blank.
    ''' </summary>
    Private Shared Function BuildReportDiscoveryHandoffMessages(sourceMessages As IEnumerable(Of ChatMessage), payload As ReportBuilderDiscoveryPayload) As IReadOnlyList(Of ChatMessage)
        Dim handoffMessages As New List(Of ChatMessage)
        For Each systemMessage In (If(sourceMessages, Enumerable.Empty(Of ChatMessage)())).Where(
            Function(message) message IsNot Nothing AndAlso
                              message.Role = ChatRole.System)
            handoffMessages.Add(systemMessage)
        Next

        Dim effectiveRequest = If(payload?.effectiveUserRequest, "").Trim()
        If String.IsNullOrWhiteSpace(effectiveRequest) Then
            effectiveRequest = "Build the shaped report request from this conversation."
        End If
        handoffMessages.Add(New ChatMessage(ChatRole.User, effectiveRequest))

        Return handoffMessages
    End Function

    ''' <summary>
    ''' Combines the user-facing reply with a "Working request" block, which appears only for
    ''' "build_query" with a non-blank request. A blank line separates the two. For example, the
    ''' reply "Got it" plus the request "Sales by region" gives "Got it", a blank line, "Working
    ''' request:", "Sales by region", a blank line and the confirmation prompt, all joined with
    ''' CRLF.
    ''' </summary>
    Private Shared Function BuildReportDiscoveryResponseText(payload As ReportBuilderDiscoveryPayload) As String
        Dim lines As New List(Of String)

        Dim userFacingReply = If(payload?.userFacingReply, "").Trim()
        If Not String.IsNullOrWhiteSpace(userFacingReply) Then
            lines.Add(userFacingReply)
        End If

        Dim effectiveRequest = If(payload?.effectiveUserRequest, "").Trim()
        Dim shouldShowWorkingRequest = String.Equals(If(payload?.suggestedNextAction, "").Trim(), "build_query", StringComparison.OrdinalIgnoreCase)
        If shouldShowWorkingRequest AndAlso Not String.IsNullOrWhiteSpace(effectiveRequest) Then
            If lines.Count > 0 Then
                lines.Add("")
            End If

            lines.Add("Working request:")
            lines.Add(effectiveRequest)
            lines.Add("")
            lines.Add("If that matches what you need, send it through and I will build from that request.")
        End If

        ' Ensures the user always sees a prompt, even when the payload is null or empty.
        If lines.Count = 0 Then
            lines.Add("Tell me what result you want from this report and I will help narrow it into a clear request.")
        End If

        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Treats the stored list as a prefix of the new list. If the previous list is empty, all
    ''' current messages count as appended and the result is True only if there are any. If the
    ''' previous list is a matching prefix, the tail is returned: 3 previous and 5 current messages
    ''' give the last 2. Equal matching lists give True with an empty list. A shorter or diverging
    ''' current list falls back to anchor matching.
    ''' </summary>
    Private Shared Function TryGetAppendedMessages(previousMessages As IReadOnlyList(Of ChatMessage), currentMessages As IReadOnlyList(Of ChatMessage), ByRef appendedMessages As IReadOnlyList(Of ChatMessage)) As Boolean
        appendedMessages = Nothing

        Dim previous = If(previousMessages, Array.Empty(Of ChatMessage)()).ToList()
        Dim current = If(currentMessages, Array.Empty(Of ChatMessage)()).ToList()

        If previous.Count = 0 Then
            appendedMessages = current
            Return current.Count > 0
        End If

        If current.Count < previous.Count Then
            Return TryGetContinuationMessagesFromAnchor(previous, current, appendedMessages)
        End If

        For i = 0 To previous.Count - 1
            If Not AreEquivalentMessages(previous(i), current(i)) Then
                Return TryGetContinuationMessagesFromAnchor(previous, current, appendedMessages)
            End If
        Next

        appendedMessages = current.Skip(previous.Count).ToList()
        Return True
    End Function

    ''' <summary>
    ''' Removes null entries, then takes the newest previous message that is neither a system
    ''' message nor blank as the anchor. It looks for the latest equivalent message in the current
    ''' list and returns everything after it. For example, previous [system, u1, a1] and current
    ''' [system, a1, u2] anchor on a1 and return [u2]. If an anchor fails to match, the next older
    ''' anchor is tried; when none matches the result is False.
    ''' </summary>
    Private Shared Function TryGetContinuationMessagesFromAnchor(previousMessages As IReadOnlyList(Of ChatMessage), currentMessages As IReadOnlyList(Of ChatMessage), ByRef appendedMessages As IReadOnlyList(Of ChatMessage)) As Boolean
        appendedMessages = Nothing

        Dim previous = (If(previousMessages, Array.Empty(Of ChatMessage)())).Where(Function(message) message IsNot Nothing).ToList()
        Dim current = (If(currentMessages, Array.Empty(Of ChatMessage)())).Where(Function(message) message IsNot Nothing).ToList()

        If previous.Count = 0 OrElse current.Count = 0 Then
            Return False
        End If

        For i = previous.Count - 1 To 0 Step -1
            Dim anchor = previous(i)
            If anchor Is Nothing OrElse
               String.IsNullOrWhiteSpace(anchor.Text) OrElse
               anchor.Role = ChatRole.System Then
                Continue For
            End If

            For j = current.Count - 1 To 0 Step -1
                If AreEquivalentMessages(anchor, current(j)) Then
                    appendedMessages = current.Skip(j + 1).ToList()
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Two null messages are equal, but a null and a non-null message are not. Otherwise role,
    ''' exact ordinal text and the number of content items must all agree. The content items
    ''' themselves are not compared, so two messages with the same text and the same number of
    ''' attachments count as equal.
    ''' </summary>
    Private Shared Function AreEquivalentMessages(left As ChatMessage, right As ChatMessage) As Boolean
        If left Is Nothing OrElse right Is Nothing Then
            Return left Is right
        End If

        If left.Role <> right.Role Then
            Return False
        End If

        If Not String.Equals(If(left.Text, ""), If(right.Text, ""), StringComparison.Ordinal) Then
            Return False
        End If

        Dim leftContentCount = If(left.Contents Is Nothing, 0, left.Contents.Count)
        Dim rightContentCount = If(right.Contents Is Nothing, 0, right.Contents.Count)
        Return leftContentCount = rightContentCount
    End Function

    ''' <summary>
    ''' Returns the session messages without nulls. A text-only assistant message is added only when
    ''' the response has non-blank text, so an empty response adds nothing.
    ''' </summary>
    Private Shared Function BuildCommittedSessionMessages(sessionMessages As IReadOnlyList(Of ChatMessage), response As ChatResponse) As IReadOnlyList(Of ChatMessage)
        Dim committed = (If(sessionMessages, Array.Empty(Of ChatMessage)())).Where(Function(message) message IsNot Nothing).ToList()

        If response Is Nothing OrElse String.IsNullOrWhiteSpace(response.Text) Then
            Return committed
        End If

        committed.Add(New ChatMessage(ChatRole.Assistant, response.Text))
        Return committed
    End Function

    Private Shared Sub ClearReportBuilderStatus(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        ' An empty string is the cleared status.
        ReportBuilderStatusRegistry.TrySet(chatId, "")
    End Sub

    ''' <summary>
    ''' Runs only when the builder context has a pending opened-report run.
    ''' </summary>
    Private Sub DispatchQueuedOpenedReportRunAfterResponse(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then Return
        If Not context.PendingOpenedReportRunRequested Then Return

        ' The pending flag and SQL are consumed and saved before dispatch, so a failed dispatch is
        ' reported but not retried from this context. Pending unbounded SQL is cleared only when
        ' there is SQL to run, yet the run is attempted either way.
        Dim sql = If(context.PendingOpenedReportRunSql, "").Trim()
        context.PendingOpenedReportRunRequested = False
        context.PendingOpenedReportRunSql = ""
        If Not String.IsNullOrWhiteSpace(sql) Then
            ReportBuilderStateLifecycleService.ClearPendingUnboundedSql(Nothing, context, "opened_report_run_dispatched")
        End If
        BuilderChatContextRegistry.Upsert(context)

        Dim dispatched = ReportBuilderOpenedReportRunRegistry.TryRun(chatId, sql)
        ' Publishes "run_dispatched" or "run_failed" with matching text. The success message tells
        ' the assistant to wait for a later run status before it reports completion.
        ReportBuilderWorkflowStatusService.PublishStatus(
            chatId,
            If(dispatched, "run_dispatched", "run_failed"),
            If(dispatched, "The queued report run was dispatched to VDM. Wait for the app's next run status before saying it completed.", "The queued report run could not be dispatched to VDM."),
            sql,
            If(dispatched, "", "The queued report run could not be dispatched to VDM."),
            "",
            Nothing,
            Not dispatched,
            If(dispatched, "run_dispatched", "run_failed"),
            "",
            0L,
            "",
            Not dispatched,
            Nothing)

        BridgitChatLogger.LogEvent(chatId, "reportbuilder.opened_report_run_dispatched_after_response", New With {.dispatched = dispatched, .hasSql = Not String.IsNullOrWhiteSpace(sql)}, "", "")
    End Sub

    ''' <summary>
    ''' Does nothing unless the chat's context has a non-empty queue of voice workflow messages.
    ''' </summary>
    Private Sub DispatchQueuedVoiceWorkflowAfterResponse(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then Return
        If context.PendingVoiceWorkflowMessages Is Nothing OrElse context.PendingVoiceWorkflowMessages.IsEmpty Then Return

        ' The status is shown before dispatch and reset to empty if dispatch fails, so a failed
        ' attempt leaves no stale "starting" status.
        ReportBuilderStatusRegistry.TrySet(chatId, "Starting queued request...")

        Dim turnNumber As Integer = 0
        If Not ReportBuilderVoiceWorkflowQueueService.TryDispatchNext(chatId, context, turnNumber) Then
            ReportBuilderStatusRegistry.TrySet(chatId, "")
            BridgitChatLogger.LogEvent(chatId, "reportbuilder.queued_voice_handoff_dispatch_failed", New With {.turnNumber = turnNumber, .reason = "visible_chat_dispatch_handler_unavailable"}, "", "ReportBuilder")
            Return
        End If

        ' The context is saved after a successful dispatch call, so the registry holds its state
        ' after that call.
        BuilderChatContextRegistry.Upsert(context)
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.queued_voice_handoff_dispatched", New With {.turnNumber = turnNumber}, "", "ReportBuilder")
    End Sub

    ''' <summary>
    ''' Throws a settings-oriented InvalidOperationException when the resolved model or the
    ''' effective API key is blank, checked in that order. Clients are cached per factory type, key,
    ''' trimmed model and chat type, and a null settings object counts as the Bridgit chat type.
    ''' </summary>
    Private Function ResolveInnerClient(chatId As String) As IChatClient
        Dim scopedSettings = ResolveScopedSettings(chatId)
        Dim resolvedModel = BridgitModelResolver.ResolveModel(scopedSettings)
        Dim effectiveApiKey = ResolveEffectiveApiKey()

        If String.IsNullOrWhiteSpace(resolvedModel) Then
            Throw New InvalidOperationException("A Bridgit model is missing. Select the model for this workflow in VDM Settings under Bridgit AI Models.")
        End If

        If String.IsNullOrWhiteSpace(effectiveApiKey) Then
            Throw New InvalidOperationException("Bridgit API key is missing. Add it in VDM Settings under Bridgit AI.")
        End If

        Dim chatType = If(scopedSettings Is Nothing, BridgitChatType.Bridgit, scopedSettings.ChatType)
        Dim cacheKey = $"{_chatClientFactory.GetType().AssemblyQualifiedName}|{effectiveApiKey}|{resolvedModel.Trim()}|{chatType}"
        ' Designer chat types also key on the settings timeout, clamped to at least 1, so changing
        ' it produces a separate client. A timeout of 0 adds "|connection:1".
        If IsFinishedReportDesignerChatType(scopedSettings) OrElse IsVisualizeDesignerChatType(scopedSettings) Then
            cacheKey &= "|connection:" & Math.Max(1, scopedSettings.Timeout).ToString(Globalization.CultureInfo.InvariantCulture)
        End If

        ' The factory is called only when the cache has no entry for the key; later calls reuse
        ' the stored client.
        Return _chatClientCache.GetOrAdd(cacheKey, Function(_key) _chatClientFactory.CreateSealedClient(effectiveApiKey, resolvedModel.Trim(), scopedSettings))
    End Function

    ''' <summary>
    ''' Resolves the inner client first, so missing-key and missing-model errors surface here as
    ''' well. Chat types other than the two designer types get the inner client unwrapped.
    ''' </summary>
    Private Function ResolveDesignerClient(chatId As String, requestId As String, revision As String) As IChatClient
        Dim inner = ResolveInnerClient(chatId)
        Dim scopedSettings = ResolveScopedSettings(chatId)
        If Not IsFinishedReportDesignerChatType(scopedSettings) AndAlso Not IsVisualizeDesignerChatType(scopedSettings) Then Return inner

        ' The scope hash is built from the factory type, key, model and chat type, and leaves out
        ' the timeout suffix used in the client cache key.
        Dim scopeHash = DesignerResponseChain.Hash($"{_chatClientFactory.GetType().AssemblyQualifiedName}|{ResolveEffectiveApiKey()}|{BridgitModelResolver.ResolveModel(scopedSettings)}|{scopedSettings.ChatType.ToString()}")
        ' The upload predicate and the summary publisher are both chosen by the same chat-type
        ' test, so report-designer and visualize-designer chats each get their own pair.
        Dim designer As New DesignerChainedChatClient(
            inner,
            chatId,
            scopeHash,
            scopedSettings.APILogging,
            revision,
            If(IsFinishedReportDesignerChatType(scopedSettings),
               Function() UseHostedReportDesignerUploads(chatId),
               Function() UseHostedVisualizeDesignerUploads(chatId)),
            AddressOf RestoreDesignerUploadsAsync,
            If(IsFinishedReportDesignerChatType(scopedSettings),
               Function(stage) ReportDesignerSummaryService.PublishAssistantSummary(chatId, requestId, stage),
               Function(stage) PublishVisualizeSummary(chatId, requestId, stage))
        )
        designer.SetActivityDescription(If(IsFinishedReportDesignerChatType(scopedSettings), "Understanding your report request, existing fields, and references", "Understanding your visualization request and current dashboard"), False)
        Return designer
    End Function

    ''' <summary>
    ''' Drops every URI content item whose URI string matches one of the upload file ids, ignoring
    ''' case, and keeps all other items. It then appends one hosted-file item per id to each user
    ''' message. With two ids and messages [system, user, user], each user message gains two
    ''' hosted-file items.
    ''' </summary>
    Private Shared Function ReplaceViewerUploadsWithHostedFiles(messages As IEnumerable(Of ChatMessage), uploads As PreparedUploadResult) As IEnumerable(Of ChatMessage)
        ' File ids are trimmed, blank ids are skipped, and duplicates are removed without regard
        ' to case, so the same file is added only once per message.
        Dim viewerFileIds = (If(uploads?.FileIds, New List(Of String))).
            Where(Function(fileId) Not String.IsNullOrWhiteSpace(fileId)).
            Select(Function(fileId) fileId.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        Return (messages).Select(Function(message)
                                     Dim revised As New ChatMessage(message.Role, message.Contents.
                                         Where(Function(item) item Is Nothing OrElse viewerFileIds.Count = 0 OrElse TypeOf item IsNot UriContent OrElse Not viewerFileIds.Any(Function(fileId) String.Equals(CType(item, UriContent).Uri.ToString(), fileId, StringComparison.OrdinalIgnoreCase))).ToList) With {.AuthorName = message.AuthorName}

                                     If message.Role = ChatRole.User AndAlso viewerFileIds.Count > 0 Then
                                         For Each fileId In viewerFileIds
                                             revised.Contents.Add(New HostedFileContent(fileId))
                                         Next
                                     End If

                                     Return revised
                                 End Function).ToList()
    End Function

    ''' <summary>
    ''' Returns the messages as a new list with no changes.
    ''' </summary>
    Private Async Function RestoreDesignerUploadsAsync(messages As IEnumerable(Of ChatMessage), token As CancellationToken) As Task(Of List(Of ChatMessage))
        Return messages.ToList()
    End Function

    ''' <summary>
    ''' Walks the exception and each inner exception in turn. It matches
    ''' "previous_response_not_found", or a message that contains both "previous_response_id" and
    ''' "not found". For example, a wrapper whose inner message reads "previous_response_id abc not
    ''' found" returns True.
    ''' </summary>
    Private Shared Function IsPreviousResponseUnavailable(ex As Exception) As Boolean
        Dim current = ex
        While current IsNot Nothing
            Dim message = If(current.Message, "")
            If message.IndexOf("previous_response_not_found", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               (message.IndexOf("previous_response_id", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                message.IndexOf("not found", StringComparison.OrdinalIgnoreCase) >= 0) Then
                Return True
            End If
            current = current.InnerException
        End While

        Return False
    End Function

    ''' <summary>
    ''' The configured setting wins when it is non-blank. Otherwise the constructor key is used,
    ''' unless it equals the "missing-api-key" sentinel in any casing, in which case "" is returned
    ''' so callers report a missing key.
    ''' </summary>
    Private Function ResolveEffectiveApiKey() As String
        Dim configuredKey = If(GlobalVars.VDMSettings.Bridgit_APIKey, "").Trim()
        If Not String.IsNullOrWhiteSpace(configuredKey) Then Return configuredKey

        Dim fallbackKey = If(_apiKey, "").Trim()
        If String.Equals(fallbackKey, "missing-api-key", StringComparison.OrdinalIgnoreCase) Then Return ""
        Return fallbackKey
    End Function


    Private Function CreateFileClient() As OpenAIFileClient
        Dim apiKey = ResolveEffectiveApiKey()
        If String.IsNullOrWhiteSpace(apiKey) Then
            Throw New InvalidOperationException("Bridgit API key is missing. Add it in VDM Settings under Bridgit AI.")
        End If

        ' "v1" is appended to the configured base URL with no separator, so that URL must already
        ' end in a slash to produce a ".../v1" endpoint.
        Return New OpenAIFileClient(New ApiKeyCredential(apiKey), New OpenAI.OpenAIClientOptions() With {.Endpoint = New Uri(GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1")})
    End Function

    ''' <summary>
    ''' Applies only to report-builder chats whose response text parses as a report-builder
    ''' contract; any other case returns the original response.
    ''' </summary>
    Private Function NormalizeReportBuilderResponse(chatId As String, response As ChatResponse) As ChatResponse
        If String.IsNullOrWhiteSpace(chatId) OrElse response Is Nothing Then Return response

        Dim settings = ResolveScopedSettings(chatId)
        If settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then Return response

        Dim contract = ParseReportBuilderContract(response.Text)
        If contract Is Nothing Then Return response

        Dim context As BuilderChatContext = Nothing
        ' The lookup result is ignored, so the display builder may receive Nothing when the chat
        ' has no registered context.
        BuilderChatContextRegistry.TryGet(chatId, context)

        Dim normalizedText = BuildReportBuilderDisplayMarkdown(contract, context)
        If String.IsNullOrWhiteSpace(normalizedText) Then Return response

        ' The rebuilt response holds a single assistant message with the display text and copies
        ' only the id, conversation, model, timestamp and finish reason from the original.
        Dim normalized As New ChatResponse(New ChatMessage(ChatRole.Assistant, normalizedText)) With {
            .ResponseId = response.ResponseId,
            .ConversationId = response.ConversationId,
            .ModelId = response.ModelId,
            .CreatedAt = response.CreatedAt,
            .FinishReason = response.FinishReason
        }
        Return normalized
    End Function

End Class
