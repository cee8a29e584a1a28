' Drives the scheduler-job page of the main ribbon form, where a user builds a schedule of view
' files, each with its own list of executions, edited through two checked lists and a property
' grid. Views live in PELLANIAGridLookup.AutoSchedulerProcess.Views, and
' PELLANIAGridLookup.SelectedView is the view that all execution buttons act on. Row i of
' LstExecutions stands for Executions(i) of that view, so every add, copy, edit and remove changes
' the collection and the list at the same index. Every change calls ASModified, and a save calls
' AsNOTModified. Ticking the auto scheduler check item arms a one-shot timer for the next whole
' minute, which then hands off to AutoSchedulerStartup.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler

Namespace PELLANIA
Partial Public Class PELLANIAMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents NavBarMain As DevExpress.XtraBars.Navigation.OfficeNavigationBar
    Friend WithEvents NavBarItemAutomation As DevExpress.XtraBars.Navigation.NavigationBarItem
    Friend WithEvents iSaveAs As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents chkAutoSchedulerEnable As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents iSaveWithData As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavFrameAS As DevExpress.XtraBars.Navigation.NavigationFrame
    Friend WithEvents NavPaneParameters As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents lblSelectedPage As System.Windows.Forms.Label
    Friend WithEvents sfdAutoScheduler As System.Windows.Forms.SaveFileDialog
    Friend WithEvents RbnPageCategoryCalendar As DevExpress.XtraBars.Ribbon.RibbonPageCategory
    Friend WithEvents TmrScheduler As System.Windows.Forms.Timer
    Friend WithEvents PropertyGridAll As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents LstSchedulerViews As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents RbnPageSchedulerJob As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents LstExecutions As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents BtnAddSchedulerExecutionWizard As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddSchedulerExecution As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCopySchedulerExecution As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRemoveSchedulerExecution As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LblASInfo As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents TmrASDelay As System.Windows.Forms.Timer
    Friend WithEvents NbiScheduleJob As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents OfdView As OpenFileDialog
    Friend WithEvents BtnEditExecutionWizard As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnBulkExecutionCreation As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Unsaved-changes flag, set by ASModified and cleared by AsNOTModified together with the title
    ''' marker.
    ''' </summary>
    Dim PrivateASModified As Boolean

    Private Sub chkAutoSchedulerEnable_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkAutoSchedulerEnable.CheckedChanged

        If chkAutoSchedulerEnable.Checked = True Then

            PELLANIAGridLookup.SchedulerProcessContainer.Schedule = True

            ' Drops the seconds from the current time and adds one minute to get the next whole
            ' minute. At 10:15:42 this gives 10:16:00.
            Dim NextTime As Date = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, Date.Now.Hour, Date.Now.Minute, 0).AddMinutes(1)

            Dim mTimeDifference As New DevExpress.XtraScheduler.TimeInterval(Date.Now, NextTime)
            ' The wait is the time left until that minute, between 0 and 60000 ms. At 10:15:42.300
            ' it is about 17700 ms, converted to the timer's Integer interval.
            TmrASDelay.Interval = mTimeDifference.Duration.TotalMilliseconds
            TmrASDelay.Start()
            LblASInfo.Caption = PELLANIAMessage(200100) & NextTime.ToString  '"Next Scheduler Run: "
        Else
            ' Both timers are stopped, so neither a pending first run nor the repeating scheduler
            ' timer fires after the box is unticked.
            PELLANIAGridLookup.SchedulerProcessContainer.Schedule = False
            TmrASDelay.Stop()
            TmrScheduler.Stop()
            LblASInfo.Caption = ""

        End If

    End Sub
    ''' <summary>
    ''' Adds the chosen view file to the schedule, makes it the selected view and turns on the
    ''' execution buttons.
    ''' </summary>
    Private Sub BtnAddView_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddView.ItemClick
        '   Opens a file to add to the current Schedule

        OfdView.InitialDirectory = PELLANIAGridLookup.PELLANIAConstants.DefaultViewDirectory
        ' Because the name is cleared first, an empty FileName after the dialog means the user
        ' cancelled, so the result variable is never read.
        OfdView.FileName = "" ' clear the last filename
        OfdView.Filter = PELLANIAGridLookup.ConstNotepadFilter & PELLANIAMessage(200101) '" View Files|*.vda"

        Dim response As DialogResult = OfdView.ShowDialog()

        If OfdView.FileName <> "" Then
            ' A path already in the list is refused with a message, so the same view file is not
            ' added to the schedule twice.
            If Not LstSchedulerViews.Items.Contains(OfdView.FileName) Then
                Dim NewView As New SchedulerView
                NewView.View = OfdView.FileName
                ' The view is added to the process, to the checked list, as the list selection and
                ' as SelectedView, so later execution buttons target this new view.
                PELLANIAGridLookup.AutoSchedulerProcess.Views.Add(NewView)
                LstSchedulerViews.Items.Add(NewView.View, True)
                LstSchedulerViews.SelectedItem = NewView.View
                PELLANIAGridLookup.SelectedView = NewView

                PropertyGridAll.SelectedObject = NewView

                ' Clears the rows of the previously selected view so the list matches the new
                ' view.
                LstExecutions.Items.Clear()
                ASModified()
                ' The execution buttons follow whether any view is listed; the remove handler
                ' repeats this same block.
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

            Else ' File already exists in list
                ' Shows the duplicate warning using the file name without its folder or extension.
                Dim result As DialogResult = XtraMessageBox.Show(String.Format(PELLANIAMessage(200159), System.IO.Path.GetFileNameWithoutExtension(OfdView.FileName)))
            End If
        End If


    End Sub
    Private Sub LstSchedulerViews_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstSchedulerViews.SelectedIndexChanged

    End Sub
    Private Sub ASModified()
        PrivateASModified = True
        ' The title is the schedule file name without folder or extension, followed by a modified
        ' marker. While the schedule has no name yet, the title is only the marker.
        Me.Text = System.IO.Path.GetFileNameWithoutExtension(PELLANIAGridLookup.AutoSchedulerProcess.Name) & PELLANIAMessage(2)
    End Sub
    Private Sub AsNOTModified()
        PrivateASModified = False
        Me.Text = System.IO.Path.GetFileNameWithoutExtension(PELLANIAGridLookup.AutoSchedulerProcess.Name)

    End Sub
    ''' <summary>
    ''' Runs the wizard on a new execution bound to the selected view. Any result other than Cancel
    ''' appends it to both the view and the list, which keeps their indexes aligned.
    ''' </summary>
    Private Sub BtnAddSchedulerExecutionWizard_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddSchedulerExecutionWizard.ItemClick
        Dim JobWiz As New SchedulerWizard
        JobWiz.ASJob = New SchedulerExecution
        JobWiz.ASJob.View = PELLANIAGridLookup.SelectedView.View

        Dim z As DialogResult = JobWiz.ShowDialog
        If z = DialogResult.Cancel Then
            'Process cancelled by user
        Else
            PELLANIAGridLookup.SelectedView.Executions.Add(JobWiz.ASJob)

            Dim AddedIdx = LstExecutions.Items.Add(JobWiz.ASJob.JobName, True)
            PropertyGridAll.SelectedObject = JobWiz.ASJob
            ASModified()
        End If

        ' A form shown with ShowDialog is not disposed when it closes, so the wizard is disposed
        ' here by hand.
        JobWiz.Dispose()
        JobWiz = Nothing
        GC.Collect()

    End Sub
    ''' <summary>
    ''' Saves in place when the schedule already has a file name. Otherwise it asks for one and
    ''' takes that name before saving.
    ''' </summary>
    Private Sub SaveASJob()
        If PELLANIAGridLookup.AutoSchedulerProcess.Name <> "" Then
            PELLANIAGridLookup.AutoSchedulerProcess.Save()
        Else

            sfdAutoScheduler.DefaultExt = PELLANIAMessage(200171)
            sfdAutoScheduler.InitialDirectory = PELLANIAGridLookup.PELLANIAConstants.AutoSchedulerDirectory
            sfdAutoScheduler.Filter = PELLANIAGridLookup.ConstNotepadFilter & PELLANIAMessage(200157)
            sfdAutoScheduler.FileName = "" ' clear the last filename

            Dim response As DialogResult = sfdAutoScheduler.ShowDialog()
            ' Cancelling leaves the title marker and flag as they are, because Exit Sub skips
            ' AsNOTModified.
            If response = DialogResult.Cancel Then Exit Sub
            If sfdAutoScheduler.FileName <> "" Then ' if they select a filename, set it here 
                PELLANIAGridLookup.AutoSchedulerProcess.Name = sfdAutoScheduler.FileName

                PELLANIAGridLookup.AutoSchedulerProcess.Save()
            End If

        End If
        AsNOTModified()
    End Sub
    Private Sub BtnSaveASJob_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSaveASJob.ItemClick
        SaveASJob()
    End Sub
    ''' <summary>
    ''' Each new calendar appointment triggers an insert call with fixed arguments on the selected
    ''' connection. The appointment is set to a timed 10-minute slot, so a 09:00 start ends at
    ''' 09:10, and the usage counter for created schedules goes up.
    ''' </summary>
    Private Sub AutoSchedulerProcess_InitNewAppointment(sender As Object, e As AppointmentEventArgs) Handles ASScheduler.InitNewAppointment
        PELLANIAGridLookup.PELLANIAInsert(PELLANIAGridLookup.PELLANIAConstantsTemplate, "", PELLANIAMessage(200162), False, PELLANIAMessage(200168), PELLANIAMessage(16993), 8046, PELLANIAGridLookup.DBManager.ReturnConnection(PELLANIAGridLookup.DBManager.SelectedConnection))

        e.Appointment.AllDay = False
        e.Appointment.End = e.Appointment.Start.AddMinutes(10)

        PELLANIAGridLookup.PELLANIAUsage.ScheduleCreated += 1


    End Sub
    Private Sub LstExecutions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstExecutions.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' On focus, shows in the grid the view whose path matches the selected text. Option Compare
    ''' Text makes this match case-insensitive. With nothing selected, SelectedItem.ToString throws
    ''' and the Catch leaves the grid as it was.
    ''' </summary>
    Private Sub LstSchedulerViews_Enter(sender As Object, e As EventArgs) Handles LstSchedulerViews.Enter
        Try
            For Each View In PELLANIAGridLookup.AutoSchedulerProcess.Views
                If View.View = LstSchedulerViews.SelectedItem.ToString Then
                    PropertyGridAll.SelectedObject = View
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Adds an execution with a default name and the parameters read from the view file. In VB +
    ''' binds tighter than &amp;, so with two executions the name ends in 3.
    ''' </summary>
    Private Sub BtnAddSchedulerExecution_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddSchedulerExecution.ItemClick
        Try
            Dim Exc As String = PELLANIAMessage(200141) & PELLANIAGridLookup.SelectedView.Executions.Count + 1

            Dim NewJob As New SchedulerExecution With {.JobName = Exc, .View = PELLANIAGridLookup.SelectedView.View}
            ' If FillParameters throws, the job is never added, so the collection and the list
            ' stay in step and the error text is shown.
            Dim NewParameters As ViewInfo = PELLANIADataAdapter.FillParameters(PELLANIAGridLookup.SelectedView.View, False, True, Nothing)
            NewJob.Parameters = NewParameters.Parameters
            PELLANIAGridLookup.SelectedView.Executions.Add(NewJob)
            Dim AddedIdx = LstExecutions.Items.Add(Exc, True)
            ASModified()


        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
    Private Sub BtnCopySchedulerExecution_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCopySchedulerExecution.ItemClick
        Try
            ' Copies the execution at the selected list index under a new default name. With no
            ' selection the index is -1, the lookup throws and nothing is added.
            Dim Exc As String = PELLANIAMessage(200141) & PELLANIAGridLookup.SelectedView.Executions.Count + 1
            Dim NewJob As SchedulerExecution = PELLANIAGridLookup.SelectedView.Executions(LstExecutions.SelectedIndex).Clone
            NewJob.JobName = Exc

            PELLANIAGridLookup.SelectedView.Executions.Add(NewJob)
            Dim AddedIdx = LstExecutions.Items.Add(Exc, True)
            ASModified()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnRemoveSchedulerExecution_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnRemoveSchedulerExecution.ItemClick
        Try
            ' Removal needs a selected row and a confirmation, whose Response string is compared
            ' with the yes text.
            If LstExecutions.SelectedIndex >= 0 Then
                Dim m As New PELLANIAYesNoMessageBox
                m.LabelControl1.Text = PELLANIAMessage(200165) '"This Job will be removed, OK?"
                m.YesNoType = PELLANIAMessage(100802)
                Dim z As DialogResult = m.ShowDialog

                If m.Response = PELLANIAMessage(100800) Then
                    ' The collection entry is removed before the list row, while SelectedIndex
                    ' still points at the same position in both.
                    PELLANIAGridLookup.SelectedView.Executions.RemoveAt(LstExecutions.SelectedIndex)
                    LstExecutions.Items.RemoveAt(LstExecutions.SelectedIndex)
                    ASModified()
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Removes the selected view, and with it the executions it holds, after confirmation, then
    ''' sets the execution buttons by whether any view is left.
    ''' </summary>
    Private Sub BtnRemoveView_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnRemoveSchedulerView.ItemClick
        Try
            If LstSchedulerViews.SelectedIndex >= 0 Then
                Dim m As New PELLANIAYesNoMessageBox
                m.LabelControl1.Text = PELLANIAMessage(200166) '"This View will be removed with all of it's Jobs, OK?"
                m.YesNoType = PELLANIAMessage(100802)
                Dim z As DialogResult = m.ShowDialog

                If m.Response = PELLANIAMessage(100800) Then
                    PELLANIAGridLookup.AutoSchedulerProcess.Views.RemoveAt(LstSchedulerViews.SelectedIndex)
                    LstSchedulerViews.Items.RemoveAt(LstSchedulerViews.SelectedIndex)
                    ASModified()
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
    ''' On focus, shows the selected execution in the grid, matching by JobName without regard to
    ''' case. If two jobs share a name, the first one wins.
    ''' </summary>
    Private Sub LstExecutions_Enter(sender As Object, e As EventArgs) Handles LstExecutions.Enter
        If LstExecutions.SelectedItem IsNot Nothing Then
            For Each ASJob In PELLANIAGridLookup.SelectedView.Executions
                If ASJob.JobName = LstExecutions.SelectedItem.ToString Then
                    PropertyGridAll.SelectedObject = ASJob
                    Exit For

                End If
            Next

        End If
    End Sub
    ''' <summary>
    ''' One-shot: the delay timer stops itself and records the run time before the scheduler starts,
    ''' so it fires only once per enable.
    ''' </summary>
    Private Sub TmrASDelay_Tick(sender As Object, e As EventArgs) Handles TmrASDelay.Tick

        TmrASDelay.Stop()
        PELLANIAGridLookup.SchedulerProcessContainer.SchedulerLastRun = Date.Now
        AutoSchedulerStartup(True)


    End Sub
    ''' <summary>
    ''' Opens the Insights default form instance, brings it to the front and maximizes it.
    ''' </summary>
    Private Sub BtnInsights_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnInsights.ItemClick
        My.Forms.Insights.Show()
        My.Forms.Insights.BringToFront()
        My.Forms.Insights.WindowState = FormWindowState.Maximized
    End Sub
    ''' <summary>
    ''' Switches the form to the scheduler-job page: file menu items, the recent-file list for
    ''' scheduler files, layout, a cleared file state, the calendar ribbon category, the navigation
    ''' pages and a bold navigation entry.
    ''' </summary>
    Private Sub BtnSchedulerJobHome_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSchedulerJobHome.ItemClick
        iSaveAs.Visibility = BarItemVisibility.Always
        iSave.Visibility = BarItemVisibility.Always
        iSave.Enabled = True
        iOpen.Enabled = True
        iSaveAs.Enabled = True
        iSaveWithData.Enabled = False
        RecentToolStripMenuItem.Enabled = True
        BuildRecentMenuItems(PELLANIAMessage(200156))
        SetLayout()
        FileClear()
        RbnPageCategoryCalendar.Visible = True
        NavBarMain.SelectedItem = NavBarItemAutomation
        NavFrameAS.SelectedPage = NavPaneParameters
        l.SelectedPage = RbnPageSchedulerJob
        NbiScheduleJob.Appearance.Font = New Font(NbiScheduleJob.Appearance.Font, FontStyle.Bold)
        lblSelectedPage.Text = PELLANIAMessage(100726)
        AdjustForm()
    End Sub
    ''' <summary>
    ''' Edits the selected execution through the wizard. The wizard gets a clone, so cancelling
    ''' leaves the stored job untouched.
    ''' </summary>
    Private Sub BtnEditExecutionWizard_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnEditExecutionWizard.ItemClick
        Dim JobWiz As New SchedulerWizard
        JobWiz.EditJob = True
        If LstExecutions.SelectedItem IsNot Nothing Then
            For Each ASJob In PELLANIAGridLookup.SelectedView.Executions
                ' Is compares references, so the loop stops at the exact object stored at the
                ' selected index.
                If ASJob Is PELLANIAGridLookup.SelectedView.Executions(LstExecutions.SelectedIndex) Then
                    JobWiz.ASJob = ASJob.Clone
                    JobWiz.ASJob.View = PELLANIAGridLookup.SelectedView.View

                    Dim z As DialogResult = JobWiz.ShowDialog
                    If z = DialogResult.Cancel Then
                        'Process cancelled by user
                    Else
                        For opt As Integer = 0 To PELLANIAGridLookup.SelectedView.Executions.Count - 1
                            ' The match uses the selected list index, because the wizard may
                            ' rename the job. The list text is updated to the new name below.
                            ' Index i in LstExecutions is the job at Executions(i).
                            If opt = LstExecutions.SelectedIndex Then

                                ' Stores a fresh clone of the wizard's result, so the collection
                                ' does not share the instance held by the wizard that is disposed
                                ' below.
                                PELLANIAGridLookup.SelectedView.Executions(opt) = JobWiz.ASJob.Clone
                                PropertyGridAll.SelectedObject = PELLANIAGridLookup.SelectedView.Executions(opt)
                                ' Updates the row text, because the wizard may have renamed the
                                ' job.
                                LstExecutions.Items.Item(LstExecutions.SelectedIndex).Value = PELLANIAGridLookup.SelectedView.Executions(opt).JobName
                                ASModified()

                                Exit For
                            End If
                        Next
                    End If
                    Exit For
                End If
            Next
        Else
            ' Shown when no execution row is selected; the wizard is still disposed below.
            Dim result As DialogResult = XtraMessageBox.Show(PELLANIAMessage(200164))
        End If

        JobWiz.Dispose()
        JobWiz = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Always asks for a file name, starting from the current one, then saves under the chosen
    ''' name. The modified marker is cleared only when a name was chosen.
    ''' </summary>
    Private Sub BtnSaveAsASJob_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSaveAsASJob.ItemClick

        sfdAutoScheduler.FileName = PELLANIAGridLookup.AutoSchedulerProcess.Name
        sfdAutoScheduler.DefaultExt = PELLANIAMessage(200171)
        sfdAutoScheduler.Filter = PELLANIAGridLookup.ConstNotepadFilter & PELLANIAMessage(200157)
        sfdAutoScheduler.InitialDirectory = PELLANIAGridLookup.PELLANIAConstants.AutoSchedulerDirectory
        Dim response As DialogResult = sfdAutoScheduler.ShowDialog()
        If response = DialogResult.Cancel Then Exit Sub

        If sfdAutoScheduler.FileName <> "" Then ' if they select a filename, set it here 
            PELLANIAGridLookup.AutoSchedulerProcess.Name = sfdAutoScheduler.FileName

            PELLANIAGridLookup.AutoSchedulerProcess.Save()
            AsNOTModified()
        End If
    End Sub

End Class
End Namespace
