' Runs one background Responses request for a designer chat session from submission or a saved
' request ID until it reaches a terminal status. CreateAsync submits through an IChatClient, then
' stores and persists the returned ID under the session lock before any polling. ResumeAsync
' restarts from that stored ID, first sending a cancel if one was requested earlier. Both then
' hand off to FinishAsync, which polls through RetrieveAsync until the status is terminal, while
' ObserveAsync wraps each long call with heartbeat progress and ownership checks. Option Compare
' Text makes the status and ID string comparisons case-insensitive.
Option Compare Text

Imports System.ClientModel
Imports System.Net.Http
Imports Microsoft.Extensions.AI
Imports OpenAI.Responses

''' <summary>Owns a durable Responses operation from a request ID through its terminal state.</summary>
Friend NotInheritable Class DesignerBackgroundResponse
    ''' <summary>
    ''' Shared by every instance: this is the wait between status polls in FinishAsync and the base
    ''' step for RetrieveAsync's growing retry delay.
    ''' </summary>
    Friend Shared Property PollInterval As TimeSpan = TimeSpan.FromSeconds(2)
    ''' <summary>
    ''' Sets how often ObserveAsync reports progress while one call is running, and the shortest gap
    ''' between repeated same-status messages in FinishAsync.
    ''' </summary>
    Friend Shared Property HeartbeatInterval As TimeSpan = TimeSpan.FromSeconds(15)

    Private ReadOnly ChatId As String
    Private ReadOnly State As DesignerResponseChain.Session
    Private ReadOnly Sdk As ResponsesClient
    ''' <summary>
    ''' Ownership check called before polls and on each heartbeat; IsOwned reads an
    ''' OperationCanceledException from it as lost ownership.
    ''' </summary>
    Private ReadOnly Ensure As Action(Of Threading.CancellationToken)
    ''' <summary>
    ''' Optional progress sink; when it is Nothing, NotifyAsync does nothing.
    ''' </summary>
    Private ReadOnly Progress As Func(Of String, Task)

    Friend Sub New(id As String, chatSession As DesignerResponseChain.Session, client As ResponsesClient, ensureOwned As Action(Of Threading.CancellationToken), report As Func(Of String, Task))
        Me.ChatId = id
        Me.State = chatSession
        Me.Sdk = client
        Me.Ensure = ensureOwned
        Me.Progress = report
    End Sub

    Private Async Function NotifyAsync(message As String) As Task
        If Progress Is Nothing Then Return
        Await Progress(message).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Formats whole minutes, then zero-padded seconds, without wrapping minutes at 60. For
    ''' example, 125 seconds gives "2:05" and 3725 seconds gives "62:05".
    ''' </summary>
    Private Function Elapsed(pending As DesignerPendingResponse) As String
        Dim elapsedTime = DateTimeOffset.UtcNow - pending.StartedUtc
        Return $"{CInt(Math.Floor(elapsedTime.TotalMinutes))}:{elapsedTime.Seconds:00}"
    End Function

    ''' <summary>
    ''' A stored description wins; otherwise the Review flag picks between the two fixed phase
    ''' texts.
    ''' </summary>
    Private Shared Function Activity(pending As DesignerPendingResponse) As String
        If Not String.IsNullOrWhiteSpace(pending.ActivityDescription) Then Return pending.ActivityDescription
        Return If(pending.Review, "Checking the report preview against your request", "Preparing your requested design changes")
    End Function

    ''' <summary>
    ''' Starts the call with a linked token and waits in HeartbeatInterval slices. When a slice ends
    ''' before the call finishes, ownership is rechecked and an elapsed-time message is sent. Any
    ''' exception cancels the linked token, so the underlying request stops instead of running on
    ''' unobserved.
    ''' </summary>
    Private Async Function ObserveAsync(Of T)(start As Func(Of Threading.CancellationToken, Task(Of T)), message As String, pending As DesignerPendingResponse, token As Threading.CancellationToken) As Task(Of T)
        Using linked = Threading.CancellationTokenSource.CreateLinkedTokenSource(token)
            Dim operation = start(linked.Token)
            Try
                While Not operation.IsCompleted
                    ' The delay uses the caller's token, so cancellation also ends the wait early
                    ' and leads straight to the ownership check.
                    Dim completed = Await Task.WhenAny(operation, Task.Delay(HeartbeatInterval, token)).ConfigureAwait(False)
                    If completed Is operation Then Exit While
                    Ensure(token)
                    Await NotifyAsync(message & " (" & Elapsed(pending) & " elapsed for this step)").ConfigureAwait(False)
                End While
                Return Await operation.ConfigureAwait(False)
            Catch
                linked.Cancel()
                ' Reading Exception on a later fault marks it as observed, so an abandoned call
                ' does not raise an unobserved task exception.
                operation.ContinueWith(Sub(faulted As Task)
                                           Dim ignored = faulted.Exception
                                       End Sub, Threading.CancellationToken.None, TaskContinuationOptions.NotOnRanToCompletion Or TaskContinuationOptions.NotOnCanceled Or TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
                Throw
            End Try
        End Using
    End Function

    ''' <summary>Stores a response ID before waiting, so transport failures cannot orphan work.</summary>
    Friend Async Function CreateAsync(client As IChatClient, messages As IEnumerable(Of ChatMessage), options As ChatOptions, pending As DesignerPendingResponse, token As Threading.CancellationToken) As Task(Of Microsoft.Extensions.AI.ChatResponse)
        ' The ambient diagnostics values are saved here and restored in Finally, so transport
        ' logging during this call is tagged with this chat and operation without leaking into the
        ' caller's context.
        Dim previousChat = DesignerTransportDiagnostics.Current.Value
        Dim previousOperation = DesignerTransportDiagnostics.OperationId.Value
        DesignerTransportDiagnostics.Current.Value = ChatId
        DesignerTransportDiagnostics.OperationId.Value = pending.OperationId
        Try
            Await NotifyAsync("Bridgit is preparing your request: " & Activity(pending)).ConfigureAwait(False)
            Dim response = Await ObserveAsync(Function(ct) client.GetResponseAsync(messages, options, ct), "Bridgit is preparing your request: " & Activity(pending), pending, token).ConfigureAwait(False)
            Dim result = TryCast(response.RawRepresentation, ResponseResult)
            ' Without a provider ID the request cannot be resumed later. It fails here rather than
            ' being sent again, which could duplicate work.
            If result Is Nothing OrElse String.IsNullOrWhiteSpace(result.Id) Then Throw New DesignerProviderException("OpenAI acceptance could not be confirmed. Bridgit has not resent the request; start a new chat to explicitly retry.", Nothing, Nothing)
            ' The ID is recorded and persisted before FinishAsync starts polling. A crash or
            ' transport error after this point can then be recovered through ResumeAsync.
            SyncLock State.SyncRoot
                pending.ResponseId = result.Id
                DesignerPendingStore.Save(ChatId)
            End SyncLock
            LogStatus(result, pending)
            Return Await FinishAsync(result, pending, token).ConfigureAwait(False)
        Catch ex As ClientResultException When ex.Status = 400 OrElse ex.Status = 401 OrElse ex.Status = 403 OrElse ex.Status = 404 OrElse ex.Status = 429
            If String.IsNullOrWhiteSpace(pending.ResponseId) Then ClearPending(pending)
            Throw
        Catch ex As OperationCanceledException When token.IsCancellationRequested OrElse Not IsOwned()
            AwaitCancel(pending)
            Throw
        Catch ex As Exception When String.IsNullOrWhiteSpace(pending.ResponseId) AndAlso TypeOf ex IsNot DesignerProviderException
            Throw New DesignerProviderException("OpenAI did not confirm acceptance of this request. Bridgit has not resent it, to avoid duplicate work or charges. Start a new chat to explicitly try again.", ex, Nothing)
        Finally
            DesignerTransportDiagnostics.Current.Value = previousChat
            DesignerTransportDiagnostics.OperationId.Value = previousOperation
        End Try
    End Function

    Private Sub LogStatus(response As ResponseResult, pending As DesignerPendingResponse)
        BridgitChatLogger.LogEvent(ChatId, "designer.provider_status", New With {.ResponseId = response.Id, .OperationId = pending.OperationId, .Phase = If(pending.Review, "review", "design"), .Description = Activity(pending), .Status = StatusName(response), .ElapsedMs = (DateTimeOffset.UtcNow - pending.StartedUtc).TotalMilliseconds}, "", "")
    End Sub

    ''' <summary>
    ''' Maps statuses to the strings FinishAsync switches on. Anything else becomes "unknown", which
    ''' FinishAsync rejects.
    ''' </summary>
    Private Shared Function StatusName(response As ResponseResult) As String
        If response.Status = ResponseStatus.Queued Then Return "queued"
        If response.Status = ResponseStatus.InProgress Then Return "in_progress"
        If response.Status = ResponseStatus.Completed Then Return "completed"
        If response.Status = ResponseStatus.Cancelled Then Return "cancelled"
        If response.Status = ResponseStatus.Failed Then Return "failed"
        If response.Status = ResponseStatus.Incomplete Then Return "incomplete"
        Return "unknown"
    End Function

    ''' <summary>Resumes a durable request only through its returned request ID.</summary>
    Friend Async Function ResumeAsync(pending As DesignerPendingResponse, token As Threading.CancellationToken) As Task(Of Microsoft.Extensions.AI.ChatResponse)
        ' Resuming requires a stored ID. Without one, the request is never resubmitted.
        If String.IsNullOrWhiteSpace(pending.ResponseId) Then
            Throw New DesignerProviderException("The previous submission's acceptance is unknown. Bridgit will not automatically resend it. Start a new chat to explicitly retry.", Nothing, Nothing)
        End If
        Dim previousChat = DesignerTransportDiagnostics.Current.Value
        Dim previousOperation = DesignerTransportDiagnostics.OperationId.Value
        DesignerTransportDiagnostics.Current.Value = ChatId
        DesignerTransportDiagnostics.OperationId.Value = pending.OperationId
        Try
            Await NotifyAsync("Bridgit is resuming your existing request: " & Activity(pending)).ConfigureAwait(False)
            ' A cancel flag persisted by an earlier AwaitCancel is honoured first, with its own
            ' 30-second limit. The poll that follows reports whatever status the job actually
            ' reached.
            If pending.CancelRequested Then
                Try
                    Using cancelToken As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(30))
                        Await Sdk.CancelResponseAsync(pending.ResponseId, cancelToken.Token).ConfigureAwait(False)
                    End Using
                Catch ex As Exception
                    ' A job that already ended cannot be cancelled; polling below reports its real status.
                    BridgitChatLogger.LogEvent(ChatId, "designer.provider_cancel_unconfirmed", New With {.ResponseId = pending.ResponseId, .ErrorType = ex.GetType().Name}, "", "")
                End Try
            End If
            Dim response = Await RetrieveAsync(pending, token).ConfigureAwait(False)
            Return Await FinishAsync(response, pending, token).ConfigureAwait(False)
        Catch ex As OperationCanceledException When token.IsCancellationRequested OrElse Not IsOwned()
            AwaitCancel(pending)
            Throw
        Finally
            DesignerTransportDiagnostics.Current.Value = previousChat
            DesignerTransportDiagnostics.OperationId.Value = previousOperation
        End Try
    End Function

    ''' <summary>
    ''' Calls the ownership check with no token, so only an ownership failure, not caller
    ''' cancellation, can make it return False.
    ''' </summary>
    Private Function IsOwned() As Boolean
        Try
            Ensure(Threading.CancellationToken.None)
            Return True
        Catch ex As OperationCanceledException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes up to three status reads. After failures it waits PollInterval times the attempt
    ''' number, which is 2 s and then 4 s with the default. A third retryable failure throws while
    ''' keeping the saved ID.
    ''' </summary>
    Private Async Function RetrieveAsync(pending As DesignerPendingResponse, token As Threading.CancellationToken) As Task(Of ResponseResult)
        For attempt = 1 To 3
            Dim observed As Exception = Nothing
            Ensure(token)
            BridgitChatLogger.LogEvent(ChatId, "designer.provider_poll", New With {.ResponseId = pending.ResponseId, .Attempt = attempt, .OperationId = pending.OperationId}, "", "")
            Try
                Dim current = Await ObserveAsync(Function(ct) Sdk.GetResponseAsync(pending.ResponseId, ct), "Bridgit is checking your request's progress: " & Activity(pending), pending, token).ConfigureAwait(False)
                ' A different ID means the saved job was not matched. The stored pending entry is
                ' left untouched.
                If current.Value.Id <> pending.ResponseId Then Throw New DesignerProviderException("OpenAI returned a different request ID while recovering the saved job. Your Designer draft has not been changed.", Nothing, Nothing)
                Return current.Value
            Catch ex As ClientResultException When ex.Status = 404
                ' A 404 means the job can no longer be fetched, so the pending entry is cleared
                ' and further polling stops.
                ClearPending(pending)
                Throw New DesignerProviderException("The saved OpenAI request is no longer available. Its result could not be recovered and your Designer draft has not been changed. Send the request again to explicitly retry; Bridgit has not automatically resubmitted it.", ex, Nothing)
            Catch ex As ClientResultException When ex.Status = 401 OrElse ex.Status = 403
                Throw New DesignerProviderException("OpenAI could not authorize access to the saved request. Check the original API account/project and retry here to recover it. No new request has been submitted.", ex, Nothing)
            Catch ex As Exception When Not token.IsCancellationRequested AndAlso Retryable(ex)
                observed = ex
            End Try
            BridgitChatLogger.LogEvent(ChatId, "designer.provider_poll_retry", New With {.ResponseId = pending.ResponseId, .Attempt = attempt, .ErrorType = observed.GetType().Name}, "", "")
            If attempt = 3 Then Throw New DesignerProviderException("OpenAI status is temporarily unavailable. The request ID is saved; retry here to recover that request before any new submission. Your Designer draft has not been changed.", observed, Nothing)
            Await NotifyAsync("Bridgit is reconnecting to your existing request: " & Activity(pending)).ConfigureAwait(False)
            Await Task.Delay(TimeSpan.FromTicks(PollInterval.Ticks * attempt), token).ConfigureAwait(False)
        Next
        Throw New InvalidOperationException()
    End Function

    ''' <summary>
    ''' Retries 408, 429 and 5xx provider responses, plus IO, HTTP and cancellation exceptions.
    ''' RetrieveAsync only retries a cancellation when the caller's token was not the cause, such as
    ''' an HTTP timeout.
    ''' </summary>
    Private Shared Function Retryable(ex As Exception) As Boolean
        Dim providerFailure = TryCast(ex, ClientResultException)
        If providerFailure IsNot Nothing Then Return providerFailure.Status = 408 OrElse providerFailure.Status = 429 OrElse providerFailure.Status >= 500
        Return TypeOf ex Is IO.IOException OrElse TypeOf ex Is HttpRequestException OrElse TypeOf ex Is OperationCanceledException
    End Function

    ''' <summary>
    ''' Loops until the status is terminal, fetching a fresh result through RetrieveAsync after each
    ''' non-terminal pass.
    ''' </summary>
    Private Async Function FinishAsync(response As ResponseResult, pending As DesignerPendingResponse, token As Threading.CancellationToken) As Task(Of Microsoft.Extensions.AI.ChatResponse)
        Dim lastStatus = ""
        Dim lastTransition As DateTimeOffset = DateTimeOffset.MinValue
        While True
            Dim status = StatusName(response)
            ' Usage is recorded for terminal results before the ownership check, so provider usage
            ' is logged even if ownership was lost.
            If status <> "queued" AndAlso status <> "in_progress" Then
                Try
                    BridgitChatLogger.RecordChatResponseUsage(ChatId, response.AsChatResponse(New CreateResponseOptions()), "designer_provider_response", If(pending.Review, "review", "design"))
                Catch
                    ' Telemetry cannot alter a completed provider result.
                End Try
            End If
            Ensure(token)
            If status <> "queued" AndAlso status <> "in_progress" Then LogStatus(response, pending)
            ' Non-terminal progress is logged and reported when the status changes, and otherwise
            ' at most once per HeartbeatInterval. Because lastStatus starts empty, the first pass
            ' always reports.
            If (status = "queued" OrElse status = "in_progress") AndAlso (status <> lastStatus OrElse DateTimeOffset.UtcNow - lastTransition >= HeartbeatInterval) Then
                LogStatus(response, pending)
                Dim stage = If(status = "queued", "Bridgit is waiting to begin: ", "Bridgit is working on your request: ") & Activity(pending)
                Await NotifyAsync(stage & " (" & Elapsed(pending) & " elapsed for this step)").ConfigureAwait(False)
                lastStatus = status
                lastTransition = DateTimeOffset.UtcNow
            End If
            Select Case status
                ' The completed result is converted with the stored parent ID as its previous
                ' response ID.
                Case "completed" : Return response.AsChatResponse(New CreateResponseOptions With {.PreviousResponseId = pending.Parent})
                ' A cancelled job clears the pending entry and returns Nothing, so callers must
                ' handle a null response.
                Case "cancelled" : ClearPending(pending) : Return Nothing
                ' Failed and incomplete jobs are logged with the provider's error code, cleared,
                ' and raised with the provider's message when one exists.
                Case "failed", "incomplete"
                    BridgitChatLogger.LogEvent(ChatId, "designer.provider_terminal_error", New With {.ResponseId = response.Id, .Status = status, .ErrorCode = response.[Error]?.Code.ToString(), .Response = BridgitChatLogger.DescribeResponse(response.AsChatResponse(New CreateResponseOptions()))}, "", "")
                    ClearPending(pending)
                    Throw New DesignerProviderException("OpenAI ended the request with status '" & status & "'. Your Designer draft has not been changed. " & If(response.[Error]?.Message, "Retry with the saved conversation to continue."), Nothing, response.[Error]?.Code.ToString())
                ' Only these two statuses reach the next fetch; every other case returns or
                ' throws.
                Case "queued", "in_progress" : Await Task.Delay(PollInterval, token).ConfigureAwait(False)
                Case Else
                    Throw New DesignerProviderException("OpenAI returned an unrecognized request status. The request ID is saved; retry here to recover it before creating new work.", Nothing, Nothing)
            End Select
            response = Await RetrieveAsync(pending, token).ConfigureAwait(False)
        End While
    End Function

    ''' <summary>
    ''' Clears the session's pending slot only if it still holds this entry, so a newer request is
    ''' not dropped. The store is saved only while the session is still current for the chat.
    ''' </summary>
    Private Sub ClearPending(pending As DesignerPendingResponse)
        SyncLock State.SyncRoot
            If State.Pending Is pending Then State.Pending = Nothing
            If DesignerResponseChain.IsSessionCurrent(ChatId, State) Then DesignerPendingStore.Save(ChatId)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The flag is persisted first, so a later ResumeAsync still sends the cancel if the attempt
    ''' below fails. CancelAsync is not awaited, so the caller's exception is rethrown without
    ''' waiting on the provider.
    ''' </summary>
    Private Sub AwaitCancel(pending As DesignerPendingResponse)
        SyncLock State.SyncRoot
            pending.CancelRequested = True
            If DesignerResponseChain.IsSessionCurrent(ChatId, State) Then DesignerPendingStore.Save(ChatId)
        End SyncLock
        CancelAsync(pending)
    End Sub

    ''' <summary>
    ''' Does nothing without an ID and allows up to 30 seconds for the cancel call. The pending
    ''' entry is cleared only when the provider confirms Cancelled, and any failure is only logged.
    ''' </summary>
    Private Async Function CancelAsync(pending As DesignerPendingResponse) As Task
        Try
            If String.IsNullOrWhiteSpace(pending.ResponseId) Then
                Return
            End If
            Using token As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(30))
                Dim response = Await Sdk.CancelResponseAsync(pending.ResponseId, token.Token).ConfigureAwait(False)
                Try
                    BridgitChatLogger.RecordChatResponseUsage(ChatId, response.Value.AsChatResponse(New CreateResponseOptions()), "designer_provider_cancel", If(pending.Review, "review", "design"))
                Catch
                    ' Telemetry cannot mask confirmed cancellation.
                End Try
                LogStatus(response.Value, pending)
                If response.Value.Status = ResponseStatus.Cancelled Then ClearPending(pending)
            End Using
        Catch ex As Exception
            BridgitChatLogger.LogEvent(ChatId, "designer.provider_cancel_unconfirmed", New With {.ResponseId = pending.ResponseId, .ErrorType = ex.GetType().Name}, "", "")
        End Try
    End Function
End Class
