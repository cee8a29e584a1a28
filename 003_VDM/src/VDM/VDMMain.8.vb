' Decides how the main form starts up from the arguments in vdmCmdLineArgs. With no arguments it
' opens the interactive workspace. With arguments and bShortcutCreated set it opens the view named
' by the first argument. Otherwise the second argument selects an automated mode. The scheduler
' mode takes the appointments that fall in a one-minute window, stamps a read time on each one
' that qualifies, copies that stamp into SchedulerDataStorage1, and queues job executions on
' vdmTaskThread.SchedulerQueue. Option Compare Text makes every string comparison here
' case-insensitive, including the mode switch and the view and execution name matches.
Option Compare Text

Imports VDM.Common.Definitions
Imports VDM.DataAccess
Imports VDM.Common
Imports DevExpress.XtraScheduler

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Methods"


    ''' <summary>
    ''' Reads vdmCmdLineArgs and bShortcutCreated, so both must be filled before this runs. In the
    ''' automated branch, index 1 is always read and the scheduler mode also reads index 3, with no
    ''' count check before either access.
    ''' </summary>
    Private Sub ExecuteCommandLineArguments()

        ' Having no arguments means a normal interactive launch, so the connections and file tree
        ' are reset and the home ribbon page is shown.
        If vdmCmdLineArgs.Count() = 0 Then
            ' Show app
            Me.WindowState = FormWindowState.Maximized
            CVDMTask.LogMessage(vdmLogThread, "", "Launching VDM application", False, "", "0", 10021, CVDMConnections.ReturnConnection(CVDMConnections.SelectedConnection))
            ' MultipleDatabase is set and the connection list and file tree are emptied before
            ' PrepareToPopulateTablesAndFields runs, so population starts from an empty state.
            vdmDataModel.MultipleDatabase = True
            CVDMConnections.Clear()
            tvFiles.Nodes.Clear()

            PrepareToPopulateTablesAndFields()
            Me.RibbonControl.SelectedPage = homeRibbonPage
            RibbonPageGroupTablesAndFields.Visible = False

            EnableTimers()

            ' When LoadInsights is set, the main form is hidden and the Insights form is brought
            ' up in its place; the timers started above keep running.
            If vdmDataModel.LoadInsights Then
                Me.Hide()
                My.Forms.Insights.Show()
                My.Forms.Insights.BringToFront()
            End If

        ElseIf vdmCmdLineArgs.Count() > 0 And bShortcutCreated Then
            'Created shortcut in the SendTo location, open the view

            CVDMTask.LogMessage(vdmLogThread, "", "Shortcut created", False, "", "0", 10020, CVDMConnections.ReturnConnection(CVDMConnections.SelectedConnection))
            ' For a shortcut launch the first argument is treated as the view to open, and the
            ' mode switch below is skipped entirely.
            PrepareToPopulateTablesAndFields()
            OpenView(vdmCmdLineArgs(0), False)

        Else

            'Process command line arguments for automatic operation through MS Task Scheduler
            CVDMTask.LogMessage(vdmLogThread, "", "Launching with Args", False, "", "0", 10005, CVDMConnections.ReturnConnection(CVDMConnections.SelectedConnection))
            ' Only the second argument picks the mode, and matching is case-insensitive because of
            ' Option Compare Text; the first argument is not examined on this path.
            Dim ccaseStr As String = vdmCmdLineArgs(1)
            Select Case ccaseStr
                Case CVDMConvert.cArgAutoview
                    ' The last argument, wherever it falls, is compared with the anonymous marker.
                    ' Only the autoview mode uses it, to set ServiceProcess before the view runs.
                    If (vdmCmdLineArgs(vdmCmdLineArgs.Count() - 1) = CVDMConvert.cArgAnonymous) Then
                        vdmTaskThread.ServiceProcess = True
                    End If
                    Me.WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    ExecuteCommandView()
                Case CVDMConvert.cArgAutomaster
                    Me.WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    ExecuteCommandViewMS()
                ' Runs the same routine as the automaster mode, but sets TaskProcess first and
                ' leaves the window state untouched.
                Case CVDMConvert.cArgProcessMaster
                    vdmTaskThread.TaskProcess = True
                    ExecuteCommandViewMS()
                Case CVDMConvert.cArgAPIJob
                    ' API jobs run with the form hidden, unlike the API view mode further down,
                    ' which maximises it.
                    Me.Visible = False
                    ExecuteAPIView()
                Case CVDMConvert.cArgScheduler
                    ' Counts one scheduler call per launch in this mode; SchedulesAdded and the
                    ' execution counters are incremented further down, per schedule and per queued
                    ' job.
                    vdmLicenseUsage.SchedulerServiceCall += 1
                    Me.WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    PrepareToPopulateTablesAndFields()
                    ' ServiceProcess, Schedule and SingleExportCalendar stay set for the whole
                    ' appointment loop; SingleExportCalendar is cleared again once the loop ends.
                    vdmTaskThread.ServiceProcess = True
                    vdmTaskThread.Schedule = True
                    CVDMUtils.HideSlideBar()
                    ' The fourth argument is converted with CDate, which follows the current
                    ' culture, and defines a one-minute window. An argument of 08:00 fetches the
                    ' appointments that overlap 08:00 to 08:01.
                    Dim appointments As AppointmentBaseCollection = ASScheduler.DataStorage.GetAppointments(New TimeInterval(CDate(vdmCmdLineArgs(3)), New TimeSpan(0, 1, 0)))
                    vdmTaskThread.SingleExportCalendar = True
                    Dim i As Integer
                    'Process schedules

                    For Each Schedule As DevExpress.XtraScheduler.Appointment In appointments
                        ' An occurrence of a series keeps its series-level data on its
                        ' RecurrencePattern. An exception occurrence is handled like a single
                        ' appointment and reads its own fields.
                        Dim RecurrenceFound As Boolean = False
                        If Schedule.RecurrencePattern IsNot Nothing AndAlso Not Schedule.IsException Then
                            RecurrenceFound = True
                        End If

                        ' These values are first taken from the appointment itself; for a
                        ' recurring occurrence they are replaced at once from the pattern.
                        Dim SchedulerDateLogged As Date = Schedule.CustomFields(cReadDateLogged)
                        Dim FailedJobsList As List(Of String) = SchedulerInfo.ReadCustomField(Schedule.CustomFields(cReadFJobsList))
                        Dim MasterJobFailed As Boolean = GetAppointmentMasterJob(Schedule)
                        Dim SchedulerJobList As String = Schedule.CustomFields(cReadJobsList)

                        If RecurrenceFound Then
                            SchedulerDateLogged = Schedule.RecurrencePattern.CustomFields(cReadDateLogged)
                            FailedJobsList = SchedulerInfo.ReadCustomField(Schedule.RecurrencePattern.CustomFields(cReadFJobsList))
                            MasterJobFailed = GetAppointmentMasterJob(Schedule.RecurrencePattern, Schedule)
                            SchedulerJobList = Schedule.RecurrencePattern.CustomFields(cReadJobsList)
                        End If

                        ' A schedule with no job list cannot be run and is only logged. With a
                        ' list, one of two branches applies: a fresh run, or a re-run of failed
                        ' entries.
                        If SchedulerJobList IsNot Nothing Then
                            'In case of no Failed Jobs List, but only jobs, go through the jobs and process them
                            If Not IsDBNull(SchedulerDateLogged) AndAlso Not (SchedulerDateLogged >= Schedule.Start And SchedulerDateLogged <= Schedule.End) AndAlso Not MasterJobFailed Then
                                'Not Failed Jobs List stored in Schedule
                                vdmLicenseUsage.SchedulesAdded += 1
                                ' Reached when the last logged date lies outside this occurrence
                                ' and the master job has not failed. For an occurrence from 08:00
                                ' to 09:00, a logged date of 07:30 leads here, while 08:15 moves
                                ' on to the failed-jobs branch.
                                Dim SchedulerDate As Date = Date.Now
                                '' start multiple runs ''

                                If Not RecurrenceFound Then
                                    'Single schedule
                                    'add reads
                                    Dim LocReadsList As List(Of Date) = SchedulerInfo.ReadCustomField(Schedule.CustomFields(cReadSRead))
                                    ' If no reads have been stored yet, the list starts empty, so
                                    ' the first run records a single timestamp.
                                    If LocReadsList Is Nothing Then
                                        LocReadsList = New List(Of Date)
                                    End If
                                    LocReadsList.Add(SchedulerDate)
                                    ' The read list is serialised back onto the appointment
                                    ' fetched above. That appointment is a separate reference from
                                    ' the storage item updated next.
                                    Schedule.CustomFields(cReadSRead) = SchedulerInfo.SetCustomField(LocReadsList)

                                    ' Looks for the storage item with the same Id and writes a
                                    ' copy of the updated reads into it. The scan stops at the
                                    ' first match; if nothing matches, no storage item is changed.
                                    For i = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                        If SchedulerDataStorage1.Appointments.Items(i).Id = Schedule.Id Then
                                            'Update Schedule : save reads in project file
                                            SchedulerDataStorage1.Appointments.Items(i).CustomFields(cReadSRead) =
                                              SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(Schedule.CustomFields(cReadSRead)))
                                            Exit For
                                        End If
                                    Next
                                    ' ServiceApmnts and ScheduleTimes both grow by one per run, so
                                    ' entries at the same position belong together.
                                    vdmTaskThread.ServiceApmnts.Add(Schedule)
                                Else

                                    ' For a series, reads are kept on the pattern, so every
                                    ' occurrence adds to one shared list.
                                    Dim LocReadsList As List(Of Date) = SchedulerInfo.ReadCustomField(Schedule.RecurrencePattern.CustomFields(cReadSRead))
                                    If LocReadsList Is Nothing Then
                                        LocReadsList = New List(Of Date)
                                    End If
                                    LocReadsList.Add(SchedulerDate)
                                    Schedule.RecurrencePattern.CustomFields(cReadSRead) = SchedulerInfo.SetCustomField(LocReadsList)

                                    ' Storage items are matched on RecurrenceInfo.Id, and items
                                    ' without recurrence info are skipped. Only the first matching
                                    ' series item receives the reads.
                                    For i = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                        If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo IsNot Nothing Then
                                            If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Id = Schedule.RecurrenceInfo.Id Then
                                                'Update Schedule : save reads in project file
                                                SchedulerDataStorage1.Appointments.Items(i).CustomFields(cReadSRead) = SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(Schedule.RecurrencePattern.CustomFields(cReadSRead)))
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    ' The pattern, not the occurrence, is recorded, matching the
                                    ' Schedule given to the queued jobs below.
                                    vdmTaskThread.ServiceApmnts.Add(Schedule.RecurrencePattern)
                                End If

                                ' The same Date.Now value is used for the stored read, this list
                                ' entry and the log message, so all three agree.
                                vdmTaskThread.ScheduleTimes.Add(SchedulerDate)

                                CVDMTask.LogMessage(vdmLogThread, "", "New Schedule, Jobs Run" &
                                                    Schedule.Subject & ":" & SchedulerDate, False, "", "0", 9050, CVDMConnections.ReturnConnection(CVDMConnections.SelectedConnection))

                                ' The job list holds pipe-separated job names. For example, "A|B"
                                ' opens job A and then job B, and each is processed in full.
                                Dim JobListArray As String() = SchedulerJobList.Split(New Char() {"|"c})
                                For Each JobName As String In JobListArray
                                    Dim SchedulerJob As New SchedulerJob
                                    SchedulerJob.Open(JobName)
                                    ' A master email is registered once for each job in the list
                                    ' each time this branch runs.
                                    If SchedulerJob.SendMasterEmail Then
                                        vdmTaskThread.AddMasterEmail(JobName, SchedulerJob.Email, SchedulerJob.EmailTo, SchedulerJob.EmailCC, SchedulerJob.MailSubject, SchedulerJob.MailBody)
                                    End If
                                    'JobList Open only view to process job 
                                    For Each View As SchedulerView In SchedulerJob.Views
                                        ' Every enabled execution of every enabled view is queued;
                                        ' disabled views and executions are skipped without any
                                        ' log entry.
                                        If View.Enabled Then
                                            For Each JobTask As SchedulerExecution In View.Executions
                                                If JobTask.Enabled Then
                                                    Dim SchedulerQueueJob As New ASQueueJob
                                                    SchedulerQueueJob.Job = JobTask
                                                    ' The queue entry carries the owning job name and a
                                                    ' schedule name, so it can be traced back to both.
                                                    SchedulerQueueJob.Job.SSJobName = JobName
                                                    ' Queue entries for a series point at the pattern
                                                    ' and are flagged IsRecurrence, so later handling
                                                    ' works against the series rather than the single
                                                    ' occurrence.
                                                    If RecurrenceFound Then
                                                        SchedulerQueueJob.Job.ScheduleName = Schedule.RecurrencePattern.Subject
                                                        SchedulerQueueJob.Schedule = Schedule.RecurrencePattern
                                                        SchedulerQueueJob.IsRecurrence = True
                                                    Else
                                                        SchedulerQueueJob.Job.ScheduleName = Schedule.Subject
                                                        SchedulerQueueJob.Schedule = Schedule
                                                    End If
                                                    vdmTaskThread.SchedulerQueue.Jobs.Add(SchedulerQueueJob)
                                                    ' ExecutionsAdded counts fresh executions; re-queued
                                                    ' failures use FailedExecutionsAdded instead.
                                                    vdmLicenseUsage.ExecutionsAdded += 1
                                                    CVDMTask.LogMessage(vdmLogThread, "", "Adding Job " & JobTask.JobName, False, "", "0", 6021, CVDMConnections.ReturnConnection(CVDMConnections.SelectedConnection))
                                                End If
                                            Next
                                        End If
                                    Next
                                Next

                            ElseIf FailedJobsList IsNot Nothing AndAlso FailedJobsList.Count > 0 AndAlso Not MasterJobFailed Then
                                'Failed Jobs List Exists
                                vdmLicenseUsage.SchedulesAdded += 1
                                'At least one job from FailedJobList is to be processed
                                For i = 0 To FailedJobsList.Count - 1
                                    ' Each failed entry is pipe-separated: element 0 is the view
                                    ' name, element 1 the execution name and element 2 the failure
                                    ' date. For example, "ViewA|Exec1|<time>" targets execution
                                    ' Exec1 of view ViewA.
                                    Dim JobArr As String() = Split(FailedJobsList(i), "|")

                                    If JobArr.Count() > 0 Then
                                        ' The third element is converted to Date by implicit
                                        ' conversion, using the current culture.
                                        Dim FailedJobDate As Date = JobArr(2)

                                        ' Only failures inside this occurrence are re-run. For an
                                        ' occurrence from 08:00 to 09:00, a failure at 08:30
                                        ' qualifies and one at 09:30 is ignored.
                                        If FailedJobDate <= Schedule.End AndAlso FailedJobDate >= Schedule.Start Then
                                            'Failed Job list date between schedule start and end date
                                            'Add read to schedule

                                            Dim SchedulerDate As Date = Date.Now

                                            ' The read stamping is the same as in the fresh-run
                                            ' branch, but it happens once per qualifying failed
                                            ' entry. Two failures in the same window therefore add
                                            ' two reads and two ServiceApmnts entries.
                                            If Not RecurrenceFound Then
                                                'Single schedule
                                                'add reads
                                                Dim LocReadsList As List(Of Date) = SchedulerInfo.ReadCustomField(Schedule.CustomFields(cReadSRead))
                                                If LocReadsList Is Nothing Then
                                                    LocReadsList = New List(Of Date)
                                                End If
                                                LocReadsList.Add(SchedulerDate)
                                                Schedule.CustomFields(cReadSRead) = SchedulerInfo.SetCustomField(LocReadsList)

                                                ' Copies the reads into the storage item with the
                                                ' same Id so they persist, stopping at the first
                                                ' match.
                                                For j = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                                    If SchedulerDataStorage1.Appointments.Items(j).Id = Schedule.Id Then
                                                        'Update Schedule : save reads in project file
                                                        SchedulerDataStorage1.Appointments.Items(j).CustomFields(cReadSRead) =
                                                          SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(Schedule.CustomFields(cReadSRead)))
                                                        Exit For
                                                    End If
                                                Next
                                                vdmTaskThread.ServiceApmnts.Add(Schedule)
                                            Else
                                                Dim LocReadsList As List(Of Date) = SchedulerInfo.ReadCustomField(Schedule.RecurrencePattern.CustomFields(cReadSRead))
                                                If LocReadsList Is Nothing Then
                                                    LocReadsList = New List(Of Date)
                                                End If
                                                LocReadsList.Add(SchedulerDate)
                                                Schedule.RecurrencePattern.CustomFields(cReadSRead) = SchedulerInfo.SetCustomField(LocReadsList)

                                                ' Series items are matched by RecurrenceInfo.Id, as
                                                ' in the fresh-run branch.
                                                For j = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                                    If SchedulerDataStorage1.Appointments.Items(j).RecurrenceInfo IsNot Nothing Then
                                                        If SchedulerDataStorage1.Appointments.Items(j).RecurrenceInfo.Id = Schedule.RecurrenceInfo.Id Then
                                                            'Update Schedule : save reads in project file
                                                            SchedulerDataStorage1.Appointments.Items(j).CustomFields(cReadSRead) =
                                                              SchedulerInfo.SetCustomField(SchedulerInfo.ReadCustomField(Schedule.RecurrencePattern.CustomFields(cReadSRead)))
                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                                vdmTaskThread.ServiceApmnts.Add(Schedule.RecurrencePattern)
                                            End If

                                            ' One schedule time is added per qualifying failed
                                            ' entry, kept in step with ServiceApmnts.
                                            vdmTaskThread.ScheduleTimes.Add(SchedulerDate)

                                            ' Every job in the schedule's list is reopened for
                                            ' each failed entry, and its master email is
                                            ' registered again each time.
                                            Dim JobListArray As String() = SchedulerJobList.Split(New Char() {"|"c})
                                            For Each JobName As String In JobListArray
                                                Dim SJob As New SchedulerJob
                                                SJob.Open(JobName)
                                                If SJob.SendMasterEmail Then
                                                    vdmTaskThread.AddMasterEmail(JobName, SJob.Email, SJob.EmailTo, SJob.EmailCC, SJob.MailSubject, SJob.MailBody)
                                                End If
                                                For Each view As SchedulerView In SJob.Views
                                                    If view.Enabled Then
                                                        ' The view name must equal the failed entry's first
                                                        ' element, ignoring case.
                                                        If view.View = JobArr(0) Then
                                                            For Each JobTask As SchedulerExecution In view.Executions
                                                                If JobTask.Enabled Then
                                                                    ' Only the execution named in the second element is
                                                                    ' queued; the Exit For below stops after the first
                                                                    ' enabled match in that view.
                                                                    If JobTask.JobName = JobArr(1) Then
                                                                        Dim SchedulerQueueJob As New ASQueueJob
                                                                        SchedulerQueueJob.Job = JobTask
                                                                        SchedulerQueueJob.Job.SSJobName = JobName
                                                                        If RecurrenceFound Then
                                                                            SchedulerQueueJob.Job.ScheduleName = Schedule.RecurrencePattern.Subject
                                                                            SchedulerQueueJob.Schedule = Schedule.RecurrencePattern
                                                                            SchedulerQueueJob.IsRecurrence = True
                                                                        Else
                                                                            SchedulerQueueJob.Job.ScheduleName = Schedule.Subject
                                                                            SchedulerQueueJob.Schedule = Schedule
                                                                        End If
                                                                        ' The raw failed entry travels with the queue job,
                                                                        ' tying the re-run to the exact failure it replaces.
                                                                        SchedulerQueueJob.FailedJobValue = FailedJobsList(i)
                                                                        vdmTaskThread.SchedulerQueue.Jobs.Add(SchedulerQueueJob)
                                                                        ' Counted separately from fresh executions so the
                                                                        ' usage figures tell re-runs apart.
                                                                        vdmLicenseUsage.FailedExecutionsAdded += 1
                                                                        CVDMTask.LogMessage(vdmLogThread, "", "Adding Job " & JobTask.JobName, False, "", "0", 6022, CVDMConnections.ReturnConnection(CVDMConnections.SelectedConnection))
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                Next
                                            Next
                                        End If
                                    End If
                                Next
                            End If

                        Else
                            ' A schedule without a job list is logged as misconfigured, and
                            ' neither its reads nor the queue are touched.
                            CVDMTask.LogMessage(vdmLogThread, "", Schedule.Subject & " is incorrectly configured", False, "", "0", 9152, CVDMConnections.ReturnConnection(CVDMConnections.SelectedConnection))
                        End If

                    Next
                    ' Resets the single-export flag and restores the slide bar that was hidden
                    ' before the loop; ServiceProcess and Schedule stay set.
                    vdmTaskThread.SingleExportCalendar = False
                    CVDMUtils.ShowSlideBar()
                    SetKeepNoView(False)
                ' Shows the workspace without the connection and file-tree reset done by a plain
                ' launch.
                Case CVDMConvert.cArgShow
                    Me.WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    PrepareToPopulateTablesAndFields()
                    EnableTimers()
                ' Same API routine as the API job mode, but with the form maximised and timers
                ' running.
                Case CVDMConvert.cArgAPIView
                    Me.WindowState = FormWindowState.Maximized
                    Me.BringToFront()
                    EnableTimers()
                    ExecuteAPIView()
                ' Only prepares the table and field population, with no window change and no
                ' timers started.
                Case CVDMConvert.cArgSQViewer
                    PrepareToPopulateTablesAndFields()
                ' An unrecognised mode repeats the plain interactive start-up and then calls
                ' OpenCommandLineView for the arguments given.
                Case Else
                    Me.WindowState = FormWindowState.Maximized
                    CVDMTask.LogMessage(vdmLogThread, "", "Launching VDM application", False, "", "0", 10021, CVDMConnections.ReturnConnection(CVDMConnections.SelectedConnection))
                    vdmDataModel.MultipleDatabase = True
                    CVDMConnections.Clear()
                    tvFiles.Nodes.Clear()

                    PrepareToPopulateTablesAndFields()
                    Me.RibbonControl.SelectedPage = homeRibbonPage
                    RibbonPageGroupTablesAndFields.Visible = False
                    EnableTimers()
                    If vdmDataModel.LoadInsights Then
                        Me.Hide()
                        My.Forms.Insights.Show()
                        My.Forms.Insights.BringToFront()
                    End If
                    OpenCommandLineView()
            End Select
        End If

    End Sub

#End Region
End Class
End Namespace
