' Wraps a streaming chat request so callers can enumerate response updates while side effects run
' at the right point in the stream. WorkContextStreamingEnumerable copies the messages once and
' creates a WorkContextStreamingEnumerator for each enumeration. On its first move, that
' enumerator asks the owner to route the work context. A routed response comes out as a single
' assistant update; otherwise it streams through a PreparedStreamingResponseEnumerable enumerator.
' The prepared enumerator captures every update, works out an outcome when the stream ends,
' commits turn state only on a completed stream, and logs any other outcome once.
Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    Partial Private NotInheritable Class PreparedStreamingResponseEnumerator
        Implements IAsyncEnumerator(Of ChatResponseUpdate)

        ''' <summary>
        ''' Stays InProgress until the stream ends, throws, or is disposed; LogOutcome ignores
        ''' InProgress, and only Completed lets CommitTurnState do its work.
        ''' </summary>
        Private Enum StreamOutcome As Integer
            InProgress = 0
            Completed = 1
            Incomplete = 2
            Cancelled = 3
            Failed = 4
        End Enum

        Private Async Function MoveNextCoreAsync() As Task(Of Boolean)
            If _disposed Then
                Return False
            End If

            ' The token is checked before any work, so a token cancelled before the first move
            ' throws here and is recorded as Cancelled.
            _cancellationToken.ThrowIfCancellationRequested()

            Try
                ' Preparation runs once, on the first move, so creating the enumerator without
                ' moving it issues no request.
                If Not _initialized Then
                    _prepared = Await _owner.PrepareRequestAsync(_messages, _options, _cancellationToken, False, Nothing, Nothing, False).ConfigureAwait(False)
                    _inner = _owner.GetPreparedStreamingResponse(_prepared, _cancellationToken).GetAsyncEnumerator(_cancellationToken)
                    _initialized = True
                End If

                Dim hasNext As Boolean = Await _inner.MoveNextAsync().ConfigureAwait(False)
                ' Checking again after the await turns a cancellation that arrived during the
                ' inner move into an OperationCanceledException, which is recorded as Cancelled.
                _cancellationToken.ThrowIfCancellationRequested()

                If Not hasNext Then
                    Dim finalResponse = _capturedUpdates.ToChatResponse()
                    ' Only a Stop finish reason counts as Completed; a Nothing response or any
                    ' other reason, for example Length, gives Incomplete.
                    _outcome = If(finalResponse?.FinishReason = ChatFinishReason.Stop, StreamOutcome.Completed, StreamOutcome.Incomplete)
                    ' The flag keeps the SQL apply from being queued twice; it also needs a
                    ' prepared request and at least one captured update.
                    If _outcome = StreamOutcome.Completed AndAlso Not _reportBuilderSqlApplied AndAlso _prepared IsNot Nothing AndAlso _capturedUpdates.Count > 0 Then
                        _reportBuilderSqlApplied = True
                        Await _owner.TryQueueReportBuilderSqlApplyAsync(_prepared.ChatId, _capturedUpdates.ToChatResponse()).ConfigureAwait(False)
                    End If
                    ' CommitTurnState returns at once unless the outcome is Completed, so
                    ' Incomplete streams are only logged.
                    CommitTurnState()
                    LogOutcome()
                    Return False
                End If

                Dim update = _inner.Current
                If update IsNot Nothing Then
                    ' Only non-null updates are captured; ToChatResponse rebuilds the whole
                    ' response from this list for the outcome, the logging and the commit.
                    _capturedUpdates.Add(update.Clone())
                End If

                Return True
            Catch ex As OperationCanceledException
                _outcome = StreamOutcome.Cancelled
                LogOutcome()
                Throw
            Catch ex As Exception
                _outcome = StreamOutcome.Failed
                LogOutcome()
                Throw
            End Try
        End Function

        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
            Return New ValueTask(DisposeCoreAsync())
        End Function

        ''' <summary>
        ''' Setting _disposed first makes a repeated dispose a no-op and makes any later MoveNext
        ''' return False.
        ''' </summary>
        Private Async Function DisposeCoreAsync() As Task
            If _disposed Then
                Return
            End If

            _disposed = True

            Try
                If _inner IsNot Nothing Then
                    Await _inner.DisposeAsync().ConfigureAwait(False)
                End If
            Finally
                ' A stream disposed before it finished is counted as Cancelled, and the Finally
                ' block still logs it if disposing the inner enumerator throws.
                If _outcome = StreamOutcome.InProgress Then
                    _outcome = StreamOutcome.Cancelled
                End If
                LogOutcome()
            End Try
        End Function

        ''' <summary>
        ''' Logs at most once, and never before preparation has succeeded; a Completed outcome is
        ''' only marked as logged here because CommitTurnState writes the completion event.
        ''' </summary>
        Private Sub LogOutcome()
            If _outcomeLogged OrElse _outcome = StreamOutcome.InProgress OrElse _prepared Is Nothing Then
                Return
            End If

            _outcomeLogged = True

            If _outcome = StreamOutcome.Completed Then
                Return
            End If

            Dim responseSnapshot As Object = Nothing
            ' Describing the partial response is best-effort: if it throws, the snapshot stays
            ' Nothing and the event is still written.
            Try
                If _capturedUpdates.Count > 0 Then
                    responseSnapshot = BridgitChatLogger.DescribeResponse(_capturedUpdates.ToChatResponse())
                End If
            Catch
            End Try

            ' The event name comes from the lowercased outcome; for example, Failed gives
            ' "chat.streaming_response_failed".
            BridgitChatLogger.LogEvent(_prepared.ChatId, $"chat.streaming_response_{_outcome.ToString().ToLowerInvariant()}",
                New With {.outcome = _outcome.ToString().ToLowerInvariant(), .update_count = _capturedUpdates.Count, .response = responseSnapshot}, "", "")
        End Sub

        Private Sub CommitTurnState()
            If _outcome <> StreamOutcome.Completed Then
                Return
            End If

            ' This check runs before _sessionCommitted is set, so a cancelled token throws and
            ' leaves the commit not marked as done.
            _cancellationToken.ThrowIfCancellationRequested()
            If _sessionCommitted Then Return

            _sessionCommitted = True

            ' The flag is already set at this point, so a commit skipped for lack of a chat id or
            ' updates is not retried.
            If _prepared Is Nothing OrElse String.IsNullOrWhiteSpace(_prepared.ChatId) OrElse _capturedUpdates.Count = 0 Then
                Return
            End If

            Dim finalResponse = _capturedUpdates.ToChatResponse()
            If finalResponse Is Nothing Then Return

            ' For viewer report processing turns, the final text is published to the voice context
            ' registry, and the runtime context notification is started without being awaited.
            If _prepared.ViewerReportProcessingTurn Then
                ReportViewerVoiceContextRegistry.MarkReady(_prepared.ChatId, finalResponse.Text, Nothing)
                AiChatWebViewEnhancements.NotifyReportViewerVoiceRuntimeContextAsync(_prepared.ChatId)
            End If

            ClearReportBuilderStatus(_prepared.ChatId)
            BridgitChatLogger.LogEvent(_prepared.ChatId, "chat.streaming_response_completed", New With {.response = BridgitChatLogger.DescribeResponse(finalResponse)}, "", "")

            ' Last-turn state is stored only when the response carries an id; it holds the session
            ' messages plus the final response.
            If Not String.IsNullOrWhiteSpace(finalResponse.ResponseId) Then
                ChatTurnState.SetLastTurnState(_prepared.ChatId, finalResponse.ResponseId, BuildCommittedSessionMessages(_prepared.SessionMessages, finalResponse))
            End If

            ' Queued follow-up work is dispatched only after a completed and committed turn.
            _owner.DispatchQueuedOpenedReportRunAfterResponse(_prepared.ChatId)
            _owner.DispatchQueuedVoiceWorkflowAfterResponse(_prepared.ChatId)
        End Sub
    End Class

    Private NotInheritable Class WorkContextStreamingEnumerable
        Implements IAsyncEnumerable(Of ChatResponseUpdate)

        Private ReadOnly _owner As ToolsChatClient
        Private ReadOnly _messages As IReadOnlyList(Of ChatMessage)
        Private ReadOnly _options As ChatOptions
        Private ReadOnly _token As CancellationToken

        Friend Sub New(owner As ToolsChatClient, messages As IEnumerable(Of ChatMessage), options As ChatOptions, token As CancellationToken)
            _owner = owner
            ' The messages are copied into a list once, and Nothing is treated as an empty list,
            ' so every enumeration sees the same input.
            _messages = If(messages, Enumerable.Empty(Of ChatMessage)()).ToList()
            _options = options
            _token = token
        End Sub

        Public Function GetAsyncEnumerator(Optional cancellationToken As CancellationToken = Nothing) As IAsyncEnumerator(Of ChatResponseUpdate) Implements IAsyncEnumerable(Of ChatResponseUpdate).GetAsyncEnumerator
            ' The token passed to GetAsyncEnumerator takes priority when it can be cancelled;
            ' otherwise the constructor's token is used.
            Return New WorkContextStreamingEnumerator(_owner, _messages, _options, If(cancellationToken.CanBeCanceled, cancellationToken, _token))
        End Function
    End Class

    Private NotInheritable Class WorkContextStreamingEnumerator
        Implements IAsyncEnumerator(Of ChatResponseUpdate)

        Private ReadOnly _owner As ToolsChatClient
        Private ReadOnly _messages As IReadOnlyList(Of ChatMessage)
        Private ReadOnly _options As ChatOptions
        Private ReadOnly _token As CancellationToken
        Private _inner As IAsyncEnumerator(Of ChatResponseUpdate)
        Private _initialized As Boolean
        Private _routed As ChatResponseUpdate
        Private _delivered As Boolean
        Private _disposed As Boolean

        Friend Sub New(owner As ToolsChatClient, messages As IReadOnlyList(Of ChatMessage), options As ChatOptions, token As CancellationToken)
            _owner = owner
            _messages = messages
            _options = options
            _token = token
        End Sub

        Public ReadOnly Property Current As ChatResponseUpdate Implements IAsyncEnumerator(Of ChatResponseUpdate).Current
            Get
                ' While delegating, this returns the inner enumerator's current update; on the
                ' routed path, it returns the single synthesized update.
                Return If(_inner IsNot Nothing, _inner.Current, _routed)
            End Get
        End Property

        Public Function MoveNextAsync() As ValueTask(Of Boolean) Implements IAsyncEnumerator(Of ChatResponseUpdate).MoveNextAsync
            Return New ValueTask(Of Boolean)(MoveNextCoreAsync())
        End Function

        Private Async Function MoveNextCoreAsync() As Task(Of Boolean)
            If _disposed Then Return False
            _token.ThrowIfCancellationRequested()

            If Not _initialized Then
                ' Routing runs once; a result of Nothing means no route matched, and the full
                ' prepared streaming path is used instead.
                Dim routedResponse = Await _owner.RouteWorkContextAsync(_messages, _token).ConfigureAwait(False)
                If routedResponse Is Nothing Then
                    _inner = New PreparedStreamingResponseEnumerable(_owner, _messages, _options, _token).GetAsyncEnumerator(_token)
                Else
                    ' The routed response becomes one assistant update, with its ResponseId also
                    ' used as the MessageId.
                    _routed = New ChatResponseUpdate(ChatRole.Assistant, routedResponse.Text) With {
                        .ResponseId = routedResponse.ResponseId,
                        .MessageId = routedResponse.ResponseId,
                        .FinishReason = routedResponse.FinishReason
                    }
                End If
                _initialized = True
            End If

            If _inner IsNot Nothing Then Return Await _inner.MoveNextAsync().ConfigureAwait(False)
            ' The routed path yields exactly once: the first call returns True and every later
            ' call returns False.
            If _delivered Then Return False
            _delivered = True
            Return _routed IsNot Nothing
        End Function

        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
            ' Only the delegating path has anything to dispose; disposing the inner prepared
            ' enumerator also logs an unfinished stream as Cancelled.
            _disposed = True
            Return If(_inner Is Nothing, New ValueTask(), _inner.DisposeAsync())
        End Function
    End Class
End Class
