' Builds the report grid from the connection's binding table, applies any filtering and sorting,
' and then hands off to the post-processing stage, either on a background summary thread or by
' calling GenerateReportThread directly. GenerateReportThread runs ProcessReport, shows a splash
' only for interactive runs, and then branches on the scheduler type: export a scheduled job and
' clear a failed-run marker, run multiple reports, or refresh or open the finished-reporting
' window. The VDMGlobals scheduler, view and connection objects are the shared state that all of
' these steps read and change. Option Compare Text makes the string = and <> tests and the Select
' Case matches here case-insensitive.
Option Compare Text

Imports DevExpress.XtraScheduler

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Holds the most recent summary thread; GenerateReport replaces it with a new background
    ''' thread on each run that has summary fields.
    ''' </summary>
    Public SummaryThread As System.Threading.Thread
    ''' <summary>
    ''' Runs after the data is loaded. ProcessReport first, then the transpose combos are synced,
    ''' then work is dispatched by scheduler type.
    ''' </summary>
    Private Sub GenerateReportThread()
        Dim SplashHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
        ' Service and task runs that are not WebAPI or WebExport only log and process, with no
        ' splash. Every other run, including WebAPI or WebExport service runs, goes through the
        ' splash branch.
        If (VDMGlobals.VDMScheduler.ServiceProcess Or VDMGlobals.VDMScheduler.TaskProcess) AndAlso VDMGlobals.VDMScheduler.WebAPI = False AndAlso VDMGlobals.VDMScheduler.WebExport = False Then
            VDMGlobals.WriteToJobHistoryDetails(VDMGlobals.objJobHistoryDetails, VDMGlobals.VDMScheduler.View.ViewName, VDMResources.GetResourceString(361024), False, "", VDMResources.GetResourceString(12980), 7020, VDMGlobals.dbaConnectionsDev.ReturnConnection(VDMGlobals.dbaConnectionsDev.SelectedConnection))
            ProcessReport()
        Else
            ' Finally closes the splash even when ProcessReport throws. If ShowProcessingReport
            ' itself fails, the handle passed on is still Nothing.
            Try
                SplashHandle = ShowProcessingReport()
                ProcessReport()
            Finally
                CloseProcessingReport(SplashHandle)
            End Try
        End If
        ' The combos are only set when the flag is on; a false flag leaves whatever selection they
        ' already had.
        If VDMGlobals.VDMScheduler.View.TransposeDetail Then
            CmbTransposedDetails.SelectedItem = VDMResources.GetResourceString(18175)
        End If
        If VDMGlobals.VDMScheduler.View.TransposeSummary Then
            CmbTransposedSummary.SelectedItem = VDMResources.GetResourceString(14735)
        End If
        ' Cases are tried in order and matched without regard to case, because of Option Compare
        ' Text.
        Select Case VDMGlobals.VDMScheduler.Type
            Case VDMResources.GetResourceString(36037)
                ' The job's data-warehouse settings are copied onto the view before
                ' AddDatabaseConnection and Export run, so the view carries the job's values at
                ' that point.
                If VDMGlobals.VDMScheduler.SchedulerJob.Job.DataStorage Then
                    VDMGlobals.WriteToJobHistoryDetails(VDMGlobals.objJobHistoryDetails, VDMGlobals.VDMScheduler.View.ViewName, VDMResources.GetResourceString(361105), False, "", VDMResources.GetResourceString(12980), 31355, VDMGlobals.dbaConnectionsDev.ReturnConnection(VDMGlobals.dbaConnectionsDev.SelectedConnection))
                    VDMGlobals.VDMScheduler.View.DataWarehouseDetails = VDMGlobals.VDMScheduler.SchedulerJob.Job.DataWarehouseDetails
                    VDMGlobals.VDMScheduler.View.DataWarehouseDetailsAppend = VDMGlobals.VDMScheduler.SchedulerJob.Job.DataWarehouseDetailsAppend
                    VDMGlobals.VDMScheduler.View.DataWarehouseDetailsConnection = VDMGlobals.VDMScheduler.SchedulerJob.Job.DataWarehouseDetailsConnection
                    VDMGlobals.VDMScheduler.View.DataWarehouseDetailsTable = VDMGlobals.VDMScheduler.SchedulerJob.Job.DataWarehouseDetailsTable
                    VDMGlobals.VDMScheduler.View.DataWarehouseSummary = VDMGlobals.VDMScheduler.SchedulerJob.Job.DataWarehouseSummary
                    VDMGlobals.VDMScheduler.View.DataWarehouseSummaryAppend = VDMGlobals.VDMScheduler.SchedulerJob.Job.DataWarehouseSummaryAppend
                    VDMGlobals.VDMScheduler.View.DataWarehouseSummaryConnection = VDMGlobals.VDMScheduler.SchedulerJob.Job.DataWarehouseSummaryConnection
                    VDMGlobals.VDMScheduler.View.DataWarehouseSummaryTable = VDMGlobals.VDMScheduler.SchedulerJob.Job.DataWarehouseSummaryTable
                    AddDatabaseConnection()
                End If
                ' Export runs for this job type whether or not data storage is enabled.
                VDMGlobals.VDMScheduler.SchedulerJob.Job.Export()
                RefreshReportGrid()
                If VDMGlobals.VDMScheduler.SchedulerJob.Schedule IsNot Nothing Then
                    ' The list keeps SchedulesRan counting each schedule only once while the list
                    ' lives, even if the schedule runs repeatedly.
                    If VDMGlobals.VDMScheduler.SchedulesThatRan.Contains(VDMGlobals.VDMScheduler.SchedulerJob.Schedule) = False Then
                        VDMGlobals.VDMUsage.SchedulesRan += 1
                        VDMGlobals.VDMScheduler.SchedulesThatRan.Add(VDMGlobals.VDMScheduler.SchedulerJob.Schedule)
                    End If
                    ' Failed-run cleanup happens only when a failed value is recorded, the
                    ' schedule has the custom field, and this run had no errors.
                    If VDMGlobals.VDMScheduler.SchedulerJob.FailedJobValue <> "" Then
                        If SchedulerInfo.ReadCustomField(CType(VDMGlobals.VDMScheduler.SchedulerJob.Schedule, IPersistentObject).CustomFields(VDMResources.GetResourceString(353947))) IsNot Nothing Then
                            If VDMGlobals.VDMScheduler.SchedulerJob.HadErrors = False Then
                                ' Both Sections(0) and Sections(1) are read, so the value must
                                ' hold at least one separator. For example, "A" + separator + "B"
                                ' yields Sections(0) = "A" and Sections(1) = "B".
                                Dim Sections() As String = Split(VDMGlobals.VDMScheduler.SchedulerJob.FailedJobValue, VDMResources.GetResourceString(18973))
                                VDMGlobals.VDMUsage.FailedExecutionsRan += 1
                                VDMGlobals.WriteToJobHistoryDetails(VDMGlobals.objJobHistoryDetails, VDMGlobals.VDMScheduler.View.ViewName, VDMResources.GetResourceString(361295) & Sections(1) & VDMResources.GetResourceString(3521) & Sections(0) & VDMResources.GetResourceString(361366) & Sections(1) & VDMResources.GetResourceString(361395), False, "", VDMResources.GetResourceString(104827), 6000, VDMGlobals.dbaConnectionsDev.ReturnConnection(VDMGlobals.dbaConnectionsDev.SelectedConnection))
                                Dim thedata As List(Of String) = SchedulerInfo.ReadCustomField(CType(VDMGlobals.VDMScheduler.SchedulerJob.Schedule, IPersistentObject).CustomFields(VDMResources.GetResourceString(353947)))
                                ' List.Remove drops only the first matching entry; the shortened
                                ' list is then written back to the schedule's custom field.
                                Dim rd As Boolean = thedata.Remove(VDMGlobals.VDMScheduler.SchedulerJob.FailedJobValue)
                                CType(VDMGlobals.VDMScheduler.SchedulerJob.Schedule, IPersistentObject).CustomFields(VDMResources.GetResourceString(353947)) = SchedulerInfo.SetCustomField(thedata)
                                ' In service mode the storage is reloaded and the matching
                                ' appointment gets the updated field, so the in-memory copy agrees
                                ' with the schedule. Otherwise the view property is updated
                                ' instead.
                                If VDMGlobals.VDMScheduler.ServiceProcess Then
                                    RefreshDataStorage(True)
                                    ' This is a linear scan by Id that stops at the first match.
                                    ' If no Id matches, no appointment is changed.
                                    For i As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                        If SchedulerDataStorage1.Appointments.Items(i).Id = VDMGlobals.VDMScheduler.SchedulerJob.Schedule.Id Then
                                            SchedulerDataStorage1.Appointments.Items(i).CustomFields(VDMResources.GetResourceString(353947)) = SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(CType(VDMGlobals.VDMScheduler.SchedulerJob.Schedule, IPersistentObject).CustomFields(VDMResources.GetResourceString(353947))))
                                            Exit For
                                        End If
                                    Next
                                Else
                                    SchedulerFunctions.UpdateViewProperty()
                                End If
                            End If
                        End If
                    End If
                End If
                DoWork(True)
            Case VDMResources.GetResourceString(14675)
                MultiReports()
            Case Else
                ' Any other type only connects and then handles the finished-reporting window.
                AddDatabaseConnection()
                If VDMGlobals.VDMScheduler.ReturnView.DisplayFR Then
                    If My.Forms.FinishedReporting.Visible Then
                        My.Forms.FinishedReporting.btnRefreshData.PerformClick()
                    Else
                        ' The flag is cleared before opening the window, so later calls skip this
                        ' branch until the flag is set again.
                        VDMGlobals.VDMScheduler.ReturnView.DisplayFR = False
                        DisplayFinishedReporting()
                    End If
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Maps an integer code to a type name. Codes 2 and 6 both give "DateTime", 26 gives "Decimal",
    ''' and 1 and any unknown code such as 99 give "String".
    ''' </summary>
    Private Function DataTypeToString(InputDataType As Integer) As String
        Select Case InputDataType
            Case 1
                Return GetType(String).Name.ToString
            Case 2
                Return GetType(Date).Name.ToString
            Case 3
                Return VDMResources.GetResourceString(83686)
            Case 26
                Return GetType(Decimal).Name.ToString
            Case 6
                Return GetType(Date).Name.ToString
            Case Else
                Return GetType(String).Name.ToString
        End Select
    End Function
    ''' <summary>
    ''' Skipped entirely when quick queries were used. The major-error badge takes priority and
    ''' hides the minor one. Neither badge is hidden here when the counts drop to zero.
    ''' </summary>
    Private Sub DisplayReportProcessing()
        If Not VDMGlobals.QuickQueriesUsed Then
            If VDMGlobals.dbaConnectionsDev.MajorErrors > 0 Then
                BadgeSQLError.Properties.Text = VDMResources.GetResourceString(361454) & VDMGlobals.dbaConnectionsDev.MajorErrors
                BadgeSQLError.Visible = True
                BadgeMinorErrors.Visible = False
                ' Invalidate plus Refresh forces an immediate repaint so the badge appears before
                ' the long-running work continues.
                Invalidate()
                Refresh()
            End If
            ' A major badge left visible from an earlier call also suppresses the minor badge.
            If BadgeSQLError.Visible = False And VDMGlobals.dbaConnectionsDev.MinorErrors > 0 Then
                BadgeMinorErrors.Properties.Text = VDMResources.GetResourceString(361489) & VDMGlobals.dbaConnectionsDev.MinorErrors
                BadgeMinorErrors.Visible = True
                Invalidate()
                Refresh()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Logs the start, then fills ReportsColumns once, only while it is empty, with distinct values
    ''' of report fields of one type. It then binds, filters or sorts the grid and starts the
    ''' summary or post-processing stage.
    ''' </summary>
    Private Sub GenerateReport()
        VDMGlobals.WriteToJobHistoryDetails(VDMGlobals.objJobHistoryDetails, VDMGlobals.VDMScheduler.View.ViewName, VDMResources.GetResourceString(361518), False, VDMResources.GetResourceString(358774), VDMResources.GetResourceString(104827), 52, VDMGlobals.dbaConnectionsDev.ReturnConnection(VDMGlobals.dbaConnectionsDev.SelectedConnection))
        If VDMGlobals.ReportsColumns.Count = 0 Then
            For i As Integer = 0 To VDMGlobals.VDMScheduler.View.ReportFields.Count - 1
                Dim intHeader As String = VDMGlobals.VDMScheduler.View.ReportFields(i).Value
                If VDMGlobals.VDMScheduler.View.ReportFields(i).Type = VDMResources.GetResourceString(15329) Then
                    If Not VDMGlobals.ReportsColumns.Contains(intHeader) Then VDMGlobals.ReportsColumns.Add(intHeader)
                End If
            Next
        End If
        If VDMGlobals.PreserveName = False And VDMGlobals.ReportsColumns.Count > 0 Then
            For Each c As DataColumn In VDMGlobals.dbaConnectionsDev.BindingTable.Columns
                ' Only names that begin and end with the marker are changed. Substring(1, Length -
                ' 2) drops exactly one character from each end, so "XabcX" becomes "abc".
                If c.ColumnName.StartsWith(VDMResources.GetResourceString(14636)) And c.ColumnName.EndsWith(VDMResources.GetResourceString(14636)) Then
                    c.ColumnName = c.ColumnName.Substring(1, c.ColumnName.Length - 2)
                    c.ColumnName = c.ColumnName.Replace(VDMResources.GetResourceString(14629), VDMResources.GetResourceString(14614))
                End If
            Next
            Me.dvgReportResults.DataSource = VDMGlobals.dbaConnectionsDev.BindingTable
            VDMGlobals.DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            ' Expressions are inserted after renaming and binding, so they see the final column
            ' names.
            Me.InsertExpressions(VDMResources.GetResourceString(14682), VDMGlobals.DvgReportResultsColumnView, VDMGlobals.dbaConnectionsDev.BindingTable)
        Else
            Me.dvgReportResults.DataSource = VDMGlobals.dbaConnectionsDev.BindingTable
            VDMGlobals.DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
        End If
        ' A fresh view is built over the current binding table on each run.
        VDMGlobals.BindingTableDefaultView = New DataView(VDMGlobals.dbaConnectionsDev.BindingTable)
        ' And binds tighter than Or, so this reads as (filter flag and not PreserveName) or
        ' (advanced filtering and non-empty filter text).
        If VDMGlobals.BindingTableFilter = True And VDMGlobals.PreserveName = False Or VDMGlobals.VDMScheduler.View.AdvancedFilteringOption And txtDataSetFilter.Text <> "" Then
            FilterFunctions.AdvancedFiltering(True)
            CreateDataTableSorted()
            Me.dvgReportResults.DataSource = VDMGlobals.dbaConnectionsDev.BindingTableFiltered
        Else
            If VDMGlobals.VDMScheduler.View.CSSorting = True Then
                Try
                    ' A bad sort expression is logged and the table continues unsorted rather than
                    ' aborting the report.
                    VDMGlobals.BindingTableDefaultView.Sort = VDMGlobals.BindingTableSort
                Catch ex As Exception
                    VDMGlobals.WriteToJobHistoryDetails(VDMGlobals.objJobHistoryDetails, VDMGlobals.VDMScheduler.View.ViewName, VDMResources.GetResourceString(361605) & ex.Message, False, "", VDMResources.GetResourceString(15591), 6125, VDMGlobals.dbaConnectionsDev.ReturnConnection(VDMGlobals.dbaConnectionsDev.SelectedConnection))
                End Try
                ' ToTable creates a new table in the sorted order. The grid is rebound below
                ' because its old source is the previous table object.
                VDMGlobals.dbaConnectionsDev.BindingTable = VDMGlobals.BindingTableDefaultView.ToTable
                ResizeGridColumnView()
                VDMGlobals.DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
                Me.dvgReportResults.DataSource = VDMGlobals.dbaConnectionsDev.BindingTable
                ' The filtered table is a separate copy, so later filtering does not alter
                ' BindingTable.
                VDMGlobals.dbaConnectionsDev.BindingTableFiltered = VDMGlobals.dbaConnectionsDev.BindingTable.Copy
            Else
                VDMGlobals.dbaConnectionsDev.BindingTableFiltered = VDMGlobals.dbaConnectionsDev.BindingTable.Copy
            End If
        End If
        ' The multi-query list is rebuilt on every run, and the first table's name becomes the
        ' shown text. With no tables it stays empty.
        Me.CmbMultiQuery.Properties.Items.Clear()
        If VDMGlobals.VDMScheduler.MultiQuery Then
            Dim firstpass As Boolean = True
            For Each dt As DataTable In VDMGlobals.VDMScheduler.MultiQueryDS.Tables
                If firstpass Then
                    Me.CmbMultiQuery.Text = dt.TableName
                    firstpass = False
                End If
                Me.CmbMultiQuery.Properties.Items.Add(dt.TableName)
            Next
        End If
        ' When summaries run on the background thread, GenerateReportThread is not called here.
        ' Otherwise it runs synchronously unless the view is summary-only.
        If VDMGlobals.SummaryFields.Count > 0 And Me.SearchType <> VDMResources.GetResourceString(29336) Then
            ' IsBackground keeps the thread from holding the process open at exit.
            SummaryThread = New System.Threading.Thread(SummaryThreadStart) With {.IsBackground = True, .Name = VDMResources.GetResourceString(361644)}
            SummaryThread.Start()
        Else
            If VDMGlobals.VDMScheduler.View.SummaryOnlyView = False Then
                GenerateReportThread()
            End If
        End If
    End Sub

End Class
End Namespace
