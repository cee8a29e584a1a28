' Provides the scheduler calendar actions of the main form: a right-click menu on the calendar
' that runs selected schedules, reruns failed executions, and clears failed or running execution
' records kept in appointment custom fields. Each field is looked up by the key CriptoDefault3
' returns for a setting; for a series occurrence that is not an exception, the recurrence
' pattern's field replaces the occurrence's own. Run actions open each named SchedulerJob, wrap
' its enabled executions as ASQueueJob items on SchedulerService.SchedulerQueue, then call
' LocalMasterRun once the queue holds jobs. Clear actions edit the decoded list, write it back to
' where it was read, then call WriteToEFile and RefreshScheduler. Option Compare Text makes every
' string = and <> here case-insensitive.
Option Compare Text

Imports DevExpress.XtraScheduler
Imports System.ComponentModel
Imports System.IO
Imports System.ServiceProcess
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Scheduler

    ''' <summary>
    ''' Subroutine used to run the schedule from the VDM Scheduler
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RunScheduleNow()
        Dim Appt As Appointment
        ' Each selected appointment is handled in turn; the RunNow counter rises once per
        ' appointment, not once per queued execution.
        For Each Appt In ASScheduler.SelectedAppointments
            VDMStats.SchedulesRunNow += 1

            ' The flag is True only for an occurrence of a series that is not an exception;
            ' exceptions and single appointments keep their own fields.
            Dim RecurrenceFlag As Boolean = False

            If Appt.RecurrencePattern IsNot Nothing Then
                If Not Appt.IsException Then
                    RecurrenceFlag = True
                End If
            End If
            'Get the AS Custom Field
            Dim SSName As String = Appt.CustomFields(CriptoDefault3(My.Settings.CustomFieldName))
            ' A series occurrence takes the list from the pattern, so every occurrence of one
            ' series queues the same exports.
            If RecurrenceFlag Then
                SSName = Appt.RecurrencePattern.CustomFields(CriptoDefault3(My.Settings.CustomFieldName))
            End If

            'Get the custom field value for the effected appointment
            If SSName IsNot Nothing Then
                ' The field holds export names joined by "|"; for example "A|B" opens job A,
                ' queues its executions, then does the same for B.
                For Each ExportName In SSName.Split("|"c)
                    'Get a node that is needed to open the scheduler
                    Dim CheckJob As New SchedulerJob
                    ' Open loads the named job; its Views and their Executions decide what is
                    ' queued below.
                    CheckJob.Open(ExportName)


                    ' The master email is registered once per export name, before any of that
                    ' export's executions are queued.
                    If CheckJob.SendMasterEmail Then
                        SchedulerService.AddMasterEmail(ExportName, CheckJob.Email, CheckJob.EmailTo, CheckJob.EmailCC, CheckJob.MailSubject, CheckJob.MailBody)
                    End If

                    ' Only executions that are enabled inside an enabled view are queued;
                    ' disabling either level skips them.
                    For Each SSView In CheckJob.Views
                        If SSView.Enabled Then
                            For Each SSExecution In SSView.Executions
                                If SSExecution.Enabled Then

                                    Dim ObjJob As New ASQueueJob

                                    'Hold a reference to the open state args so we can change them
                                    ObjJob.Job = SSExecution
                                    'Hold a reference to the job node object so we can reference the tree node on results if we need it
                                    ObjJob.Job.SSJobName = ExportName
                                    ' Series occurrences report under the pattern's subject and
                                    ' carry the pattern as their schedule, so results belong to
                                    ' the series rather than the single date.
                                    If RecurrenceFlag Then
                                        ObjJob.Job.ScheduleName = Appt.RecurrencePattern.Subject
                                        ObjJob.Schedule = Appt.RecurrencePattern
                                    Else
                                        ObjJob.Job.ScheduleName = Appt.Subject
                                        ObjJob.Schedule = Appt
                                    End If

                                    ' Jobs are only queued here; nothing runs until every selected
                                    ' appointment has been processed.
                                    SchedulerService.SchedulerQueue.Jobs.Add(ObjJob)
                                    VDMStats.ExecutionsAdded += 1
                                    ' Each queued execution is logged with code 9091 under the
                                    ' selected connection.
                                    WriteInfo(FileLogger, vbNullString, cVdm0004 & SSExecution.JobName, False, vbNullString, vbNullString, 9091, SolutionDestinations.ReturnConnection(SolutionDestinations.SelectedConnection))
                                End If
                            Next
                        End If
                    Next
                Next
            Else
                ' An appointment with no export field is logged with code 9153 and queues nothing.
                WriteInfo(FileLogger, vbNullString, Appt.Subject & cVdm0005, False, vbNullString, vbNullString, 9153, SolutionDestinations.ReturnConnection(SolutionDestinations.SelectedConnection))
            End If
        Next
        ' The run starts only when the queue holds at least one job; MasterJob and CalendarStatus
        ' are set first so they are in place when LocalMasterRun begins.
        If SchedulerService.SchedulerQueue.Jobs.Count > 0 Then
            SchedulerService.MasterJob = True
            SchedulerService.CalendarStatus = LblASInfo.Caption
            LocalMasterRun(False)
        End If
    End Sub

    ''' <summary>
    ''' Subroutine that will run the jobs that have failed on the selected dates.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RunFailedJob()
        Dim Appt As Appointment
        For Each Appt In ASScheduler.SelectedAppointments
            'get the failed jobs
            VDMStats.RunFailedExecutions += 1

            'Get the failed jobs
            Dim NodeFailedJobs As List(Of String)
            ' The failed-job field is decoded by SchedulerInfo.ReadCustomField into one string per
            ' failure.
            NodeFailedJobs = SchedulerInfo.ReadCustomField(Appt.CustomFields(CriptoDefault3(My.Settings.CustomFailedJobs)))
            Dim RecurrenceFlag As Boolean = False

            If Appt.RecurrencePattern IsNot Nothing Then
                If Not Appt.IsException Then
                    RecurrenceFlag = True
                End If
            End If
            ' For a series occurrence the pattern's list replaces the one read just above, which
            ' is then unused.
            If RecurrenceFlag Then
                NodeFailedJobs = SchedulerInfo.ReadCustomField(Appt.RecurrencePattern.CustomFields(CriptoDefault3(My.Settings.CustomFailedJobs)))
            End If

            ' A missing or empty list queues nothing for this appointment.
            If NodeFailedJobs IsNot Nothing AndAlso NodeFailedJobs.Count > 0 Then
                'see if the appointment has any failed at this date
                For i = 0 To NodeFailedJobs.Count - 1
                    ' Each entry is split on "#": part 0 is the view, part 1 the execution's job
                    ' name, part 2 the date of the failure; "V1#J1#<date>" therefore targets
                    ' execution J1 in view V1.
                    Dim FailedJob() As String = Split(NodeFailedJobs(i), "#")
                    If FailedJob.Count > 0 Then
                        Dim CurrentDate As Date = CDate(FailedJob(2))
                        ' A failure counts only when its date lies inside the appointment's Start
                        ' to End range, both ends included, so selecting one occurrence reruns
                        ' only the failures recorded within it.
                        If DateTime.Compare(CurrentDate, Appt.End) <= 0 AndAlso DateTime.Compare(CurrentDate, Appt.Start) >= 0 Then
                            ' The export names come from the same place as the failures: the
                            ' pattern for a series occurrence, otherwise the appointment's own field.
                            Dim ExportNames As String = If(RecurrenceFlag, Appt.RecurrencePattern.CustomFields(CriptoDefault3(My.Settings.CustomFieldName)), Appt.CustomFields(CriptoDefault3(My.Settings.CustomFieldName)))
                            ' The export names are split on "|" as in RunScheduleNow, and each job
                            ' is opened again for every matching failure entry.
                            For Each ExportName In ExportNames.Split("|"c)
                                Dim CheckJob As New SchedulerJob
                                CheckJob.Open(ExportName)

                                If CheckJob.SendMasterEmail Then
                                    SchedulerService.AddMasterEmail(ExportName, CheckJob.Email, CheckJob.EmailTo, CheckJob.EmailCC, CheckJob.MailSubject, CheckJob.MailBody)
                                End If
                                For Each SSView In CheckJob.Views
                                    If SSView.Enabled Then
                                        ' View and job names are compared case-insensitively under
                                        ' Option Compare Text.
                                        If SSView.View = FailedJob(0) Then
                                            For Each SSExecution In SSView.Executions
                                                If SSExecution.Enabled Then
                                                    If SSExecution.JobName = FailedJob(1) Then
                                                        Dim ObjJob As New ASQueueJob
                                                        'Hold a reference to the open state args so we can change them
                                                        ObjJob.Job = SSExecution
                                                        'Hold a reference to the job node object so we can reference the tree node on results if we need it
                                                        ObjJob.Job.SSJobName = ExportName
                                                        If RecurrenceFlag Then
                                                            ObjJob.Job.ScheduleName = Appt.RecurrencePattern.Subject
                                                            ObjJob.Schedule = Appt.RecurrencePattern
                                                        Else
                                                            ObjJob.Job.ScheduleName = Appt.Subject
                                                            ObjJob.Schedule = Appt
                                                        End If
                                                        ' The queued job keeps the raw failure entry text
                                                        ' alongside the execution it reruns.
                                                        ObjJob.FailedJobValue = NodeFailedJobs(i)
                                                        SchedulerService.SchedulerQueue.Jobs.Add(ObjJob)
                                                        VDMStats.FailedExecutionsAdded += 1
                                                        ' Only the first enabled execution with the matching
                                                        ' name in this view is queued for the entry.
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
        Next
        ' As in RunScheduleNow, the master run starts only when something was queued.
        If SchedulerService.SchedulerQueue.Jobs.Count > 0 Then
            SchedulerService.MasterJob = True
            SchedulerService.CalendarStatus = LblASInfo.Caption
            LocalMasterRun(False)
        End If
    End Sub

    ''' <summary>
    ''' Clear the failed executions from the scheduler for the selected dates
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearFailedExecutions()
        ' Any exception, such as an empty selection or a date part CDate cannot parse, ends the
        ' method silently, with nothing written back or refreshed.
        Try
            VDMStats.ClearedFailedExecutions += 1
            ' Only the first selected appointment is cleared, even when several are selected.
            Dim Appt As Appointment = ASScheduler.SelectedAppointments(0)
            Dim NodeFailedJobs As List(Of String)
            NodeFailedJobs = SchedulerInfo.ReadCustomField(Appt.CustomFields(CriptoDefault3(My.Settings.CustomFailedJobs)))
            Dim RecurrenceFlag As Boolean = False

            If Appt.RecurrencePattern IsNot Nothing Then
                If Not Appt.IsException Then
                    RecurrenceFlag = True
                End If
            End If
            If RecurrenceFlag Then
                NodeFailedJobs = SchedulerInfo.ReadCustomField(Appt.RecurrencePattern.CustomFields(CriptoDefault3(My.Settings.CustomFailedJobs)))
            End If


            If NodeFailedJobs IsNot Nothing AndAlso NodeFailedJobs.Count > 0 Then
                ' The loop runs backwards so RemoveAt does not shift entries still to be checked;
                ' removing index 3 of 5 leaves indexes 0 to 2 where they were.
                For i = NodeFailedJobs.Count - 1 To 0 Step -1

                    Dim FailedJob() As String = Split(NodeFailedJobs(i), "#")
                    If FailedJob.Count > 0 Then
                        Dim TempDate As Date = CDate(FailedJob(2))
                        ' Entries dated inside the appointment's inclusive Start to End range are
                        ' removed; failures on other dates in a series stay.
                        If DateTime.Compare(TempDate, Appt.End) <= 0 AndAlso DateTime.Compare(TempDate, Appt.Start) >= 0 Then
                            NodeFailedJobs.RemoveAt(i)
                        End If
                    End If
                Next
            End If
            ' The shortened list is encoded by SetCustomField and stored in the same field it came
            ' from, the pattern's for a series occurrence.
            If RecurrenceFlag Then
                Appt.RecurrencePattern.CustomFields(CriptoDefault3(My.Settings.CustomFailedJobs)) = SchedulerInfo.SetCustomField(NodeFailedJobs)
            Else
                Appt.CustomFields(CriptoDefault3(My.Settings.CustomFailedJobs)) = SchedulerInfo.SetCustomField(NodeFailedJobs)
            End If
            ' The change is saved to file before the calendar is redrawn.
            WriteToEFile()
            RefreshScheduler()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Subroutine that allows the user to clear the running exectuions for the selected dates
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearRuningExecutions()
        Try
            VDMStats.ClearRunningExecutions += 1
            Dim Appt As Appointment = ASScheduler.SelectedAppointments(0)
            ' Running executions are held as dates, read from the field named by the
            ' AppointmentRunningExecutions setting.
            Dim NodeRunningExecutions As List(Of Date)
            NodeRunningExecutions = SchedulerInfo.ReadCustomField(Appt.CustomFields(CriptoDefault3(My.Settings.AppointmentRunningExecutions)))
            Dim RecurrenceFlag As Boolean = False

            If Appt.RecurrencePattern IsNot Nothing Then
                If Not Appt.IsException Then
                    RecurrenceFlag = True
                End If
            End If

            If RecurrenceFlag Then
                NodeRunningExecutions = SchedulerInfo.ReadCustomField(Appt.RecurrencePattern.CustomFields(CriptoDefault3(My.Settings.AppointmentRunningExecutions)))
            End If
            'Get the running Executions
            If NodeRunningExecutions IsNot Nothing AndAlso NodeRunningExecutions.Count > 0 Then
                ' Same backwards removal as ClearFailedExecutions, so indexes stay valid while
                ' items are removed.
                For i = NodeRunningExecutions.Count - 1 To 0 Step -1

                    Dim TheDate As Date = NodeRunningExecutions(i)
                    ' A running record is removed when its date falls inside the appointment's
                    ' inclusive time range.
                    If DateTime.Compare(TheDate, Appt.End) <= 0 AndAlso DateTime.Compare(TheDate, Appt.Start) >= 0 Then
                        NodeRunningExecutions.RemoveAt(i)
                    End If

                Next
            End If
            If RecurrenceFlag Then
                Appt.RecurrencePattern.CustomFields(CriptoDefault3(My.Settings.AppointmentRunningExecutions)) = SchedulerInfo.SetCustomField(NodeRunningExecutions)
            Else
                Appt.CustomFields(CriptoDefault3(My.Settings.AppointmentRunningExecutions)) = SchedulerInfo.SetCustomField(NodeRunningExecutions)
            End If
            ' Saved, then redrawn; any exception above skips both without a message.
            WriteToEFile()
            RefreshScheduler()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Subroutine used to draw the Right Click Menu on the calendar
    ''' </summary>
    ''' <param name="sender">Sender object</param>
    ''' <param name="e">Argument</param>
    ''' <remarks></remarks>
    Private Sub DrawCalendarMenu(ByVal sender As Object, ByVal e As PopupMenuShowingEventArgs) Handles ASScheduler.PopupMenuShowing
        Dim BtnClear As SchedulerMenuItem
        Dim BtnRunNow As SchedulerMenuItem
        Dim BtnRunFailedJob As SchedulerMenuItem
        Dim BtnCleanFailedExecutions As SchedulerMenuItem
        Dim BtnClearFailedJobs As SchedulerMenuItem

        'default devEx options
        e.Menu.RemoveMenuItem(SchedulerMenuItemId.DeleteAppointment)
        e.Menu.RemoveMenuItem(SchedulerMenuItemId.EditSeries)
        ' This flag ensures the run items are added only once, however many appointments are
        ' selected.
        Dim ObjAvaibaleMenu As Boolean = False

        For Each ObjAppointment In ASScheduler.SelectedAppointments
            Dim NodeFailedJobs As List(Of String)
            NodeFailedJobs = SchedulerInfo.ReadCustomField(ObjAppointment.CustomFields(CriptoDefault3(My.Settings.CustomFailedJobs)))

            ' ProcessCustomFailedJobs decides whether the Run Failed Job item appears; for a
            ' series occurrence it is evaluated again with the pattern and the occurrence.
            Dim RetAvaibleMenu As Boolean = ProcessCustomFailedJobs(ObjAppointment)
            Dim RecurrenceFlag As Boolean = False

            If ObjAppointment.RecurrencePattern IsNot Nothing Then
                If Not ObjAppointment.IsException Then
                    RecurrenceFlag = True
                End If
            End If
            If RecurrenceFlag Then
                NodeFailedJobs = SchedulerInfo.ReadCustomField(ObjAppointment.RecurrencePattern.CustomFields(CriptoDefault3(My.Settings.CustomFailedJobs)))
                RetAvaibleMenu = ProcessCustomFailedJobs(ObjAppointment.RecurrencePattern, ObjAppointment)
            End If


            ' The run items depend only on the first selected appointment, because the flag is set
            ' on the first pass.
            If ObjAvaibaleMenu = False Then
                ObjAvaibaleMenu = True
                'Draw the Run Selected Schedule
                BtnRunNow = New SchedulerMenuItem(DevResources.Draw_Run_Selected, AddressOf RunScheduleNow)
                e.Menu.Items.Add(BtnRunNow)
                If RetAvaibleMenu = True Then
                    'Draw the process failed instances
                    BtnRunFailedJob = New SchedulerMenuItem(DevResources.Draw_Run_Failed_Job, AddressOf RunFailedJob)
                    e.Menu.Items.Add(BtnRunFailedJob)
                End If
            End If
            ' The clear-failed items appear only when VDMLicensed is False and this appointment
            ' has recorded failures.
            If NodeFailedJobs IsNot Nothing AndAlso NodeFailedJobs.Count > 0 AndAlso VDMLicensed = False Then
                For i = 0 To NodeFailedJobs.Count - 1
                    Dim FailedJob() As String = Split(NodeFailedJobs(i), "#")
                    If FailedJob.Count > 0 Then
                        Dim CurrentDate As Date = CDate(FailedJob(2))
                        ' The items are offered only when at least one failure date lies inside
                        ' the appointment's range, matching what ClearFailedExecutions would
                        ' remove.
                        If DateTime.Compare(CurrentDate, ObjAppointment.End) <= 0 AndAlso DateTime.Compare(CurrentDate, ObjAppointment.Start) >= 0 Then
                            BtnClearFailedJobs = New SchedulerMenuItem(DevResources.Draw_Remove_Failed_Job, AddressOf ClearFailedExecutions)
                            e.Menu.Items.Add(BtnClearFailedJobs)
                            BtnCleanFailedExecutions = New SchedulerMenuItem(DevResources.Draw_Remove_All_Failed_Jobs, AddressOf ClearFailedExecutions)
                            e.Menu.Items.Add(BtnCleanFailedExecutions)
                            ' Leaving the inner loop here adds the pair of items at most once for
                            ' this appointment.
                            Exit For
                        End If
                    End If
                Next

                ' The outer loop stops at the first appointment with a non-empty failure list, so
                ' later selections cannot add the items again.
                Exit For
            End If
        Next

        ' The clear-running item appears only when VDMLicensed is True, which
        ' OpenSchedulerCalendar sets after a failed calendar load.
        If VDMLicensed Then
            BtnClear = New SchedulerMenuItem(DevResources.Draw_Clear_Failed_Jobs, AddressOf ClearRuningExecutions)
            e.Menu.Items.Add(BtnClear)
        End If

    End Sub

    ''' <summary>
    ''' Opens the calendar file when the scheduler service is not running
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OpenSchedulerCalendar()
        ' The service status is read by the name GetSchedulerServiceName gives; the controller is
        ' disposed as soon as the status is read.
        Dim ServiceName As String = GetSchedulerServiceName()
        Dim ServiceRunning As Boolean
        Using ServiceCtl As New ServiceController(ServiceName)
            ServiceRunning = ServiceCtl.Status = ServiceControllerStatus.Running
        End Using
        ' Nothing happens when the calendar file does not exist.
        If File.Exists(SchedulerConfig.CalendarLocation & CalendarFileName) Then
            ' While the service is running the user only gets a message and the calendar is not
            ' opened here.
            If ServiceRunning Then
                XtraMessageBox.Show(DevResources.Calendar_Service_Running)
            Else
                Try
                    ' The stream opened for reading, with FileShare.ReadWrite so other processes
                    ' can still read and write, is kept in CalendarFileLock; if opening fails it
                    ' is logged with code 6047 and loading is still tried.
                    CalendarFileLock = New FileStream(SchedulerConfig.CalendarLocation & CalendarFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Catch ex As Exception
                    WriteInfo(FileLogger, vbNullString, cVdmCalendarOpenError, False, vbNullString, vbNullString, 6047, SolutionDestinations.ReturnConnection(SolutionDestinations.SelectedConnection))
                End Try
                Try
                    ' A failed load shows a message and sets VDMLicensed to True, which changes
                    ' the calendar menu built in DrawCalendarMenu.
                    LoadCalendar()
                Catch ex As Exception
                    XtraMessageBox.Show(DevResources.Calendar_Load_Failed)
                    VDMLicensed = True
                End Try
            End If
        End If
    End Sub

    Private Sub PropertyGridAll_CustomPropertyDescriptors(ByVal sender As Object, ByVal e As DevExpress.XtraVerticalGrid.Events.CustomPropertyDescriptorsEventArgs) Handles PropertyGridAll.CustomPropertyDescriptors
        If Me.LstExecutions.SelectedItems.Count > 1 Then
            ' With more than one execution selected, properties in the "vdm_task" category,
            ' matched case-insensitively, are hidden from the grid.
            e.Properties = New PropertyDescriptorCollection(e.Properties.OfType(Of PropertyDescriptor)().Where(Function(descriptor) descriptor.Category <> "vdm_task").ToArray)
        End If
    End Sub

    ''' <summary>
    ''' Sub used to Process the Checked Items event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub LstExecutions_ItemCheck(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ItemCheckEventArgs) Handles LstExecutions.ItemCheck
        ' With no item at the checked index there is no job name to match, so the check change is not stored.
        If LstExecutions.GetItem(e.Index) Is Nothing Then Exit Sub

        ' The first execution of CurrentNode whose job name matches the item text takes the new
        ' check state and the executions are saved straight away; later executions with the same
        ' name are left unchanged.
        For Each Exec In CurrentNode.Executions
            If Exec.JobName = LstExecutions.GetItem(e.Index).ToString Then
                Exec.Enabled = e.State
                SaveExecutions()
                Exit For
            End If
        Next
    End Sub
End Class
End Namespace
