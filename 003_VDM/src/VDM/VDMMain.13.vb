' Option Compare Text makes the = comparisons and Select Case tests below case-insensitive, so
' "sched" matches "SCHED". The code starts a search for the current view. It first clears the
' previous results, tables, grids and chart, then takes one of three paths. If ViewSQL ends in VOV
' or VOVX, it opens the needed connections and hands off to VoVBegin. If fields or a query are
' defined, it starts the "Update Thread" worker. Otherwise it logs an error and, for scheduled or
' queued runs, records the attempt and continues through ExecuteView or VoVBegin. SearchCancelled,
' ViewSQL, VDMView and VDMViewConnector are the shared state that steers each path.
Option Compare Text

Imports VDM
Imports VDM.ExtensionMethods
Imports System.Collections.Generic
Imports System.Threading
Imports System.Data
Imports System.Data.IDataParameter
Imports System.Data.IDbCommand
Imports System.Data.IDataReader
Imports System.Data.IDbConnection
Imports DevExpress.LookAndFeel
Imports MicrosoftVB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports DevExpress.XtraCharts
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors.Repository
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports System.Xml.Serialization

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    ''' <summary>
    ''' The order matters. The UI and tables are reset first, so that every later path, including
    ''' the worker thread and VoVBegin, begins from empty results.
    ''' </summary>
    Sub SearchVDMView()
        ' These fields are cleared whether or not SearchCancelled is set. Only the grid, table and
        ' dataset teardown further down depends on that flag.
        SearchString = ""
        tssRowCount.Caption = ""
        tssSummary.Caption = ""
        iTS = Nothing
        CmbVoVViews.Properties.Items.Clear()
        DuplicateName = ""

        GroupingSummary.Clear()
        GroupingColumns.Clear()

        If SearchCancelled = False Then
            Me.GridView1.ApplyFindFilter("")
            Me.GridView1.HideFindPanel()
            ' Columns are regenerated from each grid's current source before the backing tables
            ' are replaced with new empty ones.
            dvgReportResults.MainView.PopulateColumns()
            dvgSummary.MainView.PopulateColumns()
            dvgSumDetail.MainView.PopulateColumns()

            NumColumns = 0
            SortBox1 = Nothing

            ReportResults = New DataTable
            SummaryTable = New DataTable
            SumDetailTable = New DataTable

            ' This runs only after ReportResults, SummaryTable and SumDetailTable have been
            ' replaced.
            SetDatasource()
        End If

        ' An empty ViewSQL leaves SearchMessage with its previous value.
        If ViewSQL = "" Then
        Else
            SearchMessage = ViewSQL
        End If
        ' Any exception during the teardown is swallowed. If one occurs, the remaining steps of
        ' this block are skipped, but the search still continues.
        Try
            If SearchCancelled = False Then
                VDMViewConnector.UpdateResults(New DataTable)
                OptimizerResults = New DataTable
                VDMViewConnector.BindingTableFiltered = New DataTable

                dtSchema = New DataTable

                Dim table As DataTable

                ' Tables are removed one at a time from index 0. DataTableCollection.CanRemove is
                ' false for a table held by a relation or constraint, and the Count would then
                ' never fall. Exit Do prevents an endless loop in that case, and Reset then clears
                ' what is left.
                Do While DirectCast(ReportDS, DataSet).Tables.Count > 0
                    table = DirectCast(ReportDS, DataSet).Tables(0)
                    If DirectCast(ReportDS, DataSet).Tables.CanRemove(table) Then DirectCast(ReportDS, DataSet).Tables.Remove(table) Else Exit Do
                Loop
                ReportDS.Reset()

                Dim t As DataTable
                ' PRDS is emptied the same way as ReportDS, one table at a time, stopping at the
                ' first table that cannot be removed.
                Do While PRDS.Tables.Count > 0
                    t = PRDS.Tables(0)
                    If PRDS.Tables.CanRemove(t) Then PRDS.Tables.Remove(t) Else Exit Do
                Loop
                PRDS.Reset()
            End If

        Catch ex As Exception

        End Try

        If SearchCancelled = False Then
            gridControl2.DataSource = Nothing
            gridControl2.DataMember = Nothing
        End If


        ' A collection is forced after the references to the old result tables have been dropped.
        GC.Collect()
        ' tStart is set and tmrSearch started on every path. The error paths further down stop
        ' tmrSearch again.
        tStart = DateTime.Now
        tmrSearch.Start()
        MainTab1Selected = True
        Try
            ' Clearing the chart sits in its own empty Try, so a failure here cannot stop the
            ' search.
            chtVDM1.Series.Clear()

        Catch ex As Exception

        End Try

        ' Client-side grouping on the view simply mirrors the checkbox for this run.
        If chkClientSideGrouping.Checked Then
            VDMView.View.CSGrouping = True
        Else
            VDMView.View.CSGrouping = False
        End If

        ' ToUpper makes the suffix test case-insensitive; for example, "sales.vovx" matches the
        ' second test. Or evaluates both tests, which is harmless here.
        If ViewSQL.ToUpper.EndsWith("VOV") Or ViewSQL.ToUpper.EndsWith("VOVX") Then
            IsVoVSearchNewData = False

            VDMView.View.SavedDetailData = New DataTable
            VDMView.IsVoV = True

            vdmusage.VoVsSearched += 1

            ' Each VoV job's view name is appended to VoVQ.Jobs. The list is not cleared first on
            ' this path.
            For z As Integer = 0 To VDMView.VoV.VoVJobs.Count - 1
                VDMView.VoVQ.Jobs.Add(VDMView.VoV.VoVJobs.Item(z).ViewName)
            Next

            ' These ribbon groups are disabled for the VoV run, and nothing in this method enables
            ' them again.
            fileRibbonPageGroup.Enabled = False
            rbnExecuteView.Enabled = False
            rbnCreate.Enabled = False
            rbnAutoScheduler.Enabled = False
            rbnMMOptions.Enabled = False
            rbnGroupingOptions.Enabled = False
            ribbonPageExportNoPreview.Enabled = False

            'fill the connections that are required for the VoV to use below... I don't see another way around this...
            For vc As Integer = 0 To VDMView.VoV.ViewConnections.Count - 1
                ' Each VoVConnection must contain at least one hyphen. The connection name is the
                ' text between the first and second hyphen, so "A-Sales-1" gives "Sales".
                Dim SplitVoVCon() As String = Split(VDMView.VoV.ViewConnections.Item(vc).VoVConnection, "-", -1, CompareMethod.Text)
                Dim con As String = SplitVoVCon(1)
                ' An unknown connection is added and then opened. A known one is opened only if it
                ' is currently closed.
                If VDMViewConnector.Exists(con) = False Then
                    VDMViewConnector.AddConnection(con)
                    Dim b As Boolean = VDMViewConnector.OpenConnection(con)
                Else
                    If VDMViewConnector.ConnectionOpen(con) = False Then
                        VDMViewConnector.OpenConnection(con)
                    End If
                End If
            Next

            ''all of the setup requirements are in the start here is where it will call execute view.... There is nothing else that will be done in this method as everything needs to be done in the vov setup... VoV will make the EV calls and everything should work from there...
            VoVBegin()
        Else
            ' Or is not short-circuit, so all four sources are checked. Any report field, advanced
            ' SQL text, NQL result text or DeepSee mode counts as something to run.
            If lstReportFields.Items.Count <> 0 Or txtSQLAdvancedDetails.Text <> "" Or RichEditNQLResult.Text <> "" Or VDMViewConnector.DeepSeeEngaged Then

                ' Several report tables with no source tables is treated as an error. No query is
                ' run, and error 130 is logged.
                If VDMView.View.ReportTables.Count > 1 And VDMView.View.VDMSourceTables.Count = 0 Then
                    LogError(VerboseOutput, VDMView.View.ViewName, "Multiple tables selected but no connections defined. No results will be returned.", False, Nothing, "Error", 130, VDMViewConnector.ReturnConnection(VDMViewConnector.SelectedConnection))

                    ' Only "SCHED" and "QUEUE" runs need bookkeeping here. Interactive runs fall
                    ' through to the UI teardown.
                    Select Case VDMView.Type
                        Case "SCHED"
                            UpdateShellLauncherScheduler()

                            'If the Schedule has not been executed today, add it to the List of Schedules the Client has run for the Client Summary Emails
                            If Not VDMView.SchedulesThatRan.Contains(VDMView.SchedulerJob.Schedule) Then
                                vdmusage.SchedulesRan += 1
                                VDMView.SchedulesThatRan.Add(VDMView.SchedulerJob.Schedule)
                            End If

                            ' ReadCustomField can yield Nothing, and that is replaced with an
                            ' empty list so the Contains and Add calls below work.
                            Dim StringSchedulerList As List(Of String) = SchedulerInfo.ReadCustomField(VDMView.SchedulerJob.Schedule.CustomFields.Item("Last_Successful_Run_Time"))

                            If StringSchedulerList Is Nothing Then
                                StringSchedulerList = New List(Of String)
                            End If
                            ' The key is View-JobName-time, with the time in the "F" full
                            ' date/time pattern to the second. A view "V1" with job "J1" therefore
                            ' gives "V1-J1-" followed by the full date and time. Contains is true
                            ' only if that same key was already recorded.
                            If StringSchedulerList.Contains(VDMView.SchedulerJob.Job.View & "-" & VDMView.SchedulerJob.Job.JobName & "-" & DateTime.Now.ToString("F")) = False Then
                                ' Only a job with no FailedJobValue is counted and logged as
                                ' failed (9040). The new key is then written back into the
                                ' schedule's Last_Successful_Run_Time field.
                                If VDMView.SchedulerJob.FailedJobValue = "" Then
                                    vdmusage.ExecutionsFailed += 1
                                    LogError(VerboseOutput, VDMView.View.ViewName, "This view was not executed at the allow Time of " & VDMView.SchedulerJob.Job.View & vbTab & VDMView.SchedulerJob.Job.JobName & vbTab & DateTime.Now.ToString("F"), False, "", "Error", 9040, VDMViewConnector.ReturnConnection(VDMViewConnector.SelectedConnection))
                                    StringSchedulerList.Add(VDMView.SchedulerJob.Job.View & "-" & VDMView.SchedulerJob.Job.JobName & "-" & DateTime.Now.ToString("F"))
                                    VDMView.SchedulerJob.Schedule.CustomFields.Item("Last_Successful_Run_Time") = SchedulerInfo.SetCustomField(StringSchedulerList)
                                    ' In a service process the matching stored appointment gets
                                    ' the same updated field. A recurring schedule is matched by
                                    ' RecurrenceInfo.Id, any other schedule by appointment Id, and
                                    ' the loop stops at the first match.
                                    If VDMView.ServiceProcess Then
                                        DisableSchedule(True)
                                        For i As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                            Dim RecurringItem As Boolean = False
                                            ' RecurringItem depends only on the schedule, not on
                                            ' the loop item, so it has the same value on every
                                            ' pass.
                                            If VDMView.SchedulerJob.Schedule.RecurrenceInfo IsNot Nothing AndAlso VDMView.SchedulerJob.Schedule.IsException = False Then RecurringItem = True
                                            If RecurringItem Then
                                                If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo IsNot Nothing Then
                                                    If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Id = VDMView.SchedulerJob.Schedule.RecurrenceInfo.Id Then
                                                        ' The value is round-tripped through ReadCustomField
                                                        ' and SetCustomField instead of assigning the same
                                                        ' field object to the stored appointment.
                                                        SchedulerDataStorage1.Appointments.Items(i).CustomFields.Item("Last_Successful_Run_Time") = SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(VDMView.SchedulerJob.Schedule.CustomFields.Item("Last_Successful_Run_Time")))
                                                        Exit For
                                                    End If
                                                End If
                                            Else
                                                If SchedulerDataStorage1.Appointments.Items(i).Id = VDMView.SchedulerJob.Schedule.Id Then
                                                    SchedulerDataStorage1.Appointments.Items(i).CustomFields.Item("Last_Successful_Run_Time") = SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(VDMView.SchedulerJob.Schedule.CustomFields.Item("Last_Successful_Run_Time")))
                                                    Exit For
                                                End If
                                            End If

                                        Next
                                    Else
                                        ' Outside a service process the schedule is disabled
                                        ' through DisableScheduleView instead.
                                        DisableScheduleView.DisableSchedule()
                                    End If
                                End If
                            End If

                            ' A job inside a failed group process is logged as error 9041 instead
                            ' of 9040. ExecuteView(True) runs in either case.
                            If VDMView.SchedulerJob.FailedJobValue <> "" Then
                                'Log the Error
                                LogError(VerboseOutput, VDMView.View.ViewName, "VDM view is a member of a group process '" & VDMView.SchedulerJob.FailedJobValue & "'.", False, "", "Error", 9041, VDMViewConnector.ReturnConnection(VDMViewConnector.SelectedConnection))
                            End If
                            ExecuteView(True)
                        ' For a queue run, the job list is replaced rather than appended to, and
                        ' then VoVBegin takes over.
                        Case "QUEUE"
                            ''reset the Queued Jobs completely, everytime
                            VDMView.VoVQ.Jobs = New List(Of String)
                            VoVBegin()
                        Case Else
                    End Select
                    'end case

                    ProgressBar1.EditValue = 0
                    ' This tears down the error path: the progress bar is hidden, both timers
                    ' stop, errors are bound and SearchInProgress is cleared.
                    ProgressBar1.Visibility = BarItemVisibility.Never
                    tmrVDM.Enabled = False

                    tmrSearch.Stop()

                    tssRowCount.Caption = ""
                    BindViewErrors()
                    RemoveDisabled()
                    VDMViewConnector.SearchInProgress = False
                Else
                    ' On the normal path, search, open and recent are disabled and abort is shown,
                    ' so no second search can start while the worker runs.
                    btnSearch.Enabled = False
                    btnViewSqlQuery.Enabled = False
                    iOpen.Enabled = False
                    RecentToolStripMenuItem.Enabled = False
                    btnAbortSearch.Visibility = BarItemVisibility.Always

                    ' The advanced SQL text is copied here on the UI thread before the worker
                    ' starts.
                    AdvancedSearchString = txtSQLAdvancedDetails.Text
                    ProgressBar1.EditValue = 0
                    ProgressBar1.Visibility = BarItemVisibility.Always
                    tmrVDM.Enabled = True
                    tmrVDM.Start()
                    ResetToolStripMenuItem.Enabled = False

                    ' The FinishedReporting progress bar is reset only when that form is visible.
                    If FinishedReporting.Visible Then
                        FinishedReporting.ProgressBarEditItem1.EditValue = 0
                        FinishedReporting.ProgressBarEditItem1.Visibility = BarItemVisibility.Always

                    End If
                    ' A background thread does not keep the process alive on exit, so closing the
                    ' application does not wait for the search.
                    UpdateThread = New System.Threading.Thread(UpdateThreadStart)
                    UpdateThread.IsBackground = True
                    UpdateThread.Name = "Update Thread"
                    UpdateThread.Start()
                End If

            Else
                ' With AllowEmptySearch, the same worker is started as on the normal path, but
                ' AdvancedSearchString keeps its previous value.
                If AllowEmptySearch Then
                    btnSearch.Enabled = False
                    btnViewSqlQuery.Enabled = False
                    iOpen.Enabled = False
                    RecentToolStripMenuItem.Enabled = False
                    btnAbortSearch.Visibility = BarItemVisibility.Always

                    ProgressBar1.EditValue = 0
                    ProgressBar1.Visibility = BarItemVisibility.Always
                    tmrVDM.Enabled = True
                    tmrVDM.Start()
                    ResetToolStripMenuItem.Enabled = False

                    If FinishedReporting.Visible Then
                        FinishedReporting.ProgressBarEditItem1.EditValue = 0
                        FinishedReporting.ProgressBarEditItem1.Visibility = BarItemVisibility.Always

                    End If
                    UpdateThread = New System.Threading.Thread(UpdateThreadStart)
                    UpdateThread.IsBackground = True
                    UpdateThread.Name = "Update Thread"
                    UpdateThread.Start()
                Else
                    ' Unlike the multi-table error path, SearchInProgress is cleared first here
                    ' and the UI teardown runs before the schedule bookkeeping. Error 131 is
                    ' logged.
                    VDMViewConnector.SearchInProgress = False
                    LogError(VerboseOutput, VDMView.View.ViewName, "No report fields or query were defined. No results will be returned.", False, Nothing, "Error", 131, VDMViewConnector.ReturnConnection(VDMViewConnector.SelectedConnection))

                    ProgressBar1.EditValue = 0
                    ProgressBar1.Visibility = BarItemVisibility.Never
                    tmrVDM.Enabled = False

                    tmrSearch.Stop()

                    tssRowCount.Caption = ""
                    BindViewErrors()
                    RemoveDisabled()

                    Select Case VDMView.Type
                        Case "SCHED"
                            ' The scheduled-run bookkeeping below repeats the earlier block: it
                            ' counts the schedule, records the time key, logs 9040 or 9041 and
                            ' disables the schedule.
                            UpdateShellLauncherScheduler()

                            'If the Schedule has not been executed today, add it to the List of Schedules the Client has run for the Client Summary Emails
                            If Not VDMView.SchedulesThatRan.Contains(VDMView.SchedulerJob.Schedule) Then
                                vdmusage.SchedulesRan += 1
                                VDMView.SchedulesThatRan.Add(VDMView.SchedulerJob.Schedule)
                            End If

                            Dim StringSchedulerList As List(Of String) = SchedulerInfo.ReadCustomField(VDMView.SchedulerJob.Schedule.CustomFields.Item("Last_Successful_Run_Time"))

                            If StringSchedulerList Is Nothing Then
                                StringSchedulerList = New List(Of String)
                            End If
                            ' The same View-JobName-time key is used, so one attempt is recorded
                            ' only once within the same second.
                            If StringSchedulerList.Contains(VDMView.SchedulerJob.Job.View & "-" & VDMView.SchedulerJob.Job.JobName & "-" & DateTime.Now.ToString("F")) = False Then
                                If VDMView.SchedulerJob.FailedJobValue = "" Then
                                    vdmusage.ExecutionsFailed += 1
                                    LogError(VerboseOutput, VDMView.View.ViewName, "This view was not executed at the allow Time of " & VDMView.SchedulerJob.Job.View & vbTab & VDMView.SchedulerJob.Job.JobName & vbTab & DateTime.Now.ToString("F"), False, "", "Error", 9040, VDMViewConnector.ReturnConnection(VDMViewConnector.SelectedConnection))
                                    StringSchedulerList.Add(VDMView.SchedulerJob.Job.View & "-" & VDMView.SchedulerJob.Job.JobName & "-" & DateTime.Now.ToString("F"))
                                    VDMView.SchedulerJob.Schedule.CustomFields.Item("Last_Successful_Run_Time") = SchedulerInfo.SetCustomField(StringSchedulerList)
                                    If VDMView.ServiceProcess Then
                                        DisableSchedule(True)
                                        ' The updated field is copied to the first stored
                                        ' appointment that matches by recurrence Id or by
                                        ' appointment Id.
                                        For i As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                            Dim RecurringItem As Boolean = False
                                            If VDMView.SchedulerJob.Schedule.RecurrenceInfo IsNot Nothing AndAlso VDMView.SchedulerJob.Schedule.IsException = False Then RecurringItem = True
                                            If RecurringItem Then
                                                If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo IsNot Nothing Then
                                                    If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Id = VDMView.SchedulerJob.Schedule.RecurrenceInfo.Id Then
                                                        SchedulerDataStorage1.Appointments.Items(i).CustomFields.Item("Last_Successful_Run_Time") = SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(VDMView.SchedulerJob.Schedule.CustomFields.Item("Last_Successful_Run_Time")))
                                                        Exit For
                                                    End If
                                                End If
                                            Else
                                                If SchedulerDataStorage1.Appointments.Items(i).Id = VDMView.SchedulerJob.Schedule.Id Then
                                                    SchedulerDataStorage1.Appointments.Items(i).CustomFields.Item("Last_Successful_Run_Time") = SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(VDMView.SchedulerJob.Schedule.CustomFields.Item("Last_Successful_Run_Time")))
                                                    Exit For
                                                End If
                                            End If

                                        Next
                                    Else
                                        DisableScheduleView.DisableSchedule()
                                    End If
                                End If
                            End If

                            If VDMView.SchedulerJob.FailedJobValue <> "" Then
                                'Log the Error
                                LogError(VerboseOutput, VDMView.View.ViewName, "VDM view is a member of a group process '" & VDMView.SchedulerJob.FailedJobValue & "'.", False, "", "Error", 9041, VDMViewConnector.ReturnConnection(VDMViewConnector.SelectedConnection))
                            End If
                            ' Even with nothing to query, the scheduled view is still passed to
                            ' ExecuteView(True).
                            ExecuteView(True)
                        Case "QUEUE"
                            ''reset the Queued Jobs completely, everytime
                            VDMView.VoVQ.Jobs = New List(Of String)
                            ' Queued jobs are reset before VoVBegin, just as on the multi-table
                            ' error path.
                            VoVBegin()
                        Case Else
                    End Select
                End If
            End If

        End If

    End Sub

End Class

End Namespace
