' Handles the Automation job page and the schedule calendar: deleting views, editing executions
' through the wizard, saving the job, and the calendar's right-click actions. Appointments carry
' their settings in custom fields: "Jobs", "FailedExecutions" and "RunningFromService". An
' occurrence of a recurring series reads and writes these on its RecurrencePattern, while a
' one-off or exception appointment uses its own fields. The run actions fill
' RunInfo.SchedulerQueue and then call ProcASJob(False). The clear actions write the trimmed list
' back and then call ExportCalendar and RefreshCalendar. Option Compare Text makes every string
' "=" here case-insensitive, including name matches and frm.Response = "Yes".
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.ServiceProcess
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Deletes the selected view only after the user confirms in the dialog. The list box rows are
    ''' assumed to be in the same order as ASJob.Views. Any exception is swallowed, so a failure
    ''' part way through leaves no message.
    ''' </summary>
    Private Sub BtnRemoveSchedulerView_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnRemoveSchedulerView.ItemClick
        Try
            If LstSchedulerViews.SelectedIndex >= 0 Then
                Dim frm As New VDMYesNoMessageBox
                frm.LabelControl1.Text = "Are you sure you'd like to delete the selected view and all of its executions?"
                frm.YesNoType = "Delete"
                frm.ShowDialog()

                If frm.Response = "Yes" Then
                    ' The model entry is removed first, so both RemoveAt calls read the same
                    ' SelectedIndex before the list row disappears.
                    SchedulerVariables.ASJob.Views.RemoveAt(LstSchedulerViews.SelectedIndex)
                    LstSchedulerViews.Items.RemoveAt(LstSchedulerViews.SelectedIndex)
                    SchedulerJobChanges()

                    ' The execution buttons stay enabled only while at least one view remains in
                    ' the list.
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
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows in the property grid the first execution whose JobName matches the selected row text,
    ''' without regard to case. If names repeat, the earliest one wins.
    ''' </summary>
    Private Sub LstExecutions_Enter(sender As Object, e As EventArgs) Handles LstExecutions.Enter
        If LstExecutions.SelectedItem Is Nothing = False Then
            For Each item In SchedulerVariables.SelectedASView.Executions
                If item.JobName = LstExecutions.SelectedItem.ToString Then
                    PropertyGridAll.SelectedObject = item
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A one-shot delay. The timer stops itself, so each Start gives exactly one tick, and the run
    ''' time is recorded before SchedulerProc(True) starts.
    ''' </summary>
    Private Sub TmrASDelay_Tick(sender As System.Object, e As System.EventArgs) Handles TmrASDelay.Tick
        TmrASDelay.Stop()
        RunInfo.SchedulerLastRun = System.DateTime.Now
        SchedulerProc(True)
    End Sub

    Private Sub BtnInsights_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnInsights.ItemClick
        Insights.Show()
        Insights.BringToFront()
        Insights.WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>
    ''' Switches the ribbon, navigation bar and frame to the Automation job page and enables the
    ''' file commands that apply to a job.
    ''' </summary>
    Private Sub BtnSchedulerJobHome_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSchedulerJobHome.ItemClick
        iSaveAs.Visibility = BarItemVisibility.Always

        iSave.Visibility = BarItemVisibility.Always

        iSave.Enabled = True
        iOpen.Enabled = True
        iSaveAs.Enabled = True
        iSaveWithData.Enabled = False
        RecentToolStripMenuItem.Enabled = True
        ApplyNavigationBarItems("Automation")

        HideButtons()
        ResetNavBarItems()

        RbnPageCategoryCalendar.Visible = True
        NavBarMain.SelectedItem = NavBarItemAutomation
        NavFrameAS.SelectedPage = NavPaneParameters
        RibbonControl.SelectedPage = RbnPageSchedulerJob

        ' The size delta is zeroed before the bold font is built from the current font, then
        ' reapplied from heightscale, so the scaling is set once on the new bold font.
        NbiScheduleJob.Appearance.FontSizeDelta = 0
        NbiScheduleJob.Appearance.Font = New Font(NbiScheduleJob.Appearance.Font, FontStyle.Bold)
        NbiScheduleJob.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale)

        lblSelectedPage.Text = "Job"
        SetASJobSplitter()
    End Sub

    ''' <summary>
    ''' The execution at the selected list index is found by reference. The wizard gets a clone, so
    ''' cancelling leaves the stored execution untouched.
    ''' </summary>
    Private Sub BtnEditExecutionWizard_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnEditExecutionWizard.ItemClick
        Dim frm As New SchedulerWizard

        frm.EditJob = True

        If LstExecutions.SelectedItem Is Nothing = False Then

            For Each item In SchedulerVariables.SelectedASView.Executions
                If item Is SchedulerVariables.SelectedASView.Executions(LstExecutions.SelectedIndex) Then
                    frm.ASJob = item.Clone
                    frm.ASJob.View = SchedulerVariables.SelectedASView.View

                    ' Any result other than Cancel is taken as accepted.
                    If frm.ShowDialog <> DialogResult.Cancel Then
                        For i = 0 To SchedulerVariables.SelectedASView.Executions.Count - 1
                            ' Match on the selected list index, since names may repeat and the
                            ' wizard may rename the execution.
                            If i = LstExecutions.SelectedIndex Then
                                ' A second clone keeps the stored execution separate from the
                                ' wizard's object, which is disposed below. The grid and the list
                                ' row text are then updated to the possibly renamed execution.
                                SchedulerVariables.SelectedASView.Executions(i) = frm.ASJob.Clone
                                PropertyGridAll.SelectedObject = SchedulerVariables.SelectedASView.Executions(i)
                                LstExecutions.Items(LstExecutions.SelectedIndex).Value = SchedulerVariables.SelectedASView.Executions(i).JobName
                                SchedulerJobChanges()
                                Exit For
                            End If
                        Next
                    Else
                        Exit For
                    End If

                    Exit For
                End If
            Next

        Else
            XtraMessageBox.Show("Please select an Execution")
        End If

        ' Runs on every path, including the "Please select an Execution" path, where the wizard
        ' was never shown.
        frm.Dispose()
        frm = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' The full path chosen in the dialog becomes ASJob.Name before Save, so the job's name
    ''' afterwards is the file path rather than the bare name it was seeded from.
    ''' </summary>
    Private Sub BtnSaveAsASJob_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSaveAsASJob.ItemClick
        sfdAutoScheduler.FileName = ASJob.Name
        sfdAutoScheduler.DefaultExt = "vdmj"
        sfdAutoScheduler.Filter = ApplicationName & "Schedule Jobs (*.vdmj)|*.vdmj"
        sfdAutoScheduler.InitialDirectory = VDMSettings.AutoSchedulerDirectory

        If sfdAutoScheduler.ShowDialog <> DialogResult.Cancel Then
            If sfdAutoScheduler.FileName <> "" Then
                ASJob.Name = sfdAutoScheduler.FileName
                ASJob.Save()
                SchedulerJobChangesSaved()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues every enabled execution of every enabled view in each job listed on each selected
    ''' appointment, then starts processing once for the whole batch.
    ''' </summary>
    Private Sub RunScheduleNow()
        For Each apt As Appointment In ASScheduler.SelectedAppointments
            Usage.SchedulesRunNow += 1

            ' An occurrence of a series that is not an exception takes its fields and subject from
            ' the shared pattern. An exception or a one-off appointment uses its own fields.
            Dim hasRecurrance As Boolean = False
            If apt.RecurrencePattern IsNot Nothing AndAlso apt.IsException = False Then
                hasRecurrance = True
            End If

            Dim jobs As String = apt.CustomFields("Jobs")

            If hasRecurrance Then
                jobs = apt.RecurrencePattern.CustomFields("Jobs")
            End If

            If jobs IsNot Nothing Then
                ' Each "|"-separated entry is treated as a job file to open. Empty entries are
                ' kept, so "a||b" yields three items, one of them empty.
                For Each item As String In jobs.Split({"|"}, StringSplitOptions.None)
                    Dim job As New SchedulerJob
                    job.Open(item)
                    ' The master email is registered for each job before its executions are
                    ' queued.
                    If job.SendMasterEmail Then
                        RunInfo.AddMasterEmail(item, job.Email, job.EmailTo, job.EmailCC, job.MailSubject, job.MailBody, job.AnalysisBridgitSettings, job.AIAnalysis)
                    End If

                    For Each view As SchedulerView In job.Views
                        If view.Enabled Then
                            For Each exec As SchedulerExecution In view.Executions

                                If exec.Enabled Then
                                    Dim qItem As New ASQueueJob
                                    qItem.Job = exec
                                    ' qItem.Job is the same object as exec, so SSJobName and
                                    ' ScheduleName are written onto the execution loaded from the
                                    ' job file.
                                    qItem.Job.SSJobName = item

                                    If hasRecurrance Then
                                        qItem.Job.ScheduleName = apt.RecurrencePattern.Subject
                                        qItem.Schedule = apt.RecurrencePattern
                                    Else
                                        qItem.Job.ScheduleName = apt.Subject
                                        qItem.Schedule = apt
                                    End If

                                    RunInfo.SchedulerQueue.Jobs.Add(qItem)
                                    WriteLog(ProcessID, "", $"Adding Execution to Queue: {exec.JobName}", False, "", "Info", 9091, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                                End If
                            Next

                        End If

                    Next
                Next
            Else
                WriteLog(ProcessID, "", $"{apt.Subject} does not have any jobs selected.", False, "", "Warning", 9153, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End If

        Next


        ' The check is on the total queue size after all selected appointments are processed.
        ' MasterJob and the current calendar caption are set before ProcASJob(False) runs.
        If RunInfo.SchedulerQueue.Jobs.Count > 0 Then
            RunInfo.MasterJob = True
            RunInfo.CalendarStatus = LblASInfo.Caption
            ProcASJob(False)

        End If
    End Sub

    ''' <summary>
    ''' Re-queues only the executions recorded as failed within each selected appointment's time
    ''' span. An appointment without failure entries is skipped.
    ''' </summary>
    Private Sub RunFailedExecutions()
        For Each apt As Appointment In ASScheduler.SelectedAppointments
            Usage.RunFailedExecutions += 1

            Dim failedExecutions As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(apt.CustomFields("FailedExecutions"))
            Dim hasRecurrance As Boolean = False
            If apt.RecurrencePattern IsNot Nothing AndAlso apt.IsException = False Then
                hasRecurrance = True
            End If
            If hasRecurrance Then
                failedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(apt.RecurrencePattern.CustomFields("FailedExecutions"))
            End If

            If failedExecutions IsNot Nothing AndAlso failedExecutions.Count > 0 Then
                For i = 0 To failedExecutions.Count - 1
                    Dim st() As String
                    ' Each failure entry has the form "view||execution||date". For example,
                    ' "Sales||Daily Load||<when>" gives st(0)="Sales", st(1)="Daily Load", and
                    ' st(2) as the text that CDate parses.
                    st = Split(failedExecutions(i), "||", -1, CompareMethod.Text)
                    If st.Count > 0 Then
                        Dim failedDate As Date = CDate(st(2))
                        ' The range is inclusive at both ends. An entry recorded for a different
                        ' occurrence of the same series falls outside Start..End and is ignored.
                        If failedDate <= apt.End AndAlso failedDate >= apt.Start Then
                            Dim jobs As String = If(hasRecurrance, apt.RecurrencePattern.CustomFields("Jobs"), apt.CustomFields("Jobs"))
                            ' Every job in "Jobs" is opened again for each matching failure entry,
                            ' so AddMasterEmail is called once per matching entry and job.
                            For Each item As String In jobs.Split({"|"}, StringSplitOptions.None)
                                Dim job As New SchedulerJob
                                job.Open(item)
                                If job.SendMasterEmail Then
                                    RunInfo.AddMasterEmail(item, job.Email, job.EmailTo, job.EmailCC, job.MailSubject, job.MailBody, job.AnalysisBridgitSettings, job.AIAnalysis)
                                End If
                                For Each view As SchedulerView In job.Views
                                    ' The view and execution names are compared to the entry
                                    ' without regard to case, because of Option Compare Text.
                                    If view.Enabled AndAlso view.View = st(0) Then
                                        For Each exec As SchedulerExecution In view.Executions
                                            If exec.Enabled AndAlso exec.JobName = st(1) Then
                                                Dim qItem As New ASQueueJob
                                                qItem.Job = exec
                                                qItem.Job.SSJobName = item
                                                If hasRecurrance Then
                                                    qItem.Job.ScheduleName = apt.RecurrencePattern.Subject
                                                    qItem.Schedule = apt.RecurrencePattern
                                                Else
                                                    qItem.Job.ScheduleName = apt.Subject
                                                    qItem.Schedule = apt
                                                End If

                                                ' The raw failure entry string is carried on the
                                                ' queue item with the execution.
                                                qItem.FailedJobValue = failedExecutions(i)
                                                RunInfo.SchedulerQueue.Jobs.Add(qItem)
                                                ' This leaves only the execution loop, so just the
                                                ' first enabled execution with that name in each
                                                ' matching view is queued.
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
        Next


        If RunInfo.SchedulerQueue.Jobs.Count > 0 Then
            RunInfo.MasterJob = True
            RunInfo.CalendarStatus = LblASInfo.Caption
            ProcASJob(False)
        End If
    End Sub

    ''' <summary>
    ''' Acts on the first selected appointment only, removing its failure entries dated within
    ''' Start..End and keeping the others. Errors are swallowed silently.
    ''' </summary>
    Private Sub ClearFailedExecutions()
        Try
            Usage.ClearedFailedExecutions += 1

            Dim apt As Appointment = ASScheduler.SelectedAppointments(0)

            Dim failedExecutions As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(apt.CustomFields("FailedExecutions"))
            Dim hasRecurrance As Boolean = False
            If apt.RecurrencePattern IsNot Nothing AndAlso apt.IsException = False Then
                hasRecurrance = True
            End If
            If hasRecurrance Then
                failedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(apt.RecurrencePattern.CustomFields("FailedExecutions"))
            End If

            If failedExecutions IsNot Nothing AndAlso failedExecutions.Count > 0 Then
                ' Walks backwards so that RemoveAt never shifts an index not yet visited. With
                ' three entries, removing index 2 and then index 1 leaves index 0 still valid.
                For i = failedExecutions.Count - 1 To 0 Step -1
                    Dim st() As String
                    st = Split(failedExecutions(i), "||", -1, CompareMethod.Text)
                    If st.Count > 0 Then
                        Dim failedDate As Date = CDate(st(2))
                        If failedDate <= apt.End AndAlso failedDate >= apt.Start Then
                            failedExecutions.RemoveAt(i)
                        End If
                    End If
                Next
            End If

            ' The trimmed list goes back into the same field it was read from, the pattern for a
            ' series occurrence or the appointment otherwise.
            If hasRecurrance Then
                apt.RecurrencePattern.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(failedExecutions)
            Else
                apt.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(failedExecutions)
            End If

            ' The calendar is exported before the view is refreshed, so the display reflects the
            ' saved state.
            ExportCalendar()
            RefreshCalendar()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as clearing failures, but on "RunningFromService". That field holds a list of
    ''' dates, and those within the first selected appointment's Start..End are dropped.
    ''' </summary>
    Private Sub ClearRunningExecutions()
        Try
            Dim apt As Appointment = ASScheduler.SelectedAppointments(0)

            Dim runningExecutions As List(Of Date) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(apt.CustomFields("RunningFromService"))
            Dim hasRecurrance As Boolean = False
            If apt.RecurrencePattern IsNot Nothing AndAlso apt.IsException = False Then
                hasRecurrance = True
            End If
            If hasRecurrance Then
                runningExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(apt.RecurrencePattern.CustomFields("RunningFromService"))
            End If

            If runningExecutions IsNot Nothing AndAlso runningExecutions.Count > 0 Then
                For i = runningExecutions.Count - 1 To 0 Step -1
                    Dim failedDate As Date = runningExecutions(i)
                    If failedDate <= apt.End AndAlso failedDate >= apt.Start Then
                        runningExecutions.RemoveAt(i)
                    End If
                Next
            End If

            If hasRecurrance Then
                apt.RecurrencePattern.CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(runningExecutions)
            Else
                apt.CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(runningExecutions)
            End If

            ExportCalendar()
            RefreshCalendar()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the calendar's context menu. Label and delete items are removed from the appointment
    ''' menu, and all-day items are removed from every menu.
    ''' </summary>
    Private Sub ASScheduler_PopupMenuShowing(ByVal sender As System.Object, ByVal e As DevExpress.XtraScheduler.PopupMenuShowingEventArgs) Handles ASScheduler.PopupMenuShowing
        If e.Menu.Id = SchedulerMenuItemId.AppointmentMenu Then
            e.Menu.RemoveMenuItem(DevExpress.XtraScheduler.SchedulerMenuItemId.ChangeAppointmentLabel)
            e.Menu.RemoveMenuItem(DevExpress.XtraScheduler.SchedulerMenuItemId.DeleteAppointment)
        End If

        e.Menu.RemoveMenuItem(SchedulerMenuItemId.DayViewNewAllDayEventItem)
        e.Menu.RemoveMenuItem(SchedulerMenuItemId.DayViewNewRecurringAllDayEventItem)

        ' "Run Schedule Now" is added only once. Whether "Clear Running Executions" appears
        ' depends only on the first selected appointment's running state.
        Dim added As Boolean = False

        For Each apt As Appointment In ASScheduler.SelectedAppointments
            Dim failedExecutions As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(apt.CustomFields("FailedExecutions"))
            Dim isRunning As Boolean = ScheduleRunning(apt)
            Dim hasRecurrance As Boolean = False
            If apt.RecurrencePattern IsNot Nothing AndAlso apt.IsException = False Then
                hasRecurrance = True
            End If
            If hasRecurrance Then
                failedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(apt.RecurrencePattern.CustomFields("FailedExecutions"))
                ' For a series occurrence, the running state is checked against both the pattern
                ' and this occurrence.
                isRunning = ScheduleRunning(apt.RecurrencePattern, apt)
                Dim fec = apt.CustomFields("FailedExecutions")
                Dim fects = fec?.GetType().FullName
            End If

            If added = False Then
                added = True
                e.Menu.Items.Add(New SchedulerMenuItem("Run Schedule Now", AddressOf RunScheduleNow))
                If isRunning Then
                    e.Menu.Items.Add(New SchedulerMenuItem("Clear Running Executions", AddressOf ClearRunningExecutions))
                End If
            End If

            ' Failure actions are offered only when the calendar is not in use elsewhere. If
            ' several selected appointments each have in-range failures, the pair of items is
            ' added once per such appointment. Run then handles all selected appointments, while
            ' Clear handles only the first.
            If failedExecutions IsNot Nothing AndAlso failedExecutions.Count > 0 AndAlso SchedulerInUse = False Then
                For i = 0 To failedExecutions.Count - 1
                    Dim st() As String
                    st = Split(failedExecutions(i), "||", -1, CompareMethod.Text)
                    If st.Count > 0 Then
                        Dim failedDate As Date = CDate(st(2))
                        If failedDate <= apt.End AndAlso failedDate >= apt.Start Then
                            'We found a failed event, so we'll add a menu item to run failed executions
                            e.Menu.Items.Add(New SchedulerMenuItem("Run Failed Executions", AddressOf RunFailedExecutions))
                            e.Menu.Items.Add(New SchedulerMenuItem("Clear Failed Executions", AddressOf ClearFailedExecutions))
                            Exit For
                        End If
                    End If
                Next
            End If
        Next

        ' While the calendar is locked, the only way to regain editing from this menu is the
        ' availability check.
        If SchedulerInUse Then
            e.Menu.Items.Add(New SchedulerMenuItem("Check if edit available", AddressOf CheckIfAvailable))
        End If

    End Sub

    ''' <summary>
    ''' Allows editing only if the calendar file exists and the Windows service is not running. If
    ''' the file is missing, nothing happens. If no service with the returned name is installed,
    ''' reading Status throws and the exception leaves this method.
    ''' </summary>
    Private Sub CheckIfAvailable()
        Dim service As Boolean
        Using serv As New ServiceController(ReturnServiceName())
            service = serv.Status = ServiceControllerStatus.Running
        End Using

        If File.Exists(VDMSettings.CalendarLocation & "CALENDAR") Then
            If service Then
                XtraMessageBox.Show("Service is running.  Please stop service in order to edit the schedule.")
            Else
                Try
                    ' Any earlier stream is closed before the field is replaced, so no old handle
                    ' is left open. The new stream is read-only but shares ReadWrite so that other
                    ' processes can still write.
                    SchedulerFile?.Close()
                    SchedulerFile = New FileStream(VDMSettings.CalendarLocation & "CALENDAR", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Catch ex As Exception
                    WriteLog(ProcessID, "", "Error loading calendar", False, "", "Error", 6047, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try

                Try
                    ' If EnableScheduleEdit throws for any reason, the user is told another
                    ' process is editing and SchedulerInUse is set again.
                    EnableScheduleEdit()
                Catch ex As Exception
                    XtraMessageBox.Show("The schedule is already being edited by another process.")
                    SchedulerInUse = True
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Whenever more than one execution is selected, JobName and the property named by
    ''' AdvancedQueryParametersRootText are removed from the grid. With a single selection, the full
    ''' property set is shown.
    ''' </summary>
    Private Sub PropertyGridAll_CustomPropertyDescriptors(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CustomPropertyDescriptorsEventArgs) Handles PropertyGridAll.CustomPropertyDescriptors
        If LstExecutions.SelectedItems.Count > 1 Then
            e.Properties = New PropertyDescriptorCollection(
                e.Properties.OfType(Of PropertyDescriptor) _
                    .Where(Function(p As PropertyDescriptor) p.Name <> "JobName" _
                                                             AndAlso p.Name <> AdvancedQueryParametersRootText) _
                    .ToArray()
            )
        End If
    End Sub
End Class
