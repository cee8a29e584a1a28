' Resets the form's result state and starts a search for the loaded view, either as a VoV run or
' on a background worker thread. SearchVDMView clears grids, filters, DataSets and the binding
' source, starts tmrSearch, and then branches. A file ending in VDMV or VDMVE opens each view
' connection and calls RunVoVJob. Otherwise, when there is something to search, it disables the
' controls and starts UpdateThread on UpdateThreadStart. Every other case ends the search on the
' spot: a Scheduler run calls SchedulerPostProcessing, records a failed execution in the
' schedule's custom field and calls ProcASJob(True).
Option Compare Text
Imports System.IO
Imports System.IO.Compression
Imports System.Math
Imports System.Net.Mail
Imports System.Threading
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Utils.Drawing
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraScheduler
Imports Microsoft.Data.SqlClient
Imports VDM.CalculationsSRC
Imports VDM.DataAccess.Queries.Utilities
Imports VDM.Models.Scheduler
Imports VDM.Services.ViewBuilder
Imports VDM.Views.SQLQueryEditor
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Holds the worker thread of the current search; each dispatch replaces it with a new Thread.
    ''' </summary>
    Public UpdateThread As Thread
    ''' <summary>
    ''' Delegate the worker thread runs; it must be assigned before a search is dispatched, because
    ''' the Thread constructor rejects a Nothing start.
    ''' </summary>
    Public UpdateThreadStart As ThreadStart
    ''' <summary>
    ''' Used only to serialize the failed-execution list with SetCustomField before it is stored on
    ''' a schedule or appointment.
    ''' </summary>
    Public SchedulerInfo As SchedulerModel
    ''' <summary>
    ''' Result binding; SearchVDMView detaches DataSource and DataMember at the start of every
    ''' search that is not a SQL-query view.
    ''' </summary>
    Private bs As BindingSource
    Private ExecuteQuery As Boolean
    Private SelectedColumnNameForDV As String
    ''' <summary>
    ''' Captured just before tmrSearch starts, so elapsed time counts from the dispatch.
    ''' </summary>
    Private StartSearchTime As DateTime
    ''' <summary>
    ''' Reset by assigning Nothing, which gives a TimeSpan structure TimeSpan.Zero.
    ''' </summary>
    Private TotalSearchTime As TimeSpan
    ''' <summary>
    ''' Copy of the advanced editor SQL, read on the UI thread before the worker thread starts.
    ''' </summary>
    Public AdvancedSearchString As String
    Private EditOrRemoveFilter As String

    ''' <summary>
    ''' Enabled together with the worker thread and disabled on every path that ends the search on
    ''' the spot.
    ''' </summary>
    Friend WithEvents tmrVDM As System.Windows.Forms.Timer
    Friend WithEvents iOpen As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RecentToolStripMenuItem As DevExpress.XtraBars.BarListItem
    Friend WithEvents ResetToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAbortSearch As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents chkClientSideGrouping As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ProgressBar1 As DevExpress.XtraBars.BarEditItem
    Friend WithEvents tssRowCount As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents tssSummary As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents fileRibbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnExecuteView As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnCreate As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnAutoScheduler As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnMMOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnGroupingOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ribbonPageExportNoPreview As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnSearch As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents tmrSearch As System.Windows.Forms.Timer
    Friend WithEvents lstReportFields As DevExpress.XtraEditors.ImageListBoxControl
    Friend WithEvents dvgSummary As DevExpress.XtraGrid.GridControl
    Friend WithEvents dvgSumDetail As DevExpress.XtraGrid.GridControl
    Friend WithEvents btnViewSqlQuery As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CmbVoVViews As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents SchedulerDataStorage1 As DevExpress.XtraScheduler.SchedulerDataStorage
    Friend WithEvents dvgReportResults As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView1 As DevExpress.XtraGrid.Views.Grid.GridView

    ''' <summary>
    ''' Because of Option Compare Text, the "" tests and the RunInfo.Type Select Case below ignore
    ''' case, so "scheduler" also matches "Scheduler".
    ''' </summary>
    Sub SearchVDMView()
        SelectedColumnNameForDV = ""
        tssRowCount.Caption = ""
        tssSummary.Caption = ""
        TotalSearchTime = Nothing
        CmbVoVViews.Properties.Items.Clear()
        EditOrRemoveFilter = ""
        DVFilterArrayList.Clear()
        SortReportFields.Clear()
        ' For a SQL-query view the grids, result tables and binding are kept; only captions,
        ' filters and combo items are cleared.
        If ViewSQLQuery = False Then
            GridView1.ApplyFindFilter("")
            GridView1.HideFindPanel()
            ' PopulateColumns rebuilds each grid's columns from its current data source, so no
            ' columns from the previous view are left over.
            Me.dvgReportResults.MainView.PopulateColumns()
            Me.dvgSummary.MainView.PopulateColumns()
            Me.dvgSumDetail.MainView.PopulateColumns()

            VDMError = 0
            DVDetails = Nothing
            ' New empty tables are created rather than clearing the old ones, so the previous
            ' objects are simply dropped.
            dtDVDetails = New DataTable
            dtDVSummary = New DataTable
            VDMTotals.dtSumDetail = New DataTable


            ClearDvgs()
        End If


        ' If CQVFileName is empty, LoadedView keeps its value from the previous load.
        If CQVFileName <> "" Then
            LoadedView = CQVFileName
        End If
        ' If any reset in this block throws, the remaining resets are skipped and the search still
        ' goes on.
        Try
            If ViewSQLQuery = False Then
                AppConnections.UpdateResults(New DataTable)
                dtSummary = New DataTable
                AppConnections.BindingTableFiltered = New DataTable
                dtSummaryFiltered = New DataTable

                ' Tables are removed one at a time from index 0. A table that CanRemove rejects
                ' ends the loop, which otherwise would never finish, and Reset then clears the
                ' rest.
                Do Until dsDrillDown.Tables.Count = 0
                    Dim dt = dsDrillDown.Tables(0)
                    If dsDrillDown.Tables.CanRemove(dt) Then dsDrillDown.Tables.Remove(dt) Else Exit Do
                Loop

                dsDrillDown.Reset()

                Do Until dsMTMDVG.Tables.Count = 0
                    Dim dt = dsMTMDVG.Tables(0)
                    If dsMTMDVG.Tables.CanRemove(dt) Then dsMTMDVG.Tables.Remove(dt) Else Exit Do
                Loop
                dsMTMDVG.Reset()
            End If
        Catch ex As Exception

        End Try


        If ViewSQLQuery = False Then
            bs.DataSource = Nothing
            bs.DataMember = Nothing
        End If

        ' Collects garbage right after the old tables and bindings were dropped, before new
        ' results are loaded.
        GC.Collect() 'forces garbage collect to release memrory used if needed
        StartSearchTime = DateTime.Now
        tmrSearch.Start()
        ExecuteQuery = True
        If chkClientSideGrouping.Checked = True Then
            RunInfo.View.CSGrouping = True
        Else
            RunInfo.View.CSGrouping = False
        End If
        ' EndsWith is not governed by Option Compare Text, hence the ToUpper. For example,
        ' "Sales.vdmv" becomes "SALES.VDMV" and matches; any name whose last letters are vdmv or
        ' vdmve matches too.
        If CQVFileName.ToUpper.EndsWith("VDMV") Or CQVFileName.ToUpper.EndsWith("VDMVE") Then
            ' AndAlso skips ReportHasLoadedDataSet whenever HasSavedData is already False.
            Dim vovHasLoadedData As Boolean = HasSavedData AndAlso ReportHasLoadedDataSet(RunInfo.VoV)

            If vovHasLoadedData = False Then
                HasSavedData = False
                RunInfo.View.SavedDetailData = New DataTable
            End If

            RunInfo.IsVoV = True
            Usage.VoVsSearched += 1
            RunInfo.VoVQ.Jobs = New List(Of String)
            ' The job queue gets each VoVJob's ViewName only when no loaded data is reused;
            ' otherwise RunVoVJob receives an empty list.
            If vovHasLoadedData = False Then
                For i = 0 To RunInfo.VoV.VoVJobs.Count - 1
                    RunInfo.VoVQ.Jobs.Add(RunInfo.VoV.VoVJobs(i).ViewName)
                Next i
            End If
            ' These ribbon groups are disabled here and are not re-enabled anywhere in this
            ' method.
            fileRibbonPageGroup.Enabled = False
            rbnExecuteView.Enabled = False
            rbnCreate.Enabled = False
            rbnAutoScheduler.Enabled = False
            rbnMMOptions.Enabled = False
            rbnGroupingOptions.Enabled = False
            ribbonPageExportNoPreview.Enabled = False

            For i = 0 To RunInfo.VoV.ViewConnections.Count - 1
                ' Each VoVConnection must contain "||"; element 1 is the text after the first
                ' separator, so "A||Conn1" gives "Conn1". A value without the separator throws
                ' IndexOutOfRangeException.
                Dim VDMConnection As String = Split(RunInfo.VoV.ViewConnections(i).VoVConnection, "||", -1, CompareMethod.Text)(1)

                ' An unknown connection is added and opened; a known one is opened only if it is
                ' closed.
                If AppConnections.Exists(VDMConnection) = False Then
                    AppConnections.AddConnection(VDMConnection)
                    AppConnections.OpenConnection(VDMConnection)
                Else
                    If AppConnections.ConnectionOpen(VDMConnection) = False Then AppConnections.OpenConnection(VDMConnection)
                End If
            Next
            RunVoVJob()
        Else
            ' Or evaluates every operand, so the advanced editor text is read even when report
            ' fields exist.
            If (lstReportFields.Items.Count <> 0 Or ReadAdvancedQueryEditorSqlText() <> "" Or AppConnections.DeepSeeEngaged) Then
                ' More than one report table with no source tables is treated as a linking
                ' problem: the search is logged as error 130 and ends without a worker thread.
                If RunInfo.View.ReportTables.Count > 1 And RunInfo.View.VDMSourceTables.Count = 0 Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Possible table linking issue, please review.", False, "SearchVDMView - VDMMain", "Error", 130, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)


                    ' Only Scheduler and VoV runs get follow-up work; any other RunInfo.Type just
                    ' falls through to the idle reset.
                    Dim AppType As String = RunInfo.Type
                    Select Case AppType
                        Case "Scheduler"
                            SchedulerPostProcessing()

                            ' A job run without a calendar schedule skips the usage count and the
                            ' failed-execution bookkeeping but still reaches ProcASJob.
                            If RunInfo.SchedulerJob.Schedule IsNot Nothing Then
                                ' SchedulesThatRan ensures each schedule adds to SchedulesRan only
                                ' once.
                                If Not RunInfo.SchedulesThatRan.Contains(RunInfo.SchedulerJob.Schedule) Then
                                    Usage.SchedulesRan += 1
                                    RunInfo.SchedulesThatRan.Add(RunInfo.SchedulerJob.Schedule)
                                End If

                                ' A missing or unreadable custom field yields Nothing and is
                                ' replaced by an empty list.
                                Dim FailedJobs As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions"))
                                If FailedJobs Is Nothing Then
                                    FailedJobs = New List(Of String)
                                End If

                                ' Entries have the form View||JobName||M/d/yyyy hh:mm tt, with a
                                ' 12-hour zero-padded hour and no seconds, so a second failure of
                                ' the same job within the same minute is not added again.
                                If Not FailedJobs.Contains(RunInfo.SchedulerJob.Job.View & "||" & RunInfo.SchedulerJob.Job.JobName + "||" & DateTime.Now.ToString("M/d/yyyy hh:mm tt")) Then
                                    ' An empty FailedJobValue means this run is not itself a rerun
                                    ' of a failed execution; reruns are only logged as error 9041
                                    ' below.
                                    If RunInfo.SchedulerJob.FailedJobValue = "" Then
                                        Usage.ExecutionsFailed += 1
                                        WriteLog(ProcessID, RunInfo.View.ViewName, "Job Failed to execute, adding Failed Execution: " & RunInfo.SchedulerJob.Job.View & "\" & RunInfo.SchedulerJob.Job.JobName & "\" & DateTime.Now.ToString("M/d/yyyy hh:mm tt"), False, "", "Warning", 9040, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                                        FailedJobs.Add(RunInfo.SchedulerJob.Job.View & "||" & RunInfo.SchedulerJob.Job.JobName & "||" & DateTime.Now.ToString("M/d/yyyy hh:mm tt"))
                                        RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(FailedJobs)
                                        ' In the service process the calendar is refreshed and the
                                        ' field copied onto the matching stored appointment;
                                        ' otherwise the calendar is exported.
                                        If RunInfo.ServiceProcess = True Then
                                            GetUpdatedCalendar(True)

                                            For al = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                                Dim IsRecurring As Boolean = False
                                                ' A recurring series occurrence that is not an
                                                ' exception is matched by RecurrenceInfo.Id, and
                                                ' non-recurring appointments are skipped. Anything
                                                ' else is matched by appointment Id, and the loop
                                                ' stops at the first match.
                                                If RunInfo.SchedulerJob.Schedule.RecurrenceInfo IsNot Nothing AndAlso RunInfo.SchedulerJob.Schedule.IsException = False Then
                                                    IsRecurring = True
                                                End If
                                                If IsRecurring = True Then
                                                    If SchedulerDataStorage1.Appointments.Items(al).RecurrenceInfo Is Nothing Then
                                                        Continue For
                                                    End If
                                                    If SchedulerDataStorage1.Appointments.Items(al).RecurrenceInfo.Id = RunInfo.SchedulerJob.Schedule.RecurrenceInfo.Id Then
                                                        ' The value is read back from the schedule's field
                                                        ' and serialized again, rather than reusing
                                                        ' FailedJobs.
                                                        SchedulerDataStorage1.Appointments.Items(al).CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions")))
                                                        Exit For
                                                    End If
                                                Else
                                                    If SchedulerDataStorage1.Appointments.Items(al).Id = RunInfo.SchedulerJob.Schedule.Id Then
                                                        SchedulerDataStorage1.Appointments.Items(al).CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions")))
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                        Else
                                            ExportCalendar()
                                        End If
                                    End If
                                End If

                                If RunInfo.SchedulerJob.FailedJobValue <> "" Then
                                    WriteLog(ProcessID, RunInfo.View.ViewName, "The Failed Execution: " & RunInfo.SchedulerJob.FailedJobValue & " did not run successfully.", False, "", "Error", 9041, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                                End If
                            End If
                            ' Runs after the email and failure bookkeeping, with True in both
                            ' finishing branches.
                            ProcASJob(True)
                        Case "VoV"

                            ' A VoV run restarts with an empty job queue.
                            RunInfo.VoVQ.Jobs = New List(Of String)
                            RunVoVJob()
                    End Select

                    ' Returns the UI to idle and clears SearchInProgress, because no worker thread
                    ' was started.
                    ProgressBar1.EditValue = 0
                    ProgressBar1.Visibility = BarItemVisibility.Never
                    tmrVDM.Enabled = False
                    tmrSearch.Stop()
                    tssRowCount.Caption = ""
                    BindViewErrors()
                    PrepBadges()
                    AppConnections.SearchInProgress = False
                Else
                    ' Search, query view, open and recent are disabled while the worker runs,
                    ' which blocks a second dispatch; abort is shown instead.
                    btnSearch.Enabled = False
                    btnViewSqlQuery.Enabled = False
                    iOpen.Enabled = False
                    RecentToolStripMenuItem.Enabled = False
                    btnAbortSearch.Visibility = BarItemVisibility.Always
                    AdvancedSearchString = ReadAdvancedQueryEditorSqlText()

                    ProgressBar1.EditValue = 0
                    ProgressBar1.Visibility = BarItemVisibility.Always
                    tmrVDM.Enabled = True
                    tmrVDM.Start()
                    ResetToolStripMenuItem.Enabled = False
                    ' The progress bar of FinishedReporting is reset only when that form is
                    ' showing.
                    If FinishedReporting.Visible = True Then
                        FinishedReporting.ProgressBarEditItem1.EditValue = 0
                        FinishedReporting.ProgressBarEditItem1.Visibility = BarItemVisibility.Always
                    End If
                    ' Called on the UI thread before the worker starts.
                    RegisterReportBuilderRunEvidenceBeforeDispatch()
                    ' IsBackground keeps the worker thread from holding the process open on exit.
                    UpdateThread = New Thread(UpdateThreadStart) With {
                        .IsBackground = True,
                        .Name = "UpdateThread"
                    }

                    UpdateThread.Start()
                End If
            ElseIf ImportCommandFields = True Then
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
                If FinishedReporting.Visible = True Then
                    FinishedReporting.ProgressBarEditItem1.EditValue = 0
                    FinishedReporting.ProgressBarEditItem1.Visibility = BarItemVisibility.Always
                End If
                UpdateThread = New Thread(UpdateThreadStart) With {
                    .IsBackground = True,
                    .Name = "UpdateThread"
                }

                UpdateThread.Start()
            Else
                ' Nothing to search: logs error 131, resets the UI, and then does the same
                ' Scheduler and VoV follow-up as the linking-problem branch.
                AppConnections.SearchInProgress = False
                WriteLog(ProcessID, RunInfo.View.ViewName, "Please add items to search. Nothing to Search", False, "SearchVDMView - VDMMain", "Error", 131, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                ProgressBar1.EditValue = 0
                ProgressBar1.Visibility = BarItemVisibility.Never
                tmrVDM.Enabled = False
                tmrSearch.Stop()
                tssRowCount.Caption = ""
                BindViewErrors()
                PrepBadges()
                Dim AppType As String = RunInfo.Type
                Select Case AppType
                    Case "Scheduler"
                        SchedulerPostProcessing()
                        If RunInfo.SchedulerJob.Schedule IsNot Nothing Then
                            If Not RunInfo.SchedulesThatRan.Contains(RunInfo.SchedulerJob.Schedule) Then
                                Usage.SchedulesRan += 1
                                RunInfo.SchedulesThatRan.Add(RunInfo.SchedulerJob.Schedule)
                            End If

                            Dim FailedJobs As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions"))
                            If FailedJobs Is Nothing Then
                                FailedJobs = New List(Of String)
                            End If

                            If Not FailedJobs.Contains(RunInfo.SchedulerJob.Job.View & "||" & RunInfo.SchedulerJob.Job.JobName + "||" & DateTime.Now.ToString("M/d/yyyy hh:mm tt")) Then
                                If RunInfo.SchedulerJob.FailedJobValue = "" Then
                                    Usage.ExecutionsFailed += 1
                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Job Failed to execute, adding Failed Execution: " & RunInfo.SchedulerJob.Job.View & "\" & RunInfo.SchedulerJob.Job.JobName & "\" & DateTime.Now.ToString("M/d/yyyy hh:mm tt"), False, "", "Warning", 9040, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                                    FailedJobs.Add(RunInfo.SchedulerJob.Job.View & "||" & RunInfo.SchedulerJob.Job.JobName & "||" & DateTime.Now.ToString("M/d/yyyy hh:mm tt"))
                                    RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(FailedJobs)
                                    If RunInfo.ServiceProcess = True Then
                                        GetUpdatedCalendar(True)

                                        For al = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                            Dim IsRecurring As Boolean = False
                                            If RunInfo.SchedulerJob.Schedule.RecurrenceInfo IsNot Nothing AndAlso RunInfo.SchedulerJob.Schedule.IsException = False Then
                                                IsRecurring = True
                                            End If
                                            If IsRecurring = True Then
                                                If SchedulerDataStorage1.Appointments.Items(al).RecurrenceInfo Is Nothing Then
                                                    Continue For
                                                End If
                                                If SchedulerDataStorage1.Appointments.Items(al).RecurrenceInfo.Id = RunInfo.SchedulerJob.Schedule.RecurrenceInfo.Id Then
                                                    SchedulerDataStorage1.Appointments.Items(al).CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions")))
                                                    Exit For
                                                End If
                                            Else
                                                If SchedulerDataStorage1.Appointments.Items(al).Id = RunInfo.SchedulerJob.Schedule.Id Then
                                                    SchedulerDataStorage1.Appointments.Items(al).CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(RunInfo.SchedulerJob.Schedule.CustomFields("FailedExecutions")))
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    Else
                                        ExportCalendar()
                                    End If
                                End If
                            End If

                            If RunInfo.SchedulerJob.FailedJobValue <> "" Then
                                WriteLog(ProcessID, RunInfo.View.ViewName, "The Failed Execution: " & RunInfo.SchedulerJob.FailedJobValue & " did not run successfully.", False, "", "Error", 9041, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                            End If
                        End If
                        ProcASJob(True)
                    Case "VoV"

                        RunInfo.VoVQ.Jobs = New List(Of String)
                        RunVoVJob()
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' A non-web export sends attachments, then one email with a chosen subject, and runs the post
    ''' command and PowerShell steps only if the job had no errors. A web export sends only
    ''' SendWREmail.
    ''' </summary>
    Private Sub SchedulerPostProcessing()

        If RunInfo.WebExport = False Then

            RunInfo.SchedulerJob.Job.SendEmailAttachments()

            Dim BinSubject As String = ""
            ' Subject choice: a master job uses the job file name without extension plus " Master
            ' Job", so "Jobs\Nightly.job" gives "Nightly Master Job". Without a schedule the
            ' subject is just "Nightly"; otherwise it is the schedule's Subject.
            If RunInfo.MasterJob Then
                BinSubject = Path.GetFileNameWithoutExtension(RunInfo.SchedulerJob.Job.SSJobName) & " Master Job"

            Else
                If RunInfo.SchedulerJob.Schedule Is Nothing Then
                    BinSubject = Path.GetFileNameWithoutExtension(RunInfo.SchedulerJob.Job.SSJobName)
                Else

                    BinSubject = RunInfo.SchedulerJob.Schedule.Subject
                End If
            End If

            RunInfo.SchedulerJob.Job.SendEmail(BinSubject, RunInfo.SchedulerJob.Job.View, RunInfo.SchedulerJob.HadErrors, RunInfo.SchedulerJob.ErrorList)
            ' Post-processing runs only after an error-free job, and only after the email has been
            ' sent.
            If RunInfo.SchedulerJob.HadErrors = False Then
                RunInfo.SchedulerJob.Job.PostCommandProcessing()
                RunInfo.SchedulerJob.Job.PostPowerShellProcessing()

            End If
        Else
            RunInfo.SchedulerJob.Job.SendWREmail()
        End If

    End Sub
End Class
End Namespace
