Imports System.Xml.Linq
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpSavedCalendarNative

    ''' <summary>
    ''' Puts the saved series family(0) and its saved exceptions (the rest of family) into
    ''' storage, as Preview does without a patch, and returns the pattern appointment so its
    ''' occurrences can be computed.
    ''' </summary>
    Private Shared Function OccurrencePattern(storage As DevExpress.XtraScheduler.SchedulerDataStorage, family As VdmMcpSavedCalendarEntry(), zoneId As String) As DevExpress.XtraScheduler.Appointment
        Dim entry = family(0)
        If entry.Type <> 1 Then Throw New McpException("Occurrences exist only for a saved recurring series.")
        Dim pattern = storage.CreateAppointment(DevExpress.XtraScheduler.AppointmentType.Pattern)
        pattern.Start = Time(entry, "StartDate")
        pattern.End = Time(entry, "EndDate")
        pattern.AllDay = AllDay(entry)
        pattern.TimeZoneId = zoneId
        pattern.Subject = Value(entry, "Subject", "")
        CheckRecurrence(entry.Recurrence)
        pattern.RecurrenceInfo.FromXml(entry.Recurrence.ToString(SaveOptions.DisableFormatting))
        storage.Appointments.Add(pattern)
        For Each exception In family.Skip(1)
            Dim saved = pattern.CreateException(CType(exception.Type, DevExpress.XtraScheduler.AppointmentType), ExceptionIndex(exception))
            saved.Start = Time(exception, "StartDate")
            saved.End = Time(exception, "EndDate")
            saved.AllDay = AllDay(exception)
        Next
        Return pattern
    End Function

End Class
