' Prepares a staged preview candidate for a Visualize Designer assistant request, and attaches a
' standalone chat control to this designer form. Candidate preparation checks cancellation and
' request ownership before and after an async data reload. Busy, stale or unsupported requests
' come back as a candidate that carries only an error Result; accepted requests clear earlier
' candidates and get a baseline snapshot, layout, runtime state and preview data bindings. Chat
' attachment moves to the UI thread, registers the chat's settings, and re-checks after each await
' that the standalone context is still active. Option Compare Text makes the plain = and <> string
' tests below case-insensitive.
Option Compare Text

Imports System.Threading
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Callers tell failure from success by the Result field: rejected candidates carry a Result
    ''' but no Baseline. ownershipStillCurrent lets a superseded request stop the same way as a
    ''' cancellation.
    ''' </summary>
    Private Async Function PrepareVisualizeDesignerCandidateAsync(assistantContract As VisualizeDesignerAssistantContract, cancelToken As CancellationToken, ownershipStillCurrent As Func(Of Boolean)) As Task(Of VisualizeDesignerCandidate)
        cancelToken.ThrowIfCancellationRequested()
        If Not ownershipStillCurrent() Then Throw New OperationCanceledException("The Visualize Designer request changed.", cancelToken)

        Dim candidate = New VisualizeDesignerCandidate()
        ' HostHealthy is copied into the result so the caller can tell an unhealthy host from a
        ' busy one.
        If designerMutationInProgress OrElse Not designerBridgitHostHealthy OrElse DashboardDesigner1?.Dashboard Is Nothing Then
            candidate.Result = New VisualizeDesignerApplyResult With {.HostHealthy = designerBridgitHostHealthy, .ErrorMessage = "The Designer is busy or unavailable for a rendered preview."}
            Return candidate
        End If

        ' The reference is kept so that a dashboard replaced during the reload below is caught by
        ' the identity test.
        Dim dashboardAtStart = DashboardDesigner1.Dashboard
        If DashboardDesigner1.AsyncMode Then Await DashboardDesigner1.ReloadDataAsync(cancelToken)
        cancelToken.ThrowIfCancellationRequested()
        ' Ownership is checked again because the await above lets other work run.
        If Not ownershipStillCurrent() Then Throw New OperationCanceledException("The Visualize Designer request changed.", cancelToken)
        ' A null contract or a missing expectedRevision counts as stale, as does any revision that
        ' differs from the current one.
        If designerMutationInProgress OrElse DashboardDesigner1.Dashboard IsNot dashboardAtStart OrElse assistantContract Is Nothing OrElse String.IsNullOrEmpty(assistantContract.expectedRevision) OrElse assistantContract.expectedRevision <> GetVisualizeDesignerStateRevision().Revision Then
            candidate.Result = New VisualizeDesignerApplyResult With {.StaleState = True, .ErrorMessage = "The dashboard changed before its preview could be prepared."}
            Return candidate
        End If
        If assistantContract.interactionMode <> "design" Then
            candidate.Result = New VisualizeDesignerApplyResult With {.ErrorMessage = "Rendered design candidates require interactionMode=design."}
            Return candidate
        End If
        If assistantContract.responseKind = "apply" Then
            For Each operation In assistantContract.operations
                ' A null operation name is treated as empty, and surrounding spaces are ignored.
                If String.Equals((If(operation.operation, "")).Trim(), "execute_native_command", StringComparison.OrdinalIgnoreCase) Then
                    Dim nativeItem As DevExpress.XtraBars.BarItem = Nothing
                    ' Only commands named Insert…, or ones resolving to a check, edit or gallery
                    ' item, pass this test. Any other resolved item type, or a name that doesn't
                    ' resolve, rejects the whole request.
                    If Not TryResolveNativeVisualizeDesignerCommand(operation.nativeCommandName, nativeItem) OrElse (Not operation.nativeCommandName.StartsWith("Insert", StringComparison.OrdinalIgnoreCase) AndAlso Not TypeOf nativeItem Is DevExpress.XtraBars.BarCheckItem AndAlso Not TypeOf nativeItem Is DevExpress.XtraBars.BarEditItem AndAlso Not TypeOf nativeItem Is DevExpress.XtraBars.RibbonGalleryBarItem) Then
                        candidate.Result = New VisualizeDesignerApplyResult With {.ErrorMessage = "A native button that may open a dialog cannot be staged. Use typed operations or native XML for autonomous design, or interactionMode=native_dialog only for an explicit request to open one native editor."}
                        Return candidate
                    End If
                End If
            Next
        ElseIf assistantContract.responseKind = "undo_last" Then
            ' Undo is allowed only when the top snapshot belongs to the same dashboard object and
            ' still matches the current revision. Otherwise restoring it would discard later
            ' edits.
            If designerUndoSnapshots.Count = 0 OrElse designerUndoSnapshots.Peek().DashboardReference IsNot dashboardAtStart OrElse designerUndoSnapshots.Peek().ExpectedContentRevision <> GetVisualizeDesignerStateRevision().Revision Then
                candidate.Result = New VisualizeDesignerApplyResult With {.StaleState = True, .ErrorMessage = "There is no current Bridgit edit to undo without overwriting later edits."}
                Return candidate
            End If
        ElseIf assistantContract.responseKind <> "replace_dashboard_xml" Then
            candidate.Result = New VisualizeDesignerApplyResult With {.ErrorMessage = "The candidate has an unsupported design action."}
            Return candidate
        End If

        ' Earlier candidates are cleared only after every check has passed, so a rejected request
        ' leaves them in place.
        ClearVisualizeDesignerCandidates()
        candidate = New VisualizeDesignerCandidate With {
            .Baseline = CaptureVisualizeDesignerSnapshot(dashboardAtStart),
            .Contract = assistantContract,
            .Layout = If(assistantContract.responseKind = "undo_last", designerUndoSnapshots.Peek().Xml, Nothing)
        }
        ' For undo, the layout and runtime state come from the top snapshot. Other kinds leave
        ' Layout as Nothing and reuse the baseline runtime state.
        candidate.RuntimeState = If(assistantContract.responseKind = "undo_last", designerUndoSnapshots.Peek().RuntimeState, candidate.Baseline.RuntimeState)
        For Each binding In candidate.Baseline.DataSourceBindings
            ' DataTable and DataSet values are copied so that preview changes don't reach the
            ' baseline data. Other values are shared by reference.
            Dim table = TryCast(binding.Value, DataTable), dataSet = TryCast(binding.Value, DataSet)
            candidate.PreviewBindings.Add(New VisualizeDesignerDataSourceBinding With {.Name = binding.Name, .Value = If(table Is Nothing, If(dataSet Is Nothing, binding.Value, dataSet.Copy()), table.Copy()), .SerializedDataSourceXml = binding.SerializedDataSourceXml})
        Next
        Return candidate
    End Function

    ''' <summary>
    ''' A fire-and-forget entry point that always passes allowOpen as False.
    ''' </summary>
    Friend Async Sub AttachStandaloneVisualizeDesignerChat(viewChat As AIChatControl, includeLayout As Boolean)
        Await AttachStandaloneVisualizeDesignerChatAsync(viewChat, includeLayout, False)
    End Sub

    Friend Async Function AttachStandaloneVisualizeDesignerChatAsync(viewChat As AIChatControl, includeLayout As Boolean, allowOpen As Boolean) As Task
        If viewChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            ' The marshalled call goes through the Sub wrapper, so allowOpen is False on this
            ' path.
            BeginInvoke(New Action(Sub() AttachStandaloneVisualizeDesignerChat(viewChat, includeLayout)))
            Return
        End If
        If Not My.Forms.BridgeIt_Form.IsStandaloneContextActive(viewChat, BridgitChatType.VizDesigner, Me) Then Return

        ' From here on, this form holds the chat as its designer chat.
        designerAiChat = viewChat
        designerAiChat.UseStreaming = If(GlobalVars.VDMSettings.Bridgit_Streaming, DefaultBoolean.True, DefaultBoolean.False)
        BridgitChatFileUploadSettings.ApplyToViewerChat(designerAiChat)
        Dim chatId = designerChatId
        Dim chatSettings As BridgeitSettings = BuildVisualizeDesignerChatSettings()
        designerIncludeLayout = chatSettings.IncludeLayout
        ' The chat id goes into Tag and keys both registries, so later lookups tie the control,
        ' its settings and this form together.
        designerAiChat.Tag = chatId
        ChatSettingsRegistry.Upsert(chatId, chatSettings)
        VisualizeDesignerBridgitRegistry.Register(chatId, Me)
        ' Restoring happens before the web view enhancements, and its outcome decides below
        ' whether the chat is seeded.
        Dim restored = My.Forms.BridgeIt_Form.TryRestoreStandaloneContextMessages(viewChat, BridgitChatType.VizDesigner, Me, Nothing)

        ' Exceptions from the enhancements are swallowed so that attachment still finishes. After
        ' each step the context is checked again, because the chat may have been switched away
        ' during the await.
        Try
            Await AiChatWebViewEnhancements.AttachAsync(designerAiChat)
            If Not My.Forms.BridgeIt_Form.IsStandaloneContextActive(viewChat, BridgitChatType.VizDesigner, Me) Then Return
            Await AiChatWebViewEnhancements.SetViewerVoiceComposerOptionsAsync(designerAiChat, True, True)
            If Not My.Forms.BridgeIt_Form.IsStandaloneContextActive(viewChat, BridgitChatType.VizDesigner, Me) Then Return
            Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(designerAiChat, "Visualize Designer")
            If Not My.Forms.BridgeIt_Form.IsStandaloneContextActive(viewChat, BridgitChatType.VizDesigner, Me) Then Return
            Await AiChatWebViewEnhancements.FocusComposerAsync(designerAiChat)
        Catch ex As Exception
        End Try

        If Not My.Forms.BridgeIt_Form.IsStandaloneContextActive(viewChat, BridgitChatType.VizDesigner, Me) Then Return
        ' A restored history only marks the chat initialized. Otherwise messages are cleared and
        ' the chat is reseeded when a layout is requested or on first attach.
        If restored Then
            designerChatInitialized = True
        ElseIf includeLayout OrElse Not designerChatInitialized Then
            designerAiChat.LoadMessages(Array.Empty(Of BlazorChatMessage)())
            designerChatInitialized = True
            SeedVisualizeDesignerChat(chatId, chatSettings, allowOpen)
        End If
        ' Voice transfer is skipped when allowOpen is set.
        If allowOpen Then Return
        Await AiChatWebViewEnhancements.TransferActiveVoiceToDesignerAsync(viewChat, chatId)
    End Function

    ''' <summary>
    ''' A source that isn't enumerable, including Nothing, yields an empty sequence. Null entries
    ''' are skipped.
    ''' </summary>
    Private Shared Iterator Function EnumerateNonNullItems(source As Object) As IEnumerable(Of Object)
        Dim items = TryCast(source, IEnumerable)
        If items Is Nothing Then Return
        For Each item As Object In items
            If item IsNot Nothing Then
                Yield item
            End If
        Next
    End Function

End Class
