' Handles ribbon and navigation-bar actions on the main form: writing an expression column's data
' type back to its expression file, embedding expressions in the current view, downloading and
' launching the installer, chart tooltip formats, pivot data sources, and switching between the
' View, Automation, Logs, Options and other pages. NavBarMain_SelectedItemChanged is the central
' dispatcher; it toggles save/open commands and ribbon pages, then calls ApplyNavigationBarItems
' to show the matching navigation groups. Most handlers share state through RunInfo.View and
' VDMSettings and persist option changes with UpdateOptionsFile.WriteOptions. Under Option Compare
' Text, the "=" and Select Case string comparisons here ignore case.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Security.Principal
Imports DevExpress
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraSplashScreen

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub BtnSummaryDecimalType_ItemClick(sender As Object, e As XtraBars.ItemClickEventArgs) Handles btnSummaryDecimalType.ItemClick
        If SelectedColumnName.StartsWith("@VDMEX.") Then
            DvgSummaryView.Columns.Item(SelectedColumnName).DisplayFormat.FormatType = Utils.FormatType.Numeric
            Dim ColumnName As String = SelectedColumnName.Replace("@VDMEX.", "")
            ' The StreamWriter replaces the file's content rather than appending, so the whole
            ' "!!"-delimited record is rewritten from the column's current expression.
            Dim CopyFile As New StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, ColumnName)) & "\" & ColumnName & ".vdmex")
            ' The first two flags are always written as False and True, whatever the file held
            ' before. Split on "!!", this record gives "", "False", "True", the expression and
            ' "System.Decimal", which is the layout ChkEmbedExpressions reads back through indexes
            ' 1 to 4.
            CopyFile.Write("!!False!!True!!" & DvgSummaryView.Columns.Item(SelectedColumnName).UnboundExpression & "!!System.Decimal!!")
            CopyFile.Close()
            ExpressionDataTypeChangedWarning()
        End If
    End Sub


    ''' <summary>
    ''' UseShellExecute lets the shell open the release-notes address with its registered handler
    ''' instead of starting it as an executable.
    ''' </summary>
    Private Sub BtnReleaseNotes_ItemClick(sender As Object, e As XtraBars.ItemClickEventArgs) Handles btnReleaseNotes.ItemClick
        Dim psi As New ProcessStartInfo()
        psi.FileName = GlobalVars.ReleaseNotesURL
        psi.UseShellExecute = True
        Process.Start(psi)
    End Sub

    Private Sub BtnUpdateNow_ItemClick(sender As Object, e As XtraBars.ItemClickEventArgs) Handles btnUpdateNow.ItemClick
        Try
            GlobalVars.Usage.Updated += 1
            ' GlobalVars.ApplicationCount is read only after GetApplicationCount runs, so the
            ' check below uses a fresh count.
            GetApplicationCount()

            ' The update proceeds only when no other running instance is counted; otherwise the
            ' user is asked to close the others.
            If GlobalVars.ApplicationCount <= 1 Then
                ' The pending-update flag is cleared and saved before downloading, so it stays
                ' cleared even if the download later fails.
                GlobalVars.VDMSettings.UpdateAvailable = False
                UpdateOptionsFile.WriteOptions()
                Dim downloader As New WebClient()
                Dim BaseURL As String = "https://updates.example/Downloads/"
                Dim FileName As String = ""
                Dim CombinedURL As String = Nothing
                ' The product name picks the installer file name; any name not listed falls back
                ' to VDM.msi.
                Select Case Application.ProductName
                    Case "Ontario Reports™"
                        FileName = "OntarioReports.msi"
                    Case "Analytics"
                        FileName = "Analytics.msi"
                    Case Else
                        FileName = "VDM.msi"
                End Select
                CombinedURL = BaseURL & FileName
                downloader.Proxy = Nothing 'Set no proxy to increase download speed
                Dim WaitSplash As IOverlaySplashScreenHandle = Nothing
                Try
                    WaitSplash = ShowProgressPanel()
                    ' The installer is saved to the AppData folder under its own file name, and
                    ' the progress panel and WebClient are released in Finally even when the
                    ' download throws.
                    downloader.DownloadFile(New Uri(CombinedURL), GlobalVars.VDMSettings.AppData & "\" & FileName)
                Finally
                    CloseProgressPanel(WaitSplash)
                    downloader.Dispose()
                End Try

                Dim psi As New ProcessStartInfo()
                psi.FileName = "msiexec.exe"
                ' For VDM.msi this builds /i "<AppData>\VDM.msi" TARGETDIR="<startup path>",
                ' quoting both paths so folders with spaces stay single arguments.
                psi.Arguments = "/i """ & GlobalVars.VDMSettings.AppData & "\" & FileName & """ TARGETDIR=""" & Application.StartupPath & """"
                psi.UseShellExecute = True
                Process.Start(psi)
                CloseVDM = True
                Me.Close() 'Automatic installation may not close this instance of VDM if the service is installed, so add a close to make sure file access is not interrupted and there are no open instances of VDM
            Else
                Dim xmsg As String = "Error launching Auto Updater. Please verify all other instances are closed."
                Dim xcap As String = "Auto Update Error"
                XtraMessageBox.Show(xmsg, xcap)
            End If

        Catch ex As Exception
            ' Any failure in the count, download or installer launch is logged with event number
            ' 3255 and shown to the user; the form is not closed in that case.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error : " & ex.Message, False, "", "Error", 3255, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error starting download: " & ex.Message, "Error")
        End Try

    End Sub


    Private Sub ChkExpandableExcelGroups_CheckedChanged(sender As Object, e As XtraBars.ItemClickEventArgs) Handles chkExpandableExcelGroups.CheckedChanged
        If chkExpandableExcelGroups.Checked Then
            RunInfo.View.ExpandableGroups = True
        Else
            RunInfo.View.ExpandableGroups = False
        End If
        ' The new ExpandableGroups value is saved straight away rather than when the view is
        ' saved.
        UpdateOptionsFile.WriteOptions()
    End Sub


    Private Sub BtnApplyToolTipFormat_ItemClick(sender As Object, e As XtraBars.ItemClickEventArgs) Handles btnApplyToolTipFormat.ItemClick
        Try
            ' With several series the label shows the series name ({S:}); with one series it shows
            ' the argument ({A:}) formatted by editItemArgument. For example, a value format of N2
            ' with several series gives "{S:} : {V:N2}".
            If ChartControl1.Series.Count > 1 Then
                Dim CrosshairValuePattern As String = "{S:} : {V:" & editItemValue.EditValue & "}"
                ' Only the series chosen in editItemSeries gets the new pattern; a missing series
                ' raises an error that the Catch reports.
                ChartControl1.Series.Item(editItemSeries.EditValue).CrosshairLabelPattern = CrosshairValuePattern
                ChartControl1.Refresh()
            Else
                Dim CrosshairLabelPattern As String = "{A:" & editItemArgument.EditValue & "} : {V:" & editItemValue.EditValue & "}"
                ChartControl1.Series.Item(editItemSeries.EditValue).CrosshairLabelPattern = CrosshairLabelPattern
                ChartControl1.Refresh()
            End If
        Catch ex As Exception
            XtraMessageBox.Show("Error applying tooltip format: " & ex.Message, "Error")

        End Try
    End Sub

    Private Sub ChkUseSummaryData_CheckedChanged(sender As Object, e As XtraBars.ItemClickEventArgs) Handles chkUseSummaryData.CheckedChanged
        ' The pivot grid switches between summary data and the filtered detail table, and
        ' RetrieveFields rebuilds its fields from whichever source is now bound.
        If chkUseSummaryData.Checked Then
            RunInfo.View.SummaryPivotTable = True
            pvtDetails.DataSource = SummaryBindingTable
            pvtDetails.RetrieveFields()
        Else
            RunInfo.View.SummaryPivotTable = False
            pvtDetails.DataSource = AppConnections.BindingTableFiltered
            pvtDetails.RetrieveFields()
        End If
    End Sub


    Private Sub ChkEmbedExpressions_CheckedChanged(sender As Object, e As XtraBars.ItemClickEventArgs) Handles chkEmbedExpressions.CheckedChanged
        ' Embedding runs only when the box is checked and LoadExpressions is set; any other case
        ' takes the Else path and clears embedded expressions.
        If chkEmbedExpressions.Checked And LoadExpressions Then
            RunInfo.View.EmbedExpressions = True
            For i = 0 To lstReportFields.Items.Count - 1
                If lstReportFields.Items(i).Value.StartsWith("@VDMEX") Then
                    ' Only the first line of each .vdmex file is read and split on "!!"; index 0
                    ' is the empty text before the leading delimiter.
                    Dim ReadData As String() = Split(File.ReadAllLines(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, lstReportFields.Items(i).Value)) & "\" & lstReportFields.Items(i).Value.ToString.Replace("@VDMEX.", "") & ".vdmex")(0), "!!")
                    If RunInfo.View.EmbedExpressions Then
                        Dim NewEmbeddedExpression As New VDMExpression
                        NewEmbeddedExpression.Name = lstReportFields.Items(i).Value.ToString.Replace("@VDMEX.", "")
                        NewEmbeddedExpression.DetailExpression = ReadData(1)
                        NewEmbeddedExpression.SummaryExpression = ReadData(2)
                        NewEmbeddedExpression.Expression = ReadData(3)
                        NewEmbeddedExpression.DataType = ReadData(4)

                        ' An expression whose Name already exists in EmbededExpressions is not
                        ' added again; under Option Compare Text this Name comparison ignores
                        ' case.
                        If RunInfo.View.EmbededExpressions.Count > 0 Then
                            Dim Added As Boolean = False
                            For o = 0 To RunInfo.View.EmbededExpressions.Count - 1
                                If CType(RunInfo.View.EmbededExpressions(o), VDMExpression).Name = NewEmbeddedExpression.Name Then
                                    Added = True
                                    Exit For
                                End If
                            Next
                            If Added = False Then RunInfo.View.EmbededExpressions.Add(NewEmbeddedExpression)
                        Else
                            RunInfo.View.EmbededExpressions.Add(NewEmbeddedExpression)
                        End If
                    End If
                End If
            Next
        Else
            ' Either branch turns embedding off and replaces the list with a new empty ArrayList;
            ' only the log event number differs, 6194 when expressions had been embedded and 6196
            ' when none were.
            If RunInfo.View.EmbededExpressions.Count > 0 Then
                RunInfo.View.EmbedExpressions = False
                RunInfo.View.EmbededExpressions = New ArrayList
                WriteLog(ProcessID, RunInfo.View.ViewName, "Embedded Expressions Disabled.", False, "", "Info", 6194, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Else
                WriteLog(ProcessID, RunInfo.View.ViewName, "Embedded Expressions Disabled.", False, "", "Info", 6196, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                RunInfo.View.EmbedExpressions = False
                RunInfo.View.EmbededExpressions = New ArrayList
            End If
        End If
    End Sub


    ''' <summary>
    ''' The text names the page; it must be one of the four cases, as any other value changes
    ''' nothing.
    ''' </summary>
    Private Sub ApplyNavigationBarItems(SelectedBarItem As String)
        Select Case SelectedBarItem
            Case "View"
                nbiGroupData.Visible = True
                NbiGroupFinishedReports.Visible = True
                NbiGroupVisualize.Visible = True
                NavBarGroupBridgit.Visible = True
                ' For view-only or encrypted views the Standard, Legacy and Tools groups are left
                ' as they were rather than shown.
                If ViewOnly = False And EncryptedView = False Then
                    nbiGroupStandard.Visible = True
                    nbiGroupLegacy.Visible = False
                    nbiGroupTools.Visible = True
                End If
                nbiGroupAutomation.Visible = False
                nbiGroupSettings.Visible = False
                ' View-only and encrypted views open on the Details page, while editable views
                ' open on Tables and Fields.
                If ViewOnly Or EncryptedView Then
                    NavigationFrameMain.SelectedPage = NavPageDetails
                    NavBarMain.SelectedItem = NavBarItemView
                Else
                    NavigationFrameMain.SelectedPage = NavPageTablesAndFields
                    NavBarMain.SelectedItem = NavBarItemView
                End If
            ' Unlike the View case, no page is selected here, because the caller selects the Logs
            ' page itself.
            Case "Logs"
                nbiGroupData.Visible = True
                NbiGroupFinishedReports.Visible = True
                NbiGroupVisualize.Visible = True
                If ViewOnly = False And EncryptedView = False Then
                    nbiGroupStandard.Visible = True
                    nbiGroupLegacy.Visible = False
                    nbiGroupTools.Visible = True
                End If
                NavBarGroupBridgit.Visible = True
                nbiGroupAutomation.Visible = False
                nbiGroupSettings.Visible = False
            ' Automation and Settings each hide every other group, leaving only their own group
            ' visible.
            Case "Automation"
                NbiGroupFinishedReports.Visible = False
                NbiGroupVisualize.Visible = False
                nbiGroupStandard.Visible = False
                nbiGroupData.Visible = False
                nbiGroupLegacy.Visible = False
                nbiGroupTools.Visible = False
                nbiGroupSettings.Visible = False
                nbiGroupAutomation.Visible = True
                NavBarGroupBridgit.Visible = False
                NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            Case "Settings"
                NbiGroupFinishedReports.Visible = False
                NbiGroupVisualize.Visible = False
                nbiGroupStandard.Visible = False
                nbiGroupData.Visible = False
                nbiGroupLegacy.Visible = False
                nbiGroupTools.Visible = False
                nbiGroupAutomation.Visible = False
                NavBarGroupBridgit.Visible = False
                nbiGroupSettings.Visible = True
                NavigationFrameMain.SelectedPage = NavPageSettings
        End Select
    End Sub

    Private Sub NavBarMain_SelectedItemChanged(sender As Object, e As NavigationBarItemEventArgs) Handles NavBarMain.SelectedItemChanged
        ' The view info is fetched once and used by the Finished Reporting and Visualize branches
        ' below.
        Dim VI As ViewInfo = RunInfo.ReturnView
        BtnSaveEncrypted.Enabled = True
        ' View-only and encrypted restrictions are applied first, before each branch enables or
        ' disables its own commands.
        If ViewOnly Then
            DisableContents()
        ElseIf EncryptedView Then
            DisableContentsEncrypted()
        End If
        If NavBarMain.SelectedItem Is NavBarItemView Then
            ResetToolStripMenuItem.Enabled = True
            iSave.Enabled = True
            iOpen.Enabled = True
            iSaveAs.Enabled = True
            btnSearch.Enabled = True

            ' The Save With Data button's state is worked out separately instead of being enabled
            ' with the other file commands.
            UpdateSaveWithDataButtonState()
            RbnPageCategoryCalendar.Visible = False
            RecentToolStripMenuItem.Enabled = True
            iOpen.Hint = "Open a View"
            iSave.Hint = "Save the Current View"
            iSaveAs.Hint = "Save View with a different name"
            ResetToolStripMenuItem.Hint = "Reset " & GlobalVars.ApplicationName
            btnSearch.Caption = "Run View"
            ApplyNavigationBarItems("View")
            HideButtons()
            ResetNavBarItems()
            ' The highlighted navigation item is bolded: its size delta is set to 0 while the bold
            ' font is built from its current font, then set again from the height scale.
            If ViewOnly Then
                lblSelectedPage.Text = "Details"
                nbiDetails.Appearance.FontSizeDelta = 0
                nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)
                nbiDetails.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            Else
                lblSelectedPage.Text = TablesFieldsPageHeaderText
                nbiTablesAndFields.Appearance.FontSizeDelta = 0
                nbiTablesAndFields.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)
                nbiTablesAndFields.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            End If

        ElseIf NavBarMain.SelectedItem Is NavBarItemAutomation Then
            iSaveAs.Visibility = BarItemVisibility.Always
            iSave.Visibility = BarItemVisibility.Always

            ApplyNavigationBarItems("Automation")

            HideButtons()
            ResetNavBarItems()
            lblSelectedPage.Text = "Scheduler"
            ' The calendar is refreshed only when the scheduler is in use or the service is
            ' running.
            If SchedulerInUse Or RunInfo.ServiceRunning Then RefreshCalendar()
            Try
                ' With SQL scheduling, appointments are reloaded and rebound to the Appointments
                ' table; a failure is logged as event 15465 and the rest of the page setup still
                ' runs.
                If VDMSettings.SchedulerUseSQL Then
                    SchedulerInfo.LoadData(False)
                    SchedulerDataStorage1.Appointments.DataSource = SchedulerInfo.SchedulerData
                    SchedulerDataStorage1.Appointments.DataMember = "Appointments"
                End If

            Catch ex As Exception
                WriteLog(ProcessID, "", "Error Updating Calendar SQL. " & ex.Message, False, "", "Error", 15465, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try

            RbnPageCategoryCalendar.Visible = True
            Dim WindowsID As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim WP As New WindowsPrincipal(WindowsID)
            ' The service ribbon page is hidden for users outside the Windows Administrators role
            ' unless ShowServiceCommands is set; this branch never makes it visible again.
            If Not WP.IsInRole(WindowsBuiltInRole.Administrator) AndAlso Not VDMSettings.ShowServiceCommands Then
                RbnPageASService.Visible = False
            End If

            l.SelectedPage = RbnPageCalendarOptions
            NavFrameAS.SelectedPage = NavPaneASSetup
            ' View file commands are disabled while the scheduler page is shown, since they act on
            ' views.
            iSave.Enabled = False
            iSaveAs.Enabled = False
            BtnSaveEncrypted.Enabled = False
            iOpen.Enabled = False
            ResetToolStripMenuItem.Enabled = False
            RecentToolStripMenuItem.Enabled = False

        ElseIf NavBarMain.SelectedItem Is NavBarItemFinishedReporting Then
            ' An existing finished report is shown in its viewer; when the view has none,
            ' OpenFinishedReport starts one.
            If VI.FinishedReport.Count > 0 Then
                FinishedReportingViewer.Show()
                FinishedReportingViewer.BringToFront()
                FinishedReportingViewer.Activate()
            Else
                OpenFinishedReport()
            End If
        ElseIf NavBarMain.SelectedItem Is NavBarItemVisualize Then
            ' Visualize needs data: filtered detail rows, filtered summary rows or view-of-views
            ' tables. Otherwise the user is offered a search and the selection returns to View.
            If AppConnections.BindingTableFiltered.Rows.Count > 0 Or dtSummaryFiltered.Rows.Count > 0 Or dsVoV.Tables.Count > 0 Then
                If VI.Visualize.Count > 0 Then
                    VisualizeViewer.Show()
                Else
                    ' For view-only or encrypted views with no saved visualization, nothing opens.
                    If Not ViewOnly And Not EncryptedView Then
                        ' A view without a file name must be saved before Visualize opens; the
                        ' previous name is kept in LastCQVFileName.
                        If Not CQVFileName = "" Then
                            Visualize.Show()
                        Else
                            SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                            SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                            SaveFileDialog1.DefaultExt = ".vdm"
                            LastCQVFileName = CQVFileName
                            SaveFileDialog1.FileName = CQVFileName

                            Dim SaveWindowResult As DialogResult = SaveFileDialog1.ShowDialog()
                            CQVFileName = SaveFileDialog1.FileName
                            ' Cancelling sets SaveFileDialogCanceled and leaves without opening
                            ' Visualize.
                            If SaveWindowResult = DialogResult.Cancel Then
                                SaveFileDialogCanceled = True
                                Exit Sub
                            Else
                                ' The extension decides the save routine: .vdm saves a custom
                                ' query, .vdmv a view of views.
                                If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                                    CustomView.SaveCustomQuery(RunInfo.View, False)
                                ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                                    CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
                                End If
                            End If
                            ViewChangesMade = False
                            Text = GetFormText(CQVFileName)
                            GlobalVars.Usage.ViewsSaved += 1
                            VI.Version = New Version(AppVersion.ToString)
                            ' An unnamed view takes the file path as its name.
                            If VI.ViewName = "" Then VI.ViewName = CQVFileName
                            Visualize.Show()
                        End If
                    End If
                End If
            Else
                Dim YesNoWindow As New VDMYesNoMessageBox()
                YesNoWindow.LabelControl1.Text = "This View does not have Visualized Data.  Visualize requires data to be present for the initial setup.  The View will search now.  Would you like to continue?"
                YesNoWindow.YesNoType = "Search View"
                YesNoWindow.ShowDialog()

                ' The search starts only on a Yes answer, but the selection returns to View either
                ' way.
                If YesNoWindow.Response = "Yes" Then VDMInitiateSearch()
                NavBarMain.SelectedItem = NavBarItemView
                Exit Sub
            End If

        ElseIf NavBarMain.SelectedItem Is NavBarItemDashBoards Then
            ' Dashboards open in the maximized Insights form, and the main form is hidden only
            ' when LoadInsights is set.
            Insights.Show()
            Insights.BringToFront()
            Insights.WindowState = FormWindowState.Maximized
            If VDMSettings.LoadInsights Then Me.Hide()
            ' The selection is switched back to the View item after Insights opens.
            NavBarMain.SelectedItem = NavBarItemView
        ElseIf NavBarMain.SelectedItem Is NavBarItemLogs Then
            RbnPageCategoryCalendar.Visible = False
            HideButtons()
            lblSelectedPage.Text = "Logs"
            NavigationFrameMain.SelectedPage = NavPageLogs
            ' The log refresh button, date pickers and their label are made visible only on this
            ' page.
            BtnRefreshLogs.Visible = True
            DTPLogStartDate.Visible = True
            DTPLogEndDate.Visible = True
            LblLogsTo.Visible = True
            ApplyNavigationBarItems("Logs")
        ElseIf NavBarMain.SelectedItem Is NavBarItemVDMOptions Then
            ' File commands, including Save With Data, are disabled while options are shown.
            iSave.Enabled = False
            iOpen.Enabled = False
            iSaveAs.Enabled = False
            iSaveWithData.Enabled = False
            RecentToolStripMenuItem.Enabled = False
            ApplyNavigationBarItems("Settings")
            HideButtons()
            lblSelectedPage.Text = "Options"
            ResetNavBarItems()
            nbiOptions.Appearance.FontSizeDelta = 0
            nbiOptions.Appearance.Font = New Font(nbiOptions.Appearance.Font, FontStyle.Bold)
            nbiOptions.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            Try
                Dim toggleSwitchRepositoryItem As New RepositoryItemToggleSwitch
                Dim WindowsID As WindowsIdentity = WindowsIdentity.GetCurrent()
                Dim WP As New WindowsPrincipal(WindowsID)
                Dim IsAdministrator As Boolean = WP.IsInRole(WindowsBuiltInRole.Administrator)
                ' The global and service option pages are shown only to members of the Windows
                ' Administrators role.
                NbiGlobalOptions.Visible = IsAdministrator
                NbiServiceOptions.Visible = IsAdministrator
                ' Each property grid edits its settings object directly.
                PropertyGridSettings.SelectedObject = VDMSettings
                PropertyGridGlobalSettings.SelectedObject = GlobalVDMSettings
                PropertyGridServiceSettings.SelectedObject = ServiceVDMSettings
                lblNETVersion.Text = DotNETVersion
                EnableLicButtons()
                ' The license registration and expiry dates are shown in the short date format;
                ' errors in this block are ignored, so some labels may keep earlier values.
                lblAppInfoRegisterDAte.Text = VDMSettings.VDMLicense.RegisteredDate.ToShortDateString
                lblAppInfoNextCheck.Text = VDMSettings.VDMLicense.ExpDate.ToShortDateString
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
