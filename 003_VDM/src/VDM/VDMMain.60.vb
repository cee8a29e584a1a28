' Part of the main form that rebuilds the chart's data from the result grids, resets those grids,
' and sends the filter buttons to their filter routines. RefreshSummaryChart empties the chart's
' current DataSet. It then copies the report-results and summary grids' tables into a new DataSet
' named by table ("ReportResults", "SummaryData") and binds it to the chart. If binding fails, the
' error text is passed to AddSeriesX. ReInitializeViews clears the report, summary and drill-down
' grids in turn. Chart refresh errors are logged and reported to the user.
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports VDM.MetaData
Imports System.Windows.Forms
Imports System.Drawing
Imports DevExpress.XtraPivotGrid.PivotGridStyleFormatConditions
Imports DevExpress.Utils
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraCharts


Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub RefreshSummaryChart(Optional ByVal SuppressMessage As Boolean = False)

        Dim oSourceDataSet As DataSet

        Try

            ' When the chart is bound straight to a pivot grid, its data does not come from a
            ' DataSet, so the refresh leaves it untouched.
            If TypeOf ChartControl1.DataSource Is DevExpress.XtraPivotGrid.PivotGridControl Then
                Exit Sub
            End If

            'Get the data source from the chart control and remove its DataTable objects (report results, summary, summary data tables)
            oSourceDataSet = ChartControl1.DataSource

            If Not oSourceDataSet Is Nothing Then
                ' Index 0 is removed each time because every removal shifts the rest down. The
                ' count is fixed when the loop starts, so three tables mean three passes, leaving
                ' the DataSet empty.
                For i As Integer = 0 To oSourceDataSet.Tables.Count - 1
                    oSourceDataSet.Tables.RemoveAt(0)
                Next
            End If

            'Set the chart control's data source to nothing now
            ChartControl1.DataSource = Nothing

            'Create a dataset that will be stored as the chart control's data source.
            'It will be created containing the report results data table and the summary data table.
            Dim newChartDS As New DataSet
            Dim dtDetail As New DataTable
            Dim dtSummary As New DataTable

            'Set the report results data table
            If Not (dvgReportResults.DataSource Is Nothing) Then
                'Grid has report results
                If TypeOf dvgReportResults.DataSource Is DataView Then
                    'The data source is a dataview
                    Dim oDV As DataTable
                    ' ToTable is called late-bound on the Object-typed DataSource. It returns only
                    ' the rows the view exposes, in view order, so grid filtering and sorting
                    ' carry into the chart.
                    oDV = dvgReportResults.DataSource.ToTable
                    ' A DataTable can belong to only one DataSet, so the chart gets copies rather
                    ' than the grid's own table.
                    dtDetail = oDV.Copy
                Else
                    Dim oDT As New DataTable
                    oDT = dvgReportResults.DataSource
                    dtDetail = oDT.Copy
                End If

                dtDetail.TableName = "ReportResults"
                newChartDS.Tables.Add(dtDetail.Copy)
            End If

            ' The summary table is always added, even empty, so the chart DataSet always has
            ' "SummaryData". "ReportResults" is added only when the results grid has a data
            ' source.
            If dvgSummary.DataSource Is Nothing Then
                'Grid has NO summary data
                dtSummary.TableName = "SummaryData"
                newChartDS.Tables.Add(dtSummary.Copy)
            Else
                'Grid has summary data
                Dim oDT As New DataTable
                If TypeOf dvgSummary.DataSource Is DataView Then
                    'The data source is a dataview
                    oDT = dvgSummary.DataSource.ToTable
                Else
                    oDT = dvgSummary.DataSource
                End If
                dtSummary = oDT.Copy
                dtSummary.TableName = "SummaryData"
                newChartDS.Tables.Add(dtSummary.Copy)
            End If

            'Assign the new data set to the chart
            Try
                ChartControl1.DataSource = newChartDS
            Catch exIRGs As Exception
                ' The split is case-insensitive, and element 1 is the message text that follows
                ' the phrase; that remainder is what AddSeriesX receives.
                Dim sParse() As String = Split(exIRGs.Message, "Cannot create a DataSet containing multiple default DataMember", , CompareMethod.Text)
                AddSeriesX(newChartDS, sParse(1), SuppressMessage, False)
            End Try

        Catch ex As Exception
            ' Failures anywhere in the refresh, including in the bind fallback, end up here and
            ' are logged with code 3110.
            LogError(CurrentUser, CurrentReport.View.ViewName, "There was an error while refreshing the chart. The error returned by .NET was: " & ex.Message, False, "", "RefreshSummaryChart", 3110, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
            DevExpress.XtraEditors.XtraMessageBox.Show("There was an error while refreshing the chart.", "Refresh Error")
        End Try

    End Sub

#Region "Filtering (Basic and Advanced)"

    ''' <summary>
    ''' Takes the 1st of the month, adds a month and steps back one day. So any day in a 30-day
    ''' month gives day 30, and any February day in a leap year gives the 29th.
    ''' </summary>
    Function GetLastDayOfMonth(ByVal dtDate As DateTime) As DateTime

        '** returns the last day of the month

        ' set return value to the last day of the month

        ' for any date passed to the function

        GetLastDayOfMonth = New DateTime(dtDate.Year, _
            dtDate.Month, 1). _
            AddMonths(1).AddDays(-1)

    End Function

    ''' <summary>
    ''' Resets the report-results grid, then the summary grid, then the drill-down grid.
    ''' </summary>
    Private Sub ReInitializeViews()

        Call ReinitializeSummaryView()
        Call ReinitializeSumResultView()
        Call ReInitializeDrillDown()

    End Sub

    Private Sub ReinitializeSummaryView()

        DvgReportResultsColumnView = dvgReportResults.MainView

        ' MainView can be Nothing when the grid has no view yet, so clearing is skipped then.
        If Not DvgReportResultsColumnView Is Nothing Then
            DvgReportResultsColumnView.Columns.Clear()
            ' The active filter is cleared along with the columns so a filter from the previous
            ' report is not left on the view.
            DvgReportResultsColumnView.ActiveFilter.Clear()
        End If

        dvgReportResults.DataSource = Nothing

        dvgReportResults.ViewCollection.Clear()

        ' The field is released so later code has to fetch the view from the grid again instead of
        ' holding the cleared one.
        DvgReportResultsColumnView = Nothing

    End Sub

    Private Sub ReinitializeSumResultView()

        DvgSummaryView = dvgSummary.MainView

        If Not DvgSummaryView Is Nothing Then
            DvgSummaryView.Columns.Clear()
        End If

        dvgSummary.DataSource = Nothing

        dvgSummary.ViewCollection.Clear()
        DvgSummaryView = Nothing

    End Sub

    Private Sub ReInitializeDrillDown()

        ' Uses a local variable, unlike the other two resets, which go through form fields.
        Dim ssSumDetailView As ColumnView
        ssSumDetailView = dvgSumDetail.MainView

        If Not ssSumDetailView Is Nothing Then
            ssSumDetailView.Columns.Clear()
        End If

        dvgSumDetail.DataSource = Nothing

        dvgSumDetail.ViewCollection.Clear()
        ssSumDetailView = Nothing

    End Sub


    Private Sub btnResetSize_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnResetSize.ItemClick
        ' Restores the 1282 by 773 base size and the 500 splitter position, each scaled by the
        ' form's horizontal or vertical adjustment factor.
        Me.Width = 1282 * adjustFormHorz
        Me.Height = 773 * adjustFormVert
        splitContainerTablesFields.SplitterPosition = 500 * adjustFormHorz
    End Sub

    ''' <summary>
    ''' Each filter button only forwards to its matching filter routine.
    ''' </summary>
    Private Sub btnFilterEqual_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterEqual.ItemClick
        FilterEqualTo()
    End Sub

    Private Sub btnFilterGreaterThan_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterGreaterThan.ItemClick
        FilterGreaterThan()
    End Sub

    Private Sub btnFilterGreaterThanOrEqual_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterGreaterThanOrEqual.ItemClick
        FilterGreaterThanOrEqual()
    End Sub

    Private Sub btnFilterLessThan_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterLessThan.ItemClick
        FilterLessThan()
    End Sub

    Private Sub btnFilterLessThanOrEqual_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterLessThanOrEqual.ItemClick
        FilterLessThanOrEqual()
    End Sub

    Private Sub btnFilterNotEqual_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFilterNotEqual.ItemClick
        FilterNotEqualTo()
    End Sub

    Private Sub BtnAdvancedFiltering_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAdvancedFiltering.ItemClick
        ' Only ticks the advanced-filtering checkbox; no filter routine is called here.
        chkAdvFiltering.Checked = True
    End Sub

#End Region
End Class
End Namespace
