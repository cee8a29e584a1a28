' Finishes scheduled-job runs on the main form and decides what the application does next.
' ProcASJob works through GlobalVars.RunInfo.SchedulerQueue one job per call, reporting to
' mcpJobRunObserver and sending notification emails when the job name changes. When the queue runs
' dry it calls CloseProcess, which branches on how the run was started. Service runs stamp
' completion times and release their appointments before exiting. Interface runs either reset the
' form or hand off to ResumeSchedulerTimer, which stamps the schedules that ran and arms the timer
' for the next whole minute. All state, including SchedulesThatRan, ServiceApmnts and the parallel
' ScheduleTimes list, lives in GlobalVars.RunInfo, and Option Compare Text makes every string
' comparison here case-insensitive.
Option Compare Text

Imports System.Net.Mail
Imports System.Drawing.Printing
Imports VDM.Models.Scheduler
Imports System.Threading
Imports VDM.Models
Imports System.Runtime.Intrinsics.X86


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Process Scheduled Jobs."
    ''' <summary>
    ''' Records that each schedule in SchedulesThatRan has finished, clears that list, optionally
    ''' resets the form, and then starts TmrASDelay so the next check fires at the start of the next
    ''' minute.
    ''' </summary>
    Private Sub ResumeSchedulerTimer(ByVal Reset As Boolean)
        Try
            Dim Time As Date
            For Each sched In GlobalVars.RunInfo.SchedulesThatRan
                sched.CustomFields("LastRun") = Date.Now
                ' The stored field is read back as a List(Of Date). When it yields Nothing, a new
                ' list is started with this completion and stored back through
                ' SchedulerInfo.SetCustomField.
                Dim CompletedTimes As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(sched.CustomFields("CompletedTimes"))
                If CompletedTimes Is Nothing Then
                    CompletedTimes = New List(Of Date)
                    CompletedTimes.Add(Date.Now)
                    sched.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(CompletedTimes)
                Else
                    CompletedTimes.Add(Date.Now)
                    sched.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(CompletedTimes)
                    ' The calendar is exported only in this branch, when the schedule already had
                    ' a completion list; a first completion is stored without an export here.
                    SchedulerVariables.ExportCalendar()
                End If
            Next
            ' Replacing the list means a later resume will not stamp these schedules a second
            ' time.
            GlobalVars.RunInfo.SchedulesThatRan = New List(Of DevExpress.XtraScheduler.Appointment)
            ' With Reset, the current job and run type are cleared and the report form is reset
            ' before the timer is re-armed.
            If Reset Then
                GlobalVars.RunInfo.SchedulerJob = New ASQueueJob
                GlobalVars.RunInfo.Type = ""
                ResetFormAll("report_form_reset")
            End If
            ' Truncates to the current minute and adds one, e.g. at 10:15:42 the target is
            ' 10:16:00, giving an interval of roughly 18000 ms; at exactly 10:15:00 it is 60000
            ' ms.
            Time = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, 0).AddMinutes(1)
            ' If the interval has come out non-positive, a warning is logged and the target is
            ' rebuilt from the current clock.
            If New DevExpress.XtraScheduler.TimeInterval(Date.Now, Time).Duration.TotalMilliseconds <= 0 AndAlso Time < Date.Now Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Negative interval detected(" & Time.ToString & "), adding additional minute.", False, "", "Warning", 6061, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                Time = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, 0).AddMinutes(1)
            End If
            LblASInfo.Caption = "Next Schedule Check: " & Time.ToString
            ' The interval is at most about one minute in milliseconds, so CInt cannot overflow.
            TmrASDelay.Interval = CInt(New DevExpress.XtraScheduler.TimeInterval(Date.Now, Time).Duration.TotalMilliseconds)
            TmrASDelay.Start()
            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavBarMain.SelectedItem = NavBarItemAutomation
            ' The size delta is zeroed before the bold font is built from the current one, then
            ' reapplied from the height scale.
            nbiAutoScheduler.Appearance.FontSizeDelta = 0
            nbiAutoScheduler.Appearance.Font = New Font(nbiAutoScheduler.Appearance.Font, FontStyle.Bold)
            nbiAutoScheduler.Appearance.FontSizeDelta = GetFontSizeDelta(CDbl(GlobalVars.heightscale))
            NavFrameAS.SelectedPage = NavPaneASSetup
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Next Schedule Check: " & Time.ToString, False, "", "Info", 6060, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error resuming Timer: " & ex.Message, False, "ResumeSchedulerTimer", "Error", 6040, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub
#Region "Job Process Ending Procedures."
    ''' <summary>
    ''' Picks the ending by run origin. SS or ServiceProcess runs exit the application, but only
    ''' ServiceProcess-without-SS runs release schedules first. A non-web MasterJob resets the form.
    ''' WebExport and TaskProcess runs exit. Any other run resumes the timer. MasterJob is tested
    ''' before WebExport, so a web master job exits.
    ''' </summary>
    Private Sub CloseProcess(ByVal Reset As Boolean)
        If GlobalVars.RunInfo.SS = True Or GlobalVars.RunInfo.ServiceProcess = True Then
            'Do this if process was called from service. This will release the schedules after process has completed.
            If GlobalVars.RunInfo.ServiceProcess = True AndAlso GlobalVars.RunInfo.SS = False Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Service call releasing schedules.", False, "", "Info", 6085, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                ' SingleExportCalendar stays True while the appointment edits below are made and
                ' is set back to False just before the single export at the end.
                GetUpdatedCalendar(True)
                GlobalVars.RunInfo.SingleExportCalendar = True
                ' k walks RunInfo.ScheduleTimes in step with SchedulesThatRan, so the second
                ' schedule that ran gets ScheduleTimes(1). It advances once per schedule even when
                ' no appointment matches.
                Dim k As Integer = 0
                Try
                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Prepping completion Times.", False, "", "Info", 9253, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    For Each i In GlobalVars.RunInfo.SchedulesThatRan
                        For x As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                            ' Recurring schedules are matched by RecurrenceInfo.Id, so the record
                            ' lands on the stored series rather than on an occurrence.
                            ' Non-recurring ones are matched by appointment Id. Only the first
                            ' match is updated.
                            If i.IsRecurring = True Then
                                If SchedulerDataStorage1.Appointments.Items(x).RecurrenceInfo Is Nothing Then Continue For
                                If SchedulerDataStorage1.Appointments.Items(x).RecurrenceInfo.Id <> i.RecurrenceInfo.Id Then Continue For
                                SchedulerDataStorage1.Appointments.Items(x).CustomFields("LastRun") = Date.Now
                                Dim CompletedTimes As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(SchedulerDataStorage1.Appointments.Items(x).CustomFields("CompletedTimes"))
                                If CompletedTimes Is Nothing Then CompletedTimes = New List(Of Date)
                                Dim CompletedStartTimes As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(SchedulerDataStorage1.Appointments.Items(x).CustomFields("CompletedStartTimes"))
                                If CompletedStartTimes Is Nothing Then CompletedStartTimes = New List(Of Date)
                                ' The start time and the completion time are appended together, so
                                ' both lists grow by one entry per completed run.
                                CompletedStartTimes.Add(GlobalVars.RunInfo.ScheduleTimes(k))
                                CompletedTimes.Add(Date.Now)
                                SchedulerDataStorage1.Appointments.Items(x).CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(CompletedTimes)
                                SchedulerDataStorage1.Appointments.Items(x).CustomFields("CompletedStartTimes") = SchedulerInfo.SetCustomField(CompletedStartTimes)
                                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Adding Completion Time(start time): " & i.Subject & ", " & GlobalVars.RunInfo.ScheduleTimes(k), False, "", "Info", 9052, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                Exit For
                            Else
                                If SchedulerDataStorage1.Appointments.Items(x).Id = i.Id Then
                                    SchedulerDataStorage1.Appointments.Items(x).CustomFields("LastRun") = Date.Now
                                    Dim CompletedTimes As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(SchedulerDataStorage1.Appointments.Items(x).CustomFields("CompletedTimes"))
                                    If CompletedTimes Is Nothing Then CompletedTimes = New List(Of Date)
                                    Dim CompletedStartTimes As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(SchedulerDataStorage1.Appointments.Items(x).CustomFields("CompletedStartTimes"))
                                    If CompletedStartTimes Is Nothing Then CompletedStartTimes = New List(Of Date)
                                    CompletedStartTimes.Add(GlobalVars.RunInfo.ScheduleTimes(k))
                                    CompletedTimes.Add(Date.Now)
                                    SchedulerDataStorage1.Appointments.Items(x).CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(CompletedTimes)
                                    SchedulerDataStorage1.Appointments.Items(x).CustomFields("CompletedStartTimes") = SchedulerInfo.SetCustomField(CompletedStartTimes)
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Adding Completion Time(start time): " & i.Subject & ", " & GlobalVars.RunInfo.ScheduleTimes(k), False, "", "Info", 9052, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                    Exit For
                                End If
                            End If
                        Next
                        k += 1
                    Next
                Catch ex As Exception
                    ' Any exception abandons the remaining schedules. The log shows the
                    ' ScheduleTimes entry that was being processed.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error Adding Completion Time: " & GlobalVars.RunInfo.ScheduleTimes(k) & ". " & ex.Message, False, "", "Error", 9251, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End Try
                'Removing scheduler job status so the process will not appear locked.
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Releasing Schedules.", False, "", "Info", 9254, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                ' ServiceApmnts is also paired index-for-index with ScheduleTimes, so the counter
                ' restarts at zero.
                k = 0
                Try
                    For Each apt In GlobalVars.RunInfo.ServiceApmnts
                        For x As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                            Dim recurring As Boolean = False
                            ' An appointment counts as recurring only when it has RecurrenceInfo
                            ' and is not an exception. Exceptions are matched by their own Id
                            ' below.
                            If apt.RecurrenceInfo Is Nothing = False AndAlso apt.IsException = False Then recurring = True
                            If recurring = True Then
                                If SchedulerDataStorage1.Appointments.Items(x).RecurrenceInfo Is Nothing Then Continue For
                                If SchedulerDataStorage1.Appointments.Items(x).RecurrenceInfo.Id <> apt.RecurrenceInfo.Id Then Continue For
                                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Releasing Schedule: " & SchedulerDataStorage1.Appointments.Items(x).Subject, False, "", "Info", 6086, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                'Added next lines to remove JobRun time from the RunningFromService Custom fields which should get the schedule locked on the process(user process).
                                Dim RunningFromService As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(SchedulerDataStorage1.Appointments.Items(x).CustomFields("RunningFromService"))
                                ' With no stored list, an empty list is written back, which leaves
                                ' the field holding an empty set of run times.
                                If RunningFromService Is Nothing Then
                                    RunningFromService = New List(Of Date)
                                Else
                                    ' List.Remove drops only the first entry equal to this run's
                                    ' scheduled time. If the time is not present, the list is
                                    ' written back unchanged.
                                    RunningFromService.Remove(GlobalVars.RunInfo.ScheduleTimes(k))
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Removing RunningFromService Runtime: " & apt.Subject & ", " & GlobalVars.RunInfo.ScheduleTimes(k), False, "", "Info", 9051, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                End If
                                SchedulerDataStorage1.Appointments.Items(x).CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(RunningFromService)
                                Exit For
                            Else
                                ' Same release as the recurring branch, but matched by appointment
                                ' Id for single appointments and exceptions.
                                If SchedulerDataStorage1.Appointments.Items(x).Id = apt.Id Then
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Releasing Schedule: " & SchedulerDataStorage1.Appointments.Items(x).Subject, False, "", "Info", 6086, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                    'Added next lines to remove JobRun time from the RunningFromService Custom fields which should get the schedule locked on the process(user process).
                                    Dim RunningFromService As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(SchedulerDataStorage1.Appointments.Items(x).CustomFields("RunningFromService"))
                                    If RunningFromService Is Nothing Then
                                        RunningFromService = New List(Of Date)
                                    Else
                                        RunningFromService.Remove(GlobalVars.RunInfo.ScheduleTimes(k))
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Removing RunningFromService Runtime: " & apt.Subject & ", " & GlobalVars.RunInfo.ScheduleTimes(k), False, "", "Info", 9051, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                    End If
                                    SchedulerDataStorage1.Appointments.Items(x).CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(RunningFromService)
                                    Exit For
                                End If
                            End If
                        Next
                        k += 1
                    Next
                Catch ex As Exception
                    ' As in the completion loop, the first failure stops releasing the remaining
                    ' appointments.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error Releasing Schedule: " & GlobalVars.RunInfo.ScheduleTimes(k) & ". " & ex.Message, False, "", "Error", 9252, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                End Try
                ' The calendar is exported once, after all completion and release edits, and the
                ' scheduler view is then refreshed.
                GlobalVars.RunInfo.SingleExportCalendar = False
                SchedulerVariables.ExportCalendar()
                ASScheduler.Refresh()
                ASScheduler.RefreshData()
            End If
            ' SS runs reach this point without any of the release steps, then exit just like
            ' service runs.
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Service Call Complete.", False, "", "Info", 9255, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            GlobalVars.CloseVDM = True
            Application.Exit()
        Else
            'Do this if the process was called from the user interface.
            If GlobalVars.RunInfo.MasterJob = True AndAlso GlobalVars.RunInfo.WebExport = False Then
                ' Clears the master-job flag and the current job so the next interface action
                ' starts from an empty run.
                GlobalVars.RunInfo.MasterJob = False
                GlobalVars.RunInfo.SchedulerJob = New ASQueueJob
                GlobalVars.RunInfo.Type = ""
                ResetFormAll("report_form_reset")
                LblASInfo.Caption = ""
                'Set Status message if calendar is read only.
                Select Case GlobalVars.RunInfo.CalendarStatus
                    Case "Calendar is Read Only (Service)"
                        LblASInfo.Caption = GlobalVars.RunInfo.CalendarStatus
                        DisableScheduleEdit()
                    Case "Calendar is Read Only (User)"
                        LblASInfo.Caption = GlobalVars.RunInfo.CalendarStatus
                        DisableScheduleEdit()
                    Case "Scheduler Service is Running"
                        LblASInfo.Caption = GlobalVars.RunInfo.CalendarStatus
                        DisableScheduleEdit()
                End Select
            ElseIf GlobalVars.RunInfo.WebExport = True Then
                GlobalVars.CloseVDM = True
                Application.Exit()
            ElseIf GlobalVars.RunInfo.TaskProcess = True Then
                GlobalVars.CloseVDM = True
                Application.Exit()
            Else
                ' Ordinary interface runs go back to waiting for the next minute's schedule check.
                ResumeSchedulerTimer(Reset)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Advances the queue by one job. The previous job is kept in ti so the observer and the email
    ''' step can report on it after SchedulerJob is replaced. When NextJob returns Nothing even
    ''' though Jobs.Count was positive, the run is finished just as for an empty queue.
    ''' </summary>
    Private Sub ProcASJob(ByVal Reset As Boolean)
        If GlobalVars.RunInfo.SchedulerQueue.Jobs.Count > 0 Then
            ' The scheduler timer is stopped only while jobs remain, so it cannot fire while a
            ' queued job is running.
            TmrScheduler.Stop()
            Dim ti As ASQueueJob = GlobalVars.RunInfo.SchedulerJob
            GlobalVars.RunInfo.SchedulerJob = CType(GlobalVars.RunInfo.SchedulerQueue.NextJob, ASQueueJob)
            If GlobalVars.RunInfo.SchedulerJob Is Nothing Then
                mcpJobRunObserver.Finished(ti)
                CloseProcess(Reset)
            Else
                ' The job before has run; an MCP run's observer records it and the job starting.
                mcpJobRunObserver.Advanced(ti)
                ' Emails are sent only when the job name changes from the last one run. For a
                ' queue of A, A, B, the notifications for A go out once, when B starts. Only the
                ' first notification whose AsJobName matches is sent.
                If GlobalVars.RunInfo.LastJobRan <> "" AndAlso GlobalVars.RunInfo.LastJobRan <> GlobalVars.RunInfo.SchedulerJob.Job.SSJobName Then
                    For Each Notification In GlobalVars.RunInfo.JobMasterEmails
                        If Notification.AsJobName = GlobalVars.RunInfo.LastJobRan Then
                            'Insert delay for email to avoid repeat issues.
                            Threading.Thread.Sleep(2000)
                            GlobalVars.RunInfo.SendEmailAttachments(Notification.Email, GlobalVars.RunInfo.LastJobRan, ti)
                            Exit For
                        End If
                    Next
                End If
                ' Saved before the job runs, so the next call can compare it with the following
                ' job's name.
                GlobalVars.RunInfo.LastJobRan = GlobalVars.RunInfo.SchedulerJob.Job.SSJobName
                ' The count is read after the current job was taken from the queue.
                LblASInfo.Caption = "Current Job: " & GlobalVars.RunInfo.SchedulerJob.Job.JobName & " Jobs in Queue: " & GlobalVars.RunInfo.SchedulerQueue.Jobs.Count
                mcpJobRunObserver.Started(GlobalVars.RunInfo.SchedulerJob)
                RunASJob(GlobalVars.RunInfo.SchedulerJob)
            End If
        Else
            ' On the empty-queue path, the last job's notification is sent with no job object. The
            ' marker "!!MasterJobs!!" is stripped before comparing, so an entry
            ' "!!MasterJobs!!Daily" matches LastJobRan "Daily".
            If GlobalVars.RunInfo.LastJobRan <> "" Then
                For Each Notification In GlobalVars.RunInfo.JobMasterEmails
                    If Notification.AsJobName.Replace("!!MasterJobs!!", "") = GlobalVars.RunInfo.LastJobRan Then
                        'Insert delay for email to avoid repeat issues.
                        Threading.Thread.Sleep(2000)
                        GlobalVars.RunInfo.SendEmailAttachments(Notification.Email, GlobalVars.RunInfo.LastJobRan, Nothing)
                        Exit For
                    End If
                Next
            End If
            ' SchedulerJob still holds the last job that ran, so the observer is told the run
            ' finished with it.
            mcpJobRunObserver.Finished(GlobalVars.RunInfo.SchedulerJob)
            CloseProcess(Reset)
        End If
    End Sub

    ''' <summary>
    ''' Starts the next queued job with no timer stop, no emails and no observer calls. An empty
    ''' queue does nothing here and does not call CloseProcess.
    ''' </summary>
    Private Sub ProcMasterJob(ByVal Reset As Boolean)
        If GlobalVars.RunInfo.SchedulerQueue.Jobs.Count > 0 Then
            GlobalVars.RunInfo.SchedulerJob = CType(GlobalVars.RunInfo.SchedulerQueue.NextJob, ASQueueJob)
            RunASJob(GlobalVars.RunInfo.SchedulerJob)
        End If
    End Sub

#End Region
#End Region
End Class
