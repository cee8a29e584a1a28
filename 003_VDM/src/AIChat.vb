' Hosts a DevExpress AI chat control whose streaming follows the Bridgit_Streaming setting.
' Markdown replies are rendered as HTML through Markdig, and the Save and Load buttons snapshot
' and restore the conversation.
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports System.Text.Json
Imports Markdig

Public Class AIChat

    ''' <summary>
    ''' Starts as an empty array, so Load before any Save passes no messages.
    ''' </summary>
    Dim chatHistory As BlazorChatMessage() = Array.Empty(Of BlazorChatMessage)()

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AiChatControl1.UseStreaming = If(GlobalVars.VDMSettings.Bridgit_Streaming, DevExpress.Utils.DefaultBoolean.True, DevExpress.Utils.DefaultBoolean.False)

        AddHandler AiChatControl1.MarkdownConvert, AddressOf AiChatControl1_MarkdownConvert
    End Sub
    Private Sub AiChatControl1_MarkdownConvert(sender As Object, e As AIChatControlMarkdownConvertEventArgs)
        ' Wrapping the HTML in MarkupString makes Blazor emit it unescaped.
        e.HtmlText = CType(Markdown.ToHtml(e.MarkdownText), Microsoft.AspNetCore.Components.MarkupString)
    End Sub
    Private Sub BtnLoad_Click(sender As Object, e As EventArgs) Handles BtnLoad.Click
        AiChatControl1.LoadMessages(chatHistory)
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' Each save replaces the previous snapshot; only this one is kept, and only in memory.
        chatHistory = AiChatControl1.SaveMessages()
    End Sub
End Class
