''' <summary>
''' The scheduler page's appointment editor: subject, start, end, the job files the scheduler runs
''' (CustomFields("Jobs"), "|"-separated) and the recurrence (none, daily, weekly or monthly, with its
''' interval). OK writes them to the appointment; the scheduler adds or saves it.
''' </summary>
Public Class OutlookAppointmentForm

    Private ReadOnly Appointment As DevExpress.XtraScheduler.Appointment

    Public Sub New(control As DevExpress.XtraScheduler.SchedulerControl, appointment As DevExpress.XtraScheduler.Appointment, openRecurrenceForm As Boolean)
        InitializeComponent()
        Me.Appointment = appointment
        txtSubject.Text = appointment.Subject
        dteStart.DateTime = appointment.Start
        dteEnd.DateTime = appointment.End
        If appointment.CustomFields("Jobs") IsNot Nothing Then lstJobs.Items.AddRange(CStr(appointment.CustomFields("Jobs")).Split({"|"}, StringSplitOptions.RemoveEmptyEntries))
        ' Daily, Weekly and Monthly follow None in the list as they do in RecurrenceType; another
        ' type selects nothing and is kept as it is.
        cmbRecurrence.SelectedIndex = If(appointment.IsRecurring, CInt(appointment.RecurrenceInfo.Type) + 1, 0)
        spnInterval.Value = If(appointment.IsRecurring, appointment.RecurrenceInfo.Periodicity, 1)
        grpRecurrence.Visible = openRecurrenceForm OrElse appointment.IsRecurring
    End Sub

    Private Sub btnAddJob_Click(sender As Object, e As EventArgs) Handles btnAddJob.Click
        OpenFileDialogJobs.FileName = ""
        OpenFileDialogJobs.InitialDirectory = VDMSettings.AutoSchedulerDirectory
        OpenFileDialogJobs.Filter = ApplicationName & "Schedule Jobs (*.vdmj)|*.vdmj"
        If OpenFileDialogJobs.ShowDialog() = DialogResult.OK Then lstJobs.Items.AddRange(OpenFileDialogJobs.FileNames)
    End Sub

    Private Sub btnRemoveJob_Click(sender As Object, e As EventArgs) Handles btnRemoveJob.Click
        If lstJobs.SelectedIndex >= 0 Then lstJobs.Items.RemoveAt(lstJobs.SelectedIndex)
    End Sub

    Private Sub btnRecurrence_Click(sender As Object, e As EventArgs) Handles btnRecurrence.Click
        grpRecurrence.Visible = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Appointment.Subject = txtSubject.Text
        Appointment.Start = dteStart.DateTime
        Appointment.End = dteEnd.DateTime
        Appointment.CustomFields("Jobs") = If(lstJobs.Items.Count > 0, String.Join("|", lstJobs.Items.Cast(Of String)()), Nothing)
        If cmbRecurrence.SelectedIndex = 0 Then
            Appointment.Type = DevExpress.XtraScheduler.AppointmentType.Normal
        ElseIf cmbRecurrence.SelectedIndex > 0 Then
            Dim wasRecurring = Appointment.IsRecurring
            Appointment.Type = DevExpress.XtraScheduler.AppointmentType.Pattern
            Dim info = Appointment.RecurrenceInfo
            Dim type = CType(cmbRecurrence.SelectedIndex - 1, DevExpress.XtraScheduler.RecurrenceType)
            ' A pattern whose type, interval and start stay as they were keeps its days.
            If Not wasRecurring OrElse info.Type <> type OrElse info.Periodicity <> spnInterval.Value OrElse info.Start <> Appointment.Start Then
                info.Type = type
                info.Periodicity = CInt(spnInterval.Value)
                info.Start = Appointment.Start
                info.WeekDays = If(type = DevExpress.XtraScheduler.RecurrenceType.Weekly, CType(1 << CInt(Appointment.Start.DayOfWeek), DevExpress.XtraScheduler.WeekDays), DevExpress.XtraScheduler.WeekDays.EveryDay)
                info.WeekOfMonth = DevExpress.XtraScheduler.WeekOfMonth.None
                info.DayNumber = Appointment.Start.Day
            End If
        End If
        DialogResult = DialogResult.OK
    End Sub

End Class
