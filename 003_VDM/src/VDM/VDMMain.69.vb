' Option Compare Text makes string comparisons in this file case-insensitive, including the Select
' Case on mode names and the tests against "" and "Yes". The code reacts to a change of item in
' the main navigation bar by setting which navigation groups, frame pages, ribbon pages and file
' commands are visible or enabled. ViewSelectionChanged is the entry point. For the view,
' automation, logs and options items it calls TogglePage with a mode string and then ToggleNav,
' and for all but logs ToggleRibbon. The finished-report, visualize and dashboard items open
' separate forms instead. License flags on AppInfo decide which groups appear and which page
' opens, and DisplayLicenseInfo fills the license labels on the options page.
Option Compare Text

Imports System.IO
Imports System.Security.Principal
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors.Repository
Imports Newtonsoft.Json
Imports VDM.VDMLicensingService

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Property Changes"

    ''' <summary>
    ''' Sets which navigation groups are visible for a mode name, and for some modes which frame
    ''' page is selected. Any string other than the four cases changes nothing. "Query" and "Report"
    ''' set the same groups, but only "Query" moves to a page.
    ''' </summary>
    Private Sub TogglePage(ByVal activeElement As String)
        Select Case activeElement
            Case "Query"
                nbiGroupData.Visible = True
                NbiGroupFinishedReports.Visible = True
                NbiGroupVisualize.Visible = True
                ' Both flags must be false before the standard, legacy and tools groups are
                ' touched. Otherwise those groups keep whatever visibility they already had.
                If AppInfo.BadLicense = False And AppInfo.PaySite = False Then
                    nbiGroupStandard.Visible = True
                    nbiGroupLegacy.Visible = False
                    nbiGroupTools.Visible = True
                End If

                nbiGroupAutomation.Visible = False
                nbiGroupSettings.Visible = False
                ' Restricted users (bad license or pay site) land on the details page, and
                ' everyone else lands on tables and fields. Both paths reselect the view item.
                If AppInfo.BadLicense Or AppInfo.PaySite = True Then
                    NavigationFrameMain.SelectedPage = NavPageDetails
                    NavBarMain.SelectedItem = NavBarItemView
                Else
                    NavigationFrameMain.SelectedPage = NavPageTablesAndFields
                    NavBarMain.SelectedItem = NavBarItemView
                End If

            Case "Report"
                nbiGroupData.Visible = True
                NbiGroupFinishedReports.Visible = True
                NbiGroupVisualize.Visible = True
                If AppInfo.BadLicense = False And AppInfo.PaySite = False Then
                    nbiGroupStandard.Visible = True
                    nbiGroupLegacy.Visible = False
                    nbiGroupTools.Visible = True
                End If

                nbiGroupAutomation.Visible = False
                nbiGroupSettings.Visible = False
            Case "Calendar"
                NbiGroupFinishedReports.Visible = False
                NbiGroupVisualize.Visible = False
                nbiGroupStandard.Visible = False
                nbiGroupData.Visible = False
                nbiGroupLegacy.Visible = False
                nbiGroupTools.Visible = False
                nbiGroupSettings.Visible = False
                nbiGroupAutomation.Visible = True

                NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            Case "Settings"
                NbiGroupFinishedReports.Visible = False
                NbiGroupVisualize.Visible = False
                nbiGroupStandard.Visible = False
                nbiGroupData.Visible = False
                nbiGroupLegacy.Visible = False
                nbiGroupTools.Visible = False
                nbiGroupAutomation.Visible = False
                nbiGroupSettings.Visible = True
                NavigationFrameMain.SelectedPage = NavPageSettings
                ' Counts visits to settings in the usage statistics kept on AppInfo.
                AppInfo.NavBarTypeUsage.SettingsClicked += 1
        End Select
    End Sub

    Private Sub ViewSelectionChanged(sender As Object, e As DevExpress.XtraBars.Navigation.NavigationBarItemEventArgs) Handles NavBarMain.SelectedItemChanged
        ' The current view is read once here and used by the finished-report and visualize
        ' branches below.
        Dim CurrentView As ViewInfo = AppInfo.ObjXSettings.ReturnView()
        ' Re-enabled on every selection change. The license checks that follow, and the automation
        ' branch, can hide or disable it again.
        BtnSaveEncrypted.Enabled = True
        If AppInfo.BadLicense = True Then
            HideEncrytedMenus()
        ElseIf AppInfo.PaySite = True Then
            DisableContentsEncrypted()
        End If
        If NavBarMain.SelectedItem Is NavBarItemView Then

            ResetToolStripMenuItem.Enabled = True
            iSave.Enabled = True
            iOpen.Enabled = True
            iSaveAs.Enabled = True
            btnSearch.Enabled = True
            ' Saving a view with its data needs at least one bound row and a view that is neither
            ' VoV nor MultiQuery. Otherwise the command is disabled.
            If AppInfo.MyTableConnection.BindingTable.Rows.Count > 0 And AppInfo.ObjXSettings.IsVoV = False And AppInfo.ObjXSettings.MultiQuery = False Then
                iSaveWithData.Enabled = True
            Else
                iSaveWithData.Enabled = False
            End If
            RbnPageCategoryCalendar.Visible = False
            RecentToolStripMenuItem.Enabled = True
            iOpen.Hint = "Open a View"
            iSave.Hint = "Save this View"
            iSaveAs.Hint = "Save this View with a new name"
            ResetToolStripMenuItem.Hint = "Close Current View And Clear Selections"
            btnSearch.Caption = "Initiate Search"
            TogglePage("Query")
            ToggleNav()
            ToggleRibbon()
            ' In both cases the bold font is built from nbiTablesAndFields' current font. Only the
            ' item that receives it differs.
            If AppInfo.BadLicense = True Then
                lblSelectedPage.Text = "Display Output"
                nbiDetails.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)
            Else
                lblSelectedPage.Text = "Query Output"
                nbiTablesAndFields.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)
            End If
        ElseIf NavBarMain.SelectedItem Is NavBarItemAutomation Then
            iSaveAs.Visibility = BarItemVisibility.Always
            iSave.Visibility = BarItemVisibility.Always
            TogglePage("Calendar")
            ToggleNav()
            ToggleRibbon()
            lblSelectedPage.Text = "Automation"
            ' The automation buttons are refreshed when the scheduler service is either installed
            ' or reported as running.
            If SchedulerServiceInstalled = True Or AppInfo.ObjXSettings.ServiceRunning() = True Then Call AutoButtons()
            Try
                ' Calendar appointments are reloaded from SQL only when that option is on. A load
                ' failure is logged and the automation page still opens.
                If AppInfo.GlobalOptions.SchedulerUseSQL = True Then
                    SchedulerInfo.LoadData(False)
                    SchedulerDataStorage1.Appointments.DataSource = SchedulerInfo.SchedulerData
                    SchedulerDataStorage1.Appointments.DataMember = "CALENDAR"

                End If

            Catch ex As Exception
                VDMLog(AppInfo.LogPath, "", "Scheduler load error: " & ex.Message, False, "", "VDMMain", 15465, AppInfo.MyTableConnection.ReturnConnection(AppInfo.MyTableConnection.SelectedConnection))
            End Try

            RbnPageCategoryCalendar.Visible = True
            ' For a user who is not in the Administrators role, the service ribbon page is hidden
            ' unless ShowServiceCommands is set. For administrators its visibility is left
            ' unchanged.
            Dim identity = WindowsIdentity.GetCurrent()
            Dim principal = New WindowsPrincipal(identity)
            Dim isElevated As Boolean = principal.IsInRole(WindowsBuiltInRole.Administrator)
            If isElevated = False Then
                If AppInfo.GlobalOptions.ShowServiceCommands = False Then
                    RbnPageASService.Visible = False
                End If
            End If

            RibbonControlMain.SelectedPage = RbnPageCalendarOptions
            NavFrameAS.SelectedPage = NavPaneASSetup

            ' The file commands do not apply to the scheduler, so they are disabled here. This
            ' happens after iSave and iSaveAs were made visible above.
            iSave.Enabled = False
            iSaveAs.Enabled = False
            BtnSaveEncrypted.Enabled = False
            iOpen.Enabled = False
            ResetToolStripMenuItem.Enabled = False
            RecentToolStripMenuItem.Enabled = False
        ElseIf NavBarMain.SelectedItem Is NavBarItemFinishedReporting Then

            ' A view that already has finished reports opens the viewer form in front. Otherwise
            ' OpenReport is called.
            If CurrentView.FinishedReport.Count > 0 Then
                My.Forms.FinishedReportingViewer.Show()
                My.Forms.FinishedReportingViewer.BringToFront()
                My.Forms.FinishedReportingViewer.Activate()
            Else
                OpenReport()
            End If
        ElseIf NavBarMain.SelectedItem Is NavBarItemVisualize Then
            ' Visualizing needs data in at least one of three places: filtered bound rows, output
            ' rows or report definition tables.
            If AppInfo.MyTableConnection.BindingTableFiltered.Rows.Count > 0 Or AppInfo.OutputTable.Rows.Count > 0 Or AppInfo.ReportDefinitions.Tables.Count > 0 Then
                If CurrentView.Visualize.Count > 0 Then
                    My.Forms.VisualizeViewer.Show()
                Else
                    If AppInfo.BadLicense = False And AppInfo.PaySite = False Then
                        ' With a view file already set, Visualize opens directly. Without one, the
                        ' user is first asked for a file name and the view is saved.
                        If AppInfo.ViewFile <> "" Then
                            My.Forms.Visualize.Show()
                        Else
                            SaveFileDialog1.Filter = AppInfo.ViewFilter & "|"
                            SaveFileDialog1.InitialDirectory = AppInfo.GlobalOptions.DefaultViewDirectory
                            SaveFileDialog1.DefaultExt = ".makeviz"
                            AppInfo.VizFile = AppInfo.ViewFile
                            SaveFileDialog1.FileName = AppInfo.ViewFile
                            ' AppInfo.ViewFile takes the dialog's file name before the result is
                            ' checked.
                            Dim VizFileResult As DialogResult = SaveFileDialog1.ShowDialog()
                            AppInfo.ViewFile = SaveFileDialog1.FileName
                            If VizFileResult = DialogResult.Cancel Then
                                AppInfo.SaveCancel = True
                            Else
                                AppInfo.VizFile = AppInfo.ViewFile


                                ' The extension picks the save format: ".VIEW" writes XML and
                                ' ".MAKEVIZ" writes the JSON visualization file. ToUpper makes the
                                ' match independent of case.
                                If Path.GetExtension(AppInfo.ViewFile).ToUpper = ".VIEW" Then
                                    VDMOpenSave.SaveXMLView(AppInfo.ObjXSettings.View)
                                ElseIf Path.GetExtension(AppInfo.VizFile).ToUpper = ".MAKEVIZ" Then
                                    VDMOpenSave.SaveJSONVizFile(AppInfo.ObjXSettings.ReturnView(), False)
                                End If
                                ' After saving, the view is marked unchanged, the window title is
                                ' refreshed from the file name, and the save is counted in usage
                                ' statistics.
                                AppInfo.ViewChanged = False
                                Me.Text = GetFormText(AppInfo.ViewFile)
                                AppInfo.NavBarTypeUsage.ViewsSaved += 1

                                ' Stamps the running product version on the in-memory view. An
                                ' empty view name falls back to the chosen file path.
                                CurrentView.Version = New Version(Application.ProductVersion)

                                If CurrentView.ViewName = "" Then
                                    CurrentView.ViewName = AppInfo.ViewFile
                                End If
                                My.Forms.Visualize.Show()


                            End If
                        End If
                    End If
                End If
            Else
                ' With no data, the user is offered a search. "Yes" starts one, and in every case
                ' the selection returns to the view item.
                Dim YesNoBox As New VDMYesNoMessageBox()
                YesNoBox.LabelControl1.Text = "There is no data to visualize. Initiate a search now?"
                YesNoBox.YesNoType = "Visualize"
                Dim YesNoResult As DialogResult = YesNoBox.ShowDialog()
                If YesNoBox.Response = "Yes" Then VDMInitiateSearch()
                NavBarMain.SelectedItem = NavBarItemView
            End If

        ElseIf NavBarMain.SelectedItem Is NavBarItemDashBoards Then
            ' Insights opens maximized. The main form hides itself only when LoadInsights is set.
            My.Forms.Insights.Show()
            My.Forms.Insights.BringToFront()
            My.Forms.Insights.WindowState = FormWindowState.Maximized
            If AppInfo.GlobalOptions.LoadInsights = True Then
                Me.Hide()
            End If
            ' Reselecting the view item puts the main form back on the query view.
            NavBarMain.SelectedItem = NavBarItemView

        ElseIf NavBarMain.SelectedItem Is NavBarItemLogs Then
            ' The logs page shows the date-range and refresh controls. TogglePage("Report") then
            ' sets the groups without changing the selected page.
            RbnPageCategoryCalendar.Visible = False
            ToggleNav()
            lblSelectedPage.Text = "Report"
            NavigationFrameMain.SelectedPage = NavPageLogs
            BtnRefreshLogs.Visible = True
            DTPLogStartDate.Visible = True
            DTPLogEndDate.Visible = True
            LblLogsTo.Visible = True
            TogglePage("Report")

        ElseIf NavBarMain.SelectedItem Is NavBarItemVDMOptions Then
            ' The file commands do not apply to options, so they are disabled before the settings
            ' groups are shown.
            iSave.Enabled = False
            iOpen.Enabled = False
            iSaveAs.Enabled = False
            iSaveWithData.Enabled = False
            RecentToolStripMenuItem.Enabled = False
            TogglePage("Settings")
            ToggleNav()
            lblSelectedPage.Text = "Options"
            ToggleRibbon()

            nbiOptions.Appearance.Font = New Font(nbiOptions.Appearance.Font, FontStyle.Bold)
            ' Any exception while filling the options page stops the remaining assignments and is
            ' ignored.
            Try
                Dim gridcontrol1 As New RepositoryItemToggleSwitch()

                Dim identity = WindowsIdentity.GetCurrent()
                Dim principal = New WindowsPrincipal(identity)
                ' Only members of the Administrators role see the global and service option
                ' groups.
                Dim isElevated As Boolean = principal.IsInRole(WindowsBuiltInRole.Administrator)
                NbiGlobalOptions.Visible = isElevated
                NbiServiceOptions.Visible = isElevated
                ' Each property grid edits its settings object directly, so changes made in the
                ' grid land on AppInfo's objects.
                PropertyGridSettings.SelectedObject = AppInfo.GlobalOptions
                PropertyGridGlobalSettings.SelectedObject = AppInfo.VDMGLobalOptions
                PropertyGridServiceSettings.SelectedObject = AppInfo.ServiceSettings
                lblAppInfoUser.Text = Environment.UserName
                lblAppInfoDomain.Text = Environment.UserDomainName
                lblAppInfoWorkstation.Text = Environment.MachineName
                lblNETVersion.Text = AppInfo.mDotNETVersion

                lblAppInfoAgency.Text = CStr(AppInfo.GlobalOptions.VDMLicense.Agency)
                ' Fills the license type, site flag and activation buttons between the agency and
                ' registration labels.
                Call DisplayLicenseInfo()
                lblAppInfoRegisterDAte.Text = CStr(AppInfo.GlobalOptions.VDMLicense.RegisteredDate)


                ' The next-check label shows the license's ExpDate.
                lblAppInfoNextCheck.Text = CStr(AppInfo.GlobalOptions.VDMLicense.ExpDate)

            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes the license type and status labels from AppInfo.GlobalOptions.VDMLicense. The type
    ''' flags are checked in order (Developer, then ViewOnly, then Express), and the first true one
    ''' wins. For example, a license with both ViewOnly and Express set shows the View Home label.
    ''' Only Developer and ViewOnly enable the convert button.
    ''' </summary>
    Private Sub DisplayLicenseInfo()
        If AppInfo.GlobalOptions.VDMLicense.Developer = True Then
            lblAppInfoType.Text = "VdmOPTIONSFree"
            BtnConvertLicense.Text = "Convert to Full License"
            BtnConvertLicense.Enabled = True
        ElseIf AppInfo.GlobalOptions.VDMLicense.ViewOnly = True Then
            lblAppInfoType.Text = "View Home Version"
            BtnConvertLicense.Text = "Convert to Full License"
            BtnConvertLicense.Enabled = True
        ElseIf AppInfo.GlobalOptions.VDMLicense.Express = True Then
            lblAppInfoType.Text = "VDM Express Version"
            BtnConvertLicense.Enabled = False
        Else
            lblAppInfoType.Text = "BRATAREX"
            BtnConvertLicense.Enabled = False
        End If
        If AppInfo.GlobalOptions.VDMLicense.Site = True Then
            lblAppInfoSite.Text = "Yes"
        Else
            lblAppInfoSite.Text = "No"
        End If
        ' Uses the license object's own BadLicense flag, not AppInfo.BadLicense. It shows either
        ' the deactivate button or the reactivate button, never both.
        If AppInfo.GlobalOptions.VDMLicense.BadLicense = True Then
            LabelControl90.Text = "License is inactive, VDMOPTIONSFree features only. "
            BtnDeactivateLicense.Visible = False
            BtnReactivate.Visible = True
        Else
            LabelControl90.Text = "VDM is licensed to..."
            BtnDeactivateLicense.Visible = True
            BtnReactivate.Visible = False
        End If
    End Sub

#End Region

End Class

End Namespace
