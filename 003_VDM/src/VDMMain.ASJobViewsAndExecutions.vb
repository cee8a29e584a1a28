' Drives the auto-scheduler screen of the main form: opening, editing and saving a schedule job
' made of views that each hold executions, and turning due scheduler appointments into queued
' executions. OpenASJob loads a job into the view and execution lists and the property grids, and
' the add, copy and remove handlers then change the executions of SelectedASView, so a job must be
' opened or a view added before they run. Every edit calls SchedulerJobChanges, which sets
' ScheduleJobChanged and a trailing asterisk in the title until SaveScheduleJob clears both.
' SchedulerProc reads the appointments of a one-minute window, fills RunInfo.SchedulerQueue and
' hands off to ProcASJob. Option Compare Text makes the string = comparisons here, such as view
' paths and execution names, ignore case.
Option Compare Text

Imports System.IO

Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler

Imports VDM.Models.Scheduler

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Resets all job state and the lists before the dialog. ASJob is replaced by a new
    ''' SchedulerJob even when the dialog is cancelled, so a cancel leaves an empty, unnamed job in
    ''' place of the previous one.
    ''' </summary>
    Private Sub OpenASJob()

        p = Nothing
        p2 = Nothing
        ASJob = Nothing
        Text = ""
        LstSchedulerViews.Items.Clear()
        LstExecutions.Items.Clear()
        PropertyGridAll.SelectedObject = Nothing

        Dim AuditOpen As New SchedulerWizard
        OpenFileDialogAS.FileName = ""
        OpenFileDialogAS.InitialDirectory = VDMSettings.AutoSchedulerDirectory
        OpenFileDialogAS.Filter = ApplicationName & "Schedule Jobs (*.vdmj)|*.vdmj"
        Dim Res As DialogResult = OpenFileDialogAS.ShowDialog()
        ASJob = New SchedulerJob
        ' The job is read from disk and its name shown in the title only when a file was actually
        ' chosen; otherwise the fresh job stays unnamed and SaveScheduleJob will ask for a path.
        If Res <> DialogResult.Cancel AndAlso OpenFileDialogAS.FileName <> "" Then
            ASJob.Open(OpenFileDialogAS.FileName)
            PropertyGridASJob.SelectedObject = ASJob
            Text = Path.GetFileNameWithoutExtension(OpenFileDialogAS.FileName)
        End If
        ' Each view path becomes a list item whose check state mirrors the view's Enabled flag.
        For Each S In ASJob.Views
            LstSchedulerViews.Items.Add(S.View, S.Enabled)
        Next
        AuditOpen.Dispose()
        AuditOpen = Nothing
        LstSchedulerViews.Focus()
        ' The first view is matched back to its SchedulerView by path, becoming SelectedASView and
        ' the property grid object, and its executions fill the execution list with their Enabled
        ' state.
        If LstSchedulerViews.Items.Count > 0 Then
            Dim FirstView As Object = LstSchedulerViews.Items(0)
            For Each View In ASJob.Views
                If FirstView IsNot Nothing AndAlso View.View = FirstView.ToString Then
                    PropertyGridAll.SelectedObject = View
                    SelectedASView = View
                    LstExecutions.Items.Clear()
                    For Each Exec In View.Executions
                        LstExecutions.Items.Add(Exec.JobName, Exec.Enabled)
                    Next
                    Exit For
                End If
            Next
            ' Leaves no execution selected, so copy and remove need the user to pick one first.
            LstExecutions.UnSelectAll()
        End If
        ' The execution buttons are enabled only while at least one view exists, since their
        ' handlers work on SelectedASView.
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

    End Sub

    Private Sub BtnOpenASJob_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnOpenASJob.ItemClick
        ' Unsaved changes trigger a Yes/No/Cancel prompt; Cancel keeps the current job untouched.
        If ScheduleJobChanged = True Then
            Dim Res As DialogResult = ShowDevExpressYesNoCancelPrompt("Would you like to save changes to the current Job?", "Save Changes", MessageBoxIcon.Warning)
            Select Case Res
                Case DialogResult.Cancel
                    Exit Sub
                Case DialogResult.No
                    ' Choosing No drops the changes and clears the flag. Choosing Yes relies on
                    ' SaveScheduleJob to clear it; a cancelled save keeps the job open.
                    OpenASJob()
                    ScheduleJobChanged = False
                Case DialogResult.Yes
                    SaveScheduleJob()
                    ' SaveScheduleJob leaves ScheduleJobChanged set when its save dialog is
                    ' cancelled, so a still-set flag means the user backed out and the current job
                    ' must stay open.
                    If ScheduleJobChanged Then Exit Sub
                    OpenASJob()
                Case Else
            End Select
        Else
            OpenASJob()
        End If
    End Sub

    ''' <summary>
    ''' Starts the delay timer so it fires on the next whole minute. At 10:15:42.300, OneMinuteLater
    ''' is 10:16:00 and the interval is about 17,700 ms. Unchecking stops both the delay timer and
    ''' the scheduler timer and clears the caption.
    ''' </summary>
    Private Sub chkAutoSchedulerEnable_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkAutoSchedulerEnable.CheckedChanged
        If chkAutoSchedulerEnable.Checked = True Then
            RunInfo.Schedule = True
            Dim OneMinuteLater As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, 0).AddMinutes(1)
            Dim SchedulerDurationX As TimeInterval = New TimeInterval(DateTime.Now, OneMinuteLater)

            TmrASDelay.Interval = CInt(SchedulerDurationX.Duration.TotalMilliseconds)
            TmrASDelay.Start()
            LblASInfo.Caption = "Next Schedule Check: " & OneMinuteLater.ToString
        Else
            RunInfo.Schedule = False
            TmrASDelay.Stop()
            TmrScheduler.Stop()
            LblASInfo.Caption = ""
        End If
    End Sub

    ''' <summary>
    ''' Adds a view file to the selected job; the dialog result is ignored and only a non-empty file
    ''' name counts as a choice.
    ''' </summary>
    Private Sub BtnAddView_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddView.ItemClick
        OfdView.InitialDirectory = VDMSettings.DefaultViewDirectory
        OfdView.FileName = ""
        OfdView.Filter = ApplicationName & "Views (*.vdm; *.vdmv)|*.vdm; *.vdmv"
        OfdView.ShowDialog()
        If OfdView.FileName <> "" Then
            ' A view path already in the list is rejected with a message naming the file, so a job
            ' never lists the same view twice through this path.
            If LstSchedulerViews.Items.Contains(OfdView.FileName) = False Then
                Dim NewView As New SchedulerView
                NewView.View = OfdView.FileName
                ASJob.Views.Add(NewView)
                LstSchedulerViews.Items.Add(NewView.View, True)
                ' The new view becomes the selected one and SelectedASView, so the following
                ' execution edits go to it and the execution list starts empty.
                LstSchedulerViews.SelectedItem = NewView.View
                SelectedASView = NewView
                PropertyGridAll.SelectedObject = NewView
                LstExecutions.Items.Clear()
                SchedulerJobChanges()
                ' Refreshes the execution buttons with the same rule as OpenASJob.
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
            Else
                XtraMessageBox.Show(String.Format("The view {0} is already added to views!", Path.GetFileNameWithoutExtension(OfdView.FileName)))
            End If
        End If
    End Sub

    Private Sub LstSchedulerViews_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstSchedulerViews.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' Marks the job as unsaved; the asterisk after the file name in the title shows the state to
    ''' the user.
    ''' </summary>
    Private Sub SchedulerJobChanges()
        ScheduleJobChanged = True
        Text = Path.GetFileNameWithoutExtension(ASJob.Name) + "*"
    End Sub
    ''' <summary>
    ''' Clears the unsaved mark; called only after a save went through.
    ''' </summary>
    Private Sub SchedulerJobChangesSaved()
        ScheduleJobChanged = False
        Text = Path.GetFileNameWithoutExtension(ASJob.Name)
    End Sub

    ''' <summary>
    ''' Opens the wizard on a new execution preset with the selected view's path. Any result other
    ''' than Cancel counts as accepted, and the execution is added to SelectedASView, listed as
    ''' enabled and shown in the property grid.
    ''' </summary>
    Private Sub BtnAddSchedulerExecutionWizard_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddSchedulerExecutionWizard.ItemClick
        Dim AuditOpen As New SchedulerWizard
        AuditOpen.ASJob = New SchedulerExecution
        AuditOpen.ASJob.View = SelectedASView.View
        Dim Res As DialogResult = AuditOpen.ShowDialog()
        If Res <> DialogResult.Cancel Then
            SelectedASView.Executions.Add(AuditOpen.ASJob)
            LstExecutions.Items.Add(AuditOpen.ASJob.JobName, True)
            PropertyGridAll.SelectedObject = AuditOpen.ASJob
            SchedulerJobChanges()
        End If
        AuditOpen.Dispose()
        AuditOpen = Nothing
        GC.Collect()
    End Sub
    ''' <summary>
    ''' A job that already has a name is saved to that path; an unnamed job asks for a .vdmj path
    ''' first.
    ''' </summary>
    Private Sub SaveScheduleJob()
        If ASJob.Name <> "" Then
            ASJob.Save()
        Else
            sfdAutoScheduler.DefaultExt = "vdmj"
            sfdAutoScheduler.InitialDirectory = VDMSettings.AutoSchedulerDirectory
            sfdAutoScheduler.Filter = ApplicationName & "Schedule Jobs (*.vdmj)|*.vdmj"
            sfdAutoScheduler.FileName = ""
            Dim Res As DialogResult = sfdAutoScheduler.ShowDialog()
            ' Cancelling or giving no name returns before SchedulerJobChangesSaved, so
            ' ScheduleJobChanged stays set, which BtnOpenASJob_ItemClick relies on.
            If Res = DialogResult.Cancel OrElse sfdAutoScheduler.FileName = "" Then Exit Sub
            If Res <> DialogResult.Cancel Then
                If sfdAutoScheduler.FileName <> "" Then
                    ASJob.Name = sfdAutoScheduler.FileName
                    ASJob.Save()
                End If
            End If
        End If
        ' Reached only after ASJob.Save, so the asterisk and the flag are cleared together.
        SchedulerJobChangesSaved()
    End Sub
    Private Sub BtnSaveASJob_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSaveASJob.ItemClick
        SaveScheduleJob()
    End Sub

    ''' <summary>
    ''' New appointments default to a timed ten-minute slot: a start of 09:00 gives an end of 09:10.
    ''' </summary>
    Private Sub ASScheduler_InitNewAppointment(sender As Object, e As AppointmentEventArgs) Handles ASScheduler.InitNewAppointment
        WriteLog(ProcessID, "", "Initiate new scheduler appointment", False, "InitNewAppointment", "Info", 8046, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        e.Appointment.AllDay = False
        e.Appointment.End = e.Appointment.Start.AddMinutes(10)
    End Sub
    Private Sub SchedulerProc(Optional SetSecondsZero As Boolean = True)
        Try
            WriteLog(ProcessID, "", "Checking Schedule", False, "SchedulerProc", "Info", 6045, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Dim TimeNow As DateTime = DateTime.Now
            ' Shows the time one minute from now as the next check time.
            LblASInfo.Caption = TimeNow.AddMinutes(1).ToString
            Dim SchedulerDuration As TimeInterval
            ' The check window is the minute of the last scheduler run, truncated to whole minutes
            ' and one minute long: a last run of 14:07:35 gives 14:07:00 to 14:08:00.
            SchedulerDuration = New TimeInterval(New DateTime(RunInfo.SchedulerLastRun.Year, RunInfo.SchedulerLastRun.Month, RunInfo.SchedulerLastRun.Day, RunInfo.SchedulerLastRun.Hour, RunInfo.SchedulerLastRun.Minute, 0), New TimeSpan(0, 1, 0))

            If SchedulerDuration.Duration.TotalSeconds = 0 Then
                SchedulerDuration = New TimeInterval(New DateTime(TimeNow.Year, TimeNow.Month, TimeNow.Day, TimeNow.Hour, TimeNow.Minute, 0), New TimeSpan(0, 1, 0))
            End If
            ' Fetches every appointment in the window from the scheduler storage, including
            ' occurrences of recurring series.
            Dim ASSchedules As AppointmentBaseCollection = ASScheduler.DataStorage.GetAppointments(SchedulerDuration)

            If ASSchedules.Count > 0 Then
                WriteLog(ProcessID, "", ASSchedules.Count & " Schedules to run", False, "", "Info", 6065, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Else
                WriteLog(ProcessID, "", "No Schedules to run", False, "", "Info", 6066, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End If
            For Each Schedules In ASSchedules
                Dim IsRecurring As Boolean = False
                ' An occurrence of a series that is not an exception reads its LastRun,
                ' FailedExecutions and Jobs from the recurrence pattern, so these fields are
                ' shared by the whole series, while a single appointment or an exception uses its
                ' own fields.
                If Schedules.RecurrencePattern IsNot Nothing Then
                    If Schedules.IsException = False Then
                        IsRecurring = True
                    End If
                End If
                Dim ScheduleLastRun As DateTime = Schedules.CustomFields("LastRun")
                Dim ScheduleFailedExecutions As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(Schedules.CustomFields("FailedExecutions"))
                Dim ScheduleJobs As String = Schedules.CustomFields("Jobs")
                If IsRecurring = True Then
                    ScheduleLastRun = Schedules.RecurrencePattern.CustomFields("LastRun")
                    ScheduleFailedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(Schedules.RecurrencePattern.CustomFields("FailedExecutions"))
                    ScheduleJobs = Schedules.RecurrencePattern.CustomFields("Jobs")
                End If
                ' An appointment is queued in full only when its LastRun falls outside its own
                ' Start to End span, meaning it has not run in this occurrence. For an occurrence
                ' from 08:00 to 08:10, a LastRun of yesterday 08:05 queues it, while a LastRun of
                ' today 08:03 goes to the failed-execution branch.
                If Not (IsDBNull(ScheduleLastRun) OrElse (ScheduleLastRun >= Schedules.Start And ScheduleLastRun <= Schedules.End)) Then
                    If ScheduleJobs IsNot Nothing Then
                        ' Jobs holds job file paths separated by "|"; each path is opened as its
                        ' own SchedulerJob.
                        Dim Jobs() As String = ScheduleJobs.Split("|")
                        For Each Job In Jobs
                            Dim ScheduleJob As New SchedulerJob
                            ScheduleJob.Open(Job)
                            ' A job that sends a master email registers its mail settings with
                            ' RunInfo under its path.
                            If ScheduleJob.SendMasterEmail = True Then
                                RunInfo.AddMasterEmail(Job, ScheduleJob.Email, ScheduleJob.EmailTo, ScheduleJob.EmailCC, ScheduleJob.MailSubject, ScheduleJob.MailBody, ScheduleJob.AnalysisBridgitSettings, ScheduleJob.AIAnalysis)
                            End If
                            ' Only enabled executions of enabled views are queued. Each carries
                            ' the job path in SSJobName and the subject of the pattern or
                            ' appointment in ScheduleName, and the queue entry keeps that pattern
                            ' or appointment as its Schedule.
                            For Each View In ScheduleJob.Views
                                If View.Enabled Then
                                    For Each Exec In View.Executions
                                        If Exec.Enabled Then
                                            Dim ASQueueJob As New ASQueueJob
                                            ASQueueJob.Job = Exec
                                            ASQueueJob.Job.SSJobName = Job
                                            If IsRecurring = True Then
                                                ASQueueJob.Job.ScheduleName = Schedules.RecurrencePattern.Subject
                                                ASQueueJob.Schedule = Schedules.RecurrencePattern
                                            Else
                                                ASQueueJob.Job.ScheduleName = Schedules.Subject
                                                ASQueueJob.Schedule = Schedules
                                            End If
                                            RunInfo.SchedulerQueue.Jobs.Add(ASQueueJob)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        WriteLog(ProcessID, "", "Schedule has no jobs selected: " & Schedules.Subject, False, "SchedulerProc", "Info", 6047, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End If
                Else
                    ' Already-run occurrences only retry recorded failures. Each entry splits on
                    ' "||" into view path, execution name and execution time, and it is retried
                    ' only when that time lies within this occurrence.
                    If ScheduleFailedExecutions IsNot Nothing AndAlso ScheduleFailedExecutions.Count > 0 Then
                        For FailedExecution = 0 To ScheduleFailedExecutions.Count - 1
                            Dim FailedExecutionSplit() = Split(ScheduleFailedExecutions(FailedExecution), "||")
                            If FailedExecutionSplit.Count > 0 Then
                                Dim LastExecutionTime As DateTime = CDate(FailedExecutionSplit(2))
                                If LastExecutionTime <= Schedules.End AndAlso LastExecutionTime >= Schedules.Start Then
                                    Dim Jobs() As String = ScheduleJobs.Split("|")
                                    For Each Job In Jobs
                                        Dim ScheduleJob As New SchedulerJob
                                        ScheduleJob.Open(Job)
                                        If ScheduleJob.SendMasterEmail = True Then
                                            RunInfo.AddMasterEmail(Job, ScheduleJob.Email, ScheduleJob.EmailTo, ScheduleJob.EmailCC, ScheduleJob.MailSubject, ScheduleJob.MailBody, ScheduleJob.AnalysisBridgitSettings, ScheduleJob.AIAnalysis)
                                        End If
                                        For Each View In ScheduleJob.Views
                                            ' The failed entry is matched to an enabled view by
                                            ' path and then to an enabled execution by JobName.
                                            If View.Enabled AndAlso View.View = FailedExecutionSplit(0) Then
                                                For Each Exec In View.Executions
                                                    If Exec.Enabled AndAlso Exec.JobName = FailedExecutionSplit(1) Then
                                                        Dim ASQueueJob As New ASQueueJob
                                                        ASQueueJob.Job = Exec
                                                        ASQueueJob.Job.SSJobName = Job
                                                        If IsRecurring = True Then
                                                            ASQueueJob.Job.ScheduleName = Schedules.RecurrencePattern.Subject
                                                            ASQueueJob.Schedule = Schedules.RecurrencePattern
                                                        Else
                                                            ASQueueJob.Job.ScheduleName = Schedules.Subject
                                                            ASQueueJob.Schedule = Schedules
                                                        End If
                                                        ' The queue entry keeps the original failure string,
                                                        ' tying the retry to the entry that caused it.
                                                        ASQueueJob.FailedJobValue = ScheduleFailedExecutions(FailedExecution)
                                                        RunInfo.SchedulerQueue.Jobs.Add(ASQueueJob)
                                                        ' Only the first matching execution in a view is
                                                        ' queued for one failure entry.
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
            Next
            ' ProcASJob runs after the check and also from the error handler, so queued work is
            ' processed even when reading the schedule throws.
            ProcASJob(False)
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error Checking Schedule: " & ex.Message, False, "SchedulerProc", "Error", 7046, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            ProcASJob(False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a rectangle spanning the appointment's left, top, right and bottom, widened by
    ''' extraSpaceLeft and extraSpaceRight, which are both zero, so it equals viewInfo.Bounds.
    ''' </summary>
    Private Shared Function CalculateEntireAppointmentBounds(viewInfo As DevExpress.XtraScheduler.Drawing.AppointmentViewInfo) As Rectangle
        Dim appointmentBounds As System.Drawing.Rectangle = viewInfo.Bounds

        Dim extraSpaceLeft As Integer = 0
        Dim extraSpaceRight As Integer = 0

        Dim ratio As Double = viewInfo.Bounds.Width
        Return System.Drawing.Rectangle.FromLTRB(appointmentBounds.Left - extraSpaceLeft, appointmentBounds.Y, appointmentBounds.Right + extraSpaceRight, appointmentBounds.Bottom)
    End Function
    ''' <summary>
    ''' Fills the whole of bounds with brush C.
    ''' </summary>
    Private Shared Sub DrawBackGroundCore(C As Brush, cache As DevExpress.Utils.Drawing.GraphicsCache, bounds As Rectangle, completenessRatio As Double)
        cache.FillRectangle(C, New Rectangle(bounds.X, bounds.Y, bounds.Width, bounds.Height))
    End Sub
    Private Sub LstExecutions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstExecutions.SelectedIndexChanged
    End Sub
    Dim p2 As Point
    ''' <summary>
    ''' Shows the selected view in the property grid when the list gains focus. With nothing
    ''' selected, SelectedItem is Nothing, the ToString call throws, and the empty handler leaves
    ''' the grid as it was. SelectedASView is not changed here.
    ''' </summary>
    Private Sub LstSchedulerViews_Enter(sender As Object, e As EventArgs) Handles LstSchedulerViews.Enter
        Try
            For Each View In ASJob.Views
                If View.View = Me.LstSchedulerViews.SelectedItem.ToString Then
                    PropertyGridAll.SelectedObject = View
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAddSchedulerExecution_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddSchedulerExecution.ItemClick
        ' Any exception, for example when no view is selected, ends the click with its message
        ' and adds nothing.
        Try
            Dim NewJobName As String = NewExecutionName()
            Dim NewJob As New SchedulerExecution
            NewJob.JobName = NewJobName
            NewJob.View = SelectedASView.View
            ' Loads the view to copy its parameters into the new execution as starting values.
            Dim VI As ViewInfo = CustomView.LoadView(SelectedASView.View, False, True, Nothing)
            NewJob.Parameters = VI.Parameters
            SelectedASView.Executions.Add(NewJob)
            LstExecutions.Items.Add(NewJobName, True)
            SchedulerJobChanges()
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
    ' With three executions this gives "Execution4", or the next number no execution's name has.
    Private Function NewExecutionName() As String
        ' The comparison ignores case under Option Compare Text, and starting at Count + 1 fills
        ' gaps: with Execution1 and Execution4, n starts at 3, which is free, giving "Execution3".
        Dim n = SelectedASView.Executions.Count + 1
        While SelectedASView.Executions.Exists(Function(v) v.JobName = "Execution" & n)
            n += 1
        End While
        Return "Execution" & n
    End Function
    Private Sub BtnCopySchedulerExecution_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCopySchedulerExecution.ItemClick
        Try
            Dim NewJobName As String = NewExecutionName()
            ' Clones the execution at the list's selected index, which relies on the execution
            ' list order matching SelectedASView.Executions. With no selection, the index is -1,
            ' and the exception is swallowed, so nothing is added.
            Dim NewJob As SchedulerExecution = SelectedASView.Executions(LstExecutions.SelectedIndex).Clone
            NewJob.JobName = NewJobName
            SelectedASView.Executions.Add(NewJob)
            LstExecutions.Items.Add(NewJobName, True)
            SchedulerJobChanges()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected execution after a "Delete" confirmation that must answer exactly "Yes".
    ''' </summary>
    Private Sub BtnRemoveSchedulerExecution_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnRemoveSchedulerExecution.ItemClick
        Try
            If LstExecutions.SelectedIndex >= 0 Then
                Dim RemoveExec As New VDMYesNoMessageBox
                RemoveExec.LabelControl1.Text = "Are you sure you'd like to delete the selected execution?"
                RemoveExec.YesNoType = "Delete"
                RemoveExec.ShowDialog()
                If RemoveExec.Response = "Yes" Then
                    ' The execution is removed from the model first, while SelectedIndex still
                    ' points at it, then from the list at the same index, keeping both in the same
                    ' order.
                    SelectedASView.Executions.RemoveAt(LstExecutions.SelectedIndex)
                    LstExecutions.Items.RemoveAt(LstExecutions.SelectedIndex)
                    SchedulerJobChanges()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
