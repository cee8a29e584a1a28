' Keeps per-chat state in three thread-safe maps, each keyed by chat id with exact, case-sensitive
' matching. The maps hold a registered work-context host, a one-shot bypass request, and a
' one-shot scheduler continuation that pairs a request with a context id. A caller stores a value
' first, and a later Consume call removes it and reports a match only when the stored request
' equals the given one exactly. Remove clears all three entries for a chat, and SelectionReceipt
' builds reply text that ends with a hidden marker holding the snapshot's request id.
Imports System.Collections.Concurrent

''' <summary>
''' Registers Bridgit's live work-session hosts per chat.
''' </summary>
Friend Module BridgitWorkContextRegistry

    Private ReadOnly Hosts As New ConcurrentDictionary(Of String, IBridgitWorkContextHost)(StringComparer.Ordinal)
    Private ReadOnly BypassNext As New ConcurrentDictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly SchedulerContinuations As New ConcurrentDictionary(Of String, Tuple(Of String, String))(StringComparer.Ordinal)

    Friend Function ViewSaveQuestion(context As BridgitWorkContext) As String
        Return $"Before I open {context.Label}, what filename should I use to save this view? I'll save it in your regular Views folder."
    End Function

    Friend Function SelectionReceipt(snapshot As BridgitWorkContextSnapshot, context As BridgitWorkContext) As String
        Dim content As String
        ' Asks for a filename first when the view needs saving and no filename has been given yet;
        ' otherwise it announces an open or a switch.
        If context.RequiresSave AndAlso String.IsNullOrWhiteSpace(snapshot.RequestedViewFileName) Then
            content = ViewSaveQuestion(context) & _
                vbLf & vbLf & "<!-- vdm-work-context:" & snapshot.RequestId & " -->"
        Else
            ' For example, label "Sales" with RequiresOpen false gives "Switching to Sales."
            ' followed by the marker.
            content = $"{If(context.RequiresOpen, "Opening ", "Switching to ")}{context.Label}.{If(context.RequiresOpen, " Complete any native VDM data prompts to continue.", "")}" & _
                vbLf & vbLf & "<!-- vdm-work-context:" & snapshot.RequestId & " -->"
        End If
        Return content
    End Function

    Friend Sub Register(chatId As String, host As IBridgitWorkContextHost)
        If String.IsNullOrWhiteSpace(chatId) OrElse host Is Nothing Then Return
        ' Registering again for the same chat replaces the earlier host.
        Hosts(chatId) = host
    End Sub

    Friend Function TryGet(chatId As String, ByRef host As IBridgitWorkContextHost) As Boolean
        Return Not String.IsNullOrWhiteSpace(chatId) AndAlso Hosts.TryGetValue(chatId, host)
    End Function

    Friend Sub BypassForwardedRequest(chatId As String, request As String)
        ' Each chat holds one pending bypass, so a second call replaces the first.
        BypassNext(chatId) = request
    End Sub

    Friend Function ConsumeBypass(chatId As String, request As String) As Boolean
        Dim expected As String = Nothing
        ' TryRemove takes the entry before the comparison, so a request that does not match still
        ' discards the pending bypass.
        If String.IsNullOrWhiteSpace(chatId) OrElse Not BypassNext.TryRemove(chatId, expected) Then Return False
        Return String.Equals(expected, request, StringComparison.Ordinal)
    End Function

    Friend Sub ContinueSchedulerRequest(chatId As String, request As String, contextId As String)
        SchedulerContinuations(chatId) = Tuple.Create(request, contextId)
    End Sub

    Friend Function ConsumeSchedulerContinuation(chatId As String, request As String) As String
        Dim expected As Tuple(Of String, String) = Nothing
        ' The same one-shot rule applies here: a mismatch returns Nothing and the continuation is
        ' already gone.
        If String.IsNullOrWhiteSpace(chatId) OrElse Not SchedulerContinuations.TryRemove(chatId, expected) _
            OrElse Not String.Equals(expected.Item1, request, StringComparison.Ordinal) Then Return Nothing
        Return expected.Item2
    End Function

    Friend Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        Dim host As IBridgitWorkContextHost = Nothing
        ' The removal results are ignored, so a chat with no entries is simply left unchanged.
        Hosts.TryRemove(chatId, host)
        Dim request As String = Nothing
        BypassNext.TryRemove(chatId, request)
        Dim continuation As Tuple(Of String, String) = Nothing
        SchedulerContinuations.TryRemove(chatId, continuation)
    End Sub

End Module
