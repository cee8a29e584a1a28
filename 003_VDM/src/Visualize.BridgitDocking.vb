' Adds an "Ask Bridgit" ribbon button and a right-side dock panel to the Visualize form. It pins,
' shows, pops out and hides the standalone BridgeIt_Form inside that panel, detaches its chat, and
' builds the seed messages for a new designer chat. The dock manager and panel are created lazily
' by SetupBridgitDocking, so the show and pin paths call it first; BridgeIt_Form then fills
' bridgitDesignerDockContentHost through DockIntoVisualizeDesigner. The Friend entry points return
' early while the form is disposing and re-post themselves with BeginInvoke when called off the UI
' thread. Whether the user docked or popped out is persisted through SaveBridgitDockPreference.
Option Compare Text
Imports System.IO
Imports System.Text
Imports DevExpress.Skins
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraEditors
Imports Microsoft.Extensions.AI

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Function ShowSaveChangesPrompt() As DialogResult
        ' Shows only the file-name part of GlobalVars.CQVFileName, or "the new view" when no view
        ' file is set; the Yes/No/Cancel result goes back unchanged for the caller to act on.
        Dim cqvName As String = If(GlobalVars.CQVFileName = "", "the new view", Path.GetFileName(GlobalVars.CQVFileName))
        Return XtraMessageBox.Show(Me, $"Want to save your changes to {cqvName}?", "Save Changes", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
    End Function
    ''' <summary>
    ''' Runs once before the first Visualize instance, so bonus skins are registered and form
    ''' skinning is on before any instance initializes.
    ''' </summary>
    Shared Sub New()
        DevExpress.UserSkins.BonusSkins.Register()
        SkinManager.EnableFormSkins()
    End Sub
    Public Sub New()
        InitializeComponent()
        ' Must follow InitializeComponent, because it reads RibbonControl1 and HomeRibbonPage1,
        ' which are created there.
        SetupBridgitDesignerEntryPoint()
    End Sub
    Private Sub SetupBridgitDesignerEntryPoint()
        ' At design time nothing is added, so the button exists only when the form actually runs.
        If ComponentModel.LicenseManager.UsageMode = ComponentModel.LicenseUsageMode.Designtime Then Exit Sub
        ' The Nothing check stops a repeated call from adding a second button.
        If bridgitDesignerEntryPoint Is Nothing AndAlso RibbonControl1 IsNot Nothing Then
            bridgitDesignerEntryPoint = New BarButtonItem() With {
                .Caption = "Ask Bridgit",
                .Hint = "Ask Bridgit",
                .Name = "BtnBuildWithBridgitDesigner",
                .Id = RibbonControl1.Manager.GetNewItemId(),
                .Visibility = BarItemVisibility.Always,
                .PaintStyle = BarItemPaintStyle.CaptionInMenu,
                .RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
            }
            Try
                ' The icon is borrowed from VDMMain's resources; any failure to load it is
                ' swallowed and the button is left without an image.
                Dim components As New ComponentModel.ComponentResourceManager(GetType(VDMMain))
                bridgitDesignerEntryPoint.ImageOptions.SvgImage = TryCast(components.GetObject("BtnOpenBridgit.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
            Catch
            End Try
            ' The item is registered with the ribbon before it is linked to a group and to the
            ' page header, so one item and one click handler serve both places.
            RibbonControl1.Items.Add(bridgitDesignerEntryPoint)
            Dim bridgitGroup As New DevExpress.XtraBars.Ribbon.RibbonPageGroup("Bridgit") With {
                .Name = "bridgitDesignerRibbonGroup",
                .ShowCaptionButton = False
            }
            bridgitGroup.ItemLinks.Add(bridgitDesignerEntryPoint)
            HomeRibbonPage1.Groups.Add(bridgitGroup)
            RibbonControl1.PageHeaderItemLinks.Add(bridgitDesignerEntryPoint)
            AddHandler bridgitDesignerEntryPoint.ItemClick, AddressOf BtnBuildWithBridgitDesigner_ItemClick
        End If
    End Sub
    Friend Function IsStandaloneBridgitDockShown() As Boolean
        ' AutoHide is not Hidden, so an auto-hidden panel still counts as shown here.
        Return bridgitDesignerDockPanel IsNot Nothing AndAlso
               Not bridgitDesignerDockPanel.IsDisposed AndAlso
               bridgitDesignerDockPanel.Visibility <> DockVisibility.Hidden
    End Function
    Private Sub SetupBridgitDocking()
        If ComponentModel.LicenseManager.UsageMode = ComponentModel.LicenseUsageMode.Designtime Then Exit Sub
        ' A live panel is reused; a disposed one is rebuilt together with a new content host.
        If bridgitDesignerDockPanel IsNot Nothing AndAlso Not bridgitDesignerDockPanel.IsDisposed Then Return
        If bridgitDesignerDockManager Is Nothing Then
            ' Added to the form's components container, so the manager is disposed along with that
            ' container; it is created only once.
            bridgitDesignerDockManager = New DockManager(components)
            bridgitDesignerDockManager.Form = Me
            bridgitDesignerDockManager.MenuManager = RibbonControl1
            bridgitDesignerDockManager.DockingOptions.HidePanelsImmediately = DevExpress.XtraBars.Docking.Helpers.HidePanelsImmediatelyMode.Always
        End If
        bridgitDesignerDockContentHost = New DevExpress.XtraEditors.PanelControl() With {
            .Dock = DockStyle.Fill,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Name = "bridgitDesignerDockContentHost"
        }
        ' AddPanel wraps the content host; BridgeIt_Form later docks its content into this host,
        ' not into the panel directly.
        bridgitDesignerDockPanel = bridgitDesignerDockManager.AddPanel(bridgitDesignerDockContentHost, DockingStyle.Right, "Bridgit")
        bridgitDesignerDockPanel.Name = "bridgitDesignerDockPanel"
        bridgitDesignerDockPanel.Options.ShowAutoHideButton = True
        ' With the close button off, leaving the dock goes through the pop-out header button or
        ' auto-hide.
        bridgitDesignerDockPanel.Options.ShowCloseButton = False
        bridgitDesignerDockPanel.Options.AllowFloating = True
        ' The header button calls PopOutStandaloneBridgitFromVisualizeDesigner, which undocks the
        ' form and hides this panel.
        BridgeIt_Form.AddBridgitUndockHeaderButton(bridgitDesignerDockPanel, AddressOf PopOutStandaloneBridgitFromVisualizeDesigner)
        ' The 520-pixel width and Hidden state are only initial; ShowStandaloneBridgitDock
        ' recomputes the width on every show.
        bridgitDesignerDockPanel.Width = 520
        bridgitDesignerDockPanel.OriginalSize = New Size(520, bridgitDesignerDockPanel.OriginalSize.Height)
        bridgitDesignerDockPanel.Visibility = DockVisibility.Hidden
    End Sub
    Friend Sub PinStandaloneBridgitToVisualizeDesigner()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() PinStandaloneBridgitToVisualizeDesigner())
            Return
        End If
        ' Stops here if BridgeIt_Form declines the VizDesigner context for this form.
        If Not My.Forms.BridgeIt_Form.CanActivateStandaloneContext(BridgitChatType.VizDesigner, Me, True, Nothing, Nothing) Then Return
        SetupBridgitDocking()
        ' If no panel could be built, for example at design time, the form is shown in its
        ' Visualize designer context without docking.
        If bridgitDesignerDockPanel Is Nothing OrElse bridgitDesignerDockContentHost Is Nothing Then
            My.Forms.BridgeIt_Form.ShowVisualizeDesignerContext(Me)
            Return
        End If
        ' The content is moved into the host first, then the panel is made visible, the context is
        ' applied, and the docked preference is saved.
        My.Forms.BridgeIt_Form.DockIntoVisualizeDesigner(Me, bridgitDesignerDockContentHost, False)
        ShowStandaloneBridgitDock()
        My.Forms.BridgeIt_Form.ApplyCurrentStandaloneContext()
        SaveBridgitDockPreference(True)
    End Sub
    Friend Sub ShowStandaloneBridgitDock()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() ShowStandaloneBridgitDock())
            Return
        End If
        SetupBridgitDocking()
        If bridgitDesignerDockPanel Is Nothing Then Return
        ' BeginUpdate batches the width, visibility and docking changes into one layout pass; the
        ' Finally always ends the update, even if DockTo throws.
        bridgitDesignerDockManager.BeginUpdate()
        Try
            ' Width is 32% of the client width, clamped to 420..900. For example, 2000 gives 640,
            ' 1000 gives 320 raised to 420, and 3000 gives 960 cut to 900.
            bridgitDesignerDockPanel.Width = Math.Max(420, Math.Min(CInt(ClientSize.Width * 0.32R), 900))
            ' OriginalSize is kept in step with the new width.
            bridgitDesignerDockPanel.OriginalSize = New Size(bridgitDesignerDockPanel.Width, bridgitDesignerDockPanel.OriginalSize.Height)
            bridgitDesignerDockPanel.Visibility = DockVisibility.Visible
            ' Re-docks to the right edge at index 0 only when the user has floated or moved the
            ' panel.
            If bridgitDesignerDockPanel.Dock <> DockingStyle.Right OrElse bridgitDesignerDockPanel.Index <> 0 Then
                bridgitDesignerDockPanel.DockTo(DockingStyle.Right, 0)
            End If
        Finally
            bridgitDesignerDockManager.EndUpdate()
        End Try
        bridgitDesignerDockPanel.Focus()
    End Sub
    Friend Sub PopOutStandaloneBridgitFromVisualizeDesigner()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() PopOutStandaloneBridgitFromVisualizeDesigner())
            Return
        End If
        ' The form leaves the dock before the panel is hidden, and the undocked preference is
        ' recorded.
        My.Forms.BridgeIt_Form.PopOutFromVisualizeDesigner()
        HideStandaloneBridgitDock(True)
    End Sub
    ''' <summary>
    ''' Passing False hides the panel without changing the stored preference.
    ''' </summary>
    Friend Sub HideStandaloneBridgitDock(Optional savePreference As Boolean = True)
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() HideStandaloneBridgitDock(savePreference))
            Return
        End If
        If bridgitDesignerDockPanel IsNot Nothing Then bridgitDesignerDockPanel.Visibility = DockVisibility.Hidden
        If savePreference Then SaveBridgitDockPreference(False)
    End Sub
    Private Shared Sub SaveBridgitDockPreference(dockInVisualizeDesigner As Boolean)
        ' An unchanged value is skipped, so repeated show and hide calls do not rewrite the
        ' options file.
        If GlobalVars.VDMSettings.Bridgit_DockInVisualizeDesigner = dockInVisualizeDesigner Then Return
        GlobalVars.VDMSettings.Bridgit_DockInVisualizeDesigner = dockInVisualizeDesigner
        UpdateOptionsFile.WriteOptions()
    End Sub
    Private Sub ReleaseStandaloneBridgitDockIfOpen()
        ' Only the first open BridgeIt_Form found is asked to release this form as its dock host.
        For Each openForm As Form In Application.OpenForms
            Dim bridgit = TryCast(openForm, BridgeIt_Form)
            If bridgit IsNot Nothing Then
                bridgit.ReleaseDockHost(Me)
                Exit For
            End If
        Next
    End Sub

    Friend Sub DetachStandaloneVisualizeDesignerChat(chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl)
        If InvokeRequired Then
            BeginInvoke(Sub() DetachStandaloneVisualizeDesignerChat(chat))
            Return
        End If
        ' A Nothing chat clears state unconditionally; otherwise state is cleared only when the
        ' chat is the current designerAiChat, so a stale chat detaching does not wipe a newer one.
        If chat Is Nothing OrElse ReferenceEquals(designerAiChat, chat) Then
            ' The thinking status is cleared while designerAiChat still refers to the chat, before
            ' the field is set to Nothing.
            AiChatWebViewEnhancements.ClearFinishedReportDesignerThinkingStatus(designerAiChat)
            visualizeDesignerProgressText = ""
            ClearVisualizeDesignerCandidates()
            designerAiChat = Nothing
            ' The registry entry is keyed by designerChatId and this form.
            VisualizeDesignerBridgitRegistry.Remove(designerChatId, Me)
        End If
    End Sub

    Private Function BuildVisualizeDesignerChatSettings() As BridgeitSettings
        ' With no current view or no saved settings, the defaults from the VizDesigner constructor
        ' are used.
        Dim currentView As ViewInfo = GlobalVars.RunInfo.ReturnView()
        Dim saved As BridgeitSettings = Nothing
        If currentView IsNot Nothing Then saved = currentView.VizDesignerBridgitSettings
        Dim settings As New BridgeitSettings(BridgitChatType.VizDesigner)
        ' Only the listed fields are copied from the view's saved settings into a fresh object, so
        ' the saved instance itself is not handed to the chat.
        If saved IsNot Nothing Then
            settings.WebTools = saved.WebTools
            settings.CodeInterpreter = saved.CodeInterpreter
            settings.IncludeLayout = saved.IncludeLayout
            settings.Prompt = saved.Prompt
            settings.SystemPrompt = saved.SystemPrompt
            settings.Timeout = saved.Timeout
            settings.APILogging = saved.APILogging
        End If
        Return settings
    End Function
    Private Sub SeedVisualizeDesignerChat(chatId As String, settings As BridgeitSettings, Optional deferInitialRequest As Boolean = False)
        ' Without a chat, nothing is sent.
        If designerAiChat Is Nothing Then Return
        ' Three messages go out in order, each normalized: the chat-id marker as System, the
        ' generated system prompt as System, then the saved prompt as User unless deferred or
        ' blank.
        designerAiChat.SendMessage(GlobalVars.NormalizePromptForChat($"[[BRIDGIT_CHAT_ID:{chatId}]]"), ChatRole.System, Nothing)
        designerAiChat.SendMessage(GlobalVars.NormalizePromptForChat(BuildVisualizeDesignerSystemPrompt(settings)), ChatRole.System, Nothing)
        If Not deferInitialRequest AndAlso settings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(settings.Prompt) Then
            designerAiChat.SendMessage(GlobalVars.NormalizePromptForChat(settings.Prompt), ChatRole.User, Nothing)
        End If
    End Sub

    Private Function BuildVisualizeDesignerSystemPrompt(settings As BridgeitSettings) As String
        ' The prompt is built as markdown sections; the saved SystemPrompt is appended last, under
        ' its own heading, only when it is not blank.
        Dim builder As New StringBuilder()
        builder.AppendLine("# Visualize Designer Bridgit")
        builder.AppendLine()
        builder.AppendLine("## Role")
        builder.AppendLine("- Interpret the user's dashboard request model-first and return a complete native DevExpress design plan for the currently open Visualize Designer.")
        builder.AppendLine("- The VDM-owned local orchestrator supplies the complete capability cards, live schema, current dashboard state, relevant examples, and native commands selected for this request.")
        builder.AppendLine("- Treat that live per-turn context and its state revision as authoritative. Use only its exact data-source, field, item, page, property, and command identifiers.")
        builder.AppendLine("- Do not omit a requested feature to reduce payload size. Choose typed operations first, reviewed declarative properties next, exact native commands when appropriate, and validated complete XML for remaining public DevExpress capabilities.")
        builder.AppendLine("- Ask one focused clarification only when the request cannot be grounded safely in the available schema and dashboard state.")
        builder.AppendLine()
        builder.AppendLine("## Execution contract")
        builder.AppendLine("- Return only the structured VisualizeDesignerAssistantContract. Include the exact expectedRevision from live context for every mutating response.")
        builder.AppendLine("- Keep operations dependency-ordered. Objects created earlier in a plan are available to later operations in that same plan.")
        builder.AppendLine("- Represent every requested detail and preserve unrelated dashboard state. Never claim success; the local host validates, commits, verifies, and reports the result.")
        builder.AppendLine("- Never create an external connection, credential, executable payload, script, event handler, or unregistered custom dashboard item.")
        builder.AppendLine("- Design changes are prepared in a detached native Designer, rendered, independently reviewed against the request and postconditions, and committed only after approval. Include every requested requirement in postconditions and executable operations; postconditions alone do not apply changes.")
        builder.AppendLine("- Keep interactionMode=design for autonomous design work. Set interactionMode=native_dialog only when the user explicitly asks to open a native editor or dialog: return exactly one execute_native_command and no other operations. Opening a dialog does not verify or autonomously apply its values.")
        builder.AppendLine("- In design mode, native Insert commands, check/edit commands and galleries may be staged; use typed operations or validated XML instead of a native button that would open an interactive dialog.")
        builder.AppendLine("- Set voiceCompletion to one brief past-tense sentence for the host to use only after verified success.")
        builder.AppendLine()
        builder.AppendLine("## Grounding")
        builder.AppendLine("- Use schema and design metadata without requesting or exposing bound row values.")
        builder.AppendLine("- Keep behavior database-, customer-, report-, and industry-neutral unless the live context or user request supplies domain language.")
        ' A Nothing settings object or a blank SystemPrompt leaves the prompt at the fixed
        ' sections only.
        If settings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(settings.SystemPrompt) Then
            builder.AppendLine()
            builder.AppendLine("## Saved Dashboard Guidance")
            builder.AppendLine(settings.SystemPrompt)
        End If
        Return builder.ToString()
    End Function

End Class
