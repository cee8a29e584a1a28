' Binds the form's AI chat control to the currently selected standalone work context: finished
' reports or visualize viewer and designer, query building, or general chat.
' ApplyPendingStandaloneContextAsync shares one in-flight task per context key, so overlapping
' requests for the same key join it instead of attaching twice. The core method then either keeps
' the existing binding, skips while voice workflow work is active, or hands the chat to the
' matching context owner. After the owner finishes, it records the attached key and chat id. The
' context chip is then synced in the background once the current call has finished.
Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Fire-and-forget entry point that passes False, so reloads are allowed; the async overload
    ''' defaults to suppressing them.
    ''' </summary>
    Private Async Sub ApplyPendingStandaloneContext()
        Await ApplyPendingStandaloneContextAsync(False)
    End Sub

    Private Async Function ApplyPendingStandaloneContextAsync(Optional suppressReload As Boolean = True) As Task
        If aiChat Is Nothing Then
            Return
        End If

        Dim contextKey = BuildStandaloneContextKey()

        ' A second request for the same key while one is running awaits that same task. A
        ' different key starts a new attach and replaces both fields.
        If _standaloneAttachmentTask IsNot Nothing AndAlso
           String.Equals(_standaloneAttachmentKey, contextKey, StringComparison.Ordinal) Then
            Await _standaloneAttachmentTask
            Exit Function
        End If

        ' RunContinuationsAsynchronously keeps callers that joined the shared task from resuming
        ' inline inside TrySetResult or TrySetException.
        Dim attachmentTask = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        _standaloneAttachmentKey = contextKey
        _standaloneAttachmentTask = attachmentTask.Task

        Try
            Await ApplyPendingStandaloneContextCoreAsync(contextKey, suppressReload)
            attachmentTask.TrySetResult(True)
        Catch ex As Exception
            attachmentTask.TrySetException(ex)
            ' Reading Exception marks the faulted task as observed, so it is not reported as
            ' unobserved if no joined caller awaits it.
            Dim ignoredException = attachmentTask.Task.Exception
            Throw
        Finally
            ' Clears the fields only if they still hold this call's task; a newer call with
            ' another key may have replaced them, and clearing would drop its entry.
            If _standaloneAttachmentTask Is attachmentTask.Task Then
                _standaloneAttachmentTask = Nothing
                _standaloneAttachmentKey = Nothing
            End If
        End Try
    End Function

    Private Async Function ApplyPendingStandaloneContextCoreAsync(contextKey As String, suppressReload As Boolean) As Task
        Dim contextChipLabel As String
        Dim contextChanged As Boolean

        ' For example, a key equal to the last active one gives contextChanged False, which allows
        ' the early exits below.
        contextChanged = Not String.Equals(_activeStandaloneContextKey, contextKey, StringComparison.Ordinal)
        contextChipLabel = GetStandaloneContextChipLabel()

        If Not contextChanged AndAlso HasCurrentStandaloneContextBinding(contextKey) Then
            ' The designer is the context authority. While its chat is merely rearranging or focusing,
            ' keep the current report binding alive and avoid reloading or requerying Query Building.
            UpdateHostModePanel()
            QueueStandaloneContextChipSync(contextKey, contextChipLabel)
            BridgitChatLogger.LogEvent(TryCast(aiChat.Tag, String),
                                       "work_context.placement_preserved",
                                       New With {.ContextType = _standaloneContextType.ToString(),
                                                 .Placement = _hostPlacement.ToString()},
                                       "",
                                       "")
            Return
        End If

        _activeStandaloneContextKey = contextKey

        ' Same context without a current binding but with queued designer voice work: only the
        ' host panel is refreshed, and the owner is not asked to re-attach.
        If Not contextChanged AndAlso DesignerVoiceWorkflowQueue.HasActiveWork(TryCast(aiChat.Tag, String)) Then
            UpdateHostModePanel()
            Return
        End If

        ' Each case sets the window title and delegates to its owner only when that owner is set;
        ' a missing owner changes just the title. Query Building receives a reason string instead
        ' of suppressReload.
        Select Case _standaloneContextType
            Case BridgitChatType.FRViewer
                Text = "Bridgit AI - Finished Reports"
                If _finishedReportContextOwner IsNot Nothing Then
                    Await _finishedReportContextOwner.AttachStandaloneFinishedReportViewerChatAsync(aiChat, contextChanged, suppressReload)
                End If
            Case BridgitChatType.VizViewer
                Text = "Bridgit AI - Visualize"
                If _visualizeContextOwner IsNot Nothing Then
                    Await _visualizeContextOwner.AttachStandaloneVisualizeViewerChatAsync(aiChat, contextChanged, suppressReload)
                End If
            Case BridgitChatType.FRDesigner
                Text = "Bridgit AI - Finished Reports Designer"
                If _finishedReportDesignerContextOwner IsNot Nothing Then
                    Await _finishedReportDesignerContextOwner.AttachStandaloneFinishedReportDesignerChatAsync(aiChat, contextChanged, suppressReload)
                End If
            Case BridgitChatType.VizDesigner
                Text = "Bridgit AI - Visualize Designer"
                If _visualizeDesignerContextOwner IsNot Nothing Then
                    Await _visualizeDesignerContextOwner.AttachStandaloneVisualizeDesignerChatAsync(aiChat, contextChanged, suppressReload)
                End If
            Case BridgitChatType.ReportBuilder
                Text = "Bridgit AI - Query Building"
                If _reportBuilderContextOwner IsNot Nothing Then
                    Await _reportBuilderContextOwner.AttachStandaloneReportBuilderChatAsync(aiChat, contextChanged, "standalone_context_selected")
                End If
            Case Else
                Text = "Bridgit AI"
                Await ApplyGeneralChatContextAsync()
        End Select

        ' Rechecked after the owner's await, because another context may have become active
        ' meanwhile; only then are the attached key and chat id recorded.
        If IsStandaloneContextKeyActive(contextKey) Then
            RegisterWorkContextHost()
            _attachedStandaloneContextKey = contextKey
            _attachedStandaloneChatId = TryCast(aiChat.Tag, String)

            ' Make sure a newly-mounted WebView owns any in-progress capture before it receives context.
            If Not suppressReload Then
                Await AiChatWebViewEnhancements.TransferActiveVoiceToWorkContextAsync(aiChat,
                                                                                     _attachedStandaloneChatId)
            End If

            ' Checked again because the voice transfer is another await that a newer context can
            ' overtake.
            If IsStandaloneContextKeyActive(contextKey) Then
                UpdateHostModePanel()
                QueueStandaloneContextChipSync(contextKey, contextChipLabel)
            End If
        End If
    End Function

    Private Async Sub ApplyGeneralChatContext()
        Await ApplyGeneralChatContextAsync()
    End Sub

    ''' <summary>
    ''' Returns early while the form is disposed or disposing. Any failure in the setup steps is
    ''' swallowed.
    ''' </summary>
    Private Async Function ApplyGeneralChatContextAsync() As Task
        If aiChat Is Nothing OrElse IsDisposed OrElse Disposing Then
            Return
        End If

        Try
            ApplyBridgitStreamingSetting()
            BridgitChatFileUploadSettings.ApplyToBridgitFormChat(aiChat)
            EnsureBridgitChatSettings(BridgitChatId)
            Await ApplyGeneralChatComposerOptionsAsync(Nothing)
            Await AiChatWebViewEnhancements.FocusComposerAsync(aiChat)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Async Sub, so callers do not wait for it, and its errors are swallowed.
    ''' </summary>
    Private Async Sub QueueStandaloneContextChipSync(contextKey As String, chipLabel As String)
        If aiChat Is Nothing OrElse String.IsNullOrWhiteSpace(contextKey) Then
            Return
        End If

        Try
            ' Yield lets the calling method finish before the chip is touched.
            Await Task.Yield()

            If Not IsStandaloneContextKeyActive(contextKey) Then
                Return
            End If

            Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(aiChat, chipLabel)

            ' The chip label is sent a second time 125 ms later, and each send happens only if the
            ' key is still active.
            Await Task.Delay(125)

            If Not IsStandaloneContextKeyActive(contextKey) Then
                Return
            End If

            Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(aiChat, chipLabel)
        Catch
        End Try
    End Sub

End Class
