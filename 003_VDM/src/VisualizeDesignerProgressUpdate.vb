''' <summary>
''' Carries a Visualize Designer progress message for a chat to whoever shows it, and logs it
''' with the chat's Bridgit events.
''' </summary>
Friend NotInheritable Class VisualizeDesignerProgressUpdate
    Public ReadOnly Property ChatId As String
    Public ReadOnly Property Message As String
    ' "active" while the request runs, "blocked" when it stopped and waits for the user.
    Public ReadOnly Property State As String
    Public ReadOnly Property RequestId As String
    Public ReadOnly Property ProgressPercent As Integer

    Public Shared Event Published As EventHandler(Of VisualizeDesignerProgressUpdate)

    Private Sub New(chatId As String, message As String, state As String, requestId As String, progressPercent As Integer)
        Me.ChatId = chatId : Me.Message = message : Me.State = state : Me.RequestId = requestId : Me.ProgressPercent = progressPercent
    End Sub

    Public Shared Sub Publish(chatId As String, message As String, state As String, requestId As String, Optional progressPercent As Integer = 0)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(message) Then Return
        Dim update As New VisualizeDesignerProgressUpdate(chatId, message, If(state, ""), If(requestId, ""), Math.Max(0, Math.Min(100, progressPercent)))
        BridgitChatLogger.LogEvent(chatId, "visualize.progress", New With {update.Message, update.State, update.RequestId, update.ProgressPercent}, "", "VisualizeDesigner")
        RaiseEvent Published(Nothing, update)
    End Sub
End Class
