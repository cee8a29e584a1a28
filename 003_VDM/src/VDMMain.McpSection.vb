' Wires an MCP server into the main ribbon form at runtime. SetupMcpSection places a
' running-status item just before the LblASInfo link in the status bar, subscribes to the server's
' RunningChanged event, gives the server an application service that reaches this form through a
' UI bridge, and adds an MCP entry to the settings navigation group. Clicking that entry reuses
' one settings form until it is disposed. Running-state changes from any thread are marshalled
' onto the UI thread, where they only toggle the status item's visibility. The class also declares
' control fields for data warehouse, email, job and Bridgit settings.
Imports System.ComponentModel
Imports DevExpress.XtraBars
Imports DevExpress.XtraNavBar

Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Each call adds another status item, navigation item and set of handlers, so this is meant to
    ''' run once, after the controls exist.
    ''' </summary>
    Private Sub SetupMcpSection()
        ' Inside the Visual Studio designer no server wiring or extra controls are created.
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            Return
        End If

        l.Items.Add(mcpRunningStatus)
        ' First throws InvalidOperationException if LblASInfo has no link here. Inserting at its
        ' index puts the status just left of it: with the label at index 3, the status takes 3 and
        ' the label moves to 4.
        Dim lblASInfoLink As BarItemLink = RibbonStatusBar.ItemLinks.Cast(Of BarItemLink)().First(Function(link) link.Item Is LblASInfo)
        RibbonStatusBar.ItemLinks.Insert(RibbonStatusBar.ItemLinks.IndexOf(lblASInfoLink), mcpRunningStatus)
        ' The event may be raised off the UI thread, and McpRunningChanged handles that.
        AddHandler mcpServer.RunningChanged, AddressOf McpRunningChanged

        ' The service reuses the server's schema service and touches this form only through the
        ' bridge.
        Dim applicationService As New VdmMcpApplicationService(mcpServer.SchemaService)
        applicationService.UserInterface = New VdmMcpUiBridge(Me)
        mcpServer.ApplicationTools = applicationService

        Dim nbiMcp As New NavBarItem With {.Caption = "MCP", .Name = "nbiMcp", .Hint = "Open MCP server settings and client configuration."}
        ' Borrows the profiles item's icon and size so the new entry matches its neighbours.
        nbiMcp.ImageOptions.SvgImage = nbiProfiles.ImageOptions.SvgImage
        nbiMcp.ImageOptions.SmallImageSize = nbiProfiles.ImageOptions.SmallImageSize
        ' The item must belong to the control's Items collection before the group link can show
        ' it.
        NavBarControlMain.Items.Add(nbiMcp)
        nbiGroupSettings.ItemLinks.Add(nbiMcp)

        ' The click lambda captures this variable, so one form serves every click, and a closed
        ' (disposed) form is replaced on the next click.
        Dim mcpForm As VdmMcpForm = Nothing
        AddHandler nbiMcp.LinkClicked, Sub()
                                           If mcpForm Is Nothing OrElse mcpForm.IsDisposed Then mcpForm = New VdmMcpForm(mcpServer, mcpSettingsDirectory, AddressOf VdmMcpSettingsStore.WriteUserEnvironment, AddressOf VdmMcpSettingsStore.ReadUserEnvironment) With {.KnowledgeEditorOpener = AddressOf OpenMcpKnowledge}
                                           ' The startup message is passed on every open while it
                                           ' is non-empty, not only when the form is first
                                           ' created.
                                           If mcpStartupMessage <> "" Then mcpForm.ShowStartupMessage(mcpStartupMessage)
                                           mcpForm.OpenCentered(Me)
                                       End Sub

        ' A running change raised before the handle existed is dropped in McpRunningChanged, so
        ' the status is re-read once the form is first shown.
        AddHandler Shown, Sub() UpdateMcpRunningStatus()
    End Sub

    ''' <summary>
    ''' Blocks until the modal editor closes, and refreshes the builder chat only when the editor
    ''' reports saved changes.
    ''' </summary>
    Private Sub OpenMcpKnowledge(profileName As String, owner As Form)
        ' The delegate lets the editor re-read the profile's report builder instructions while it stays open.
        Using frm As New KnowledgeEditorForm(profileName, Function() BuildDefaultReportBuilderPipelineInstructions(profileName))
            frm.ConfigureInitialWindowBounds(owner)
            frm.ShowDialog(owner)
            If frm.HasPersistedChanges Then
                RefreshBuilderChatForCurrentContext(False, "reportbuilder_context_changed")
            End If
        End Using
    End Sub

    Private Sub McpRunningChanged(sender As Object, e As EventArgs)
        ' Events that arrive during or after teardown are ignored.
        If IsDisposed OrElse Disposing Then
            Return
        End If

        If InvokeRequired Then
            ' BeginInvoke needs a window handle, so without one the update is skipped.
            If IsHandleCreated Then
                Try
                    ' The catch absorbs a handle destroyed between the check and the call.
                    BeginInvoke(CType(AddressOf UpdateMcpRunningStatus, MethodInvoker))
                Catch ex As InvalidOperationException
                End Try
            End If
            Return
        End If

        UpdateMcpRunningStatus()
    End Sub

    Private Sub UpdateMcpRunningStatus()
        If IsDisposed OrElse Disposing Then
            Return
        End If

        ' The item is hidden rather than removed, so it keeps its slot beside LblASInfo.
        mcpRunningStatus.Visibility = If(mcpServer.IsRunning, BarItemVisibility.Always, BarItemVisibility.Never)
    End Sub

    ''' <summary>
    ''' The WithEvents fields below let Handles clauses on this class bind to their controls'
    ''' events.
    ''' </summary>
    Friend WithEvents TxtDatawarehouseDetailsTable As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents EditItemDatawarehouseSummaryConnection As DevExpress.XtraBars.BarEditItem
    Friend WithEvents CmbDatawarehouseSummaryConnection As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents EditItemDatawarehouseSummaryTable As DevExpress.XtraBars.BarEditItem
    Friend WithEvents TxtDatawarehouseSummaryTable As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents SvgImageCollection1 As DevExpress.Utils.SvgImageCollection
    Friend WithEvents ChkTrustServerCertificateScheduler As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkSQLEncryptConnectionScheduler As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents XtraScrollableControl1 As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents XtraScrollableControl2 As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents PanelControl14 As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' Fields for the profile email settings: server, port, credentials, sender, recipients and a
    ''' test-send button.
    ''' </summary>
    Friend WithEvents lblEmailDesc As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnSendTestEmail As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents txtProfileMailServer As DevExpress.XtraEditors.TextEdit
    Friend WithEvents chkEmailProfileSSL As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents txtProfileMailServerPort As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl66 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtProfileMailServerUserName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtProfileRecipient As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents txtProfileMailServerPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl65 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblFrom As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl64 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtProfileFrom As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl59 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblRecipient As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl57 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl60 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl67 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents RbnPageGroupMasterEmail As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnJobEmail As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SplitContainerJobViewExecutionProperties As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents PropertyGridASJob As DevExpress.XtraVerticalGrid.PropertyGridControl
    ''' <summary>
    ''' Fields for the Bridgit navigation group, ribbon button and its settings page with property
    ''' grid and description.
    ''' </summary>
    Friend WithEvents NavBarGroupBridgit As DevExpress.XtraNavBar.NavBarGroup
    Friend WithEvents BtnOpenBridgit As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NbiBridgitViewSettings As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NavPageBridgitDetails As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents SplitContainerControlBridgitSettings As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents PropertyGridBridgit As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionBridgit As DevExpress.XtraVerticalGrid.PropertyDescriptionControl

End Class
