' Loads report definitions and views of views into the shared run state, refreshes the
' recent-files list and the navigation pages, and offers to reuse saved data stored with them.
' OpenView branches on the file extension, filling either GlobalVars.RunInfo.View or
' GlobalVars.RunInfo.VoV; for a view of views it defers the saved-data question to
' PromptForSavedVoVData through the message queue. Summary grouping runs on a background thread
' that fills the shared summary tables, then hands control back to the UI thread for binding,
' formatting and re-enabling the search controls. The remaining members save grid, pivot and chart
' layouts into memory streams on the current view, repair chart bindings after a bad field name,
' and keep the advanced filtering menu options in step with the view and the saved options.
' Because of Option Compare Text, every = comparison of strings here ignores case.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraCharts
Imports System.IO
Imports System.Collections
Imports DevExpress.XtraReports.UI
Imports System.Threading
Imports DevExpress.XtraGrid
Imports DevExpress.Utils
Imports VDMRuntime
Imports System.Configuration.ConfigurationManager
Imports VDMBuilder
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraReports.Native
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Reset clears the form and the view-of-views state before loading, leaving IsVoV False until
    ''' a view of views is loaded. The extension picks the target: names ending in VDM or VDME load
    ''' a single view, and names ending in VDMV or VDMVE load a view of views. Any other name
    ''' changes only the stored file name and the page selection at the end.
    ''' </summary>
    Public Sub OpenView(FileName As String, Reset As Boolean)
        If Reset Then
            CustomView.VoVResetForm()
            ResetForm()
            GlobalVars.RunInfo.IsVoV = False
        End If
        GlobalVars.CQVFileName = FileName
        Dim bHasDataSet As Boolean = False
        If (GlobalVars.CQVFileName.ToUpper.EndsWith("VDM") Or GlobalVars.CQVFileName.ToUpper.EndsWith("VDME")) Then
            GlobalVars.VoVJobName = ""
            ' The loaded view replaces RunInfo.View, and the statement and connection status are
            ' then rebuilt from it.
            GlobalVars.RunInfo.View = CustomView.LoadView(FileName, False, False, Nothing)
            SetAndCreateStatement()
            GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), False) 'Lists connection/DB currently being used
            ribbonPageExportNoPreview.Enabled = True
            Me.Text = GetFormText(GlobalVars.CQVFileName)
            GlobalVars.OpenedVDMFile = True
            Try
                ' Moves the file to the end of the recent list. A matching entry is removed, and i
                ' is pushed past the loop bound, which was fixed when the loop began, so the loop
                ' ends after one removal. Case is ignored in the match.
                For i As Integer = 0 To RecentToolStripMenuItem.Strings.Count - 1
                    If RecentToolStripMenuItem.Strings.Item(i).ToString = GlobalVars.CQVFileName Then
                        RecentToolStripMenuItem.Strings.RemoveAt(i)
                        i = RecentToolStripMenuItem.Strings.Count
                    End If
                Next
                ' Caps the list at ten entries by dropping the oldest, at index 0, before
                ' appending. With ten entries and a new file, index 0 goes and the count stays
                ' ten. If the file was already listed, its removal leaves nine and the file is
                ' simply appended.
                If RecentToolStripMenuItem.Strings.Count > 9 Then
                    RecentToolStripMenuItem.Strings.RemoveAt(0)
                    RecentToolStripMenuItem.Strings.Add(GlobalVars.CQVFileName)
                Else
                    RecentToolStripMenuItem.Strings.Add(GlobalVars.CQVFileName)
                End If
            Catch ex As Exception

            End Try

            ' The flag is read right after LoadView. On Yes, the search button runs the query with
            ' the saved data. On No, the flag is cleared and the view's saved detail table and
            ' loaded data set are replaced with empty ones, so nothing stale is bound later.
            If GlobalVars.HasSavedData = True Then 'Build FL-11487
                Dim frmYesNoMsg As New VDMYesNoMessageBox
                frmYesNoMsg.LabelControl1.Text = GlobalVars.ApplicationName & "has detected Saved Data.  Use this View's Saved Data?"
                frmYesNoMsg.YesNoType = "Saved Data Present"
                frmYesNoMsg.ShowDialog()
                If frmYesNoMsg.Response = "Yes" Then
                    btnSearch.PerformClick()
                Else
                    GlobalVars.HasSavedData = False
                    GlobalVars.RunInfo.View.SavedDetailData = New DataTable
                    GlobalVars.RunInfo.View.LoadedDataSet = New DataSet
                End If
            End If

            If GlobalVars.RunInfo.View IsNot Nothing AndAlso GlobalVars.RunInfo.View.UseAdvancedQuery Then
                NavBarMain.SelectedItem = NavBarItemView
                ' The suppression flag is raised only while the advanced query page is selected.
                ' It is restored to its earlier value in Finally, even if the page change throws,
                ' so an outer caller that had already set it keeps its setting.
                Dim previousSuppressSelection As Boolean = suppressAdvancedQueryRibbonSelection
                suppressAdvancedQueryRibbonSelection = True
                Try
                    NavigationFrameMain.SelectedPage = NavPageAdvQuery
                Finally
                    suppressAdvancedQueryRibbonSelection = previousSuppressSelection
                End Try
                lblSelectedPage.Text = "Advanced Query - SQL Script Editor"
                ResetNavBarItems()
                ' The size delta is zeroed before the bold font is built from the current
                ' appearance font, then set again from the height scale.
                nbiAdvQuery.Appearance.FontSizeDelta = 0
                nbiAdvQuery.Appearance.Font = New Font(nbiAdvQuery.Appearance.Font, FontStyle.Bold)
                nbiAdvQuery.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
                ' The checkbox is only made visible when the view is neither view-only nor
                ' encrypted; otherwise its visibility is left unchanged.
                If Not GlobalVars.ViewOnly And Not GlobalVars.EncryptedView Then
                    chkUseAdvancedQuery.Visible = True
                End If
                Me.ActiveControl = txtSQLAdvancedDetails
                txtSQLAdvancedDetails.Focus()
            End If

        Else
            If GlobalVars.CQVFileName.ToUpper.EndsWith("VDMV") Or GlobalVars.CQVFileName.ToUpper.EndsWith("VDMVE") Then 'VOVs
                Me.Text = GetFormText(GlobalVars.CQVFileName)
                GlobalVars.VoVJobName = GlobalVars.CQVFileName
                ' Every shared data table is replaced with an empty one before the view of views
                ' is loaded, so grids and summaries from a previous report cannot be bound to it.
                GlobalVars.HasSavedData = False
                GlobalVars.dsVoV = New DataSet
                GlobalVars.AppConnections.BindingTable = New DataTable
                GlobalVars.AppConnections.BindingTableFiltered = New DataTable
                GlobalVars.dtSummaryFiltered = New DataTable
                SummaryBindingTable = New DataTable
                Try
                    For i As Integer = 0 To RecentToolStripMenuItem.Strings.Count - 1
                        If RecentToolStripMenuItem.Strings.Item(i).ToString = GlobalVars.CQVFileName Then
                            RecentToolStripMenuItem.Strings.RemoveAt(i)
                            i = RecentToolStripMenuItem.Strings.Count
                        End If
                    Next
                    If RecentToolStripMenuItem.Strings.Count > 9 Then
                        RecentToolStripMenuItem.Strings.RemoveAt(0)
                        RecentToolStripMenuItem.Strings.Add(GlobalVars.CQVFileName)
                    Else
                        RecentToolStripMenuItem.Strings.Add(GlobalVars.CQVFileName)
                    End If
                Catch ex As Exception
                End Try
                GlobalVars.RunInfo.VoV = CustomView.LoadView(GlobalVars.CQVFileName, False, False, Nothing)
                GlobalVars.RunInfo.IsVoV = True
                GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), False) 'Lists connection/DB currently being used
                'Builder build FL-11487 VoV with Saved Data Loaded
                If ReportHasLoadedDataSet(GlobalVars.RunInfo.VoV) Then
                    GlobalVars.HasSavedData = False 'Always set the Has Saved Data with a pop-up or from the menu (Clear Data)
                    bHasDataSet = True
                Else
                    GlobalVars.HasSavedData = False
                End If
                ' Filter, group, summary and sort lists are reset and the filter statement
                ' cleared, so no builder settings from a previously opened report remain visible.
                ResetTLFilter(True)
                ResetTLGroup(True)
                ResetTLSummary(True)
                ResetTLSort(True)
                txtFilterStatement.Text = ""
            End If
        End If
        GlobalVars.SetTabToDetails = True
        RefreshBuilderChatForCurrentContext(True, "report_opened")
        ' View-only and encrypted views always open on Details. Otherwise Tables and Fields is
        ' chosen unless the current view uses an advanced query; in that case the page is left as
        ' it is, which for a single view is the advanced query page chosen above.
        If GlobalVars.ViewOnly = True Or GlobalVars.EncryptedView = True Then
            lblSelectedPage.Text = "Details"
            NavigationFrameMain.SelectedPage = NavPageDetails
            NavBarMain.SelectedItem = NavBarItemView
            nbiDetails.Appearance.FontSizeDelta = 0
            nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)
            nbiDetails.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
        Else
            Dim currentView = GlobalVars.RunInfo.ReturnView()

            If currentView Is Nothing OrElse Not currentView.UseAdvancedQuery Then
                lblSelectedPage.Text = TablesFieldsPageHeaderText
                NavigationFrameMain.SelectedPage = NavPageTablesAndFields
                nbiTablesAndFields.Appearance.FontSizeDelta = 0
                nbiTablesAndFields.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)
                nbiTablesAndFields.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
            End If
        End If
        ' With Saved Data VoVs, the datasource and datasrid goes way to fast and ClientSideGrouping freshly processes the Data brand new
        ' ClientSide Grouping needs to run after the Search or else the Filters will not be applied
        If bHasDataSet Then
            ' The file name is captured now so the deferred prompt can tell whether another file
            ' was opened before it ran. BeginInvoke queues the prompt on the UI thread, so it runs
            ' only after OpenView and the handler that called it have returned.
            Dim openedVoVFileName As String = GlobalVars.CQVFileName
            BeginInvoke(New MethodInvoker(Sub()
                                              Me.PromptForSavedVoVData(openedVoVFileName)
                                          End Sub))
        End If
    End Sub
    ''' <summary>
    ''' Runs from the queue posted by OpenView. It returns without asking if a different file is now
    ''' open (case ignored), if no view of views is active, or if the view of views no longer
    ''' carries a loaded data set. Yes sets HasSavedData and starts the search. No clears the flag
    ''' and empties the saved detail table and loaded data set.
    ''' </summary>
    Private Sub PromptForSavedVoVData(OpenedVoVFileName As String)
        If Not String.Equals(GlobalVars.CQVFileName, OpenedVoVFileName, StringComparison.OrdinalIgnoreCase) Then Return
        If GlobalVars.RunInfo Is Nothing OrElse Not GlobalVars.RunInfo.IsVoV OrElse Not ReportHasLoadedDataSet(GlobalVars.RunInfo.VoV) Then Return
        Dim frmYesNoMsg As New VDMYesNoMessageBox
        frmYesNoMsg.LabelControl1.Text = GlobalVars.ApplicationName & "has detected Saved Data.  Use this VoV's Saved Data?"
        frmYesNoMsg.YesNoType = "Saved Data Present"
        Dim frmDialogResult = frmYesNoMsg.ShowDialog(Me)
        If frmYesNoMsg.Response = "Yes" Then
            GlobalVars.HasSavedData = True
            VDMInitiateSearch()
        Else
            GlobalVars.HasSavedData = False
            GlobalVars.RunInfo.VoV.SavedDetailData = New DataTable
            GlobalVars.RunInfo.VoV.LoadedDataSet = New DataSet
        End If
    End Sub
    ''' <summary>
    ''' Discards the chart entirely. The stored chart layout becomes an empty stream, and the
    ''' control is disposed and replaced with a new, hidden one docked to fill the chart page.
    ''' Failures are logged as a warning with code 1400 and reported to the user.
    ''' </summary>
    Private Sub ResetChart()
        Try
            GlobalVars.RunInfo.View.ChartInfo = New System.IO.MemoryStream
            ChartControl1.Dispose()
            ChartControl1 = New ChartControl
            NavPageAdvChart.Controls.Add(ChartControl1)
            ChartControl1.Dock = System.Windows.Forms.DockStyle.Fill
            ChartControl1.Visible = False
            NavPageAdvChart.Refresh()
        Catch ex As Exception
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error ressetting chart. " & ex.Message, False, "ResetChart", "Warning", 1400, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error resetting chart.", "Chart Error")
        End Try
    End Sub
    ''' <summary>
    ''' Removes a field name that the chart cannot bind. With ClearSeries set, all series are
    ''' dropped. Otherwise every series loses references to ErrorValue in its argument member, value
    ''' members, data filters and, when RemoveSummaryFunctions is set, its summary function; the
    ''' data set is then bound again.
    ''' </summary>
    Private Sub ClearChartSeries(ByVal ChartDataSet As DataSet, ByVal ErrorValue As String, ByVal RemoveSummaryFunctions As Boolean, ByVal ClearSeries As Boolean)
        Try
            If ClearSeries = True Then
                ChartControl1.Series.Clear()
                Try
                    ' Binding errors are ignored here because every series that could fail is
                    ' already gone.
                    ChartControl1.DataSource = ChartDataSet
                Catch ex As Exception 'If trying to remove the dataset with no errors
                End Try
            Else
                For i = 0 To ChartControl1.Series.Count - 1
                    ' Comparing a string to Nothing treats Nothing as an empty string, so only
                    ' series with no argument member are skipped. The argument member is matched
                    ' with Contains, while value members below must equal ErrorValue.
                    If ChartControl1.Series(i).ArgumentDataMember <> Nothing Then
                        If Trim(ChartControl1.Series(i).ArgumentDataMember.ToString).Contains(ErrorValue) Then
                            ChartControl1.Series(i).ArgumentDataMember = Nothing
                        End If
                    End If
                    ' Walks backward so that removing an item does not shift the indexes still to
                    ' be visited.
                    For j = ChartControl1.Series(i).ValueDataMembers.Count - 1 To 0 Step -1
                        If ChartControl1.Series(i).ValueDataMembers(j).ToString = ErrorValue Then
                            ChartControl1.Series(i).ValueDataMembers.RemoveAt(j)
                        End If
                    Next j
                    ChartControl1.Series(i).DataSource = Nothing
                    'Error far in series should be cleared first, then re-add for the summary options. Closer error's and those in the argument and value will be removed and re-added in between. FL-14063
                    Dim RemoveItems As New ArrayList
                    For Each dfs As DataFilter In ChartControl1.Series(i).DataFilters
                        If dfs.ToString.Contains(ErrorValue) Then
                            RemoveItems.Add(dfs)
                        End If
                    Next
                    For n = 0 To RemoveItems.Count - 1
                        ChartControl1.Series(i).DataFilters.Remove(RemoveItems(n))
                    Next n

                    If RemoveSummaryFunctions Then
                        If ChartControl1.Series(i).NumericSummaryOptions.SummaryFunction <> Nothing Then
                            If ChartControl1.Series(i).NumericSummaryOptions.SummaryFunction.ToString.Contains(ErrorValue) Then
                                ChartControl1.Series(i).NumericSummaryOptions.SummaryFunction = Nothing
                            End If
                        End If
                    End If
                Next
                Try
                    ChartControl1.DataSource = ChartDataSet
                Catch ex As Exception
                    ' The failing field name is taken as the text between the first pair of double
                    ' quotes; for a message such as Column "Amount" not found, index 1 is Amount.
                    ' If that is the name just removed, stripping did not help, and the recursive
                    ' call clears every series. A different name is stripped by another pass, so
                    ' each pass handles one name.
                    Dim strErrorMsg = Split(ex.Message, Chr(34))
                    If strErrorMsg(1) = ErrorValue Then
                        ClearChartSeries(ChartDataSet, strErrorMsg(1), RemoveSummaryFunctions, True)
                    Else
                        ClearChartSeries(ChartDataSet, strErrorMsg(1), RemoveSummaryFunctions, False)
                    End If
                End Try
            End If
        Catch ex As Exception
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error resetting chart series. " & ex.Message, False, "ClearChartSeries", "Warning", 1500, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error resetting chart series.", "Chart Error")
        End Try
    End Sub

#Region "Filtering"
    ''' <summary>
    ''' Starts the summary grouping on a background thread. IsBackground keeps the thread from
    ''' holding the process open at exit. The thread works on shared globals, so anything that
    ''' touches controls must be marshalled to the UI thread.
    ''' </summary>
    Private Sub DataBindInstantGroupAndSumToDataGrid()
        '*You must be sure to invoke in this method.
        '*It is being run on another thread.
        GroupBySpeedFilteringThread = New Thread(AddressOf ThreadedGroupBySpeedFiltering)
        GroupBySpeedFilteringThread.IsBackground = True
        GroupBySpeedFilteringThread.Name = "UpdateThread"
        GroupBySpeedFilteringThread.Start()
    End Sub

    ''' <summary>
    ''' Runs off the UI thread. The grouped result becomes both the full and the filtered summary
    ''' table, which are the same object at this point. A copy is taken for binding, the summary
    ''' filter is applied, and the binding is posted back to the UI thread. On failure, the error is
    ''' logged with code 1550, and on the UI thread the search and menu controls are re-enabled, the
    ''' timers stopped and the progress bar hidden.
    ''' </summary>
    Private Sub ThreadedGroupBySpeedFiltering()
        Try
            GlobalVars.dtDVSummary = ClientSideGrouping.GroupBy
            GlobalVars.dtSummaryFiltered = GlobalVars.dtDVSummary
            GlobalVars.RestoreSummaryGridLayout = False
            SummaryBindingTable = GlobalVars.dtSummaryFiltered.Copy
            SummaryFilter.ProcessSummaryFilter(GlobalVars.dtDVSummary)
            Me.BeginInvoke(CallGroupBySpeedFilteringBindToDvg)
        Catch ex As Exception
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying Filter/Group. " & ex.Message, False, "GroupBySpeedFiltering", "Error", 1550, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 btnSearch.Enabled = True
                                                 btnViewSqlQuery.Enabled = True
                                                 iOpen.Enabled = True
                                                 RecentToolStripMenuItem.Enabled = True
                                                 btnAbortSearch.Visibility = BarItemVisibility.Always
                                                 ResetToolStripMenuItem.Enabled = True
                                                 tmrVDM.Enabled = False
                                                 ProgressBar1.Visibility = BarItemVisibility.Never
                                                 FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                                                 tmrSearch.Stop()
                                             End Sub))
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after grouping finishes. Client-side formulas change the filtered
    ''' table before it is bound. Expressions are inserted into the summary grid's main view, so
    ''' they follow BindSummary. The binding table is copied only after both steps.
    ''' </summary>
    Private Sub DataBindGroupBySpeedFilteringToDataGrid()
        '*Update on main thread before here.
        '*You must be sure to invoke in this method.

        'Process everything here that is also done in org. after the filter.
        'Process client-side formulas.
        ClientSideFormulas.ProcessVDMFormulas("Summary", GlobalVars.dtSummaryFiltered)
        'Run expressions.
        BindSummary()
        InsertExpressions("Summary", dvgSummary.MainView, GlobalVars.dtSummaryFiltered)
        'Copy bind table.
        SummaryBindingTable = GlobalVars.dtSummaryFiltered.Copy

        'Update charts and refresh.
        SetRealDatasourceForChart(GlobalVars.RemoveSummaryFun)
        ChartControl1.RefreshData()
        ChartControl1.Refresh()
        GlobalVars.RemoveSummaryFun = False

        FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View) 'Formats Detail datagridview, IZGrid SumDataGrid
        BindSummary()
        ' Re-enables the search and menu controls, stops the timers and hides the progress bar,
        ' the same steps the grouping thread's error path performs.
        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True
        btnAbortSearch.Visibility = BarItemVisibility.Always
        ResetToolStripMenuItem.Enabled = True
        tmrVDM.Enabled = False
        ProgressBar1.Visibility = BarItemVisibility.Never
        FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
        tmrSearch.Stop()
        BindViewErrors()

        ApplySummaryDataTypeImages(GlobalVars.dtSummaryFiltered)

        ' Total Hits counts the unfiltered binding table, and Speed Filter Hits counts the
        ' filtered one.
        tssRowCount.Caption = "Total Hits: " & GlobalVars.AppConnections.BindingTable.Rows.Count & " | Speed Filter Hits: " & GlobalVars.AppConnections.BindingTableFiltered.Rows.Count

        'Adds a * to Summay Tab Title if Summary Fields are Selected
        Try
            ' The caption gets an asterisk when the summary has any rows. If the table is Nothing,
            ' the exception is swallowed and the caption stays as it was.
            If GlobalVars.dtSummaryFiltered.Rows.Count > 0 Then
                nbiSummary.Caption = "Summary *"
            Else
                nbiSummary.Caption = "Summary"
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region


#Region "Layout Methods"

    ''' <summary>
    ''' Saves the detail grid layouts into the current view. The view named GridView1 goes to
    ''' DVGDetails and is rewound, so a later load reads from the start. Each other view is stored
    ''' in the first AlternateDetails entry with the same name, and a view without such an entry is
    ''' not saved. With no views in the collection, the main view is saved instead.
    ''' </summary>
    Private Sub SaveDetailsDvgStream()
        If dvgReportResults.ViewCollection.Count > 0 Then
            For i As Integer = 0 To dvgReportResults.ViewCollection.Count - 1
                If dvgReportResults.ViewCollection(i).Name = "GridView1" Then
                    GlobalVars.RunInfo.View.DVGDetails = New System.IO.MemoryStream
                    dvgReportResults.ViewCollection(i).SaveLayoutToStream(GlobalVars.RunInfo.View.DVGDetails, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                    GlobalVars.RunInfo.View.DVGDetails.Position = 0
                Else
                    Dim CRV As ViewInfo = GlobalVars.RunInfo.ReturnView
                    For j As Integer = 0 To CRV.AlternateDetails.Count - 1
                        If CRV.AlternateDetails(j).Name = dvgReportResults.ViewCollection(i).Name Then
                            CRV.AlternateDetails(j).MemStream = New System.IO.MemoryStream
                            dvgReportResults.ViewCollection(i).SaveLayoutToStream(CRV.AlternateDetails(j).MemStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                            Exit For
                        End If
                    Next
                End If
            Next
        Else
            GlobalVars.RunInfo.View.DVGDetails = New System.IO.MemoryStream
            dvgReportResults.MainView.SaveLayoutToStream(GlobalVars.RunInfo.View.DVGDetails, OptionsLayoutBase.FullLayout)
            GlobalVars.RunInfo.View.DVGDetails.Position = 0
        End If
    End Sub

    ''' <summary>
    ''' Same scheme as the detail grid, applied to the summary grid: GridView2 goes to DVGSummary,
    ''' and other views go to matching AlternateSummary entries.
    ''' </summary>
    Private Sub SaveSummaryDvgStream()
        If dvgSummary.ViewCollection.Count > 0 Then
            For i As Integer = 0 To dvgSummary.ViewCollection.Count - 1
                If dvgSummary.ViewCollection(i).Name = "GridView2" Then
                    GlobalVars.RunInfo.View.DVGSummary = New System.IO.MemoryStream
                    dvgSummary.ViewCollection(i).SaveLayoutToStream(GlobalVars.RunInfo.View.DVGSummary, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                    GlobalVars.RunInfo.View.DVGSummary.Position = 0
                Else
                    Dim CRV As ViewInfo = GlobalVars.RunInfo.ReturnView
                    For j As Integer = 0 To CRV.AlternateSummary.Count - 1
                        If CRV.AlternateSummary(j).Name = dvgSummary.ViewCollection(i).Name Then
                            CRV.AlternateSummary(j).MemStream = New System.IO.MemoryStream
                            dvgSummary.ViewCollection(i).SaveLayoutToStream(CRV.AlternateSummary(j).MemStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                            Exit For
                        End If
                    Next
                End If
            Next
        Else
            GlobalVars.RunInfo.View.DVGSummary = New System.IO.MemoryStream
            dvgSummary.MainView.SaveLayoutToStream(GlobalVars.RunInfo.View.DVGSummary, OptionsLayoutBase.FullLayout)
            GlobalVars.RunInfo.View.DVGSummary.Position = 0
        End If
    End Sub

    ''' <summary>
    ''' Replaces the pivot layout stream with a fresh full layout, rewound for reading.
    ''' </summary>
    Private Sub SavePivotStream()
        GlobalVars.RunInfo.View.PivotInfo = New System.IO.MemoryStream
        pvtDetails.SaveLayoutToStream(GlobalVars.RunInfo.View.PivotInfo, OptionsLayoutBase.FullLayout)
        GlobalVars.RunInfo.View.PivotInfo.Position = 0
    End Sub

    ''' <summary>
    ''' Errors are swallowed, so a failed save can leave ChartInfo as an empty or partly written
    ''' stream.
    ''' </summary>
    Private Sub SaveChartStream()
        Try
            GlobalVars.RunInfo.View.ChartInfo = New System.IO.MemoryStream
            ChartControl1.SaveToStream(GlobalVars.RunInfo.View.ChartInfo)
            GlobalVars.RunInfo.View.ChartInfo.Position = 0
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Builder Methods"

    Private Sub ShowHaving()
        txtHaving.Visible = True
    End Sub

    Private Sub HideHaving()
        txtHaving.Visible = False
    End Sub

    ''' <summary>
    ''' Accepts only string data, as a move; for any other data the effect is left unchanged.
    ''' </summary>
    Private Sub LstGroupBy_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.StringFormat) = True Then
            e.Effect = DragDropEffects.Move
        End If
    End Sub

#End Region

#Region "Advanced Filtering Options"
    ''' <summary>
    ''' The three payer items act as one choice. Checking any of them clears the other two and
    ''' writes its value to ManageMedOption; unchecking an item changes nothing.
    ''' </summary>
    Private Sub SelfpayToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelfpayToolStripMenuItem.ItemClick
        If SelfpayToolStripMenuItem.Checked = True Then
            InsuranceToolStripMenuItem.Checked = False
            BothToolStripMenuItem.Checked = False
            GlobalVars.RunInfo.ReturnView.ManageMedOption = "Selfpay"
        End If
    End Sub
    Private Sub InsuranceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InsuranceToolStripMenuItem.ItemClick
        If InsuranceToolStripMenuItem.Checked = True Then
            SelfpayToolStripMenuItem.Checked = False
            BothToolStripMenuItem.Checked = False
            GlobalVars.RunInfo.ReturnView.ManageMedOption = "Insurance"
        End If
    End Sub
    Private Sub BothToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BothToolStripMenuItem.ItemClick
        If BothToolStripMenuItem.Checked = True Then
            SelfpayToolStripMenuItem.Checked = False
            InsuranceToolStripMenuItem.Checked = False
            GlobalVars.RunInfo.ReturnView.ManageMedOption = "Both"
        End If
    End Sub
    ''' <summary>
    ''' Implied AND and advanced filtering are opposites. Checking the item turns advanced filtering
    ''' off on the view and on its checkbox. Unchecking it runs AdvancedFiltering first, then clears
    ''' the setting and ticks the checkbox. In both cases the setting is written to the options
    ''' file.
    ''' </summary>
    Private Sub ImpliedANDToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImpliedANDToolStripMenuItem.ItemClick
        If ImpliedANDToolStripMenuItem.Checked Then
            GlobalVars.VDMSettings.ImpliedandOption = True
            GlobalVars.RunInfo.View.AdvancedFilteringOption = False
            chkAdvFiltering.Checked = False
        Else
            AdvancedFiltering()
            GlobalVars.VDMSettings.ImpliedandOption = False
            chkAdvFiltering.Checked = True
        End If
        UpdateOptionsFile.WriteOptions()
    End Sub
#End Region

    ''' <summary>
    ''' CloseVDM is cleared before the registration form is shown.
    ''' </summary>
    Private Sub RegisterVDMToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RegisterVDMToolStripMenuItem.ItemClick
        GlobalVars.CloseVDM = False
        ShowRegisterVDMForm()
    End Sub

End Class
