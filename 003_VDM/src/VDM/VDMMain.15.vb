' ResetForm returns the main definition form to a blank starting state: it clears or defaults its
' controls, replaces the shared global lists, tables and search state with empty instances, and
' rebuilds the result grid views. A first group of resets runs outside the Try; any exception
' there reaches the caller. The rest runs inside the Try, which begins by reloading view
' definitions for the selected connection. It then reads CSG, CSS, ManageMedOption and
' EmbeddedCommandTables from g_CurrentViewDefinition, after that load, to set matching controls.
' Under Option Compare Text, every string comparison in this file ignores case.
Option Compare Text

Imports System.Data.SqlClient


Imports System.ComponentModel
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Utils
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native

Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraPivotGrid

Imports DevExpress.Spreadsheet

Imports Oracle.ManagedDataAccess.Client

Namespace VDM
Partial Public Class VDMMain
    Inherits RibbonForm

    ''' <summary>
    ''' Resets the main viewdefinition form to the starting state
    ''' </summary>
    ''' 
    Sub ResetForm()
        TxtUseNLQ.Visibility = BarItemVisibility.Never
        ChkUseNLQQuery.Checked = False
        ChkTransposeDetail.Checked = False
        ChkTransposeSummary.Checked = False
        ' These two helpers run before the Try block, so an exception thrown by either one is not
        ' logged below and leaves the reset unfinished for the caller.
        ResetNumberOfParameterPages()
        ResetCubeTL()
        LblMDSView.Visibility = BarItemVisibility.Never
        g_currentAdvQuerySchema = ""
        RbnPageVisualize.Visible = False
        VisualizeCategory.Visible = False
        g_searchString = ""
        g_whereClause = ""
        ResetParameterMenu()
        GridViewErrors.DataSource = Nothing
        ' A new empty table replaces the summary binding table instead of clearing the old one, so
        ' any code still holding the previous instance keeps its rows.
        SummaryBindingTable = New DataTable
        chkINORDER.Checked = False
        ChkUseTableAlias.Checked = True
        ChkNativeSQL.Checked = False
        GridControlDeepSeeDrillDown.Visible = False
        ' A splitter position larger than the container pushes the drill-down pane out of view,
        ' matching the hidden grid above. For example, a container height of 400 gives a position
        ' of 500.
        SplitContainerDrillDown.SplitterPosition = SplitContainerDrillDown.Height + 100
        TxtNullValueText.Text = ""
        PrefFileName = ""

        RichEditNQL.Text = ""
        RichEditNQLResult.Text = ""

        ' data warehouse edit box should turn off when a new definition is being opened
        ChkDataWarehouseAppendDetails.Checked = False
        ChkDatawarehouseAppendSummary.Checked = False
        ChkDataWarehouseDetails.Checked = False
        ChkDatawarehouseSummary.Checked = False
        EditItemDataWarehouseDetailsConnection.EditValue = ""
        EditItemDatawarehouseDetailsTable.EditValue = ""
        EditItemDatawarehouseSummaryConnection.EditValue = ""
        EditItemDatawarehouseSummaryTable.EditValue = ""
        ' Each combo is cleared before g_connections is added again, so repeated resets do not
        ' stack duplicate connection entries.
        CmbDatawarehouseDetailsConnection.Items.Clear()
        CmbDatawarehouseSummaryConnection.Items.Clear()
        CmbDatawarehouseDetailsConnection.Items.AddRange(g_connections)
        CmbDatawarehouseSummaryConnection.Items.AddRange(g_connections)


        ' While g_MainForm.SearchInProgress is true, auto-refresh and slideshow settings are left
        ' as they are. Otherwise they are switched off, and the refresh and slideshow intervals
        ' return to "1" and "15".
        If g_MainForm.SearchInProgress Then
        Else
            ChkAutoRefreshVisualize.Checked = False
            ' make the slideshow turn off when open a new application 
            ChkEnableSlideShow.Checked = False
            ChkRestoreBetweenSlides.Checked = False
            BarItemRefreshInterval.EditValue = "1"
            BarItemSlideshowInterval.EditValue = "15"
        End If

        Try
            ' View is replaced first in the Try. If any later step fails, the error log below
            ' reads ViewName from this new ViewInfo, not from the definition that was open before.
            g_ImportWizardStorageInfo.View = New ViewInfo
            g_ImportWizardStorageInfo.MultiQuery = False
            g_ImportWizardStorageInfo.MultiQueryDS = New DataSet
            g_ImportWizardStorageInfo.DetailCount = 0
            g_ImportWizardStorageInfo.SummaryCount = 0
            ' Definitions are loaded from the connection object returned for the currently
            ' selected connection. The checks on g_CurrentViewDefinition that follow run only
            ' after this call returns.
            LoadViewDefinitions(g_MainForm.ReturnConnection(g_MainForm.SelectedConnection), False)



            ' The check box and the status caption are always set together, so the caption always
            ' names the grouping mode shown by chkClientSideGrouping.
            If g_CurrentViewDefinition.CSG Then
                chkClientSideGrouping.Checked = True
                tssClientSideGrouping.Caption = "Multiple Connection Client-side Grouped"
            Else
                chkClientSideGrouping.Checked = False
                tssClientSideGrouping.Caption = "Multiple Connection Server-side Grouped"
            End If

            ' set replace nulls in numeric fields to true by default.

            chkReplaceNumericNulls.Checked = True
            ' Sorting follows the same paired pattern as grouping: CSS decides both the check box
            ' and its status caption.
            If g_CurrentViewDefinition.CSS Then
                chkClientSideSorting.Checked = True
                tssClientSideSorting.Caption = "Multiple Connection Client-side Sorted"
            Else
                chkClientSideSorting.Checked = False
                tssClientSideSorting.Caption = "Multiple Connection Server-side Sorted"
            End If

            ' Text comparison lets "self-pay" or "BOTH" match regardless of case. A value matching
            ' none of the three cases, such as an empty one, leaves all three menu items in their
            ' previous checked state.
            Select Case g_CurrentViewDefinition.ManageMedOption
                Case "Self-Pay"
                    SelfpayToolStripMenuItem.Checked = True
                    InsuranceToolStripMenuItem.Checked = False
                    BothToolStripMenuItem.Checked = False
                Case "Insurance"
                    SelfpayToolStripMenuItem.Checked = False
                    InsuranceToolStripMenuItem.Checked = True
                    BothToolStripMenuItem.Checked = False
                Case "Both"
                    SelfpayToolStripMenuItem.Checked = False
                    InsuranceToolStripMenuItem.Checked = False
                    BothToolStripMenuItem.Checked = True
            End Select

            g_DefaultDetailSchemaName = ""

            ' The saved cube list is replaced before the four lists below are refilled. The lists
            ' are rebuilt by the filter, group, sort and summary helpers, each called with True.
            g_listSavedInCubeTL = New List(Of K_CubeTLItem)

            ResetTLFilter(True)
            ResetTLGroup(True)
            FillTLSort(True)
            FillTLSummary(True)

            g_bIsVariableAnnualized = False
            ' some adv filter items
            lstVariableFilters.Items.Clear()
            ViewParameterListbox.Items.Clear()
            ' A fresh variable filter object and an empty old-name marker start the advanced
            ' filter editing with no prior variable.
            g_VariableFilter = New VDMVariableFilter
            g_sOldVariableName = ""

            ParameterGrid.SelectedObject = Nothing
            PropertyGridVariableFilters.SelectedObject = Nothing
            PropertyGridTable.SelectedObject = Nothing
            ' Property grids are cleared first, then new empty table and table-link objects are
            ' assigned, so the editors start without a selected table or link.
            g_PropertyGridTable = New VDMTable
            g_sOldTable = ""

            g_SelectedTL = New VDMTableLink

            g_PropertyGridTableLink = New VDMTable

            g_toInpatient = False


            chkExpandableExcelGroups.Checked = False
            chkUseAdvancedQuery.Checked = False
            g_PopupTextStatOn = False

            g_CurrentAdvancedSearch = New AdvancedSearchStatement

            txtDataSetFilter.Text = ""
            g_bHasVoV = False
            chkDefaultDetails.Checked = True

            FillConnectionListBox()

            FillTableTreeView()

            'code added to show the window on execution
            If g_MainForm.DeepSeeEngaged = True Then
                BtnSendToPivotTab.Visible = True
                TxtNullValueText.Visible = True
                LblNullValueText.Visible = True
            End If


            g_bCrossConnectFields = False
            g_ShowCurrentFieldList = ""
            ' Focus and scroll both go to the first visible node of the advanced query field tree,
            ' which is hidden later in this method.
            tvAdvQueryFields.FocusedNode = tvAdvQueryFields.GetNodeByVisibleIndex(0)
            tvAdvQueryFields.TopVisibleNodeIndex = 0


            ' Only one navigation item is made bold, and both branches use the font of
            ' nbiTablesAndFields as the base. The other item is set back to regular.
            If g_bIsSimpleSearch Then
                lblSelectedPage.Text = "Advanced Search Options"
                nbiDetails.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)
                nbiTablesAndFields.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Regular)
            Else
                lblSelectedPage.Text = "Pick Fields from the list below"
                nbiDetails.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Regular)
                nbiTablesAndFields.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)
            End If

            nbiDetails.Caption = "Advanced Search Options"
            nbiSummary.Caption = "Summary Fields"
            nbiPivot.Caption = "Pivot Table"
            nbiCharting.Caption = "Charts"
            NavBarItemFinishedReporting.Text = "Finished Reporting"
            nbiFinishedReportingDesigner.Caption = "Open Finished Reporting Requirements Designer"
            nbiFinishedReportingViewer.Caption = "Open Saved Finished Reporting Viewer"
            NavBarItemVisualize.Text = "Visualize"
            nbiVisualizeDesigner.Caption = "Open Visualize Designer"
            nbiVisualizeViewer.Caption = "Open Saved Visualize Viewer"
            nbiNotes.Caption = "Notes"
            NavPageAdvQuery.Caption = "Advanced Queries"
            nbiTotals.Caption = "Totals/Sort/Groups"

            g_bAutoFilterRowShowing = True

            g_bAutoFilterSummaryRowShowing = True
            FillCubeTableListBox()

            ' g_bMemoryLeakSave is False only while chkEmbedExpressions changes. Code that reads
            ' this flag during that change sees False, and the flag is set back to True right
            ' after.
            g_bMemoryLeakSave = False
            chkEmbedExpressions.Checked = True
            g_bMemoryLeakSave = True

            tcCharting.SelectedTabPage = tabChart1

            iSaveWithData.Enabled = False

            ' The run type is marked as a new application search, so the next run is treated as a
            ' new search.
            g_iRunType = frmViewDefinitions.iType.NewAppSearch

            g_bOpenFromCubePivot = False
            g_lstAgingFilters = New List(Of VDMParamaterStorageClass)
            g_lstTableLinks = New List(Of K_TableLinkItem)
            g_oTableLevelFilterBook.Clear()
            g_oTLChildren.Clear()
            g_oTLActTableLinks.Clear()
            g_oTLTableLinks.Clear()
            g_oTLLinkedFields.Clear()
            g_arrSelectedFields = New ArrayList
            g_arrQFields = New ArrayList

            chkSelectDistinct.Checked = False

            g_bIsPrimarySearch = True

            cmbGraphValueType.Text = Nothing
            cmbChartType.Text = Nothing
            cmbChartOption1.Text = Nothing
            cmbChartOption2.Text = Nothing
            cmbChartOption1.Properties.Items.Clear()
            cmbChartOption2.Properties.Items.Clear()
            chkSortByY.Checked = False
            txtChartTitle.Text = ""
            chkShowAvg.Checked = False
            chkShowAvg.Enabled = True
            chkShowTrend.Checked = False
            chkShowTrend.Enabled = True
            chkSmartLabels.Checked = False
            chkSmartLabels.Enabled = True
            chk3D.Checked = False
            chk3D.Enabled = True
            chkChart1ShowLegend.Checked = False
            chkChart1ShowLegend.Enabled = True
            chkChart1DateTime.Checked = False
            chkAnimate.Enabled = True
            chkAnimate.Checked = False
            tmrAnimation.Enabled = False

            grpChart2Options.Enabled = True

            cmbGraphValueType2.Text = Nothing
            cmbChartType2.Text = Nothing
            cmbChartOption1_2.Text = Nothing
            cmbChartOption2_2.Text = Nothing
            cmbChartOption1_2.Properties.Items.Clear()
            cmbChartOption2_2.Properties.Items.Clear()
            chkSortByY2.Checked = False
            txtChartTitle2.Text = ""
            chkShowAvg2.Checked = False
            chkShowAvg2.Enabled = True
            chkShowTrend2.Checked = False
            chkShowTrend2.Enabled = True
            chkSmartLabels2.Checked = False
            chkSmartLabels2.Enabled = True
            chk3D2.Checked = False
            chk3D2.Enabled = True
            chkChart2ShowLegend.Checked = False
            chkChart2ShowLegend.Enabled = True
            chkChart2DateTime.Checked = False
            chkAnimate2.Enabled = True
            chkAnimate2.Checked = False
            chkChart1BollingerBands.Checked = False
            chkChart1BollingerBands.Enabled = True
            chkChart2BollingerBands.Checked = False
            chkChart2BollingerBands.Enabled = True

            txtChart1ML1.Text = ""
            txtChart1ML2.Text = ""
            txtChart1ML3.Text = ""
            txtChart1ML4.Text = ""
            txtChart1ML5.Text = ""
            txtChart2ML1.Text = ""
            txtChart2ML2.Text = ""
            txtChart2ML3.Text = ""
            txtChart2ML4.Text = ""
            txtChart2ML5.Text = ""

            txtExportTitle.Text = ""
            txtExportSubTitle1.Text = ""
            txtExportSubTitle2.Text = ""
            txtExportImage.Text = ""
            txtExportTitleLocation.Text = ""
            txtExportFirstRow.Text = ""
            ' Integers are assigned to Text properties and converted by Visual Basic, so these
            ' boxes show "1", "1", "160" and "160".
            txtExportImageXAxis.Text = 1
            txtExportImageYAxis.Text = 1
            txtExportImageHeight.Text = 160
            txtExportImageWidth.Text = 160
            chkAlternateRowColor.Checked = False

            ' A fresh LastSaveInfo replaces the previous save information for the new definition.
            g_lastSaveInfo = New LastSaveInfo
            SearchType = ""

            SummaryOnlyViewToolStripMenuItem.Checked = False
            g_bFromApplyButton = True

            txtSQLAdvancedDetails.Text = ""

            ' The five rich edit controls are reinitialized in turn: main, filter, expression
            ' filter, NLQ and NLQ result.
            InitializeRichedit()
            InitializeRicheditFilter()
            InitializeRicheditExpressionFilter()
            InitializeRicheditNLQ()
            InitializeRicheditNLQResult()

            AdvancedSearchString = ""

            TxtNotes.Text = ""

            txtFilterStatement.Text = ""

            ' Both the form's timerElapsed and the global g_timerElapsed are set to 30, so the two
            ' values agree after a reset.
            timerElapsed = 30
            g_timerElapsed = 30

            ' Search, SQL view, open and recent-files commands are re-enabled, and the abort
            ' button is made visible, whatever state a previous search left them in.
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            btnAbortSearch.Visibility = BarItemVisibility.Always

            g_bReadyForSearch = False

            lstReportFields.Items.Clear()

            g_bFullGridColumnClear = True

            g_bDWReady = False
            g_bDWSummaryAppend = False

            tvAdvQueryFields.Visible = False
            g_arrAdvFilterFields = New ArrayList
            chkAdvFiltering.Checked = False

            ' The four table-link panels are enabled only when the form is in neither
            ' simple-search nor advanced-query mode. In either mode their enabled state is left
            ' unchanged.
            If Not g_bIsSimpleSearch And Not g_bIsAdvancedQueryMode Then
                TLFilter.Enabled = True
                TLSorting.Enabled = True
                TLGrouping.Enabled = True
                TLSummary.Enabled = True
            End If

            ' The pivot grid is unbound and its fields removed, so no fields from the previous
            ' definition remain.
            pvtDetails.DataSource = Nothing
            pvtDetails.Fields.Clear()

            dvgReportResults.ViewCollection.Clear()

            ' A new view from CreateNewView becomes GridView1 and the main view of
            ' dvgReportResults. Its filter, grouping, sorting and group summaries are then
            ' cleared.
            GridView1 = CreateNewView()
            GridView1.Name = "GridView1"


            'add grid to the grid container
            dvgReportResults.MainView = GridView1

            DvgReportResultsColumnView = dvgReportResults.MainView


            GridView1.ClearColumnsFilter()
            GridView1.ClearGrouping()
            GridView1.ClearSorting()
            GridView1.GroupSummary.Clear()


            dvgSummary.ViewCollection.Clear()

            ' The summary grid gets the same treatment: a new GridView2 becomes its main view,
            ' with filter, grouping, sorting and group summaries cleared.
            GridView2 = CreateNewView()
            GridView2.Name = "GridView2"
            dvgSummary.MainView = GridView2
            GridView2.ClearColumnsFilter()
            GridView2.ClearGrouping()
            GridView2.ClearSorting()
            GridView2.GroupSummary.Clear()


            ' The Nothing checks guard only the case where MainView returns no ColumnView. Columns
            ' and the active filter are cleared before the grid is unbound and its view collection
            ' emptied.
            If DvgReportResultsColumnView Is Nothing Then
                ' do nothing
            Else
                DvgReportResultsColumnView.Columns.Clear()
                DvgReportResultsColumnView.ActiveFilter.Clear()
            End If
            'added 
            dvgReportResults.DataSource = Nothing
            dvgReportResults.ViewCollection.Clear()
            DvgReportResultsColumnView = Nothing

            ' The summary view is read back from dvgSummary.MainView, its columns are cleared, and
            ' then the grid is unbound and the form's reference dropped.
            DvgSummaryView = dvgSummary.MainView

            If DvgSummaryView Is Nothing Then
                ' do nothing
            Else
                DvgSummaryView.Columns.Clear()
            End If
            'added 
            dvgSummary.DataSource = Nothing
            dvgSummary.ViewCollection.Clear()

            DvgSummaryView = Nothing

            ' The summary-detail grid gets no new view. Only its current main view's columns are
            ' cleared, and the grid is unbound.
            Dim rDvgSumDetailView As ColumnView = dvgSumDetail.MainView

            If rDvgSumDetailView Is Nothing Then
                ' do nothing
            Else
                rDvgSumDetailView.Columns.Clear()
            End If
            'added
            dvgSumDetail.DataSource = Nothing
            dvgSumDetail.ViewCollection.Clear()

            g_iActiveFileFormatNumber = 25
            g_AdvSearchFilter = Nothing

            'clears selected fields for quantum and hashing encryption.
            g_QuantumFields.Clear()

            'set summary text to blank after a reset to clear off old value in the tab text.
            txtSummaryStatisticText = ""

            g_sNameScreen = ""

            tssRowCount.Caption = ""
            tssSummary.Caption = ""
            ' A new TimeSpan is a zero duration, so the row-count timing starts from nothing.
            g_RowCountStart = New TimeSpan

            ' Clear grouping and having.
            g_sGroupByClause = ""
            g_sHavingClause = ""

            txtHaving.Text = ""

            ResetToolStripMenuItem.Enabled = True

            Text = GetFormText("")

            g_sUUID = ""
            ProgressBar1.EditValue = 0
            ProgressBar1.Visibility = BarItemVisibility.Never
            ' Both timers are stopped and the progress bar is zeroed and hidden, so no tick from a
            ' previous search updates the reset form.
            tmrVDM.Enabled = False
            tmrSearch.Stop()


            g_ImportWizardStorageInfo.View.DateGroupingIndex = DateGroupingOptions.gMonth
            GroupByMonthToolStripMenuItem.Checked = False
            GroupByQuarterToolStripMenuItem.Checked = False
            GroupByYearToolStripMenuItem.Checked = False

            ' The menu item and the definition's ImpliedandOption are both set to True, so the
            ' implied-AND choice shown matches the stored option.
            ImpliedANDToolStripMenuItem.Checked = True
            g_CurrentViewDefinition.ImpliedandOption = True

            chtVDM1.Series.Clear()


            g_sChartFilter = ""

            g_QuantumFields.Clear()

            g_HavingCriteria = Nothing

            ' amPage and lookupPage get new empty tables instead of being cleared in place.
            amPage = New DataTable

            lookupPage = New DataTable

            'Clears out the storage variable so that icon shows as not bolded up. 
            DuplicateStorage.FormDvgDuplicateStorage = New DataTable

            ChkRedactQuery.Checked = False

            Dim i As Integer

            REM prevents the user from going to their past search. That process
            REM will automate that to them
            g_intSearchNumber = 0

            'remove previous linking panels
            For i = 0 To 5
                For Each ctl As Control In PanelLinking.Controls
                    If TypeOf ctl Is PanelControl And ctl.Name <> "NewLinkTable" Then
                        PanelLinking.Controls.Remove(ctl)
                        ctl.Dispose()
                    End If
                Next
            Next

            ' The main form's result table and its filtered and transposed binding tables are all
            ' replaced with empty DataTable instances.
            g_MainForm.UpdateResults(New DataTable)

            g_CubeTLBindingTable = New DataTable

            g_MainForm.BindingTableFiltered = New DataTable

            BindingSourceReportResults = New DataTable

            g_MainForm.BindingTableFilteredTransposed = New DataTable
            g_MainForm.BindingTableSummaryTransposed = New DataTable

            'clear datatable so that we can push back into architect after the user 
            'makes the table descriptive.
            While g_DatasetStorage.Tables.Count > 0
                Dim dt As DataTable = g_DatasetStorage.Tables.Item(0)
                If g_DatasetStorage.Tables.CanRemove(dt) Then
                    g_DatasetStorage.Tables.Remove(dt)
                Else
                    Exit While
                End If
            End While

            g_DatasetStorage.Reset()

            'clear dataset so we can get a new, fresh copy
            While g_DeepSeeDataSet.Tables.Count > 0
                Dim dt As DataTable = g_DeepSeeDataSet.Tables.Item(0)
                If g_DeepSeeDataSet.Tables.CanRemove(dt) Then
                    g_DeepSeeDataSet.Tables.Remove(dt)
                Else
                    Exit While
                End If
            End While
            g_DeepSeeDataSet.Reset()
            ' Only when the current import is not a VoV are parameter pages set back to 1, view
            ' parameters cleared, the VoV group level zeroed and the temporary report dataset
            ' emptied. For a VoV these are kept.
            If g_ImportWizardStorageInfo.IsVoV = False Then
                txtNumberOfParameterPages.Text = 1
                g_ImportWizardStorageInfo.View.Parameters.Clear()
                g_bIsPrimarySearch = True
                g_ImportWizardStorageInfo.VoV.VoVGroupLevel = 0
                While g_TempreportDataSet.Tables.Count > 0
                    Dim dtTemp As DataTable = g_TempreportDataSet.Tables.Item(0)
                    If g_TempreportDataSet.Tables.CanRemove(dtTemp) Then
                        g_TempreportDataSet.Tables.Remove(dtTemp)
                    End If
                End While
                g_TempreportDataSet.Reset()
            End If

            ' Default date fields are cleared for every reset, whether or not the import is a VoV.
            g_DefaultDateFields.Clear()

            'added back as it removes modifications through the desktop because of it's quickaccess toolbar
            QuickAccessGridControl.DataSource = Nothing
            QuickAccessGridControl.DataMember = Nothing

            'closed out this memory leak. What is happening was datasources were being bound and not being unbound 
            'when closing this necessitating them being manually dropped whenever a connection or definition was opened/refreshed.
            'By unbinding these DS, it will prevent this leak.
            dvgReportResults.DataSource = Nothing
            dvgReportResults.DataMember = Nothing
            dvgSummary.DataSource = Nothing
            dvgSummary.DataMember = Nothing

            'added this as the above seems to not unbind until the first search
            System.GC.Collect()


            ' The embedded command tables check box mirrors the option stored on the current view
            ' definition.
            ChkEmbeddedCTs.Checked = g_CurrentViewDefinition.EmbeddedCommandTables

            ' DataSet.Clear removes the rows from every table but keeps the tables and their
            ' schema. It runs only when the dataset exists.
            If g_AdvQueryDS IsNot Nothing Then
                '14513
                g_AdvQueryDS.Clear()
            End If

        Catch ex As Exception

            ' On failure the message is prefixed with "Form Reset failed." and logged with the
            ' session ID, the current view name and the selected connection. Steps after the
            ' failing line are skipped, so the form may be only partly reset.
            LogError(g_sSessionUUID, g_ImportWizardStorageInfo.View.ViewName, "Form Reset failed.  " & ex.Message, False, "", "f0f15e7d62bbdfb13e35ba8d789437ad", 12894, g_MainForm.ReturnConnection(g_MainForm.SelectedConnection))

        End Try

    End Sub

End Class
End Namespace
