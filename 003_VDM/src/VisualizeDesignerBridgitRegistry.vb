' Routes assistant work for a chat to whichever Visualize Designer host is registered under that
' chat ID, and refuses or drops the work once that host or the chat's latest request has changed.
' Hosts are held only through weak references, so a collected host stops resolving and is pruned
' the next time it is looked up. A caller starts with BeginRequest, which ties a fresh request ID
' to the host seen at that moment. Later calls pass that ID back, and it stays valid only while it
' is the chat's newest ID and the same host instance is still registered. Optional host
' capabilities are found by type checks, with plain-interface fallbacks where the code provides
' them.
Option Compare Text

Imports System.Collections.Concurrent

''' <summary>
''' Transient in-memory mapping from BRIDGIT chat IDs to the visible Visualize Designer window.
''' The registry holds weak references so the live host remains the only owner of its UI controls.
''' </summary>
Friend Module VisualizeDesignerBridgitRegistry

    ''' <summary>
    ''' Keyed by the trimmed chat ID with ordinal comparison. An entry whose target has been
    ''' collected is removed by TryGetHost, which also clears that chat's checkpoints.
    ''' </summary>
    Private ReadOnly Hosts As New ConcurrentDictionary(Of String, WeakReference(Of IVisualizeDesignerBridgitHost))(StringComparer.Ordinal)
    ''' <summary>
    ''' Holds at most one pending request per chat. The stored Host is the instance that was live
    ''' when BeginRequest ran, so a later re-registration with a different instance makes the
    ''' request stale.
    ''' </summary>
    Private ReadOnly Requests As New ConcurrentDictionary(Of String, (RequestId As String, Host As IVisualizeDesignerBridgitHost))(StringComparer.Ordinal)

    Public Function BeginRequest(chatId As String) As String
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then
            Throw New OperationCanceledException("The Visualize Designer is no longer attached to this conversation.")
        End If

        ' Format "N" gives 32 hex digits with no hyphens. Overwriting the entry makes any earlier
        ' ID for this chat stale, so work still running under it fails IsCurrentRequest.
        Dim requestId = Guid.NewGuid().ToString("N")
        Requests(chatId) = (requestId, host)
        Return requestId
    End Function

    ''' <summary>
    ''' A request is current only when every condition holds: a non-empty ID, that ID still stored
    ''' for the chat, a live host, and that host being the very instance captured by BeginRequest.
    ''' </summary>
    Public Function IsCurrentRequest(chatId As String, requestId As String) As Boolean
        Dim request As (RequestId As String, Host As IVisualizeDesignerBridgitHost)
        Dim currentHost As IVisualizeDesignerBridgitHost = Nothing
        ' Under Option Compare Text, the = on the two request IDs is a text comparison that
        ' ignores case. The AndAlso chain stops at the first failed condition.
        Return Not String.IsNullOrEmpty(requestId) AndAlso
            Requests.TryGetValue(chatId, request) AndAlso
            request.RequestId = requestId AndAlso
            TryGetHost(chatId, currentHost) AndAlso
            Object.ReferenceEquals(request.Host, currentHost)
    End Function

    Public Sub EnsureCurrentRequest(chatId As String, requestId As String, cancellationToken As System.Threading.CancellationToken)
        ' The token is checked first, so an explicit cancellation surfaces as itself even when the
        ' request is also stale.
        cancellationToken.ThrowIfCancellationRequested()
        If Not IsCurrentRequest(chatId, requestId) Then
            Throw New OperationCanceledException("The Visualize Designer request or conversation changed.", cancellationToken)
        End If
    End Sub

    ''' <summary>
    ''' Progress is best-effort. A stale request, a missing host, or a host without the progress
    ''' interface all return silently.
    ''' </summary>
    Friend Async Function ReportProgressAsync(chatId As String, statusText As String, requestId As String) As Task
        If Not IsCurrentRequest(chatId, requestId) Then Exit Function
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then Exit Function

        Dim progress = TryCast(host, IVisualizeDesignerProgressHost)
        If progress Is Nothing Then Exit Function
        Try
            ' The predicate lets the host recheck currency after its own awaits. A failure is
            ' logged by exception type name only and is not rethrown.
            Await progress.PublishProgressAsync(statusText, Function() IsCurrentRequest(chatId, requestId)).ConfigureAwait(False)
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "visualize_designer.progress_notification_failed", ex.GetType().Name, "", "")
        End Try
    End Function

    Public Async Function PrepareAsync(chatId As String, contract As VisualizeDesignerAssistantContract, cancellationToken As System.Threading.CancellationToken, requestId As String) As Task(Of VisualizeDesignerApplyResult)
        ' A stale request throws here. A missing host, or one without preview support, instead
        ' yields a failed result flagged StaleState, without throwing.
        EnsureCurrentRequest(chatId, requestId, cancellationToken)
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) OrElse TypeOf host IsNot IVisualizeDesignerPreviewHost Then
            Return New VisualizeDesignerApplyResult() With {
                .ErrorMessage = "The Visualize Designer cannot prepare a rendered candidate.",
                .StaleState = True
            }
        End If
        Return Await DirectCast(host, IVisualizeDesignerPreviewHost).PrepareAsync(contract, cancellationToken, Function() IsCurrentRequest(chatId, requestId)).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Follows the same checks as PrepareAsync. The candidate ID is passed to the host unchanged.
    ''' </summary>
    Public Async Function CommitAsync(chatId As String, candidateId As String, cancellationToken As System.Threading.CancellationToken, requestId As String) As Task(Of VisualizeDesignerApplyResult)
        EnsureCurrentRequest(chatId, requestId, cancellationToken)
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) OrElse TypeOf host IsNot IVisualizeDesignerPreviewHost Then
            Return New VisualizeDesignerApplyResult() With {
                .ErrorMessage = "The Visualize Designer candidate is no longer available.",
                .StaleState = True
            }
        End If
        Return Await DirectCast(host, IVisualizeDesignerPreviewHost).CommitAsync(candidateId, cancellationToken, Function() IsCurrentRequest(chatId, requestId)).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' No request check is made, so a candidate can be discarded even after its request has gone
    ''' stale. Without a preview host, nothing happens.
    ''' </summary>
    Public Sub Discard(chatId As String, candidateId As String)
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If TryGetHost(chatId, host) AndAlso TypeOf host Is IVisualizeDesignerPreviewHost Then
            DirectCast(host, IVisualizeDesignerPreviewHost).Discard(candidateId)
        End If
    End Sub

    ''' <summary>
    ''' A blank key or a null host is ignored. Otherwise the new weak reference replaces any earlier
    ''' one, which makes requests captured against the old host stale.
    ''' </summary>
    Public Sub Register(chatId As String, host As IVisualizeDesignerBridgitHost)
        Dim key = If(chatId, "").Trim()
        If Not String.IsNullOrWhiteSpace(key) AndAlso host IsNot Nothing Then
            Hosts(key) = New WeakReference(Of IVisualizeDesignerBridgitHost)(host)
            ' Runs after the host is stored, so voice work resumed for this chat can already
            ' resolve it through TryGetHost.
            DesignerVoiceWorkflowQueue.ResumePending(key)
        End If
    End Sub

    ''' <summary>
    ''' Returns a predicate that stays true only while the host found now is still the one
    ''' registered for the chat. If no host is found, owner is left unchanged and the predicate is
    ''' always false.
    ''' </summary>
    Friend Function CaptureVoiceOwner(chatId As String, Optional ByRef owner As Object = Nothing) As Func(Of Boolean)
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then Return Function() False
        owner = host
        Return Function()
                   Dim currentHost As IVisualizeDesignerBridgitHost = Nothing
                   Return TryGetHost(chatId, currentHost) AndAlso Object.ReferenceEquals(host, currentHost)
               End Function
    End Function

    ''' <summary>
    ''' When a host is given, nothing is removed if a different live host now holds the key. This
    ''' keeps an older window's teardown from evicting a newer registration; a dead or missing entry
    ''' is still cleared.
    ''' </summary>
    Public Sub Remove(chatId As String, Optional host As IVisualizeDesignerBridgitHost = Nothing)
        Dim key = If(chatId, "").Trim()
        If String.IsNullOrWhiteSpace(key) Then Exit Sub

        If host IsNot Nothing Then
            Dim current As WeakReference(Of IVisualizeDesignerBridgitHost) = Nothing
            Dim currentHost As IVisualizeDesignerBridgitHost = Nothing
            If Hosts.TryGetValue(key, current) AndAlso current IsNot Nothing AndAlso current.TryGetTarget(currentHost) AndAlso
               currentHost IsNot Nothing AndAlso Not Object.ReferenceEquals(currentHost, host) Then
                Exit Sub
            End If
        End If

        Dim [ref] As WeakReference(Of IVisualizeDesignerBridgitHost) = Nothing
        Hosts.TryRemove(key, [ref])
        ' Clears the chat's pending request and its checkpoints as well, so no later call can
        ' match an old request ID.
        Requests.TryRemove(key, Nothing)
        VisualizeDesignerConversationCheckpointRegistry.Remove(key)
    End Sub

    ''' <summary>
    ''' Uses a default context request.
    ''' </summary>
    Public Function TryBuildContext(chatId As String, ByRef context As String) As Boolean
        Return TryBuildContext(chatId, New VisualizeDesignerContextRequest(), context)
    End Function

    ''' <summary>
    ''' Returns False when there is no host, when the host throws, or when the text is blank. In the
    ''' blank case, context still holds whatever the host returned.
    ''' </summary>
    Public Function TryBuildContext(chatId As String, request As VisualizeDesignerContextRequest, ByRef context As String) As Boolean
        context = ""
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then Return False

        Try
            context = If(host.BuildVisualizeDesignerBridgitContext(If(request, New VisualizeDesignerContextRequest())), "")
            Return Not String.IsNullOrWhiteSpace(context)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only for a non-null revision with a non-blank Revision. If the host throws, revision
    ''' stays Nothing.
    ''' </summary>
    Public Function TryGetStateRevision(chatId As String, ByRef revision As DashboardStateRevision) As Boolean
        revision = Nothing
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then Return False

        Try
            revision = host.GetVisualizeDesignerStateRevision()
            Return revision IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(revision.Revision)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The name is trimmed, and a null name becomes an empty string, so a whitespace-only name
    ''' counts as missing.
    ''' </summary>
    Public Function TryGetConnectionName(chatId As String, ByRef connectionName As String) As Boolean
        connectionName = ""
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then Return False

        Try
            connectionName = If(host.GetVisualizeDesignerConnectionName(), "").Trim()
            Return Not String.IsNullOrWhiteSpace(connectionName)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When requestId is empty, only host identity guards the apply, since the request check is
    ''' skipped. A missing host returns a failed result, but a cancelled token throws.
    ''' </summary>
    Public Async Function ApplyAsync(
        chatId As String,
        contract As VisualizeDesignerAssistantContract,
        Optional cancellationToken As System.Threading.CancellationToken = Nothing,
        Optional requestId As String = "") As Task(Of VisualizeDesignerApplyResult)
        cancellationToken.ThrowIfCancellationRequested()
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If Not TryGetHost(chatId, host) Then
            Return New VisualizeDesignerApplyResult() With {
                .Success = False,
                .ErrorMessage = "The Visualize Designer is no longer available for this chat."
            }
        End If

        ' Captures the host resolved above, so a re-registration between now and the apply makes
        ' this predicate false.
        Dim isCurrent As Func(Of Boolean) = Function()
                                                Dim currentHost As IVisualizeDesignerBridgitHost = Nothing
                                                Return (String.IsNullOrEmpty(requestId) OrElse IsCurrentRequest(chatId, requestId)) AndAlso
                                                    TryGetHost(chatId, currentHost) AndAlso
                                                    Object.ReferenceEquals(currentHost, host)
                                            End Function
        ' A cancellable host receives the token and the predicate and does its own checks during
        ' the apply.
        Dim cancellable = TryCast(host, IVisualizeDesignerCancellableHost)
        If cancellable IsNot Nothing Then
            Return Await cancellable.ApplyVisualizeDesignerContractAsync(contract, cancellationToken, isCurrent).ConfigureAwait(False)
        End If
        ' The fallback interface takes neither token nor predicate, so cancellation and currency
        ' are checked once here, just before the call.
        cancellationToken.ThrowIfCancellationRequested()
        If Not isCurrent() Then
            Return New VisualizeDesignerApplyResult() With {
                .Success = False,
                .ErrorMessage = "The Visualize Designer host changed before applying the plan."
            }
        End If
        Return Await host.ApplyVisualizeDesignerContractAsync(contract).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' With a request ID, a stale request throws. Without a host, the answer is dropped silently.
    ''' </summary>
    Public Async Function PublishAnswerAsync(
        chatId As String,
        answer As String,
        Optional requestId As String = "",
        Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Task
        If Not String.IsNullOrEmpty(requestId) Then EnsureCurrentRequest(chatId, requestId, cancellationToken)
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If TryGetHost(chatId, host) Then
            ' The request-aware path publishes the answer with no contract or result. The fallback
            ' path sends an empty string in place of a null answer.
            If Not String.IsNullOrEmpty(requestId) AndAlso TypeOf host Is IVisualizeDesignerRequestPublicationHost Then
                Await DirectCast(host, IVisualizeDesignerRequestPublicationHost).PublishAsync(answer, Nothing, Nothing,
                    cancellationToken, Function() IsCurrentRequest(chatId, requestId)).ConfigureAwait(False)
            Else
                Await host.PublishVisualizeDesignerAnswerAsync(If(answer, "")).ConfigureAwait(False)
            End If
        End If
    End Function

    ''' <summary>
    ''' Mirrors PublishAnswerAsync, but sends a contract and result with no answer text.
    ''' </summary>
    Public Async Function PublishResultAsync(
        chatId As String,
        contract As VisualizeDesignerAssistantContract,
        result As VisualizeDesignerApplyResult,
        Optional requestId As String = "",
        Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Task
        If Not String.IsNullOrEmpty(requestId) Then EnsureCurrentRequest(chatId, requestId, cancellationToken)
        Dim host As IVisualizeDesignerBridgitHost = Nothing
        If TryGetHost(chatId, host) Then
            If Not String.IsNullOrEmpty(requestId) AndAlso TypeOf host Is IVisualizeDesignerRequestPublicationHost Then
                Await DirectCast(host, IVisualizeDesignerRequestPublicationHost).PublishAsync(Nothing, contract, result,
                    cancellationToken, Function() IsCurrentRequest(chatId, requestId)).ConfigureAwait(False)
            Else
                Await host.PublishVisualizeDesignerResultAsync(contract, result).ConfigureAwait(False)
            End If
        End If
    End Function

    ''' <summary>
    ''' Blank or null chat IDs never resolve. A missing entry, an empty reference, or a collected
    ''' target all return False with host set to Nothing.
    ''' </summary>
    Private Function TryGetHost(chatId As String, ByRef host As IVisualizeDesignerBridgitHost) As Boolean
        host = Nothing
        Dim key = If(chatId, "").Trim()
        If String.IsNullOrWhiteSpace(key) Then
            Return False
        End If

        Dim [ref] As WeakReference(Of IVisualizeDesignerBridgitHost) = Nothing
        If Not Hosts.TryGetValue(key, [ref]) OrElse [ref] Is Nothing OrElse Not [ref].TryGetTarget(host) OrElse host Is Nothing Then
            ' Removing the exact key and value pair deletes the entry only if it still holds this
            ' same dead reference. A registration made concurrently with a new reference survives,
            ' and checkpoints are cleared only when this call did the removal.
            If [ref] IsNot Nothing AndAlso DirectCast(Hosts, System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of String, WeakReference(Of IVisualizeDesignerBridgitHost)))).Remove(
                New System.Collections.Generic.KeyValuePair(Of String, WeakReference(Of IVisualizeDesignerBridgitHost))(key, [ref])) Then
                VisualizeDesignerConversationCheckpointRegistry.Remove(key)
            End If
            Return False
        End If
        Return True
    End Function

End Module
