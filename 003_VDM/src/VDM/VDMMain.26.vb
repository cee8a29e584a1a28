' Rebuilds and rebinds the grids on the main ribbon form after a report view changes.
' RebuildResultsView either refreshes the totals grid or replaces the results grid view, copying
' its filter and sort order onto the new view. BindSummary and BindViewErrors bind shared tables
' held in Globals to their grids. The remaining helpers read or overwrite the connection names on
' the active report's fields and tables. Most state is shared through Globals, so the view
' references stored there must be updated whenever a grid view is replaced.
Option Compare Text

Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Data source for the summary grid. BindSummary binds it only when it has at least one column,
    ''' and it is the input for the transposed summary.
    ''' </summary>
    Public SummaryBindingTable As DataTable

    Friend WithEvents LblMDSView As DevExpress.XtraBars.BarStaticItem

    ''' <summary>
    ''' Totals mode only reapplies the detail layout and records the totals view. Otherwise the
    ''' results grid view is discarded and rebuilt, keeping the user's filter and sort order.
    ''' </summary>
    Private Sub RebuildResultsView()
        If Globals.TotalsMode Then
            ' Any failure in totals mode is ignored, so the previous totals view reference can
            ' remain in Globals.
            Try
                If Not Globals.ActiveReport.IsVoV Then
                    ApplyDetailMemStream(Globals.ActiveReport.View)
                End If
                Globals.DvgTotalsView = CType(dvgSumDetail.MainView, ColumnView)
            Catch ex As Exception
            End Try
        Else
            If Not Globals.ActiveReport.IsVoV Then ApplyDetailMemStream(Globals.ActiveReport.View)
            ' Filter and sort order are copied out first because clearing ViewCollection below
            ' discards the old view along with them.
            Dim filter As String = Globals.DvgReportResultsColumnView.ActiveFilterString
            Dim sortSettings As New List(Of Globals.SortSetting)
            For i As Integer = 0 To Globals.DvgReportResultsColumnView.SortInfo.Count - 1
                ' A merged sort entry covers several columns, so each of its columns and
                ' directions is stored as a nested MergedSortColumn to allow the same entry to be
                ' rebuilt.
                If TypeOf Globals.DvgReportResultsColumnView.SortInfo(i) Is GridMergedColumnSortInfo Then
                    Dim mergedInfo As GridMergedColumnSortInfo = CType(Globals.DvgReportResultsColumnView.SortInfo(i), GridMergedColumnSortInfo)
                    Dim setting As New Globals.SortSetting With {.Column = Globals.DvgReportResultsColumnView.SortInfo(i).Column.FieldName, .SortOrder = Globals.DvgReportResultsColumnView.SortInfo(i).SortOrder}
                    For j As Integer = 0 To mergedInfo.Columns.Count() - 1
                        Dim mergedColumn As New Globals.MergedSortColumn With {.Column = mergedInfo.Columns(j).FieldName, .SortOrder = mergedInfo.Columns(j).SortOrder}
                        setting.Columns.Add(mergedColumn)
                    Next
                    sortSettings.Add(setting)
                Else
                    Dim setting As New Globals.SortSetting With {.Column = Globals.DvgReportResultsColumnView.SortInfo(i).Column.FieldName, .SortOrder = Globals.DvgReportResultsColumnView.SortInfo(i).SortOrder}
                    sortSettings.Add(setting)
                End If
            Next
            dvgReportResults.ViewCollection.Clear()
            GridView1 = CreateResultsGridView()
            GridView1.Name = ""
            dvgReportResults.MainView = GridView1
            ' The Globals reference is repointed so that later code, and the restore loop below,
            ' work on the new view rather than the discarded one.
            Globals.DvgReportResultsColumnView = CType(dvgReportResults.MainView, ColumnView)
            GridView1.ClearColumnsFilter()
            GridView1.ClearGrouping()
            GridView1.ClearSorting()
            GridView1.GroupSummary.Clear()
            ' Columns must exist before the saved filter and sorts are restored, because those
            ' look columns up by field name.
            dvgReportResults.MainView.PopulateColumns()
            Globals.DvgReportResultsColumnView.ActiveFilterString = filter
            ' For example, old sorts of merged (A asc, B desc) followed by C asc give two
            ' settings. The first becomes a GridMergedColumnSortInfo built from [A, B] and
            ' [Ascending, Descending], and the second is added directly through Columns("C").
            For k As Integer = 0 To sortSettings.Count - 1
                If sortSettings(k).Columns.Count > 0 Then
                    Dim columns As New List(Of GridColumn)
                    Dim orders As New List(Of DevExpress.Data.ColumnSortOrder)
                    Dim mergedSort As GridMergedColumnSortInfo
                    For m As Integer = 0 To sortSettings(k).Columns.Count - 1
                        columns.Add(Globals.DvgReportResultsColumnView.Columns(sortSettings(k).Columns(m).Column))
                        orders.Add(sortSettings(k).Columns(m).SortOrder)
                    Next
                    mergedSort = New GridMergedColumnSortInfo(columns.ToArray(), orders.ToArray())
                    Globals.DvgReportResultsColumnView.SortInfo.Add(mergedSort)
                Else
                    Globals.DvgReportResultsColumnView.SortInfo.Add(Globals.DvgReportResultsColumnView.Columns(sortSettings(k).Column), sortSettings(k).SortOrder)
                End If
            Next
            ' Formatting and layout are applied after sorting, on the fully populated new view.
            ViewTools.ApplyFormatting(Globals.ActiveReport.View)
            ApplyResultsLayout()
        End If
        ' Runs in both modes, so the conditional-formatting menu item is available on both grids
        ' after any rebuild.
        GridView1.OptionsMenu.ShowConditionalFormattingItem = True
        GridView2.OptionsMenu.ShowConditionalFormattingItem = True
        ChartControl1.RefreshData()
    End Sub

    ''' <summary>
    ''' Unlike totals mode, any failure here is reported to the user through ShowError.
    ''' </summary>
    Private Sub ApplyPivotLayout(view As ViewInfo)
        Try
            If Not Globals.ActiveReport.IsVoV Then
                ApplyPivotMemStream(view)
            End If
        Catch ex As Exception
            Globals.ShowError(ex.Message, "", "")
        End Try
    End Sub

    Public Sub BindSummary()
        If Globals.SummaryEnabled Then
            Globals.DvgSummaryView = CType(dvgSummary.MainView, ColumnView)
            Globals.DvgSummaryView.Columns.Clear()
            ' The Globals reference is cleared while the grid is reset and is reassigned only
            ' after the new data source is bound.
            Globals.DvgSummaryView = Nothing
            dvgSummary.ViewCollection.Clear()
            dvgSummary.DataSource = Nothing
            dvgSummary.DataMember = Nothing
            ' When the table has no columns, the grid stays unbound with its DataSource set to
            ' Nothing.
            If SummaryBindingTable.Columns.Count > 0 Then dvgSummary.DataSource = SummaryBindingTable
            Globals.DvgSummaryView = CType(dvgSummary.MainView, ColumnView)
            FormatSummaryGrid()
            If Globals.ActiveReport.View.TransposeSummary Then
                ' The transposed copy is stored on the session, and the table bound to the grid is
                ' left unchanged.
                Globals.FillTable(Globals.SummarySql, "", "", False, "", "", 11008, Globals.Session.ReturnConnection(Globals.Session.SelectedConnection))
                Globals.Session.BindingTableSummaryTransposed = DataTools.TransposeTable(SummaryBindingTable, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The navigation item is visible and shown in bold red only while the errors table has rows.
    ''' </summary>
    Public Sub BindViewErrors()
        GridViewErrors.DataSource = Globals.ViewErrorsTable
        If Globals.ViewErrorsTable.Rows.Count > 0 Then
            NbiViewErrors.Visible = True
            NbiViewErrors.Appearance.Font = New Font(NbiViewErrors.Appearance.Font, FontStyle.Bold)
            NbiViewErrors.Appearance.ForeColor = Color.Red
            Dim errorView As ColumnView = CType(GridViewErrors.MainView, ColumnView)
            ' Widths are scaled for display DPI. For example, at DpiScale 1.5 the first column is
            ' CInt(500 * 1.5) = 750. This needs the three columns created by InitViewErrorsTable.
            errorView.Columns(0).Width = CInt(500 * Globals.DpiScale)
            errorView.Columns(1).Width = CInt(300 * Globals.DpiScale)
            errorView.Columns(2).Width = CInt(200 * Globals.DpiScale)
        Else
            NbiViewErrors.Visible = False
            NbiViewErrors.Appearance.Font = New Font(NbiViewErrors.Appearance.Font, FontStyle.Regular)
            NbiViewErrors.Appearance.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Creates the three-column table that BindViewErrors expects when it sets column widths by
    ''' index.
    ''' </summary>
    Private Sub InitViewErrorsTable()
        Globals.ViewErrorsTable = New DataTable With {.TableName = ""}
        Globals.ViewErrorsTable.Columns.Add("")
        Globals.ViewErrorsTable.Columns.Add("")
        Globals.ViewErrorsTable.Columns.Add("")
    End Sub

    ''' <summary>
    ''' Shows or hides the MDS status label on the ribbon.
    ''' </summary>
    Public Sub SetMDSLabel(Enable As Boolean)
        Select Case Enable
            Case True
                LblMDSView.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            Case False
                LblMDSView.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        End Select
    End Sub

    ''' <summary>
    ''' Returns each non-blank field connection once, in the order it first appears.
    ''' </summary>
    Private Function GetConnections() As List(Of String)
        Dim connections As New List(Of String)
        For i As Integer = 0 To Globals.ActiveReport.View.ReportFields.Count - 1
            If Not connections.Contains(Globals.ActiveReport.View.ReportFields(i).Connection) AndAlso Globals.ActiveReport.View.ReportFields(i).Connection <> "" Then connections.Add(Globals.ActiveReport.View.ReportFields(i).Connection)
        Next
        Return connections
    End Function

    ''' <summary>
    ''' Same as the overload above, but reads connections from the report tables instead of the
    ''' fields.
    ''' </summary>
    Private Function GetConnections(tables As Boolean) As List(Of String)
        Dim connections As New List(Of String)
        For i As Integer = 0 To Globals.ActiveReport.View.ReportTables.Count - 1
            If Not connections.Contains(Globals.ActiveReport.View.ReportTables(i).Connection) AndAlso Globals.ActiveReport.View.ReportTables(i).Connection <> "" Then connections.Add(Globals.ActiveReport.View.ReportTables(i).Connection)
        Next
        Return connections
    End Function

    ''' <summary>
    ''' Hides both error badges and resets the session's minor and major error counts to zero.
    ''' </summary>
    Private Sub ClearErrorBadges()
        BadgeSQLError.Properties.Text = ""
        BadgeSQLError.Visible = False
        BadgeMinorErrors.Properties.Text = ""
        BadgeMinorErrors.Visible = False
        Globals.Session.MinorErrors = 0
        Globals.Session.MajorErrors = 0
    End Sub

    ''' <summary>
    ''' Points every report field, every MDS-linked field and every report table at the same
    ''' connection.
    ''' </summary>
    Private Sub SetAllConnections(connection As String)
        For Each field As ReportField In Globals.ActiveReport.View.ReportFields
            field.Connection = connection
        Next
        For Each linkedField As ReportField In Globals.ActiveReport.View.MDSLinkedFields
            linkedField.Connection = connection
        Next
        For Each table As VDMTable In Globals.ActiveReport.View.ReportTables
            table.Connection = connection
        Next
    End Sub
End Class
End Namespace
