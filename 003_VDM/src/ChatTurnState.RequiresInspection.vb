Partial Public Module ChatTurnState

    ''' <summary>
    ''' Records the turn like the three-argument form. A turn whose answer still needs the report
    ''' artifact inspected is not kept as the point to continue from, so the next turn sends the
    ''' whole conversation again.
    ''' </summary>
    Public Sub SetLastTurnState(chatId As String,
                                responseId As String,
                                messages As IReadOnlyList(Of Microsoft.Extensions.AI.ChatMessage),
                                requiresInspection As Boolean)
        If Not requiresInspection Then
            SetLastTurnState(chatId, responseId, messages)
            Return
        End If
        If String.IsNullOrWhiteSpace(chatId) Then Return
        Dim removedResponseId As String = Nothing
        _lastResponseByChatId.TryRemove(chatId, removedResponseId)
        Dim removedMessages As IReadOnlyList(Of Microsoft.Extensions.AI.ChatMessage) = Nothing
        _lastMessagesByChatId.TryRemove(chatId, removedMessages)
    End Sub

End Module
