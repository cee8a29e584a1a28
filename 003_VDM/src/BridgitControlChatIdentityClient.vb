' Wraps a chat client so every request carries a conversation id marker. Each call first resolves
' the inner client, failing if this wrapper was disposed or no client is available. It then copies
' the messages and, unless one already holds a complete marker, puts a system message with the
' current chat id at the front.
Imports Microsoft.Extensions.AI

''' <summary>
''' Ensure every Bridgit detached-client request carries the opening Control's conversation
''' identity and resolves the inner DevExpress chat client at invocation time.
''' </summary>
Friend NotInheritable Class BridgitControlChatIdentityClient
    Implements IChatClient

    Private ReadOnly _resolveInner As Func(Of IChatClient)
    Private ReadOnly _resolveChatId As Func(Of String)
    Private _disposed As Integer

    Friend Sub New(resolveInner As Func(Of IChatClient), resolveChatId As Func(Of String))
        _resolveInner = resolveInner
        _resolveChatId = resolveChatId
    End Sub

    Private Function ResolveInner() As IChatClient
        If Threading.Volatile.Read(_disposed) <> 0 Then
            Throw New ObjectDisposedException(NameOf(BridgitControlChatIdentityClient))
        End If
        Dim inner = _resolveInner.Invoke()
        If inner Is Nothing Then
            Throw New InvalidOperationException("The configured Bridgit chat client is unavailable.")
        End If
        Return inner
    End Function

    Private Function WithOwnedIdentity(messages As IEnumerable(Of ChatMessage)) As IEnumerable(Of ChatMessage)
        ' Copying to a new list keeps the insert below from changing the caller's sequence; null
        ' messages count as an empty list.
        Dim owned = If(messages, Enumerable.Empty(Of ChatMessage)()).ToList()
        For Each message In owned
            Dim text = If(message?.Text, String.Empty)
            Dim markerIndex = text.LastIndexOf("[[BRIDGIT_CHAT_ID:", StringComparison.Ordinal)
            ' Only the last marker in each message is checked, and there must be at least one
            ' character before "]]": the prefix is 18 characters long, so "[[BRIDGIT_CHAT_ID:]]"
            ' puts "]]" at +18 and fails, while "[[BRIDGIT_CHAT_ID:7]]" puts it at +19 and passes.
            If markerIndex >= 0 AndAlso text.IndexOf("]]", markerIndex + "[[BRIDGIT_CHAT_ID:".Length, StringComparison.Ordinal) > markerIndex + "[[BRIDGIT_CHAT_ID:".Length Then
                Return owned
            End If
        Next
        Dim chatId = _resolveChatId.
            Invoke()
        ' A blank id cancels the request rather than sending it without an owner.
        If String.IsNullOrWhiteSpace(chatId) Then
            Throw New OperationCanceledException("The Bridgit conversation owner is no longer available.")
        End If
        owned.Insert(0, New ChatMessage(ChatRole.System, $"[[BRIDGIT_CHAT_ID:{chatId}]]"))
        Return owned
    End Function

    Public Function GetResponseAsync(messages As IEnumerable(Of ChatMessage), Optional options As ChatOptions = Nothing, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of ChatResponse) Implements IChatClient.GetResponseAsync
        ' Cancellation is checked before the inner client is resolved or the messages are copied.
        cancellationToken.ThrowIfCancellationRequested()
        Return ResolveInner().GetResponseAsync(WithOwnedIdentity(messages), options, cancellationToken)
    End Function

    Public Function GetStreamingResponseAsync(messages As IEnumerable(Of ChatMessage), Optional options As ChatOptions = Nothing, Optional cancellationToken As Threading.CancellationToken = Nothing) As IAsyncEnumerable(Of ChatResponseUpdate) Implements IChatClient.GetStreamingResponseAsync
        cancellationToken.ThrowIfCancellationRequested()
        Return ResolveInner().GetStreamingResponseAsync(WithOwnedIdentity(messages), options, cancellationToken)
    End Function

    Public Function GetService(serviceType As Type, Optional serviceKey As Object = Nothing) As Object Implements IChatClient.GetService
        ' GetService also goes through ResolveInner, so it throws after Dispose as well.
        Return ResolveInner().GetService(serviceType, serviceKey)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the flag is set; the inner client is not held between calls, so it is left as it
        ' is.
        Threading.Interlocked.Exchange(_disposed, 1)
    End Sub
End Class
