' Tracks one pending forward per chat and marks the chat message that carries it so callers can
' hide it. BeginForward records the expected request text and filename reply and returns a
' disposable scope. Observe scans the chat's messages until that pattern appears, then tags the
' latest request message in a weak table. IsTransportMessage reports that tag. Disposing the scope
' ends the pending entry, but a message already tagged stays tagged.
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports DevExpress.AIIntegration.Blazor.Chat

Friend Module BridgitForwardedSavePresentation

    Private ReadOnly Hidden As New ConditionalWeakTable(Of BlazorChatMessage, HiddenMessage)()
    Private ReadOnly Pending As New ConcurrentDictionary(Of String, ForwardScope)(StringComparer.Ordinal)

    Friend Function BeginForward(chatId As String, request As String, filenameReply As String) As IDisposable
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(request) OrElse String.IsNullOrWhiteSpace(filenameReply) Then
            Return Nothing
        End If

        Dim scope As New ForwardScope With {
            .ChatId = chatId,
            .Request = request,
            .Reply = filenameReply
        }
        ' A second forward for the same chat replaces the first.
        Pending(chatId) = scope
        Return scope
    End Function

    Friend Sub Observe(chatId As String, messages As IEnumerable(Of BlazorChatMessage))
        Dim pendingForward As ForwardScope = Nothing
        ' Once a scope has matched a message, later scans for that chat do nothing.
        If String.IsNullOrWhiteSpace(chatId) OrElse Not Pending.TryGetValue(chatId, pendingForward) OrElse pendingForward.Message IsNot Nothing Then Return

        Dim visibleMessages = If(messages, Enumerable.Empty(Of BlazorChatMessage)()).
            Where(Function(message) message IsNot Nothing AndAlso message.Role = ChatMessageRole.User).
            ToArray()

        ' At least three user messages are needed: an earlier copy of the request, the reply, then
        ' the request again.
        If visibleMessages.Length < 3 Then Return

        Dim request = visibleMessages(visibleMessages.Length - 1)
        Dim reply = visibleMessages(visibleMessages.Length - 2)
        ' Both checks are exact ordinal matches. For messages [request, reply, request] both pass.
        ' For [request, reply, other] the scan stops here.
        If Not String.Equals(request.Content, pendingForward.Request, StringComparison.Ordinal) OrElse Not String.Equals(reply.Content, pendingForward.Reply, StringComparison.Ordinal) Then
            Return
        End If

        ' The request text must also appear before the last two messages.
        If Not visibleMessages.Take(visibleMessages.Length - 2).Any(Function(message) String.Equals(message.Content, pendingForward.Request, StringComparison.Ordinal)) Then
            Return
        End If

        pendingForward.Message = request
        Hidden.GetValue(pendingForward.Message, Function() New HiddenMessage())
    End Sub

    Friend Function IsTransportMessage(message As BlazorChatMessage) As Boolean
        Dim hiddenValue As HiddenMessage = Nothing
        Return message IsNot Nothing AndAlso Hidden.TryGetValue(message, hiddenValue)
    End Function

    Private NotInheritable Class HiddenMessage
    End Class

    Private NotInheritable Class ForwardScope
        Implements IDisposable

        Friend ChatId As String
        Friend Request As String
        Friend Reply As String
        Friend Message As BlazorChatMessage

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The pair is removed only when it still holds this scope, so disposing an older scope
            ' after a newer BeginForward leaves the newer one pending.
            DirectCast(Pending, ICollection(Of KeyValuePair(Of String, ForwardScope))).Remove(New KeyValuePair(Of String, ForwardScope)(ChatId, Me))
        End Sub
    End Class

End Module
