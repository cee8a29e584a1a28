' Serves the MCP calendar tools: status and paged listing of the native calendar, and session-held
' appointment drafts that can be created, read, replaced, validated and saved. RunAsync lets one
' request run at a time through a one-permit semaphore. Drafts live in a dictionary whose lock
' also guards the session flag that Clear turns off. Validation resolves each job through the
' scheduler, builds a native preview and records the draft, job and calendar revisions. Saving
' requires those recorded revisions, revalidates, checks them again and hands the built
' appointment and its XML to the store with a last-moment verification callback. Under Option
' Compare Text, every = and <> between strings in this file ignores case.
Option Compare Text

Imports System.IO
Imports System.Text.Json
Imports System.Threading
Imports DevExpress.XtraScheduler
Imports ModelContextProtocol

'''<summary>
''' Private native calendar operations for VDM's MCP server. Existing calendar writer handles are
''' always respected, including VDM's own editor. Drafts never commit automatically. MCP never opens,
''' unlocks, waits on or forces a service/editor to release the calendar. Locked calendars allow the
''' profile and exact preview to be prepared, but the native commit is refused until the writer releases
''' the file and the owner/AI explicitly retries.
''' </summary>
Friend NotInheritable Class VdmMcpCalendarService
    Private ReadOnly configuration As VdmMcpRuntimeConfiguration
    Private ReadOnly scheduler As VdmMcpSchedulerService
    Private ReadOnly store As VdmMcpCalendarStore
    ''' <summary>
    ''' One permit, so at most one RunAsync body runs at a time per service; the Finally at the end
    ''' always returns it.
    ''' </summary>
    Private ReadOnly gate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Draft ids are compared ordinally, so they are case-sensitive. This dictionary is also the
    ''' lock object for the active flag.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, VdmMcpCalendarDraft)(StringComparer.Ordinal)
    ''' <summary>
    ''' Cleared by Clear and never set back here, so a cleared service refuses every later request.
    ''' </summary>
    Private active As Boolean = True

    Friend Sub New(value As VdmMcpRuntimeConfiguration, jobService As VdmMcpSchedulerService)
        configuration = value
        scheduler = jobService
        store = New VdmMcpCalendarStore(value)
    End Sub

    ''' <summary>
    ''' The flag and the draft list change under one lock, so a lookup or an update that also locks
    ''' drafts sees either the old session or an empty, inactive one.
    ''' </summary>
    Friend Sub Clear()
        SyncLock drafts
            active = False
            drafts.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks the session first, then the access level. Manage needs a CalendarAccess value of at
    ''' least 2 and browse needs at least 1. For example, level 1 allows status, list, get and
    ''' validate, but refuses create, update and save.
    ''' </summary>
    Private Sub RequireAccess(manage As Boolean)
        SyncLock drafts
            If Not active Then Throw New McpException("The MCP calendar session changed; recreate the appointment draft in the current session.")
        End SyncLock
        If CInt(configuration.CalendarAccess) < If(manage, 2, 1) Then Throw New McpException("Calendar access is disabled or insufficient. Only the VDM user can enable Calendar Browse/Manage; job authoring does not grant calendar writes.")
    End Sub

    ''' <summary>
    ''' Dispatches one calendar operation. The verify callback comes from the caller and is run
    ''' after the access checks. Anything it throws aborts the request. Each result is an anonymous
    ''' object for the caller to serialize.
    ''' </summary>
    Friend Async Function RunAsync(operation As String, request As VdmMcpCalendarRequest, verify As Action, token As CancellationToken) As Task(Of Object)
        ' If the token cancels while waiting, the exception is raised before the Try, so no permit
        ' is released that was never taken.
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            ' Create, update and save need manage access; every other operation needs browse.
            RequireAccess(New String() {"create", "update", "save"}.Contains(operation))
            verify()
            token.ThrowIfCancellationRequested()
            If operation = "status" Then Return Status()
            If operation = "list" Then
                ' Offset may pass the end. With 150 rows, offset 200 and limit 10 return no rows
                ' and total_rows 150.
                If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then Throw New McpException("Use offset >= 0 and limit 1–100.")
                Dim snapshot = store.Read()
                Return New With {.calendar_revision = snapshot.Revision, .rows = snapshot.Rows.Skip(request.Offset).Take(request.Limit).ToArray(), .total_rows = snapshot.Rows.Count, .offset = request.Offset, .limit = request.Limit, .read_only = True, .can_modify = False}
            End If
            If operation = "create" Then
                If request.Definition Is Nothing Then Throw New McpException("Supply the complete appointment definition.")
                ' The definition is stored as a JSON copy, so later changes to the request object
                ' cannot alter the draft, and oversized definitions are refused.
                Dim draft As New VdmMcpCalendarDraft With {.Definition = Copy(request.Definition)}
                SyncLock drafts
                    ' Drafts are never removed one at a time here; only Clear empties the
                    ' dictionary, so the cap lasts for the whole session.
                    If drafts.Count >= 50 Then Throw New McpException("The session already has 50 calendar drafts; restart sharing to clear them.")
                    drafts.Add(draft.Id, draft)
                End SyncLock
                Return Describe(draft)
            End If

            ' Every operation from here on needs an existing draft. An unknown operation name with
            ' a missing draft therefore reports the draft as unavailable.
            Dim draftSnapshot As VdmMcpCalendarDraft = Nothing
            SyncLock drafts
                If request.DraftId Is Nothing OrElse Not drafts.TryGetValue(request.DraftId, draftSnapshot) Then Throw New McpException("Appointment draft is unavailable in this MCP session.")
            End SyncLock
            If operation = "get" Then Return Describe(draftSnapshot)
            ' Optimistic concurrency: get skips this check, but every later operation needs the
            ' caller's expected revision to match the draft's revision.
            If request.ExpectedRevision <> draftSnapshot.Revision Then Throw New McpException("The appointment draft changed. Read it and reassess using the current expected_revision.")
            ' Repeating a save after success returns the same stored receipt instead of committing
            ' again. This check comes before the uncertainty check on purpose.
            If operation = "save" AndAlso draftSnapshot.Receipt IsNot Nothing Then Return draftSnapshot.Receipt
            ' After an unclassified commit failure, only get gets past this point, so an uncertain
            ' save cannot be retried automatically.
            If draftSnapshot.CommitUncertain Then Return Failure(draftSnapshot, "commit_outcome_unknown", "The previous save may have committed. Inspect the calendar before creating another appointment; automatic retries are blocked.")
            If draftSnapshot.Receipt IsNot Nothing Then Throw New McpException("This draft has already been saved. Existing appointment editing is outside this creation milestone.")
            If operation = "update" Then
                If request.Definition Is Nothing Then Throw New McpException("Supply the complete replacement definition, preserving the user's other choices.")
                ' The replacement keeps only the Id and the new definition. Validation state, job
                ' revisions, receipt and the uncertainty flag are not carried over.
                Dim replacement As New VdmMcpCalendarDraft With {.Id = draftSnapshot.Id, .Definition = Copy(request.Definition)}
                ' Access, the caller check and cancellation are checked again after copying the
                ' definition. The check inside the lock stops an update from re-adding a draft
                ' after Clear has emptied the dictionary.
                RequireAccess(True) : verify() : token.ThrowIfCancellationRequested()
                SyncLock drafts
                    RequireAccess(True)
                    drafts(draftSnapshot.Id) = replacement
                End SyncLock
                Return Describe(replacement)
            End If
            If operation <> "validate" AndAlso operation <> "save" Then Throw New McpException("Unknown calendar operation.")
            If operation = "save" Then
                ' A save needs the draft's current revision to have been validated. It also needs
                ' the caller to return the calendar revision recorded at that validation.
                If Not request.Activate Then Throw New McpException("Saving adds an ACTIVE native appointment. Supply activate=true only when the user explicitly asked to schedule the job, after reviewing the validated definition and occurrence preview.")
                If draftSnapshot.ValidatedRevision <> draftSnapshot.Revision OrElse request.CalendarRevision Is Nothing OrElse request.CalendarRevision <> draftSnapshot.ValidatedCalendarRevision Then Throw New McpException("Validate this draft and review its occurrences first; supply its returned calendar_revision to save.")
            End If
            ' Copies the job digests recorded at the last validation, because ValidateAsync
            ' overwrites draftSnapshot.JobRevisions on success.
            Dim validatedJobRevisions = New Dictionary(Of String, String)(draftSnapshot.JobRevisions, StringComparer.OrdinalIgnoreCase)
            ' Save always revalidates. ValidateAsync clears ValidatedRevision first, so a failed
            ' revalidation leaves the draft needing validation.
            Dim validation = Await ValidateAsync(draftSnapshot, verify, token).ConfigureAwait(False)
            If operation = "validate" Then Return validation
            ' The validation result is an anonymous Object, so it is serialized to a JsonElement
            ' to read its flags.
            Dim ready = JsonSerializer.SerializeToElement(validation)
            If Not ready.GetProperty("ready_to_save").GetBoolean() Then
                If ready.GetProperty("calendar_locked").GetBoolean() Then Return Failure(draftSnapshot, "calendar_locked", "The native calendar is locked by a writer, which may be this VDM session or its service. The draft/preview are retained. Release editing through the owner and explicitly validate/retry; MCP never forces an unlock.")
                Return validation
            End If
            ' Commit only the exact occurrence model the user reviewed. A lock, changed native settings,
            ' or changed job in the intervening wait requires a fresh validation/review cycle.
            If request.CalendarRevision <> draftSnapshot.ValidatedCalendarRevision Then Return Failure(draftSnapshot, "calendar_changed", "The calendar changed after your review. Validate and review the new calendar revision before retrying.")
            If validatedJobRevisions.Count <> draftSnapshot.JobRevisions.Count OrElse validatedJobRevisions.Any(Function(item) Not draftSnapshot.JobRevisions.ContainsKey(item.Key) OrElse draftSnapshot.JobRevisions(item.Key) <> item.Value) Then
                draftSnapshot.ValidatedRevision = Nothing
                Return Failure(draftSnapshot, "job_changed", "A referenced job changed after appointment validation. Revalidate and review it before scheduling.")
            End If
            ' The appointment is rebuilt in the draft's time zone from the revalidated job keys.
            ' The storage's appointments are then written to XML, which the store receives with
            ' the appointment.
            Using storage = VdmMcpCalendarNative.Storage(VdmMcpCalendarNative.Zone(draftSnapshot.Definition.TimeZone).Id)
                Dim appointment = VdmMcpCalendarNative.Build(storage, draftSnapshot, draftSnapshot.JobRevisions.Keys.ToArray())
                Dim xml As XDocument
                Using stream As New MemoryStream()
                    storage.Appointments.SaveToXml(stream)
                    xml = VdmMcpCalendarNative.XmlDocument(stream.ToArray())
                End Using
                ' Runs once before the commit and is also handed to store.Save. The start time is
                ' converted from the draft's zone to UTC and must be more than two seconds ahead.
                ' For example, a start of 10:00:01 UTC checked at 10:00:00 UTC is rejected as
                ' start_time_expired.
                Dim finalVerification As Action = Sub()
                                                      RequireAccess(True) : verify() : token.ThrowIfCancellationRequested()
                                                      Dim zone = VdmMcpCalendarNative.Zone(draftSnapshot.Definition.TimeZone)
                                                      Dim startUtc = TimeZoneInfo.ConvertTimeToUtc(VdmMcpCalendarNative.LocalTime(draftSnapshot.Definition.StartLocal, zone), zone)
                                                      If startUtc <= DateTime.UtcNow.AddSeconds(2) Then Throw New VdmMcpCalendarConflict("start_time_expired")
                                                      For Each item In draftSnapshot.JobRevisions
                                                          ' Each job key is read as a file path and its digest
                                                          ' is compared with the one recorded at validation.
                                                          If VdmMcpCalendarStore.Digest(File.ReadAllBytes(item.Key)) <> item.Value Then Throw New VdmMcpCalendarConflict("job_changed")
                                                      Next
                                                  End Sub

                finalVerification()
                draftSnapshot.CommitUncertain = True
                Try
                    Dim receipt = store.Save(appointment, xml, request.CalendarRevision, finalVerification, token)
                    Dim value = New With {.draft_id = draftSnapshot.Id, .draft_revision = draftSnapshot.Revision, .receipt = receipt, .persisted = True, .validated = False, .ready_to_save = False, .commit_uncertain = False, .advisory = "Native appointment persisted. The existing enabled scheduler/service may execute its jobs at the configured times. MCP did not start a runner/service or run jobs. File calendar readers may need their normal refresh; MCP does not change the editor."}
                    draftSnapshot.Receipt = value
                    draftSnapshot.CommitUncertain = False
                    Return value
                Catch ex As VdmMcpCalendarConflict
                    ' Classify only pre-loss failures. Any other failure during commit leaves the outcome uncertain.
                    draftSnapshot.CommitUncertain = False
                    ' A conflict means nothing was committed. A lock keeps the validation so that,
                    ' once the writer releases the file, a retry can save after its own
                    ' revalidation. Any other conflict forces a new validation.
                    If ex.Code <> "calendar_locked" Then draftSnapshot.ValidatedRevision = Nothing
                    Return Failure(draftSnapshot, ex.Code, "Calendar save did not commit. The draft is retained. Release calendar editing through the owning VDM/service if locked, then explicitly validate/retry; no handles or services were forced closed.")
                Catch ex As McpException
                    ' An McpException here is treated as a rejection before commit. The outcome is
                    ' certain, but the draft must be validated again.
                    draftSnapshot.CommitUncertain = False : draftSnapshot.ValidatedRevision = Nothing
                    Return Failure(draftSnapshot, "calendar_setup_rejected", ex.Message)
                Catch
                    Return Failure(draftSnapshot, "commit_outcome_unknown", "Calendar persistence could not be confirmed. Inspect the calendar; do not automatically create another appointment. No credentials or database error details are returned.")
                End Try
            End Using
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Reads the revision and probes writability, and maps each failure to a state.
    ''' FileNotFoundException and DirectoryNotFoundException derive from IOException, so their
    ''' catches must stay ahead of it. A SQL backend is never reported as calendar_locked. If Read
    ''' throws, the revision stays Nothing, and can_modify is true only when Writable returned true.
    ''' </summary>
    Private Function Status() As Object
        Dim availability As String = "available", revision As String = Nothing, systemOpen As Boolean = False
        Try
            revision = store.Read().Revision
            systemOpen = store.Writable()
            If Not systemOpen Then availability = If(configuration.CalendarUseSql, "unavailable", "calendar_locked")
        Catch ex As FileNotFoundException
            availability = "unavailable"
        Catch ex As DirectoryNotFoundException
            availability = "unavailable"
        Catch ex As IOException
            availability = If(configuration.CalendarUseSql, "unavailable", "calendar_locked")
        Catch ex As UnauthorizedAccessException
            availability = "access_denied"
        Catch
            availability = "unavailable"
        End Try
        Return New With {.backend = If(configuration.CalendarUseSql, "sql_server", "file"), .state = availability, .calendar_revision = revision, .access = configuration.CalendarAccess.ToString().ToLowerInvariant(), .can_modify = systemOpen,
            .time_zone = configuration.CalendarTimeZone,
            .recurrence = New With {.omit_end_for_no_end = True, .range_end_kinds = {"none", "daily", "weekly", "monthly", "yearly"}, .until_time_supported = False, .end_controls = "omit both for no end; otherwise use occurrence_count or until_date (yyyy-MM-dd)", .preview_horizon = "first ten native occurrences within ten years of the start; DST transition rows are explicitly marked"},
            .operations = {"list_calendar_appointments", "create_calendar_appointment", "get_calendar_appointment_draft / update_calendar_appointment_draft", "validate_calendar_appointment", "save_calendar_appointment"},
            .atomicity = "All writer handles are respected, including VDM's own editor. Locks never force service stops, handle release, background queues or retries. A locked draft can still be prepared and reviewed.",
            .persistence = "Dedicated native SQL Server connection; serializable transaction, parameterized INSERT, OUTPUT INSERTED.UniqueID; existing rows are never rewritten. SQL permissions/connectivity are not proved by a status read.",
            .scheduler_dependency = "Calendar Browse reads; Manage drafts/commits. Scheduling also requires Scheduler Browse and the referenced job/query profiles to pass current job validation.",
            .cloud_access_available = False}
    End Function

    ''' <summary>
    ''' Problems are collected as issues rather than thrown, and the first one stops the rest of the
    ''' Try block. ValidatedRevision is cleared up front, so any path without success leaves the
    ''' draft unvalidated.
    ''' </summary>
    Private Async Function ValidateAsync(draft As VdmMcpCalendarDraft, verify As Action, token As CancellationToken) As Task(Of Object)
        draft.ValidatedRevision = Nothing
        Dim issues As New List(Of Object)()
        Dim resolvedJobs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim preview As Object() = Array.Empty(Of Object)()
        Try
            Dim names = draft.Definition.JobNames
            ' Duplicates are found ignoring case. For example, "A.vdmj" and "a.vdmj" fail, and so
            ' do 51 names.
            If names Is Nothing OrElse names.Length < 1 OrElse names.Length > 50 OrElse names.Distinct(StringComparer.OrdinalIgnoreCase).Count() <> names.Length Then
                Throw New McpException("Supply 1–50 unique saved .vdmj job_names from scheduler discovery.")
            End If
            For Each filePath In names
                Dim pair = Await scheduler.InspectForCalendarAsync(filePath, token).ConfigureAwait(False)
                ' Two distinct names can still resolve to one job key, which TryAdd catches.
                If Not resolvedJobs.TryAdd(pair.Key, pair.Value) Then Throw New McpException("Multiple job_names resolve to the same saved job. Include each saved job only once.")
            Next
            Using storage = VdmMcpCalendarNative.Storage(VdmMcpCalendarNative.Zone(draft.Definition.TimeZone).Id)
                VdmMcpCalendarNative.Build(storage, draft, resolvedJobs.Keys.ToArray())
                preview = VdmMcpCalendarNative.Preview(storage, draft.Definition)
                ' An empty preview counts as an input problem, reported as needs_input through the
                ' McpException catch.
                If preview.Length = 0 Then Throw New McpException("This recurrence produces no occurrence within the ten-year preview horizon. Review the start and recurrence range.")
            End Using
        Catch ex As McpException
            issues.Add(New With {.field = "definition", .kind = "needs_input", .message = ex.Message})
        Catch ex As ArgumentException
            issues.Add(New With {.field = "definition", .kind = "invalid_native_recurrence", .message = "The native scheduler rejected this date/duration/recurrence combination. Review the structured rules and choose a supported date range."})
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            issues.Add(New With {.field = "definition.job_names", .kind = "job_unavailable", .message = "A saved job is unavailable. Discover current saved jobs and revalidate."})
        End Try

        ' The lock and revision come from Status, so validation reports the same calendar state as
        ' the status tool.
        Dim statusElement = JsonSerializer.SerializeToElement(Status())
        Dim calendarRevision = statusElement.GetProperty("calendar_revision").GetString()
        Dim locked = statusElement.GetProperty("state").GetString() = "calendar_locked"
        Dim readable = calendarRevision IsNot Nothing
        ' A locked calendar with no readable revision adds no issue, but without a revision the
        ' draft cannot be validated or marked ready.
        If Not readable AndAlso Not locked Then issues.Add(New With {.field = "calendar", .kind = "calendar_unavailable", .message = "The captured calendar could not be read. Verify its configuration/access in VDM and restart MCP if the configuration changed."})

        ' The session, access and the caller's checks can change during the awaits above, so they
        ' are checked again before any draft state is recorded.
        RequireAccess(False)
        verify() : token.ThrowIfCancellationRequested()
        ' A locked but readable calendar still records validation, so the draft stays prepared
        ' while ready_to_save stays false.
        If issues.Count = 0 AndAlso readable Then
            draft.JobRevisions = resolvedJobs
            draft.ValidatedRevision = draft.Revision
            draft.ValidatedCalendarRevision = calendarRevision
        End If
        ' valid means no issues. ready_to_save also needs a readable, unlocked calendar. The
        ' validated field here is always False.
        Return New With {.draft_id = draft.Id, .draft_revision = draft.Revision, .definition = draft.Definition, .issues = issues, .valid = issues.Count = 0, .ready_to_save = issues.Count = 0 AndAlso readable AndAlso Not locked,
            .calendar_locked = locked, .calendar_revision = calendarRevision,
            .confirmed_occurrences = preview,
            .advisory = {"Preview uses the native recurrence engine, limited to ten occurrences within ten years. DST gaps/repeated hours are marked without guessing an offset.",
                "Saving an appointment makes jobs eligible for the existing scheduler. Runner access, runtime behavior and future job edits remain unverified.",
                "File calendar locks can include this VDM session's own editor. Locked drafts remain available; there is no automatic queue/retry or forced unlock."},
            .validated = False, .persisted = False, .cloud_access = False}
    End Function

    Private Shared Function Describe(draft As VdmMcpCalendarDraft) As Object
        ' validated is Nothing while the commit outcome is uncertain; otherwise it is true only
        ' once a receipt exists.
        Return New With {.draft_id = draft.Id, .draft_revision = draft.Revision, .definition = draft.Definition, .receipt = draft.Receipt, .commit_uncertain = draft.CommitUncertain, .validated = If(draft.CommitUncertain, Nothing, CType(draft.Receipt IsNot Nothing, Boolean?)), .guidance = "Validate and review the native occurrence preview. Only an explicit request to schedule authorizes save_calendar_appointment with activate=true and the reviewed calendar_revision. Drafts themselves do not change the calendar."}
    End Function

    Private Shared Function Failure(draft As VdmMcpCalendarDraft, code As String, message As String) As Object
        ' Every failure asks for revalidation. validated is Nothing while the commit outcome is
        ' uncertain.
        Return New With {.draft_id = draft.Id, .draft_revision = draft.Revision, .persisted = False, .validated = If(draft.CommitUncertain, Nothing, CType(False, Boolean?)), .code = code, .message = message, .revalidation_required = True, .commit_uncertain = draft.CommitUncertain}
    End Function

    Private Shared Function Copy(value As VdmMcpAppointmentDefinition) As VdmMcpAppointmentDefinition
        Dim json = JsonSerializer.Serialize(value)
        ' The limit is checked against the length of the serialized JSON string. For example, a
        ' definition that serializes to 70,000 characters is refused before it is stored.
        If json.Length > 65536 Then Throw New McpException("Appointment definition exceeds the 64 KiB draft limit.")
        Return JsonSerializer.Deserialize(Of VdmMcpAppointmentDefinition)(json)
    End Function
End Class
