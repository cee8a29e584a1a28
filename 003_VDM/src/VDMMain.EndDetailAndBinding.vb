' After a query returns, this form binds the detail table to the results grid and adds expression
' columns. It then applies client-side filtering or sorting, and either starts a background
' summary thread or finishes the detail stage. EndDetailProcess runs the detail processing,
' showing a progress overlay except in unattended runs, then branches on run type: scheduler runs
' export and clear a retried failed execution, VoV runs their job, and other runs push to the data
' warehouse and refresh the finished report. The helpers check, copy and restore saved multi-query
' and VoV datasets into shared GlobalVars tables and decide whether save-with-data is allowed.
' Option Compare Text makes the string = , <> and Select Case comparisons here case-insensitive.
Option Compare Text
Imports DevExpress.Data
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraSplashScreen
Imports System.Net.Mail

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Created anew on each BindingData call that needs a summary, and run as a background thread
    ''' so it does not keep the process alive.
    ''' </summary>
    Public SummaryThread As System.Threading.Thread
    Public SummaryThreadStart As New System.Threading.ThreadStart(AddressOf StartSummary)
    ''' <summary>
    ''' BindingData skips the background summary thread when this is "Advanced".
    ''' </summary>
    Public SearchType As String
    Dim VoVOption As String


#Region "Detail Binding Result Process"
    Private Sub EndDetailProcess()
        Dim splash As IOverlaySplashScreenHandle = Nothing
        ' The overlay is skipped only for service or task runs that are not web API or web export
        ' runs; every other run gets the progress panel.
        If (GlobalVars.RunInfo.ServiceProcess = True Or GlobalVars.RunInfo.TaskProcess = True) AndAlso Not GlobalVars.RunInfo.WebAPI AndAlso Not GlobalVars.RunInfo.WebExport Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Service Process, Did not show wait form.", False, "", "Info", 7020, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            DetailProc()
        Else
            ' Finally closes the panel even when DetailProc throws, so the overlay never stays on
            ' screen after a failure.
            Try
                splash = ShowProgressPanel()
                DetailProc()
            Finally
                CloseProgressPanel(splash)
            End Try
        End If
        If GlobalVars.RunInfo.View.TransposeDetail = True Then
            'Check Transpose details if required.
            CmbTransposedDetails.SelectedItem = "Details"
        End If
        If GlobalVars.RunInfo.View.TransposeSummary = True Then
            'Check Transpose summary if required.
            CmbTransposedSummary.SelectedItem = "Summary"
        End If

        ' Matching is case-insensitive under Option Compare Text, so "scheduler" would also take
        ' the first branch.
        Select Case GlobalVars.RunInfo.Type
            Case "Scheduler"
                'End Background Image search on loop.
                If GlobalVars.RunInfo.SchedulerJob.Job.DataStorage = True Then
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Scheduler set to export to datawarehouse. Updating information to use the executions settings.", False, "", "Info", 31355, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    ' The job's warehouse settings overwrite the view's settings before
                    ' ExecuteDataWarehouse runs, so the export uses the execution's targets rather
                    ' than the view's saved ones.
                    GlobalVars.RunInfo.View.DataWarehouseDetails = GlobalVars.RunInfo.SchedulerJob.Job.DataWarehouseDetails
                    GlobalVars.RunInfo.View.DataWarehouseDetailsAppend = GlobalVars.RunInfo.SchedulerJob.Job.DataWarehouseDetailsAppend
                    GlobalVars.RunInfo.View.DataWarehouseDetailsConnection = GlobalVars.RunInfo.SchedulerJob.Job.DataWarehouseDetailsConnection
                    GlobalVars.RunInfo.View.DataWarehouseDetailsTable = GlobalVars.RunInfo.SchedulerJob.Job.DataWarehouseDetailsTable
                    GlobalVars.RunInfo.View.DataWarehouseSummary = GlobalVars.RunInfo.SchedulerJob.Job.DataWarehouseSummary
                    GlobalVars.RunInfo.View.DataWarehouseSummaryAppend = GlobalVars.RunInfo.SchedulerJob.Job.DataWarehouseSummaryAppend
                    GlobalVars.RunInfo.View.DataWarehouseSummaryConnection = GlobalVars.RunInfo.SchedulerJob.Job.DataWarehouseSummaryConnection
                    GlobalVars.RunInfo.View.DataWarehouseSummaryTable = GlobalVars.RunInfo.SchedulerJob.Job.DataWarehouseSummaryTable
                    ExecuteDataWarehouse()
                End If
                ' Runs for every scheduler job, whether or not a warehouse export happened.
                GlobalVars.RunInfo.SchedulerJob.Job.Export()
                SchedulerPostProcessing()
                If GlobalVars.RunInfo.SchedulerJob.Schedule IsNot Nothing Then
                    ' SchedulesThatRan makes each schedule count once toward SchedulesRan per run,
                    ' even if several of its jobs pass through here.
                    If Not GlobalVars.RunInfo.SchedulesThatRan.Contains(GlobalVars.RunInfo.SchedulerJob.Schedule) Then
                        GlobalVars.Usage.SchedulesRan += 1
                        GlobalVars.RunInfo.SchedulesThatRan.Add(GlobalVars.RunInfo.SchedulerJob.Schedule)
                    End If
                    ' A non-empty FailedJobValue marks this execution as a retry of an entry in
                    ' the schedule's FailedExecutions list; the entry is only removed when this
                    ' retry finished without errors.
                    If GlobalVars.RunInfo.SchedulerJob.FailedJobValue <> "" Then
                        If SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(GlobalVars.RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions")) IsNot Nothing Then
                            If Not GlobalVars.RunInfo.SchedulerJob.HadErrors Then
                                ' The value is split on "||" and the log reads parts 0 and 1, so
                                ' the value must hold at least two parts.
                                Dim fullDate() = Split(GlobalVars.RunInfo.SchedulerJob.FailedJobValue, "||")
                                GlobalVars.Usage.FailedExecutionsRan += 1
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Successfully ran failed execution: " & fullDate(1) & "(" & fullDate(0) & "), failed at: " & fullDate(1) & ".  Removing from failed list.", False, "", "Success", 6000, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                ' The list is read fresh, the exact entry string is removed, and
                                ' the list is serialized back into the custom field.
                                Dim FailedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(GlobalVars.RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions"))
                                FailedExecutions.Remove(GlobalVars.RunInfo.SchedulerJob.FailedJobValue)
                                GlobalVars.RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(FailedExecutions)
                                ' A service run reloads the calendar and copies the updated list
                                ' onto the stored appointment with the same Id. Other runs write
                                ' the calendar out through ExportCalendar instead.
                                If GlobalVars.RunInfo.ServiceProcess = True Then
                                    GetUpdatedCalendar(True)
                                    For i As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                        If SchedulerDataStorage1.Appointments.Items(i).Id = GlobalVars.RunInfo.SchedulerJob.Schedule.Id Then
                                            SchedulerDataStorage1.Appointments.Items(i).CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(GlobalVars.RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions")))
                                            Exit For
                                        End If
                                    Next
                                Else
                                    SchedulerVariables.ExportCalendar()
                                End If
                            End If
                        End If
                    End If
                End If
                ' Called last, after export, post-processing and failed-execution cleanup.
                ProcASJob(True)
            Case "VoV"
                RunVoVJob()
            Case Else
                ExecuteDataWarehouse()
                ' If the finished report window is open it is refreshed through its button.
                ' Otherwise the flag is cleared before the report is opened.
                If GlobalVars.RunInfo.ReturnView.DisplayFR Then
                    If FinishedReporting.Visible = True Then
                        FinishedReporting.btnRefreshData.PerformClick()
                    Else
                        GlobalVars.RunInfo.ReturnView.DisplayFR = False
                        OpenFinishedReport()
                    End If
                End If
        End Select
    End Sub
#End Region

#Region "Report Datasource Return"
    ''' <summary>
    ''' Maps a field type index to a .NET type name and falls back to String for unknown indexes.
    ''' For example 26 gives "Decimal", 2 and 6 give "DateTime", and 3 returns the literal "Integer"
    ''' rather than a type name.
    ''' </summary>
    Private Function ReturnTypeFromIndex(ByVal Index As Integer) As String
        Dim TempString As String
        Select Case Index
            Case 1 'String
                TempString = GetType(String).Name.ToString
            Case 2 'Date/Time
                TempString = GetType(Date).Name.ToString
            Case 3 'Integer
                TempString = "Integer"
            Case 26 'Single / Currency / Number
                TempString = GetType(Decimal).Name.ToString
            Case 6
                TempString = GetType(Date).Name.ToString
            Case Else
                TempString = GetType(String).Name.ToString
        End Select
        Return TempString
    End Function
#End Region

#Region "Report Datasource Return"
    ''' <summary>
    ''' A critical-error badge hides the minor one, and the minor badge appears only while the
    ''' critical badge is not visible. Invalidate plus Refresh repaints at once instead of waiting
    ''' for the message loop.
    ''' </summary>
    Private Sub PrepBadges()
        If GlobalVars.RunningAPI = False Then
            If GlobalVars.AppConnections.MajorErrors > 0 Then
                BadgeSQLError.Properties.Text = "Critical Errors: " & GlobalVars.AppConnections.MajorErrors
                BadgeSQLError.Visible = True
                BadgeMinorErrors.Visible = False
                Me.Invalidate()
                Me.Refresh()
            End If
            If Not BadgeSQLError.Visible And GlobalVars.AppConnections.MinorErrors > 0 Then
                BadgeMinorErrors.Properties.Text = "Minor Errors: " & GlobalVars.AppConnections.MinorErrors
                BadgeMinorErrors.Visible = True
                Me.Invalidate()
                Me.Refresh()
            End If
        End If
    End Sub
#End Region
#Region "Bind"

    Private Sub BindingData()

        ' Checked before any grid binding, so an aborted search leaves the prior grid state and
        ' goes through SearchFailedToExecute.
        If GlobalVars.AppConnections.SearchAbortRequested Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Search aborted by user before binding results.", False, "BindingData", "Info", 52, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            SearchFailedToExecute()
            Exit Sub
        End If


        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Query results returned, Binding/Processing.", False, "BindingData", "Success", 52, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

        ' The expression list is built only when empty, from report fields of type "Expression",
        ' without duplicates; once filled it is reused by later calls.
        If GlobalVars.ExpressionFields.Count = 0 Then
            For ReportField = 0 To GlobalVars.RunInfo.View.ReportFields.Count - 1
                Dim value As String = GlobalVars.RunInfo.View.ReportFields(ReportField).Value
                If GlobalVars.RunInfo.View.ReportFields(ReportField).Type = "Expression" Then
                    If Not GlobalVars.ExpressionFields.Contains(value) Then
                        GlobalVars.ExpressionFields.Add(value)
                    End If
                End If
            Next
        End If
        'Checks to see if the data needs to be reset from the prior search
        If Not GlobalVars.HasSavedData And GlobalVars.ExpressionFields.Count > 0 Then
            ' Quoted expression columns are renamed to the form InsertExpressions works with. For
            ' example "'@EXTotal'" loses its quotes to "@EXTotal" and then becomes "@VDMEX.Total".
            For Each dc As DataColumn In GlobalVars.AppConnections.BindingTable.Columns
                If dc.ColumnName.StartsWith("'") And dc.ColumnName.EndsWith("'") Then
                    dc.ColumnName = dc.ColumnName.Substring(1, dc.ColumnName.Length - 2)
                    dc.ColumnName = dc.ColumnName.Replace("@EX", "@VDMEX.")
                End If
            Next
            dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTable
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            InsertExpressions("Detail", GlobalVars.DvgReportResultsColumnView, GlobalVars.AppConnections.BindingTable)
        Else
            dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTable
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
        End If
        ' This view over BindingTable is what the client-side sort statement is applied to below.
        GlobalVars.DVDetails = New DataView(GlobalVars.AppConnections.BindingTable)

        ' Filtering runs for an expression filter on fresh (unsaved) data, or for advanced
        ' filtering with filter text. In that case the grid shows BindingTableFiltered instead of
        ' BindingTable.
        If (GlobalVars.HasExpressionFilter And Not GlobalVars.HasSavedData) Or (GlobalVars.RunInfo.View.AdvancedFilteringOption = True And txtDataSetFilter.Text <> "") Then
            ClientSideFormulas.FilterVDMFormulaValues(True)
            FilterExpressions()
            dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered
        Else
            If GlobalVars.RunInfo.View.CSSorting = True Then
                Try
                    ' A bad sort statement is only logged; ToTable below still runs and yields the
                    ' rows in unsorted order.
                    GlobalVars.DVDetails.Sort = GlobalVars.ClientSideSortStatement
                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error sorting view." & ex.Message, False, "", "Warning", 6125, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End Try
                ' BindingTable is replaced by a sorted snapshot and the grid is cleared and
                ' rebound to it. BindingTableFiltered gets an independent copy, so later filtering
                ' does not alter the bound table.
                GlobalVars.AppConnections.BindingTable = GlobalVars.DVDetails.ToTable
                ClearDetailDvg()
                GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
                dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTable
                GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.AppConnections.BindingTable.Copy
            Else
                GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.AppConnections.BindingTable.Copy
            End If

        End If
        ' The list is rebuilt on every bind, and the first result table's name becomes the
        ' displayed text.
        CmbMultiQuery.Properties.Items.Clear()
        If GlobalVars.RunInfo.MultiQuery Then
            Dim AddTextToCmb As Boolean = True
            For Each tbl As DataTable In GlobalVars.RunInfo.MultiQueryDS.Tables
                If AddTextToCmb Then
                    CmbMultiQuery.Text = tbl.TableName
                    AddTextToCmb = False
                End If
                CmbMultiQuery.Properties.Items.Add(tbl.TableName)
            Next
        End If

        ' The summary runs on the background thread only when client-side grouped fields exist and
        ' the search is not "Advanced". Without grouped fields, a summary-only view does not reach
        ' EndDetailProcess from here.
        If GlobalVars.VDMCSGroupedFieldsName.Count > 0 And SearchType <> "Advanced" Then
            'Starts a new thread so the search doesn't hang up the UI.
            SummaryThread = New System.Threading.Thread(SummaryThreadStart) With {.IsBackground = True, .Name = "SummaryThread"}
            SummaryThread.Start()
        Else
            If GlobalVars.RunInfo.View.SummaryOnlyView = False Then
                EndDetailProcess()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False for a null dataset and True as soon as any table has at least one row.
    ''' </summary>
    Private Function DataSetHasRows(dataSet As DataSet) As Boolean
        If dataSet Is Nothing Then Return False

        For Each table As DataTable In dataSet.Tables
            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' True even when every table is empty; only the table count matters.
    ''' </summary>
    Private Function DataSetHasTables(dataSet As DataSet) As Boolean
        Return dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0
    End Function

    ''' <summary>
    ''' Needs a report with a loaded dataset holding at least one table.
    ''' </summary>
    Private Function ReportHasLoadedDataSet(report As ViewInfo) As Boolean
        Return report IsNot Nothing AndAlso report.LoadedDataSet IsNot Nothing AndAlso report.LoadedDataSet.Tables.Count > 0
    End Function

    ''' <summary>
    ''' Each table is copied with its schema and rows, so changes to the result do not touch the
    ''' source. A null source gives an empty dataset with the given name.
    ''' </summary>
    Private Function CopyDataSet(source As DataSet, dataSetName As String) As DataSet
        Dim cloned As New DataSet(dataSetName)
        If source Is Nothing Then Return cloned

        For Each table As DataTable In source.Tables
            cloned.Tables.Add(table.Copy)
        Next

        Return cloned
    End Function

    ''' <summary>
    ''' Rebuilds multi-query state from the saved dataset and marks the run as multi-query. The
    ''' first table is copied as the saved detail data.
    ''' </summary>
    Private Sub RestoreSavedMultiQueryDataSet()
        If Not ReportHasLoadedDataSet(GlobalVars.RunInfo.View) Then Exit Sub

        GlobalVars.RunInfo.MultiQueryDS = CopyDataSet(GlobalVars.RunInfo.View.LoadedDataSet, "AllResults")
        GlobalVars.RunInfo.MultiQuery = True
        If GlobalVars.RunInfo.MultiQueryDS.Tables.Count > 0 Then
            GlobalVars.RunInfo.View.SavedDetailData = GlobalVars.RunInfo.MultiQueryDS.Tables(0).Copy
        End If
    End Sub

    ''' <summary>
    ''' The shared detail, filtered and summary tables are reset to empty first, so leftovers from
    ''' an earlier search never survive.
    ''' </summary>
    Private Function RestoreSavedVoVDataSet() As Boolean
        If Not ReportHasLoadedDataSet(GlobalVars.RunInfo.VoV) Then Return False

        GlobalVars.dsVoV = New DataSet("VDMSavedVoV")
        GlobalVars.AppConnections.BindingTable = New DataTable
        GlobalVars.AppConnections.BindingTableFiltered = New DataTable
        GlobalVars.dtSummaryFiltered = New DataTable
        SummaryBindingTable = New DataTable

        For Each savedTable As DataTable In GlobalVars.RunInfo.VoV.LoadedDataSet.Tables
            If savedTable Is Nothing Then Continue For

            Dim clonedTable As DataTable = savedTable.Copy
            ' Saved tables are routed by name: "Details" feeds both binding tables, "Summary"
            ' feeds both summary tables, and any other table goes into dsVoV. A duplicate name is
            ' skipped.
            Select Case savedTable.TableName
                Case "Details"
                    GlobalVars.AppConnections.BindingTable = clonedTable.Copy
                    GlobalVars.AppConnections.BindingTableFiltered = clonedTable.Copy
                Case "Summary"
                    GlobalVars.dtSummaryFiltered = clonedTable.Copy
                    SummaryBindingTable = GlobalVars.dtSummaryFiltered.Copy
                Case Else
                    If Not GlobalVars.dsVoV.Tables.Contains(clonedTable.TableName) Then
                        GlobalVars.dsVoV.Tables.Add(clonedTable)
                    End If
            End Select
        Next

        ' With no "Details" rows, the first other VoV table becomes the detail data.
        If GlobalVars.AppConnections.BindingTableFiltered.Rows.Count = 0 AndAlso GlobalVars.dsVoV.Tables.Count > 0 Then
            GlobalVars.AppConnections.BindingTable = GlobalVars.dsVoV.Tables(0).Copy
            GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.dsVoV.Tables(0).Copy
        End If
        If SummaryBindingTable.Rows.Count = 0 AndAlso GlobalVars.dtSummaryFiltered.Rows.Count > 0 Then
            SummaryBindingTable = GlobalVars.dtSummaryFiltered.Copy
        End If

        ' Returns True whenever the saved dataset has tables, even when those tables hold no rows.
        GlobalVars.HasSavedData = False
        Return DataSetHasTables(GlobalVars.RunInfo.VoV.LoadedDataSet)
    End Function

    ''' <summary>
    ''' VoV runs qualify when dsVoV has tables or either binding table has columns, even with zero
    ''' rows. Multi-query runs need any table, and plain runs need at least one detail row. Any
    ''' exception, or a missing RunInfo, gives False.
    ''' </summary>
    Private Function CanSaveCurrentReportWithData() As Boolean
        Try
            If GlobalVars.RunInfo Is Nothing Then Return False

            If GlobalVars.RunInfo.IsVoV Then
                Return DataSetHasTables(GlobalVars.dsVoV) OrElse
                    (GlobalVars.AppConnections.BindingTableFiltered IsNot Nothing AndAlso GlobalVars.AppConnections.BindingTableFiltered.Columns.Count > 0) OrElse
                    (GlobalVars.AppConnections.BindingTable IsNot Nothing AndAlso GlobalVars.AppConnections.BindingTable.Columns.Count > 0)
            End If

            If GlobalVars.RunInfo.MultiQuery Then
                Return DataSetHasTables(GlobalVars.RunInfo.MultiQueryDS)
            End If

            Return GlobalVars.AppConnections.BindingTable IsNot Nothing AndAlso GlobalVars.AppConnections.BindingTable.Rows.Count > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub UpdateSaveWithDataButtonState()
        iSaveWithData.Enabled = CanSaveCurrentReportWithData()
    End Sub

    ''' <summary>
    ''' Does nothing unless the best-fit-on-search setting is on. Errors from fitting either grid
    ''' are swallowed so a table switch never fails on column sizing.
    ''' </summary>
    Private Sub ApplyBestFitAllOnTableSelection(Optional includeDetails As Boolean = True, Optional includeSummary As Boolean = True)
        If GlobalVars.VDMSettings.BestFitAllOnSearch Then
            Try
                If includeDetails Then
                    GridView1.BestFitColumns()
                End If
                If includeSummary Then
                    GridView2.BestFitColumns()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub ShowDetailsTabForLoadedData()
        ' Scheduled, master-job, web API and web export runs leave the navigation untouched.
        If GlobalVars.RunInfo.Schedule Or GlobalVars.RunInfo.MasterJob Then Exit Sub
        If GlobalVars.RunInfo.WebAPI Or GlobalVars.RunInfo.WebExport Then Exit Sub

        Try
            lblSelectedPage.Text = "Detail Data"

            HideButtons()
            ResetNavBarItems()
            ' The size delta is zeroed before the bold font is built and set again afterwards.
            nbiDetails.Appearance.FontSizeDelta = 0
            nbiDetails.Appearance.Font = New System.Drawing.Font(nbiDetails.Appearance.Font, FontStyle.Bold)
            nbiDetails.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
            NavigationFrameMain.SelectedPage = NavPageDetails
            NavBarMain.SelectedItem = NavBarItemView
            ' The VoV view picker is shown only for a BuildDataSet VoV with no VDM source tables
            ' and no UnionAll, and only when it has items to choose from.
            If GlobalVars.RunInfo IsNot Nothing AndAlso GlobalVars.RunInfo.IsVoV AndAlso GlobalVars.RunInfo.VoV IsNot Nothing AndAlso GlobalVars.RunInfo.VoV.VoVOption = "BuildDataSet" AndAlso GlobalVars.RunInfo.VoV.VDMSourceTables.Count = 0 AndAlso Not GlobalVars.RunInfo.VoV.VoVSettings.UnionAll Then
                CmbVoVViews.BringToFront()
                CmbVoVViews.Visible = CmbVoVViews.Properties.Items.Count > 0
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
