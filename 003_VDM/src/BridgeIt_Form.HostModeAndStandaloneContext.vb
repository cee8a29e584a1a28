' Moves the chat window between a floating form and a dock inside one of five host forms, and
' binds the chat to the context of whichever form opened it. The Show…Context methods record the
' context type and its owner form. ShowStandaloneContextForm then surfaces either the dock or the
' floating window and calls ApplyPendingStandaloneContextAsync. That call builds a context key,
' detaches the previous owner when the key changes, registers the chat and attaches it to the new
' owner. The dock button, the bar button and the header undock button all read the shared
' _hostPlacement state to pick their caption and icon.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraBars.Docking2010
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json.Linq
Partial Public Class BridgeIt_Form
    Inherits RibbonForm

    Implements IBridgitWorkContextHost
    Implements IBridgitViewParameterWorkflowHost

    ''' <summary>
    ''' Context type recorded at the last successful attach. It stays apart from
    ''' _standaloneContextType so that, after a Show…Context call changes the pending type, the
    ''' detach still calls the owner that was actually attached.
    ''' </summary>
    Private _attachedStandaloneContextType As BridgitChatType = BridgitChatType.General
    ''' <summary>
    ''' Owner form recorded at the last attach, read back with TryCast in
    ''' DetachStandaloneContextOwnerReferences. It is set to Nothing once that detach has run.
    ''' </summary>
    Private _attachedStandaloneContextOwner As Form

    ''' <summary>
    ''' Reparents LoadingPanel into a dock host, filling it. It returns early when the panel is
    ''' already there, so repeated pins do not reshuffle controls.
    ''' </summary>
    Private Sub MoveLoadingPanelToHost(host As Control)
        If LoadingPanel.Parent Is host Then
            Return
        End If

        ' The panel is removed from its old parent before it is added, so it never sits in two
        ' control collections at once.
        Dim oldParent = LoadingPanel.Parent
        If oldParent IsNot Nothing Then
            oldParent.Controls.Remove(LoadingPanel)
        End If

        host.SuspendLayout()
        Try
            LoadingPanel.Dock = DockStyle.Fill
            host.Controls.Add(LoadingPanel)
            ' Index 0 is the front of the z-order. WinForms docks controls from the highest index
            ' to the lowest, so the Fill panel at index 0 takes whatever space the host's other
            ' docked children leave.
            host.Controls.SetChildIndex(LoadingPanel, 0)
        Finally
            host.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes MoveLoadingPanelToHost by returning LoadingPanel to the parent and z-order slot it
    ''' had while floating.
    ''' </summary>
    Private Sub RestoreFloatingHost()
        If LoadingPanel Is Nothing OrElse LoadingPanel.IsDisposed Then
            Return
        End If

        ' If the remembered parent is gone, the form itself becomes the parent and the index is
        ' set to -1, which means "do not reorder".
        If _floatingHostParent Is Nothing OrElse _floatingHostParent.IsDisposed Then
            _floatingHostParent = Me
            _floatingHostIndex = -1
        End If

        If LoadingPanel.Parent Is _floatingHostParent Then
            Return
        End If

        Dim oldParent = LoadingPanel.Parent
        If oldParent IsNot Nothing Then
            oldParent.Controls.Remove(LoadingPanel)
        End If

        _floatingHostParent.SuspendLayout()
        Try
            LoadingPanel.Dock = DockStyle.Fill
            _floatingHostParent.Controls.Add(LoadingPanel)
            ' The saved index is applied only when it is still inside the collection. For example,
            ' index 2 with 5 children is applied, while -1, or 7 with 5 children, leaves the panel
            ' where Add placed it.
            If _floatingHostIndex >= 0 AndAlso _floatingHostIndex < _floatingHostParent.Controls.Count Then
                _floatingHostParent.Controls.SetChildIndex(LoadingPanel, _floatingHostIndex)
            End If
        Finally
            _floatingHostParent.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the ribbon page-header "Dock" button once. The check on _hostModeBarButton makes
    ''' later calls do nothing, so no second button or handler is added.
    ''' </summary>
    Private Sub EnsureHostModePanel()
        If RibbonControl Is Nothing OrElse RibbonControl.IsDisposed Then
            Return
        End If

        If _hostModeBarButton IsNot Nothing Then
            Return
        End If

        _hostModeBarButton = New BarButtonItem With {
            .Caption = "Dock Bridgit",
            .Hint = "Dock Bridgit",
            .Name = "btnBridgitHostMode",
            .AllowGlyphSkinning = DefaultBoolean.True,
            .PaintStyle = BarItemPaintStyle.Standard
        }
        _hostModeBarButton.ImageOptions.SvgImage = CreateHostDockSvgImage(False)
        _hostModeBarButton.ImageOptions.SvgImageSize = New Size(16, 16)
        ' Full colorization recolors the black strokes of the generated SVG to the active skin,
        ' together with AllowGlyphSkinning.
        _hostModeBarButton.ImageOptions.SvgImageColorizationMode = SvgImageColorizationMode.Full
        AddHandler _hostModeBarButton.ItemClick, AddressOf HostModeBarButton_ItemClick
        ' The item must be in RibbonControl.Items before a link to it is added to
        ' PageHeaderItemLinks.
        RibbonControl.Items.Add(_hostModeBarButton)
        RibbonControl.PageHeaderItemLinks.Add(_hostModeBarButton)

        ' Syncs the new button's caption and visibility with the current placement right away.
        UpdateHostModePanel()
    End Sub

    ''' <summary>
    ''' Adds an "Undock" button to a DockPanel's header and runs undockAction when it is clicked. It
    ''' does nothing if either argument is Nothing.
    ''' </summary>
    Friend Shared Sub AddBridgitUndockHeaderButton(panel As DockPanel, undockAction As Action)
        If panel Is Nothing OrElse undockAction Is Nothing Then
            Return
        End If

        panel.AllowCustomHeaderButtonsGlyphSkinning = DefaultBoolean.[True]

        Dim undockButton = New WindowsUIButton("Undock Bridgit", ButtonStyle.PushButton) With {
            .UseCaption = False,
            .ToolTip = "Undock Bridgit",
            .EnableImageTransparency = True
        }
        undockButton.ImageOptions.SvgImage = CreateHostDockSvgImage(True)
        undockButton.ImageOptions.SvgImageSize = New Size(16, 16)
        undockButton.ImageOptions.SvgImageColorizationMode = SvgImageColorizationMode.Full
        ' The handler compares by reference, so clicks on any other custom header button of the
        ' same panel pass through untouched. Each call adds another handler and button, so callers
        ' should call this once per panel.
        AddHandler panel.CustomButtonClick, Sub(s, e)
                                                If e.Button Is undockButton Then
                                                    e.Handled = True
                                                    undockAction()
                                                End If
                                            End Sub
        panel.CustomHeaderButtons.Add(undockButton)
    End Sub

    ''' <summary>
    ''' Builds a 24×24 stroked icon: a window outline with a vertical divider at x=15, plus an
    ''' arrow. With undock True the arrow runs from 16.5 to 8.5 and points left. Otherwise it runs
    ''' from 8.5 to 16.5 and points right. Each call returns a new SvgImage parsed from a UTF-8
    ''' stream.
    ''' </summary>
    Friend Shared Function CreateHostDockSvgImage(undock As Boolean) As SvgImage
        Dim iconMarkup = If(undock,
                            "<path d=""M16.5 12H8.5M11.6 8.9 8.5 12l3.1 3.1""/>",
                            "<path d=""M8.5 12h8M13.4 8.9l3.1 3.1-3.1 3.1""/>")
        Dim markup = "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"">" &
                     "<g fill=""none"" stroke=""#000000"" stroke-width=""1.8"" stroke-linecap=""round"" stroke-linejoin=""round"">" &
                     "<rect x=""3.8"" y=""5.2"" width=""16.4"" height=""13.6"" rx=""1.6""/>" &
                     "<path d=""M15 5.2v13.6""/>" &
                     iconMarkup &
                     "</g></svg>"
        Using stream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(markup))
            Return SvgImage.FromStream(stream)
        End Using
    End Function

    ''' <summary>
    ''' Refreshes the placement chrome only after EnsureHostModePanel has created the bar button.
    ''' Before that, the call does nothing.
    ''' </summary>
    Private Sub UpdateHostModePanel()
        If _hostModeBarButton Is Nothing Then
            Return
        End If

        ApplyHostPlacementChrome()
    End Sub

    ''' <summary>
    ''' Updates every dock control from the single _hostPlacement value. When pinned, the
    ''' floating-only panels are hidden and the bar button is set to Never. When floating, they are
    ''' shown and the in-form button offers "Dock to …". Every control is checked for Nothing or
    ''' disposed first, so a partly built or closing form is tolerated.
    ''' </summary>
    Private Sub ApplyHostPlacementChrome()
        Dim pinned = (_hostPlacement = BridgitHostPlacement.Pinned)

        If PanelControl2 IsNot Nothing AndAlso Not PanelControl2.IsDisposed Then
            PanelControl2.Visible = Not pinned
            If Not pinned Then
                ' When floating, PanelControl2 is sent to the back so the docked controls in front
                ' of it keep their space.
                PanelControl2.SendToBack()
            End If
        End If

        If _hostModePanel IsNot Nothing AndAlso Not _hostModePanel.IsDisposed Then
            _hostModePanel.Visible = Not pinned
        End If

        If _hostModeButton IsNot Nothing AndAlso Not _hostModeButton.IsDisposed Then
            Dim tooltip = If(pinned, "Undock Bridgit", $"Dock Bridgit to {GetDockTargetTooltipName()}")
            _hostModeButton.Text = ""
            _hostModeButton.ToolTip = tooltip
            _hostModeButton.AccessibleName = tooltip
            ' Only this button switches icons. Pinned shows the left (undock) arrow. The bar
            ' button always keeps the right (dock) arrow because it is hidden while pinned.
            _hostModeButton.ImageOptions.SvgImage = CreateHostDockSvgImage(pinned)
        End If

        If _hostModeBarButton IsNot Nothing Then
            Dim tooltip = $"Dock Bridgit to {GetDockTargetTooltipName()}"
            _hostModeBarButton.Caption = tooltip
            _hostModeBarButton.Hint = tooltip
            _hostModeBarButton.Visibility = If(pinned, BarItemVisibility.Never, BarItemVisibility.Always)
            _hostModeBarButton.ImageOptions.SvgImage = CreateHostDockSvgImage(False)
        End If
    End Sub

    ''' <summary>
    ''' Names the dock target shown in tooltips. General and any other unmatched type map to "Main",
    ''' the same form that PinToCurrentContextHost falls back to.
    ''' </summary>
    Private Function GetDockTargetTooltipName() As String
        Select Case _standaloneContextType
            Case BridgitChatType.ReportBuilder
                Return "Main"

            Case BridgitChatType.FRViewer
                Return "Finished Report"

            Case BridgitChatType.VizViewer
                Return "Visualize"

            Case BridgitChatType.FRDesigner
                Return "Finished Report Designer"

            Case BridgitChatType.VizDesigner
                Return "Visualize Designer"

            Case Else
                Return "Main"
        End Select
    End Function

    ''' <summary>
    ''' Toggles placement. A pinned chat is popped out. A floating chat is pinned to the form for
    ''' the current context type, and a message is shown when no such form can be found.
    ''' </summary>
    Private Sub HostModeButton_Click(sender As Object, e As EventArgs)
        If _hostPlacement = BridgitHostPlacement.Pinned Then
            PopOutCurrentHost()
        ElseIf Not PinToCurrentContextHost() Then
            ShowStandaloneContextUnavailableMessage("There is no available window for the current Bridgit context.")
        End If
    End Sub

    Private Sub HostModeBarButton_ItemClick(sender As Object, e As ItemClickEventArgs)
        HostModeButton_Click(sender, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Dispatches on the runtime type of _currentDockOwner so that the owner form tears down its
    ''' own dock. Any other owner, including Nothing, goes to PopOutFromHost.
    ''' </summary>
    Private Sub PopOutCurrentHost()
        Select Case True
            Case TypeOf _currentDockOwner Is VDMMain
                DirectCast(_currentDockOwner, VDMMain).PopOutStandaloneBridgitFromVdmMain()

            Case TypeOf _currentDockOwner Is FinishedReportingViewer
                DirectCast(_currentDockOwner, FinishedReportingViewer).PopOutStandaloneBridgitFromFinishedReportViewer()

            Case TypeOf _currentDockOwner Is VisualizeViewer
                DirectCast(_currentDockOwner, VisualizeViewer).PopOutStandaloneBridgitFromVisualizeViewer()

            Case TypeOf _currentDockOwner Is FinishedReporting
                DirectCast(_currentDockOwner, FinishedReporting).PopOutStandaloneBridgitFromFinishedReportDesigner()

            Case TypeOf _currentDockOwner Is Visualize
                DirectCast(_currentDockOwner, Visualize).PopOutStandaloneBridgitFromVisualizeDesigner()

            Case Else
                PopOutFromHost()
        End Select
    End Sub

    ''' <summary>
    ''' Pins to the owner recorded for the current context type, or else to any open form of the
    ''' matching type from ResolveOpenForm. It returns False only when neither exists. For example,
    ''' FRViewer with no recorded owner and no open viewer returns False.
    ''' </summary>
    Private Function PinToCurrentContextHost() As Boolean
        Select Case _standaloneContextType
            Case BridgitChatType.ReportBuilder
                Dim owner = If(_reportBuilderContextOwner, ResolveOpenForm(Of VDMMain)())
                If owner Is Nothing Then
                    Return False
                End If

                owner.PinStandaloneBridgitToVdmMain()

            Case BridgitChatType.FRViewer
                Dim owner = If(_finishedReportContextOwner, ResolveOpenForm(Of FinishedReportingViewer)())
                If owner Is Nothing Then
                    Return False
                End If

                owner.PinStandaloneBridgitToFinishedReportViewer()

            Case BridgitChatType.VizViewer
                Dim owner = If(_visualizeContextOwner, ResolveOpenForm(Of VisualizeViewer)())
                If owner Is Nothing Then
                    Return False
                End If

                owner.PinStandaloneBridgitToVisualizeViewer()

            Case BridgitChatType.FRDesigner
                Dim owner = If(_finishedReportDesignerContextOwner, ResolveOpenForm(Of FinishedReporting)())
                If owner Is Nothing Then
                    Return False
                End If

                owner.PinStandaloneBridgitToFinishedReportDesigner()

            Case BridgitChatType.VizDesigner
                Dim owner = If(_visualizeDesignerContextOwner, ResolveOpenForm(Of Visualize)())
                If owner Is Nothing Then
                    Return False
                End If

                owner.PinStandaloneBridgitToVisualizeDesigner()

            Case Else
                Dim owner As VDMMain = ResolveOpenForm(Of VDMMain)()
                If owner Is Nothing Then
                    Return False
                End If

                owner.PinStandaloneBridgitToVdmMain()
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Re-shows the existing dock instead of re-docking. It returns False for a missing, disposed
    ''' or disposing owner, which makes ShowStandaloneContextForm drop the pinned state and fall
    ''' back to the floating window.
    ''' </summary>
    Private Function TryShowCurrentDockHost() As Boolean
        If _currentDockOwner Is Nothing OrElse _currentDockOwner.IsDisposed OrElse _currentDockOwner.Disposing Then
            Return False
        End If

        Select Case True
            Case TypeOf _currentDockOwner Is VDMMain
                DirectCast(_currentDockOwner, VDMMain).ShowStandaloneBridgitDock()

            Case TypeOf _currentDockOwner Is FinishedReportingViewer
                DirectCast(_currentDockOwner, FinishedReportingViewer).ShowStandaloneBridgitDock()

            Case TypeOf _currentDockOwner Is VisualizeViewer
                DirectCast(_currentDockOwner, VisualizeViewer).ShowStandaloneBridgitDock()

            Case TypeOf _currentDockOwner Is FinishedReporting
                DirectCast(_currentDockOwner, FinishedReporting).ShowStandaloneBridgitDock()

            Case TypeOf _currentDockOwner Is Visualize
                DirectCast(_currentDockOwner, Visualize).ShowStandaloneBridgitDock()

            Case Else
                _currentDockOwner.BringToFront()
        End Select

        Return True
    End Function

    ''' <summary>
    ''' RestoreFloatingHost must run first, while the panel still sits in the old dock host. The
    ''' dock fields are then reset and the chrome is refreshed to its floating look.
    ''' </summary>
    Private Sub ClearDockHostState()
        RestoreFloatingHost()

        _hostPlacement = BridgitHostPlacement.Floating
        _currentDockOwner = Nothing
        _currentDockHost = Nothing
        _currentDockCaption = ""
        UpdateHostModePanel()
    End Sub

    ''' <summary>
    ''' Each Show…Context method sets the context type and stores the given owner for that type.
    ''' BuildStandaloneContextKey reads only the owner field that matches the type, so leftover
    ''' owner fields of other types do not change the key.
    ''' </summary>
    Public Async Sub ShowReportBuilderContext(owner As VDMMain)
        _standaloneContextType = BridgitChatType.ReportBuilder
        _reportBuilderContextOwner = owner
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = Nothing
        ShowStandaloneContextForm()
    End Sub

    Public Async Sub ShowFinishedReportViewerContext(owner As FinishedReportingViewer)
        _standaloneContextType = BridgitChatType.FRViewer
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = owner
        _visualizeContextOwner = Nothing
        ShowStandaloneContextForm()
    End Sub

    Public Async Sub ShowVisualizeViewerContext(owner As VisualizeViewer)
        _standaloneContextType = BridgitChatType.VizViewer
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = owner
        ShowStandaloneContextForm()
    End Sub

    Public Async Sub ShowFinishedReportDesignerContext(owner As FinishedReporting)
        _standaloneContextType = BridgitChatType.FRDesigner
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = Nothing
        _finishedReportDesignerContextOwner = owner
        _visualizeDesignerContextOwner = Nothing
        ShowStandaloneContextForm()
    End Sub

    Public Async Sub ShowVisualizeDesignerContext(owner As Visualize)
        _standaloneContextType = BridgitChatType.VizDesigner
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = Nothing
        _finishedReportDesignerContextOwner = Nothing
        _visualizeDesignerContextOwner = owner
        ShowStandaloneContextForm()
    End Sub

    ''' <summary>
    ''' When pinned and the dock can still be shown, the context is applied inside the dock.
    ''' Otherwise the floating form is shown, restored from minimized, brought forward and activated
    ''' before the context is applied, so the chat control is visible when the attach runs.
    ''' </summary>
    Private Sub ShowStandaloneContextForm()
        If _hostPlacement = BridgitHostPlacement.Pinned Then
            If TryShowCurrentDockHost() Then
                ApplyPendingStandaloneContext()
                Return
            End If

            ClearDockHostState()
        End If

        If Not Visible Then
            Show()
        End If

        If WindowState = FormWindowState.Minimized Then
            WindowState = FormWindowState.Normal
        End If

        BringToFront()
        Activate()
        ApplyPendingStandaloneContext()
    End Sub

    ''' <summary>
    ''' Entry point for other forms. It marshals onto the UI thread with BeginInvoke, because the
    ''' chat control and the owner forms must only be touched on that thread.
    ''' </summary>
    Friend Sub ApplyCurrentStandaloneContext()
        If InvokeRequired Then
            BeginInvoke(Sub() ApplyCurrentStandaloneContext())
            Return
        End If

        ApplyPendingStandaloneContext()
    End Sub

    ''' <summary>
    ''' Fire-and-forget wrapper. Exceptions from the awaited task surface on the UI synchronization
    ''' context instead of to a caller.
    ''' </summary>
    Private Async Sub ApplyPendingStandaloneContext()
        If aiChat Is Nothing OrElse aiChat.IsDisposed Then
            Return
        End If

        Await ApplyPendingStandaloneContextAsync()
    End Sub

    ''' <summary>
    ''' Coalesces overlapping attach requests. If a task for the same key is still running, or
    ''' deferInitialRequest is set and a task for that key is stored, callers await that task
    ''' instead of starting a second attach. A different key always starts a new task, which
    ''' replaces the stored one.
    ''' </summary>
    Private Async Function ApplyPendingStandaloneContextAsync(Optional deferInitialRequest As Boolean = False) As System.Threading.Tasks.Task
        If Not aiChat Is Nothing AndAlso Not aiChat.IsDisposed Then
            Dim contextKey = BuildStandaloneContextKey()
            Dim applyTask As System.Threading.Tasks.Task
            If _standaloneAttachmentTask IsNot Nothing AndAlso (Not _standaloneAttachmentTask.IsCompleted OrElse deferInitialRequest) AndAlso
               String.Equals(_standaloneAttachmentKey, contextKey, StringComparison.Ordinal) Then
                applyTask = _standaloneAttachmentTask
            Else
                applyTask = ApplyPendingStandaloneContextCoreAsync(contextKey, deferInitialRequest)
                _standaloneAttachmentKey = contextKey
                _standaloneAttachmentTask = applyTask
            End If

            Try
                Await applyTask
            Finally
                ' The stored task is cleared only by the caller whose task is still current and
                ' finished. A newer attach for another key is left in place, so it can still be
                ' joined.
                If _standaloneAttachmentTask Is applyTask AndAlso applyTask.IsCompleted Then
                    _standaloneAttachmentKey = Nothing
                    _standaloneAttachmentTask = Nothing
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Order matters here. The previous owner is detached first so its messages are captured under
    ''' the old key. Next the chat is registered and its composer options are reset, voice off. Then
    ''' the new owner is attached. Only after that are the attached key, type, owner and chat id
    ''' recorded for the binding checks.
    ''' </summary>
    Private Async Function ApplyPendingStandaloneContextCoreAsync(contextKey As String, deferInitialRequest As Boolean) As System.Threading.Tasks.Task
        Dim detachedPreviousOwner = False
        If ShouldDetachStandaloneContext(contextKey) Then
            Await DetachStandaloneContextOwnerAsync("Switching Bridgit to a new context.")
            detachedPreviousOwner = True
        End If

        Await RegisterChatAsync(aiChat)
        If Not aiChat Is Nothing AndAlso Not aiChat.IsDisposed Then
            Await ApplyGeneralChatComposerOptionsAsync(False)
        End If

        ' General and any unmatched type attach no owner, but they still reach the bookkeeping
        ' below.
        Select Case _standaloneContextType
            Case BridgitChatType.ReportBuilder
                If Not _reportBuilderContextOwner Is Nothing Then
                    _reportBuilderContextOwner.AttachStandaloneReportBuilderChat(aiChat, deferInitialRequest)
                End If

            Case BridgitChatType.FRViewer
                If Not _finishedReportContextOwner Is Nothing Then
                    _finishedReportContextOwner.AttachStandaloneFinishedReportViewerChat(aiChat, deferInitialRequest)
                End If

            Case BridgitChatType.VizViewer
                If Not _visualizeContextOwner Is Nothing Then
                    _visualizeContextOwner.AttachStandaloneVisualizeViewerChat(aiChat, deferInitialRequest)
                End If

            Case BridgitChatType.FRDesigner
                If Not _finishedReportDesignerContextOwner Is Nothing Then
                    _finishedReportDesignerContextOwner.AttachStandaloneFinishedReportDesignerChat(aiChat, deferInitialRequest)
                End If

            Case BridgitChatType.VizDesigner
                If Not _visualizeDesignerContextOwner Is Nothing Then
                    _visualizeDesignerContextOwner.AttachStandaloneVisualizeDesignerChat(aiChat, deferInitialRequest)
                End If
        End Select

        ' After a context switch, an in-flight request is cancelled and the visible transcript is
        ' emptied, so the old context's messages are not shown under the new owner.
        If detachedPreviousOwner AndAlso Not aiChat Is Nothing AndAlso Not aiChat.IsDisposed Then
            aiChat.CancelRequestAsync()
            If _standaloneContextMessages.TryGetValue(contextKey, Nothing) OrElse aiChat.Messages.Count > 0 Then
                ClearVisibleStandaloneMessagesForTransition()
            End If
        End If

        _activeStandaloneContextKey = contextKey
        _attachedStandaloneContextKey = contextKey
        _attachedStandaloneContextType = _standaloneContextType
        ' Records the current work-context owner, which DetachStandaloneContextOwnerReferences
        ' later casts to the type stored just above.
        _attachedStandaloneContextOwner = CurrentWorkContextOwner()
        _attachedStandaloneChatId = TryCast(aiChat.Tag, String)
        ' Updates the context chip after a short delay, tagged with this key so that a later
        ' switch discards it.
        QueueStandaloneContextChipSync(contextKey, GetStandaloneContextChipLabel())
    End Function

    ''' <summary>
    ''' True only when four things hold together. The active and attached keys both equal
    ''' contextKey. The chat's Tag id is non-blank and matches both the registered id and the
    ''' attached id. The registry settings for that id carry the current context type. Any mismatch,
    ''' such as a re-registered chat with a new Tag, reports the binding as stale.
    ''' </summary>
    Private Function HasCurrentStandaloneContextBinding(contextKey As String) As Boolean
        If aiChat Is Nothing OrElse aiChat.IsDisposed Then
            Return False
        End If

        If Not String.Equals(_activeStandaloneContextKey, contextKey, StringComparison.Ordinal) OrElse
           Not String.Equals(_attachedStandaloneContextKey, contextKey, StringComparison.Ordinal) Then
            Return False
        End If

        Dim currentChatId = TryCast(aiChat.Tag, String)
        If String.IsNullOrWhiteSpace(currentChatId) OrElse
           Not String.Equals(currentChatId, _workContextRegisteredChatId, StringComparison.Ordinal) OrElse
           Not String.Equals(currentChatId, _attachedStandaloneChatId, StringComparison.Ordinal) Then
            Return False
        End If

        Dim settings As BridgeitSettings = Nothing
        Return ChatSettingsRegistry.TryGet(currentChatId, settings) AndAlso
               settings IsNot Nothing AndAlso
               settings.ChatType = _standaloneContextType
    End Function

    ''' <summary>
    ''' Used by owner forms to confirm that they, with their context type and the given chat id, are
    ''' still the live binding for this chat.
    ''' </summary>
    Friend Function HasStandaloneContextBinding(chat As AIChatControl, contextType As BridgitChatType, owner As Form, chatId As String) As Boolean
        Return IsStandaloneContextActive(chat, contextType, owner) AndAlso
               String.Equals(TryCast(chat.Tag, String), chatId, StringComparison.Ordinal) AndAlso
               HasCurrentStandaloneContextBinding(BuildStandaloneContextKey())
    End Function

    ''' <summary>
    ''' True while an attachment task is stored for the current key, so an owner can wait for it
    ''' instead of attaching again.
    ''' </summary>
    Friend Function IsStandaloneContextAttachmentPending(chat As AIChatControl, contextType As BridgitChatType, owner As Form) As Boolean
        Return IsStandaloneContextActive(chat, contextType, owner) AndAlso
               _standaloneAttachmentTask IsNot Nothing AndAlso
               String.Equals(_standaloneAttachmentKey, BuildStandaloneContextKey(), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Does nothing unless the caller is the active context. With resetConversation, pending work
    ''' context is cancelled before the host is re-registered.
    ''' </summary>
    Friend Sub RefreshStandaloneContextBinding(chat As AIChatControl, contextType As BridgitChatType, owner As Form, Optional resetConversation As Boolean = False)
        If Not IsStandaloneContextActive(chat, contextType, owner) Then
            Return
        End If

        If resetConversation Then
            CancelPendingWorkContext()
        End If

        RegisterWorkContextHost()
        ' The chat id is refreshed only when the attached key still matches the current one, so a
        ' stale attach does not take over a new chat id.
        If String.Equals(_attachedStandaloneContextKey, BuildStandaloneContextKey(), StringComparison.Ordinal) Then
            _attachedStandaloneChatId = TryCast(chat.Tag, String)
        End If
    End Sub

    ''' <summary>
    ''' Label for the context chip. It differs from the dock tooltip name: ReportBuilder shows
    ''' "Query Building", and General shows "General Chat".
    ''' </summary>
    Private Function GetStandaloneContextChipLabel() As String
        Select Case _standaloneContextType
            Case BridgitChatType.ReportBuilder
                Return "Query Building"

            Case BridgitChatType.FRViewer
                Return "Finished Report"

            Case BridgitChatType.VizViewer
                Return "Visualize"

            Case BridgitChatType.FRDesigner
                Return "Finished Reports Designer"

            Case BridgitChatType.VizDesigner
                Return "Visualize Designer"

            Case Else
                Return "General Chat"
        End Select
    End Function

    Private Async Sub ApplyGeneralChatContext()
        If aiChat Is Nothing OrElse aiChat.IsDisposed Then
            Return
        End If

        Await ApplyGeneralChatContextAsync()
    End Sub

    ''' <summary>
    ''' Returns the chat to the ownerless General context. If the chat is gone, the active key is
    ''' only blanked, so pending chip syncs and later detach checks see no active context.
    ''' </summary>
    Private Async Function ApplyGeneralChatContextAsync() As System.Threading.Tasks.Task
        If aiChat Is Nothing OrElse aiChat.IsDisposed Then
            _activeStandaloneContextKey = ""
            Return
        End If

        _standaloneContextType = BridgitChatType.General
        _reportBuilderContextOwner = Nothing
        _finishedReportContextOwner = Nothing
        _visualizeContextOwner = Nothing
        _finishedReportDesignerContextOwner = Nothing
        _visualizeDesignerContextOwner = Nothing
        ' Detaches the previous owner without capturing its messages. That is unlike
        ' DetachStandaloneContextOwnerAsync, which saves them first.
        DetachStandaloneContextOwnerReferences()
        ' With the General type this always yields "Bridgit". The key is set active only after
        ' RegisterChatAsync completes.
        Dim contextKey = BuildStandaloneContextKey()
        Await RegisterChatAsync(aiChat)
        _activeStandaloneContextKey = contextKey
        Await ApplyGeneralChatComposerOptionsAsync(False)
        QueueStandaloneContextChipSync(contextKey, GetStandaloneContextChipLabel())
    End Function

    ''' <summary>
    ''' Waits 100 ms so the chat UI can settle. It then refreshes the chip only if
    ''' expectedContextKey is still active. A switch within that window makes this call return
    ''' without touching the chip.
    ''' </summary>
    Private Async Sub QueueStandaloneContextChipSync(expectedContextKey As String, expectedLabel As String)
        Await System.Threading.Tasks.Task.Delay(100)
        If Not IsStandaloneContextKeyActive(expectedContextKey) Then
            Return
        End If

        RefreshHostWorkContext(aiChat,
                                             expectedLabel,
                                             "HtmlBodyPanel",
                                             expectedContextKey,
                                             performSingleAttempt:=True)
    End Sub

    ''' <summary>
    ''' A Nothing key is treated as "", so it matches only when no context is active.
    ''' </summary>
    Private Function IsStandaloneContextKeyActive(expectedContextKey As String) As Boolean
        Return Not aiChat Is Nothing AndAlso
               String.Equals(_activeStandaloneContextKey, If(expectedContextKey, ""), StringComparison.Ordinal)
    End Function

    Private Function BuildStandaloneContextKey() As String
        Return BuildStandaloneContextKey(
            _standaloneContextType,
            _reportBuilderContextOwner,
            _finishedReportContextOwner,
            _visualizeContextOwner,
            _finishedReportDesignerContextOwner,
            _visualizeDesignerContextOwner)
    End Function

    ''' <summary>
    ''' Builds the key from the type name and the matching owner's hash code, for example
    ''' "FRViewer:" followed by that form's hash code. A missing owner gives "FRViewer:none", and
    ''' General or any other type gives "Bridgit".
    ''' </summary>
    Private Shared Function BuildStandaloneContextKey(
                contextType As BridgitChatType,
                reportBuilderOwner As VDMMain,
                finishedReportOwner As FinishedReportingViewer,
                visualizeOwner As VisualizeViewer,
                finishedReportDesignerOwner As FinishedReporting,
                visualizeDesignerOwner As Visualize) As String
        Select Case contextType
            Case BridgitChatType.ReportBuilder
                Return "ReportBuilder:" & If(reportBuilderOwner Is Nothing, "none", CStr(reportBuilderOwner.GetHashCode()))

            Case BridgitChatType.FRViewer
                Return "FRViewer:" & If(finishedReportOwner Is Nothing, "none", CStr(finishedReportOwner.GetHashCode()))

            Case BridgitChatType.VizViewer
                Return "VizViewer:" & If(visualizeOwner Is Nothing, "none", CStr(visualizeOwner.GetHashCode()))

            Case BridgitChatType.FRDesigner
                Return "FRDesigner:" & If(finishedReportDesignerOwner Is Nothing, "none", CStr(finishedReportDesignerOwner.GetHashCode()))

            Case BridgitChatType.VizDesigner
                Return "VizDesigner:" & If(visualizeDesignerOwner Is Nothing, "none", CStr(visualizeDesignerOwner.GetHashCode()))

            Case Else
                Return "Bridgit"
        End Select
    End Function

    ''' <summary>
    ''' Detach is needed only when some context is active and the next key differs. For example,
    ''' "ReportBuilder:12" followed by "FRViewer:34" gives True, while an empty active key gives
    ''' False.
    ''' </summary>
    Private Function ShouldDetachStandaloneContext(nextContextKey As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(_activeStandaloneContextKey) AndAlso
               Not String.Equals(_activeStandaloneContextKey, If(nextContextKey, ""), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Messages are saved before the request is cancelled, so the transcript under the old key is
    ''' kept. By default it is kept after the detach too. With preserveMessages False, the saved
    ''' copy is dropped again.
    ''' </summary>
    Private Async Function DetachStandaloneContextOwnerAsync(reason As String, Optional preserveMessages As Boolean = True) As System.Threading.Tasks.Task
        CaptureActiveStandaloneContextMessages()
        Await CancelActiveRequestAndClearUnpinnedFileBufferAsync(reason)
        If Not preserveMessages Then
            ClearActiveStandaloneContextMessages()
        End If
        DetachStandaloneContextOwnerReferences()
    End Function

    ''' <summary>
    ''' The attached key and chat id are cleared first, so the binding checks fail from this point
    ''' on. The detach call goes to the owner that was last attached, with its context type.
    ''' </summary>
    Private Sub DetachStandaloneContextOwnerReferences()
        _attachedStandaloneContextKey = ""
        _attachedStandaloneChatId = ""

        ' Any type without a case here, General included, has no owner detach.
        Select Case _attachedStandaloneContextType
            Case BridgitChatType.ReportBuilder
                Dim owner = TryCast(_attachedStandaloneContextOwner, VDMMain)
                If Not owner Is Nothing Then
                    owner.DetachStandaloneReportBuilderChat(aiChat)
                End If

            Case BridgitChatType.FRViewer
                Dim owner = TryCast(_attachedStandaloneContextOwner, FinishedReportingViewer)
                If Not owner Is Nothing Then
                    owner.DetachStandaloneFinishedReportViewerChat(aiChat)
                End If

            Case BridgitChatType.VizViewer
                Dim owner = TryCast(_attachedStandaloneContextOwner, VisualizeViewer)
                If Not owner Is Nothing Then
                    owner.DetachStandaloneVisualizeViewerChat(aiChat)
                End If

            Case BridgitChatType.FRDesigner
                Dim owner = TryCast(_attachedStandaloneContextOwner, FinishedReporting)
                If Not owner Is Nothing Then
                    owner.DetachStandaloneFinishedReportDesignerChat(aiChat)
                End If

            Case BridgitChatType.VizDesigner
                Dim owner = TryCast(_attachedStandaloneContextOwner, Visualize)
                If Not owner Is Nothing Then
                    owner.DetachStandaloneVisualizeDesignerChat(aiChat)
                End If
        End Select

        ' These are reset after the detach call, so a second call before the next attach finds no
        ' owner and detaches nothing.
        _attachedStandaloneContextType = BridgitChatType.General
        _attachedStandaloneContextOwner = Nothing
    End Sub

    ''' <summary>
    ''' Snapshots the chat transcript under the active key so that returning to that context can
    ''' restore it. The General key "Bridgit", an empty key and an empty transcript are skipped, so
    ''' an empty save never overwrites a stored one. Exceptions from the save or the history write
    ''' are swallowed.
    ''' </summary>
    Private Sub CaptureActiveStandaloneContextMessages()
        If aiChat Is Nothing OrElse String.IsNullOrWhiteSpace(_activeStandaloneContextKey) Then
            Return
        End If

        If String.Equals(_activeStandaloneContextKey, "Bridgit", StringComparison.Ordinal) Then
            Return
        End If

        Try
            Dim messages = aiChat.SaveMessages()
            If messages Is Nothing Then
                Return
            End If

            Dim messageArray = messages.ToArray()
            If messageArray.Length = 0 Then
                Return
            End If

            _standaloneContextMessages(_activeStandaloneContextKey) = messageArray
            SaveActiveChatHistory()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Empties only what the chat control shows. The per-key transcripts stored in
    ''' _standaloneContextMessages stay untouched.
    ''' </summary>
    Private Sub ClearVisibleStandaloneMessagesForTransition()
        If aiChat Is Nothing Then
            Return
        End If

        Try
            aiChat.LoadMessages(Array.Empty(Of BlazorChatMessage)())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The history name is cleared even when no key is active. The per-key transcript and its
    ''' history name are removed only when a key is active.
    ''' </summary>
    Private Sub ClearActiveStandaloneContextMessages()
        _workContextHistoryName = Nothing
        If String.IsNullOrWhiteSpace(_activeStandaloneContextKey) Then
            Return
        End If

        _standaloneContextMessages.Remove(_activeStandaloneContextKey)
        _standaloneContextHistoryNames.Remove(_activeStandaloneContextKey)
    End Sub

    ''' <summary>
    ''' Copies the base options into a new dictionary before overriding allowVoiceDiscussion, so the
    ''' source options are not changed. When no value is passed, the base setting is sent unchanged.
    ''' </summary>
    Private Async Function ApplyGeneralChatComposerOptionsAsync(Optional voiceDiscussionEnabled As Boolean? = Nothing) As System.Threading.Tasks.Task
        If aiChat Is Nothing OrElse aiChat.IsDisposed Then
            Return
        End If

        Dim options = GetBridgeITChatOptions().ToDictionary(Function(p) p.Key, Function(p) p.Value)
        If voiceDiscussionEnabled.HasValue Then
            options("allowVoiceDiscussion") = voiceDiscussionEnabled.Value
        End If
        Await aiChat.SetOptionsAsync(options)
    End Function

End Class
