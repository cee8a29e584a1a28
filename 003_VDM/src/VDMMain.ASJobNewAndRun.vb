' Handles the auto-scheduler part of the main form: importing command table files for the selected
' connection, resetting the job being edited, showing a custom appointment editor and running a
' queued scheduler job. ScheduleJobChanged is the shared unsaved-changes flag: ResetASJob clears
' it, and the new-job handler reads it again after saving to decide whether to discard the current
' job. RunASJob first makes sure the job's connection profile exists, is open and is selected, and
' only then opens the job's view and starts a search. Option Compare Text makes string comparisons
' such as the "Database Files" check case-insensitive.
Option Compare Text

Imports VDM.Core
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraRichEdit
Imports System.Drawing.Text
Imports VDM.SQLCommandBar.Services
Imports System.Net.Mail

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

#Region " Components "
#End Region

#Region " Auto Scheduler Events "
    ''' <summary>
    ''' Unsaved-changes flag for the job in the editor, reset to False only by ResetASJob in this
    ''' code.
    ''' </summary>
    Private ScheduleJobChanged As Boolean

    Private Sub BtnImportCommandTable_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnImportCommandTable.ItemClick
        Try
            OpenFileDialogAS.Multiselect = True
            OpenFileDialogAS.Filter = ApplicationName & "Auto Schedules (*.vdmct)|*.vdmct"
            OpenFileDialogAS.InitialDirectory = VDMSettings.CommandTablesDirectory
            OpenFileDialogAS.FileName = ""
            OpenFileDialogAS.ShowDialog()

            ' Both branches copy each chosen file into "Command Tables\<selected connection>\"
            ' under the command tables directory, creating that folder when missing. Each copy
            ' keeps the base name, takes the .vdmct extension and overwrites any file already
            ' there. For example, Daily.vdmct imported while connection Prod is selected becomes
            ' <dir>Command Tables\Prod\Daily.vdmct.
            If OpenFileDialogAS.FileNames.Count > 1 Then
                For Each command As String In OpenFileDialogAS.FileNames
                    If command <> "" Then
                        If Not System.IO.Directory.Exists(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\") Then
                            System.IO.Directory.CreateDirectory(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\")
                        End If
                        System.IO.File.Copy(command, VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\" & IO.Path.GetFileNameWithoutExtension(command) & ".vdmct", True)
                    End If
                Next
            Else
                For Each command As String In OpenFileDialogAS.FileNames
                    If command <> "" Then
                        If Not System.IO.Directory.Exists(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\") Then
                            System.IO.Directory.CreateDirectory(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\")
                        End If
                        System.IO.File.Copy(command, VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\" & IO.Path.GetFileNameWithoutExtension(command) & ".vdmct", True)
                    End If
                Next
            End If

            ' Refreshes the command table nodes for the selected connection so that the imported
            ' files appear. This also runs when nothing was chosen.
            PopulateTables.UpdateCommandTables(AppConnections.ReturnConnection(AppConnections.SelectedConnection), NodeClicked)

        Catch ex As Exception
            ' A failed copy stops the loop, so files after the failing one are not imported and
            ' the refresh is skipped.
            Windows.Forms.MessageBox.Show(ex.Message, ApplicationName, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub TxtNotes_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtNotes.KeyPress
        ChangesMade()
    End Sub

    Private Sub AutoSchedulerCalandar_PopupMenuShowing(sender As Object, e As DevExpress.XtraScheduler.PopupMenuShowingEventArgs)

    End Sub

    ''' <summary>
    ''' Puts the editor back to an empty state: a new SchedulerJob, cleared lists and property
    ''' grids, an empty form title and a cleared change flag.
    ''' </summary>
    Private Sub ResetASJob()
        ASJob = New SchedulerJob
        LstSchedulerViews.Items.Clear()
        LstExecutions.Items.Clear()
        PropertyGridAll.SelectedObject = Nothing
        PropertyGridASJob.SelectedObject = Nothing
        Text = ""
        ScheduleJobChanged = False
        ' The views list was cleared just above, so the count is always 0 here and every execution
        ' button ends up disabled after a reset.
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

    Private Sub BtnNewASJob_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNewASJob.ItemClick
        If ScheduleJobChanged Then
            Select Case ShowDevExpressYesNoCancelPrompt("Would you like to save changes to the current Job?", "Save Changes", Windows.Forms.MessageBoxIcon.Warning)
                Case Windows.Forms.DialogResult.Cancel
                    Exit Sub
                Case Windows.Forms.DialogResult.Yes
                    SaveScheduleJob()
                    ' If the save left the flag set, the current job is kept rather than thrown
                    ' away.
                    If ScheduleJobChanged Then Exit Sub
                    ResetASJob()
                Case Windows.Forms.DialogResult.No
                    ResetASJob()
            End Select
        Else
            ResetASJob()
        End If
    End Sub

    Public Function GetTotalAppointments() As Integer
        Return SchedulerDataStorage1.Appointments.Count

    End Function

    ''' <summary>
    ''' Replaces the scheduler's built-in editor with an OutlookAppointmentForm. Setting Handled
    ''' stops the control from showing its own form, and the dialog result is passed back through e.
    ''' </summary>
    Private Sub ASScheduler_EditAppointmentFormShowing(sender As Object, e As AppointmentFormEventArgs) Handles ASScheduler.EditAppointmentFormShowing
        Dim control As SchedulerControl = CType(sender, SchedulerControl)

        Dim form As OutlookAppointmentForm = New OutlookAppointmentForm(control, e.Appointment, e.OpenRecurrenceForm)

        Try
            ' Logs, for example, "Editing Recurring Appointment, ID:<id>, Name:Backup, Total
            ' Appointments:5". The ID part is added only for recurring appointments.
            WriteLog(ProcessID, "", String.Format("Editing {0}{1}, Name:{2}, Total Appointments:{3}", If(e.Appointment.IsRecurring, "Recurring Appointment", "Appointment"), If(e.Appointment.IsRecurring, ", ID:" & e.Appointment.RecurrenceInfo.Id.ToString, ""), e.Appointment.Subject, GetTotalAppointments()), False, "EditAppointmentFormShowing", "Info", 8047, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            e.DialogResult = form.ShowDialog()
            e.Handled = True
        Finally
            ' Runs even if logging or the dialog throws, so the form is always released.
            form.Dispose()
        End Try
    End Sub


    Private Sub RunASJob(ASJob As ASQueueJob)

        RunInfo.Type = "Scheduler"
        dsVoV = New DataSet

        ' Handles three cases. An unknown "Database Files" profile with no SQL database configured
        ' gets a new in-memory connection that is selected without being opened. Any other unknown
        ' profile is added, opened and selected. A known profile is opened only if it is closed,
        ' then selected.
        If Not AppConnections.Exists(ASJob.Job.ConnectionProfileName) Then
            If ASJob.Job.ConnectionProfileName = "Database Files" AndAlso VDMSettings.SQLDatabase = "" Then
                Dim NewConnection = New ConnectionSchema
                NewConnection.ConnectionName = "Database Files"
                AppConnections.AddConnection(NewConnection)
                AppConnections.SetConnection("Database Files")
            Else
                AppConnections.AddConnection(ASJob.Job.ConnectionProfileName)
                AppConnections.OpenConnection(ASJob.Job.ConnectionProfileName)
                AppConnections.SetConnection(ASJob.Job.ConnectionProfileName)
            End If
        Else
            If Not AppConnections.ConnectionOpen(ASJob.Job.ConnectionProfileName) Then
                AppConnections.OpenConnection(ASJob.Job.ConnectionProfileName)
            End If
            AppConnections.SetConnection(ASJob.Job.ConnectionProfileName)
        End If
        ' The search is skipped only when the job wants a separate session and RunInfo.SS is
        ' False. For example, SeparateSession True with SS False skips it, while SS True runs it.
        ' The non-short-circuit And evaluates both operands.
        If Not (ASJob.Job.SeparateSession And RunInfo.SS = False) Then
            OpenView(ASJob.Job.View, True)
            ' Only runs that reach the search are counted.
            Usage.ExecutionsRan += 1
            VDMInitiateSearch()
        End If
    End Sub
#End Region

End Class
