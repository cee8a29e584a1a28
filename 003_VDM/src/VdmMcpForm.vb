' Runs the settings window for a local MCP server. The user chooses which connection profiles to
' share, sets the port and startup options, publishes the URL and API key as Windows user
' environment values, starts or stops the server, and reads its activity log and each profile's
' saved knowledge status. Edits go through QueueSettingsSave and a debounce timer to SaveSettings.
' UpdateState, run on every activity tick, refreshes the buttons, the environment readiness and
' the four-step checklist drawn by UpdateSetupProgress. The flags busy, savingSettings,
' loadingProfiles, initializingSettings and readinessBusy stop these paths from re-entering one
' another. Option Compare Text makes every = and <> string comparison below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Runtime.CompilerServices
Imports DevExpress.Utils
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Container
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraTab
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Windows.Forms.Design
Imports System.ComponentModel
Imports Markdig
Imports System.Text

''' <summary>
''' The profile grid is bound to profileRows, whose Enabled column is the working copy of the
''' sharing choices. The settings field holds the last loaded or saved values and is replaced only
''' after a save succeeds.
''' </summary>
Friend NotInheritable Class VdmMcpForm

    Private ReadOnly server As VdmMcpServer
    Private ReadOnly settingsStore As VdmMcpSettingsStore
    ''' <summary>
    ''' Receives a variable name and a value. DeleteClientEnvironment and PublishEnvironment pass
    ''' Nothing as the value for variables that should no longer be set.
    ''' </summary>
    Private ReadOnly environmentWriter As Action(Of String, String)
    ''' <summary>
    ''' When the constructor gets no reader, this becomes a function that returns Nothing for every
    ''' name.
    ''' </summary>
    Private ReadOnly environmentReader As Func(Of String, String)
    ''' <summary>
    ''' Token can be Nothing after loading. The constructor and RefreshEnvironmentStatus then try to
    ''' fill it from ReadClientApiKey, using the reader and ApiKeyHash.
    ''' </summary>
    Private settings As VdmMcpSettings
    ''' <summary>
    ''' Passed to settingsStore.Save on the next save and cleared once a save succeeds. Until then
    ''' the notification text reports that defaults are shown.
    ''' </summary>
    Private settingsLoadFailed As Boolean
    ''' <summary>
    ''' Cached result of the last RefreshEnvironmentStatus. It decides checklist step 1, whether Set
    ''' Environment is enabled, and the readiness flag passed to SetupMessage.
    ''' </summary>
    Private environmentReady As Boolean
    ''' <summary>
    ''' Gets two columns, Profile (String) and Enabled (Boolean), in BuildProfiles.
    ''' ReloadProfileList rebuilds its rows and SaveSettings reads them.
    ''' </summary>
    Private ReadOnly profileRows As New DataTable
    ''' <summary>
    ''' Built once per type through ActionIcon. UpdateState switches startStop between startIcon and
    ''' stopIcon, and RefreshEnvironmentStatus switches the status item between the ready and
    ''' pending icons.
    ''' </summary>
    Private Shared ReadOnly startIcon As SvgImage = ActionIcon("<path fill=""#228D4F"" d=""M9 5L27 16L9 27Z""/>")
    Private Shared ReadOnly stopIcon As SvgImage = ActionIcon("<path fill=""#D64545"" d=""M7 7H25V25H7Z""/>")
    Private Shared ReadOnly environmentReadyIcon As SvgImage = ActionIcon("<circle fill=""#228D4F"" cx=""16"" cy=""16"" r=""14""/><path fill=""#FFFFFF"" d=""M7 16L13 22L25 10L22 7L13 16L10 13Z""/>")
    Private Shared ReadOnly environmentPendingIcon As SvgImage = ActionIcon("<path fill=""#D64545"" d=""M16 2L31 29H1Z""/><path fill=""#FFFFFF"" d=""M14 10H18V20H14ZM14 23H18V26H14Z""/>")
    ''' <summary>
    ''' Starts True so that handlers fired while the constructor assigns initial control values
    ''' (port EditValue, checkbox Checked) do not queue a save. The constructor clears it at its
    ''' end.
    ''' </summary>
    Private initializingSettings As Boolean = True
    ''' <summary>
    ''' Set while ReloadProfileList clears and refills the rows, so grid changes made there never
    ''' queue a save.
    ''' </summary>
    Private loadingProfiles As Boolean
    ''' <summary>
    ''' Re-entry guard for SaveSettings. It also makes QueueSettingsSave ignore events raised while
    ''' a save is running.
    ''' </summary>
    Private savingSettings As Boolean
    ''' <summary>
    ''' Set by QueueSettingsSave and cleared only by a successful save. The timer tick saves only
    ''' while it is set.
    ''' </summary>
    Private settingsDirty As Boolean
    ''' <summary>
    ''' True while ToggleServer is starting or stopping the server. Most actions return early and
    ''' UpdateState disables controls while it is set.
    ''' </summary>
    Private busy As Boolean
    ''' <summary>
    ''' Local time of the last successful start, shown in the status caption as HH:mm:ss.
    ''' </summary>
    Private lastCapturedAt As DateTime?
    ''' <summary>
    ''' Markdig pipeline with HTML disabled, so raw HTML inside markdown is not rendered as markup.
    ''' </summary>
    Private Shared ReadOnly guidanceMarkdownPipeline As MarkdownPipeline = MarkdownExtensions.DisableHtml(New MarkdownPipelineBuilder()).Build()
    ''' <summary>
    ''' One panel per checklist step. Only the count of four from the range matters; the numbers
    ''' themselves are ignored.
    ''' </summary>
    Private ReadOnly setupSteps() As HtmlContentControl = Enumerable.Range(1, 4).[Select](Function(number) MarkdownPanel()).ToArray()
    Private ReadOnly profileKnowledgeStatus As HtmlContentControl = MarkdownPanel()
    Private profilesPanel As GroupControl
    Private setupCopied As Boolean
    Private readinessBusy As Boolean
    ''' <summary>
    ''' Nothing makes this DateTime.MinValue, so the first activity tick always finds more than 10
    ''' seconds elapsed and reads readiness.
    ''' </summary>
    Private readinessCheckedAt As DateTime = Nothing
    ''' <summary>
    ''' Fingerprint of the knowledge files behind the status currently shown. An empty value forces
    ''' the next read to re-render.
    ''' </summary>
    Private readinessStamp As String = ""
    ''' <summary>
    ''' Supplied by the owner after construction. While it is Nothing, Open Knowledge stays disabled
    ''' and OpenSelectedKnowledge does nothing.
    ''' </summary>
    Friend KnowledgeEditorOpener As Action(Of String, Form)

    ''' <summary>
    ''' Convenience overload with no reader, so every environment read returns Nothing.
    ''' </summary>
    Friend Sub New(ByVal mcpServer As VdmMcpServer, ByVal settingsDirectory As String, ByVal publisher As Action(Of String, String))
        Me.New(mcpServer, settingsDirectory, publisher, Nothing)
    End Sub

    ''' <summary>
    ''' Order matters. Settings must exist before the window size is applied and before
    ''' BuildWorkspace reads Port, StartWithVdm and KnowledgeEmbeddingCalls. Handlers are attached
    ''' only after the controls are built.
    ''' </summary>
    Friend Sub New(ByVal mcpServer As VdmMcpServer, ByVal settingsDirectory As String, ByVal publisher As Action(Of String, String), ByVal reader As Func(Of String, String))
        Me.server = mcpServer
        Me.settingsStore = New VdmMcpSettingsStore(settingsDirectory)
        ' The writer is required. The reader is optional.
        If publisher Is Nothing Then Throw New ArgumentNullException(NameOf(publisher))
        Me.environmentWriter = publisher
        Me.environmentReader = If(reader, Function(variableName) Nothing)
        ' If loading fails, defaults with a fresh token are used, and settingsLoadFailed is set so
        ' the first save passes that state to the store.
        Try
            Me.settings = Me.settingsStore.Load()
        Catch ex As Exception
            Me.settings = New VdmMcpSettings With {.Token = VdmMcpSettings.NewToken()}
            Me.settingsLoadFailed = True
        End Try
        ' Recovery failures are ignored on purpose. Token stays Nothing, and SetClientEnvironment
        ' later takes the new-key path.
        If Me.settings.Token Is Nothing Then
            Try
                Me.settings.Token = VdmMcpSettingsStore.ReadClientApiKey(Me.environmentReader, Me.settings.ApiKeyHash)
            Catch ex As Exception
            End Try
        End If
        Me.Text = "VDM MCP Server"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.MinimumSize = New Size(1100, 720)
        ' MinimumSize is already 1100 by 720, so Windows Forms raises any smaller saved size to
        ' that minimum.
        Me.Size = New Size(Me.settings.WindowWidth, Me.settings.WindowHeight)
        Me.LookAndFeel.UseDefaultLookAndFeel = True
        ' Chooses the window icon from the product name. Under Option Compare Text the match
        ' ignores letter case.
        Select Case Application.ProductName
            Case "Ontario Reports™", "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select

        Me.settings.UseEnabledProfiles()
        ' BuildRibbon must run first, because BuildWorkspace sets profilesPanel and
        ' UpdateSetupProgress does nothing until profilesPanel exists.
        Me.BuildRibbon()
        Me.BuildWorkspace()
        ' The endpoint box is anchored on both sides so it stretches with its column. The port box
        ' keeps its width.
        For Each textEditor In {Me.port, Me.endpoint}
            textEditor.Properties.AutoHeight = True
            textEditor.Anchor = AnchorStyles.Left Or If(textEditor Is Me.endpoint, AnchorStyles.Right, AnchorStyles.None)
        Next

        AddHandler Me.startStop.ItemClick, AddressOf Me.ToggleServer
        ' Copies the text UpdateState last put in endpoint: the server's endpoint while running,
        ' otherwise the address computed from the port.
        AddHandler Me.copyEndpoint.ItemClick, Sub() Me.CopyValue(Me.endpoint.Text, "MCP URL copied.")
        ' Environment status is refreshed first, so the copied message reflects current readiness.
        ' setupCopied is set only when the clipboard write succeeds.
        AddHandler Me.copyConfiguration.ItemClick, Sub()
                                                       Dim address As String = VdmMcpSettingsStore.Address(Convert.ToInt32(Me.port.Value))
                                                       Me.RefreshEnvironmentStatus()
                                                       If Me.CopyValue(VdmMcpClientConfiguration.SetupMessage(address, Me.server.IsRunning, Me.environmentReady), "Setup copied. After completing steps 1, 2 and 3, restart your agent and its parent terminal (if used), then paste the message.") Then
                                                           Me.setupCopied = True
                                                           Me.UpdateSetupProgress()
                                                       End If
                                                   End Sub
        AddHandler Me.openKnowledge.ItemClick, AddressOf Me.OpenSelectedKnowledge
        ' Async lambda, so the readiness refresh for the newly focused profile runs without
        ' blocking the grid.
        AddHandler Me.profileView.FocusedRowChanged, Async Sub() Await Me.RefreshProfileReadinessAsync()
        ' Any profile cell change makes an earlier copied setup stale and queues a save. During
        ' ReloadProfileList the save is suppressed by loadingProfiles.
        AddHandler Me.profileRows.ColumnChanged, Sub()
                                                     Me.setupCopied = False
                                                     Me.UpdateSetupProgress()
                                                     Me.QueueSettingsSave()
                                                 End Sub
        AddHandler Me.setEnvironment.ItemClick, AddressOf Me.SetEnvironmentAndNotify
        AddHandler Me.deleteEnvironment.ItemClick, AddressOf Me.ConfirmDeleteEnvironment
        AddHandler Me.resetToken.ItemClick, AddressOf Me.ResetAccessToken
        ' UpdateState rewrites the displayed URL for the new port while the server is stopped.
        AddHandler Me.port.EditValueChanged, Sub()
                                                 Me.setupCopied = False
                                                 Me.UpdateState()
                                                 Me.QueueSettingsSave()
                                             End Sub
        AddHandler Me.startAutomatically.CheckedChanged, Sub() Me.QueueSettingsSave()
        AddHandler Me.knowledgeEmbeddingCalls.CheckedChanged, Sub() Me.QueueSettingsSave()
        ' Saves the window size after the user finishes resizing.
        AddHandler Me.ResizeEnd, Sub() Me.QueueSettingsSave()
        ' Debounce. Each QueueSettingsSave restarts the timer. A tick while a server toggle is
        ' running restarts the timer again instead of saving in the middle of it.
        AddHandler Me.settingsSaveTimer.Tick, Sub()
                                                  Me.settingsSaveTimer.Stop()
                                                  If Me.busy Then
                                                      Me.settingsSaveTimer.Start()
                                                  ElseIf Me.settingsDirty Then
                                                      Me.SaveSettings()
                                                  End If
                                              End Sub
        ' Each tick refreshes the status, environment and activity log. Profile readiness is read
        ' again only when the form is visible and more than 10 seconds have passed since the last
        ' check.
        AddHandler Me.activityTimer.Tick, Async Sub()
                                              Me.UpdateState()
                                              If Me.Visible AndAlso DateTime.UtcNow - Me.readinessCheckedAt > TimeSpan.FromSeconds(10) Then Await Me.RefreshProfileReadinessAsync()
                                          End Sub
        ' When the form becomes visible again, both the environment and profile readiness are
        ' refreshed, since they may have changed while it was hidden.
        AddHandler Me.VisibleChanged, Async Sub()
                                          If Not Me.Visible Then Return
                                          Me.RefreshEnvironmentStatus()
                                          Await Me.RefreshProfileReadinessAsync()
                                      End Sub
        ' A user close only hides the form, and stays open if the save fails so the error message
        ' remains visible. While busy no save is tried and hiding is allowed. For other close
        ' reasons the save is attempted and the close proceeds.
        AddHandler Me.FormClosing, Sub(sender, e)
                                       Dim canClose As Boolean = Me.busy OrElse Me.SaveSettings()
                                       If e.CloseReason = CloseReason.UserClosing Then
                                           e.Cancel = True
                                           If canClose Then Me.Hide()
                                       End If
                                   End Sub
        ' The rows are still empty here, so every enabled state comes from the loaded
        ' settings.Profiles.
        Me.ReloadProfileList()
        Me.notification.Text = If(Me.settingsLoadFailed, "Saved setup could not be loaded. Defaults are shown; changing a setting preserves a backup before replacing it.", "Settings: " & Me.settingsStore.SettingsPath)
        Me.UpdateState()
        ' From this point on, control changes queue saves.
        Me.initializingSettings = False
        Me.activityTimer.Start()
    End Sub

    ''' <summary>
    ''' Replaces the status message, which the notification TextChanged handler mirrors into the
    ''' status bar.
    ''' </summary>
    Friend Sub ShowStartupMessage(ByVal message As String)
        Me.notification.Text = message
    End Sub

    ''' <summary>
    ''' The profile list is reloaded only while stopped and idle, so newly available profiles appear
    ''' without disturbing a running or starting server. Current check states are kept by the
    ''' reload.
    ''' </summary>
    Friend Sub OpenCentered(ByVal owner As Form)
        If Not Me.server.IsRunning AndAlso Not Me.busy Then Me.ReloadProfileList()
        Me.CenterForOpen(owner)
        Me.Show(owner)
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' Fits and centers the window in the owner's screen working area. Example: a 1280×680 area
    ''' gives a minimum of 1100×648; a desired 1400×900 becomes 1232×648 and is placed 24 px from
    ''' the left and 16 px from the top of the area.
    ''' </summary>
    Friend Sub CenterForOpen(ByVal owner As Control)
        Dim area As Rectangle = If(owner Is Nothing, Screen.PrimaryScreen.WorkingArea, Screen.FromControl(owner).WorkingArea)
        ' RestoreBounds keeps the normal size when the window is maximized or minimized.
        Dim desired As Size = If(Me.WindowState = FormWindowState.Normal, Me.Size, Me.RestoreBounds.Size)
        Me.WindowState = FormWindowState.Normal
        Me.StartPosition = FormStartPosition.Manual
        Me.MinimumSize = New Size(Math.Min(1100, Math.Max(1, area.Width - 32)), Math.Min(720, Math.Max(1, area.Height - 32)))
        Me.Size = New Size(
            Math.Min(desired.Width, Math.Max(Me.MinimumSize.Width, area.Width - 48)),
            Math.Min(desired.Height, Math.Max(Me.MinimumSize.Height, area.Height - 48)))
        Me.Location = New Point(area.Left + (area.Width - Me.Width) \ 2, area.Top + (area.Height - Me.Height) \ 2)
    End Sub

    ''' <summary>
    ''' Layout: a 72 px header above the tabs. The Setup tab is split 40/60 between a scrollable
    ''' settings column and the profiles panel.
    ''' </summary>
    Private Sub BuildWorkspace()
        Dim layout As TableLayoutPanel = Table(1, 2, 8)
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim header As TableLayoutPanel = Table(1, 2)
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        header.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        header.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim mcpTitle As LabelControl = Caption("MCP")
        mcpTitle.Appearance.Font = New Font(Me.Font.FontFamily, 16, FontStyle.Bold)
        header.Controls.Add(mcpTitle, 0, 0)
        Me.environmentHelp.Appearance.TextOptions.WordWrap = WordWrap.Wrap
        Me.environmentHelp.Appearance.TextOptions.VAlignment = VertAlignment.Top
        header.Controls.Add(Me.environmentHelp, 0, 1)
        layout.Controls.Add(header, 0, 0)
        Dim setup As New XtraTabPage With {.Text = "Setup"}
        Dim setupLayout As TableLayoutPanel = Table(2, 1)
        setupLayout.Name = "McpSetupLayout"
        setupLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        setupLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60))
        setupLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' Inside this method, settings names this local panel, not the field. Its rows of 292, 168
        ' and the remaining 84 px add up to its fixed 544 px height.
        Dim settings As TableLayoutPanel = Table(1, 3)
        settings.Dock = DockStyle.Top
        settings.Height = 544
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 292))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 168))
        settings.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        settings.Controls.Add(Me.BuildSetupChecklist(), 0, 0)
        settings.Controls.Add(Me.BuildConnection(), 0, 1)
        settings.Controls.Add(Me.BuildTools(), 0, 2)
        ' AutoScrollMinSize matches the panel's 544 px height, so a vertical scroll bar appears
        ' when the viewport is shorter.
        Dim settingsViewport As New XtraScrollableControl With {.Name = "McpSettingsViewport", .Dock = DockStyle.Fill, .AutoScroll = True, .AutoScrollMinSize = New Size(0, 544), .Margin = New Padding(0, 0, 8, 0)}
        settingsViewport.Controls.Add(settings)
        setupLayout.Controls.Add(settingsViewport, 0, 0)
        setupLayout.Controls.Add(Me.BuildProfiles(), 1, 0)
        setup.Controls.Add(setupLayout)
        Dim activityPage As New XtraTabPage With {.Text = "Activity"}
        Me.activity.Properties.ReadOnly = True
        Me.activity.Properties.WordWrap = False
        activityPage.Controls.Add(Me.activity)
        Dim help As New XtraTabPage With {.Text = "Help"}
        Dim helpEditor As New MemoEdit With {.Dock = DockStyle.Fill, .Text = HelpText()}
        helpEditor.Properties.ReadOnly = True
        help.Controls.Add(helpEditor)
        Me.workspace.TabPages.AddRange({setup, activityPage, help})
        layout.Controls.Add(Me.workspace, 0, 1)
        Me.Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' Setup is wrapped in BeginInit/EndInit. The Home groups are added in the order 1 to 4, even
    ''' though they are created in a different order, so the displayed numbering reads left to
    ''' right.
    ''' </summary>
    Private Sub BuildRibbon()
        Me.ribbonControl.BeginInit()
        Me.ribbonControl.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.Office2013
        Me.ribbonControl.ItemPanelStyle = DevExpress.XtraBars.Ribbon.RibbonItemPanelStyle.Office
        Me.ribbonControl.ShowApplicationButton = DefaultBoolean.False
        Me.ribbonControl.ShowToolbarCustomizeItem = False
        Me.ribbonControl.Toolbar.ShowCustomizeItem = False
        Me.ribbonControl.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        Me.ribbonControl.Dock = DockStyle.Top
        ConfigureRibbonButton(Me.startStop, "Start MCP", "Start or stop sharing enabled profiles.")
        ConfigureRibbonButton(Me.openKnowledge, "Open Knowledge", "Prepare schema and review saved examples and successful queries for the selected profile.", "svgimages/business%20objects/bo_report.svg")
        ConfigureRibbonButton(Me.copyConfiguration, "Copy Agent Setup", "Copy the complete setup message to paste into your assistant's chat.")
        ConfigureRibbonButton(Me.copyEndpoint, "Copy MCP URL", "Copy the local MCP address.")
        ConfigureRibbonButton(Me.setEnvironment, "Set Environment", "Set the Windows user URL and API key. Creates a replacement key if the previous key is unavailable.")
        ConfigureRibbonButton(Me.deleteEnvironment, "Delete Environment", "Delete the two Windows user MCP environment values after confirmation. Stop MCP first; use Set Environment to set them again.", "svgimages/xaf/action_delete.svg")
        ConfigureRibbonButton(Me.resetToken, "Reset API Key", "Generate a new API key and update Windows values. A running MCP server stays running; clients must reconnect.", "svgimages/xaf/action_refresh.svg")
        ' One SvgImage instance is shared by the Copy Agent Setup and Copy MCP URL buttons.
        Dim mcpClientIcon As SvgImage = ActionIcon("<path fill=""#1976D2"" d=""M9 3H25V25H9Z""/><path fill=""#64B5F6"" d=""M5 7H8V26H22V29H5Z""/><path fill=""#FFFFFF"" d=""M12 8H22V10H12ZM12 13H22V15H12ZM12 18H20V20H12Z""/>")
        Me.copyConfiguration.ImageOptions.SvgImage = mcpClientIcon
        Me.copyEndpoint.ImageOptions.SvgImage = mcpClientIcon
        Me.setEnvironment.ImageOptions.SvgImage = ActionIcon("<path fill=""#1976D2"" d=""M3 5H29V23H18V27H24V29H8V27H14V23H3Z""/><path fill=""#FFFFFF"" d=""M7 14L12 19L24 9L22 7L12 15L9 12Z""/>")
        Me.ribbonControl.Items.AddRange(New BarItem() {Me.startStop, Me.openKnowledge, Me.copyConfiguration, Me.copyEndpoint, Me.setEnvironment, Me.deleteEnvironment, Me.resetToken, Me.status, Me.statusMessage, Me.environmentStatus})
        Dim connection As New DevExpress.XtraBars.Ribbon.RibbonPage("Home")
        Dim daily As New RibbonPageGroup("3. Start MCP") With {.ShowCaptionButton = False}
        daily.ItemLinks.Add(Me.startStop)
        Dim knowledge As New RibbonPageGroup("2. Enable Profiles") With {.ShowCaptionButton = False}
        knowledge.ItemLinks.Add(Me.openKnowledge)
        Dim copySetup As New RibbonPageGroup("4. Connect Your Agent") With {.ShowCaptionButton = False}
        copySetup.ItemLinks.Add(Me.copyConfiguration)
        Dim environmentGroup As New RibbonPageGroup("1. Set Environment") With {.ShowCaptionButton = False}
        environmentGroup.ItemLinks.Add(Me.setEnvironment)
        connection.Groups.AddRange({environmentGroup, knowledge, daily, copySetup})
        For Each group As RibbonPageGroup In connection.Groups
            group.AllowTextClipping = False
        Next
        Me.ribbonControl.Pages.Add(connection)
        Dim maintenance As New DevExpress.XtraBars.Ribbon.RibbonPage("Maintenance")
        Dim windowsEnvironment As New RibbonPageGroup("Windows environment") With {.ShowCaptionButton = False}
        windowsEnvironment.ItemLinks.Add(Me.deleteEnvironment)
        windowsEnvironment.ItemLinks.Add(Me.resetToken)
        Dim urlGroup As New RibbonPageGroup("Connection") With {.ShowCaptionButton = False}
        urlGroup.ItemLinks.Add(Me.copyEndpoint)
        maintenance.Groups.AddRange({windowsEnvironment, urlGroup})
        Me.ribbonControl.Pages.Add(maintenance)
        ' Status bar, left to right: server state, the notification text stretched to fill, then
        ' environment status aligned right.
        Me.ribbonStatus.Ribbon = Me.ribbonControl
        Me.ribbonControl.StatusBar = Me.ribbonStatus
        Me.ribbonStatus.ItemLinks.Add(Me.status)
        Me.statusMessage.AutoSize = BarStaticItemSize.Spring
        Me.ribbonStatus.ItemLinks.Add(Me.statusMessage)
        Me.environmentStatus.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        Me.environmentStatus.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph
        Me.environmentStatus.ImageOptions.SvgImageSize = New Size(16, 16)
        Me.environmentStatus.ItemAppearance.Normal.Options.UseForeColor = True
        Me.ribbonStatus.ItemLinks.Add(Me.environmentStatus)
        ' notification is the single source of user messages. Each change is copied into the
        ' status bar caption and tooltip.
        AddHandler Me.notification.TextChanged, Sub()
                                                    Me.statusMessage.Caption = Me.notification.Text
                                                    Me.statusMessage.Hint = Me.notification.Text
                                                End Sub
        Me.Ribbon = Me.ribbonControl
        Me.StatusBar = Me.ribbonStatus
        Me.Controls.Add(Me.ribbonStatus)
        Me.Controls.Add(Me.ribbonControl)
        Me.ribbonControl.EndInit()
    End Sub

    ''' <summary>
    ''' Tries each built-in resource key in order and keeps the first image found. Lookup errors are
    ''' ignored, leaving the button without an image unless one is assigned later.
    ''' </summary>
    Private Shared Sub ConfigureRibbonButton(ByVal button As BarButtonItem, ByVal captionText As String, ByVal hint As String, ParamArray ByVal svgResourceKeys() As String)
        button.Caption = captionText
        button.Hint = hint
        button.PaintStyle = BarItemPaintStyle.CaptionGlyph
        button.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        button.ImageOptions.SvgImageSize = New Size(28, 28)
        For Each svgResourceKey As String In svgResourceKeys
            Try
                Dim image As SvgImage = DevExpress.Images.ImageResourceCache.Default.GetSvgImage(svgResourceKey)
                If image IsNot Nothing Then
                    button.ImageOptions.SvgImage = image
                    Exit For
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Wraps the given SVG shapes in a root element with a 32×32 viewBox and loads it from UTF-8
    ''' bytes. The stream is disposed once the image is loaded.
    ''' </summary>
    Private Shared Function ActionIcon(ByVal shape As String) As SvgImage
        Using stream As New MemoryStream(Encoding.UTF8.GetBytes("<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" & shape & "</svg>"))
            Return SvgImage.FromStream(stream)
        End Using
    End Function

    ''' <summary>
    ''' Binds the grid to profileRows, adds a fixed 72 px Enabled check column and a read-only
    ''' Profile column, and puts a 210 px knowledge status panel below. It must run only once,
    ''' because adding the DataTable columns again would fail on duplicate names.
    ''' </summary>
    Private Function BuildProfiles() As GroupControl
        Dim panel As New GroupControl With {.Name = "McpProfilesPanel", .Text = "Connection profiles", .Dock = DockStyle.Fill, .Padding = New Padding(8)}
        Me.profilesPanel = panel
        Dim layout As TableLayoutPanel = Table(1, 3)
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 210))
        Me.profileRows.Columns.Add("Profile", GetType(String))
        Me.profileRows.Columns.Add("Enabled", GetType(Boolean))
        Me.profiles.DataSource = Me.profileRows
        Me.profiles.MainView = Me.profileView
        Me.profiles.ViewCollection.Add(Me.profileView)
        Me.profileView.OptionsView.ShowGroupPanel = False
        Me.profileView.OptionsView.ShowIndicator = False
        Me.profileView.OptionsView.ShowAutoFilterRow = False
        Me.profileView.OptionsFind.AlwaysVisible = True
        Me.profileView.OptionsFind.FindNullPrompt = "Search profiles..."
        Me.profileView.OptionsCustomization.AllowGroup = False
        Me.profileView.OptionsView.EnableAppearanceEvenRow = True
        Me.profileView.OptionsBehavior.EditorShowMode = EditorShowMode.MouseDown
        Me.profileView.RowHeight = 22
        Dim enabled As GridColumn = Me.profileView.Columns.AddVisible("Enabled", "Enabled")
        enabled.OptionsColumn.FixedWidth = True
        enabled.Width = 72
        enabled.MinWidth = 72
        enabled.MaxWidth = 72
        enabled.ColumnEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit With {.ValueChecked = True, .ValueUnchecked = False}
        ' Posting the editor on every check change commits it to the DataRow right away. That
        ' fires ColumnChanged and queues a save without the user leaving the cell.
        AddHandler CType(enabled.ColumnEdit, DevExpress.XtraEditors.Repository.RepositoryItem).EditValueChanged, Sub() Me.profileView.PostEditor()
        Me.profiles.RepositoryItems.Add(enabled.ColumnEdit)
        Me.profileView.Columns.AddVisible("Profile", "Connection profile").OptionsColumn.AllowEdit = False
        layout.Controls.Add(Me.profiles, 0, 0)
        layout.Controls.Add(Caption("Enabled profiles share schema, knowledge, query results, reports, parameters, jobs and scheduling. Direct SQL writes are blocked; SQL Server stored procedures use the connection's database permissions."), 0, 1)
        Dim profileKnowledge As New GroupControl With {.Text = "Selected profile · saved knowledge", .Dock = DockStyle.Fill, .Padding = New Padding(6)}
        Me.profileKnowledgeStatus.Name = "McpProfileKnowledgeStatus"
        SetMarkdown(Me.profileKnowledgeStatus, "Select a profile to see its saved knowledge status. Use **Open Knowledge** to prepare its schema and examples.", "")
        profileKnowledge.Controls.Add(Me.profileKnowledgeStatus)
        layout.Controls.Add(profileKnowledge, 0, 2)
        panel.Controls.Add(layout)
        Return panel
    End Function

    ''' <summary>
    ''' Row heights are 20/20/20/40 percent, giving step 4 extra room for its longer text.
    ''' </summary>
    Private Function BuildSetupChecklist() As GroupControl
        Dim panel As New GroupControl With {.Text = "First-time setup", .Name = "McpSetupChecklist", .Dock = DockStyle.Fill, .Padding = New Padding(6), .Margin = New Padding(0, 0, 0, 8)}
        Dim layout As TableLayoutPanel = Table(1, 4)
        For index As Integer = 0 To Me.setupSteps.Length - 1
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, If(index = 3, 40, 20)))
            Me.setupSteps(index).Name = "McpSetupStep" & (index + 1).ToString()
            Me.setupSteps(index).AutoScroll = False
            layout.Controls.Add(Me.setupSteps(index), 0, index)
        Next
        panel.Controls.Add(layout)
        Return panel
    End Function

    ''' <summary>
    ''' The port is a whole number from 1024 to 65535. Assigning its initial value here queues no
    ''' save, because initializingSettings is still True.
    ''' </summary>
    Private Function BuildConnection() As GroupControl
        Dim panel As New GroupControl With {.Name = "McpConnectionPanel", .Text = "Connection", .Dock = DockStyle.Fill, .Padding = New Padding(8), .Margin = New Padding(0, 0, 0, 8)}
        Dim layout As TableLayoutPanel = Table(2, 3)
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 65))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Me.port.Properties.IsFloatValue = False
        Me.port.Properties.MinValue = 1024D
        Me.port.Properties.MaxValue = 65535D
        Me.port.Properties.Mask.EditMask = "d"
        Me.port.EditValue = Me.settings.Port
        layout.Controls.Add(Caption("Port"), 0, 0)
        layout.Controls.Add(Me.port, 1, 0)
        Me.endpoint.Properties.ReadOnly = True
        layout.Controls.Add(Caption("MCP URL"), 0, 1)
        layout.Controls.Add(Me.endpoint, 1, 1)
        Me.startAutomatically.Checked = Me.settings.StartWithVdm
        layout.Controls.Add(Me.startAutomatically, 0, 2)
        layout.SetColumnSpan(Me.startAutomatically, 2)
        panel.Controls.Add(layout)
        Return panel
    End Function

    Private Function BuildTools() As GroupControl
        Dim knowledge As New GroupControl With {.Text = "Knowledge services", .Dock = DockStyle.Fill, .Padding = New Padding(8)}
        Me.knowledgeEmbeddingCalls.Checked = Me.settings.KnowledgeEmbeddingCalls
        Me.knowledgeEmbeddingCalls.Dock = DockStyle.Top
        knowledge.Controls.Add(Me.knowledgeEmbeddingCalls)
        Return knowledge
    End Function

    ''' <summary>
    ''' Fill-docked table with no margin. Callers add their own row and column styles.
    ''' </summary>
    Private Shared Function Table(ByVal columns As Integer, ByVal rows As Integer, Optional ByVal padding As Integer = 0) As TableLayoutPanel
        Return New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = columns, .RowCount = rows, .Padding = New Padding(padding), .Margin = New Padding(0)}
    End Function

    Private Shared Function Flow() As FlowLayoutPanel
        Return New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True, .Margin = New Padding(0)}
    End Function

    ''' <summary>
    ''' Labels wrap and grow vertically to fit their text.
    ''' </summary>
    Private Shared Function Caption(ByVal labelText As String) As LabelControl
        Dim label As New LabelControl With {.Text = labelText, .AutoSizeMode = LabelAutoSizeMode.Vertical, .Dock = DockStyle.Fill, .Margin = New Padding(3)}
        label.Appearance.TextOptions.WordWrap = WordWrap.Wrap
        label.Appearance.TextOptions.VAlignment = VertAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' The styles color bold text by the state class that SetMarkdown puts on the wrapper: green
    ''' under complete, blue under next.
    ''' </summary>
    Private Shared Function MarkdownPanel() As HtmlContentControl
        Dim panel As New HtmlContentControl With {.Dock = DockStyle.Fill, .AutoScroll = True, .AllowContentSelection = True, .UseDirectXPaint = DefaultBoolean.False, .Margin = New Padding(3)}
        panel.HtmlTemplate.Styles = ".markdown { font-family: 'Segoe UI'; font-size: 12px; padding: 0; } h3 { font-size: 13px; font-weight: bold; margin: 0 0 5px 0; } p { margin: 0 0 7px 0; } ul { margin: 0 0 8px 0; padding-left: 18px; } li { margin-bottom: 4px; } .emphasis { font-weight: bold; } .complete .emphasis { color: #228D4F; } .next .emphasis { color: #1976D2; }"
        Return panel
    End Function

    ''' <summary>
    ''' Converts markdown to HTML and turns strong tags into emphasis spans so the state CSS can
    ''' color them. The control is left untouched when the template is unchanged, which matters
    ''' because the checklist is redrawn on every timer tick.
    ''' </summary>
    Private Shared Sub SetMarkdown(ByVal panel As HtmlContentControl, ByVal markdownText As String, Optional ByVal state As String = "")
        Dim body As String = Markdown.ToHtml(markdownText, guidanceMarkdownPipeline)
        body = body.Replace("<strong>", "<span class=""emphasis"">").Replace("</strong>", "</span>")
        Dim template As String = "<div class=""markdown " & state & """>" & body & "</div>"
        If panel.HtmlTemplate.Template = template Then Return
        DirectCast(panel, EditorContainer).Text = markdownText
        panel.HtmlTemplate.Template = template
    End Sub

    ''' <summary>
    ''' Makes a profile name plain markdown text. Line breaks become spaces so the name stays on its
    ''' heading line, and markdown punctuation is backslash-escaped. Example: Sales_v2 (EU) becomes
    ''' Sales\_v2 \(EU\). Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeMarkdown(ByVal value As String) As String
        Dim result As New StringBuilder()
        Dim cleaned As String = If(value, "").Replace(vbCr, " ").Replace(vbLf, " ")
        For Each character As Char In cleaned
            If "\`*_{}[]<>()#+-.!|~".Contains(character) Then result.Append("\"c)
            result.Append(character)
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Fixed text shown read-only in the Help tab.
    ''' </summary>
    Private Shared Function HelpText() As String
        Return "Profiles" & vbCrLf &
            "Enable a profile to share its schema, knowledge, query results, query/report design, parameters, jobs and scheduling. New profiles are disabled. Stop MCP before changing enabled profiles. Direct SQL writes remain blocked. SQL Server also supports DECLARE/SET report queries and stored-procedure EXEC using the connection's existing database permissions; MCP does not inspect procedure internals. Native artifact/calendar revision and lock checks remain in place." & vbCrLf & vbCrLf &
            "Assistant setup" & vbCrLf &
            "Follow the live checklist: 1. Set Environment, 2. Enable at least one profile, 3. Start MCP, 4. Copy Agent Setup. Settings save automatically; Start MCP begins sharing and only needs to be clicked once. Fully restart your agent and its parent terminal after setting environment values, then paste the copied message into its chat. The agent configures and verifies the connection. Copying does not verify a connection. Set Environment saves both Windows values and reuses the current key or creates a replacement if unavailable. It is disabled when ready. Maintenance contains Delete Environment (requires MCP stopped) and Reset API Key (also available while running). Copy Agent Setup includes no API key or hash." & vbCrLf & vbCrLf &
            "Startup and settings" & vbCrLf &
            "Settings save automatically after changes to profiles, port, automatic startup or the embedding API option. Closing with the title-bar X flushes pending changes and leaves sharing active; closing VDM stops it. Start MCP automatically when VDM starts is optional and defaults off; changing it applies on the next VDM launch. Automatic startup uses saved enabled profiles and the key hash without opening this form, writing environment values or running source queries. A busy port or unavailable profile leaves MCP stopped and reports a startup failure under Settings > MCP. Opening, saving and copying setup never change environment values or rotate keys. Set Environment and Start/Stop MCP remain explicit actions." & vbCrLf & vbCrLf &
            "Knowledge services" & vbCrLf &
            "Select a profile to see its saved schema date and knowledge counts. Open Knowledge prepares that profile's schema and imports existing VDM views as optional examples. Successful queries require real validation; refreshing schema does not create them. Missing knowledge does not block sharing. Schema discovery and retrieval-index maintenance stay in Knowledge; the agent's independent schema tools remain available. Save knowledge changes, then ask the agent to reload saved knowledge (refresh_connection_knowledge); restarting MCP also reloads saved context. Unsaved changes are not shared. The billed embedding API option remains a separate opt-in. A job save does not execute or schedule the job. Calendar activation requires explicit scheduling intent and a reviewed preview. Ordinary MCP tools operate independently of the active VDM editor; desktop display requires an explicit request."
    End Function

    ''' <summary>
    ''' First merges the saved profile map with the current check states, with row values winning.
    ''' Then it rebuilds the rows from the profiles available now. Names not in the map start
    ''' disabled, and unavailable names leave the grid, so the next save, which is built only from
    ''' rows, drops them.
    ''' </summary>
    Private Sub ReloadProfileList()
        Me.loadingProfiles = True
        Try
            Dim enabled As New Dictionary(Of String, VdmMcpAccessLevel)(Me.settings.Profiles, StringComparer.OrdinalIgnoreCase)
            For Each current As DataRow In Me.profileRows.Rows
                enabled(CStr(current("Profile"))) = If(CBool(current("Enabled")), VdmMcpAccessLevel.ReadOnlyQueries, VdmMcpAccessLevel.Off)
            Next
            Me.profileRows.Clear()
            For Each profile As String In VdmMcpSnapshotBuilder.AvailableProfiles()
                Dim access As VdmMcpAccessLevel = VdmMcpAccessLevel.Off
                enabled.TryGetValue(profile, access)
                Me.profileRows.Rows.Add(profile, access <> VdmMcpAccessLevel.Off)
            Next
            ' Clearing the stamp and the check time makes the next tick re-read and redraw the
            ' knowledge status.
            Me.UpdateSetupProgress()
            Me.readinessStamp = ""
            Me.readinessCheckedAt = Nothing
        Finally
            Me.loadingProfiles = False
        End Try
    End Sub

    ''' <summary>
    ''' Marks settings dirty and restarts the timer, so a burst of edits produces one save after the
    ''' timer interval.
    ''' </summary>
    Private Sub QueueSettingsSave()
        If Me.initializingSettings OrElse Me.loadingProfiles OrElse Me.savingSettings OrElse Me.IsDisposed Then Exit Sub
        Me.settingsDirty = True
        Me.notification.Text = "Saving MCP settings…"
        Me.settingsSaveTimer.Stop()
        Me.settingsSaveTimer.Start()
    End Sub

    ''' <summary>
    ''' Closes any open cell editor and commits the current row first, so a check still being edited
    ''' is counted.
    ''' </summary>
    Private Function SelectedAccess() As Dictionary(Of String, VdmMcpAccessLevel)
        Me.profileView.CloseEditor()
        Me.profileView.UpdateCurrentRow()
        Dim access As New Dictionary(Of String, VdmMcpAccessLevel)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In Me.profileRows.Rows
            If CBool(row("Enabled")) Then access.Add(CStr(row("Profile")), VdmMcpAccessLevel.ReadOnlyQueries)
        Next
        Return access
    End Function

    ''' <summary>
    ''' Builds a fresh settings object from the controls and rows, so a failed save leaves
    ''' Me.settings untouched. Returns False on re-entry or failure, True after the store saved and
    ''' the field was replaced.
    ''' </summary>
    Private Function SaveSettings() As Boolean
        Me.settingsSaveTimer.Stop()
        If Me.savingSettings Then Return False
        Me.savingSettings = True
        Try
            Me.profileView.CloseEditor()
            Me.profileView.UpdateCurrentRow()
            Dim updated As New VdmMcpSettings With {.Port = Convert.ToInt32(Me.port.Value), .Token = Me.settings.Token, .ApiKeyHash = Me.settings.ApiKeyHash, .Profiles = New Dictionary(Of String, VdmMcpAccessLevel)(StringComparer.OrdinalIgnoreCase), .StartWithVdm = Me.startAutomatically.Checked, .KnowledgeEmbeddingCalls = Me.knowledgeEmbeddingCalls.Checked}
            ' RestoreBounds is used when the window is not Normal, so a maximized or minimized
            ' size is never saved.
            updated.WindowWidth = If(Me.WindowState = FormWindowState.Normal, Me.Width, Me.RestoreBounds.Width)
            updated.WindowHeight = If(Me.WindowState = FormWindowState.Normal, Me.Height, Me.RestoreBounds.Height)
            ' Activity panel values are carried over unchanged, since no control on this form
            ' edits them.
            updated.ActivityPanelHeight = Me.settings.ActivityPanelHeight
            updated.ActivityLayoutVersion = Me.settings.ActivityLayoutVersion
            For Each row As DataRow In Me.profileRows.Rows
                updated.Profiles(CStr(row("Profile"))) = If(CBool(row("Enabled")), VdmMcpAccessLevel.ReadOnlyQueries, VdmMcpAccessLevel.Off)
            Next
            updated.UseEnabledProfiles()
            Me.settingsStore.Save(updated, Me.settingsLoadFailed)
            Me.settings = updated
            Me.settingsLoadFailed = False
            Me.settingsDirty = False
            Me.notification.Text = "MCP settings saved. Follow the setup checklist to connect your agent."
            ' The saved port may differ from the published URL, so environment status is checked
            ' again.
            Me.RefreshEnvironmentStatus()
            Return True
        Catch ex As Exception
            Me.settingsDirty = True
            Me.notification.Text = "Settings were not saved. Check file access; restart VDM to reload setup changed by another instance."
            Return False
        Finally
            Me.savingSettings = False
        End Try
    End Function

    ''' <summary>
    ''' busy is set, and UpdateState disables the controls before the first await, so a second click
    ''' cannot start another toggle. The Finally block clears busy on every path, including the
    ''' early exit when saving fails.
    ''' </summary>
    Private Async Sub ToggleServer(ByVal sender As Object, ByVal e As EventArgs)
        If Me.busy Then Exit Sub
        Me.busy = True
        Me.UpdateState()
        Try
            If Me.server.IsRunning Then
                Await Me.server.StopAsync()
            Else
                ' The exception lands in the Catch below and becomes the notification text.
                If Me.SelectedAccess().Keys.ToArray().Length = 0 Then Throw New InvalidOperationException("Enable at least one connection profile before starting MCP.")
                ' Settings are saved before starting, so the server runs with the values now on
                ' disk.
                If Not Me.SaveSettings() Then Exit Sub
                ' Diagnostics go to a diagnostics folder next to the settings file.
                Await VdmMcpDesktopSharing.StartAsync(Me.server, Me.settings, Path.Combine(Path.GetDirectoryName(Me.settingsStore.SettingsPath), "diagnostics"))
                Me.lastCapturedAt = DateTime.Now
            End If
        Catch ex As Exception
            Me.notification.Text = "MCP did not change state. " & ex.Message
        Finally
            Me.busy = False
            Me.UpdateState()
        End Try
    End Sub

    ''' <summary>
    ''' The confirmation box appears only when publishing succeeded and the refreshed status reports
    ''' ready.
    ''' </summary>
    Private Sub SetEnvironmentAndNotify(ByVal sender As Object, ByVal e As EventArgs)
        If Me.SetClientEnvironment() AndAlso Me.environmentReady Then XtraMessageBox.Show(Me, "The VDM MCP environment is set and ready." & vbCrLf & vbCrLf & "Complete steps 2 and 3: enable at least one profile and click Start MCP. Then use Copy Agent Setup." & vbCrLf & vbCrLf &
                                                                       "After completing steps 1, 2 and 3, fully close and reopen Codex, Claude Code, or your other agent so it can load the new environment values. If you launch the agent from a terminal, close and reopen that terminal first, then launch the agent again. Paste the setup message after restarting. Keep VDM open; MCP only needs to be started once.", "MCP environment set", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Writes nothing when the environment is already ready. Without a token, a new key is created.
    ''' Otherwise settings are saved before publishing, and a failed save stops it before any value
    ''' is written.
    ''' </summary>
    Private Function SetClientEnvironment() As Boolean
        If Me.busy Then Return False
        RefreshEnvironmentStatus()
        If Me.environmentReady Then
            Return True
        End If
        If Me.settings.Token Is Nothing Then Return Me.ResetKeyAndSetEnvironment()
        If Not Me.SaveSettings() Then Return False
        Return Me.PublishEnvironment()
    End Function

    ''' <summary>
    ''' Refuses while the server is running, then asks for confirmation before deleting.
    ''' </summary>
    Private Sub ConfirmDeleteEnvironment(ByVal sender As Object, ByVal e As EventArgs)
        If Me.busy Then Exit Sub
        If Me.server.IsRunning Then
            Me.notification.Text = "Stop MCP before deleting the Windows user environment values."
            XtraMessageBox.Show(Me, Me.notification.Text, "Delete MCP environment", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If XtraMessageBox.Show(Me, "Delete VDM_MCP_URL and VDM_MCP_API_KEY from your Windows user environment? " &
                               "Use Set Environment to set them again. Existing clients keep their inherited values until restarted.",
                               "Delete MCP environment", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            Me.DeleteClientEnvironment()
        End If
    End Sub

    ''' <summary>
    ''' Repeats the busy and running checks because it does not depend on the confirmation path. If
    ''' the first write throws, the second is not attempted. Status is refreshed on every outcome.
    ''' </summary>
    Private Function DeleteClientEnvironment() As Boolean
        If Me.busy Then Return False
        If Me.server.IsRunning Then
            Me.notification.Text = "Stop MCP before deleting the Windows user environment values."
            Return False
        End If
        Try
            Me.environmentWriter("VDM_MCP_URL", Nothing)
            Me.environmentWriter("VDM_MCP_API_KEY", Nothing)
            Me.notification.Text = "Windows user MCP environment values deleted. Use Set Environment to set them again. Existing clients keep their inherited values until restarted."
            Return True
        Catch ex As Exception
            Me.notification.Text = "Windows user MCP environment values were not fully deleted. Check Windows user environment access and try Delete Environment again."
            Return False
        Finally
            Me.RefreshEnvironmentStatus()
        End Try
    End Function

    ''' <summary>
    ''' Asks for confirmation, then creates and publishes a new key.
    ''' </summary>
    Private Sub ResetAccessToken(ByVal sender As Object, ByVal e As EventArgs)
        If Me.busy Then Exit Sub

        If XtraMessageBox.Show(Me, "Create a new MCP API key and set the Windows user environment values? " &
                               "The old key will stop authenticating new requests. MCP will stay running if it is already started. " &
                               "Restart clients and their terminals to use the new value.", "Reset MCP API key",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Me.ResetKeyAndSetEnvironment()
    End Sub

    ''' <summary>
    ''' Creates a new token and saves it. On success a running server receives the saved ApiKeyHash
    ''' without restarting, and the values are published. On a failed save the previous token is
    ''' restored, so memory matches the file on disk.
    ''' </summary>
    Private Function ResetKeyAndSetEnvironment() As Boolean
        If Me.busy Then Return False
        Dim previousKey As String = Me.settings.Token
        Me.settings.Token = VdmMcpSettings.NewToken()
        If Me.SaveSettings() Then
            If Me.server.IsRunning Then Me.server.RotateKeyHash(Me.settings.ApiKeyHash)
            Dim environmentSet As Boolean = Me.PublishEnvironment()
            If environmentSet Then Me.notification.Text = "New MCP API key created and Windows user environment values set. Fully restart clients and their terminals to use the new key."
            Me.UpdateState()
            Return environmentSet
        Else
            Me.settings.Token = previousKey
            Me.UpdateState()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs on every activity tick and after each state change. Port, embedding option and profile
    ''' check boxes lock while running or busy. Reset, Delete Environment, Copy URL and the startup
    ''' option lock only while busy.
    ''' </summary>
    Private Sub UpdateState()
        ' Can run before settings exist or after disposal, for example from a timer tick, so both
        ' cases are skipped.
        If Me.IsDisposed OrElse Me.settings Is Nothing Then Exit Sub
        Dim running As Boolean = Me.server.IsRunning
        Me.startStop.Caption = If(running, "Stop MCP", "Start MCP")
        Me.startStop.Enabled = Not Me.busy
        Me.profiles.Enabled = Not Me.busy
        Me.profileView.OptionsBehavior.Editable = Not running AndAlso Not Me.busy
        For Each editor As Control In New Control() {Me.knowledgeEmbeddingCalls, Me.port}
            editor.Enabled = Not running AndAlso Not Me.busy
        Next
        Me.resetToken.Enabled = Not Me.busy
        Me.deleteEnvironment.Enabled = Not Me.busy
        Me.copyEndpoint.Enabled = Not Me.busy
        Me.startAutomatically.Enabled = Not Me.busy
        Me.startStop.ImageOptions.SvgImage = If(running, stopIcon, startIcon)
        Me.openKnowledge.Enabled = Not Me.busy AndAlso Me.SelectedProfileName().Length > 0 AndAlso Me.KnowledgeEditorOpener IsNot Nothing
        Me.status.Caption = If(Me.busy, "Working…", If(running, "Running  •  captured " & If(Me.lastCapturedAt.HasValue, Me.lastCapturedAt.Value.ToString("HH:mm:ss"), ""), "Stopped  •  no MCP access"))
        Me.endpoint.Text = If(running, Me.server.Endpoint, VdmMcpSettingsStore.Address(Convert.ToInt32(Me.port.Value)))
        Me.copyConfiguration.Enabled = Not Me.busy
        Me.RefreshEnvironmentStatus()
        Dim activityText As String = String.Join(Environment.NewLine, Me.server.RecentActivity())
        ' The log is replaced only when it changed, so the scroll position is not reset on every
        ' tick. When it changed, the view jumps to the newest line.
        If Me.activity.Text <> activityText Then
            Me.activity.Text = activityText
            Me.activity.SelectionStart = Me.activity.Text.Length
            Me.activity.ScrollToCaret()
        End If
    End Sub

    ''' <summary>
    ''' Tries token recovery again on each call, then checks the environment against the port
    ''' currently in the editor rather than the saved one. Any exception marks the environment not
    ''' ready. Set Environment is enabled only while not ready and not busy.
    ''' </summary>
    Private Sub RefreshEnvironmentStatus()
        Try
            If Me.settings.Token Is Nothing Then Me.settings.Token = VdmMcpSettingsStore.ReadClientApiKey(Me.environmentReader, Me.settings.ApiKeyHash)
            Dim clientEnvironment As VdmMcpClientEnvironment = VdmMcpClientEnvironment.Read(Me.settings, Convert.ToInt32(Me.port.Value), Me.environmentReader)
            Me.environmentReady = clientEnvironment.IsReady
            Me.environmentStatus.Caption = "Windows user environment: " & If(clientEnvironment.IsReady, "Ready", "Not ready") &
                "  •  VDM_MCP_URL: " & clientEnvironment.UrlStatus &
                "   •   VDM_MCP_API_KEY: " & clientEnvironment.KeyStatus
            Me.environmentStatus.ItemAppearance.Normal.ForeColor = If(clientEnvironment.IsReady, Color.DarkGreen, Color.Red)
            Me.environmentStatus.ImageOptions.SvgImage = If(clientEnvironment.IsReady, environmentReadyIcon, environmentPendingIcon)
        Catch ex As Exception
            Me.environmentReady = False
            Me.environmentStatus.Caption = "Windows user environment: Unable to check values"
            Me.environmentStatus.ItemAppearance.Normal.ForeColor = Color.Red
            Me.environmentStatus.ImageOptions.SvgImage = environmentPendingIcon
        End Try
        Me.environmentStatus.Hint = Me.environmentStatus.Caption
        Me.setEnvironment.Enabled = Not Me.busy AndAlso Not Me.environmentReady
        Me.UpdateSetupProgress()
    End Sub

    ''' <summary>
    ''' Step 4 is never marked done. The focused step is the first not done, at most index 3.
    ''' Example: environment ready, two profiles enabled and server stopped gives done = {True,
    ''' True, False, False} and focus 2, so step 3 shows Next · Click Start MCP to begin sharing.
    ''' </summary>
    Private Sub UpdateSetupProgress()
        If Me.settings Is Nothing OrElse Me.profilesPanel Is Nothing Then Return
        ' Null Enabled cells are skipped instead of converted.
        Dim enabledCount As Integer = Aggregate row As DataRow In Me.profileRows.Rows Where Not row.IsNull("Enabled") AndAlso CBool(row("Enabled")) Into Count()
        Me.profilesPanel.Text = $"Connection profiles · {enabledCount:N0} enabled"
        Dim done As Boolean() = {Me.environmentReady, enabledCount > 0, Me.server.IsRunning, False}
        Dim names As String() = {"1. Set Environment", "2. Enable Profiles", "3. Start MCP", "4. Connect Your Agent"}
        Dim detail As String() = {
            If(Me.environmentReady, "Windows values match.", "Click Set Environment in the ribbon."),
            If(enabledCount > 0, $"{enabledCount:N0} {If(enabledCount = 1, "profile", "profiles")} enabled." & If(Me.server.IsRunning, " Stop MCP to change selections.", ""), "Enable at least one profile on the right."),
            If(Me.server.IsRunning, "Running. Keep VDM open.", "Click Start MCP to begin sharing."),
            If(Me.setupCopied, "Setup copied. Complete connection in your agent.", "Click Copy Agent Setup.") & vbCrLf & "After completing steps 1, 2 and 3, restart your agent and its parent terminal (if used) before pasting the Agent setup message. The agent verifies the connection."
        }
        Dim focus As Integer = Array.FindIndex(done, Function(isDone) Not isDone)
        For index As Integer = 0 To Me.setupSteps.Length - 1
            Dim state As String = If(done(index), "**Ready**", If(index = focus, "**Next**", ""))
            ' Line breaks inside a detail are doubled so markdown renders them as separate
            ' paragraphs.
            Dim body As String = "### " & names(index) & vbCrLf & vbCrLf & If(state.Length > 0, state & " · ", "") & detail(index).Replace(vbCrLf, vbCrLf & vbCrLf)
            SetMarkdown(Me.setupSteps(index), body, If(done(index), "complete", If(index = focus, "next", "")))
        Next
        ' Only the first line of the focused detail is used, so the long second line of step 4
        ' stays out of the header.
        Me.environmentHelp.Text = If(Me.busy, "Working…", "Next: " & If(focus = 3 AndAlso Me.setupCopied, "Complete connection in your agent.", detail(focus).Split({vbCrLf}, StringSplitOptions.None)(0))) & vbCrLf & "Follow the numbered ribbon groups. Queries are read-only; missing examples or query history do not block setup."
    End Sub

    ''' <summary>
    ''' Returns an empty string when no row is focused or the cell is not a string.
    ''' </summary>
    Private Function SelectedProfileName() As String
        Return If(TryCast(Me.profileView.GetFocusedRowCellValue("Profile"), String), "")
    End Function

    ''' <summary>
    ''' Calls the opener synchronously with this form as owner. Clearing the stamp afterwards forces
    ''' a redraw of the knowledge status whatever happened.
    ''' </summary>
    Private Async Sub OpenSelectedKnowledge(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedProfile As String = SelectedProfileName()
        If Me.busy OrElse selectedProfile.Length = 0 OrElse Me.KnowledgeEditorOpener Is Nothing Then Exit Sub
        Try
            Me.KnowledgeEditorOpener(selectedProfile, Me)
            Me.notification.Text = "Save changes in Knowledge. Ask your agent to reload saved knowledge; restart MCP to reload all saved context."
        Catch
            Me.notification.Text = "Knowledge could not be opened for the selected profile. Check that the profile is available."
        Finally
            Me.readinessStamp = ""
        End Try
        Await Me.RefreshProfileReadinessAsync()
    End Sub

    ''' <summary>
    ''' Only one read runs at a time. Profile name, knowledge root and cached-schema flag are
    ''' gathered before the background task. The result is applied only if the same profile is still
    ''' focused. If focus moved during the read, it runs again, because calls made while
    ''' readinessBusy was set returned immediately.
    ''' </summary>
    Private Async Function RefreshProfileReadinessAsync() As Task
        If Me.readinessBusy OrElse Me.IsDisposed Then Exit Function
        Dim profileName As String = SelectedProfileName()
        If profileName.Length = 0 Then
            Me.readinessStamp = ""
            SetMarkdown(Me.profileKnowledgeStatus, "Select a profile to see its saved knowledge status. Use **Open Knowledge** to prepare its schema and examples.", "")
            Exit Function
        End If
        Dim root As String = GlobalVars.VDMSettings.KnowledgeDirectory
        Dim connection As ConnectionSchema = GlobalVars.AppConnections?.ReturnConnection(profileName)
        ' True when the loaded connection has any table or view rows. Missing objects count as
        ' zero.
        Dim hasCachedSchema As Boolean = If(connection?.SchemaTables?.Rows.Count, 0) > 0 OrElse If(connection?.SchemaViews?.Rows.Count, 0) > 0
        Dim previousStamp As String = Me.readinessStamp
        Me.readinessBusy = True
        ' Set before the read starts, so the timer waits another 10 seconds whether or not the
        ' read succeeds.
        Me.readinessCheckedAt = DateTime.UtcNow
        Try
            Dim snapshot As Tuple(Of String, String) = Await Task.Run(Function() ReadProfileReadiness(root, profileName, hasCachedSchema, previousStamp))
            If Not Me.IsDisposed AndAlso Me.SelectedProfileName() = profileName AndAlso snapshot IsNot Nothing Then
                Me.readinessStamp = snapshot.Item1
                SetMarkdown(Me.profileKnowledgeStatus, snapshot.Item2, "")
            End If
        Catch
            If Not Me.IsDisposed AndAlso Me.SelectedProfileName() = profileName Then SetMarkdown(Me.profileKnowledgeStatus, "### " & EscapeMarkdown(profileName) & vbCrLf & vbCrLf & "Saved knowledge status is unavailable. Use **Open Knowledge** to review this profile. Sharing can still be started.", "")
        Finally
            Me.readinessBusy = False
        End Try
        If Not Me.IsDisposed AndAlso Me.SelectedProfileName() <> profileName Then Await Me.RefreshProfileReadinessAsync()
    End Function

    ''' <summary>
    ''' The stamp joins the directory, the cached-schema flag, and for the knowledge JSON, the index
    ''' database and its -wal file either ticks:length or missing. Example for a profile with no
    ''' files: C:\K\Sales|False|missing|missing|missing. A stamp equal to previousStamp returns
    ''' Nothing, and the caller leaves the display as it is.
    ''' </summary>
    Private Shared Function ReadProfileReadiness(ByVal root As String, ByVal name As String, ByVal hasCachedSchema As Boolean, ByVal previousStamp As String) As Tuple(Of String, String)
        Dim safe As String = ConnectionKnowledgeStore.SanitizePathSegment(name)
        Dim profileDirectory As String = Path.Combine(root, safe)
        Dim knowledgePath As String = Path.Combine(profileDirectory, safe & ".knowledge.json")
        Dim indexPath As String = Path.Combine(profileDirectory, safe & ".knowledge.index.db")
        Dim stamp As String = String.Join("|", {profileDirectory, hasCachedSchema.ToString()}.Concat({knowledgePath, indexPath, indexPath & "-wal"}.[Select](Function(filePath)
                                                                                                                                                                Dim info As New FileInfo(filePath)
                                                                                                                                                                If Not info.Exists Then Return "missing"
                                                                                                                                                                Return info.LastWriteTimeUtc.Ticks.ToString() & ":" & info.Length.ToString()
                                                                                                                                                            End Function)))
        If stamp = previousStamp Then Return Nothing
        Dim knowledge As New ConnectionKnowledgeProfile
        ' With no knowledge file, an empty profile is used and both counts show zero. An oversized
        ' or unreadable file throws, and the caller shows status unavailable.
        If File.Exists(knowledgePath) Then
            Using stream As New FileStream(knowledgePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' 16777216 bytes is 16 MiB.
                If stream.Length > 16777216 Then Throw New InvalidDataException("Knowledge file exceeds the status limit.")
                Using reader As New StreamReader(stream)
                    knowledge = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ConnectionKnowledgeProfile)(reader.ReadToEnd())
                End Using
            End Using
            If knowledge Is Nothing Then Throw New InvalidDataException("Invalid knowledge profile.")
        End If
        Dim catalog As ReportBuilderSchemaCatalog = Nothing
        Dim indexUnavailable As Boolean = False
        ' A failed index load is not fatal. The schema line reports status unavailable instead.
        Try
            catalog = New KnowledgeRetrievalSqliteStore().LoadSchemaCatalog(indexPath, knowledge.SchemaDiscoveryQuery, True)
        Catch
            indexUnavailable = True
        End Try
        Dim schemaText As String
        If catalog IsNot Nothing AndAlso If(catalog.Tables?.Count, 0) > 0 Then
            schemaText = $"**Saved schema:** {catalog.Tables.Count:N0} {If(catalog.Tables.Count = 1, "object", "objects")} · " &
            If(Not catalog.LastRefreshedAtUtc.HasValue, "refresh date unknown", catalog.LastRefreshedAtUtc.Value.ToLocalTime().ToString("g"))
        Else
            schemaText = If(indexUnavailable, "**Saved schema status unavailable.**", "**Saved schema missing.** Use **Open Knowledge** to configure discovery and **Refresh Schema**.")
            If hasCachedSchema Then schemaText &= " Loaded schema is available to MCP."
        End If
        Dim exampleCount As Integer = If(knowledge.ExampleReports?.Count, 0)
        Dim queryCount As Integer = If(knowledge.SuccessfulQueries?.Count, 0)
        Dim content As String = "### " & EscapeMarkdown(name) & vbCrLf & vbCrLf &
            "- " & schemaText & vbCrLf &
            "- " & If(exampleCount = 0, "**No example reports.** Optionally import VDM views in Knowledge.", $"**Saved example reports:** {exampleCount:N0}") & vbCrLf &
            "- " & If(queryCount = 0, "**No validated query history yet.**", $"**Saved successful queries:** {queryCount:N0} (including disabled entries)") & vbCrLf & vbCrLf &
            "Knowledge is optional for setup. Unsaved edits are not shared." & vbCrLf & vbCrLf &
            "**After edits:** ask the agent to reload knowledge, or restart MCP for all saved context."
        ' An empty stamp is returned when the index could not be read, so the next check reads
        ' again instead of matching.
        Return Tuple.Create(If(indexUnavailable, "", stamp), content)
    End Function

    ''' <summary>
    ''' setupCopied is cleared because a message copied earlier no longer matches the published
    ''' values. The URL uses the saved port, not the editor value. VDM_MCP_TOKEN is written with
    ''' Nothing alongside the two current values. Status is refreshed on both outcomes.
    ''' </summary>
    Private Function PublishEnvironment() As Boolean
        Try
            Me.setupCopied = False
            If Me.settings.Token Is Nothing Then Throw New InvalidOperationException("The client API key is unavailable.")
            Me.environmentWriter("VDM_MCP_URL", VdmMcpSettingsStore.Address(Me.settings.Port))
            Me.environmentWriter("VDM_MCP_API_KEY", Me.settings.Token)
            Me.environmentWriter("VDM_MCP_TOKEN", Nothing)
            Me.notification.Text = "Windows user environment values set. Fully restart existing clients and terminals to read them. No manual environment commands are needed."
            Return True
        Catch ex As Exception
            Me.notification.Text = "Windows user environment values were not fully set. Click Set Environment to try again. MCP settings and the current API key remain saved."
            Return False
        Finally
            Me.RefreshEnvironmentStatus()
        End Try
    End Function

    ''' <summary>
    ''' An empty value returns False without touching the clipboard. Clipboard exceptions become a
    ''' notification instead of escaping.
    ''' </summary>
    Private Function CopyValue(ByVal value As String, ByVal successMessage As String) As Boolean
        If value.Length = 0 Then Return False
        Try
            Clipboard.SetText(value)
            Me.notification.Text = successMessage
            Return True
        Catch ex As Exception
            Me.notification.Text = "Clipboard is unavailable. Try copying again."
            Return False
        End Try
    End Function

End Class
