' Adds a button to the report designer's ribbon that docks the shared Bridgit assistant window
' into a right-side panel of the designer's dock manager. The button toggles that panel, and the
' panel can pop the window back out. The docking choice is saved in the options file. The panel
' and its content host are created lazily by SetupBridgitDocking and reused afterwards. Each show
' or hide is moved onto the UI thread and keeps the widths of the other right-docked tool panels.
' When a chat control attaches, it is registered under this form's chat id and seeded once with an
' id marker, a system prompt and an optional user prompt.
Option Compare Text

Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Text.Json.Serialization
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.AIIntegration
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraRichEdit.Import.Doc
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraPivotGrid
Imports DevExpress.DataProcessing.InMemoryDataProcessor
Imports System.Text.Json
Imports System.Linq.Expressions
Imports Microsoft.Data.SqlClient
Imports System.Net.Mail
Imports DevExpress.XtraReports.UserDesigner
Imports System.ComponentModel
Imports System.Drawing
Imports Markdig
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.Extensions
Imports System.Net.Http.Json
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.Utils.Svg


Partial Public Class FinishedReporting
Inherits DevExpress.XtraBars.Ribbon.RibbonForm
Implements IFinishedReportDesignerBridgitHost, IFinishedReportDesignerAsyncContextHost

    Friend WithEvents btnRefreshData As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnRefreshWithTop100 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnSearchData As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents PrintPreviewStaticItem1 As DevExpress.XtraPrinting.Preview.PrintPreviewStaticItem
    Friend WithEvents ProgressBarEditItem1 As DevExpress.XtraPrinting.Preview.ProgressBarEditItem
    Friend WithEvents RepositoryItemProgressBar1 As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar
    Friend WithEvents PrintPreviewBarItem6 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents CommandBarItem8 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents PrintPreviewStaticItem2 As DevExpress.XtraPrinting.Preview.PrintPreviewStaticItem
    Friend WithEvents ZoomTrackBarEditItem1 As DevExpress.XtraPrinting.Preview.ZoomTrackBarEditItem
    Friend WithEvents RepositoryItemZoomTrackBar1 As DevExpress.XtraEditors.Repository.RepositoryItemZoomTrackBar
    Friend WithEvents CommandBarEditItem8 As DevExpress.XtraReports.UserDesigner.CommandBarEditItem
    Friend WithEvents RepositoryItemLookUpEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit
    Friend WithEvents CommandBarCheckItem9 As DevExpress.XtraReports.UserDesigner.CommandBarCheckItem
    Friend WithEvents CommandBarItem6 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem7 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents XrDesignRibbonPageGroup43 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup42 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Private bridgitDesignerEntryPoint As BarButtonItem
    Private bridgitDesignerDockPanel As DockPanel
    Private bridgitDesignerDockContentHost As PanelControl
    ''' <summary>
    ''' Unique for each form instance: the fixed prefix plus 32 hex digits, because the "N" format
    ''' drops the dashes. It is the key used with FinishedReportDesignerBridgitRegistry and is also
    ''' sent to the chat as a system marker.
    ''' </summary>
    Private ReadOnly designerChatId As String = "FRDesigner_" & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Fixed for the life of the form; it is copied into designerAiAttachmentId whenever a
    ''' different chat control attaches.
    ''' </summary>
    Private ReadOnly designerAttachmentId As String = Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Stays empty until a chat attaches.
    ''' </summary>
    Private designerAiAttachmentId As String = ""
    ''' <summary>
    ''' The Ordinal comparer keeps key lookups case-sensitive, because Option Compare Text changes
    ''' only the = and Like string operators and not dictionary comparers.
    ''' </summary>
    Private finishedDesignerCandidates As Dictionary(Of String, FinishedDesignerCandidate) = New Dictionary(Of String, FinishedDesignerCandidate)(StringComparer.Ordinal)
    Private finishedDesignerUndo As Stack(Of FinishedDesignerUndoSnapshot) = New Stack(Of FinishedDesignerUndoSnapshot)()
    Private finishedDesignerRequirements As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Cleared when the current chat detaches.
    ''' </summary>
    Private finishedDesignerProgressText As String = ""
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Runs after InitializeComponent because it needs RibbonControl1 and RibbonPage1 to exist.
        SetupBridgitDesignerEntryPoint()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub SetupBridgitDesignerEntryPoint()
        ' Skipped while the form is hosted in the forms designer, so the button is added only at
        ' run time.
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Exit Sub
        ' Makes repeated calls harmless: an existing button or a missing ribbon ends the setup.
        If bridgitDesignerEntryPoint IsNot Nothing OrElse RibbonControl1 Is Nothing Then Exit Sub

        bridgitDesignerEntryPoint = New BarButtonItem With {
            .Caption = "Ask Bridgit",
            .Hint = "Ask Bridgit",
            .Name = "BtnBuildWithBridgitDesigner",
            .Visibility = BarItemVisibility.Always,
            .PaintStyle = BarItemPaintStyle.CaptionInMenu,
            .RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
        }

        ' The icon is borrowed from VDMMain's resources. TryCast gives Nothing when the resource
        ' is not an SvgImage, and any exception is swallowed, which leaves the button without an
        ' image.
        Try
            Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(VDMMain))
            bridgitDesignerEntryPoint.ImageOptions.SvgImage = TryCast(resources.GetObject("BtnOpenBridgit.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Catch
        End Try

        ' The item joins the ribbon's Items collection before it is linked. It is then linked
        ' twice, into a "Bridgit" group on RibbonPage1 and into the page header area, and both
        ' links fire the same click handler.
        RibbonControl1.Items.Add(bridgitDesignerEntryPoint)
        Dim bridgitGroup As New DevExpress.XtraBars.Ribbon.RibbonPageGroup("Bridgit") With {
            .Name = "bridgitDesignerRibbonGroup",
            .ShowCaptionButton = False
        }
        bridgitGroup.ItemLinks.Add(bridgitDesignerEntryPoint)
        RibbonPage1.Groups.Add(bridgitGroup)
        RibbonControl1.PageHeaderItemLinks.Add(bridgitDesignerEntryPoint)

        AddHandler bridgitDesignerEntryPoint.ItemClick, AddressOf BtnBuildWithBridgitDesigner_ItemClick
    End Sub

    Private Sub BtnBuildWithBridgitDesigner_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' Works as a toggle. If the assistant is already docked here and its panel is showing, the
        ' panel is hidden with False, so the saved docking preference stays as it is. Otherwise
        ' the assistant is pinned into this designer.
        If My.Forms.BridgeIt_Form.IsDockedInHost(Me) AndAlso IsStandaloneBridgitDockShown() Then
            HideStandaloneBridgitDock(False)
            Exit Sub
        End If

        PinStandaloneBridgitToFinishedReportDesigner()
    End Sub

    Friend Function IsStandaloneBridgitDockShown() As Boolean
        ' Any state other than Hidden counts as shown, so an auto-hidden panel is treated as
        ' shown.
        Return bridgitDesignerDockPanel IsNot Nothing AndAlso Not bridgitDesignerDockPanel.IsDisposed AndAlso bridgitDesignerDockPanel.Visibility <> DockVisibility.Hidden
    End Function

    ''' <summary>
    ''' Records the widths of only the visible, right-docked root panels other than the Bridgit
    ''' panel, so they can be put back after the Bridgit panel is added or resized.
    ''' </summary>
    Private Function CaptureDesignerToolWidths() As Dictionary(Of DockPanel, Integer)
        Dim widths As New Dictionary(Of DockPanel, Integer)()
        For Each panel As DockPanel In XrDesignDockManager1.RootPanels
            If Not ReferenceEquals(panel, bridgitDesignerDockPanel) AndAlso panel.Dock = DockingStyle.Right AndAlso panel.Visibility = DockVisibility.Visible Then
                widths.Add(panel, panel.Width)
            End If
        Next

        Return widths
    End Function

    ''' <summary>
    ''' Panels disposed in the meantime are skipped.
    ''' </summary>
    Private Shared Sub RestoreDesignerToolWidths(widths As Dictionary(Of DockPanel, Integer))
        For Each entry In widths
            If Not entry.Key.IsDisposed Then
                entry.Key.Width = entry.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' With no file name the prompt reads "the new view"; otherwise it shows only the file part of
    ''' the path, so "C:\Views\Sales.cqv" becomes "Sales.cqv". Returns Yes, No or Cancel.
    ''' </summary>
    Private Function ShowSaveChangesPrompt() As DialogResult
        Dim reportName As String = If(GlobalVars.CQVFileName = "", "the new view", Path.GetFileName(GlobalVars.CQVFileName))
        Return XtraMessageBox.Show(Me, String.Format("Want to save your changes to {0}?", reportName), "Save Changes", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
    End Function

    ''' <summary>
    ''' Idempotent. It creates the panel only when none exists or the old one was disposed, and it
    ''' does nothing at design time or without a dock manager.
    ''' </summary>
    Private Sub SetupBridgitDocking()
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Exit Sub
        If bridgitDesignerDockPanel IsNot Nothing AndAlso Not bridgitDesignerDockPanel.IsDisposed Then Exit Sub
        If XrDesignDockManager1 Is Nothing Then Exit Sub

        bridgitDesignerDockContentHost = New PanelControl() With {
            .Dock = DockStyle.Fill,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Name = "bridgitDesignerDockContentHost"
        }

        ' The widths are captured before the batch of dock changes, because adding a right-docked
        ' panel can shrink its neighbours.
        Dim preservedToolWidths = CaptureDesignerToolWidths()
        XrDesignDockManager1.BeginUpdate()
        Try
            bridgitDesignerDockPanel = XrDesignDockManager1.AddPanel(bridgitDesignerDockContentHost, DockingStyle.Right, "Bridgit")
            bridgitDesignerDockPanel.Name = "bridgitDesignerDockPanel"
            ' Places the panel at index 0 among the right-docked panels, the same position
            ' ShowStandaloneBridgitDock restores later.
            bridgitDesignerDockPanel.DockTo(DockingStyle.Right, 0)
            bridgitDesignerDockPanel.Options.ShowAutoHideButton = True
            bridgitDesignerDockPanel.Options.ShowCloseButton = False
            bridgitDesignerDockPanel.Options.AllowFloating = True
            ' The header button returns the assistant to its own window through
            ' PopOutStandaloneBridgitFromFinishedReportDesigner.
            BridgeIt_Form.AddBridgitUndockHeaderButton(bridgitDesignerDockPanel, AddressOf PopOutStandaloneBridgitFromFinishedReportDesigner)

            ' The panel starts at 520 pixels wide, with OriginalSize kept at the same width and
            ' its height left unchanged. It is created hidden and appears only when
            ' ShowStandaloneBridgitDock runs.
            bridgitDesignerDockPanel.Width = 520
            bridgitDesignerDockPanel.OriginalSize = New Size(520, bridgitDesignerDockPanel.OriginalSize.Height)
            bridgitDesignerDockPanel.Visibility = DockVisibility.Hidden
        Finally
            XrDesignDockManager1.EndUpdate()
        End Try
        ' Restored after EndUpdate, once the dock manager has finished its own layout pass.
        RestoreDesignerToolWidths(preservedToolWidths)
    End Sub

    Friend Sub PinStandaloneBridgitToFinishedReportDesigner()
        ' Leaves quietly on a form that is disposed or being disposed. Calls from other threads
        ' are re-posted to the UI thread with BeginInvoke and return at once.
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(Sub() PinStandaloneBridgitToFinishedReportDesigner())
            Exit Sub
        End If
        ' BridgeIt_Form can refuse the activation, and in that case nothing is docked.
        If Not My.Forms.BridgeIt_Form.CanActivateStandaloneContext(BridgitChatType.FRDesigner, Me, True, Nothing, Nothing) Then Exit Sub

        SetupBridgitDocking()
        ' If the dock panel could not be built, the designer context is shown in the standalone
        ' Bridgit window instead.
        If bridgitDesignerDockPanel Is Nothing OrElse bridgitDesignerDockContentHost Is Nothing Then
            My.Forms.BridgeIt_Form.ShowFinishedReportDesignerContext(Me)
            Exit Sub
        End If

        ' The order matters: the panel is made visible first, then the assistant's content moves
        ' into the host, then the preference is saved as True, and focus goes to the host last.
        ShowStandaloneBridgitDock()
        My.Forms.BridgeIt_Form.DockIntoFinishedReportDesigner(Me, bridgitDesignerDockContentHost)
        SaveBridgitDockPreference(True)
        BringToFront()
        Activate()
        bridgitDesignerDockContentHost.Focus()
    End Sub

    Friend Sub ShowStandaloneBridgitDock()
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(Sub() ShowStandaloneBridgitDock())
            Exit Sub
        End If

        SetupBridgitDocking()
        If bridgitDesignerDockPanel Is Nothing Then Exit Sub

        Dim preservedToolWidths = CaptureDesignerToolWidths()
        XrDesignDockManager1.BeginUpdate()
        Try
            ' The width is 32% of the form's client width, clamped between 420 and 900. A
            ' 1000-pixel form gives 320, raised to 420; 2000 gives 640; 3000 gives 960, lowered to
            ' 900.
            bridgitDesignerDockPanel.Width = Math.Max(420, Math.Min(CInt(ClientSize.Width * 0.32), 900))
            bridgitDesignerDockPanel.OriginalSize = New Size(bridgitDesignerDockPanel.Width, bridgitDesignerDockPanel.OriginalSize.Height)
            bridgitDesignerDockPanel.Visibility = DockVisibility.Visible
            ' The panel is re-docked only if the user has moved it off the right side or away from
            ' index 0.
            If bridgitDesignerDockPanel.Dock <> DockingStyle.Right OrElse bridgitDesignerDockPanel.Index <> 0 Then
                bridgitDesignerDockPanel.DockTo(DockingStyle.Right, 0)
            End If
        Finally
            XrDesignDockManager1.EndUpdate()
        End Try
        RestoreDesignerToolWidths(preservedToolWidths)
        bridgitDesignerDockPanel.Focus()
    End Sub

    Friend Sub PopOutStandaloneBridgitFromFinishedReportDesigner()
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(Sub() PopOutStandaloneBridgitFromFinishedReportDesigner())
            Exit Sub
        End If

        ' The assistant is taken out of the host first; the panel is then hidden, and the saved
        ' preference becomes False.
        My.Forms.BridgeIt_Form.PopOutFromFinishedReportDesigner()
        HideStandaloneBridgitDock()
    End Sub

    ''' <summary>
    ''' By default the preference is saved; the toggle button passes False so that hiding the panel
    ''' does not change the stored choice.
    ''' </summary>
    Friend Sub HideStandaloneBridgitDock(Optional savePreference As Boolean = True)
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(Sub() HideStandaloneBridgitDock(savePreference))
            Exit Sub
        End If

        If bridgitDesignerDockPanel IsNot Nothing Then
            bridgitDesignerDockPanel.Visibility = DockVisibility.Hidden
        End If
        If savePreference Then
            SaveBridgitDockPreference(False)
        End If
    End Sub

    Private Shared Sub SaveBridgitDockPreference(dockInFinishedReportsDesigner As Boolean)
        ' The options file is written only when the value actually changes.
        If GlobalVars.VDMSettings.Bridgit_DockInFinishedReportsDesigner <> dockInFinishedReportsDesigner Then
            GlobalVars.VDMSettings.Bridgit_DockInFinishedReportsDesigner = dockInFinishedReportsDesigner
            UpdateOptionsFile.WriteOptions()
        End If
    End Sub

    ''' <summary>
    ''' Searches Application.OpenForms rather than using My.Forms.BridgeIt_Form, because reading the
    ''' My.Forms default instance would create the form when it is not open. Only the first
    ''' BridgeIt_Form found is released.
    ''' </summary>
    Private Sub ReleaseStandaloneBridgitDockIfOpen()
        Dim bridgitForm As BridgeIt_Form = Nothing
        For Each openForm As Form In Application.OpenForms
            bridgitForm = TryCast(openForm, BridgeIt_Form)
            If bridgitForm IsNot Nothing Then Exit For
        Next

        If bridgitForm IsNot Nothing Then
            bridgitForm.ReleaseDockHost(Me)
        End If
    End Sub

    ''' <summary>
    ''' An Async Sub wrapper for callers that cannot await; an exception from the awaited task is
    ''' raised on the synchronization context, not returned to the caller.
    ''' </summary>
    Friend Async Sub AttachStandaloneFinishedReportDesignerChat(chat As AIChatControl, Optional resetConversation As Boolean = False)
        Await AttachStandaloneFinishedReportDesignerChatAsync(chat, resetConversation)
    End Sub

    Friend Async Function AttachStandaloneFinishedReportDesignerChatAsync(chat As AIChatControl, Optional resetConversation As Boolean = False, Optional deferInitialRequest As Boolean = False) As Task
        If Disposing OrElse IsDisposed OrElse chat Is Nothing Then Exit Function

        ' When no panel exists yet, one is built, the assistant is docked into it while it stays
        ' hidden, and the code pauses 150 ms before continuing.
        If bridgitDesignerDockPanel Is Nothing OrElse bridgitDesignerDockPanel.IsDisposed Then
            SetupBridgitDocking()
            If bridgitDesignerDockPanel IsNot Nothing Then
                My.Forms.BridgeIt_Form.DockIntoFinishedReportDesigner(Me, bridgitDesignerDockContentHost)
                bridgitDesignerDockPanel.Visibility = DockVisibility.Hidden
                Await Task.Delay(150)
            End If
        End If

        ' The form is registered under its chat id on every attach, not only the first.
        FinishedReportDesignerBridgitRegistry.Register(designerChatId, Me)

        ' A different chat control resets the initialized flag so the new control gets seeded;
        ' re-attaching the same control keeps the flag.
        If designerAiChat IsNot chat Then
            designerAiChat = chat
            designerAiAttachmentId = designerAttachmentId
            designerChatInitialized = False
        End If

        Await My.Forms.BridgeIt_Form.AttachExternalChat(Me, designerAiChat, "DESIGN", designerAiAttachmentId, designerAiChat, Me, BuildFinishedReportDesignerChatSettings(), designerChatId, resetConversation)
        ' The await can outlast the control or see it replaced, so seeding happens only for the
        ' still-current, not-yet-initialized chat.
        If chat.IsDisposed Then Exit Function
        If designerAiChat IsNot chat OrElse designerChatInitialized Then Exit Function

        Dim settings = BuildFinishedReportDesignerChatSettings()
        AiChatWebViewEnhancements.InitializeFinishedReportDesignerChat(chat, designerChatId)
        SeedFinishedReportDesignerChat(designerChatId, settings, deferInitialRequest)

        ' Set only after seeding, so a later attach of the same control skips seeding.
        designerAiAttachmentId = designerAttachmentId
        designerChatInitialized = True
    End Function

    Friend Sub DetachStandaloneFinishedReportDesignerChat(chat As AIChatControl)
        If InvokeRequired Then
            BeginInvoke(Sub() DetachStandaloneFinishedReportDesignerChat(chat))
            Exit Sub
        End If
        ' Passing Nothing detaches whatever chat is current, and a chat other than the current one
        ' is ignored. Detaching clears the progress text, the thinking status, the registry entry
        ' and the pending candidates.
        If chat Is Nothing OrElse ReferenceEquals(designerAiChat, chat) Then
            finishedDesignerProgressText = ""
            If designerAiChat IsNot Nothing Then AiChatWebViewEnhancements.ClearFinishedReportDesignerThinkingStatus(designerAiChat)
            FinishedReportDesignerBridgitRegistry.Remove(designerChatId, Me)
            ClearFinishedDesignerCandidates()
            designerAiChat = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Starts from fresh FRDesigner settings and copies six fields from the current view's saved
    ''' settings. Without a view or saved settings, the constructor's defaults are used.
    ''' </summary>
    Private Function BuildFinishedReportDesignerChatSettings() As BridgeitSettings
        Dim view = GlobalVars.RunInfo.ReturnView()
        Dim savedSettings As BridgeitSettings = Nothing
        If view IsNot Nothing Then savedSettings = view.FRDesignerBridgitSettings
        Dim settings As New BridgeitSettings(BridgitChatType.FRDesigner)
        If savedSettings IsNot Nothing Then
            settings.WebTools = savedSettings.WebTools
            settings.CodeInterpreter = savedSettings.CodeInterpreter
            settings.IncludeLayout = savedSettings.IncludeLayout
            settings.Prompt = savedSettings.Prompt
            settings.SystemPrompt = savedSettings.SystemPrompt
            settings.APILogging = savedSettings.APILogging
        End If
        Return settings
    End Function

    ''' <summary>
    ''' Sends up to three messages in order, each normalized first: the chat-id marker as a system
    ''' message, the system prompt, then the saved user prompt. The user prompt is skipped when it
    ''' is deferred, blank or missing.
    ''' </summary>
    Private Sub SeedFinishedReportDesignerChat(chatId As String, settings As BridgeitSettings, Optional deferInitialRequest As Boolean = False)
        If designerAiChat Is Nothing Then Exit Sub
        designerAiChat.SendMessage(GlobalVars.NormalizePromptForChat($"[[BRIDGIT_CHAT_ID:{chatId}]]"), Microsoft.Extensions.AI.ChatRole.System, Nothing)
        designerAiChat.SendMessage(GlobalVars.NormalizePromptForChat(BuildFinishedReportDesignerSystemPrompt(settings)), Microsoft.Extensions.AI.ChatRole.System, Nothing)
        If Not deferInitialRequest AndAlso settings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(settings.Prompt) Then designerAiChat.SendMessage(GlobalVars.NormalizePromptForChat(settings.Prompt), Microsoft.Extensions.AI.ChatRole.User, Nothing)
    End Sub

    ''' <summary>
    ''' Returns a fixed two-line instruction.
    ''' </summary>
    Private Function BuildFinishedReportDesignerSystemPrompt(settings As BridgeitSettings) As String
        Return "# Bridgit Finished Reports Designer" & vbCrLf &
"Use the current report context supplied on each turn to build and refine native editable reports. Do not claim a change succeeded before the host validates and applies it."
    End Function

    ''' <summary>
    ''' Serializes the active design panel's report layout to XML text as UTF-8. It returns an empty
    ''' string when there is no report or any step throws.
    ''' </summary>
    Private Function TryExportFinishedReportDesignerLayoutXml() As String
        Try
            Dim report = ReportDesigner1?.ActiveDesignPanel?.Report
            If report Is Nothing Then Return ""
            Using stream As New MemoryStream()
                report.SaveLayoutToXml(stream)
                Return Encoding.UTF8.GetString(stream.ToArray())
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Null or blank input comes back as "" or unchanged, and text within the limit is returned as
    ''' is. Longer text keeps the head and the tail, each at least 500 characters, joined by a
    ''' marker. For example, 10000 characters with maxChars 4000 keep 2000 at each end and report
    ''' "6000 characters omitted".
    ''' </summary>
    Private Shared Function TrimDesignerContext(value As String, maxChars As Integer) As String
        If String.IsNullOrWhiteSpace(value) OrElse value.Length <= maxChars Then Return If(value, "")
        Dim keep = Math.Max(500, maxChars \ 2)
        Dim omitted = value.Length - keep * 2
        Return value.Substring(0, keep) & $"{Environment.NewLine}...[{omitted} characters omitted]...{Environment.NewLine}" & value.Substring(value.Length - keep)
    End Function
End Class
