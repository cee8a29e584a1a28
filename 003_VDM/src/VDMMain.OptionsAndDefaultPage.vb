' Handles the main form's option toggles and its choice of page after a run. It turns advanced
' expression filtering and advanced query mode on and off, opens or resets the chart designer,
' merges View-of-Views job parameters and expressions into the current builder, adds scheduled job
' files, and clamps the parameter page count. It also keeps the default-page checkboxes exclusive
' and then shows the chosen page, or prints it and closes when running through the API. Most
' handlers read and write the shared GlobalVars.RunInfo view and settings. Option Compare Text
' makes every string comparison here case-insensitive, including the Select Case labels and the
' "Yes" response check.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports System.Xml.Serialization
Imports DevExpress.Data
Imports DevExpress.Export
Imports DevExpress.XtraEditors

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' The checkbox drives both the view's filtering mode and the implied-AND option, which are
    ''' always set opposite to each other. The menu item mirrors the implied-AND setting.
    ''' </summary>
    Private Sub ChkAdvFiltering_CheckChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkAdvFiltering.CheckedChanged
        Try
            ' Clear the flag after re-checking the box. Setting Checked raises this handler
            ' again, and that nested call still sees the flag and leaves, so the checked branch
            ' doesn't run and the filters stay.
            If CancelDisableAdvFilter = True Then
                chkAdvFiltering.Checked = True
                CancelDisableAdvFilter = False
                Exit Sub
            End If
            ' During a View-of-Views run the checkbox change is ignored entirely, so filters,
            ' panels and the implied-AND settings keep their current state.
            If Not GlobalVars.RunInfo.IsVoV Then  'CU-5335
                Select Case chkAdvFiltering.Checked
                    Case True
                        ' Existing expression filters are dropped before AdvancedFiltering runs,
                        ' so turning the option on starts from an empty filter list.
                        GlobalVars.ExpressionFilters.Clear()
                        AdvancedFiltering()
                        GlobalVars.VDMSettings.ImpliedandOption = False
                        ImpliedANDToolStripMenuItem.Checked = False
                        PanelExpressionFilter.Visible = True ' CU-3042 
                        ' The three panels each get a third of PanelControl9's height. The Double
                        ' result is rounded when stored as an Integer, so a height of 302 gives
                        ' 100.67, which becomes 101 for each.
                        PanelControl4.Height = PanelControl9.Height / 3
                        PanelControl15.Height = PanelControl9.Height / 3
                        txtDataSetFilter.Height = PanelControl9.Height / 3
                    Case False
                        ' Unchecking also discards every expression filter, so re-enabling later
                        ' does not bring the old ones back. The filter list is re-enabled and the
                        ' dataset filter box is collapsed to zero height.
                        GlobalVars.ExpressionFilters.Clear()
                        GlobalVars.RunInfo.View.AdvancedFilteringOption = False
                        GlobalVars.VDMSettings.ImpliedandOption = True
                        ImpliedANDToolStripMenuItem.Checked = True
                        txtFilterStatement.SendToBack()
                        TLFilter.Enabled = True
                        PanelExpressionFilter.Visible = False ' CU-3042 
                        txtDataSetFilter.Height = 0
                End Select
            End If
        Catch ex As Exception
            ' Any failure is only reported in a message box; the settings changed before the error
            ' are not rolled back.
            XtraMessageBox.Show("Filtering Error - " & ex.Message, "Filtering Error")
        End Try
    End Sub
    Private Sub BtnChartDesigner_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnChartDesigner.Click
        ' The designer is blocked only when there is no result data source and the view is not
        ' summary-only, so a summary-only view can open it before any search has run.
        If dvgReportResults.DataSource Is Nothing And Not GlobalVars.RunInfo.View.SummaryOnlyView Then
            XtraMessageBox.Show("Please execute your search To use the advanced charting.")
        Else
            Try

                ' The modal designer runs between CloneDataSourcesForChart(False) and
                ' SetRealDatasourceForChart(False). Keep that pair around ShowDialog in this
                ' order, then refresh and re-read the series.
                CloneDataSourcesForChart(False)
                Dim chartDesigner As DevExpress.XtraCharts.Designer.ChartDesigner
                chartDesigner = New DevExpress.XtraCharts.Designer.ChartDesigner(ChartControl1)
                ChartControl1.BringToFront()
                chartDesigner.ShowDialog()
                SetRealDatasourceForChart(False)
                ChartControl1.RefreshData()
                GetChartSeries()

            Catch ex As Exception
                ' Designer errors are written to the log with event code 3150 rather than shown to
                ' the user.
                WriteLog(ProcessID, GlobalVars.RunInfo.View.ViewName, "Error opening chart designer. " & ex.Message, False, "", "Error", 3150, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try
        End If
        ' Runs on every path, including the blocked and failed ones, so the view is marked changed
        ' even if nothing was edited.
        ChangesMade()
    End Sub

    Private Sub BtnResetChart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnResetChart.Click
        Try
            Dim frm As VDMYesNoMessageBox = New VDMYesNoMessageBox
            frm.LabelControl1.Text = "Are you sure you'd like to clear your chart?"
            frm.YesNoType = "Chart"
            frm.ShowDialog()
            ' Only a "Yes" response resets; under Option Compare Text any letter case matches.
            If frm.Response = "Yes" Then
                ' The saved chart layout is replaced with an empty stream. The old chart control
                ' is disposed, and a new one is created, added to the page and docked to fill it,
                ' so the ChartControl1 field now refers to the new instance.
                RunInfo.View.ChartInfo = New MemoryStream
                ChartControl1.Dispose()
                ChartControl1 = New DevExpress.XtraCharts.ChartControl
                NavPageAdvChart.Controls.Add(ChartControl1)
                ChartControl1.Dock = DockStyle.Fill
                NavPageAdvChart.Refresh()

            End If

        Catch ex As Exception
            XtraMessageBox.Show("Error resetting chart.", "Chart Error")
        End Try

        ' Called whether or not the user confirmed the reset.
        ChangesMade()
    End Sub
    ''' <summary>
    ''' Switching in either direction clears both saved grid layouts and turns off layout restore,
    ''' so the next results grid starts from its default layout.
    ''' RefreshRegisteredBuilderChatCurrentReportContext runs last in each branch, after
    ''' UseAdvancedQuery has its new value.
    ''' </summary>
    Private Sub ChkUseAdvancedQuery_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkUseAdvancedQuery.CheckedChanged
        Select Case chkUseAdvancedQuery.Checked
            Case True
                GlobalVars.RunInfo.View.DVGDetails = Nothing
                GlobalVars.RunInfo.View.DVGSummary = Nothing
                GlobalVars.RestoreGridLayout = False
                SearchType = "Advanced"
                GlobalVars.RunInfo.View.UseAdvancedQuery = True
                txtAdvancedQueryEnabled.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                RefreshRegisteredBuilderChatCurrentReportContext()
            Case False
                SearchType = "Standard"
                ' Leaving advanced mode also returns the ribbon to the home page.
                RibbonControl.SelectedPage = homeRibbonPage
                GlobalVars.RunInfo.View.DVGDetails = Nothing
                GlobalVars.RunInfo.View.DVGSummary = Nothing
                GlobalVars.RestoreGridLayout = False
                GlobalVars.RunInfo.View.UseAdvancedQuery = False
                txtAdvancedQueryEnabled.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                RefreshRegisteredBuilderChatCurrentReportContext()
        End Select
    End Sub

    ''' <summary>
    ''' Copies into the builder every job parameter and embedded expression whose name is not
    ''' already there; names are compared case-insensitively. New parameters are numbered from 1 in
    ''' the order they are found, whatever parameters the builder already had. For example, jobs
    ''' with parameters A,B and B,C on an empty builder add A=1, B=2 and C=3. Each job's GroupBy
    ''' count is collected for the grouping check that follows.
    ''' </summary>
    Private Sub CheckVoVConditions()
        Dim VoVGLevel As New ArrayList
        Try

            Dim iOrder As Integer = 1
            For i As Integer = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Count - 1
                For j As Integer = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Item(i).Parameters.Count - 1
                    Dim vp As ViewParameter
                    vp = GlobalVars.CurrentVoVBuilder.VoVJobs.Item(i).Parameters.Item(j)
                    Dim FoundParameter As Boolean = False
                    ' This scan also matches parameters added earlier in this same pass, so a name
                    ' shared by two jobs is added once.
                    For k As Integer = 0 To CurrentVoVBuilder.Parameters.Count - 1
                        Dim cvp As ViewParameter
                        cvp = CurrentVoVBuilder.Parameters.Item(k)
                        If vp.Name = cvp.Name Then
                            FoundParameter = True
                        End If
                    Next
                    If Not FoundParameter Then
                        vp.Order = iOrder
                        GlobalVars.CurrentVoVBuilder.Parameters.Add(vp)
                        iOrder += 1
                    End If
                Next

                For j As Integer = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Item(i).EmbededExpressions.Count - 1

                    Dim VoVExp As VDMExpression
                    VoVExp = CurrentVoVBuilder.VoVJobs.Item(i).EmbededExpressions(j)
                    Dim ExistsOnParent As Boolean = False
                    For k As Integer = 0 To CurrentVoVBuilder.EmbededExpressions.Count - 1
                        Dim ParentExp As VDMExpression
                        ParentExp = CurrentVoVBuilder.EmbededExpressions.Item(k)
                        If VoVExp.Name = ParentExp.Name Then
                            ExistsOnParent = True
                        End If

                    Next

                    If Not ExistsOnParent Then
                        CurrentVoVBuilder.EmbededExpressions.Add(VoVExp)
                    End If

                Next

                ' One entry per job, in job order; used only for the SingleSummary check below.
                VoVGLevel.Add(GlobalVars.CurrentVoVBuilder.VoVJobs(i).GroupBy.Count)

            Next
            ' SingleSummary requires every job to have the same number of groupings. The first job
            ' sets VoVGroupLevel and each later job is compared with it. For example, counts 2, 2
            ' and 3 stop at the third job with a message, and saving stays disabled. With no jobs
            ' the loop does nothing and saving is enabled.
            If GlobalVars.CurrentVoVBuilder.VoVSettings.VoVOption = "SingleSummary" Then
                Dim GError As Boolean = False
                For i As Integer = 0 To VoVGLevel.Count - 1
                    If i = 0 Then
                        GlobalVars.CurrentVoVBuilder.VoVGroupLevel = VoVGLevel(i)
                    Else
                        If GlobalVars.CurrentVoVBuilder.VoVGroupLevel <> VoVGLevel(i) Then
                            XtraMessageBox.Show("The Grouping Levels for each View in the VoV are not the same.  Please review and correct the Views", "Grouping Level Error")
                            GError = True
                            Exit For
                        End If
                    End If
                Next
                If GError = False Then
                    VoVChecked = True
                    iSave.Enabled = True
                    iSaveAs.Enabled = True
                End If
            Else
                ' Other VoV options enable saving without checking group levels.
                VoVChecked = True
                iSave.Enabled = True
                iSaveAs.Enabled = True
            End If

        Catch ex As Exception
            ' If an exception occurs, VoVChecked is not set here and the save buttons keep their
            ' current state.
            XtraMessageBox.Show("Unable to check VoV conditions. ", "Error")

        End Try
    End Sub

    Private Sub BtnAddItems_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddItems.Click
        OpenFileDialogAS.Multiselect = True
        ' The dialog allows several files and shows only .vdmj job files, starting in the
        ' configured scheduler directory.
        OpenFileDialogAS.Filter = ApplicationName & "Schedule Jobs (*.vdmj)|*.vdmj"
        OpenFileDialogAS.InitialDirectory = VDMSettings.AutoSchedulerDirectory
        OpenFileDialogAS.FileName = ""
        OpenFileDialogAS.ShowDialog()

        ' Both branches do the same thing: every non-empty selected name is appended, and search
        ' and the edited flag are turned on. Names are not checked against the list, so the same
        ' job can be added twice.
        If OpenFileDialogAS.FileNames.Count > 1 Then
            For Each fileName As String In OpenFileDialogAS.FileNames
                If Not fileName = "" Then
                    lstJobNames.Items.Add(fileName)
                    btnSearch.Enabled = True
                    MasterJobEdited = True
                End If
            Next
        Else
            For Each fileName As String In OpenFileDialogAS.FileNames
                If Not fileName = "" Then
                    lstJobNames.Items.Add(fileName)
                    MasterJobEdited = True
                    btnSearch.Enabled = True
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Skipped while the parameter settings are being filled in code. The handler rewrites its own
    ''' Text when clamping, which raises this event again; that nested call sees an in-range value
    ''' and simply stores it.
    ''' </summary>
    Private Sub TxtNumberOfParameterPages_EditValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtNumberOfParameterPages.EditValueChanged
        If updatingBridgitParameterSettings = True Then Exit Sub
        Try
            Dim Report As ViewInfo = RunInfo.ReturnView()
            Dim TempNum As Integer
            ' Text that is not a whole number changes nothing. Values of zero or below are not
            ' clamped and are stored as they are.
            If Integer.TryParse(txtNumberOfParameterPages.Text, TempNum) Then
                If RunInfo.IsVoV Then
                    If RunInfo.VoV.Parameters.Count > 0 Then
                        ' Requests above the parameter count are cut down to it. For example, 5
                        ' pages with 3 VoV parameters sets the box to "3" and stores 3. The count
                        ' is checked against the VoV's parameters, but the result is stored on the
                        ' view returned by ReturnView.
                        If (txtNumberOfParameterPages.Text) > RunInfo.VoV.Parameters.Count Then
                            txtNumberOfParameterPages.Text = CStr(RunInfo.VoV.Parameters.Count)
                            TempNum = RunInfo.VoV.Parameters.Count
                        End If
                        Report.NumberOfParameterPages = TempNum
                    End If
                Else
                    ' A view with no parameters never gets a page count stored.
                    If Report.Parameters.Count > 0 Then
                        If (txtNumberOfParameterPages.Text) > Report.Parameters.Count Then
                            txtNumberOfParameterPages.Text = CStr(Report.Parameters.Count)
                            TempNum = Report.Parameters.Count
                        End If
                        Report.NumberOfParameterPages = TempNum
                    End If

                End If

            End If
        Catch EX As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Unchecks every default-page checkbox except the one named by SendingControl, so at most one
    ''' stays checked. "FinishedReporting" and "FinishedReport" both leave the finished-reporting
    ''' box alone. An unknown name changes nothing.
    ''' </summary>
    Private Sub ResetDefaultControlCheckboxes(ByVal SendingControl As String)
        Select Case SendingControl
            Case "Details"
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Summary"
                chkDefaultDetails.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Pivot"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Totals"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Charting"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Gauges"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Maps"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultVisualize.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "Visualize"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultFinishedReporting.Checked = False

            Case "FinishedReporting"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False

            Case "FinishedReport"
                chkDefaultDetails.Checked = False
                chkDefaultSummary.Checked = False
                chkDefaultPivot.Checked = False
                chkDefaultTotals.Checked = False
                chkDefaultCharting.Checked = False
                chkDefaultGauges.Checked = False
                chkDefaultMaps.Checked = False
                chkDefaultVisualize.Checked = False

        End Select
    End Sub

    ''' <summary>
    ''' Shows the page named by the report's DefaultControl after a run. In API mode it instead
    ''' previews that control for printing and closes the form.
    ''' </summary>
    Private Sub ApplyDefaultControl(ByVal Report As ViewInfo)

        ' For an interactive API launch with no web session, the command-line control replaces the
        ' report's DefaultControl unless it is empty or equals the parameter library default
        ' category name. This change is kept on the report even when the next check exits.
        If RunningAPI = True AndAlso WebAPISessionID = "" AndAlso RunInfo.ServiceProcess = False AndAlso RunInfo.TaskProcess = False Then

            ' Closing the wait form can fail if none is showing, so any error is ignored.
            Try
                SplashScreenManager1.CloseWaitForm()
            Catch ex As Exception

            End Try

            If (CommandLineControl = ParameterLibraryDefaultCategoryName) Or (CommandLineControl = "") Then
                'nothing
            Else
                Report.DefaultControl = CommandLineControl
            End If

        End If

        ' Scheduled, master-job, web API and web export runs never change pages.
        If RunInfo.Schedule OrElse RunInfo.MasterJob OrElse RunInfo.WebAPI OrElse RunInfo.WebExport Then Exit Sub
        Select Case Report.DefaultControl
            Case "Details"
                ' In API mode the grid is printed in landscape to a ribbon preview. When the
                ' dialog returns, CloseVDM is set and the form closes.
                If GlobalVars.RunningAPI Then
                    Dim ps As DevExpress.XtraPrinting.PrintingSystem = New DevExpress.XtraPrinting.PrintingSystem()

                    Dim link1 As DevExpress.XtraPrinting.PrintableComponentLink = New DevExpress.XtraPrinting.PrintableComponentLink(ps)
                    link1.Component = Me.dvgReportResults
                    link1.Landscape = True
                    link1.CreateDocument()
                    link1.ShowRibbonPreviewDialog(DevExpress.LookAndFeel.UserLookAndFeel.Default)

                    GlobalVars.CloseVDM = True
                    Me.Close()
                Else
                    lblSelectedPage.Text = "Detail Data"
                    HideButtons()
                    ResetNavBarItems()
                    ' The size delta is zeroed before the bold font is built from the current
                    ' font, then set again from heightscale. This builds the bold font from the
                    ' unscaled font and applies the scale once.
                    Me.nbiDetails.Appearance.FontSizeDelta = 0
                    nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)

                    Me.nbiDetails.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

                    Me.NavigationFrameMain.SelectedPage = Me.NavPageDetails
                    NavBarMain.SelectedItem = NavBarItemView
                    If RunInfo.IsVoV Then
                        ' The VoV view selector appears only for BuildDataSet VoVs that have no
                        ' source tables and do not use UnionAll. If nothing is selected yet, it
                        ' defaults to the first view.
                        If RunInfo.VoV.VoVOption = "BuildDataSet" And RunInfo.VoV.VDMSourceTables.Count = 0 And RunInfo.VoV.VoVSettings.UnionAll = False Then
                            If CmbVoVViews.SelectedIndex = -1 Then
                                CmbVoVViews.SelectedIndex = 0
                            End If
                            CmbVoVViews.BringToFront()
                            CmbVoVViews.Visible = True
                        End If
                    End If
                End If
            Case "Summary"
                If GlobalVars.RunningAPI Then
                    Dim ps As DevExpress.XtraPrinting.PrintingSystem = New DevExpress.XtraPrinting.PrintingSystem()

                    Dim link1 As DevExpress.XtraPrinting.PrintableComponentLink = New DevExpress.XtraPrinting.PrintableComponentLink(ps)
                    ' Unlike the detail grid, the summary preview keeps the default orientation.
                    link1.Component = Me.dvgSummary
                    link1.CreateDocument()
                    link1.ShowRibbonPreviewDialog(DevExpress.LookAndFeel.UserLookAndFeel.Default)

                    GlobalVars.CloseVDM = True
                    Me.Close()
                Else
                    Me.NavigationFrameMain.SelectedPage = Me.NavPageSummary
                    lblSelectedPage.Text = "Summary Data"
                    ResetNavBarItems()
                    Me.nbiSummary.Appearance.FontSizeDelta = 0
                    nbiSummary.Appearance.Font = New Font(nbiSummary.Appearance.Font, FontStyle.Bold)

                    Me.nbiSummary.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
                    If RunInfo.IsVoV Then
                        If RunInfo.VoV.VoVOption = "BuildDataSet" And RunInfo.VoV.VDMSourceTables.Count = 0 And RunInfo.VoV.VoVSettings.UnionAll = False Then
                            If CmbVoVViews.SelectedIndex = -1 Then
                                CmbVoVViews.SelectedIndex = 0
                            End If
                            CmbVoVViews.BringToFront()
                            CmbVoVViews.Visible = True
                        End If
                    End If

                End If

            Case "Pivot"
                If GlobalVars.RunningAPI Then
                    Dim ps As DevExpress.XtraPrinting.PrintingSystem = New DevExpress.XtraPrinting.PrintingSystem()

                    Dim link1 As DevExpress.XtraPrinting.PrintableComponentLink = New DevExpress.XtraPrinting.PrintableComponentLink(ps)
                    link1.Component = Me.pvtDetails
                    link1.CreateDocument()
                    link1.ShowRibbonPreviewDialog(DevExpress.LookAndFeel.UserLookAndFeel.Default)

                    GlobalVars.CloseVDM = True
                    Me.Close()
                Else
                    Me.NavigationFrameMain.SelectedPage = Me.NavPagePivot
                    lblSelectedPage.Text = "Pivot Grid"
                    ResetNavBarItems()
                    Me.nbiPivot.Appearance.FontSizeDelta = 0
                    nbiPivot.Appearance.Font = New Font(nbiPivot.Appearance.Font, FontStyle.Bold)

                    Me.nbiPivot.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

                End If

            Case "Totals"
                ' Totals has no print preview in API mode; the form simply closes.
                If GlobalVars.RunningAPI Then
                    GlobalVars.CloseVDM = True
                    Me.Close()
                    Exit Sub
                End If
                Me.NavigationFrameMain.SelectedPage = Me.NavPageTotals
                lblSelectedPage.Text = "Totals"
                ResetNavBarItems()
                Me.nbiTotals.Appearance.FontSizeDelta = 0
                nbiTotals.Appearance.Font = New Font(nbiTotals.Appearance.Font, FontStyle.Bold)

                Me.nbiTotals.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

            Case "Charting"
                If GlobalVars.RunningAPI Then
                    Dim ps As DevExpress.XtraPrinting.PrintingSystem = New DevExpress.XtraPrinting.PrintingSystem()

                    Dim link1 As DevExpress.XtraPrinting.PrintableComponentLink = New DevExpress.XtraPrinting.PrintableComponentLink(ps)
                    link1.Component = Me.ChartControl1
                    link1.CreateDocument()
                    link1.ShowRibbonPreviewDialog(DevExpress.LookAndFeel.UserLookAndFeel.Default)

                    GlobalVars.CloseVDM = True
                    Me.Close()
                    Exit Sub
                End If
                Me.NavigationFrameMain.SelectedPage = Me.NavPageAdvChart

                lblSelectedPage.Text = "Charting"

                ResetNavBarItems()

                Me.nbiCharting.Appearance.FontSizeDelta = 0
                nbiCharting.Appearance.Font = New Font(nbiCharting.Appearance.Font, FontStyle.Bold)

                Me.nbiCharting.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

                ' The designer and reset buttons appear only when the view is neither view-only
                ' nor encrypted.
                If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                    btnChartDesigner.Visible = True
                    btnResetChart.Visible = True
                End If

            Case "Visualize"
                ' An empty Visualize list shows a message only; unlike the finished-report cases,
                ' API mode does not close the form here.
                If (Report.Visualize.Count > 0) Then
                    VisualizeViewer.Show()
                    ' The main window is minimized behind the viewer only for interactive runs.
                    If RunningAPI = False Then
                        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
                    End If
                Else
                    DevExpress.XtraEditors.XtraMessageBox.Show("Please setup your Visualize in the designer before using the viewer.")
                End If

            Case "FinishedReporting"
                ' With no finished report, an API run closes after the message, so it does not
                ' remain open without a page.
                If (Report.FinishedReport.Count > 0) Then
                    FinishedReportingViewer.Show()
                Else
                    DevExpress.XtraEditors.XtraMessageBox.Show("Please setup your Finished Report in the designer before using the viewer.")
                    If GlobalVars.RunningAPI Then
                        GlobalVars.CloseVDM = True
                        Me.Close()
                    End If
                End If

            ' Behaves the same as "FinishedReporting".
            Case "FinishedReport"
                If (Report.FinishedReport.Count > 0) Then
                    FinishedReportingViewer.Show()
                Else
                    DevExpress.XtraEditors.XtraMessageBox.Show("Please setup your Finished Report in the designer before using the viewer.")
                    If GlobalVars.RunningAPI Then
                        GlobalVars.CloseVDM = True
                        Me.Close()
                    End If
                End If

        End Select

    End Sub
End Class
