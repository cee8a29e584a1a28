' Attaches a DevExpress AI chat control to this viewer as its standalone Finished Report chat: it
' registers settings and voice context, decorates the chat's web view, then restores earlier
' messages or starts a fresh summary. After every awaited step, the worker checks again that this
' viewer still owns the standalone context. The shared _aiFirstShown flag makes the fresh start
' run once unless force is set. A separate helper sends the chat's Copy button output to the host.
Partial Public Class FinishedReportingViewer
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Bridgit AI Integration (Viewer - Standalone Scope)"

    Private Async Function InstallChatCopyOverrideAsync(webView As Microsoft.Web.WebView2.WinForms.WebView2) As Task
        ' The window flag means injecting the script again into the same page adds no second
        ' listener. Capture mode lets it see the click before the chat's own handler, which
        ' stopImmediatePropagation then suppresses. It acts only when the Copy button sits in a
        ' message container that has a content div.
        Dim script As String =
            "(() => {" & vbCrLf &
            "  const key = '__bw_copy_override_installed__';" & vbCrLf &
            "  if (window[key]) return;" & vbCrLf &
            "  window[key] = true;" & vbCrLf &
            "" & vbCrLf &
            "  document.addEventListener('click', (ev) => {" & vbCrLf &
            "    const btn = ev.target?.closest?.('button.dxbl-chat-message-button[title=""Copy""]');" & vbCrLf &
            "    if (!btn) return;" & vbCrLf &
            "" & vbCrLf &
            "    const container = btn.closest('.dxbl-chatui-message-container');" & vbCrLf &
            "    if (!container) return;" & vbCrLf &
            "" & vbCrLf &
            "    const msg = container.querySelector('.dxbl-chatui-message.dxbl-chatui-message-assistant')" & vbCrLf &
            "            || container.querySelector('.dxbl-chatui-message');" & vbCrLf &
            "" & vbCrLf &
            "    if (!msg) return;" & vbCrLf &
            "" & vbCrLf &
            "    // The content is the first inner DIV that contains your rendered HTML" & vbCrLf &
            "    const contentDiv = msg.querySelector(':scope > div') || msg.querySelector('div');" & vbCrLf &
            "    if (!contentDiv) return;" & vbCrLf &
            "" & vbCrLf &
            "    ev.preventDefault();" & vbCrLf &
            "    ev.stopImmediatePropagation();" & vbCrLf &
            "" & vbCrLf &
            "    const html = contentDiv.innerHTML || '';" & vbCrLf &
            "    const text = (contentDiv.innerText || contentDiv.textContent || '').trim();" & vbCrLf &
            "" & vbCrLf &
            "    // Send to host (WinForms)" & vbCrLf &
            "    window.chrome?.webview?.postMessage({ type: 'copyHtml', html, text });" & vbCrLf &
            "    window.bwShowCopiedToast && window.bwShowCopiedToast();" & vbCrLf &
            "  }, true);" & vbCrLf &
            "})();"

        ' CoreWebView2 must already be initialized, and the script lives only in the current
        ' document, so it has to be injected again after a navigation.
        Await webView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    Friend Async Sub AttachStandaloneFinishedReportViewerChat(
    chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl,
    force As Boolean
)
        ' debugChip is always False here, so the chat-id debug message needs a direct call to the
        ' worker.
        Await AttachStandaloneFinishedReportViewerChatAsync(chat, force, False)
    End Sub

    Private Async Function AttachStandaloneFinishedReportViewerChatAsync(
    chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl,
    force As Boolean,
    Optional debugChip As Boolean = False
) As Task
        If chat Is Nothing OrElse Me.IsDisposed OrElse Me.Disposing Then Exit Function

        If Me.InvokeRequired Then
            ' This returns at once, so the caller's Task completes before the attach actually
            ' runs, and debugChip falls back to False.
            Me.BeginInvoke(Sub() AttachStandaloneFinishedReportViewerChat(chat, force))
            Exit Function
        End If

        If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.FRViewer, Me) Then
            Exit Function
        End If

        Me.aiChat = chat
        ApplyBridgitStreamingSetting()
        BridgitChatFileUploadSettings.ApplyToViewerChat(aiChat)

        Dim chatId As String = BridgitViewerChatId
        aiChat.Tag = chatId
        ChatSettingsRegistry.Upsert(chatId, BuildFinishedReportViewerChatSettings())
        RegisterFinishedReportViewerVoiceContext()
        ReportViewerVoiceContextRegistry.SetActive(chatId, True)

        ' If earlier messages are restored, the fresh start below is skipped and the chat is only
        ' marked as shown.
        Dim deferInitialLoad = BridgeIt_Form.TryRestoreStandaloneContextMessages(chat, BridgitChatType.FRViewer, Me, Nothing)

        Try
            ' Ensure the AI context is attached to THIS Viewer row and the catalog is registered.
            Await AiChatWebViewEnhancements.AttachAsync(aiChat)
            ' Each await yields control, so ownership is checked again before the next step, so
            ' that a chat now owned elsewhere is not decorated.
            If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.FRViewer, Me) Then
                Exit Function
            End If
            Await AiChatWebViewEnhancements.SetViewerVoiceComposerOptionsAsync(aiChat, True, False)
            If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.FRViewer, Me) Then
                Exit Function
            End If
            Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(aiChat, "Finished Report")
            If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.FRViewer, Me) Then
                Exit Function
            End If
            Await AiChatWebViewEnhancements.FocusComposerAsync(aiChat)
        Catch
            ' Keep popup-safe.
        End Try

        If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.FRViewer, Me) Then
            Exit Function
        End If

        If deferInitialLoad Then
            _aiFirstShown = True
            Exit Function
        End If

        ' For example, the first attach with force False clears the chat and summarizes; a second
        ' attach with force False does nothing more; force True clears and summarizes again.
        If (force OrElse Not _aiFirstShown) Then
            aiChat.LoadMessages(Array.Empty(Of DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage)())
            _aiFirstShown = True

            If debugChip Then
                Await aiChat.SendMessage(GlobalVars.NormalizePromptForChat($"[[BRIDGIT_CHAT_ID:{chatId}]]"), Microsoft.Extensions.AI.ChatRole.System, Nothing)
            Else
                ' The summary is started through the click handler and is not awaited here.
                Summarize_Click(Nothing, Nothing)
            End If
        End If
    End Function

#End Region

End Class
