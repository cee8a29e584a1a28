' Handles two events on the main ribbon form. When a scheduler appointment is opened for editing,
' it writes an audit entry, shows a custom modal edit form and counts the edit. When a queued job
' runs, it makes sure the job's connection profile exists, is open and is selected. It then opens
' the job's view and starts a search.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.UI
Imports DevExpress.XtraVerticalGrid
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler.Localization
Imports DevExpress.XtraScheduler.Internal
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.Mask

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub ASScheduler_EditAppointmentFormShowing(ByVal sender As Object, ByVal e As DevExpress.XtraScheduler.AppointmentFormEventArgs) Handles ASScheduler.EditAppointmentFormShowing
        Dim scheduler As DevExpress.XtraScheduler.SchedulerControl = CType(sender, DevExpress.XtraScheduler.SchedulerControl)
        ' The form is built before the Try so the Finally can always dispose it, even when the
        ' audit call throws before the dialog is shown.
        Dim temp As New OutlookAppointmentForm(scheduler, e.Appointment, e.OpenRecurrenceForm)

        Try
            Dim UserID As Integer = Session.UserID
            Dim Caption As String = ""
            ' The second placeholder gets the "has ID" literal plus the recurrence ID only for
            ' recurring appointments, and an empty string otherwise.
            Dim Description As String = String.Format(ReturnLiteral(LiteralTypes.AppointmentEditing), If(e.Appointment.IsRecurring, ReturnLiteral(LiteralTypes.Recurring), ReturnLiteral(LiteralTypes.Appointment)), If(e.Appointment.IsRecurring, ReturnLiteral(LiteralTypes.HasID) & e.Appointment.RecurrenceInfo.Id.ToString, ""), e.Appointment.Subject, GetTotalAppointments)

            Session.CreateAnAuditEntry(UserID, Caption, Description, False, ReturnLiteral(LiteralTypes.Schedule), ReturnLiteral(LiteralTypes.Edit), 8047, Session.ConnectionProfiles.ReturnConnection(Session.ConnectionProfiles.SelectedConnection))

            e.DialogResult = temp.ShowDialog
            ' Setting Handled stops the scheduler from also showing its built-in edit form.
            e.Handled = True
        Finally
            temp.Dispose()
            ' Because this sits in Finally, an edit is counted even if auditing or the dialog
            ' fails.
            Session.CurrentUsage.ScheduleEdited += 1
        End Try
    End Sub

    Private Sub ASQueue_ExecuteQueueJob(ByVal Job As ASQueueJob)
        Session.PerformanceTime.Type = ReturnLiteral(59)
        ' Each job starts with an empty DataSet.
        Session.CurrentDataSet = New DataSet
        If Not Session.ConnectionProfiles.Exists(Job.Job.ConnectionProfileName) Then
            ' An unknown profile named by this literal is added as a blank schema and selected
            ' without opening it, but only when the current space has no SQL database.
            If Job.Job.ConnectionProfileName = ReturnLiteral(61) AndAlso Session.CurrentSpace.SQLDatabase = "" Then
                Dim newconn As New ConnectionSchema
                newconn.ConnectionName = ReturnLiteral(61)
                Session.ConnectionProfiles.AddConnection(newconn)
                Session.ConnectionProfiles.SetConnection(ReturnLiteral(61))
            Else
                ' The result of opening the connection is never checked, so the profile is
                ' selected even if opening failed.
                Session.ConnectionProfiles.AddConnection(Job.Job.ConnectionProfileName)

                Dim result As Boolean = Session.ConnectionProfiles.OpenConnection(Job.Job.ConnectionProfileName)
                Session.ConnectionProfiles.SetConnection(Job.Job.ConnectionProfileName)
            End If
        Else
            If Not Session.ConnectionProfiles.ConnectionOpen(Job.Job.ConnectionProfileName) Then
                Dim result As Boolean = Session.ConnectionProfiles.OpenConnection(Job.Job.ConnectionProfileName)
            End If

            Session.ConnectionProfiles.SetConnection(Job.Job.ConnectionProfileName)
        End If

        ' A separate-session job leaves here with its connection already switched, unless the SS
        ' flag is set.
        If Job.Job.SeparateSession And Not Session.PerformanceTime.SS Then Exit Sub

        OpenView(Job.Job.View, True)
        Session.CurrentUsage.ExecutionsRan += 1
        VDMInitiateSearch()
    End Sub

End Class
End Namespace
