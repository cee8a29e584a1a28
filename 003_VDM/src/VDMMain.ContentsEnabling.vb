' Switches groups of controls on the main ribbon form on or off according to the license state and
' the encrypted-view mode, and adds two helpers: one warns when the loaded schema needs an agency
' license, the other counts running instances. EnableContents shows the full feature set and then
' calls DisableContents, which hides most of it again for a bad license or applies the ViewOnly or
' Express limits, so license limits are reapplied each time EnableContents runs.
' DisableContentsEncrypted and EnableContentsEncrypted are a matched pair over one set of controls
' for encrypted reports. All state lives in form controls and GlobalVars. Option Compare Text
' makes every string "=" here case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Walks only the top-level nodes of tvFiles. For four table names it scans that node's direct
    ''' children for one key field. Each matching table node is focused and pushed into NodeClicked,
    ''' with the old value moved to PreviousNodeClicked, so afterwards NodeClicked is the last
    ''' matching table in tree order. The method only shows a warning; it returns nothing and does
    ''' not stop the connection.
    ''' </summary>
    Private Sub CheckForAgencyTables() 'Determines if a connection requires the agency license. Checks for New SelfPay, new PFS or old PFS. Not going to check for old selfpay because that could be for a balance though OR our individual coneection based on actual screen we made.

        Dim bFoundAccount_ID As Boolean = False
        ' Set in the same place as bFoundAccount_ID_PFS, so these two flags always hold the same
        ' value.
        Dim bFoundAccount_PFS As Boolean = False
        Dim bFoundAccount_ID_PFS As Boolean = False
        Dim bFoundSELFPAY_ID As Boolean = False
        Dim bFoundDBTR_Num_DBTR_GEN As Boolean = False


        For Each node As DevExpress.XtraTreeList.Nodes.TreeListNode In tvFiles.Nodes
            ' Column 0 holds the node's display name, which for top-level nodes is the table name
            ' compared below.
            Dim abc = node.GetValue(0)

            If CStr(abc).ToUpper = "ACCOUNT_SELFPAY" Then

                tvFiles.SetFocusedNode(node)
                PreviousNodeClicked = NodeClicked
                NodeClicked = node

                For Each child As DevExpress.XtraTreeList.Nodes.TreeListNode In node.Nodes

                    Dim xyz = child.GetValue(0)

                    ' Exit For stops at the first matching child, because one match is enough to
                    ' set the flag.
                    If CStr(xyz).ToUpper = "ACCOUNT_ID" Then
                        bFoundSELFPAY_ID = True
                        Exit For
                    End If
                Next
            End If

            If CStr(abc).ToUpper = "FISCAL" Then
                tvFiles.SetFocusedNode(node)
                PreviousNodeClicked = NodeClicked
                NodeClicked = node

                For Each child As DevExpress.XtraTreeList.Nodes.TreeListNode In node.Nodes

                    Dim xyz As String = child.GetValue(0)

                    If xyz.ToUpper = "ACCOUNT_ID" Then
                        bFoundAccount_PFS = True
                        bFoundAccount_ID_PFS = True
                        Exit For
                    End If
                Next
            End If

            If CStr(abc).ToUpper = "ACCOUNT" Then
                tvFiles.SetFocusedNode(node)
                PreviousNodeClicked = NodeClicked
                NodeClicked = node

                For Each child As DevExpress.XtraTreeList.Nodes.TreeListNode In node.Nodes
                    Dim xyz = child.GetValue(0)

                    If CStr(xyz).ToUpper = "ACCOUNT_ID" Then
                        bFoundAccount_ID = True
                        Exit For
                    End If
                Next
            End If

            ' The name includes the SQLUSER schema prefix, so the node text must carry that prefix
            ' to match.
            If CStr(abc).ToUpper = "SQLUSER.DBTR_GENERAL_INF" Then
                tvFiles.SetFocusedNode(node)
                PreviousNodeClicked = NodeClicked
                NodeClicked = node

                For Each child As DevExpress.XtraTreeList.Nodes.TreeListNode In node.Nodes
                    Dim xyz = child.GetValue(0)

                    If CStr(xyz).ToUpper = "ACCOUNT_NUM" Then
                        bFoundDBTR_Num_DBTR_GEN = True
                        Exit For
                    End If
                Next
            End If

        Next

        ' A tree with ACCOUNT_SELFPAY and FISCAL, each having an ACCOUNT_ID child, makes the first
        ' term true and shows the warning. ACCOUNT with ACCOUNT_ID alone does not, because
        ' bFoundAccount_ID_PFS stays False without FISCAL. SQLUSER.DBTR_GENERAL_INF with an
        ' ACCOUNT_NUM child is enough on its own.
        If (bFoundSELFPAY_ID And bFoundAccount_PFS) Or (bFoundAccount_ID And bFoundAccount_ID_PFS) Or bFoundDBTR_Num_DBTR_GEN Then
            XtraMessageBox.Show("Connecting to this database requires an Agency license.  Please contact your sales representative for more information.")
        End If


    End Sub
    ''' <summary>
    ''' Stores in GlobalVars.ApplicationCount the number of processes named VDM or BRATAREX.
    ''' GetProcessesByName matches names without the .exe extension, and the count includes this
    ''' process when its name is one of the two. If it fails, the error is logged with code 102 and
    ''' ApplicationCount keeps its old value.
    ''' </summary>
    Private Sub GetApplicationCount()
        Try
            Dim VDMProcesses() As Process = Process.GetProcessesByName("VDM")
            Dim VDM64Processes() As Process = Process.GetProcessesByName("BRATAREX")
            GlobalVars.ApplicationCount = VDMProcesses.Count + VDM64Processes.Count

        Catch e As Exception
            Call GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error getting application count. " & e.Message, False, "GetApplicationCount - VDMMain", "Error", 102, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub
    ''' <summary>
    ''' Hides or disables the editing, designer, export, notes and save controls, so an encrypted
    ''' report can be viewed but not changed or saved. It uses the same control set as the ViewOnly
    ''' branch of DisableContents. Unlike EnableContentsEncrypted, it does not touch
    ''' GlobalVars.EncryptedView.
    ''' </summary>
    Public Sub DisableContentsEncrypted()

        nbiTablesAndFields.Visible = False
        tvFiles.Enabled = False

        nbiFSGS.Visible = False
        nbiParameters.Visible = False

        lstReportFields.Enabled = False
        TLFilter.Enabled = False
        TLSummary.Enabled = False
        TLGrouping.Enabled = False
        TLSorting.Enabled = False

        grpChart1Main.Enabled = False
        grpChart1MarkerLines.Enabled = False
        grpChart1Options.Enabled = False
        grpChart2Main.Enabled = False
        grpChart2MarkerLines.Enabled = False
        grpChart2Options.Enabled = False
        ribbonGaugeType.Enabled = False

        FinishedReporting.btnSave.Enabled = False
        iSaveAs.Visibility = BarItemVisibility.Never
        iSave.Visibility = BarItemVisibility.Never
        TxtNotes.Enabled = False
        TxtNotes.Visible = False

        grpExportOptions.Enabled = False
        txtSQLAdvancedDetails.Enabled = False

        nbiAdvQuery.Visible = False
        nbiLinking.Visible = False

        ' A later assignment in this method sets iSaveWithData to Never, and that last value is
        ' the one that stays.
        iSaveWithData.Visibility = BarItemVisibility.Always

        btnVisualizeDesigner.Visibility = BarItemVisibility.Never
        nbiVisualizeDesigner.Visible = False
        nbiVisualizeDesigner.Enabled = False
        btnVisualizeDesigner.Enabled = False

        nbiGroupTools.Visible = False
        nbiGroupLegacy.Visible = False
        nbiGroupStandard.Visible = False

        nbiFinishedReportingDesigner.Visible = False
        nbiFinishedReportingDesigner.Enabled = False
        btnFinishedReporting.Enabled = False
        btnFinishedReporting.Visibility = BarItemVisibility.Never

        btnViewSqlQuery.Visibility = BarItemVisibility.Never

        BtnSaveEncrypted.Visibility = BarItemVisibility.Never
        BtnSaveEncrypted.Enabled = False
        iSaveWithData.Visibility = BarItemVisibility.Never

    End Sub
    ''' <summary>
    ''' Reverses DisableContentsEncrypted control for control, and also enables and shows
    ''' rbnAutoScheduler and btnQuickAutoScheduleSetup, which the disable method never touches. It
    ''' does not read any license flag, so controls that DisableContents hid for ViewOnly or a bad
    ''' license become visible again after this call.
    ''' </summary>
    Public Sub EnableContentsEncrypted()


        ' Clears the encrypted-view flag before changing any control, so code that reads it sees
        ' the unlocked state.
        GlobalVars.EncryptedView = False

        nbiTablesAndFields.Visible = True
        tvFiles.Enabled = True

        nbiFSGS.Visible = True
        nbiParameters.Visible = True

        lstReportFields.Enabled = True
        TLFilter.Enabled = True
        TLSummary.Enabled = True
        TLGrouping.Enabled = True
        TLSorting.Enabled = True

        rbnAutoScheduler.Enabled = True

        grpChart1Main.Enabled = True
        grpChart1MarkerLines.Enabled = True
        grpChart1Options.Enabled = True
        grpChart2Main.Enabled = True
        grpChart2MarkerLines.Enabled = True
        grpChart2Options.Enabled = True
        ribbonGaugeType.Enabled = True

        FinishedReporting.btnSave.Enabled = True
        iSaveAs.Visibility = BarItemVisibility.Always
        iSave.Visibility = BarItemVisibility.Always

        btnQuickAutoScheduleSetup.Enabled = True

        TxtNotes.Enabled = True
        TxtNotes.Visible = True

        grpExportOptions.Enabled = True
        txtSQLAdvancedDetails.Enabled = True

        nbiAdvQuery.Visible = True
        nbiLinking.Visible = True

        ' A later assignment in this method sets iSaveWithData to Always, so that is its final
        ' value.
        iSaveWithData.Visibility = CType(-1, BarItemVisibility)

        btnVisualizeDesigner.Visibility = BarItemVisibility.Always
        nbiVisualizeDesigner.Visible = True
        nbiVisualizeDesigner.Enabled = True
        btnVisualizeDesigner.Enabled = True

        rbnAutoScheduler.Visible = True

        nbiGroupTools.Visible = True
        ' nbiGroupLegacy stays hidden in every path of this file, whether content is enabled or
        ' disabled.
        nbiGroupLegacy.Visible = False
        nbiGroupStandard.Visible = True

        nbiFinishedReportingDesigner.Visible = True
        nbiFinishedReportingDesigner.Enabled = True
        btnFinishedReporting.Enabled = True
        btnFinishedReporting.Visibility = BarItemVisibility.Always

        btnViewSqlQuery.Visibility = BarItemVisibility.Always

        btnQuickAutoScheduleSetup.Visibility = BarItemVisibility.Always

        BtnSaveEncrypted.Visibility = BarItemVisibility.Always
        BtnSaveEncrypted.Enabled = True

        iSaveWithData.Visibility = BarItemVisibility.Always

    End Sub
    ''' <summary>
    ''' Turns on the full navigation, ribbon and file-menu set. The bad-license branch of
    ''' DisableContents hides exactly this set, item by item. The tree, filter and chart controls
    ''' are not re-enabled here; only EnableContentsEncrypted does that.
    ''' </summary>
    Public Sub EnableContents()

        BtnLoadAllConnections.Visibility = BarItemVisibility.Always
        NavBarItemFinishedReporting.Visible = True
        rbnAutoScheduler.Visible = True
        NavBarItemAutomation.Visible = True

        chkAutoSchedulerEnable.Enabled = True

        nbiGroupLegacy.Visible = False
        nbiGroupTools.Visible = True

        nbiAdvQuery.Visible = True

        TLGrouping.Enabled = True
        nbiSummary.Visible = True
        nbiPivot.Visible = True
        nbiCharting.Visible = True
        nbiNotes.Visible = True
        nbiTotals.Visible = True

        nbiAddOns.Visible = True
        nbiFormulas.Visible = True

        nbiFinishedReportingDesigner.Visible = True
        nbiFinishedReportingViewer.Visible = True
        NavBarItemFinishedReporting.Visible = True

        NavBarItemVisualize.Visible = True
        nbiVisualizeDesigner.Visible = True
        nbiVisualizeViewer.Visible = True

        btnFinishedReporting.Visibility = BarItemVisibility.Always
        btnAutoScheduler.Visibility = BarItemVisibility.Always

        btnMasterJob.Visibility = BarItemVisibility.Always

        NavPageAdvQuery.PageVisible = True
        NavPageViewOfViews.PageVisible = True

        rbnCreate.Visible = True
        NavBarItemDashBoards.Visible = True

        btnQuickAutoScheduleSetup.Visibility = BarItemVisibility.Always

        btnSearch.Enabled = True
        ResetToolStripMenuItem.Enabled = True
        iOpen.Enabled = True
        iSave.Enabled = True
        iSaveAs.Enabled = True
        BtnSaveEncrypted.Enabled = True

        RecentToolStripMenuItem.Enabled = True
        rbnGroupingOptions.Visible = True
        rbnExport.Visible = True

        rbnOptions.Visible = True

        rbnExport.Visible = True

        DatabaseRibbonPage.Visible = True

        nbiGroupStandard.Visible = True

        nbiGroupData.Visible = True

        btnAbortSearch.Enabled = True

        NavBarItemView.Visible = True
        NavBarItemLogs.Visible = True
        homeRibbonPage.Visible = True

        ' Selecting the options item first gives a starting page that stays visible even when
        ' DisableContents then hides most other items.
        NavBarMain.SelectedItem = NavBarItemVDMOptions

        DisableContents()   'disables the content for certain types of lessor licensing (ViewOnly and Express)
    End Sub

    ''' <summary>
    ''' Gives one of four outcomes. A bad license hides almost everything and may end the app or
    ''' open registration. A developer license changes nothing. ViewOnly applies the encrypted-style
    ''' lockdown. Express hides reporting, automation and analysis. ViewOnly is checked before
    ''' Express, so it wins when both are set, and nothing changes when neither is set.
    ''' </summary>
    Private Sub DisableContents()

        Try
            If GlobalVars.VDMSettings.VDMLicense.BadLicense Then

                ' AskForOPTIONS is only ever set to True here, never cleared, and only when the
                ' OPTIONS file is missing from the AppData folder.
                If Not File.Exists(GlobalVars.VDMSettings.AppData & "\OPTIONS") Then
                    GlobalVars.RunInfo.AskForOPTIONS = True
                End If

                ' Each line below is the exact opposite of one in EnableContents, so the two
                ' methods must be kept in step when a control is added.
                BtnLoadAllConnections.Visibility = BarItemVisibility.Never
                NavBarItemFinishedReporting.Visible = False
                rbnAutoScheduler.Visible = False
                NavBarItemAutomation.Visible = False

                chkAutoSchedulerEnable.Enabled = False

                nbiGroupLegacy.Visible = False
                nbiGroupTools.Visible = False

                nbiAdvQuery.Visible = False

                TLGrouping.Enabled = False
                nbiSummary.Visible = False
                nbiPivot.Visible = False
                nbiCharting.Visible = False
                nbiNotes.Visible = False
                nbiTotals.Visible = False

                nbiAddOns.Visible = False
                nbiFormulas.Visible = False

                nbiFinishedReportingDesigner.Visible = False
                nbiFinishedReportingViewer.Visible = False
                NavBarItemFinishedReporting.Visible = False

                NavBarItemVisualize.Visible = False
                nbiVisualizeDesigner.Visible = False
                nbiVisualizeViewer.Visible = False

                btnFinishedReporting.Visibility = BarItemVisibility.Never
                btnAutoScheduler.Visibility = BarItemVisibility.Never

                btnMasterJob.Visibility = BarItemVisibility.Never

                NavPageAdvQuery.PageVisible = False
                NavPageViewOfViews.PageVisible = False

                rbnCreate.Visible = False
                NavBarItemDashBoards.Visible = False

                btnQuickAutoScheduleSetup.Visibility = BarItemVisibility.Never

                btnSearch.Enabled = False
                ResetToolStripMenuItem.Enabled = False
                iOpen.Enabled = False
                iSave.Enabled = False
                iSaveAs.Enabled = False
                BtnSaveEncrypted.Enabled = False

                RecentToolStripMenuItem.Enabled = False
                rbnGroupingOptions.Visible = False

                rbnExport.Visible = False
                rbnOptions.Visible = False

                rbnExport.Visible = False

                DatabaseRibbonPage.Visible = False

                nbiGroupStandard.Visible = False

                nbiGroupData.Visible = False

                btnAbortSearch.Enabled = False

                NavBarItemView.Visible = False
                NavBarItemLogs.Visible = False

                homeRibbonPage.Visible = False

                ' Selects the options item again, because it is one of the few still visible under
                ' a bad license.
                NavBarMain.SelectedItem = NavBarItemVDMOptions

                ' Logs error 10001 through the license service, including the company ID, domain,
                ' machine name and version, then shows the message and sets CloseVDM.
                ' Application.Exit returns to this method instead of ending it, so the
                ' BadLicenseShowReg check below still runs.
                If GlobalVars.VDMSettings.VDMLicense.BadLicenseNoRegistry Then
                    GlobalVars.LicenseService.CustomLog(New MelteTix.Models.VDMCustomMessage With {.LogID = 10001, .LogType = "Error", .Message = $"Application ID could not be found for {Application.ProductName}. Please run the installer for {Application.ProductName}. Company ID: {GlobalVars.VDMSettings.CompanyID}, Domain: {Environment.UserDomainName.ToUpper}, Workstation: {Environment.MachineName.ToUpper}, Version: {GlobalVars.AppVersion.ToString}"})
                    XtraMessageBox.Show($"Application ID could not be found for {Application.ProductName}. Please run the installer for {Application.ProductName}")
                    GlobalVars.CloseVDM = True
                    Application.Exit()
                End If

                If GlobalVars.VDMSettings.VDMLicense.BadLicenseShowReg Then
                    ShowRegisterVDMForm()
                End If

            Else
                ' A developer license keeps everything EnableContents just turned on.
                If GlobalVars.DeveloperLicense Then
                    'do nothing
                Else
                    'Else it is a ViewOnly license (lessor license).... Or Express version of the License
                    If GlobalVars.ViewOnly Then
                        ' Loading a saved selection is blocked, but the button to open one
                        ' connection is forced visible, so a ViewOnly user can still connect and
                        ' view.
                        BtnLoadSelection.Enabled = False
                        BtnLoadAllConnections.Visibility = BarItemVisibility.Never
                        BtnOpenConnection.Visibility = BarItemVisibility.Always

                        ' Beyond the DisableContentsEncrypted set, ViewOnly also hides the
                        ' finished-reporting and visualize navigation items.
                        NavBarItemFinishedReporting.Visible = False
                        NavBarItemVisualize.Visible = False

                        nbiTablesAndFields.Visible = False
                        tvFiles.Enabled = False

                        nbiFSGS.Visible = False
                        nbiParameters.Visible = False

                        lstReportFields.Enabled = False
                        TLFilter.Enabled = False
                        TLSummary.Enabled = False
                        TLGrouping.Enabled = False
                        TLSorting.Enabled = False

                        grpChart1Main.Enabled = False
                        grpChart1MarkerLines.Enabled = False
                        grpChart1Options.Enabled = False
                        grpChart2Main.Enabled = False
                        grpChart2MarkerLines.Enabled = False
                        grpChart2Options.Enabled = False
                        ribbonGaugeType.Enabled = False

                        FinishedReporting.btnSave.Enabled = False
                        iSaveAs.Visibility = BarItemVisibility.Never
                        iSave.Visibility = BarItemVisibility.Never
                        TxtNotes.Enabled = False
                        TxtNotes.Visible = False

                        grpExportOptions.Enabled = False
                        txtSQLAdvancedDetails.Enabled = False

                        nbiAdvQuery.Visible = False
                        nbiLinking.Visible = False

                        ' As in DisableContentsEncrypted, a later assignment sets iSaveWithData to
                        ' Never, so it ends up hidden.
                        iSaveWithData.Visibility = BarItemVisibility.Always

                        btnVisualizeDesigner.Visibility = BarItemVisibility.Never
                        nbiVisualizeDesigner.Visible = False
                        nbiVisualizeDesigner.Enabled = False
                        btnVisualizeDesigner.Enabled = False

                        nbiGroupTools.Visible = False
                        nbiGroupLegacy.Visible = False
                        nbiGroupStandard.Visible = False

                        nbiFinishedReportingDesigner.Visible = False
                        nbiFinishedReportingDesigner.Enabled = False
                        btnFinishedReporting.Enabled = False
                        btnFinishedReporting.Visibility = BarItemVisibility.Never

                        btnViewSqlQuery.Visibility = BarItemVisibility.Never

                        BtnSaveEncrypted.Visibility = BarItemVisibility.Never
                        BtnSaveEncrypted.Enabled = False


                        iSaveWithData.Visibility = BarItemVisibility.Never

                    ElseIf GlobalVars.Express Then 'if it is the Express version, then disable content for reporting.

                        ' Express hides the same reporting, automation and analysis items as the
                        ' bad-license branch. It leaves search, open, save, recent files, export,
                        ' options and the database and home ribbon pages as EnableContents set
                        ' them.
                        NavBarItemFinishedReporting.Visible = False
                        rbnAutoScheduler.Visible = False
                        NavBarItemAutomation.Visible = False

                        chkAutoSchedulerEnable.Enabled = False

                        nbiGroupLegacy.Visible = False
                        nbiGroupTools.Visible = False

                        nbiAdvQuery.Visible = False

                        TLGrouping.Enabled = False
                        nbiSummary.Visible = False
                        nbiPivot.Visible = False
                        nbiCharting.Visible = False
                        nbiNotes.Visible = False
                        nbiTotals.Visible = False

                        nbiAddOns.Visible = False
                        nbiFormulas.Visible = False

                        nbiFinishedReportingDesigner.Visible = False
                        nbiFinishedReportingViewer.Visible = False
                        NavBarItemFinishedReporting.Visible = False

                        NavBarItemVisualize.Visible = False
                        nbiVisualizeDesigner.Visible = False
                        nbiVisualizeViewer.Visible = False

                        btnFinishedReporting.Visibility = BarItemVisibility.Never
                        btnAutoScheduler.Visibility = BarItemVisibility.Never
                        btnMasterJob.Visibility = BarItemVisibility.Never

                        NavPageAdvQuery.PageVisible = False
                        NavPageViewOfViews.PageVisible = False

                        rbnCreate.Visible = False
                        NavBarItemDashBoards.Visible = False

                        btnQuickAutoScheduleSetup.Visibility = BarItemVisibility.Never

                    End If

                End If


            End If

        Catch e As Exception
            ' Errors are logged with code 103. Controls set before the exception keep their new
            ' values, so the form can be left partly restricted.
            Call GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error enabling view only. " & e.Message, False, "VDMMainLoad - VDMMain", "Error", 103, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub


End Class
