' Manages per-session appointment drafts, checks them against saved scheduler jobs and the native
' recurrence engine, and commits approved ones to the calendar store. RunAsync serializes every
' operation through a one-slot semaphore and dispatches on the operation string: create and update
' store JSON copies in the draft dictionary, validate runs ValidateAsync, and save revalidates
' before building the native appointment and handing its XML to the store. ValidateAsync records
' the draft revision, job digests and calendar revision it approved, and save requires the caller
' to echo that calendar revision. The dictionary lock also guards the active flag, so Clear ends
' the session for any operation that later rechecks access.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Xml
Imports ModelContextProtocol

''' <summary>Native appointment authoring, review and commit workflow.</summary>
Friend NotInheritable Class VdmMcpCalendarService
    Private ReadOnly configuration As VdmMcpRuntimeConfiguration
    Private ReadOnly scheduler As VdmMcpSchedulerService
    Private ReadOnly store As VdmMcpCalendarStore
    ''' <summary>
    ''' Holds one RunAsync at a time, including across its awaits, so validation and save of
    ''' different drafts never interleave.
    ''' </summary>
    Private ReadOnly gate As New Threading.SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Drafts keyed by their Id with ordinal comparison; its lock also guards active.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, VdmMcpCalendarDraft)(StringComparer.Ordinal)
    ''' <summary>
    ''' Set to False by Clear and never set back to True in this class, so a cleared instance
    ''' rejects every later operation.
    ''' </summary>
    Private active As Boolean = True

    Friend Sub New(value As VdmMcpRuntimeConfiguration, jobService As VdmMcpSchedulerService)
        configuration = value
        scheduler = jobService
        ' The store is built from the same configuration, so both see the same backend and access
        ' settings.
        store = New VdmMcpCalendarStore(value)
    End Sub

    ''' <summary>
    ''' Takes the same lock that RequireAccess reads, so an operation already past its first check
    ''' fails at its next RequireAccess after Clear.
    ''' </summary>
    Friend Sub Clear()
        SyncLock drafts
            active = False
            drafts.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Manage=True demands the Manage level, otherwise Browse; the enum comparison lets any level
    ''' at or above the required one pass.
    ''' </summary>
    Private Sub RequireAccess(manage As Boolean)
        SyncLock drafts
            If Not active Then Throw New McpException("The MCP calendar session changed; recreate the appointment draft in the current session.")
        End SyncLock
        If configuration.CalendarAccess < If(manage, VdmMcpCalendarAccess.Manage, VdmMcpCalendarAccess.Browse) Then
            Throw New McpException("Calendar access is disabled or insufficient. Only the VDM user can enable Calendar Browse/Manage; job authoring does not grant calendar writes.")
        End If
    End Sub

    ''' <summary>
    ''' Never throws for store failures: each exception becomes a state string and revision stays
    ''' Nothing, which ValidateAsync treats as unreadable. If Read succeeds but Writable throws, the
    ''' revision is still reported.
    ''' </summary>
    Private Function Status() As Object
        Dim state As String = "available"
        Dim revision As String = Nothing
        Dim writable As Boolean = False
        Try
            revision = store.Read().Revision
            writable = store.Writable()
            ' A non-writable SQL backend counts as unavailable, while a non-writable file counts
            ' as locked by another writer.
            If Not writable Then state = If(configuration.CalendarUseSql, "unavailable", "calendar_locked")
        Catch ex As IO.FileNotFoundException
            state = "unavailable"
        Catch ex As IO.DirectoryNotFoundException
            state = "unavailable"
        Catch ex As IO.IOException
            state = If(configuration.CalendarUseSql, "unavailable", "calendar_locked")
        Catch ex As UnauthorizedAccessException
            state = "access_denied"
        Catch ex As Exception
            state = "unavailable"
        End Try
        ' ValidateAsync serializes this object and reads calendar_revision and state by name, so
        ' renaming those properties breaks validation.
        Return New With {.backend = If(configuration.CalendarUseSql, "sql_server", "file"), .state = state,
                         .calendar_revision = revision, .access = configuration.CalendarAccess.ToString.ToLowerInvariant,
                         .write_lock_available = writable, .calendar_time_zone = configuration.CalendarTimeZone,
                         .capabilities = New With {
                             .create_appointments = True,
                             .recurrence = {"none", "daily", "weekly", "monthly", "yearly"},
                             .edit_delete_existing = True,
                             .saved_change_scopes = {"appointment", "series", "occurrence"},
                             .saved_change_discovery = "list_saved_calendar_appointments",
                             .occurrence_discovery = "list_saved_calendar_occurrences",
                             .saved_change_limits = "Explicit occurrence edits create/update one linked native exception using its exact discovered index/original slot. Future slots only; recurrence/time-zone changes, individual deletion/revival/detachment and one-time/series conversions are unsupported. Whole-series timing changes with exceptions remain refused to preserve mapping. Native reservations/locks and current revisions are required.",
                             .range = "omit both for no end; otherwise use occurrence_count or until_date (yyyy-MM-dd)",
                             .preview = "first ten native occurrences within ten years of the start; DST transition rows are explicitly marked"},
                         .workflow = {"list_calendar_appointments", "create_calendar_appointment",
                                      "get_calendar_appointment_draft / update_calendar_appointment_draft", "validate_calendar_appointment",
                                      "save_calendar_appointment"},
                         .file_lock_policy = "All writer handles are respected, including VDM's own editor. Locks never force service stops, handle release, background queues or retries. A locked draft can still be prepared and reviewed.",
                         .sql_policy = "Dedicated native SQL Server connections and serializable transactions. Creation uses parameterized INSERT/OUTPUT INSERTED.UniqueID without modifying existing rows. Separate saved-record tools patch only approved target columns or delete the reviewed target family; untouched history/custom fields remain unchanged on edits. SQL permissions/connectivity are not proved by a status read.",
                         .permissions = "Calendar Browse reads; Manage drafts/commits. Scheduling also requires Scheduler Browse and the referenced job/query profiles to pass current job validation.",
                         .calendar_changed = False}
    End Function

    ''' <summary>
    ''' scheduled is null while a commit outcome is unknown; otherwise it is True exactly when a
    ''' receipt exists.
    ''' </summary>
    Private Shared Function Describe(draft As VdmMcpCalendarDraft) As Object
        Return New With {.draft_id = draft.Id, .expected_revision = draft.Revision, .definition = draft.Definition,
                         .receipt = draft.Receipt,
                         .commit_outcome_unknown = draft.CommitUncertain,
                         .scheduled = If(draft.CommitUncertain, CType(Nothing, Boolean?), draft.Receipt IsNot Nothing),
                         .next_step = "Validate and review the native occurrence preview. Only an explicit request to schedule authorizes save_calendar_appointment with activate=true and the reviewed calendar_revision. Drafts themselves do not change the calendar."}
    End Function

    ''' <summary>
    ''' Builds the common failure shape; the draft always stays in the dictionary, so draft_retained
    ''' is always True.
    ''' </summary>
    Private Shared Function Failure(draft As VdmMcpCalendarDraft, code As String, message As String) As Object
        Return New With {.draft_id = draft.Id, .expected_revision = draft.Revision, .saved = False,
                         .scheduled = If(draft.CommitUncertain, CType(Nothing, Boolean?), False),
                         .code = code, .message = message, .draft_retained = True, .commit_outcome_unknown = draft.CommitUncertain}
    End Function

    ''' <summary>
    ''' A JSON round trip yields an independent object, so later changes to the request's definition
    ''' cannot alter the stored draft.
    ''' </summary>
    Private Shared Function Copy(value As VdmMcpAppointmentDefinition) As VdmMcpAppointmentDefinition
        Dim json As String = JsonSerializer.Serialize(value)
        ' The limit is measured in characters of the serialized JSON, e.g. a 70,000-character
        ' definition is refused before any draft exists.
        If json.Length > 65536 Then Throw New McpException("Appointment definition exceeds the 64 KiB draft limit.")
        Return JsonSerializer.Deserialize(Of VdmMcpAppointmentDefinition)(json)
    End Function

    Private Async Function ValidateAsync(draft As VdmMcpCalendarDraft, verify As Action, token As Threading.CancellationToken) As Task(Of Object)
        ' Cleared first so that any failing path below leaves the draft unvalidated.
        draft.ValidatedRevision = Nothing
        Dim issues As New List(Of Object)
        Dim jobRevisions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim preview As Object() = Array.Empty(Of Object)()
        Try
            Dim jobs As String() = draft.Definition.JobNames
            ' Duplicates are found case-insensitively, so {"Daily.vdmj", "daily.vdmj"} counts as
            ' two names for one job and is refused.
            If jobs Is Nothing OrElse jobs.Length < 1 OrElse jobs.Length > 50 _
               OrElse jobs.Distinct(StringComparer.OrdinalIgnoreCase).Count <> jobs.Length Then
                Throw New McpException("Supply 1–50 unique saved .vdmj job_names from scheduler discovery.")
            End If
            For Each job As String In jobs
                ' Each pair's Key later serves as a file path for digest checks and its Value as
                ' that file's digest; TryAdd catches different names that resolve to the same job.
                Dim pair = Await scheduler.InspectForCalendarAsync(job, token).ConfigureAwait(False)
                If Not jobRevisions.TryAdd(pair.Key, pair.Value) Then
                    Throw New McpException("Multiple job_names resolve to the same saved job. Include each saved job only once.")
                End If
            Next
            ' A throwaway storage in the draft's time zone exists only to build and preview the
            ' appointment; the Finally disposes it even when Build or Preview throws.
            Dim marker As SchedulerDataStorage = VdmMcpCalendarNative.Storage(VdmMcpCalendarNative.Zone(draft.Definition.TimeZone).Id)
            Try
                VdmMcpCalendarNative.Build(marker, draft, jobRevisions.Keys.ToArray)
                preview = VdmMcpCalendarNative.Preview(marker, draft.Definition)
                If preview.Length = 0 Then
                    Throw New McpException("This recurrence produces no occurrence within the ten-year preview horizon. Review the start and recurrence range.")
                End If
            Finally
                marker?.Dispose()
            End Try
        Catch ex As McpException
            ' Expected problems become issues rather than exceptions; any exception type not
            ' caught here propagates to the caller.
            issues.Add(New With {.path = "definition", .code = "needs_input", .message = ex.Message})
        Catch ex As ArgumentException
            issues.Add(New With {.path = "definition", .code = "invalid_native_recurrence",
                                 .message = "The native scheduler rejected this date/duration/recurrence combination. Review the structured rules and choose a supported date range."})
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            issues.Add(New With {.path = "definition.job_names", .code = "job_unavailable",
                                 .message = "A saved job is unavailable. Discover current saved jobs and revalidate."})
        End Try
        ' Status is read after the job checks; serializing to a JsonElement gives typed access to
        ' the anonymous object's properties.
        Dim calendarStatus = JsonSerializer.SerializeToElement(Status())
        Dim calendarRevision As String = calendarStatus.GetProperty("calendar_revision").GetString()
        Dim calendarLocked As Boolean = calendarStatus.GetProperty("state").GetString() = "calendar_locked"
        Dim readable As Boolean = calendarRevision IsNot Nothing
        ' A locked calendar is not an issue, so a definition can be valid while ready_to_save is
        ' False.
        If Not readable AndAlso Not calendarLocked Then
            issues.Add(New With {.path = "calendar", .code = "calendar_unavailable",
                                 .message = "The captured calendar could not be read. Verify its configuration/access in VDM and restart MCP if the configuration changed."})
        End If
        ' Rechecked after the awaits because Clear, or a configuration change, may have happened
        ' while jobs were inspected.
        RequireAccess(False)
        verify()
        token.ThrowIfCancellationRequested()
        ' Validation is recorded only when there are no issues and a revision was read; a locked
        ' file calendar that still returned a revision is recorded too, and save then reports
        ' calendar_locked.
        If issues.Count = 0 AndAlso readable Then
            draft.JobRevisions = jobRevisions
            draft.ValidatedRevision = draft.Revision
            draft.ValidatedCalendarRevision = calendarRevision
        End If
        Return New With {.draft_id = draft.Id, .expected_revision = draft.Revision, .definition = draft.Definition,
                         .issues = issues, .definition_valid = issues.Count = 0,
                         .ready_to_save = issues.Count = 0 AndAlso readable AndAlso Not calendarLocked,
                         .calendar_locked = calendarLocked, .calendar_revision = calendarRevision,
                         .upcoming_occurrences = preview,
                         .warnings = {
                             "Preview uses the native recurrence engine, limited to ten occurrences within ten years. DST gaps/repeated hours are marked without guessing an offset.",
                             "Saving an appointment makes jobs eligible for the existing scheduler. Runner access, runtime behavior and future job edits remain unverified.",
                             "File calendar locks can include this VDM session's own editor. Locked drafts remain available; there is no automatic queue/retry or forced unlock."},
                         .scheduled = False, .job_run_invoked = False, .email_sent = False}
    End Function

    ''' <summary>
    ''' The gate is held for the whole operation and released in the Finally, including on early
    ''' returns and exceptions.
    ''' </summary>
    Friend Async Function RunAsync(operation As String, request As VdmMcpCalendarRequest, verify As Action, token As Threading.CancellationToken) As Task(Of Object)
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            ' create, update and save need Manage; status, list, get and validate need only
            ' Browse.
            RequireAccess(New String() {"create", "update", "save"}.Contains(operation))
            verify()
            token.ThrowIfCancellationRequested()
            If operation = "status" Then Return Status()
            If operation = "list" Then
                ' Offset and limit page over the snapshot rows, e.g. offset 100 with limit 50
                ' returns rows 101–150 of the snapshot.
                If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then
                    Throw New McpException("Use offset >= 0 and limit 1–100.")
                End If
                Dim snapshot As VdmMcpCalendarSnapshot = store.Read()
                Return New With {.calendar_revision = snapshot.Revision,
                                 .appointments = snapshot.Rows.Skip(request.Offset).Take(request.Limit).ToArray(),
                                 .total = snapshot.Rows.Count, .offset = request.Offset, .limit = request.Limit,
                                 .recurrence_patterns_not_expanded = True, .calendar_changed = False}
            End If
            If operation = "create" Then
                If request.Definition Is Nothing Then Throw New McpException("Supply the complete appointment definition.")
                ' The definition is copied and size-checked before the lock, so an oversized one
                ' fails without touching the dictionary.
                Dim draft As New VdmMcpCalendarDraft With {.Definition = Copy(request.Definition)}
                SyncLock drafts
                    If drafts.Count >= 50 Then Throw New McpException("The session already has 50 calendar drafts; restart sharing to clear them.")
                    drafts.Add(draft.Id, draft)
                End SyncLock
                Return Describe(draft)
            End If

            Dim existing As VdmMcpCalendarDraft = Nothing
            SyncLock drafts
                ' A missing DraftId and an unknown one produce the same message.
                If request.DraftId Is Nothing OrElse Not drafts.TryGetValue(request.DraftId, existing) Then
                    Throw New McpException("Appointment draft is unavailable in this MCP session.")
                End If
            End SyncLock
            ' get skips the expected_revision check, so a caller can always reread a draft,
            ' including one whose commit outcome is unknown.
            If operation = "get" Then Return Describe(existing)
            ' Every other operation must name the draft revision it last read, so it acts on the
            ' definition the caller reviewed.
            If request.ExpectedRevision <> existing.Revision Then
                Throw New McpException("The appointment draft changed. Read it and reassess using the current expected_revision.")
            End If
            ' A repeated save of a committed draft returns the stored receipt instead of creating
            ' a second appointment.
            If operation = "save" AndAlso existing.Receipt IsNot Nothing Then Return existing.Receipt
            ' While an earlier commit's outcome is unknown, every operation except get reports it
            ' instead of acting.
            If existing.CommitUncertain Then Return Failure(existing, "commit_outcome_unknown",
                                                            "The previous save may have committed. Inspect the calendar before creating another appointment; automatic retries are blocked.")
            If existing.Receipt IsNot Nothing Then Throw New McpException("This draft has already been saved. Existing appointment editing is outside this creation milestone.")

            If operation = "update" Then
                If request.Definition Is Nothing Then Throw New McpException("Supply the complete replacement definition, preserving the user's other choices.")
                ' The replacement keeps the Id but none of the validation fields, so it must be
                ' validated again before it can be saved.
                Dim replacement As New VdmMcpCalendarDraft With {.Id = existing.Id, .Definition = Copy(request.Definition)}
                RequireAccess(True)
                verify()
                token.ThrowIfCancellationRequested()
                SyncLock drafts
                    ' Checked again inside the lock so that a Clear between the earlier check and
                    ' this write cannot be missed.
                    RequireAccess(True)
                    drafts(existing.Id) = replacement
                End SyncLock
                Return Describe(replacement)
            End If

            If operation <> "validate" AndAlso operation <> "save" Then Throw New McpException("Unknown calendar operation.")
            If operation = "save" Then
                If Not request.Activate Then
                    Throw New McpException("Saving adds an ACTIVE native appointment. Supply activate=true only when the user explicitly asked to schedule the job, after reviewing the validated definition and occurrence preview.")
                End If
                ' Save requires that the current draft revision was validated and that the caller
                ' echoes the calendar revision that validation returned.
                If existing.ValidatedRevision <> existing.Revision _
                    OrElse request.CalendarRevision Is Nothing OrElse request.CalendarRevision <> existing.ValidatedCalendarRevision Then
                    Throw New McpException("Validate this draft and review its occurrences first; supply its returned calendar_revision to save.")
                End If
            End If
            ' A copy of the digests from the earlier validation, taken before ValidateAsync
            ' replaces JobRevisions, so changed jobs can be detected below.
            Dim expectedJobs As New Dictionary(Of String, String)(existing.JobRevisions, StringComparer.OrdinalIgnoreCase)
            ' Save always revalidates against current jobs and calendar rather than trusting the
            ' earlier result.
            Dim validation = Await ValidateAsync(existing, verify, token).ConfigureAwait(False)
            If operation = "validate" Then Return validation
            Dim envelope = JsonSerializer.SerializeToElement(validation)
            ' When validation is not ready to save, a locked calendar gets a dedicated failure
            ' code; otherwise the validation result with its issues is returned.
            If Not envelope.GetProperty("ready_to_save").GetBoolean() Then
                If envelope.GetProperty("calendar_locked").GetBoolean() Then
                    Return Failure(existing, "calendar_locked",
                                   "The native calendar is locked by a writer, which may be this VDM session or its service. The draft/preview are retained. Release editing through the owner and explicitly validate/retry; MCP never forces an unlock.")
                End If
                Return validation
            End If
            ' Revalidation updated ValidatedCalendarRevision to the store's current value; if the
            ' caller reviewed revision "r1" and the store now reports "r2", the save stops here.
            If request.CalendarRevision <> existing.ValidatedCalendarRevision Then Return Failure(existing, "calendar_changed",
                                "The calendar changed after your review. Validate and review the new calendar revision before retrying.")
            ' Compares the earlier digests with the fresh ones both by key and by value; any
            ' difference clears validation so the job must be reviewed again.
            If expectedJobs.Count <> existing.JobRevisions.Count OrElse expectedJobs.Any(Function(item) Not existing.JobRevisions.ContainsKey(item.Key) OrElse existing.JobRevisions(item.Key) <> item.Value) Then
                existing.ValidatedRevision = Nothing
                Return Failure(existing, "job_changed", "A referenced job changed after appointment validation. Revalidate and review it before scheduling.")
            End If

            ' The appointment is built in a fresh storage and its appointment collection
            ' serialized to XML, which is handed to the store.
            Using storage = VdmMcpCalendarNative.Storage(VdmMcpCalendarNative.Zone(existing.Definition.TimeZone).Id)
                Dim appointment = VdmMcpCalendarNative.Build(storage, existing, existing.JobRevisions.Keys.ToArray())
                Dim xml As XDocument
                Using stream As New IO.MemoryStream()
                    storage.Appointments.SaveToXml(stream)
                    xml = VdmMcpCalendarNative.XmlDocument(stream.ToArray())
                End Using
                ' The store receives this callback, and it is also run once beforehand; it
                ' rechecks session and access, cancellation, start time and job file digests.
                Dim start As Action = Sub()
                                          RequireAccess(True)
                                          verify()
                                          token.ThrowIfCancellationRequested()
                                          Dim zone = VdmMcpCalendarNative.Zone(existing.Definition.TimeZone)
                                          Dim appointmentStart As Date = TimeZoneInfo.ConvertTimeToUtc(VdmMcpCalendarNative.LocalTime(existing.Definition.StartLocal, zone), zone)
                                          ' The start must be more than two seconds ahead in UTC,
                                          ' e.g. a start at 10:00:01 with now at 10:00:00 is past
                                          ' the 10:00:02 cutoff and expires.
                                          If appointmentStart <= Date.UtcNow.AddSeconds(2) Then Throw New VdmMcpCalendarConflict("start_time_expired")
                                          For Each job In existing.JobRevisions
                                              If VdmMcpCalendarStore.Digest(IO.File.ReadAllBytes(job.Key)) <> job.Value Then Throw New VdmMcpCalendarConflict("job_changed")
                                          Next
                                      End Sub
                ' Runs before CommitUncertain is set and outside the Try, so a failure here leaves
                ' the draft state unchanged and reaches the caller as the thrown exception.
                start.Invoke()
                ' Flagged before the store is called, so any exception not recognized below leaves
                ' the draft marked as possibly committed.
                existing.CommitUncertain = True
                Try
                    Dim receipt As Object = store.Save(appointment, xml, request.CalendarRevision, start, token)
                    Dim outcome = New With {.draft_id = existing.Id, .expected_revision = existing.Revision, .saved = receipt,
                                            .scheduled = True, .report_queries_executed = False,
                                            .job_run_invoked = False, .email_sent = False,
                                            .note = "Native appointment persisted. The existing enabled scheduler/service may execute its jobs at the configured times. MCP did not start a runner/service or run jobs. File calendar readers may need their normal refresh; MCP does not change the editor."}
                    ' The receipt is stored before the flag is cleared; later saves of this draft
                    ' return it.
                    existing.Receipt = outcome
                    existing.CommitUncertain = False
                    Return outcome
                Catch conflict As VdmMcpCalendarConflict
                    existing.CommitUncertain = False
                    ' A locked calendar keeps the validation so the same review can be retried
                    ' after release; any other conflict requires revalidation.
                    If conflict.Code <> "calendar_locked" Then existing.ValidatedRevision = Nothing
                    Return Failure(existing, conflict.Code,
                                   "Calendar save did not commit. The draft is retained. Release calendar editing through the owning VDM/service if locked, then explicitly validate/retry; no handles or services were forced closed.")
                Catch setup As McpException
                    ' A setup rejection is treated as not committed, and validation is cleared.
                    existing.CommitUncertain = False
                    existing.ValidatedRevision = Nothing
                    Return Failure(existing, "calendar_setup_rejected", setup.Message)
                Catch ex As Exception
                    Return Failure(existing, "commit_outcome_unknown",
                                   "Calendar persistence could not be confirmed. Inspect the calendar; do not automatically create another appointment. No credentials or database error details are returned.")
                End Try
            End Using
        Finally
            ' Released on every path so the next queued operation can proceed.
            gate.Release()
        End Try
    End Function
End Class
