' Routes Designer chat requests through one response chain per chat, so each call sends only new
' input after the last stored response, or replays the full transcript when that is not possible.
' SendAsync holds the session gate for the whole call. It first recovers any unresolved background
' operation, then builds the delta and up to four attempts with fallbacks, and finally commits the
' result. The session state is shared by every client for the same chat. Options, transcript,
' fingerprint counts and pending records are read or written only under its SyncRoot.
' EnsureCurrent is repeated before each commit so that a superseded workflow cannot write.
Option Compare Text

Imports System.Collections.Concurrent
Imports DevExpress.AIIntegration
Imports Microsoft.Extensions.AI
Imports OpenAI.Responses

''' <summary>Enforces one OpenAI response chain, replay fallback, and serialized usage accounting for a Designer workflow.</summary>
Friend NotInheritable Class DesignerChainedChatClient
    Inherits DelegatingChatClient

    Private ReadOnly ChatId, Identity As String
    Private ReadOnly Stored As Boolean
    Private ReadOnly Revision As String
    ''' <summary>
    ''' Consulted on every EnsureCurrent call. When it returns False, the next step throws
    ''' OperationCanceledException instead of sending or committing.
    ''' </summary>
    Private ReadOnly OwnsRequest As Func(Of Boolean)
    Private ReadOnly State As DesignerResponseChain.Session
    Private ReadOnly RestoreFiles As Func(Of IEnumerable(Of ChatMessage), Threading.CancellationToken, Task(Of List(Of ChatMessage)))
    Private ReadOnly Progress As Func(Of String, Task)
    Private ActivityDescription As String = ""
    Private ReviewActivityDescription As String = ""
    ''' <summary>
    ''' Accumulate across every send made through this instance. LastDesignInputTokens holds only
    ''' the most recent design call and drives the 60000-token rebase check.
    ''' </summary>
    Private WorkflowInputTokens, WorkflowResponses, LastDesignInputTokens As Long

    ''' <summary>Creates a short, single-line activity description for indicator display.</summary>
    Friend Shared Function ProgressDetail(value As String) As String
        ' Collapses CR, LF, CRLF and tab runs into single spaces while keeping spaces inside
        ' lines. For example, "a\r\n\r\nb" becomes "a b".
        Dim normalized = String.Join(" ", If(value, "").Split(New String() {vbCrLf, vbCr, vbLf, vbTab}, StringSplitOptions.RemoveEmptyEntries)).Trim()
        ' A 250-character result keeps its first 197 characters plus "...", so the output never
        ' exceeds 200 characters.
        Return If(normalized.Length <= 200, normalized, normalized.Substring(0, 197) & "...")
    End Function

    ''' <summary>Stores an initial phase description so pending indicators remain informative before the first provider update.</summary>
    Friend Sub SetActivityDescription(value As String, Optional review As Boolean = False)
        If review Then ReviewActivityDescription = ProgressDetail(value) Else ActivityDescription = ProgressDetail(value)
    End Sub

    ''' <summary>Captures the active workflow identity before provider responses can finish and disappear.</summary>
    Friend Sub New(client As IChatClient, chatId As String, identity As String, stored As Boolean, revision As String,
                   owns As Func(Of Boolean), Optional restore As Func(Of IEnumerable(Of ChatMessage), Threading.CancellationToken, Task(Of List(Of ChatMessage))) = Nothing,
                   Optional progress As Func(Of String, Task) = Nothing)
        MyBase.New(client)
        Me.ChatId = chatId
        Me.Identity = identity
        Me.Stored = stored
        Me.Revision = revision
        OwnsRequest = owns
        ' The session is captured once here. EnsureCurrent later compares it by reference with the
        ' current session for the chat, so a replaced session makes this client stale.
        State = DesignerResponseChain.GetSession(chatId)
        RestoreFiles = restore
        Me.Progress = progress
    End Sub

    Public Overrides Function GetResponseAsync(messages As IEnumerable(Of ChatMessage), Optional options As ChatOptions = Nothing, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of ChatResponse)
        Return SendAsync(messages, options, cancellationToken, False, "")
    End Function

    ''' <summary>Sends a reviewer request through the shared Designer chain.</summary>
    Friend Function ReviewAsync(messages As IEnumerable(Of ChatMessage), options As ChatOptions, instructions As String, cancellationToken As Threading.CancellationToken) As Task(Of ChatResponse)
        Return SendAsync(messages, options, cancellationToken, True, instructions)
    End Function

    Private Sub EnsureCurrent(token As Threading.CancellationToken)
        token.ThrowIfCancellationRequested()
        ' Under Option Compare Text, identity comparisons elsewhere in this class ignore case.
        ' This check uses reference identity of the session object instead.
        If Not OwnsRequest() OrElse Not Object.ReferenceEquals(State, DesignerResponseChain.GetSession(ChatId)) Then Throw New OperationCanceledException("The designer conversation was superseded.", token)
    End Sub

    Private Async Function SendAsync(messages As IEnumerable(Of ChatMessage), options As ChatOptions, token As Threading.CancellationToken, review As Boolean, instructions As String) As Task(Of ChatResponse)
        ' Serializes every send on the same chat session, including reviews. The Finally block
        ' releases the gate even when a fallback or cancellation throws.
        Await State.Gate.WaitAsync(token).ConfigureAwait(False)
        Try
            EnsureCurrent(token)
            ' The flag counts only when its value equals a boxed True, so a string "true" does not
            ' select isolated review.
            Dim isolatedReview = review AndAlso options IsNot Nothing AndAlso
                options.AdditionalProperties IsNot Nothing AndAlso
                options.AdditionalProperties.ContainsKey("designerIsolatedReview") AndAlso
                Object.Equals(options.AdditionalProperties("designerIsolatedReview"), True)
            Dim incomingMessages = messages.ToList()
            Dim structured = TryCast(If(options Is Nothing, Nothing, options.ResponseFormat), ChatResponseFormatJson)
            ' The hash covers the kind, instructions, schema name and raw schema, and the ordered
            ' fingerprints of the caller's messages. It is taken before pending feedback and the
            ' state snapshot are added, so it identifies the caller's request alone.
            Dim requestHash = DesignerResponseChain.Hash(String.Concat(If(review, "review|", "design|"), instructions, structured?.SchemaName, If(structured?.Schema.HasValue, structured.Schema.Value.GetRawText(), ""), String.Join("|", incomingMessages.Select(AddressOf DesignerResponseChain.Fingerprint))))
            Dim responses = TryCast(InnerClient.GetService(GetType(ResponsesClient), Nothing), ResponsesClient)
            ' Background mode, and with it pending-operation tracking, exists only when the inner
            ' client exposes a ResponsesClient.
            Dim background = If(responses Is Nothing, Nothing, New DesignerBackgroundResponse(ChatId, State, responses, AddressOf EnsureCurrent, Progress))
            Dim pending As DesignerPendingResponse
            SyncLock State.SyncRoot
                pending = State.Pending
            End SyncLock
            If pending IsNot Nothing Then
                ' Use the operation's own identity only as a safe projection guard.
                ' Once common Designer flow has prepared the original request, the
                ' original model/API is caller policy rather than workflow identity.
                If background Is Nothing OrElse pending.Identity <> Identity Then Throw New DesignerProviderException("A previous OpenAI request is still unresolved. Restore the original model/API account to recover it, or start a new chat to explicitly retry. No new request was submitted.", Nothing, Nothing)
                ' A recovered result is logged with zero elapsed time and committed with the
                ' transcript and counts saved when it was submitted.
                Dim recovered = Await background.ResumeAsync(pending, token).ConfigureAwait(False)
                If recovered IsNot Nothing Then
                    LogResponse(recovered, pending.Parent, pending.Review, "pending_response_recovered", 0)
                    EnsureCurrent(token)
                    CommitProviderResponse(recovered, pending.Parent, pending.Review, pending.Transcript.Select(AddressOf DesignerResponseChain.Decode).ToList(), pending.Counts, token)
                    ' A recovered result is returned only when it answers this same request at the
                    ' same revision and was not cancelled. Otherwise it stays in the chain and a
                    ' fresh request follows, preceded by a system note.
                    If pending.RequestHash = requestHash AndAlso pending.Review = review AndAlso pending.Revision = Revision AndAlso Not pending.CancelRequested Then Return recovered
                    SyncLock State.SyncRoot
                        State.PendingFeedback.Add(New ChatMessage(ChatRole.System, "# Recovered Designer Request" & vbCrLf & If(pending.CancelRequested, "The previous request was cancelled. ", "") & "The previous provider result was recovered but was not applied to the Designer. Treat it as a historical draft and follow the newest user request and native state."))
                    End SyncLock
                End If
            End If
            Dim head As String
            Dim committedTranscript, committedPending As List(Of ChatMessage)
            Dim counts As Dictionary(Of String, Integer)
            SyncLock State.SyncRoot
                ' The stored head is reused only when the session was last committed by the same
                ' identity and responses are stored. Otherwise head is Nothing, which forces a
                ' full replay.
                head = If(State.Identity = Identity AndAlso Stored, State.Head, Nothing)
                ' Clones let the request be built outside the lock without touching the shared
                ' transcript.
                committedTranscript = State.Transcript.Select(Function(message) message.Clone()).ToList()
                counts = New Dictionary(Of String, Integer)(State.Counts, StringComparer.Ordinal)
                committedPending = State.PendingFeedback.Select(Function(message) message.Clone()).ToList()
            End SyncLock
            ' Review verdicts and recovery notes queued in PendingFeedback reach only design
            ' requests. A design commit then clears them.
            If Not review Then incomingMessages.AddRange(committedPending)
            ' Append, rather than prepend, the newest snapshot. The
            ' committed transcript is replayed chronologically with its
            ' introductory system prompt intact. Placing a later snapshot at
            ' index zero made stale workflow state appear to be the initial
            ' instruction, which could overwrite later progression or
            ' corrections during a native chain fallback.
            incomingMessages.Add(New ChatMessage(ChatRole.System, "# Authoritative Designer State" & vbCrLf & "Request basis revision: " & Revision & vbCrLf & "Use the revision and state in the newest host snapshot and validation feedback, including any newer revision supplied during repair. Earlier drafts are historical; rejected operations are not applied. Preserve the complete user request and conversation."))
            Dim deltaCounts As Dictionary(Of String, Integer) = Nothing
            ' Delta fills deltaCounts, which becomes the fingerprint count map committed with this
            ' response.
            Dim delta = DesignerResponseChain.Delta(incomingMessages, counts, deltaCounts)
            ' Unchanged repair after a cancelled provider response has no new
            ' user or tool turn: resend the latest user or system request
            ' and obtain a fresh message body.
            If delta.Count = 0 Then
                ' Picks the newest user or system message other than the state snapshot. When none
                ' exists, it uses a generic continuation instruction.
                Dim fallback = If(incomingMessages.LastOrDefault(Function(message) message IsNot Nothing AndAlso (message.Role = ChatRole.User OrElse message.Role = ChatRole.System) AndAlso Not If(message.Text, "").StartsWith("# Authoritative Designer State", StringComparison.Ordinal)), New ChatMessage(ChatRole.System, "Continue the active Designer request from the latest response and authoritative host state using the current response schema."))
                delta.Add(fallback.Clone())
                Dim fallbackFingerprint = DesignerResponseChain.Fingerprint(fallback)
                ' Counts the resent message so that the committed counts include it.
                deltaCounts(fallbackFingerprint) = If(deltaCounts.ContainsKey(fallbackFingerprint), deltaCounts(fallbackFingerprint), 0) + 1
                BridgitChatLogger.LogEvent(ChatId, "designer.chain_continuation", New With {.Kind = If(review, "review", "design"), .Reason = "no_new_input", .Role = fallback.Role.ToString()}, "", "")
            End If
            ' requestMessages is the full chronological replay used whenever no head is sent.
            Dim requestMessages = DesignerResponseChain.Replay(committedTranscript.Concat(delta))
            If isolatedReview Then
                ' The isolated reviewer intentionally has no previous-response
                ' handle. Its prompt is a closed transaction: it must judge the
                ' design snapshots supplied now, without relying on
                ' an invisible reviewer-side chain.
                head = Nothing
                requestMessages = incomingMessages
                delta = incomingMessages
            End If
            ' Very large designs can grow beyond the presentation budget
            ' relatively slowly across tools, validation, and reviewer input.
            ' Treat a pre-existing request above a conservative threshold as
            ' a latent replay-budget failure and pay for one instruction-only
            ' rebase before exposing another unbounded chain link.
            Dim forceCurrentState = Not review AndAlso LastDesignInputTokens > 60000 AndAlso Not String.IsNullOrWhiteSpace(head)
            If forceCurrentState Then
                head = Nothing
                ' Recomputes deltaCounts from empty counts over the whole replay so that they
                ' match the transcript committed when forceCurrentState is set.
                DesignerResponseChain.Delta(requestMessages, New Dictionary(Of String, Integer)(StringComparer.Ordinal), deltaCounts)
            End If
            ' With a head, only the delta is sent. Without one, the whole replay is sent.
            Dim selectedMessages = If(Not String.IsNullOrWhiteSpace(head), delta, requestMessages)
            ' Counts text characters only, for the usage log.
            Dim selectedCounts = selectedMessages.Sum(Function(message) message.Contents.OfType(Of TextContent)().Sum(Function(content) CLng(If(content.Text, "").Length)))
            ' Cloning keeps the factory override out of the caller's options. The caller's
            ' original factory is kept to build the base request.
            Dim baseOptions = If(options, New ChatOptions()).Clone()
            Dim rawFactory = baseOptions.RawRepresentationFactory
            Dim rebaseKind = If(isolatedReview, "isolated_review", If(forceCurrentState, "current_state_rebase", ""))
            Dim cachedResponse As ChatResponse = Nothing
            Dim rebasedUnavailable = False
            Dim rebasedByAttachments = False
            Dim rebasedByFile = False, rebasedByContext = False
            Dim requestTiming = Stopwatch.StartNew()

            ' Four attempts allow the initial call plus one retry per fallback kind. Each catch is
            ' guarded by its own flag, and any other exception propagates.
            For attempt = 0 To 3
                ' Rebinding per attempt prevents a fallback retry from losing
                ' the replay handle through closure state.
                Dim attemptHead = head
                ' Reset every attempt so that files are restored only right after the attempt that
                ' reported them missing.
                rebasedByFile = False
                baseOptions.RawRepresentationFactory = Function(client)
                                                           ' Starts from the caller's raw request when it is a
                                                           ' CreateResponseOptions, otherwise from a new one.
                                                           Dim request = If(TryCast(If(rawFactory Is Nothing, Nothing, rawFactory(client)), CreateResponseOptions), New CreateResponseOptions())
                                                           request.PreviousResponseId = attemptHead
                                                           ' Review outputs are never stored, so a review
                                                           ' response can never become the chain head.
                                                           request.StoredOutputEnabled = Stored AndAlso Not review
                                                           If background IsNot Nothing Then request.BackgroundModeEnabled = True
                                                           ' Reviews use the caller's instructions. Design
                                                           ' calls always get the fixed continuity
                                                           ' instructions.
                                                           request.Instructions = If(review, instructions, "# Designer Conversation" & vbCrLf & "## Continuity" & vbCrLf & "- Continue the complete conversation and preserve earlier user requirements." & vbCrLf & "## Native state" & vbCrLf & "- Follow the newest host snapshot and validation feedback; rejected drafts are historical and are not applied." & vbCrLf & "## Output" & vbCrLf & "- Follow the current response schema and retain all requirements across stages and corrections.")
                                                           Return request
                                                       End Function
                BridgitChatLogger.LogEvent(ChatId, "designer.chain_request", New With {.Kind = If(review, "review", "design"), .Activity = If(review, ReviewActivityDescription, ActivityDescription), .Parent = head, .Revision = Revision, .SelectedMessages = selectedMessages.Count, .ReplayMessages = requestMessages.Count, .Rebase = rebaseKind, .Stored = Stored}, "", "")
                Try
                    If background Is Nothing Then
                        cachedResponse = Await InnerClient.GetResponseAsync(selectedMessages, baseOptions, token).ConfigureAwait(False)
                    Else
                        ' Records what resuming needs after an interruption. After an attachment
                        ' rebase, the saved transcript is the restored full replay.
                        Dim operation = New DesignerPendingResponse With {.Identity = Identity, .Parent = head, .Review = review, .ActivityDescription = If(review, ReviewActivityDescription, ActivityDescription), .Stored = Stored AndAlso Not review, .OperationId = Guid.NewGuid().ToString("N"), .StartedUtc = DateTimeOffset.UtcNow, .RequestHash = requestHash, .Revision = Revision, .Counts = deltaCounts, .Transcript = (If(rebasedByAttachments, requestMessages, committedTranscript.Concat(delta).ToList())).Select(AddressOf DesignerResponseChain.Encode).ToList()}
                        SyncLock State.SyncRoot
                            ' Rechecked inside the lock so that a superseded session never
                            ' receives a pending record. The record is persisted before submission
                            ' so that ResumeAsync can find it later.
                            EnsureCurrent(token)
                            State.Pending = operation
                            DesignerPendingStore.Save(ChatId)
                        End SyncLock
                        cachedResponse = Await background.CreateAsync(InnerClient, selectedMessages, baseOptions, operation, token).ConfigureAwait(False)
                        ' A Nothing result from the background path means the provider cancelled.
                        If cachedResponse Is Nothing Then Throw New DesignerProviderException("OpenAI cancelled the request. Your Designer draft has not been changed.", Nothing, Nothing)
                    End If
                    Exit For
                Catch ex As Exception When Not rebasedUnavailable AndAlso Not String.IsNullOrWhiteSpace(head) AndAlso DesignerResponseChain.PreviousUnavailable(ex)
                    rebasedUnavailable = True
                    rebaseKind = "previous_response_unavailable"
                    head = Nothing
                    selectedMessages = requestMessages
                Catch ex As Exception When Not rebasedByAttachments AndAlso RestoreFiles IsNot Nothing AndAlso DesignerResponseChain.FileUnavailable(ex)
                    rebasedByAttachments = True : rebasedByFile = True
                    rebaseKind = "attachment_unavailable"
                    head = Nothing
                    selectedMessages = requestMessages
                Catch ex As Exception When Not rebasedByContext AndAlso Not String.IsNullOrWhiteSpace(head) AndAlso DesignerResponseChain.ContextUnavailable(ex)
                    rebasedByContext = True
                    rebaseKind = "obsolete_snapshot_replay" : head = Nothing : selectedMessages = requestMessages
                End Try
                If rebasedByFile Then
                    ' Restoration runs after the failing attempt, so the next attempt sends the
                    ' restored messages.
                    requestMessages = Await RestoreFiles(requestMessages, token).ConfigureAwait(False)
                    selectedMessages = requestMessages
                End If
            Next
            ' Reached only when the loop ends without a response or an exception.
            If cachedResponse Is Nothing Then Throw New InvalidOperationException("Designer response recovery failed.")
            LogResponse(cachedResponse, head, review, rebaseKind, requestTiming.ElapsedMilliseconds)
            Dim sent = BridgitTokenUsageExtractor.FromChatResponse(cachedResponse)?.InputTokens
            ' Missing usage data counts as zero tokens.
            Dim sentTokens As Long = sent.GetValueOrDefault()
            WorkflowInputTokens += sentTokens : WorkflowResponses += 1
            ' Only design calls feed the rebase threshold checked before the next send.
            If Not review Then LastDesignInputTokens = sentTokens
            BridgitChatLogger.LogEvent(ChatId, "designer.workflow_usage", New With {.InputTokens = sentTokens, .WorkflowInputTokens = WorkflowInputTokens, .WorkflowResponses = WorkflowResponses, .SelectedCharacters = selectedCounts, .IsolatedReview = isolatedReview, .ForceCurrentState = forceCurrentState}, "", "")
            ' Rechecked after the await, because the session may have been superseded while the
            ' provider ran.
            EnsureCurrent(token)
            ' After an attachment rebase, the committed counts are rebuilt over the restored
            ' replay to match the transcript committed next.
            If rebasedByAttachments Then DesignerResponseChain.Delta(requestMessages, New Dictionary(Of String, Integer)(StringComparer.Ordinal), deltaCounts)
            CommitProviderResponse(cachedResponse, head, review, If(rebasedByAttachments OrElse forceCurrentState, requestMessages, committedTranscript.Concat(delta).ToList()), deltaCounts, token)
            Return cachedResponse
        Finally
            State.Gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' The fallback label records which rebase produced the response; it is empty for a plain
    ''' chained call.
    ''' </summary>
    Private Sub LogResponse(response As ChatResponse, parent As String, review As Boolean, fallback As String, elapsedMilliseconds As Long)
        BridgitChatLogger.LogEvent(ChatId, "designer.chain_response", New With {.Kind = If(review, "review", "design"), .Parent = parent, .ResponseId = response.ResponseId, .Revision = Revision, .ElapsedMilliseconds = elapsedMilliseconds, .Fallback = fallback, .Response = BridgitChatLogger.DescribeResponse(response)}, "", "")
    End Sub

    Private Sub CommitProviderResponse(response As ChatResponse, parent As String, review As Boolean, transcript As List(Of ChatMessage), counts As Dictionary(Of String, Integer), token As Threading.CancellationToken)
        ' Design responses advance the chain; review responses only queue a verdict for the next
        ' design request.
        If Not review Then
            Dim assistant As New ChatMessage(ChatRole.Assistant, response.Text)
            Dim fingerprint = DesignerResponseChain.Fingerprint(assistant)
            ' Adds the assistant reply to the counts so that a later Delta treats it as already
            ' committed.
            counts(fingerprint) = If(counts.ContainsKey(fingerprint), counts(fingerprint), 0) + 1
            SyncLock State.SyncRoot
                EnsureCurrent(token)
                State.Identity = Identity
                ' Without stored output there is no head, so the next call replays the transcript.
                State.Head = If(Stored, response.ResponseId, Nothing)
                State.Counts = counts
                ' The supplied list becomes the session transcript and is then extended with the
                ' reply.
                State.Transcript = transcript
                State.Transcript.Add(assistant)
                State.PendingFeedback.Clear()
            End SyncLock
        Else
            SyncLock State.SyncRoot
                EnsureCurrent(token)
                ' Verdicts are tagged with the design response they judged and are consumed by the
                ' next design request.
                State.PendingFeedback.Add(New ChatMessage(ChatRole.System, "# Designer Review Verdict" & vbCrLf & "Design response: " & parent & vbCrLf & response.Text))
            End SyncLock
        End If
        SyncLock State.SyncRoot
            ' Clearing and persisting the pending record marks the operation resolved, so later
            ' calls do not try to resume it.
            State.Pending = Nothing
            DesignerPendingStore.Save(ChatId)
        End SyncLock
    End Sub
End Class
