' Holds the request-preparation records, upload and discovery results, knowledge settings and
' assistant-contract shapes used by the chat client, and exposes responses as async streams of
' ChatResponseUpdate. Each enumerable only stores its owner, messages, options and token, and
' every GetAsyncEnumerator call builds a fresh enumerator. The buffered enumerator does all its
' work on the first MoveNextAsync. It first tries RouteWorkContextAsync, and if that returns
' Nothing it holds designer delivery and calls GetSerializedResponseAsync. It then turns the whole
' response into at most one update and dispatches completion once, at the end of enumeration or on
' disposal.
Imports System.Threading
Imports Microsoft.Extensions.AI


Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient


    Partial Private NotInheritable Class PreparedChatRequest
        Public Property ViewerSnapshot As ReportViewerRequestSnapshot
        Public Property LatestVisibleUserText As String
        Public Property UsedPreviousResponseId As Boolean
        Public Property VisualizeDesignerSelection As VisualizeDesignerCapabilitySelection
        Public Property VisualizeDesignerStateRevision As String
        Public Property FinishedReportDesignerRevision As String
        Public Property FinishedReportDesignerRequestId As String
        Public Property UsedCanonicalVisualizeRebase As Boolean
        ''' <summary>
        ''' When never assigned, this holds DateTime.MinValue, the default for DateTime.
        ''' </summary>
        Public Property CanonicalVisualizeCheckpointUpdatedAtUtc As DateTime
    End Class

    ''' <summary>
    ''' Pairs a response with the prepared request it was produced from, so callers get both back
    ''' from one step.
    ''' </summary>
    Private NotInheritable Class VisualizeDesignerStagedPlanResult
        Public Property Response As ChatResponse
        Public Property Prepared As PreparedChatRequest
    End Class

    Private NotInheritable Class PreparedUploadResult
        ''' <summary>
        ''' Every collection starts empty rather than Nothing, so callers can add or enumerate
        ''' without null checks.
        ''' </summary>
        Public Property FileIds As New List(Of String)()
        Public Property CurrentTurnFileIds As New List(Of String)()
        Public Property HostedFiles As New Dictionary(Of AIContent, String)()
        Public Property Extracts As New List(Of ReportBuilderUploadedFileExtract)()
    End Class

    Private NotInheritable Class ReportDiscoveryTurnResult
        Public Property Response As ChatResponse
        Public Property HandoffMessages As IReadOnlyList(Of ChatMessage)
    End Class

    Private NotInheritable Class ReportBuilderKnowledgeSettings
        Public Property Enabled As Boolean
        Public Property ConnectionName As String
        Public Property VectorStoreId As String
        Public Property SystemCardVectorStoreFileId As String
        Public Property SystemCardKnowledgeFileName As String
    End Class

    ''' <summary>
    ''' Property names are lower camel case, so a name-based JSON serializer maps them to keys of
    ''' the same spelling without attributes.
    ''' </summary>
    Private NotInheritable Class ReportBuilderAssistantContract
        Public Property intent As String
        Public Property answer As String
        Public Property sql As String
        Public Property explanation As String
        Public Property sqlDisposition As String
        Public Property workflowStateSummary As String
        ''' <summary>
        ''' Unlike the other lists in this file, these two lists have no initializer and stay
        ''' Nothing unless assigned.
        ''' </summary>
        Public Property semanticWarnings As List(Of String)
        Public Property successfulQueryTitle As String
        Public Property successfulQueryDescription As String
        Public Property successfulQuerySearchPhrases As List(Of String)
        Public Property successfulQueryOutputSummary As String
        Public Property successfulQueryFilterSummary As String
    End Class

    Private NotInheritable Class ReportViewerAssistantContract
        Public Property answer As String
        Public Property verificationStatus As String
        ''' <summary>
        ''' Starts as an empty list, so reading it never needs a Nothing check.
        ''' </summary>
        Public Property evidenceSources As New List(Of String)()
        Public Property missingEvidence As String
        Public Property artifactInspectionRequired As Boolean
        Public Property artifactInspectionQuestion As String
        Public Property queryBuilderHandoffRequested As Boolean
        Public Property handoffRequestKind As String
    End Class

    ''' <summary>
    ''' Only stores its arguments; no request work starts until an enumerator is moved.
    ''' </summary>
    Private NotInheritable Class PreparedStreamingResponseEnumerable
        Implements IAsyncEnumerable(Of ChatResponseUpdate)

        Private ReadOnly _owner As ToolsChatClient
        Private ReadOnly _messages As IEnumerable(Of ChatMessage)
        Private ReadOnly _options As ChatOptions
        Private ReadOnly _cancellationToken As CancellationToken

        Public Sub New(owner As ToolsChatClient, messages As IEnumerable(Of ChatMessage), options As ChatOptions, cancellationToken As CancellationToken)
            _owner = owner
            _messages = messages
            _options = options
            _cancellationToken = cancellationToken
        End Sub

        Public Function GetAsyncEnumerator(Optional cancellationToken As CancellationToken = Nothing) As IAsyncEnumerator(Of ChatResponseUpdate) _
            Implements IAsyncEnumerable(Of ChatResponseUpdate).GetAsyncEnumerator
            ' A token passed by the caller, for example through WithCancellation, replaces the
            ' captured one. Otherwise the constructor's token is used. The two tokens are not
            ' linked, so when the caller supplies one, cancelling the captured token has no
            ' effect.
            Dim effectiveCancellationToken = If(cancellationToken <> System.Threading.CancellationToken.None, cancellationToken, _cancellationToken)
            Return New PreparedStreamingResponseEnumerator(_owner, _messages, _options, effectiveCancellationToken)
        End Function
    End Class

    Private NotInheritable Class BufferedChatResponseEnumerable
        Implements IAsyncEnumerable(Of ChatResponseUpdate)

        Private ReadOnly _owner As ToolsChatClient
        Private ReadOnly _messages As IEnumerable(Of ChatMessage)
        Private ReadOnly _options As ChatOptions
        Private ReadOnly _cancellationToken As CancellationToken

        Public Sub New(owner As ToolsChatClient, messages As IEnumerable(Of ChatMessage), options As ChatOptions, cancellationToken As CancellationToken)
            _owner = owner
            _messages = messages
            _options = options
            _cancellationToken = cancellationToken
        End Sub

        Public Function GetAsyncEnumerator(Optional cancellationToken As CancellationToken = Nothing) As IAsyncEnumerator(Of ChatResponseUpdate) _
            Implements IAsyncEnumerable(Of ChatResponseUpdate).GetAsyncEnumerator
            ' Uses the same token rule as the streaming wrapper. The token is chosen once per
            ' enumerator.
            Dim effectiveCancellationToken = If(cancellationToken <> System.Threading.CancellationToken.None, cancellationToken, _cancellationToken)
            Return New BufferedChatResponseEnumerator(_owner, _messages, _options, effectiveCancellationToken)
        End Function
    End Class

    ''' <summary>
    ''' Fetches the complete response on the first move, then replays it as a fixed list of updates.
    ''' </summary>
    Private NotInheritable Class BufferedChatResponseEnumerator
        Implements IAsyncEnumerator(Of ChatResponseUpdate)

        Private ReadOnly _owner As ToolsChatClient
        Private ReadOnly _messages As IEnumerable(Of ChatMessage)
        Private ReadOnly _options As ChatOptions
        Private ReadOnly _cancellationToken As CancellationToken
        ''' <summary>
        ''' Captured at construction, before any MoveNextAsync call, from the chat id resolved out
        ''' of the messages.
        ''' </summary>
        Private ReadOnly _viewerSnapshot As ReportViewerRequestSnapshot
        Private _updates As IReadOnlyList(Of ChatResponseUpdate)
        ''' <summary>
        ''' A value of -1 means the enumerator is positioned before the first item, so Current
        ''' returns Nothing until the first advance.
        ''' </summary>
        Private _index As Integer = -1
        Private _initialized As Boolean
        Private _completionDispatched As Boolean
        ''' <summary>
        ''' Holds the value returned by HoldChatDelivery. It is released either on failure or in
        ''' DispatchCompletion, and is set to Nothing afterwards so it is never disposed twice.
        ''' </summary>
        Private _designerDelivery As IDisposable

        Public Sub New(owner As ToolsChatClient, messages As IEnumerable(Of ChatMessage), options As ChatOptions, cancellationToken As CancellationToken)
            _owner = owner
            _messages = messages
            _options = options
            _cancellationToken = cancellationToken
            _viewerSnapshot = ReportViewerVoiceContextRegistry.Capture(ResolveChatId(messages))
        End Sub

        Public ReadOnly Property Current As ChatResponseUpdate Implements IAsyncEnumerator(Of ChatResponseUpdate).Current
            Get
                ' Returns Nothing before the first advance, after the last item, or when
                ' initialization never finished.
                If _updates Is Nothing OrElse _index < 0 OrElse _index >= _updates.Count Then
                    Return Nothing
                End If

                Return _updates(_index)
            End Get
        End Property

        Public Function MoveNextAsync() As ValueTask(Of Boolean) Implements IAsyncEnumerator(Of ChatResponseUpdate).MoveNextAsync
            Return New ValueTask(Of Boolean)(MoveNextCoreAsync())
        End Function

        Private Async Function MoveNextCoreAsync() As Task(Of Boolean)
            ' Both checks run on every call, not only the first, so cancellation stops replay even
            ' after the updates are buffered.
            _cancellationToken.ThrowIfCancellationRequested()
            _viewerSnapshot?.ThrowIfSuperseded()

            ' Initialization runs once; later calls only advance the index.
            If Not _initialized Then
                Dim resolvedChatId = ResolveChatId(_messages)
                ' May be Nothing, in which case the delivery hold falls back to
                ' BridgitChatType.Bridgit.
                Dim scopedSettings = ResolveScopedSettings(resolvedChatId)

                Try
                    ' A non-Nothing routed response skips the serialized call entirely, and no
                    ' delivery hold is taken.
                    Dim response = Await _owner.RouteWorkContextAsync(_messages, _cancellationToken).ConfigureAwait(False)
                    If response Is Nothing Then
                        ' The hold is taken before the serialized call starts and is kept until
                        ' completion is dispatched.
                        _designerDelivery = DesignerVoiceWorkflowQueue.HoldChatDelivery(
                            resolvedChatId,
                            If(scopedSettings Is Nothing, BridgitChatType.Bridgit, scopedSettings.ChatType))
                        response = Await _owner.GetSerializedResponseAsync(_messages, _options, _cancellationToken, False, True).ConfigureAwait(False)
                    End If
                    ' Re-checked after the awaits, so a snapshot that fails its check while
                    ' waiting throws before any updates are built.
                    _viewerSnapshot?.ThrowIfSuperseded()
                    _updates = BuildBufferedUpdates(response)
                    _initialized = True
                Catch
                    ' Releases the hold on any exception and then rethrows. _initialized stays
                    ' False, so a later MoveNextAsync would run initialization again.
                    _designerDelivery?.Dispose()
                    _designerDelivery = Nothing
                    Throw
                End Try
            End If

            If _updates Is Nothing Then
                DispatchCompletion()
                Return False
            End If

            ' With one update, the first call moves the index to 0 and returns True. The second
            ' call moves it to 1, which is not below the count of 1, so it dispatches completion
            ' and returns False. An empty list ends on the first call.
            _index += 1
            Dim hasCurrent = _index < _updates.Count
            If Not hasCurrent Then
                DispatchCompletion()
            End If

            Return hasCurrent
        End Function

        ''' <summary>
        ''' Dispatches completion even when the caller stops early, and the guard flag prevents a
        ''' second dispatch after normal completion.
        ''' </summary>
        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
            DispatchCompletion()
            Return New ValueTask()
        End Function

        Private Sub DispatchCompletion()
            If _completionDispatched Then
                Return
            End If

            _completionDispatched = True
            _designerDelivery?.Dispose()
            _designerDelivery = Nothing
            ' The chat id is resolved again from the messages rather than stored.
            Dim resolvedChatId = ResolveChatId(_messages)
            _owner.DispatchQueuedVoiceWorkflowAfterResponse(resolvedChatId)
        End Sub

        Private Shared Function BuildBufferedUpdates(response As ChatResponse) As IReadOnlyList(Of ChatResponseUpdate)
            ' A response that is Nothing, or whose text is empty or whitespace, yields an empty
            ' list, so enumeration ends on the first move.
            If response Is Nothing Then
                Return Array.Empty(Of ChatResponseUpdate)()
            End If

            Dim responseText = If(response.Text, "")
            If String.IsNullOrWhiteSpace(responseText) Then
                Return Array.Empty(Of ChatResponseUpdate)()
            End If

            ' A missing id becomes "local-" followed by 32 hex digits, because the N format drops
            ' the hyphens. The same value is used as both ResponseId and MessageId.
            Dim responseId = If(String.IsNullOrWhiteSpace(response.ResponseId), $"local-{Guid.NewGuid():N}", response.ResponseId)
            ' The whole text goes into one assistant update. Conversation, timestamp, finish
            ' reason and model are copied from the response.
            Dim update As New ChatResponseUpdate(ChatRole.Assistant, responseText) With {
                .AuthorName = "Assistant",
                .ResponseId = responseId,
                .MessageId = responseId,
                .ConversationId = response.ConversationId,
                .CreatedAt = response.CreatedAt,
                .FinishReason = response.FinishReason,
                .ModelId = response.ModelId
            }

            Return {update}
        End Function
    End Class

    Partial Private NotInheritable Class PreparedStreamingResponseEnumerator
        Implements IAsyncEnumerator(Of ChatResponseUpdate)

        Private ReadOnly _owner As ToolsChatClient
        Private ReadOnly _messages As IEnumerable(Of ChatMessage)
        Private ReadOnly _options As ChatOptions
        Private ReadOnly _cancellationToken As CancellationToken
        ''' <summary>
        ''' Current forwards to this inner enumerator and returns Nothing while it is unset.
        ''' </summary>
        Private _inner As IAsyncEnumerator(Of ChatResponseUpdate)
        Private _initialized As Boolean
        Private _prepared As PreparedChatRequest
        Private ReadOnly _capturedUpdates As New List(Of ChatResponseUpdate)()
        Private _reportBuilderSqlApplied As Boolean
        Private _sessionCommitted As Boolean
        ''' <summary>
        ''' Starts as InProgress until the stream reaches an outcome.
        ''' </summary>
        Private _outcome As StreamOutcome = StreamOutcome.InProgress
        Private _outcomeLogged As Boolean
        Private _disposed As Boolean

        Public Sub New(owner As ToolsChatClient, messages As IEnumerable(Of ChatMessage), options As ChatOptions, cancellationToken As CancellationToken)
            _owner = owner
            _messages = messages
            _options = options
            _cancellationToken = cancellationToken
        End Sub

        Public ReadOnly Property Current As ChatResponseUpdate Implements IAsyncEnumerator(Of ChatResponseUpdate).Current
            Get
                If _inner Is Nothing Then
                    Return Nothing
                End If

                Return _inner.Current
            End Get
        End Property

        Public Function MoveNextAsync() As ValueTask(Of Boolean) Implements IAsyncEnumerator(Of ChatResponseUpdate).MoveNextAsync
            ' Every call wraps a new Task in a ValueTask, so the result is never pooled.
            Return New ValueTask(Of Boolean)(MoveNextCoreAsync())
        End Function
    End Class

End Class
