' Turns saved calendar entries into MCP-facing descriptions, validated patch column sets, and
' previews of upcoming or selectable occurrences. An entry is either a keyed column dictionary
' (Node is Nothing, with StartDate/EndDate keys) or an XML node whose attributes use Start/End,
' and Value and Time hide that difference. A "family" array always holds the series or appointment
' at index 0 and its saved exceptions after it. Preview, ListOccurrences and OccurrenceTarget
' rebuild that family inside a temporary scheduler storage to compute occurrences. The usual
' single-occurrence path is OccurrenceTarget, then OccurrenceColumns, then PatchedOccurrence.
' Option Compare Text makes every String `=`/`<>` in this file case-insensitive.
Option Compare Text

Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports System.Text.Json
Imports System.Xml.Linq
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpSavedCalendarNative
    ''' <summary>
    ''' Returns the fallback when the field is absent or stored as Nothing. Otherwise it formats
    ''' with the invariant culture, so a stored Date comes back as "MM/dd/yyyy HH:mm:ss". Key
    ''' matching follows the Values dictionary's own comparer.
    ''' </summary>
    Friend Shared Function Value(entry As VdmMcpSavedCalendarEntry, field As String, Optional fallback As String = "") As String
        Dim raw As Object = Nothing
        If Not entry.Values.TryGetValue(field, raw) OrElse raw Is Nothing Then Return fallback
        Return Convert.ToString(raw, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' For node-backed entries, "StartDate" (compared case-insensitively) maps to attribute Start
    ''' and any other field maps to End. Results are Unspecified-kind wall-clock values, so they
    ''' compare directly with other zone-local dates and can be passed to TimeZoneInfo conversions.
    ''' </summary>
    Friend Shared Function Time(entry As VdmMcpSavedCalendarEntry, field As String) As Date
        Dim key As String = If(entry.Node Is Nothing, field, If(field = "StartDate", "Start", "End"))
        Dim raw As Object = Nothing
        If entry.Values.TryGetValue(key, raw) AndAlso TypeOf raw Is Date Then
            Return DateTime.SpecifyKind(CDate(raw), DateTimeKind.Unspecified)
        End If

        Dim parsed As Date
        ' A missing key yields "", which fails to parse, so an entry without a usable start or end
        ' throws instead of defaulting.
        If Not DateTime.TryParse(Value(entry, key, ""), CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Throw New McpException("The saved appointment date format is unsupported. Review this appointment locally in VDM.")
        Return DateTime.SpecifyKind(parsed, DateTimeKind.Unspecified)
    End Function

    ''' <summary>
    ''' Reads the pipe-separated job list from DataFieldOne. Empty segments are dropped, so "a||b|"
    ''' gives {"a","b"} and a missing field gives an empty array.
    ''' </summary>
    Friend Shared Function Jobs(entry As VdmMcpSavedCalendarEntry) As String()
        Dim raw As String = Value(entry, "DataFieldOne", "")
        ' The 12-character prefix is stripped and the rest is Base64 holding one NRBF record. Only
        ' a single string record is accepted. Malformed Base64 propagates as an exception, which
        ' Describe catches.
        If raw.StartsWith("~Xtra#Base64", StringComparison.Ordinal) Then
            Using stream = New IO.MemoryStream(Convert.FromBase64String(raw.Substring(12)))
                Dim payload = Formats.Nrbf.NrbfDecoder.Decode(stream)
                If TypeOf payload IsNot Formats.Nrbf.PrimitiveTypeRecord(Of String) Then Throw New McpException("The saved job reference layout is unsupported.")
                raw = DirectCast(payload, Formats.Nrbf.PrimitiveTypeRecord(Of String)).Value
            End Using
        End If

        Return raw.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Every family member's DataFieldFive must read as an empty DateTime list. A missing value,
    ''' Nothing, or an empty string counts as idle. A non-empty list, or a value the reader cannot
    ''' turn into a list (Nothing), aborts the operation.
    ''' </summary>
    Friend Shared Sub RequireIdle(family As VdmMcpSavedCalendarEntry())
        For Each current As VdmMcpSavedCalendarEntry In family
            Dim rawActive As Object = Nothing
            If Not current.Values.TryGetValue("DataFieldFive", rawActive) OrElse rawActive Is Nothing Then Continue For
            ' Non-string values get a placeholder here only so they skip the empty-string
            ' shortcut; the original object still goes to the reader unchanged.
            Dim activeText As String = CStr(If(TypeOf rawActive Is String, rawActive, "not-empty"))
            If activeText = "" Then Continue For

            If TypeOf rawActive Is String Then
                Dim serialized As String = CStr(rawActive)
                ' The length cap runs before any regex or Base64 work on the value.
                If serialized.Length > 262144 Then Throw New McpException("The scheduler reservation payload is too large to verify; no markers were changed.")

                ' Expected shape: prefix, count, ", ", then exactly count items of "Byte,, n, ".
                ' For example, "~Xtra#Array2, Byte,, 1, Byte,, 2, " gives count 2 and bytes {1,2}.
                ' Any text that does not match is passed to the reader as the original string.
                If serialized.StartsWith("~Xtra#Array", StringComparison.Ordinal) Then
                    Dim match = System.Text.RegularExpressions.Regex.Match(serialized,
                        "\A~Xtra#Array(?<count>[0-9]{1,5}), (?<items>(?:Byte,, [0-9]{1,3}, )*)\z")
                    If match.Success Then
                        Dim count As Integer = Integer.Parse(match.Groups("count").Value, CultureInfo.InvariantCulture)
                        Dim itemMatches = System.Text.RegularExpressions.Regex.Matches(match.Groups("items").Value, "Byte,, (?<value>[0-9]{1,3}), ")
                        ' The declared count must equal the number of parsed items and be at most
                        ' 65536; otherwise rawActive stays the original string.
                        If count <= 65536 AndAlso itemMatches.Count = count Then
                            Dim recoveredBytes(count - 1) As Byte
                            Dim fixedArray As Boolean = True
                            For index = 0 To count - 1
                                ' The regex admits values such as 300 that do not fit a Byte.
                                ' TryParse rejects them, which leaves the whole value unconverted.
                                If Not Byte.TryParse(itemMatches(index).Groups("value").Value, recoveredBytes(index)) Then
                                    fixedArray = False
                                    Exit For
                                End If
                            Next

                            ' A zero-length array is replaced by the UTF-8 bytes of the text "[]"
                            ' instead of an empty byte array.
                            If fixedArray Then rawActive = If(count = 0, Encoding.UTF8.GetBytes("[]"), recoveredBytes)
                        End If
                    End If
                ElseIf serialized.StartsWith("~Xtra#Base64", StringComparison.Ordinal) Then
                    ' A byte-array record becomes its bytes and a string record becomes its
                    ' string. Any other record falls back to the raw Base64-decoded bytes.
                    Dim serializedBytes As Byte() = Convert.FromBase64String(serialized.Substring(12))
                    Using stream = New IO.MemoryStream(serializedBytes)
                        Dim payload = Formats.Nrbf.NrbfDecoder.Decode(stream)

                        Dim array = TryCast(payload, Formats.Nrbf.SZArrayRecord(Of Byte))
                        If array IsNot Nothing Then
                            rawActive = array.GetArray(True)
                        ElseIf TypeOf payload Is Formats.Nrbf.PrimitiveTypeRecord(Of String) Then
                            rawActive = DirectCast(payload, Formats.Nrbf.PrimitiveTypeRecord(Of String)).Value
                        Else
                            rawActive = serializedBytes
                        End If
                    End Using
                End If
            End If

            ' A Nothing result is treated the same as active reservations, so unreadable markers
            ' block the change.
            Dim active = PELLANIA.Models.Scheduler.SchedulerCustomFieldReader.ReadCustomField(Of List(Of DateTime))(rawActive)
            If active Is Nothing OrElse active.Count > 0 Then _
                Throw New McpException("This appointment has active or unverified scheduler reservations. Let its owner finish/release them, then reopen and review. MCP never clears runtime markers or cancels running jobs.")
        Next
    End Sub

    ''' <summary>
    ''' Builds the read-only projection of one entry. Only the first 50 saved job references are
    ''' considered, and each must be fully qualified and lie under jobRoot; accepted ones are listed
    ''' relative to it. For example, with root C:\Jobs, C:\Jobs\a\b.job becomes a\b.job, while
    ''' C:\Other\x.job is skipped. Any skip, more than 50 references, a blank root or a decode
    ''' failure sets job_reference_metadata_complete to False.
    ''' </summary>
    Friend Shared Function Describe(entry As VdmMcpSavedCalendarEntry, zone As String, exceptions As Integer, jobRoot As String) As Object
        Dim references As New List(Of String)()
        Dim referencesComplete As Boolean
        Try
            Dim savedJobs As String() = Jobs(entry)
            referencesComplete = (savedJobs.Length <= 50)
            For Each savedReference In savedJobs.Take(50)
                If String.IsNullOrWhiteSpace(jobRoot) OrElse Not Net48.IsPathFullyQualified(savedReference) Then
                    referencesComplete = False
                    Continue For
                End If

                Dim relative As String = Net48.GetRelativePath(jobRoot, savedReference)
                ' A rooted result (for example a different drive) or one that climbs with ".."
                ' means the reference lies outside jobRoot.
                If IO.Path.IsPathRooted(relative) OrElse relative = ".." OrElse relative.StartsWith(".." & IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
                    referencesComplete = False
                Else
                    references.Add(relative)
                End If
            Next
        Catch
            ' References gathered before the failure stay in the list, but the flag tells callers
            ' the list is partial.
            referencesComplete = False
        End Try

        ' Scope is series for Type 1, appointment for Type 0, and linked_exception for every other
        ' type. Text fields are display-truncated through Bound, while start and end are the
        ' stored values formatted by Value.
        Return New With {
                .management_id = entry.Id,
                .management_supported = entry.Supported,
                .scope = If(entry.Type = 1, "series", If(entry.Type = 0, "appointment", "linked_exception")),
                .job_names = references.ToArray(),
                .job_reference_metadata_complete = referencesComplete,
                .subject = Bound(Value(entry, "Subject", ""), 250),
                .description = Bound(Value(entry, "Description", ""), 16384),
                .location = Bound(Value(entry, "Location", ""), 250),
                .start_local = Value(entry, If(entry.Node Is Nothing, "StartDate", "Start"), ""),
                .end_local = Value(entry, If(entry.Node Is Nothing, "EndDate", "End"), ""),
                .time_zone = Value(entry, "TimeZoneId", zone),
                .all_day = AllDay(entry),
                .linked_exception_records = exceptions,
                .note = "Select by management_id, not subject. Job names are lexical references relative to the captured scheduler directory, not proof of file/profile readiness. If job_reference_metadata_complete=false, do not reconstruct the saved job list from this projection. History/opaque data is retained internally. Use the series ID plus occurrence discovery for linked-occurrence edits. Whole-series timing changes with exceptions remain refused."
               }
    End Function

    ''' <summary>
    ''' Only a stored value that parses as a Boolean True counts; a missing or unparsable value
    ''' means not all-day.
    ''' </summary>
    Private Shared Function AllDay(entry As VdmMcpSavedCalendarEntry) As Boolean
        Dim parsed As Boolean
        Return Boolean.TryParse(Value(entry, "AllDay", ""), parsed) AndAlso parsed
    End Function

    ''' <summary>
    ''' A 300-character value with maximum 250 returns its first 250 characters plus the marker, so
    ''' the output can be longer than maximum.
    ''' </summary>
    Private Shared Function Bound(value As String, maximum As Integer) As String
        Return If(value.Length <= maximum, value, value.Substring(0, maximum) & " [display truncated; native value preserved]")
    End Function

    ''' <summary>
    ''' Accepts only a RecurrenceInfo element with no child elements. Every attribute must be in the
    ''' controlled list (local name matched case-sensitively) and have a value of at most 256
    ''' characters. Nothing also throws. Callers run this before passing XML to FromXml.
    ''' </summary>
    Private Shared Sub CheckRecurrence(info As XElement)
        Dim controlled As String() = {"Start", "End", "Id", "WeekDays", "OccurrenceCount", "Range", "Type", "Version", "Periodicity", "DayNumber", "WeekOfMonth", "Month", "Index"}
        If info Is Nothing OrElse info.Name <> "RecurrenceInfo" OrElse info.Elements().Any() OrElse info.Attributes().Any(Function(attribute) (Not controlled.Contains(attribute.Name.LocalName)) OrElse attribute.Value.Length > 256) Then _
            Throw New McpException("This saved recurrence layout cannot be previewed safely by the installed MCP adapter. Its opaque data is retained; review it locally in VDM.")
    End Sub

    ''' <summary>
    ''' Validates a JSON patch and returns only native columns whose values differ from target,
    ''' keyed ordinally by column name. job_names is validated here but produces no column. Timing
    ''' is resolved first, then recurrence, then the exception and future-start rules. An empty
    ''' dictionary means nothing changed.
    ''' </summary>
    Friend Shared Function Columns(target As VdmMcpSavedCalendarEntry, patch As Dictionary(Of String, JsonElement), zone As String, hasExceptions As Boolean) As Dictionary(Of String, Object)
        For Each key In patch.Keys
            If Not VdmMcpSavedCalendarFields.Names.Contains(key) Then Throw New McpException("Use only the advertised saved-appointment settings. History, native IDs and individual exceptions cannot be patched.")
        Next

        Dim result As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        Dim jobsElement As JsonElement
        If patch.TryGetValue("job_names", jobsElement) Then
            ' The array must hold 1 to 50 elements before its items are read.
            If jobsElement.ValueKind <> JsonValueKind.Array OrElse jobsElement.GetArrayLength() < 1 OrElse jobsElement.GetArrayLength() > 50 Then Throw New McpException("job_names must contain 1–50 unique relative saved job filenames.")
            Dim jobNames As String() = jobsElement.EnumerateArray().Select(Function(item) Text(item)).ToArray()
            ' Non-string items throw inside Text. Duplicates are detected case-insensitively, so
            ' "A.job" and "a.job" conflict.
            If jobNames.Any(Function(name) String.IsNullOrWhiteSpace(name) OrElse name.Length > 240) OrElse jobNames.Distinct(StringComparer.OrdinalIgnoreCase).Count() <> jobNames.Length Then Throw New McpException("Supply 1–50 unique relative saved job filenames, each at most 240 characters.")
        End If

        For Each field In {"subject", "description", "location"}
            Dim fieldElement As JsonElement
            If patch.TryGetValue(field, fieldElement) Then
                If fieldElement.ValueKind <> JsonValueKind.String Then Throw New McpException("Appointment text settings require JSON strings.")
                ' Description is limited to 16384 characters and subject and location to 250. The
                ' third argument is True only for subject.
                VdmMcpCalendarNative.Text(fieldElement.GetString(), If(field = "description", 16384, 250), field = "subject")
                ' Capitalises the patch name to the native column name, so "subject" becomes
                ' "Subject".
                Dim key As String = Char.ToUpperInvariant(field(0)) & field.Substring(1)
                ' The comparison is ordinal, so a case-only edit still counts as a change and an
                ' identical value adds nothing.
                If Not String.Equals(fieldElement.GetString(), Value(target, key, ""), StringComparison.Ordinal) Then result(key) = fieldElement.GetString()
            End If
        Next

        ' Baseline timing and zone come from target. A missing or blank stored zone falls back to
        ' the zone argument.
        Dim startLocal As Date = Time(target, "StartDate")
        Dim endLocal As Date = Time(target, "EndDate")
        Dim zoneId As String = Value(target, "TimeZoneId", zone)
        If String.IsNullOrWhiteSpace(zoneId) Then zoneId = zone
        Dim zoneElement As JsonElement
        ' The patched zone is resolved through Zone, and its resulting Id is what is kept and
        ' later compared.
        If patch.TryGetValue("time_zone", zoneElement) Then zoneId = VdmMcpCalendarNative.Zone(Text(zoneElement)).Id

        Dim startElement As JsonElement
        If patch.TryGetValue("start_local", startElement) Then
            ' The new start is read in the effective zone, including a zone patched just above.
            ' For example, 09:00–10:30 moved to 14:00 becomes 14:00–15:30.
            Dim movedStart As Date = VdmMcpCalendarNative.LocalTime(Text(startElement), VdmMcpCalendarNative.Zone(zoneId))
            ' Preserve the duration when only the start is moved.
            endLocal = movedStart.Add(endLocal - startLocal)
            startLocal = movedStart
        End If

        Dim durationElement As JsonElement
        If patch.TryGetValue("duration_minutes", durationElement) Then
            Dim minutes As Integer
            If durationElement.ValueKind <> JsonValueKind.Number OrElse Not durationElement.TryGetInt32(minutes) OrElse minutes < 1 OrElse minutes > 10080 Then Throw New McpException("duration_minutes must be an integer from 1 through 10080.")
            ' Runs after the start move, so an explicit duration overrides the preserved one. For
            ' example, start 14:00 with 45 gives end 14:45. 10080 minutes is seven days.
            endLocal = startLocal.AddMinutes(minutes)
        End If

        ' Compared against freshly read target values, so a patch that lands on the same times
        ' produces no timing columns.
        If startLocal <> Time(target, "StartDate") Then result("StartDate") = startLocal
        If endLocal <> Time(target, "EndDate") Then result("EndDate") = endLocal
        ' For all-day entries that change timing, both ends must stay on midnight and end must be
        ' after start. For example, a duration of 90 minutes from 00:00 ends at 01:30 and is
        ' refused.
        If AllDay(target) AndAlso (result.ContainsKey("StartDate") OrElse result.ContainsKey("EndDate")) AndAlso (startLocal.TimeOfDay <> TimeSpan.Zero OrElse endLocal.TimeOfDay <> TimeSpan.Zero OrElse endLocal <= startLocal) Then _
            Throw New McpException("All-day appointments must retain midnight boundaries and whole-day duration. Changing the native all-day/timed type is unsupported through this tool.")
        ' Emitted only when time_zone was in the patch and the resolved Id differs
        ' case-insensitively from the stored one.
        If zoneId <> Value(target, "TimeZoneId", zone) AndAlso patch.ContainsKey("time_zone") Then result("TimeZoneId") = zoneId

        Dim recurrenceElement As JsonElement
        If patch.TryGetValue("recurrence", recurrenceElement) Then
            If recurrenceElement.ValueKind <> JsonValueKind.Object Then Throw New McpException("recurrence must be a complete structured recurrence definition.")
            ' A series (Type 1) must receive a Frequency other than "none", and any other type
            ' must receive "none". This keeps the native type unchanged.
            Dim recurrence = JsonSerializer.Deserialize(Of VdmMcpAppointmentRecurrence)(recurrenceElement.GetRawText())
            If (target.Type = 1) <> (recurrence.Frequency <> "none") Then Throw New McpException("Converting a saved appointment between one-time and series is unsupported. No native type or record was changed.")

            ' The draft uses the current subject and the possibly patched start, duration and
            ' zone, so the generated rule matches the new timing.
            Dim draft As New VdmMcpCalendarDraft With {.Definition = New VdmMcpAppointmentDefinition With {.Subject = Value(target, "Subject", ""), .StartLocal = startLocal.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture), .DurationMinutes = CInt((endLocal - startLocal).TotalMinutes), .TimeZone = zoneId, .Recurrence = recurrence}}
            Using storage = VdmMcpCalendarNative.Storage(zoneId)
                Dim built = VdmMcpCalendarNative.BuildSaved(storage, draft, Array.Empty(Of String)())
                If target.Type = 1 Then
                    ' The generated RecurrenceInfo gets the series' own Id so DeepEquals only
                    ' reports real rule differences. It is merged into the stored XML only when
                    ' something differs.
                    Dim candidate = VdmMcpCalendarNative.XmlDocument(Encoding.UTF8.GetBytes(built.RecurrenceInfo.ToXml())).Root
                    candidate.SetAttributeValue("Id", target.SeriesId)
                    If Not XNode.DeepEquals(candidate, target.Recurrence) Then result("RecurrenceInfo") = MergeRecurrence(target.Recurrence, candidate)
                End If
            End Using
        ElseIf target.Type = 1 AndAlso (result.ContainsKey("StartDate") OrElse result.ContainsKey("EndDate")) Then
            CheckRecurrence(target.Recurrence)
            Dim adjusted As XElement = New XElement(target.Recurrence)
            Dim preview As New DevExpress.XtraScheduler.RecurrenceInfo()
            ' The unmodified copy is parsed only to read its Range. An end-by-date series keeps
            ' its End attribute, because there it marks the series end rather than the first
            ' occurrence's end.
            preview.FromXml(adjusted.ToString(SaveOptions.DisableFormatting))
            ' Uses the same invariant "MM/dd/yyyy HH:mm:ss" form that OccurrenceTarget and
            ' PatchedOccurrence write.
            adjusted.SetAttributeValue("Start", startLocal.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
            If preview.Range <> DevExpress.XtraScheduler.RecurrenceRange.EndByDate Then adjusted.SetAttributeValue("End", endLocal.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
            result("RecurrenceInfo") = adjusted
        End If

        ' Any timing or recurrence column on a series with exceptions is refused, whichever field
        ' caused it.
        If hasExceptions AndAlso result.Keys.Any(Function(key) {"StartDate", "EndDate", "TimeZoneId", "RecurrenceInfo"}.Contains(key)) Then _
            Throw New McpException("This series has saved exceptions. Timing/recurrence changes are refused so exception indices and dates cannot be silently remapped. Descriptive/job edits and explicitly reviewed whole-series deletion remain available.")
        ' Skips the future-start rule when start is unchanged and either the target is not
        ' one-time or its only changes are non-timing. A subject-only edit returns here, but an
        ' end or zone change on a one-time appointment continues.
        If Not result.ContainsKey("StartDate") AndAlso (target.Type <> 0 OrElse Not result.Keys.Any(Function(key) {"EndDate", "TimeZoneId"}.Contains(key))) Then Return result
        ' The new start, converted to UTC in the effective zone, must be more than 15 seconds
        ' ahead of now.
        If TimeZoneInfo.ConvertTimeToUtc(startLocal, VdmMcpCalendarNative.Zone(zoneId)) <= DateTime.UtcNow.AddSeconds(15) Then _
            Throw New McpException("Timing changes to a one-time appointment require a future start_local. Existing past series anchors may remain unchanged; historical metadata edits remain available.")
        Return result
    End Function

    ''' <summary>
    ''' Removes every owned attribute from a copy of original, so any the generated XML omits
    ''' disappear, then copies all generated attributes except Id. Attributes outside the owned
    ''' list, such as Index, keep their original values unless generated supplies them.
    ''' </summary>
    Private Shared Function MergeRecurrence(original As XElement, generated As XElement) As XElement
        Dim merged As New XElement(original)
        Dim owned As String() = {"Start", "End", "WeekDays", "OccurrenceCount", "Range", "Type", "Version", "Periodicity", "DayNumber", "WeekOfMonth", "Month"}
        For Each attribute In merged.Attributes().Where(Function(item) owned.Contains(item.Name.LocalName)).ToArray()
            attribute.Remove()
        Next

        ' Preserve the native series identity; changing it would detach saved
        ' exceptions/history rows associated with the existing series.
        For Each attribute In generated.Attributes().Where(Function(item) item.Name.LocalName <> "Id")
            merged.SetAttributeValue(attribute.Name, attribute.Value)
        Next
        Return merged
    End Function

    Friend Shared Function Text(value As JsonElement) As String
        ' Any non-string JSON kind, including null, is rejected; there is no coercion from
        ' numbers.
        If value.ValueKind <> JsonValueKind.String Then Throw New McpException("Use JSON strings for text/date/time-zone settings.")
        Return value.GetString()
    End Function

    ''' <summary>
    ''' Builds a throwaway storage with family(0), overlaid with pending columns, plus its
    ''' exceptions. Returns up to 10 earliest appointments starting from now, in the chosen zone,
    ''' over the next 10 years. family must be non-empty.
    ''' </summary>
    Friend Shared Function Preview(family As VdmMcpSavedCalendarEntry(), columns As Dictionary(Of String, Object), zoneName As String) As Object()
        Dim entry = family(0)
        Dim candidateZoneId As String = If(columns.ContainsKey("TimeZoneId"), CStr(columns("TimeZoneId")), Value(entry, "TimeZoneId", zoneName))
        ' Zone precedence: patched TimeZoneId, then stored TimeZoneId, then zoneName when the
        ' stored one is blank.
        Dim zone = VdmMcpCalendarNative.Zone(If(String.IsNullOrWhiteSpace(candidateZoneId), zoneName, candidateZoneId))
        Using storage = VdmMcpCalendarNative.Storage(zone.Id)
            Dim appointment = storage.CreateAppointment(If(entry.Type = 1, DevExpress.XtraScheduler.AppointmentType.Pattern, DevExpress.XtraScheduler.AppointmentType.Normal))
            appointment.Start = If(columns.ContainsKey("StartDate"), CDate(columns("StartDate")), Time(entry, "StartDate"))
            appointment.End = If(columns.ContainsKey("EndDate"), CDate(columns("EndDate")), Time(entry, "EndDate"))
            ' All-day and subject come from the stored entry, since Columns never emits an AllDay
            ' column.
            appointment.AllDay = AllDay(entry)
            appointment.TimeZoneId = zone.Id
            appointment.Subject = Value(entry, "Subject", "")
            If entry.Type = 1 Then
                ' A pending RecurrenceInfo from Columns replaces the stored one. Either way it
                ' passes CheckRecurrence before FromXml.
                Dim recurrence As XElement = If(columns.ContainsKey("RecurrenceInfo"), DirectCast(columns("RecurrenceInfo"), XElement), entry.Recurrence)
                CheckRecurrence(recurrence)
                appointment.RecurrenceInfo.FromXml(recurrence.ToString(SaveOptions.DisableFormatting))
            End If
            storage.Appointments.Add(appointment)
            For Each exception In family.Skip(1)
                Dim occurrenceIndex As Integer = 0
                ' An exception without RecurrenceInfo or without an Index attribute maps to
                ' occurrence 0; a negative or non-integer Index throws.
                Dim indexText As String = CStr(If(exception.Recurrence Is Nothing, Nothing, exception.Recurrence.Attribute("Index")))
                If indexText IsNot Nothing AndAlso (Not Integer.TryParse(indexText, occurrenceIndex) OrElse occurrenceIndex < 0) Then _
                    Throw New McpException("A saved exception has an unsupported native index; no mutation is allowed.")
                ' The saved numeric Type is cast straight to the scheduler's AppointmentType.
                Dim saved = appointment.CreateException(CType(exception.Type, DevExpress.XtraScheduler.AppointmentType), occurrenceIndex)
                saved.Start = Time(exception, "StartDate")
                saved.End = Time(exception, "EndDate")
                saved.AllDay = AllDay(exception)
            Next

            ' The window starts at the current wall-clock time in the zone, so past occurrences
            ' are not shown.
            Dim now As Date = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, zone)
            Return storage.GetAppointments(New DevExpress.XtraScheduler.TimeInterval(now, now.AddYears(10))).Cast(Of DevExpress.XtraScheduler.Appointment)().OrderBy(Function(item) item.Start).Take(10).Select(Function(item)
                    Dim start = DateTime.SpecifyKind(item.Start, DateTimeKind.Unspecified)
                    ' Ambiguous or invalid local starts are flagged and get no UTC value, since
                    ' converting them would not give a single answer.
                    Dim ambiguous As Boolean = zone.IsAmbiguousTime(start) OrElse zone.IsInvalidTime(start)
                    Return CObj(New With {
                        .start_local = start.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                        .end_local = item.End.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                        .time_zone = zone.Id,
                        .dst_transition = ambiguous,
                        .start_utc = If(ambiguous, Nothing, TimeZoneInfo.ConvertTimeToUtc(start, zone).ToString("O")),
                        .changed_occurrence = (item.Type = DevExpress.XtraScheduler.AppointmentType.ChangedOccurrence)
                    })
                End Function).ToArray()
        End Using
    End Function

    Friend Shared Function ExceptionIndex(entry As VdmMcpSavedCalendarEntry) As Integer
        CheckRecurrence(entry.Recurrence)
        Dim indexText As String = CStr(entry.Recurrence.Attribute("Index"))
        Dim index As Integer
        If indexText IsNot Nothing AndAlso (Not Integer.TryParse(indexText, index) OrElse index < 0) Then Throw New McpException("The saved exception has an unsupported occurrence index.")
        Return index
    End Function

    Private Shared Function OccurrenceZone(parent As VdmMcpSavedCalendarEntry, fallback As String) As TimeZoneInfo
        Dim zoneId As String = Value(parent, "TimeZoneId", fallback)
        Return VdmMcpCalendarNative.Zone(If(String.IsNullOrWhiteSpace(zoneId), fallback, zoneId))
    End Function

    ''' <summary>
    ''' Lists occurrences of the series whose start lies in [from, to), interpreted in the series
    ''' zone. Up to limit entries are returned. One extra is fetched only so truncated can be
    ''' reported.
    ''' </summary>
    Friend Shared Function ListOccurrences(family As VdmMcpSavedCalendarEntry(), fromLocal As String, toLocal As String, limit As Integer, zoneName As String) As Object
        If limit < 1 OrElse limit > 100 Then Throw New McpException("Use limit from 1 through 100.")
        Dim zone As TimeZoneInfo = OccurrenceZone(family(0), zoneName)
        ' unixFrom and unixTo are the local dates that LocalTime returns for the series zone.
        Dim unixFrom As Date = VdmMcpCalendarNative.LocalTime(fromLocal, zone)
        Dim unixTo As Date = VdmMcpCalendarNative.LocalTime(toLocal, zone)
        ' For example, a 400-day range, or to equal to from, is refused.
        If unixTo <= unixFrom OrElse unixTo - unixFrom > TimeSpan.FromDays(366) Then Throw New McpException("Supply from_local < to_local spanning at most 366 days in the series time zone.")
        Using storage = VdmMcpCalendarNative.Storage(zone.Id)
            Dim pattern As DevExpress.XtraScheduler.Appointment = OccurrencePattern(storage, family, zone.Id)
            Dim calculator = DevExpress.XtraScheduler.OccurrenceCalculator.CreateInstance(pattern.RecurrenceInfo)
            Dim found As DevExpress.XtraScheduler.Appointment() =
                storage.GetAppointments(New DevExpress.XtraScheduler.TimeInterval(unixFrom, unixTo)).Cast(Of DevExpress.XtraScheduler.Appointment)() _
                .Where(Function(item) item.Start >= unixFrom AndAlso item.Start < unixTo).OrderBy(Function(item) item.Start).Take(limit + 1).ToArray()
            Return New With {
                        .occurrences = found.Take(limit).Select(Function(item)
                                                                    ' The calculator gives the unmoved slot for the
                                                                    ' index. For a changed occurrence this differs from
                                                                    ' item.Start, and OccurrenceTarget requires exactly
                                                                    ' this value as originalStart.
                                                                    Dim originalStart As Date = calculator.CalcOccurrenceStartTime(item.RecurrenceIndex)
                                                                    Dim current As Date = DateTime.SpecifyKind(item.Start, DateTimeKind.Unspecified)
                                                                    ' These are the same index, zone and 15-second
                                                                    ' future checks OccurrenceTarget enforces, so
                                                                    ' editable predicts whether selection will succeed.
                                                                    Dim valid As Boolean = item.RecurrenceIndex >= 0 AndAlso item.RecurrenceIndex <= 10000 AndAlso
                                                                                            Not zone.IsAmbiguousTime(current) AndAlso Not zone.IsInvalidTime(current) AndAlso
                                                                                            Not zone.IsAmbiguousTime(originalStart) AndAlso Not zone.IsInvalidTime(originalStart) AndAlso
                                                                                            TimeZoneInfo.ConvertTimeToUtc(originalStart, zone) > DateTime.UtcNow.AddSeconds(15) AndAlso
                                                                                            TimeZoneInfo.ConvertTimeToUtc(current, zone) > DateTime.UtcNow.AddSeconds(15)
                                                                    Return New With {
                                                                        .occurrence_index = item.RecurrenceIndex,
                                                                        .occurrence_start_local = originalStart.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                                                                        .start_local = current.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                                                                        .end_local = item.End.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                                                                        .changed_occurrence = (item.Type = DevExpress.XtraScheduler.AppointmentType.ChangedOccurrence),
                                                                        .time_zone = zone.Id,
                                                                        .editable = valid
                                                                    }
                                                                End Function).ToArray(),
                        .truncated = (found.Length > limit),
                        .limit = limit, .from_local = fromLocal, .to_local = toLocal,
                        .note = "Dates are in the series time zone. Open scope=occurrence using the series management_id, current calendar_revision, exact occurrence_index and occurrence_start_local (ORIGINAL slot, even if moved). Deleted exceptions are omitted and cannot be revived. Narrow the range when truncated."
                       }
        End Using
    End Function

    ''' <summary>
    ''' Scans only the exceptions (index 1 onward); ExceptionIndex throws on a bad layout. Returns
    ''' Nothing when no exception uses the index and throws when more than one does.
    ''' </summary>
    Friend Shared Function OccurrenceException(family As VdmMcpSavedCalendarEntry(), index As Integer) As VdmMcpSavedCalendarEntry
        Dim matches As VdmMcpSavedCalendarEntry() =
            family.Skip(1).Where(Function(item) ExceptionIndex(item) = index).ToArray()
        If matches.Length > 1 Then Throw New McpException("This series has duplicate exception indices. No exception can be selected or replaced safely.")
        Return matches.SingleOrDefault()
    End Function

    ''' <summary>
    ''' Produces a synthetic one-time entry for one occurrence, copied from its existing exception
    ''' or from the series row, without altering family. The index must fall within the series
    ''' range, and its computed start must equal originalStart. Both the original slot and the
    ''' current start must be unambiguous and in the future.
    ''' </summary>
    Friend Shared Function OccurrenceTarget(family As VdmMcpSavedCalendarEntry(), index As Integer, originalStart As String, zoneName As String, newId As String) As VdmMcpSavedCalendarEntry
        If index < 0 OrElse index > 10000 Then Throw New McpException("occurrence_index must be a native zero-based index from 0 through 10000, selected through occurrence discovery.")
        Dim zone As TimeZoneInfo = OccurrenceZone(family(0), zoneName)
        Dim localOriginal As Date = VdmMcpCalendarNative.LocalTime(originalStart, zone)
        Dim current As VdmMcpSavedCalendarEntry = OccurrenceException(family, index)
        ' Type 4 exceptions represent deleted occurrences and cannot be reopened.
        If current IsNot Nothing AndAlso current.Type = 4 Then _
            Throw New McpException("This occurrence was deleted. Reviving deleted occurrences is unsupported; no native exception was changed.")

        Using storage = VdmMcpCalendarNative.Storage(zone.Id)
            Dim pattern As DevExpress.XtraScheduler.Appointment = OccurrencePattern(storage, family, zone.Id)
            Dim calculator = DevExpress.XtraScheduler.OccurrenceCalculator.CreateInstance(pattern.RecurrenceInfo)
            ' Series with no end date have no last index, so only bounded ranges are checked here.
            If pattern.RecurrenceInfo.Range <> DevExpress.XtraScheduler.RecurrenceRange.NoEndDate AndAlso index > calculator.CalcLastOccurrenceIndex(pattern) Then _
                Throw New McpException("The occurrence_index is outside this series' native recurrence range.")
            ' For example, in a daily 09:00 series starting Monday, index 3 computes Thursday
            ' 09:00. Passing Thursday 10:00 as originalStart throws.
            If calculator.CalcOccurrenceStartTime(index) <> localOriginal Then _
                Throw New McpException("The occurrence index and original start do not match the current series. Rediscover and select the exact occurrence; no appointment changed.")

            Dim occurrence As DevExpress.XtraScheduler.Appointment = pattern.GetOccurrence(index)

            ' This is the occurrence as the storage sees it now, including any move already saved
            ' in an exception.
            Dim currentStart As Date = DateTime.SpecifyKind(occurrence.Start, DateTimeKind.Unspecified)
            If zone.IsAmbiguousTime(currentStart) OrElse zone.IsInvalidTime(currentStart) OrElse
               TimeZoneInfo.ConvertTimeToUtc(currentStart, zone) <= DateTime.UtcNow.AddSeconds(15) OrElse
               TimeZoneInfo.ConvertTimeToUtc(localOriginal, zone) <= DateTime.UtcNow.AddSeconds(15) Then _
                Throw New McpException("Single-occurrence changes require a future original slot and future, unambiguous current start. Historical runs and exceptions remain unchanged.")

            Dim owner As VdmMcpSavedCalendarEntry = If(current, family(0))
            ' The node and values are copied so the family's own entries are never modified.
            Dim candidateNode As XElement = If(owner.Node Is Nothing, Nothing, New XElement(owner.Node))
            Dim candidateValues As New Dictionary(Of String, Object)(owner.Values, StringComparer.Ordinal)
            Dim recurrence As XElement
            If current Is Nothing Then
                ' A new changed-occurrence exception is created with newId. Saving the whole
                ' storage to XML then recovers the RecurrenceInfo the scheduler generated for it.
                DirectCast(CObj(pattern.CreateException(DevExpress.XtraScheduler.AppointmentType.ChangedOccurrence, index)), DevExpress.XtraScheduler.IIdProvider).SetId(newId)
                Using stream = New IO.MemoryStream()
                    storage.Appointments.SaveToXml(stream)
                    ' Single requires exactly one Type 3 node with this Index; index 0 also
                    ' matches a node that has no Index attribute.
                    Dim createdNode As XElement = VdmMcpCalendarNative.XmlDocument(stream.ToArray()).Root.Elements().Single(
                        Function(item) CStr(item.Attribute("Type")) = "3" AndAlso
                            (CStr(item.Element("RecurrenceInfo")?.Attribute("Index")) = index.ToString(CultureInfo.InvariantCulture) OrElse
                             (index = 0 AndAlso item.Element("RecurrenceInfo")?.Attribute("Index") Is Nothing)))
                    recurrence = New XElement(createdNode.Element("RecurrenceInfo"))
                    If candidateNode IsNot Nothing Then candidateNode.SetAttributeValue("Id", CStr(createdNode.Attribute("Id")))
                End Using
            Else
                recurrence = New XElement(current.Recurrence)
            End If

            If candidateNode IsNot Nothing Then
                If current Is Nothing Then
                    ' A series row copied for a new exception is rewritten as Type 3 with the
                    ' occurrence's current times and the generated RecurrenceInfo.
                    candidateNode.SetAttributeValue("Type", 3)
                    candidateNode.SetAttributeValue("Start", occurrence.Start.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                    candidateNode.SetAttributeValue("End", occurrence.End.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                    candidateNode.Element("RecurrenceInfo").ReplaceWith(New XElement(recurrence))
                End If

                ' Node-backed values are rebuilt from attributes, so every value is a string,
                ' including Start and End.
                candidateValues = candidateNode.Attributes().ToDictionary(Function(item) item.Name.LocalName, Function(item) CObj(item.Value), StringComparer.Ordinal)
            Else
                ' Dictionary-backed entries keep typed values and the StartDate/EndDate keys that
                ' Time reads.
                candidateValues("Type") = 3
                candidateValues("StartDate") = occurrence.Start
                candidateValues("EndDate") = occurrence.End
            End If

            ' Type 0 makes Columns treat the target as one-time, which applies the future-start
            ' rule and blocks recurrence changes. Key is Nothing when the exception does not exist
            ' yet, and Id is the owner's Id.
            Return New VdmMcpSavedCalendarEntry With {.Id = owner.Id, .Key = If(current Is Nothing, Nothing, current.Key), .Node = candidateNode, .Values = candidateValues, .Type = 0, .Recurrence = recurrence, .SeriesId = family(0).SeriesId, .SeriesKey = family(0).SeriesKey, .Supported = True}
        End Using
    End Function

    Friend Shared Function OccurrenceColumns(target As VdmMcpSavedCalendarEntry, patch As Dictionary(Of String, JsonElement), zone As String) As Dictionary(Of String, Object)
        ' Rejected before Columns runs, so occurrence edits can only change text, start and
        ' duration.
        If patch.ContainsKey("recurrence") OrElse patch.ContainsKey("time_zone") Then _
            Throw New McpException("A linked occurrence cannot change its series recurrence or time zone. Use start_local/duration_minutes in the series time zone; edit the whole series separately for recurrence changes.")
        ' hasExceptions is False because an occurrence has no exceptions of its own.
        Return Columns(target, patch, zone, hasExceptions:=False)
    End Function

    ''' <summary>
    ''' Applies Columns output to a copy of target and marks it Type 3. For node-backed entries,
    ''' StartDate and EndDate become attributes Start and End, with dates written as invariant
    ''' "MM/dd/yyyy HH:mm:ss". Values receives the raw Date under the same attribute name.
    ''' </summary>
    Friend Shared Function PatchedOccurrence(target As VdmMcpSavedCalendarEntry, columns As Dictionary(Of String, Object)) As VdmMcpSavedCalendarEntry
        Dim result As New VdmMcpSavedCalendarEntry With {.Type = 3, .Node = If(target.Node Is Nothing, Nothing, New XElement(target.Node)), .Values = New Dictionary(Of String, Object)(target.Values, StringComparer.Ordinal), .Recurrence = target.Recurrence, .Key = target.Key, .Id = target.Id, .SeriesId = target.SeriesId, .SeriesKey = target.SeriesKey}
        For Each change In columns
            Dim attribute As String = If(result.Node Is Nothing, change.Key, If(change.Key = "StartDate", "Start", If(change.Key = "EndDate", "End", change.Key)))
            result.Values(attribute) = change.Value
            If result.Node IsNot Nothing Then result.Node.SetAttributeValue(attribute, If(TypeOf change.Value Is Date, (CDate(change.Value)).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture), change.Value))
        Next

        Return result
    End Function
End Class
