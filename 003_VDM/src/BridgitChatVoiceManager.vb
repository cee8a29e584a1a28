''' <summary>The live voice conversations that follow Bridgit chats.</summary>
Friend Module BridgitChatVoiceManager

    ''' <summary>
    ''' Ends the voice conversation bound to the chat in every open chat control that shows it, so
    ''' the next spoken turn starts from the chat's new context.
    ''' </summary>
    Friend Async Function ResetConversationBoundaryAsync(chatId As String,
                                                         Optional allowTargetWinFormsChat As Boolean = True,
                                                         Optional allowTargetBlazorChat As Boolean = True) As Task
        If String.IsNullOrWhiteSpace(chatId) OrElse Not (allowTargetWinFormsChat OrElse allowTargetBlazorChat) Then Return
        Dim chats As New List(Of DevExpress.AIIntegration.WinForms.Chat.AIChatControl)()
        For Each openForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            CollectChats(openForm, chatId, chats)
        Next
        For Each chat In chats
            If Await AiChatWebViewEnhancements.ResetReportBuilderVoiceBoundaryAsync(chat, chatId, "conversation_boundary") Then
                BridgitChatLogger.LogEvent(chatId, "voice.conversation_boundary_reset", New With {.ChatId = chatId}, "", "")
            End If
        Next
    End Function

    Private Sub CollectChats(parent As Control, chatId As String, chats As List(Of DevExpress.AIIntegration.WinForms.Chat.AIChatControl))
        For Each child As Control In parent.Controls
            Dim chat = TryCast(child, DevExpress.AIIntegration.WinForms.Chat.AIChatControl)
            If chat IsNot Nothing AndAlso Not chat.IsDisposed AndAlso String.Equals(TryCast(chat.Tag, String), chatId, StringComparison.Ordinal) Then
                chats.Add(chat)
            Else
                CollectChats(child, chatId, chats)
            End If
        Next
    End Sub

End Module
