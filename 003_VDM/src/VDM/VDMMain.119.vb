' Builds and drains the queue of scheduled jobs, and loads scheduler job files (.asj) into the
' editing screen. RunScheduler finds the schedules in a one-minute window and turns each one into
' ASQueueJob entries in SchedulerRunner.SchedulerQueue. It then calls RunSchedulerRun, which takes
' the next job, sends master email attachments once a job file's run is over, and starts the job.
' SchedulerRunner.LastJobRan, SchedulerQueue and JobMasterEmails are the state shared between
' these steps. OpenJobScheduler offers to save the open job, then OpenJobSchedulerProcess resets
' the lists and grids and fills them from the chosen file. Option Compare Text makes every string
' "=" here case-insensitive, including job file, view and execution name matches.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraScheduler

Namespace VDM
    Partial Public Class VDMMain
        Inherits DevExpress.XtraBars.Ribbon.RibbonForm

        ''' <summary>
        ''' Shows the whole loaded SchedulerJob; it is cleared at the start of each open and set
        ''' again at the end.
        ''' </summary>
        Friend WithEvents PropertyGridASJob As DevExpress.XtraVerticalGrid.PropertyGridControl

#Region " Jobscheduler "

        ''' <summary>
        ''' Read by OpenJobScheduler to decide whether to ask about saving before another file is
        ''' opened.
        ''' </summary>
        Private IsJobOpen As Boolean
        ''' <summary>
        ''' Both selection points are reset to Point.Empty on every open, so no old selection
        ''' carries over to the new file.
        ''' </summary>
        Private SelectionStartPoint As Point
        Private SelectionEndPoint As Point

#End Region

#Region " Scheduler Methods "

        ''' <summary>
        ''' Takes one job from the queue and starts it, or finishes the queue. When the job file
        ''' (SSJobName) differs from LastJobRan, the previous file's master email goes out first.
        ''' Attachments are therefore sent once per consecutive run of a file's executions. For
        ''' example, with a queue of A, A, B, A's mail is sent when B is taken.
        ''' </summary>
        Private Sub RunSchedulerRun(UseTimer As Boolean)
            If SchedulerRunner.SchedulerQueue.Jobs.Count > 0 Then
                TmrScheduler.Stop()
                SchedulerRunner.SchedulerJob = DirectCast(SchedulerRunner.SchedulerQueue.NextJob, ASQueueJob)
                ' NextJob can return Nothing even when Jobs.Count was above zero, so this case
                ' also ends the queue.
                If SchedulerRunner.SchedulerJob Is Nothing Then
                    SchedulerQueue_QueueComplete(UseTimer)
                Else
                    ' An empty LastJobRan means nothing has run yet in this sequence, so there is
                    ' no earlier file to send mail for.
                    If Not SchedulerRunner.LastJobRan = "" Then
                        If Not SchedulerRunner.LastJobRan = SchedulerRunner.SchedulerJob.Job.SSJobName Then
                            'Send attachments
                            'Sleep 2 seconds (avoid lock)
                            For Each e As MasterEmailFile In SchedulerRunner.JobMasterEmails
                                ' Only the first master email registered for the previous file is
                                ' sent, because of the Exit For.
                                If e.AsJobName = SchedulerRunner.LastJobRan Then
                                    System.Threading.Thread.Sleep(2000)
                                    SchedulerRunner.SendEmailAttachments(e.Email, SchedulerRunner.LastJobRan)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    ' This is updated only after the comparison above, so that comparison always
                    ' sees the previous job's file.
                    SchedulerRunner.LastJobRan = SchedulerRunner.SchedulerJob.Job.SSJobName
                    ' The count is Jobs.Count as it stands after NextJob has been called.
                    LblASInfo.Caption = "Running Job " & SchedulerRunner.SchedulerJob.Job.JobName & " of " & SchedulerRunner.SchedulerQueue.Jobs.Count
                    SchedulerQueue_JobStart(SchedulerRunner.SchedulerJob)
                End If
            Else
                ' The queue is empty, so the last file's pending attachments are sent before the
                ' queue is completed.
                If Not SchedulerRunner.LastJobRan = "" Then
                    'Send attachments only if no more jobs (avoid lock)
                    For Each e As MasterEmailFile In SchedulerRunner.JobMasterEmails
                        If e.AsJobName = SchedulerRunner.LastJobRan Then
                            System.Threading.Thread.Sleep(2000)
                            SchedulerRunner.SendEmailAttachments(e.Email, SchedulerRunner.LastJobRan)
                            Exit For
                        End If
                    Next
                End If
                SchedulerQueue_QueueComplete(UseTimer)
            End If
        End Sub

        ''' <summary>
        ''' Starts the next queued job directly. Unlike RunSchedulerRun, it sends no attachments and
        ''' does not update LastJobRan or the caption.
        ''' </summary>
        Private Sub SchedulerQueue_JobComplete(UseTimer As Boolean)
            If SchedulerRunner.SchedulerQueue.Jobs.Count > 0 Then
                SchedulerRunner.SchedulerJob = DirectCast(SchedulerRunner.SchedulerQueue.NextJob, ASQueueJob)
                SchedulerQueue_JobStart(SchedulerRunner.SchedulerJob)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the queue from the scheduler storage. The window starts at SchedulerLastRun
        ''' with its seconds dropped and lasts one minute. For example, a last run at 10:42:37 gives
        ''' a window of 10:42:00 to 10:43:00. Every appointment in that window adds jobs to the
        ''' queue, and then the queue is run.
        ''' </summary>
        Private Sub RunScheduler(Optional UseTimer As Boolean = True)

            Try
                WriteAudit(CurrentUserName, "", "Reconstructing scheduled tasks from schedules", False, "Scheduler", "SystemMessage", 6045, DBLogConnection.ReturnConnection(DBLogConnection.SelectedConnection))
                Dim ctime As DateTime = DateTime.Now
                ' The caption shows the current time plus one minute.
                LblASInfo.Caption = ctime.AddMinutes(1).ToString
                Dim interval As TimeInterval = New TimeInterval(New DateTime(SchedulerRunner.SchedulerLastRun.Year, SchedulerRunner.SchedulerLastRun.Month, SchedulerRunner.SchedulerLastRun.Day, SchedulerRunner.SchedulerLastRun.Hour, SchedulerRunner.SchedulerLastRun.Minute, 0), New TimeSpan(0, 1, 0))
                If interval.Duration.TotalSeconds = 0 Then
                    Select Case 1
                        Case Else
                            interval = New TimeInterval(New DateTime(ctime.Year, ctime.Month, ctime.Day, ctime.Hour, ctime.Minute, 0), New TimeSpan(0, 1, 0))
                    End Select
                End If
                Dim Appointments As DevExpress.XtraScheduler.AppointmentBaseCollection = ASScheduler.DataStorage.GetAppointments(interval)
                If Appointments.Count > 0 Then
                    WriteAudit(CurrentUserName, "", Appointments.Count & " schedules to run", False, "", "SystemMessage", 6065, DBLogConnection.ReturnConnection(DBLogConnection.SelectedConnection))
                Else
                    WriteAudit(CurrentUserName, "", "No scheduled tasks", False, "", "SystemMessage", 6066, DBLogConnection.ReturnConnection(DBLogConnection.SelectedConnection))
                End If
                For Each apt As Appointment In Appointments
                    Dim IsRecurrence As Boolean = False
                    Dim ExecuteDate As Date
                    Dim ListOfJobs As List(Of String)
                    Dim RecurrenceCheckList As String
                    ' Occurrences of a series carry a RecurrencePattern. Exceptions are treated as
                    ' standalone appointments, so their own custom fields are used.
                    If Not apt.RecurrencePattern Is Nothing AndAlso Not apt.IsException Then
                        IsRecurrence = True
                    End If
                    ExecuteDate = CDate(apt.CustomFields("CheckDate"))
                    ListOfJobs = SchedulerInfo.ReadCustomField(apt.CustomFields("ListOfJobs"))
                    RecurrenceCheckList = apt.CustomFields("CheckList")
                    ' For a series, CheckDate, ListOfJobs and CheckList are read from the pattern.
                    ' These values replace the ones read from the occurrence just above.
                    If IsRecurrence Then
                        ExecuteDate = CDate(apt.RecurrencePattern.CustomFields("CheckDate"))
                        ListOfJobs = SchedulerInfo.ReadCustomField(apt.RecurrencePattern.CustomFields("ListOfJobs"))
                        RecurrenceCheckList = apt.RecurrencePattern.CustomFields("CheckList")
                    End If
                    ' If CheckDate lies outside this appointment's Start to End range, the full
                    ' run is queued. Otherwise only the ListOfJobs entries dated inside the range
                    ' are queued again. For example, with an appointment from 10:42 to 10:43: a
                    ' CheckDate of the previous day gives a full run, and a CheckDate of 10:42:10
                    ' queues only the listed entries.
                    If Not IsDBNull(ExecuteDate) AndAlso Not (ExecuteDate >= apt.Start And ExecuteDate <= apt.End) Then
                        VDMLicense.VDMUsage.SchedulesAdded += 1
                        If Not RecurrenceCheckList Is Nothing Then
                            ' CheckList is a "|"-separated list of job file paths, and each path
                            ' is opened as its own SchedulerJob. For example, "a.asj|b.asj" gives
                            ' two files.
                            Dim CheckValues() As String = RecurrenceCheckList.Split("|")
                            For Each Jobs As String In CheckValues
                                Dim SchedulerJob As New SchedulerJob()
                                SchedulerJob.Open(Jobs)
                                ' The master email is registered under the file path.
                                ' RunSchedulerRun later matches it to LastJobRan through
                                ' AsJobName.
                                If SchedulerJob.SendMasterEmail Then
                                    SchedulerRunner.AddMasterEmail(Jobs, SchedulerJob.Email, SchedulerJob.EmailTo, SchedulerJob.EmailCC, SchedulerJob.MailSubject, SchedulerJob.MailBody)
                                End If
                                ' In a full run, every enabled execution of every enabled view is
                                ' queued, in file, view and execution order.
                                For Each tlView As SchedulerView In SchedulerJob.Views
                                    If tlView.Enabled Then
                                        For Each exe As SchedulerExecution In tlView.Executions
                                            If exe.Enabled Then
                                                Dim sjob As New ASQueueJob
                                                sjob.Job = exe
                                                ' SSJobName records which file the execution came
                                                ' from. RunSchedulerRun relies on it to group
                                                ' executions for the mail step.
                                                sjob.Job.SSJobName = Jobs
                                                ' For a series, both ScheduleName and Schedule refer
                                                ' to the pattern rather than to this single
                                                ' occurrence.
                                                If IsRecurrence Then
                                                    sjob.Job.ScheduleName = apt.RecurrencePattern.Subject
                                                    sjob.Schedule = apt.RecurrencePattern
                                                Else
                                                    sjob.Job.ScheduleName = apt.Subject
                                                    sjob.Schedule = apt
                                                End If
                                                SchedulerRunner.SchedulerQueue.Jobs.Add(sjob)
                                                VDMLicense.VDMUsage.ExecutionsAdded += 1
                                            End If
                                        Next
                                    End If
                                Next
                            Next
                        Else
                            ' A schedule due to run with no CheckList is logged and skipped, and
                            ' the other appointments are still processed.
                            WriteAudit(CurrentUserName, "", "Invalid scheduling - no value found for Custom Field CheckList - " & apt.Subject, False, "Scheduler", "SystemMessage", 6047, DBLogConnection.ReturnConnection(DBLogConnection.SelectedConnection))
                        End If
                    Else
                        If Not ListOfJobs Is Nothing Then
                            If ListOfJobs.Count > 0 Then
                                For od As Integer = 0 To ListOfJobs.Count - 1
                                    ' Each ListOfJobs entry is split into a view name at index 0,
                                    ' an execution name at index 1 and a date at index 2. For
                                    ' example, "Sales|Export|<date>" gives three parts.
                                    Dim JobCheck() As String = Split(ListOfJobs(od), "|")
                                    If JobCheck.Count > 0 Then
                                        Dim JobCheckDate As Date = CDate(JobCheck(2))
                                        ' Only entries whose date falls inside this occurrence's
                                        ' Start to End range are queued again.
                                        If JobCheckDate <= apt.End AndAlso JobCheckDate >= apt.Start Then
                                            Dim CheckValues() As String = RecurrenceCheckList.Split("|")
                                            For Each Jobs As String In CheckValues
                                                Dim SchedulerJob As New SchedulerJob()
                                                SchedulerJob.Open(Jobs)
                                                If SchedulerJob.SendMasterEmail Then
                                                    SchedulerRunner.AddMasterEmail(Jobs, SchedulerJob.Email, SchedulerJob.EmailTo, SchedulerJob.EmailCC, SchedulerJob.MailSubject, SchedulerJob.MailBody)
                                                End If
                                                For Each tlView As SchedulerView In SchedulerJob.Views
                                                    ' Only the enabled view whose name matches the
                                                    ' entry's view is searched.
                                                    If tlView.Enabled AndAlso tlView.View = JobCheck(0) Then
                                                        For Each exe As SchedulerExecution In tlView.Executions
                                                            ' Only an enabled execution whose name matches the
                                                            ' entry's execution name is queued.
                                                            If exe.Enabled AndAlso exe.JobName = JobCheck(1) Then
                                                                Dim sjob As New ASQueueJob
                                                                sjob.Job = exe
                                                                sjob.Job.SSJobName = Jobs
                                                                If IsRecurrence Then
                                                                    sjob.Job.ScheduleName = apt.RecurrencePattern.Subject
                                                                    sjob.Schedule = apt.RecurrencePattern
                                                                Else
                                                                    sjob.Job.ScheduleName = apt.Subject
                                                                    sjob.Schedule = apt
                                                                End If
                                                                ' The raw ListOfJobs entry is kept on the queued
                                                                ' job, so the rerun can be tied back to the entry
                                                                ' that caused it.
                                                                sjob.FailedJobValue = ListOfJobs(od)
                                                                SchedulerRunner.SchedulerQueue.Jobs.Add(sjob)
                                                                VDMLicense.VDMUsage.ExecutionsAdded += 1
                                                                ' Only the first execution with the matching name in
                                                                ' the view is queued.
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
                ' The queue is started without the timer once every appointment has been expanded.
                RunSchedulerRun(False)
            Catch ex As Exception
                WriteAudit(CurrentUserName, "", "Error reconstructing - " & ex.Message, False, "Scheduler", "Error", 7046, DBLogConnection.ReturnConnection(DBLogConnection.SelectedConnection))
                ' On an error, whatever was queued before the exception is still run.
                RunSchedulerRun(False)
            End Try
        End Sub

        ''' <summary>
        ''' Both offsets are zero, so this returns the view info's own bounds as a new rectangle.
        ''' </summary>
        Private Shared Function GetAppointmentBounds(ByVal viewInfo As DevExpress.XtraScheduler.Drawing.AppointmentViewInfo) As Rectangle
            Dim leftOffset As Integer = 0
            Dim rightOffset As Integer = 0
            Dim bounds As Rectangle = viewInfo.Bounds
            Return Rectangle.FromLTRB(bounds.Left - leftOffset, bounds.Y, bounds.Right + rightOffset, bounds.Bottom)
        End Function

        ''' <summary>
        ''' Fills the given bounds with the brush through the DevExpress graphics cache.
        ''' </summary>
        Private Shared Sub FillAppointmentRectangle(ByVal brush As Brush, ByVal cache As DevExpress.Utils.Drawing.GraphicsCache, ByVal bounds As Rectangle, ByVal percentage As Double)
            cache.FillRectangle(brush, New Rectangle(bounds.X, bounds.Y, bounds.Width, bounds.Height))
        End Sub

#End Region

#Region "Open Jobscheduler CA"

        ''' <summary>
        ''' VDMYesNoCancel reports the choice through its Response string. "Yes" saves and then
        ''' opens another file. "No" opens another file without saving. "Cancel" keeps the current
        ''' job open.
        ''' </summary>
        Private Sub OpenJobScheduler(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnOpenASJob.ItemClick
            If IsJobOpen Then
                Dim n As New VDMYesNoCancel
                n.LabelControl1.Text = "Save the currently open Scheduler?"
                n.YesNoType = "SaveJob"
                Dim dgrYesNoCancel As System.Windows.Forms.DialogResult = n.ShowDialog()
                Select Case n.Response
                    Case "Yes"
                        SaveJobScheduler()
                        OpenJobSchedulerProcess()
                    Case "No"
                        OpenJobSchedulerProcess()
                        IsJobOpen = False
                    Case "Cancel"
                        'Don't Open
                End Select
            Else
                OpenJobSchedulerProcess()
            End If
        End Sub

        ''' <summary>
        ''' The form is reset before the file dialog appears, and a new empty SchedulerJob is
        ''' created whatever the dialog returns. If the user cancels, the screen is left with a
        ''' blank job: no title, empty lists and disabled execution buttons.
        ''' </summary>
        Private Sub OpenJobSchedulerProcess()

            SelectionStartPoint = Point.Empty
            SelectionEndPoint = Point.Empty
            VDMLicense.VDMUsage.JobsOpened += 1
            SchedulerJob = Nothing
            Text = ""
            LstSchedulerViews.Items.Clear()
            LstExecutions.Items.Clear()
            PropertyGridAll.SelectedObject = Nothing
            PropertyGridASJob.SelectedObject = Nothing
            Dim SchedulerWizardForm As New SchedulerWizard
            OpenFileDialogAS.FileName = ""
            OpenFileDialogAS.InitialDirectory = AppConfig.AutoSchedulerDirectory
            ' The VDMFilter prefix is followed by a filter for .asj job files.
            OpenFileDialogAS.Filter = VDMFilter & "Job Files (*.asj)|*.asj"
            Dim dgOpenAS As System.Windows.Forms.DialogResult = OpenFileDialogAS.ShowDialog
            SchedulerJob = New SchedulerJob()
            Select Case dgOpenAS

                Case Windows.Forms.DialogResult.Cancel

                Case Else

                    ' A file is opened only if a name was chosen. The window title becomes that
                    ' file's name without its extension.
                    If Not OpenFileDialogAS.FileName = "" Then
                        SchedulerJob.Open(OpenFileDialogAS.FileName)
                        Text = Path.GetFileNameWithoutExtension(OpenFileDialogAS.FileName)
                    End If

            End Select

            ' Each view is listed with its checkbox set to its Enabled flag.
            For Each v As SchedulerView In SchedulerJob.Views
                LstSchedulerViews.Items.Add(v.View, v.Enabled)
            Next
            SchedulerWizardForm.Dispose()
            SchedulerWizardForm = Nothing
            Dim r As Boolean = LstSchedulerViews.Focus()
            ' The first listed view is found in SchedulerJob.Views by name and selected. It is
            ' shown in PropertyGridAll and stored in SchedulerViewJob, and its executions are
            ' listed. If two views share a name, the first one found wins.
            If LstSchedulerViews.Items.Count > 0 Then
                Dim o As Object = LstSchedulerViews.Items(0)
                For Each v As SchedulerView In SchedulerJob.Views

                    If Not o Is Nothing Then
                        If v.View = o.ToString Then

                            PropertyGridAll.SelectedObject = v

                            SchedulerViewJob = v
                            LstExecutions.Items.Clear()
                            For Each ex As SchedulerExecution In v.Executions
                                LstExecutions.Items.Add(ex.JobName, ex.Enabled)
                            Next
                            Exit For
                        End If
                    End If
                Next
                ' The first view's executions are listed, but none of them is shown as selected.
                LstExecutions.UnSelectAll()
            End If

                ' The execution buttons are enabled only when the job has at least one view to
                ' hold executions.
                If LstSchedulerViews.Items.Count = 0 Then
                    BtnAddSchedulerExecution.Enabled = False
                    BtnAddSchedulerExecutionWizard.Enabled = False
                    BtnCopySchedulerExecution.Enabled = False
                    BtnRemoveSchedulerExecution.Enabled = False
                    BtnEditExecutionWizard.Enabled = False
                    BtnBulkExecutionCreation.Enabled = False
                Else
                    BtnAddSchedulerExecution.Enabled = True
                    BtnAddSchedulerExecutionWizard.Enabled = True
                    BtnCopySchedulerExecution.Enabled = True
                    BtnRemoveSchedulerExecution.Enabled = True
                    BtnEditExecutionWizard.Enabled = True
                    BtnBulkExecutionCreation.Enabled = True
                End If

            ' The grid shows the job object whether it came from a file or is the blank job
            ' created above.
            PropertyGridASJob.SelectedObject = SchedulerJob

        End Sub
#End Region
    End Class
End Namespace
