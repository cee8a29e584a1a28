' Returns the main report-building form to an empty state, and handles a small drag-and-drop
' filtering path and the removal of report fields. ResetForm works in two stages: first, a guarded
' block resets checkboxes, chart and export options, navigation captions, RunInfo and shared
' collections; then an unguarded stage rebuilds the result grids, empties shared DataSets and
' DataTables and forces a garbage collection. Dropping onto the filter list opens
' lstFilterMenuStrip only when SelectedColumnName is set. Each operator routine passes one fixed
' comparison operator to AddDragDropFilter, which rewrites SelectedColumnName to the matching
' qualified entry in lstReportFields. RemoveReportField drops the selected field from the view
' definition and from the list, then refreshes the builder chat. Option Compare Text makes the =
' and <> string tests and Select Case below case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Text
Imports System.Threading.Timer
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DevExpress.Charts.Native
Imports DevExpress.Chart
Imports DevExpress.DashboardCommon.Viewer
Imports DevExpress.Data.PivotGrid
Imports DevExpress.Export
Imports DevExpress.Export.Xl
Imports DevExpress.Office.Utils
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.Utils.Zoom
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.BarButtonGroup
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPrinting.BarCode
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports VDMProximalDriver
Imports Point = System.Drawing.Point
Imports Region = System.Drawing.Region
Imports VB = Microsoft.VisualBasic


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "DeepSeek Code"

    ''' <summary>
    ''' Clears every piece of per-view state so a new or different view can be loaded. Steps up to
    ''' the Catch are guarded: an exception there is logged with code 12894 and skips the rest of
    ''' that block. The grid, DataSet and binding cleanup after End Try still runs.
    ''' </summary>
    Public Sub ResetForm()

        Me.ChkTransposeDetail.Checked = False
        Me.ChkTransposeSummary.Checked = False
        ' Badges, the cube tree and the error nav item are reset by their own routines before the
        ' fields they depend on are cleared.
        ResetBadges()
        ResetCubeTL()
        LblMDSView.Visibility = BarItemVisibility.Never
        LoadedView = ""
        RbnPageVisualize.Visible = False
        VisualizeCategory.Visible = False
        OpenViewCrystalLinking = ""
        CrystalFile = ""
        ResetViewErrorsNBI()
        Me.GridViewErrors.DataSource = Nothing
        SummaryBindingTable = New DataTable
        Me.chkINORDER.Checked = False
        Me.ChkUseTableAlias.Checked = True
        ' The auto-detect checkbox is tested for Nothing before use, unlike the other controls
        ' here; the option visibility is then recomputed from the new state.
        If ChkAutoDetectAceDataTypes IsNot Nothing Then ChkAutoDetectAceDataTypes.Checked = False
        UpdateAceDataTypeOptionVisibility()
        Me.ChkNativeSQL.Checked = False
        Me.GridControlDeepSeeDrillDown.Visible = False
        ' Pushing the splitter 100 pixels past the container's height hides the drill-down pane;
        ' with a height of 400 the position becomes 500.
        Me.SplitContainerDrillDown.SplitterPosition = (Me.SplitContainerDrillDown.Height + 100)
        Me.TxtNullValueText.Text = ""
        ClientSideSortStatement = ""
        ChkDataWarehouseAppendDetails.Checked = False
        ChkDatawarehouseAppendSummary.Checked = False
        ChkDataWarehouseDetails.Checked = False
        ChkDatawarehouseSummary.Checked = False
        EditItemDataWarehouseDetailsConnection.EditValue = ""
        EditItemDatawarehouseDetailsTable.EditValue = ""
        EditItemDatawarehouseSummaryConnection.EditValue = ""
        EditItemDatawarehouseSummaryTable.EditValue = ""
        CmbDatawarehouseDetailsConnection.Items.Clear()
        CmbDatawarehouseSummaryConnection.Items.Clear()
        ' Both data warehouse connection combos are emptied first, so refilling them from
        ' AvailableSQLConnections does not duplicate entries on repeated resets.
        CmbDatawarehouseDetailsConnection.Items.AddRange(AvailableSQLConnections)
        CmbDatawarehouseSummaryConnection.Items.AddRange(AvailableSQLConnections)

        ' Auto-refresh and slideshow choices survive a reset made while a search is running;
        ' otherwise they return to off with intervals of 5 and 30.
        If Not AppConnections.SearchInProgress Then
            ChkAutoRefreshVisualize.Checked = False
            ChkEnableSlideShow.Checked = False
            ChkRestoreBetweenSlides.Checked = False
            BarItemRefreshInterval.EditValue = "5"
            BarItemSlideshowInterval.EditValue = "30"
        End If
        Try


            ' RunInfo gets a fresh ViewInfo and DataSet here, so later steps that touch
            ' RunInfo.View, such as the data warehouse append flags, write to the new view.
            RunInfo.View = New ViewInfo
            RunInfo.MultiQuery = False
            RunInfo.MultiQueryDS = New DataSet
            RunInfo.DetailCount = 0
            RunInfo.SummaryCount = 0

            SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)

            ' Client-side grouping and sorting checkboxes and their status captions follow the
            ' saved settings rather than a fixed default.
            If VDMSettings.CSG Then
                chkClientSideGrouping.Checked = True
                tssClientSideGrouping.Caption = "CSG Enabled"
            Else
                chkClientSideGrouping.Checked = False
                tssClientSideGrouping.Caption = "CSG Disabled"
            End If

            chkReplaceNumericNulls.Checked = True

            If VDMSettings.CSS Then
                chkClientSideSorting.Checked = True
                tssClientSideSorting.Caption = "CSS Enabled"
            Else
                chkClientSideSorting.Checked = False
                tssClientSideSorting.Caption = "CSS Disabled"
            End If

            ' Any ManageMedOption other than these three values leaves all three menu items as
            ' they were; matching ignores case under Option Compare Text.
            Select Case VDMSettings.ManageMedOption
                Case "Selfpay"
                    Me.SelfpayToolStripMenuItem.Checked = True
                    Me.InsuranceToolStripMenuItem.Checked = False
                    Me.BothToolStripMenuItem.Checked = False
                Case "Insurance"
                    Me.SelfpayToolStripMenuItem.Checked = False
                    Me.InsuranceToolStripMenuItem.Checked = True
                    Me.BothToolStripMenuItem.Checked = False
                Case "Both"
                    Me.SelfpayToolStripMenuItem.Checked = False
                    Me.InsuranceToolStripMenuItem.Checked = False
                    Me.BothToolStripMenuItem.Checked = True
            End Select
            RunInfo.View.DataWarehouseDetailsAppend = False
            RunInfo.View.DataWarehouseSummaryAppend = False
            ExpressionFilterStatement = ""
            ViewDBFunctions = New List(Of DBF)
            ' The True argument is passed to each of the four filter, group, summary and sort tree
            ' reset routines.
            ResetTLFilter(True)
            ResetTLGroup(True)
            ResetTLSummary(True)
            ResetTLSort(True)
            VDMReportTablesCreated = False
            lstVariableFilters.Items.Clear()
            ViewParameterListbox.Items.Clear()

            SelectedVariableFilter = New VDMVariableFilter
            SelectedVariableFilterName = ""
            Me.ParameterGrid.SelectedObject = Nothing
            Me.PropertyGridVariableFilters.SelectedObject = Nothing
            Me.PropertyGridTable.SelectedObject = Nothing
            SelectedTable = New VDMTable
            SelectedTableAlias = ""
            RemovingLink = New VDMTableLink
            Removingtable = New VDMTable
            ExportPDF = False
            ExportExcel = False
            globaldate = Nothing
            globaltime = Nothing
            ViewSearched = False
            Me.chkExpandableExcelGroups.Checked = False
            Me.chkUseAdvancedQuery.Checked = False
            DataSearchedBindSummary = False
            GaugeProp = New GaugeProperty
            Me.txtDataSetFilter.Text = ""
            ServiceAccountOpenWithSetup = False
            Me.chkDefaultDetails.Checked = True
            ResetNavBarItems()
            HideButtons()
            ' These pivot and null-text controls are shown only when DeepSee is engaged; they are
            ' not hidden here otherwise.
            If AppConnections.DeepSeeEngaged Then
                Me.BtnSendToPivotTab.Visible = True
                Me.TxtNullValueText.Visible = True
                Me.LblNullValueText.Visible = True
            End If
            ViewSQLQuery = False
            LastSelectedAdvQueryField = ""
            tvAdvQueryFields.FocusedNode = tvAdvQueryFields.GetNodeByVisibleIndex(0)
            tvAdvQueryFields.TopVisibleNodeIndex = 0
            ' Chooses which nav item is shown in bold as the starting page: Details for view-only
            ' use, Tables and Fields otherwise. FontSizeDelta is zeroed before the bold font is
            ' built from the current font, then set again from heightscale.
            If ViewOnly Then
                lblSelectedPage.Text = NavBarItemDetails.Caption
                nbiDetails.Appearance.FontSizeDelta = 0
                nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)
                nbiDetails.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            Else
                lblSelectedPage.Text = TablesFieldsPageHeaderText
                nbiTablesAndFields.Appearance.FontSizeDelta = 0
                nbiTablesAndFields.Appearance.Font = New Font(nbiTablesAndFields.Appearance.Font, FontStyle.Bold)
                nbiTablesAndFields.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)
            End If
            ' Nav item captions are copied from their counterpart items and text constants, so
            ' both sets of items read the same after every reset.
            nbiDetails.Caption = NavBarItemDetails.Caption
            nbiSummary.Caption = NavBarItemSummary.Caption
            nbiPivot.Caption = NavBarItemPivot.Caption
            nbiCharting.Caption = NavBarItemCharting.Caption
            NavBarItemFinishedReporting.Text = NavBarItemFinishedReporting.Caption
            nbiFinishedReportingDesigner.Caption = FinishedReportsDesignerTabText
            nbiFinishedReportingViewer.Caption = FinishedReportsViewerTabText
            NavBarItemVisualize.Text = VisualizeGroupText
            nbiVisualizeDesigner.Caption = NavBarItemVisualize.Caption
            nbiVisualizeViewer.Caption = VisualizeViewerTabText
            nbiNotes.Caption = NavBarItemNotes.Caption
            NavPageAdvQuery.Caption = btnAdvancedQuery.Caption
            Me.nbiTotals.Caption = NavBarItemTotals.Caption
            RestoreGridLayout = True
            RestoreSummaryGridLayout = True
            ResetChart()
            ' LoadExpressions is False only around this assignment, so code that checks the flag
            ' while the checkbox changes sees False.
            LoadExpressions = False
            Me.chkEmbedExpressions.Checked = True
            LoadExpressions = True
            Me.tcCharting.SelectedTabPage = Me.tabChart1
            Me.iSaveWithData.Enabled = False
            VDMError = 0
            ReportListReorder = False
            VDMCSGroupedFieldsName = New List(Of VDMGroup)
            VDMCSSummaryFieldsName = New List(Of VDMSummary)
            VDMMasterDeskSearchString = New ArrayList
            VDMLargeListSearchStringArray = New ArrayList
            VDMLargeListSearchSummaryStringArray = New ArrayList
            VDMLargeListArray = New ArrayList
            VDMLargeListSummaryArray = New ArrayList
            ExpressionFields = New ArrayList
            ExpressionFilters = New ArrayList
            chkSelectDistinct.Checked = False



            ' Both charts are reset the same way: value type, chart type and option combos are
            ' emptied, and every display option is unchecked but left enabled.
            PopulateFormulaParameters = True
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
            chkChart1DateTime.Enabled = True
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
            chkChart2DateTime.Enabled = True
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
            ' Numeric defaults are converted to text: the export image is placed at 1,1 with a 160
            ' by 160 size.
            txtExportImageXAxis.Text = 1
            txtExportImageYAxis.Text = 1
            txtExportImageHeight.Text = 160
            txtExportImageWidth.Text = 160
            chkAlternateRowColor.Checked = False
            VDMMapProperty = New MapProperty
            SearchType = ""
            SummaryOnlyViewToolStripMenuItem.Checked = False
            ExecuteQuery = True
            Me.txtSQLAdvancedDetails.Text = ""
            ' The three rich edit areas for advanced details, the filter and the expression filter
            ' are reinitialized after their text-based state has been cleared.
            InitializeRichedit()
            InitializeRicheditFilter()
            InitializeRicheditExpressionFilter()
            AdvancedSearchString = Nothing
            TxtNotes.Text = ""
            txtFilterStatement.Text = ""
            AnimationRotation = 30
            AnimationInclination = 30
            ' Search, SQL view, open and recent items are re-enabled, since a previously opened
            ' view may have disabled them.
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True 'True when Document Settings is unchecked for ViewSQL code or ViewOnly is disabled
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            btnAbortSearch.Visibility = BarItemVisibility.Always
            HasExpressionFilter = False
            Me.lstReportFields.Items.Clear()
            SetTabToDetails = True 'used to determine if tab switched to details page from REToc when opening view through fresh menu. Need to revert back to Information page
            ViewChangesMade = False
            CrystalReportOpened = False
            Me.tvAdvQueryFields.Visible = False
            SummaryFormulasToBeRemoved = New ArrayList
            Me.chkAdvFiltering.Checked = False
            ExportViewFiltersApply = False 'used when a view is exported with Uniview Parameters or filters. When uploaded, either fresh or downloaded, when run will then apply passed filter/filters. Cleared once applied.
            ' The four tree panels are enabled only when the form is neither view-only nor showing
            ' an encrypted view; otherwise their enabled state is left as it was.
            If ViewOnly = False And EncryptedView = False Then
                TLFilter.Enabled = True
                TLSorting.Enabled = True
                TLGrouping.Enabled = True
                TLSummary.Enabled = True
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error Resetting Form" & ex.Message, False, "", "Error", 12894, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try


        ' Cleanup from here on sits outside the Try, so it runs even if the reset above failed
        ' partway.
        pvtDetails.DataSource = Nothing
        pvtDetails.Fields.Clear()

        ' A new GridView1 is created and made the main view, and its filter, grouping, sorting and
        ' group summaries are cleared before the grid is unbound below.
        dvgReportResults.ViewCollection.Clear()
        GridView1 = CreateGridView()
        GridView1.Name = "GridView1"

        dvgReportResults.MainView = GridView1
        ' The column view reference points at the new GridView1 here, so the Nothing check at its
        ' cleanup passes, and it is released afterwards.
        DvgReportResultsColumnView = dvgReportResults.MainView
        GridView1.ClearColumnsFilter()
        GridView1.ClearGrouping()
        GridView1.ClearSorting()
        GridView1.GroupSummary.Clear()


        dvgSummary.ViewCollection.Clear()
        GridView2 = CreateGridView()
        GridView2.Name = "GridView2"
        dvgSummary.MainView = GridView2
        GridView2.ClearColumnsFilter()
        GridView2.ClearGrouping()
        GridView2.ClearSorting()
        GridView2.GroupSummary.Clear()

        If DvgReportResultsColumnView IsNot Nothing Then
            DvgReportResultsColumnView.Columns.Clear()
            DvgReportResultsColumnView.ActiveFilter.Clear()
        End If
        dvgReportResults.DataSource = Nothing ' this line of code removes the current view
        dvgReportResults.ViewCollection.Clear()
        DvgReportResultsColumnView = Nothing

        ' DvgSummaryView is not the new GridView2; whatever it still refers to has its columns
        ' cleared, and then it is released.
        If dvgSummary IsNot Nothing Then
            If DvgSummaryView IsNot Nothing Then
                DvgSummaryView.Columns.Clear()
            End If
        End If
        dvgSummary.DataSource = Nothing
        dvgSummary.ViewCollection.Clear()
        DvgSummaryView = Nothing

        ' The summary-detail grid keeps no field reference, so its current main view is read
        ' locally and its columns are cleared when it exists.
        Dim dvgSumDetailColumnview As ColumnView
        dvgSumDetailColumnview = dvgSumDetail.MainView

        If dvgSumDetailColumnview IsNot Nothing Then
            dvgSumDetailColumnview.Columns.Clear()
        End If
        dvgSumDetail.DataSource = Nothing
        dvgSumDetail.ViewCollection.Clear()

        LastPanelLeftValue = 25
        VDMListArray = Nothing
        ' The drag filter list, list search state and group/summary SQL fragments are emptied so
        ' the next search starts without stale clauses.
        DVFilterArrayList.Clear()
        EditOrRemoveFilter = ""
        VDMList = ""
        tssRowCount.Caption = ""
        tssSummary.Caption = ""
        TotalSearchTime = Nothing
        GroupStatement = ""
        SearchStringSummary = ""
        Me.txtHaving.Text = ""
        ResetToolStripMenuItem.Enabled = True
        ' The form caption is rebuilt with an empty name, which is the title used when no view is
        ' loaded.
        Me.Text = GetFormText("")
        CQVFileName = ""
        ProgressBar1.EditValue = 0
        ProgressBar1.Visibility = BarItemVisibility.Never
        tmrVDM.Enabled = False
        tmrSearch.Stop()
        RunInfo.View.DateGroupingIndex = 0
        Me.GroupByMonthToolStripMenuItem.Checked = False
        Me.GroupByQuarterToolStripMenuItem.Checked = False
        Me.GroupByYearToolStripMenuItem.Checked = False
        Me.ImpliedANDToolStripMenuItem.Checked = True
        ' The saved implied-AND setting is forced back to True so that it matches the menu check
        ' set just above.
        VDMSettings.ImpliedandOption = True
        SelectedColumnNameForDV = ""
        DVFilterArrayList.Clear()
        DVDetails = Nothing
        dtDVDetails = New DataTable
        dtDVSummary = New DataTable
        VDMTotals.dtSumDetail = New DataTable
        Me.ChkRedactQuery.Checked = False
        GraphicalLinkPanelCount = 0

        'Removes and disposes of all panel controls on the linking panel except the one added on the form designer
        For i As Integer = 0 To 5
            ' Six passes are made over PanelLinking. A matching PanelControl left behind in one
            ' pass is removed in a later pass. The Name test is case-insensitive, so "panel1" is
            ' kept as well.
            For Each Ctrl As Control In PanelLinking.Controls
                If TypeOf Ctrl Is PanelControl And Ctrl.Name <> "Panel1" Then

                    PanelLinking.Controls.Remove(Ctrl)
                    Ctrl.Dispose()
                End If
            Next

        Next

        ' Result and filtered tables are replaced with empty DataTables instead of Nothing, so
        ' code reading them afterwards finds zero rows rather than a null reference.
        AppConnections.UpdateResults(New DataTable)
        dtSummary = New DataTable
        AppConnections.BindingTableFiltered = New DataTable
        dtSummaryFiltered = New DataTable
        AppConnections.BindingTableFilteredTransposed = New DataTable
        AppConnections.BindingTableSummaryTransposed = New DataTable
        ' Table removal runs only when BetterTypeName reports "DataSet", compared without regard
        ' to case.
        If dsDrillDown.BetterTypeName = "DataSet" Then



            ' Tables are taken from index 0 until none remain or CanRemove refuses one (a relation
            ' or constraint holds it). Reset then clears whatever else the DataSet still holds.
            While dsDrillDown.Tables.Count > 0
                Dim leftOverTable As DataTable = dsDrillDown.Tables(0)

                If dsDrillDown.Tables.CanRemove(leftOverTable) Then
                    dsDrillDown.Tables.Remove(leftOverTable)
                Else
                    Exit While
                End If

            End While
            dsDrillDown.Reset()

        End If
        ' dsMTMDVG is emptied by the same take-from-index-0 loop, stopping at the first table
        ' CanRemove refuses before Reset.
        If (dsMTMDVG.BetterTypeName = "DataSet") Then

            While dsMTMDVG.Tables.Count > 0
                Dim leftOverTable As DataTable = dsMTMDVG.Tables(0)
                If dsMTMDVG.Tables.CanRemove(leftOverTable) Then
                    dsMTMDVG.Tables.Remove(leftOverTable)
                Else
                    Exit While
                End If
            End While
            dsMTMDVG.Reset()
        End If

        ' During a view-of-views run, the parameters, the group level and dsVoV are kept; they are
        ' reset only for an ordinary view.
        If Not RunInfo.IsVoV Then
            txtNumberOfParameterPages.Text = 1
            RunInfo.View.Parameters.Clear()
            PopulateFormulaParameters = True
            'stores parameters retrieved from tables, views, and calls
            RunInfo.VoV.VoVGroupLevel = 0
            'sets the vov actual tree level when retrieving started
            If dsVoV.BetterTypeName = "DataSet" Then

                ' When dsVoV holds no tables the loop does not run and only Reset applies.
                While dsVoV.Tables.Count > 0
                    Dim leftOverTable As DataTable = dsVoV.Tables(0)
                    If dsVoV.Tables.CanRemove(leftOverTable) Then
                        dsVoV.Tables.Remove(leftOverTable)
                    Else
                        Exit While
                    End If
                End While
                dsVoV.Reset()

            End If
        End If
        FormulaReportFields.Clear()
        ' The binding source and both grids are unbound from their data and data member after the
        ' tables have been replaced.
        bs.DataSource = Nothing
        bs.DataMember = Nothing
        dvgReportResults.DataSource = Nothing
        dvgReportResults.DataMember = Nothing
        dvgSummary.DataSource = Nothing
        dvgSummary.DataMember = Nothing

        ' A full collection is forced after the reset has dropped references to the old tables,
        ' grid views and panels.
        GC.Collect()
        ' The embedded command tables checkbox is restored from settings rather than to a fixed
        ' value.
        Me.ChkEmbeddedCTs.Checked = VDMSettings.EmbeddedCommandTables
        If VDMDataGrouping IsNot Nothing Then VDMDataGrouping.Clear()

    End Sub

    ''' <summary>
    ''' Opens the filter operator popup at the mouse position when a column has been picked. The
    ''' grid mouse-down flag is cleared and the cursor restored first. With no column selected, a
    ''' message asks the user to reselect.
    ''' </summary>
    Private Sub LstFilter_DragDrop(sender As Object, e As DragEventArgs)

        Dim MessageText As String
        Dim MessageCaption As String


        If SelectedColumnName <> "" Then
            DvgMouseDown = False
            Cursor = Cursors.Arrow
            Me.lstFilterMenuStrip.ShowPopup(MousePosition)
        Else
            MessageText = "Please reselect the item that you'd like to filter."
            MessageCaption = "Please try again"
            XtraMessageBox.Show(MessageText, MessageCaption)
        End If

    End Sub

    ''' <summary>
    ''' Each of these routines passes one fixed comparison operator to AddDragDropFilter, for
    ''' example "&gt;=" for greater-than-or-equal.
    ''' </summary>
    Private Sub DragDropFilterEqual()

        AddDragDropFilter("=")

    End Sub
    Private Sub DragDropFilterGreaterThan()

        AddDragDropFilter(">")

    End Sub
    Private Sub DragDropFilterGreaterThanEqualTo()

        AddDragDropFilter(">=")

    End Sub
    Private Sub DragDropFilterLessThan()

        AddDragDropFilter("<")

    End Sub
    Private Sub DragDropFilterLessThanEqualTo()

        AddDragDropFilter("<=")

    End Sub
    Private Sub DragDropFilterNotEqual()

        AddDragDropFilter("<>")

    End Sub

    ''' <summary>
    ''' Rewrites SelectedColumnName to the full lstReportFields value whose ending matches it.
    ''' Delimiters depend on IdentifierNeedsDelimiters and SCSBrackets. For example, "Order Date"
    ''' with brackets on matches "Orders.[Order Date]" and becomes that value. With an empty list
    ''' the loop does not run and the name is unchanged.
    ''' </summary>
    Private Sub AddDragDropFilter(DragDropFilterOption As String)

        Dim counter As Integer
        Dim lastItem As Integer

        lastItem = Me.lstReportFields.Items.Count - 1

        For counter = 0 To lastItem Step 1

            ' The test runs again on every item against the current SelectedColumnName, so after a
            ' match, later items are compared with the qualified form.
            If IdentifierNeedsDelimiters(SelectedColumnName) Then
                If VDMSettings.SCSBrackets Then
                    ' EndsWith is a .NET method, so this match stays case-sensitive despite Option
                    ' Compare Text.
                    If CType(Me.lstReportFields.Items(counter), DevExpress.XtraEditors.Controls.ListBoxItem).Value.ToString.EndsWith(".[" & SelectedColumnName & "]") Then
                        SelectedColumnName = CStr(CType(Me.lstReportFields.Items(counter), DevExpress.XtraEditors.Controls.ListBoxItem).Value)
                    End If
                Else
                    If CType(Me.lstReportFields.Items(counter), DevExpress.XtraEditors.Controls.ListBoxItem).Value.ToString.EndsWith(".""" & SelectedColumnName & """") Then
                        SelectedColumnName = CStr(CType(Me.lstReportFields.Items(counter), DevExpress.XtraEditors.Controls.ListBoxItem).Value)
                    End If
                End If
            Else
                ' Without delimiters the match needs only a leading dot; for example "Amount"
                ' matches "Sales.Amount".
                If CType(Me.lstReportFields.Items(counter), DevExpress.XtraEditors.Controls.ListBoxItem).Value.ToString.EndsWith("." & SelectedColumnName) Then
                    SelectedColumnName = CStr(CType(Me.lstReportFields.Items(counter), DevExpress.XtraEditors.Controls.ListBoxItem).Value)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Removes the selected field from the view definition through RemoveField, then from
    ''' lstReportFields. With nothing selected, ToString throws after ChangesMade has already run;
    ''' the error is logged with code 400 and the list is left unchanged.
    ''' </summary>
    Private Sub RemoveReportField()

        Try
            Dim RunView As ViewInfo = RunInfo.ReturnView
            ChangesMade()
            RemoveField(Me.lstReportFields.SelectedItem.ToString(), RunView)
            Me.lstReportFields.Items.Remove(Me.lstReportFields.SelectedItem)
            ' RestoreGridLayout is cleared only when both removals succeeded.
            RestoreGridLayout = False
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error removing report field. " & ex.Message, False, "RemoveReportField", "Error", 400, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
        ' The builder chat is refreshed after every attempt, successful or not, because this call
        ' sits outside the Try.
        RefreshBuilderChatAfterReportDefinitionChange()

    End Sub

#End Region

End Class
