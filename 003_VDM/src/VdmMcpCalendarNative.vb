' Builds DevExpress Scheduler appointments from request definitions and projects their upcoming
' occurrences for preview. Storage creates a store whose Jobs custom field maps to DataFieldOne.
' Build checks the definition's text, time zone, start and recurrence, then creates the
' appointment and adds it to that store. Preview reads back the first occurrences with their UTC
' equivalents. Zone and LocalTime serve both paths, so the same time-zone and wall-clock rules
' apply. Option Compare Text makes = and <> ignore case, but the array Contains checks stay
' ordinal.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports ModelContextProtocol
Imports DevExpress.XtraScheduler

''' <summary>
''' Native Scheduler object construction and preview projection.
''' </summary>
Partial Friend NotInheritable Class VdmMcpCalendarNative

    Friend Shared Function Storage(zone As String) As SchedulerDataStorage
        Dim result As New SchedulerDataStorage With {.TimeZoneId = zone}
        result.Appointments.CustomFieldMappings.Add(
            New AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
        Return result
    End Function

    ''' <summary>
    ''' Every check throws McpException, and the Add call is reached only after all of them pass, so
    ''' a rejected definition is never added to the storage. When saved is True the future-start
    ''' check is skipped.
    ''' </summary>
    Friend Shared Function Build(storage As SchedulerDataStorage, draft As VdmMcpCalendarDraft, jobs As String(), Optional saved As Boolean = False) As Appointment
        Dim definition = draft.Definition
        Text(definition.Subject, 250, True)
        Text(definition.Description, 16384, False)
        Text(definition.Location, 250, False)
        ' 10080 minutes is seven days.
        If definition.DurationMinutes < 1 OrElse definition.DurationMinutes > 10080 Then Throw New McpException("duration_minutes must be 1–10080.")
        Dim zoneInfo = Zone(definition.TimeZone), [local] = LocalTime(definition.StartLocal, zoneInfo)
        Dim utc = TimeZoneInfo.ConvertTimeToUtc([local], zoneInfo)
        ' The start is compared in UTC. If now is 12:00:00 UTC, a start converting to 12:00:10 UTC
        ' is rejected, while 12:00:20 passes.
        If Not saved AndAlso utc <= DateTime.UtcNow.AddSeconds(15) Then Throw New McpException("Choose a future start_local at least 15 seconds from now; missed/past runs are not backfilled.")
        ' A missing recurrence object acts as frequency none with interval 1, which is a one-time
        ' appointment.
        Dim recurrence = If(definition.Recurrence, New VdmMcpAppointmentRecurrence)
        ' Contains is ordinal here, so frequency must be lowercase as listed, even though the
        ' later = comparisons ignore case.
        If Not {"none", "daily", "weekly", "monthly", "yearly"}.Contains(recurrence.Frequency) Then Throw New McpException("frequency must be none, daily, weekly, monthly or yearly.")
        If recurrence.Interval < 1 OrElse recurrence.Interval > 99 Then Throw New McpException("recurrence interval must be 1–99.")
        If recurrence.OccurrenceCount.HasValue AndAlso recurrence.UntilDate IsNot Nothing Then Throw New McpException("Choose occurrence_count or until_date, not both.")
        ' A one-time appointment must leave every recurrence field unset and keep interval at its
        ' default of 1.
        If recurrence.Frequency = "none" AndAlso (recurrence.OccurrenceCount.HasValue OrElse recurrence.UntilDate IsNot Nothing OrElse
                recurrence.WeekDays IsNot Nothing OrElse recurrence.DayOfMonth.HasValue OrElse recurrence.WeekOfMonth IsNot Nothing OrElse
                recurrence.Month.HasValue OrElse recurrence.Interval <> 1) Then
            Throw New McpException("A one-time appointment cannot contain recurrence rules.")
        End If
        Dim appointment = storage.CreateAppointment(If(recurrence.Frequency = "none", AppointmentType.Normal, AppointmentType.Pattern),
            [local], TimeSpan.FromMinutes(definition.DurationMinutes), definition.Subject)
        ' The appointment takes the draft's id, which ties the stored appointment to its draft.
        CType(appointment, IIdProvider).SetId(draft.Id)
        appointment.TimeZoneId = zoneInfo.Id
        appointment.Description = If(definition.Description, "")
        appointment.Location = If(definition.Location, "")
        ' Job names are stored pipe-joined in the Jobs field that Storage maps to DataFieldOne;
        ' for example, A and B become A|B.
        CType(appointment, IPersistentObject).CustomFields("Jobs") = String.Join("|", jobs)
        If recurrence.Frequency <> "none" Then
            With appointment.RecurrenceInfo
                ' Enum parsing ignores case here, so daily maps to RecurrenceType.Daily.
                .Type = CType([Enum].Parse(GetType(RecurrenceType), recurrence.Frequency, True), RecurrenceType)
                ' NoEndDate stays unless occurrence_count or until_date replaces it below. Having
                ' both was already rejected.
                .Start = [local] : .Periodicity = recurrence.Interval : .Range = RecurrenceRange.NoEndDate
                If recurrence.OccurrenceCount.HasValue Then
                    If recurrence.OccurrenceCount < 1 OrElse recurrence.OccurrenceCount > 10000 Then Throw New McpException("occurrence_count must be 1–10000.")
                    .Range = RecurrenceRange.OccurrenceCount : .OccurrenceCount = recurrence.OccurrenceCount.Value
                ElseIf recurrence.UntilDate IsNot Nothing Then
                    Dim [until] As DateTime
                    ' The comparison uses only the date part of the start, so an until_date on the
                    ' same day as start_local is accepted.
                    If Not DateTime.TryParseExact(recurrence.UntilDate, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, [until]) OrElse [until] < [local].Date Then Throw New McpException("until_date must be yyyy-MM-dd on or after start_local.")
                    .Range = RecurrenceRange.EndByDate : .End = [until].Date
                End If
                Dim days As WeekDays = 0
                ' Week days combine as flags: Monday and Wednesday set both bits, and a repeated
                ' name changes nothing. Names must match case exactly, because Contains is
                ' ordinal.
                For Each day In If(recurrence.WeekDays, Array.Empty(Of String))
                    If Not {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}.Contains(day) Then Throw New McpException("week_days must use full English weekday names.")
                    days = days Or CType([Enum].Parse(GetType(WeekDays), day), WeekDays)
                Next
                ' Weekly needs at least one day and allows no monthly or yearly fields.
                If recurrence.Frequency = "weekly" Then
                    If days = 0 Then Throw New McpException("Weekly recurrence requires week_days.")
                    If recurrence.DayOfMonth.HasValue OrElse recurrence.WeekOfMonth IsNot Nothing OrElse recurrence.Month.HasValue Then Throw New McpException("Weekly recurrence cannot contain monthly/yearly fields.")
                    .WeekDays = days
                ElseIf recurrence.Frequency = "monthly" OrElse recurrence.Frequency = "yearly" Then
                    If recurrence.Frequency = "monthly" AndAlso recurrence.Month.HasValue Then Throw New McpException("month applies only to yearly recurrence.")
                    If recurrence.Frequency = "yearly" AndAlso (Not recurrence.Month.HasValue OrElse recurrence.Month < 1 OrElse recurrence.Month > 12) Then Throw New McpException("Yearly recurrence requires month=1–12.")
                    If recurrence.Frequency = "yearly" Then .Month = recurrence.Month.Value
                    ' Relative form, e.g. Second with Tuesday for the second Tuesday. It needs
                    ' week days and excludes day_of_month.
                    If recurrence.WeekOfMonth IsNot Nothing Then
                        If recurrence.DayOfMonth.HasValue OrElse days = 0 OrElse Not {"First", "Second", "Third", "Fourth", "Last"}.Contains(recurrence.WeekOfMonth) Then Throw New McpException("Relative monthly/yearly recurrence needs week_of_month First/Second/Third/Fourth/Last and week_days; omit day_of_month.")
                        .WeekOfMonth = CType([Enum].Parse(GetType(WeekOfMonth), recurrence.WeekOfMonth), WeekOfMonth) : .WeekDays = days
                    Else
                        ' Absolute form needs day_of_month between 1 and 31 and no week days.
                        If Not recurrence.DayOfMonth.HasValue OrElse recurrence.DayOfMonth < 1 OrElse recurrence.DayOfMonth > 31 OrElse days <> 0 Then Throw New McpException("Monthly/yearly recurrence requires day_of_month=1–31, or week_of_month with week_days.")
                        .WeekOfMonth = WeekOfMonth.None : .DayNumber = recurrence.DayOfMonth.Value
                    End If
                Else
                    ' Daily accepts only interval and range. Any day, week, month or week-day
                    ' field is rejected.
                    If recurrence.DayOfMonth.HasValue OrElse recurrence.WeekOfMonth IsNot Nothing OrElse recurrence.Month.HasValue OrElse days <> 0 Then Throw New McpException("Daily recurrence uses interval and optional range only.")
                End If
            End With
        End If
        storage.Appointments.Add(appointment)
        Return appointment
    End Function

    ''' <summary>
    ''' Expands the storage's appointments over ten years from the definition's start, sorts them by
    ''' start and keeps the first ten. Each start is read as wall-clock time in the zone. A start in
    ''' a daylight-saving gap or repeated hour gets no UtcStart and has IsUnresolvedGap set to True,
    ''' because its UTC instant does not exist or is not unique.
    ''' </summary>
    Friend Shared Function Preview(storage As SchedulerDataStorage, value As VdmMcpAppointmentDefinition) As Object()
        Dim zoneInfo = Zone(value.TimeZone), local = LocalTime(value.StartLocal, zoneInfo)
        Return storage.GetAppointments(New TimeInterval(local, local.AddYears(10))).Cast(Of Appointment)().
            OrderBy(Function(item) item.Start).Take(10).Select(Function(item)
                                                                   Dim inGap = DateTime.SpecifyKind(item.Start, DateTimeKind.Unspecified)
                                                                   Dim unresolved = zoneInfo.IsAmbiguousTime(inGap) OrElse zoneInfo.IsInvalidTime(inGap)
                                                                   Return New With {
                                                                       .LocalStart = inGap.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                                                                       .Zone = zoneInfo.Id,
                                                                       .UtcStart = If(unresolved, Nothing, TimeZoneInfo.ConvertTimeToUtc(inGap, zoneInfo).ToString("O", CultureInfo.InvariantCulture)),
                                                                       .IsUnresolvedGap = unresolved}
                                                               End Function).ToArray()
    End Function

    ''' <summary>
    ''' Blank names are refused. An IANA name that Net48.TryConvertIanaIdToWindowsId converts is
    ''' replaced by its Windows id; any other name is looked up as given. Only not-found and
    ''' invalid-zone errors become McpException, and other exceptions propagate.
    ''' </summary>
    Friend Shared Function Zone(name As String) As TimeZoneInfo
        If String.IsNullOrWhiteSpace(name) Then Throw New McpException("Supply time_zone explicitly; use the calendar's reported time zone unless the user specifies another.")
        Try
            Dim windows As String = Nothing
            If Net48.TryConvertIanaIdToWindowsId(name, windows) Then name = windows
            Return TimeZoneInfo.FindSystemTimeZoneById(name)
        Catch exception As Exception When TypeOf exception Is TimeZoneNotFoundException OrElse TypeOf exception Is InvalidTimeZoneException
            Throw New McpException("Unknown time_zone. Supply a valid Windows or IANA time-zone identifier.")
        End Try
    End Function

    ''' <summary>
    ''' Accepts minutes with or without seconds, and no offset in the string. A time the zone skips
    ''' or repeats is refused, such as 02:30 on a night when clocks jump from 02:00 to 03:00. The
    ''' result has Unspecified kind, so later conversions treat it as wall-clock time in the zone.
    ''' </summary>
    Friend Shared Function LocalTime(value As String, zone As TimeZoneInfo) As DateTime
        Dim result As DateTime
        If Not DateTime.TryParseExact(value, {"yyyy-MM-ddTHH:mm", "yyyy-MM-ddTHH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Throw New McpException("start_local must be yyyy-MM-ddTHH:mm[:ss], with time_zone supplied separately.")
        If zone.IsInvalidTime(result) OrElse zone.IsAmbiguousTime(result) Then Throw New McpException("start_local falls in a daylight-saving gap or repeated hour. Choose an unambiguous local time.")
        Return DateTime.SpecifyKind(result, DateTimeKind.Unspecified)
    End Function

    ''' <summary>
    ''' Parses the bytes with DTDs prohibited, no resolver, whitespace preserved and a cap of
    ''' 16,777,216 characters. A DTD or a document over the cap makes loading throw XmlException.
    ''' </summary>
    Friend Shared Function XmlDocument(bytes As Byte()) As Xml.Linq.XDocument
        Using stream As New MemoryStream(bytes)
            Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing, .MaxCharactersInDocument = 16777216}
            Using reader = Xml.XmlReader.Create(stream, settings)
                Return Xml.Linq.XDocument.Load(reader, Xml.Linq.LoadOptions.PreserveWhitespace)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' AndAlso binds tighter than OrElse, so this fails when a required value is blank, or when a
    ''' non-null value is longer than length or contains a null character. A null optional value
    ''' passes.
    ''' </summary>
    Friend Shared Sub Text(value As String, length As Integer, required As Boolean)
        If required AndAlso String.IsNullOrWhiteSpace(value) OrElse value IsNot Nothing AndAlso (value.Length > length OrElse value.IndexOf(ChrW(0)) >= 0) Then Throw New McpException("Appointment text is missing, too long or contains null characters.")
    End Sub

End Class
