Partial Friend Module DesignerVoiceWorkflowQueue

    ''' <summary>True when the chat's latest user message is the voice workflow request the queue is dispatching now.</summary>
    Friend Function ShouldProcessVoiceWorkflowRequest(chatId As String, messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage)) As Boolean
        Dim latest = If(messages, Enumerable.Empty(Of Microsoft.Extensions.AI.ChatMessage)()).
            LastOrDefault(Function(message) message IsNot Nothing AndAlso message.Role = Microsoft.Extensions.AI.ChatRole.User)
        Return latest IsNot Nothing AndAlso CanRouteCurrentDispatch(chatId, latest.Text)
    End Function

End Module
