' Imports appointments from an XML calendar file the user picks, by loading it into a temporary
' scheduler storage and rebuilding each entry in SchedulerDataStorage1 with its times, recurrence
' pattern and seven custom fields. When SQL-backed scheduling is on, the scheduler's appointment
' data is reloaded and rebound every time the mouse enters the scheduler. A settings-grid handler
' copies the scheduler connection setting into a form field. Option Compare Text makes the string
' comparisons here case-insensitive, so a row named "schedulerconnection" also matches in the
' settings handler.
Option Compare Text

Imports DevExpress.XtraScheduler

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Written only by PropertyGridSettings_CellValueChanging, which copies
    ''' VDMSetting.SchedulerConnection into it.
    ''' </summary>
    Private AppointmentCallColor As String
    ''' <summary>
    ''' Handles the import button: file dialog, then XML load into a scratch storage, then a copy
    ''' into SchedulerDataStorage1, then rebinding ASScheduler. Every exception from these steps
    ''' ends in the Catch below.
    ''' </summary>
    Private Sub BtnImportCalendar_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnImportCalendar.ItemClick
        Try


            ' The dialog opens in the configured calendar folder.
            Dim X As New OpenFileDialog
            X.InitialDirectory = VDMSetting.CalendarLocation
            Dim dr As System.Windows.Forms.DialogResult

            dr = X.ShowDialog
            ' The import proceeds only when a file name came back and the dialog was not
            ' cancelled.
            If X.FileName <> "" AndAlso dr <> System.Windows.Forms.DialogResult.Cancel Then
                If IO.File.Exists(X.FileName) Then
                    ' FileShare.ReadWrite lets the file be opened even while another process holds
                    ' it open for writing.
                    Dim Z As New System.IO.FileStream(X.FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    ' The scratch storage needs the same custom field mappings as the target.
                    ' Without them, LoadFromXml would not carry the custom values that the copy
                    ' loop reads by name.
                    Dim TempStorage As New DevExpress.XtraScheduler.SchedulerDataStorage
                    TempStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CaseID", "CaseID"))
                    TempStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("AppointmentType", "AppointmentType"))
                    Dim K As Integer = TempStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CalendarEntryCreator", "CalendarEntryCreator"))
                    Dim L As Integer = TempStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CalendarEntryEditor", "CalendarEntryEditor"))
                    Dim M As Integer = TempStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CaseGroup", "CaseGroup"))
                    Dim N As Integer = TempStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CaseOpening", "CaseOpening"))
                    Dim O As Integer = TempStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("PRIORITY", "PRIORITY"))
                    Try
                        TempStorage.Appointments.LoadFromXml(Z)
                    Finally
                        ' The stream is closed right after loading, also when loading fails, so the
                        ' file is not held during the copy loop.
                        Z.Close()
                        Z.Dispose()
                    End Try
                    ' Deleted occurrences are skipped. Changed occurrences are recreated as Normal
                    ' appointments with their own start, end and subject, so they stand alone in
                    ' the target. Every other entry keeps its source type.
                    For i = 0 To TempStorage.Appointments.Count - 1
                        If TempStorage.Appointments(i).Type <> AppointmentType.DeletedOccurrence Then
                            If TempStorage.Appointments(i).Type = AppointmentType.ChangedOccurrence Then
                                Dim AP As Appointment = SchedulerDataStorage1.CreateAppointment(AppointmentType.Normal, TempStorage.Appointments(i).Start, TempStorage.Appointments(i).End, TempStorage.Appointments(i).Subject)
                                AP.StatusKey = TempStorage.Appointments(i).StatusKey
                                AP.CustomFields("CaseID") = TempStorage.Appointments(i).CustomFields("CaseID")
                                ' CaseID and CalendarEntryCreator are copied as they are. The
                                ' other five custom fields pass through
                                ' SchedulerInfo.SetCustomField first. The same split is repeated
                                ' in both branches below.
                                AP.CustomFields("AppointmentType") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("AppointmentType"))
                                AP.CustomFields("CalendarEntryCreator") = TempStorage.Appointments(i).CustomFields("CalendarEntryCreator")
                                AP.CustomFields("CalendarEntryEditor") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CalendarEntryEditor"))
                                AP.CustomFields("CaseGroup") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CaseGroup"))
                                AP.CustomFields("CaseOpening") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CaseOpening"))
                                AP.CustomFields("PRIORITY") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("PRIORITY"))
                                ' AssigneApptTaskID is called only when all seven custom fields on
                                ' the new appointment are Nothing after copying. It receives the
                                ' file name, the new appointment and the source appointment. If
                                ' even one field, such as CaseID, holds a value, the call is
                                ' skipped.
                                If AP.CustomFields("CaseID") Is Nothing And AP.CustomFields("AppointmentType") Is Nothing And AP.CustomFields("CalendarEntryCreator") Is Nothing And AP.CustomFields("CalendarEntryEditor") Is Nothing And AP.CustomFields("CaseGroup") Is Nothing And AP.CustomFields("CaseOpening") Is Nothing And AP.CustomFields("PRIORITY") Is Nothing Then
                                    AssigneApptTaskID(X.FileName, AP, TempStorage.Appointments(i))
                                End If
                                Dim RN As Integer = SchedulerDataStorage1.Appointments.Add(AP)
                            Else
                                ' The appointment is created with the source's type, so a Pattern
                                ' stays a Pattern and IsRecurring decides which fields are copied
                                ' next.
                                Dim AP As Appointment = SchedulerDataStorage1.CreateAppointment(TempStorage.Appointments(i).Type, TempStorage.Appointments(i).Start, TempStorage.Appointments(i).End, TempStorage.Appointments(i).Subject)
                                AP.StatusKey = TempStorage.Appointments(i).StatusKey
                                ' For recurring entries, the recurrence settings are copied one
                                ' property at a time; the appointment-level AllDay and Duration
                                ' are not copied in this branch. Non-recurring entries copy
                                ' AllDay, Duration, End and Start directly instead.
                                If AP.IsRecurring = True Then
                                    AP.RecurrenceInfo.AllDay = TempStorage.Appointments(i).RecurrenceInfo.AllDay
                                    AP.RecurrenceInfo.DayNumber = TempStorage.Appointments(i).RecurrenceInfo.DayNumber
                                    AP.RecurrenceInfo.Duration = TempStorage.Appointments(i).RecurrenceInfo.Duration
                                    AP.RecurrenceInfo.End = TempStorage.Appointments(i).RecurrenceInfo.End
                                    AP.RecurrenceInfo.FirstDayOfWeek = TempStorage.Appointments(i).RecurrenceInfo.FirstDayOfWeek
                                    AP.RecurrenceInfo.Month = TempStorage.Appointments(i).RecurrenceInfo.Month
                                    AP.RecurrenceInfo.OccurrenceCount = TempStorage.Appointments(i).RecurrenceInfo.OccurrenceCount
                                    AP.RecurrenceInfo.Periodicity = TempStorage.Appointments(i).RecurrenceInfo.Periodicity
                                    AP.RecurrenceInfo.Range = TempStorage.Appointments(i).RecurrenceInfo.Range
                                    AP.RecurrenceInfo.Start = TempStorage.Appointments(i).RecurrenceInfo.Start
                                    AP.RecurrenceInfo.Type = TempStorage.Appointments(i).RecurrenceInfo.Type
                                    AP.RecurrenceInfo.WeekDays = TempStorage.Appointments(i).RecurrenceInfo.WeekDays
                                    AP.RecurrenceInfo.WeekOfMonth = TempStorage.Appointments(i).RecurrenceInfo.WeekOfMonth
                                    AP.CustomFields("CaseID") = TempStorage.Appointments(i).CustomFields("CaseID")
                                    AP.CustomFields("AppointmentType") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("AppointmentType"))
                                    AP.CustomFields("CalendarEntryCreator") = TempStorage.Appointments(i).CustomFields("CalendarEntryCreator")
                                    AP.CustomFields("CalendarEntryEditor") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CalendarEntryEditor"))
                                    AP.CustomFields("CaseGroup") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CaseGroup"))
                                    AP.CustomFields("CaseOpening") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CaseOpening"))
                                    AP.CustomFields("PRIORITY") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("PRIORITY"))
                                    If AP.CustomFields("CaseID") Is Nothing And AP.CustomFields("AppointmentType") Is Nothing And AP.CustomFields("CalendarEntryCreator") Is Nothing And AP.CustomFields("CalendarEntryEditor") Is Nothing And AP.CustomFields("CaseGroup") Is Nothing And AP.CustomFields("CaseOpening") Is Nothing And AP.CustomFields("PRIORITY") Is Nothing Then
                                        AssigneApptTaskID(X.FileName, AP, TempStorage.Appointments(i))
                                    End If
                                Else
                                    AP.AllDay = TempStorage.Appointments(i).AllDay
                                    AP.Duration = TempStorage.Appointments(i).Duration
                                    AP.End = TempStorage.Appointments(i).End
                                    AP.Start = TempStorage.Appointments(i).Start
                                    AP.CustomFields("CaseID") = TempStorage.Appointments(i).CustomFields("CaseID")
                                    AP.CustomFields("AppointmentType") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("AppointmentType"))
                                    AP.CustomFields("CalendarEntryCreator") = TempStorage.Appointments(i).CustomFields("CalendarEntryCreator")
                                    AP.CustomFields("CalendarEntryEditor") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CalendarEntryEditor"))
                                    AP.CustomFields("CaseGroup") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CaseGroup"))
                                    AP.CustomFields("CaseOpening") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("CaseOpening"))
                                    AP.CustomFields("PRIORITY") = SchedulerInfo.SetCustomField(TempStorage.Appointments(i).CustomFields("PRIORITY"))
                                    ' Same all-empty test as in the changed-occurrence branch,
                                    ' applied to non-recurring entries.
                                    If AP.CustomFields("CaseID") Is Nothing And AP.CustomFields("AppointmentType") Is Nothing And AP.CustomFields("CalendarEntryCreator") Is Nothing And AP.CustomFields("CalendarEntryEditor") Is Nothing And AP.CustomFields("CaseGroup") Is Nothing And AP.CustomFields("CaseOpening") Is Nothing And AP.CustomFields("PRIORITY") Is Nothing Then
                                        AssigneApptTaskID(X.FileName, AP, TempStorage.Appointments(i))
                                    End If
                                End If
                                ' Added only after all fields are set, so the storage receives the
                                ' appointment complete.
                                Dim RN As Integer = SchedulerDataStorage1.Appointments.Add(AP)
                            End If
                        End If
                    Next
                    ' After the loop, the field is pointed at a fresh storage that
                    ' SetupSchedulerDataStorage then prepares. It is this new object that gets
                    ' assigned to ASScheduler below.
                    SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage
                    SetupSchedulerDataStorage()
                End If
                ' This rebinding sits outside the File.Exists check. It therefore runs whenever a
                ' file was chosen, even one that no longer exists.
                ASScheduler.DataStorage = SchedulerDataStorage1
                ASScheduler.RefreshData()
            End If
        Catch ex As Exception
            ' An exception ends the import at the failing step. Appointments already added stay in
            ' the storage, and the storage swap and rebinding above are skipped. The message is
            ' logged with the handler name and code 15261.
            LogError(General, "", "BtnImportCalendar_ItemClick: " & ex.Message, False, "", "VDMMain", 15261, ReturnConnection(SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Reloads on every mouse entry, not once, while SchedulerUseSQL is set. With the setting off,
    ''' the storage is left as it is.
    ''' </summary>
    Private Sub ASScheduler_MouseEnter(sender As Object, e As EventArgs) Handles ASScheduler.MouseEnter
        Try
            If VDMSetting.SchedulerUseSQL = True Then
                ' LoadData runs before the rebinding, so the storage is pointed at
                ' SchedulerInfo.SchedulerData after the reload. DataMember selects its
                ' "Appointment" member.
                SchedulerInfo.LoadData(True)
                SchedulerDataStorage1.Appointments.DataSource = SchedulerInfo.SchedulerData
                SchedulerDataStorage1.Appointments.DataMember = "Appointment"
            End If
        Catch ex As Exception
            ' Failures in the reload or rebinding are logged with code 15262 and otherwise
            ' ignored, so the scheduler keeps whatever data it had.
            LogError(General, "", "ASScheduler_MouseEnter: " & ex.Message, False, "", "VDMMain", 15262, ReturnConnection(SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' This runs during the edit itself, as CellValueChanging is raised while the value is still
    ''' changing. The name test ignores case because of Option Compare Text.
    ''' </summary>
    Private Sub PropertyGridSettings_CellValueChanging(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridSettings.CellValueChanging
        If e.Row.Name = "SchedulerConnection" Then
            AppointmentCallColor = VDMSetting.SchedulerConnection
        End If
    End Sub


End Class
End Namespace
