''' <summary>Stops an automatic Visualize Designer turn: logs it, tells the chat the request is blocked, and marks the reply.</summary>
Friend NotInheritable Class VisualizeDesignerAutoAgentStopService

    Private Sub New()
    End Sub

    Public Shared Function Apply(chatId As String, response As Microsoft.Extensions.AI.ChatResponse, reason As InternalAutoAgentStopReason, requestId As String, progressPercent As Integer, detail As String) As Microsoft.Extensions.AI.ChatResponse
        BridgitChatLogger.LogEvent(chatId, "visualize.auto_agent.stopped", New With {.Reason = reason.ToString(), .Detail = If(detail, "")}, "", "VisualizeDesigner")
        VisualizeDesignerProgressUpdate.Publish(chatId, "I stopped safely because the design did not pass its checks.", "blocked", requestId, progressPercent)
        Return VisualizeDesignerResponseVerifier.WithInternalAutoAgentStop(response, $"{reason}: {If(detail, "")}".Trim())
    End Function

End Class
