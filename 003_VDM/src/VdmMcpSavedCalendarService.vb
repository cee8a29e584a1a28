' Manages drafts that edit or delete saved calendar records, running every request through one
' semaphore and keeping drafts in a per-instance dictionary keyed by change ID. A caller lists or
' opens records against a calendar revision, patches the draft, validates it, and then commits
' with save or delete. A commit reruns the review and writes only when the draft revision,
' operation, calendar revision and referenced job fingerprints still match what the validation
' saw. A successful commit stores a receipt, so a repeated save or delete of the same operation
' returns that receipt instead of writing again. An unclassified failure during the write leaves
' the draft marked uncertain and blocks its later updates and commits. Option Compare Text makes
' the = and <> string tests in this file case-insensitive, but LINQ Contains and the dictionaries
' keep their own comparers.
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpSavedCalendarService
	Private ReadOnly configuration As VdmMcpRuntimeConfiguration
	Private ReadOnly scheduler As VdmMcpSchedulerService
	Private ReadOnly store As VdmMcpCalendarStore
	''' <summary>
	''' Passed unchanged to store.MutateSaved on each commit; this class never invokes it itself.
	''' </summary>
	Private ReadOnly commit As Action(Of Action)
	''' <summary>
	''' Allows one RunAsync at a time, so the drafts dictionary and each draft's review fields are
	''' never changed concurrently; ReviewAsync only runs inside that hold.
	''' </summary>
	Private ReadOnly gate As New Threading.SemaphoreSlim(1, 1)
	''' <summary>
	''' Entries are only added and never removed here, so the limit of 50 counts every draft opened
	''' since construction.
	''' </summary>
	Private ReadOnly changes As New Dictionary(Of String, VdmMcpSavedCalendarChange)(StringComparer.Ordinal)
	''' <summary>
	''' Cleared by Clear and set back by no member of this class, so once cleared each later
	''' RunAsync fails in Access.
	''' </summary>
	Private active As Boolean = True

	Friend Sub New(ByVal value As VdmMcpRuntimeConfiguration, ByVal jobs As VdmMcpSchedulerService, ByVal commitGuard As Action(Of Action))
		configuration = value
		scheduler = jobs
		store = New VdmMcpCalendarStore(value)
		commit = commitGuard
	End Sub

	''' <summary>
	''' The volatile write pairs with the volatile read in Access, so a request already queued on
	''' the gate still sees the cleared flag once it runs.
	''' </summary>
	Friend Sub Clear()
		Threading.Volatile.Write(active, False)
	End Sub

	''' <summary>
	''' Relies on the ordering of CalendarAccess values: a read needs at least Browse, manage=True
	''' needs at least Manage, and a lower level throws before any store read.
	''' </summary>
	Private Sub Access(ByVal manage As Boolean)
		If Not Threading.Volatile.Read(active) Then _
			Throw New McpException("The saved-calendar session changed; old change IDs are unavailable. Inspect uncertain native outcomes before preparing a new change.")
		If configuration.CalendarAccess < If(manage, VdmMcpCalendarAccess.Manage, VdmMcpCalendarAccess.Browse) Then _
			Throw New McpException("Saved calendar reads/reviews require Calendar Browse/Manage; drafting changes and committing edits/deletes require Calendar Manage.")
	End Sub

	''' <summary>
	''' Recomputes the target's family from the snapshot and compares its revision with the one
	''' captured at open, so any change to the record, its history or its exceptions since then
	''' makes updates, validations and commits throw.
	''' </summary>
	Private Shared Function Target(ByVal snapshot As VdmMcpSavedCalendarSnapshot, ByVal change As VdmMcpSavedCalendarChange) As VdmMcpSavedCalendarEntry()
		Dim family = VdmMcpCalendarStore.Family(snapshot, change.TargetId)
		If VdmMcpCalendarStore.FamilyRevision(family) <> change.TargetRevision Then _
			Throw New McpException("The saved appointment, history or linked exceptions changed. Reopen and review; stale changes cannot overwrite native activity.")
		Return family
	End Function

	''' <summary>
	''' Whole-record scopes act on the first family entry, which open treats as the series or
	''' one-time record; occurrence scope passes the stored index and original local start to
	''' OccurrenceTarget, relying on open having required both for that scope.
	''' </summary>
	Private Function Selection(ByVal family() As VdmMcpSavedCalendarEntry, ByVal change As VdmMcpSavedCalendarChange) As VdmMcpSavedCalendarEntry
		If change.Scope <> "occurrence" Then
			Return family(0)
		End If
		Return VdmMcpSavedCalendarNative.OccurrenceTarget(family, change.OccurrenceIndex.Value, change.OccurrenceStartLocal, configuration.CalendarTimeZone, change.Id)
	End Function

	''' <summary>
	''' A missing file yields the literal "missing", so a file that later appears still counts as
	''' changed; a file over 4194304 bytes (4 × 1024 × 1024) throws instead of being hashed, and
	''' FileShare.Read makes the open fail while another handle holds write access.
	''' </summary>
	Private Shared Function JobRevision(ByVal path As String) As String
		If Not File.Exists(path) Then Return "missing"
		Using stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
			If stream.Length > 4194304L Then Throw New McpException("A referenced job exceeds the 4 MiB limit.")
			Return Net48.ToHexString(Net48.HashData(stream))
		End Using
	End Function

	''' <summary>
	''' calendar_changed is tri-state: null while the commit outcome is uncertain, otherwise True
	''' only once a receipt exists.
	''' </summary>
	Private Shared Function Describe(ByVal change As VdmMcpSavedCalendarChange) As Object
		Return New With {
			.change_id = change.Id, .expected_revision = change.Revision,
			.management_id = change.TargetId, .scope = change.Scope, .occurrence_index = change.OccurrenceIndex, .occurrence_start_local = change.OccurrenceStartLocal, .appointment_revision = change.TargetRevision, .original = change.Original,
			.settings_patch = change.Patch, .reviewed_operation = change.ReviewedOperation, .reviewed_calendar_revision = change.ReviewedCalendar, .receipt = change.Receipt, .commit_outcome_unknown = change.CommitUncertain,
			.calendar_changed = If(change.CommitUncertain, New Boolean?(), change.Receipt IsNot Nothing),
			.next_step = "Patch only explicitly requested settings, then validate the exact update/delete operation and review affected records and occurrences. Commit requires confirm=true and the reviewed calendar_revision. Reuse this change_id after a timeout; never automatically retry an uncertain native change."}
	End Function

	''' <summary>
	''' Used for failures returned rather than thrown: the draft stays stored, its revision is
	''' echoed, and calendar_changed is False unless the outcome is uncertain, when it becomes null.
	''' </summary>
	Private Shared Function Failure(ByVal change As VdmMcpSavedCalendarChange, ByVal code As String, ByVal message As String) As Object
		Return New With {.change_id = change.Id, .expected_revision = change.Revision, .code = code, .message = message, .calendar_changed = If(change.CommitUncertain, New Boolean?(), False), .commit_outcome_unknown = change.CommitUncertain, .draft_retained = True, .automatic_retry_allowed = False}
	End Function

	''' <summary>
	''' Carries one review back to RunAsync: Ready comes from store.Writable, Columns holds the
	''' native values a commit will write, and Result is the preview handed to the caller.
	''' </summary>
	Private NotInheritable Class ReviewState
		Friend Ready As Boolean
		Friend Columns As Dictionary(Of String, Object)
		Friend Result As Object
	End Class

	Friend Async Function RunAsync(ByVal operation As String, ByVal request As VdmMcpSavedCalendarRequest, ByVal verify As Action, ByVal token As Threading.CancellationToken) As System.Threading.Tasks.Task(Of Object)
		' The Finally below releases the gate on every return and exception; a cancellation while
		' waiting throws before the Try, when nothing was acquired.
		Await gate.WaitAsync(token).ConfigureAwait(False)
		Try
			' update, save and delete need Manage and every other operation needs Browse; this
			' Contains compares case-sensitively, unlike the = tests that follow.
			Access({"update", "save", "delete"}.Contains(operation))
			' The caller's guard runs before any read and again, with a cancellation check, just
			' before each state change, so later changes happen only if it still passes.
			verify()
			token.ThrowIfCancellationRequested()
			If operation = "list" OrElse operation = "open" OrElse operation = "occurrences" Then
				Dim snapshot = store.ReadSaved()
				If operation = "list" Then
					If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then Throw New McpException("Use offset >= 0 and limit from 1 through 100.")
					' Pages entries in snapshot order; a series with a SeriesKey is described with
					' the number of non-series entries sharing that key, others with 0. With 120
					' entries and limit 100, offset 0 gives next_offset 100, while offset 100
					' gives null because 100 >= 120 − 100.
					Return New With {.calendar_revision = snapshot.Revision, .appointments = snapshot.Entries.Skip(request.Offset).Take(request.Limit).Select(Function(item) VdmMcpSavedCalendarNative.Describe(item, configuration.CalendarTimeZone, If(item.Type = VdmMcpSavedCalendarEntryType.Series AndAlso item.SeriesKey IsNot Nothing, snapshot.Entries.AsEnumerable().Count(Function(other) other.Type <> VdmMcpSavedCalendarEntryType.Series AndAlso other.SeriesKey = item.SeriesKey), 0), configuration.SchedulerJobRoot)).ToArray(), .total = snapshot.Entries.Count, .offset = request.Offset, .limit = request.Limit, .next_offset = If(request.Offset >= snapshot.Entries.Count - request.Limit, Nothing, CType(request.Offset + request.Limit, Integer?)), .calendar_changed = False, .note = "Use these management_id/calendar_revision values for saved-record operations; legacy creation/status SQL snapshots use a different revision projection. Select a series and use list_saved_calendar_occurrences for explicit linked-occurrence edits."}
				End If
				' Open and occurrence discovery must quote the revision from the listing, so a
				' draft never starts from a calendar state the caller has not seen.
				If snapshot.Revision <> request.CalendarRevision Then Throw New McpException("The calendar changed since discovery. List saved appointments again before opening a change.")
				Dim family = VdmMcpCalendarStore.Family(snapshot, request.AppointmentId)
				If operation = "occurrences" Then _
					Return New With {.management_id = request.AppointmentId, .calendar_revision = snapshot.Revision, .selection = VdmMcpSavedCalendarNative.ListOccurrences(family, request.FromLocal, request.ToLocal, request.Limit, configuration.CalendarTimeZone), .calendar_changed = False}
				' A series defaults to scope series and anything else to appointment; the request
				' must name that scope exactly, or occurrence for a series with both selectors,
				' and selectors sent with any other scope are rejected.
				Dim resolvedScope = If(family(0).Type = VdmMcpSavedCalendarEntryType.Series, "series", "appointment")
				If request.Scope = "occurrence" Then
					If family(0).Type <> VdmMcpSavedCalendarEntryType.Series OrElse request.OccurrenceIndex Is Nothing OrElse request.OccurrenceStartLocal Is Nothing Then _
						Throw New McpException("scope=occurrence requires a series management_id and the exact occurrence_index/occurrence_start_local from occurrence discovery.")
					resolvedScope = "occurrence"
				ElseIf request.Scope <> resolvedScope OrElse request.OccurrenceIndex IsNot Nothing OrElse request.OccurrenceStartLocal IsNot Nothing Then
					Throw New McpException("Specify scope=appointment for one-time records, series for the WHOLE series, or occurrence with an explicit discovered index/original slot. Occurrence selectors apply only to scope=occurrence.")
				End If
				If changes.Count >= 50 Then Throw New McpException("This session already has 50 saved-calendar change drafts.")
				' TargetRevision fingerprints the whole family at open time for Target to compare
				' against later; Describe receives family.Length − 1, the number of entries
				' besides the first.
				Dim created As New VdmMcpSavedCalendarChange With {.TargetId = request.AppointmentId, .Scope = resolvedScope, .OccurrenceIndex = request.OccurrenceIndex, .OccurrenceStartLocal = request.OccurrenceStartLocal, .TargetRevision = VdmMcpCalendarStore.FamilyRevision(family), .Original = VdmMcpSavedCalendarNative.Describe(family(0), configuration.CalendarTimeZone, family.Length - 1, configuration.SchedulerJobRoot)}
				' For an occurrence draft the original view is replaced by the selected occurrence
				' under its series ID, and Selection runs here so the index and start resolve
				' against the family before the draft is stored.
				If resolvedScope = "occurrence" Then _
					created.Original = New With {.series_management_id = created.TargetId, .occurrence_index = created.OccurrenceIndex, .occurrence_start_local = created.OccurrenceStartLocal, .linked_to_series = True, .appointment = VdmMcpSavedCalendarNative.Describe(Selection(family, created), configuration.CalendarTimeZone, 0, configuration.SchedulerJobRoot)}
				verify() : token.ThrowIfCancellationRequested()
				changes.Add(created.Id, created)
				Return Describe(created)
			End If

			Dim found As VdmMcpSavedCalendarChange = Nothing
			' Every remaining operation needs a draft held by this instance; drafts opened before
			' Clear stay in the dictionary, but Access has already rejected the call.
			If request.ChangeId Is Nothing OrElse Not changes.TryGetValue(request.ChangeId, found) Then Throw New McpException("Choose a current change_id from open_saved_calendar_appointment.")
			' get skips the expected_revision check so a caller can recover the current revision.
			If operation = "get" Then Return Describe(found)
			If request.ExpectedRevision <> found.Revision Then Throw New McpException("The change draft revision changed. Read it and reassess with the current expected_revision.")
			' save maps to a native update and delete to delete; for validate and update the
			' native operation comes from request.Operation.
			Dim nativeOperation = If(operation = "save", "update", If(operation = "delete", "delete", request.Operation))
			' A repeat of the same commit, save or delete matching CommittedOperation, returns the
			' stored receipt without touching the store, which lets a caller retry after a
			' timeout; any other operation on a committed draft throws.
			If found.Receipt IsNot Nothing Then
				If (operation = "save" OrElse operation = "delete") AndAlso nativeOperation = found.CommittedOperation Then Return found.Receipt
				Throw New McpException("This change already committed. Read its receipt; open a fresh saved-record change only for a new explicit request.")
			End If
			' CommitUncertain stays set only after an unclassified exception during MutateSaved;
			' from then on the draft refuses edits and commits.
			If found.CommitUncertain Then Return Failure(found, "commit_outcome_unknown", "The prior change may have committed. Inspect the calendar and this receipt; automatic retries and new-change retries are unsafe.")

			Dim patch As Dictionary(Of String, JsonElement)
			If operation = "update" Then
				If request.Settings Is Nothing OrElse request.Settings.Count = 0 Then Throw New McpException("Supply only the requested settings to patch.")
				If request.Settings.Keys.Any(Function(key) Not VdmMcpSavedCalendarFields.Names.Contains(key)) Then Throw New McpException("Unsupported setting. Native identity/history fields are not editable. Select an explicit occurrence draft to edit one linked exception.")
				Dim ownerFamily = Target(store.ReadSaved(), found)
				' Merges into a copy of the existing patch, so earlier settings persist unless
				' overwritten; Clone detaches each JsonElement from the request's document so the
				' draft can keep it.
				patch = New Dictionary(Of String, JsonElement)(found.Patch, StringComparer.Ordinal)
				For Each pair In request.Settings
					patch(pair.Key) = pair.Value.Clone()
				Next
				' These columns are computed only to reject invalid values now; the result is
				' discarded, and ReviewAsync computes them again.
				If found.Scope = "occurrence" Then
					VdmMcpSavedCalendarNative.OccurrenceColumns(Selection(ownerFamily, found), patch, configuration.CalendarTimeZone)
				Else
					VdmMcpSavedCalendarNative.Columns(ownerFamily(0), patch, configuration.CalendarTimeZone, ownerFamily.Length > 1)
				End If
				verify() : token.ThrowIfCancellationRequested()
				found.Patch = patch
				' A new 32-hex-digit revision invalidates the caller's old expected_revision, and
				' clearing ReviewedRevision forces a new validate before any commit.
				found.Revision = Guid.NewGuid().ToString("N") : found.ReviewedRevision = Nothing
				Return Describe(found)
			End If

			If Not {"validate", "save", "delete"}.Contains(operation) OrElse Not {"update", "delete"}.Contains(nativeOperation) Then _
				Throw New McpException("Use operation=update or delete for the reviewed saved-record change.")
			If operation = "save" OrElse operation = "delete" Then
				If Not request.Confirm Then Throw New McpException("Committing a saved appointment change requires confirm=true only for the user's explicit edit/delete intent after reviewing its effects.")
				' A commit needs an earlier validate of this exact draft revision and operation,
				' and the caller's calendar_revision must equal the one that validate reported.
				If found.ReviewedRevision <> found.Revision OrElse found.ReviewedOperation <> nativeOperation OrElse found.ReviewedCalendar <> request.CalendarRevision Then
					Throw New McpException("Validate this exact draft and operation first, review its effects, then supply that calendar_revision. Changing the operation requires a new review.")
				End If
			End If

			' Copies the fingerprints from the previous validate before ReviewAsync overwrites
			' found.Jobs, so the comparison below can detect job files that changed between
			' validate and commit.
			Dim startJobs = New Dictionary(Of String, String)(found.Jobs, StringComparer.OrdinalIgnoreCase)
			' The commit reruns the full review against a fresh read, and the review fields are
			' updated even when the commit then stops below.
			Dim review = Await ReviewAsync(found, nativeOperation, verify, token).ConfigureAwait(False)
			If operation = "validate" Then Return review.Result
			' A store that is not writable ends here with the preview, whose calendar_locked flag
			' reports the lock when not in SQL mode.
			If Not review.Ready Then Return review.Result
			If nativeOperation = "update" AndAlso review.Columns.Count = 0 Then _
				Return Failure(found, "no_changes", "The requested settings already match the saved appointment. No native calendar was written.")
			' ReviewAsync has just stored the fresh revision in ReviewedCalendar; if the calendar
			' moved after the caller's validate, it no longer equals the request and the draft
			' must be validated again.
			If request.CalendarRevision <> found.ReviewedCalendar Then
				found.ReviewedRevision = Nothing
				Return Failure(found, "calendar_changed", "The calendar changed since review. Validate and review the current effects again; no mutation occurred.")
			End If
			' Example: validate recorded hash A for a job, the file is then edited, and this
			' review records B; startJobs still holds A, so the commit stops with job_changed. An
			' added or dropped job changes the count.
			If startJobs.Count <> found.Jobs.Count OrElse startJobs.Any(Function(pair) Not found.Jobs.ContainsKey(pair.Key) OrElse found.Jobs(pair.Key) <> pair.Value) Then
				found.ReviewedRevision = Nothing
				Return Failure(found, "job_changed", "A referenced job changed since review. Revalidate and review before committing.")
			End If

			' Repeats the access, caller and cancellation checks and re-hashes every job the
			' review recorded, throwing a conflict on any mismatch, including a file that was
			' deleted and now reads as missing.
			Dim markPersisted As Action = Sub()
											  Access(True)
											  verify() : token.ThrowIfCancellationRequested()
											  For Each reference In found.Jobs
												  If JobRevision(reference.Key) <> reference.Value Then Throw New VdmMcpCalendarConflict("job_changed")
											  Next
										  End Sub
			' Runs once before the uncertain flag is set, so a failure here leaves the draft
			' certain; the same closure is handed to MutateSaved with the commit guard.
			markPersisted()
			' Set before writing, so any exception other than the two handled kinds below leaves
			' the draft marked uncertain.
			found.CommitUncertain = True
			Try
				Dim result = store.MutateSaved(found, request.CalendarRevision, review.Columns, nativeOperation, markPersisted, token, commit)
				found.Receipt = New With {.change_id = found.Id, .expected_revision = found.Revision, .operation = nativeOperation, .saved = result, .calendar_changed = True, .job_run_invoked = False, .email_sent = False, .running_jobs_cancelled = False, .note = "Saved native records changed without invoking or modifying the scheduler/Bridgit. Occurrence edits create/update one linked native exception; whole-series deletion includes it. Edits retain untouched history/exception/custom data. This affects future scheduling and never cancels a running job. File readers may need their normal native refresh."}
				found.CommittedOperation = nativeOperation
				found.CommitUncertain = False
				Return found.Receipt
			Catch ex As VdmMcpCalendarConflict
				found.CommitUncertain = False : found.ReviewedRevision = Nothing
				Return Failure(found, ex.Code, "The native change did not commit. Retain the draft, release editing through the owner if locked, and explicitly revalidate/review. No lock or runtime marker was bypassed.")
			Catch ex As McpException
				found.CommitUncertain = False : found.ReviewedRevision = Nothing
				Return Failure(found, "change_rejected", ex.Message)
			Catch
				Return Failure(found, "commit_outcome_unknown", "Persistence could not be confirmed. Inspect the existing change/calendar; do not automatically retry or prepare another change.")
			End Try
		Finally
			gate.Release()
		End Try
	End Function

	Private Async Function ReviewAsync(ByVal change As VdmMcpSavedCalendarChange, ByVal operation As String, ByVal verify As Action, ByVal token As Threading.CancellationToken) As System.Threading.Tasks.Task(Of ReviewState)
		If change.Scope = "occurrence" AndAlso operation <> "update" Then _
			Throw New McpException("This occurrence draft supports editing as a linked exception only. Individual deletion, revival and detachment are unsupported. Whole-series deletion requires a separate explicit series draft/review.")
		' Reviews always start from a fresh read; Target throws if the family changed since open,
		' and RequireIdle is applied to the family before anything is computed.
		Dim fresh = store.ReadSaved(), family = Target(fresh, change) : VdmMcpSavedCalendarNative.RequireIdle(family)
		Dim selected = Selection(family, change)
		' Delete has no column changes; update computes native columns from the stored patch, in
		' occurrence form for occurrence drafts, telling Columns whether the record has other
		' family entries.
		Dim columns = If(operation = "update", If(change.Scope = "occurrence", VdmMcpSavedCalendarNative.OccurrenceColumns(selected, change.Patch, configuration.CalendarTimeZone), VdmMcpSavedCalendarNative.Columns(selected, change.Patch, configuration.CalendarTimeZone, family.Length > 1)), New Dictionary(Of String, Object))
		' Case-insensitive map from resolved job key to fingerprint; it replaces change.Jobs and
		' is what markPersisted re-checks at commit.
		Dim jobs = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		If operation = "update" Then
			Dim requested As JsonElement
			' An explicit job_names patch replaces the references: 1–50 names, unique ignoring
			' case, each inspected by the scheduler, with the resolved keys written pipe-joined to
			' DataFieldOne.
			If change.Patch.TryGetValue("job_names", requested) Then
				If requested.ValueKind <> JsonValueKind.Array Then Throw New McpException("job_names must contain 1–50 unique saved relative job filenames.")
				Dim names = requested.EnumerateArray().Select(Function(value) VdmMcpSavedCalendarNative.Text(value)).ToArray()
				If names.Length < 1 OrElse names.Length > 50 OrElse names.Distinct(StringComparer.OrdinalIgnoreCase).Count() <> names.Length Then Throw New McpException("Supply 1–50 unique job_names.")
				For Each item In names
					Dim resolvedPair = Await scheduler.InspectForCalendarAsync(item, token).ConfigureAwait(False)
					jobs.Add(resolvedPair.Key, resolvedPair.Value)
				Next
				columns("DataFieldOne") = String.Join("|", jobs.Keys)
			Else
				' Without job_names, the selected record's existing references are made relative
				' to the job root, inspected again, and at least one must resolve.
				For Each referenceName In VdmMcpSavedCalendarNative.Jobs(selected)
					Dim relative = Net48.GetRelativePath(configuration.SchedulerJobRoot, referenceName)
					Dim resolvedPair = Await scheduler.InspectForCalendarAsync(relative, token).ConfigureAwait(False)
					jobs.Add(resolvedPair.Key, resolvedPair.Value)
				Next
				If jobs.Count = 0 Then Throw New McpException("The saved appointment has no supported job references. Supply valid job_names or edit it locally in VDM.")
			End If
		Else
			' Delete fingerprints every job referenced by any record in the family; a reference
			' that Resolve or JobRevision rejects with McpException is skipped and so is not
			' re-checked at commit.
			For Each row In family
				For Each referenceName In VdmMcpSavedCalendarNative.Jobs(row)
					Try
						Dim resolved = VdmMcpSchedulerFiles.Resolve(configuration.SchedulerJobRoot, Net48.GetRelativePath(configuration.SchedulerJobRoot, referenceName), ".vdmj")
						jobs(resolved) = JobRevision(resolved)
					Catch ex As McpException
					End Try
				Next
			Next
		End If
		' For an occurrence draft the preview family drops any existing exception for that index
		' and adds the patched occurrence; Preview then gets no columns because the patch is
		' already applied.
		Dim preview = family, selectedPreview As Object = Nothing, occurrenceException As VdmMcpSavedCalendarEntry = Nothing
		If change.Scope = "occurrence" Then
			occurrenceException = VdmMcpSavedCalendarNative.OccurrenceException(family, change.OccurrenceIndex.Value)
			Dim patchedSelection = VdmMcpSavedCalendarNative.PatchedOccurrence(selected, columns)
			preview = family.Where(Function(item) item IsNot occurrenceException).Concat(New VdmMcpSavedCalendarEntry() {patchedSelection}).ToArray()
			selectedPreview = VdmMcpSavedCalendarNative.Describe(patchedSelection, configuration.CalendarTimeZone, 0, configuration.SchedulerJobRoot)
		End If
		' This local shadows the drafts field of the same name within this method.
		Dim changes = VdmMcpSavedCalendarNative.Preview(preview, If(change.Scope = "occurrence", New Dictionary(Of String, Object), columns), configuration.CalendarTimeZone)
		Dim ready = store.Writable()
		' The review is recorded on the draft only after every check passed, so a review that
		' throws leaves the previous review fields untouched.
		verify() : token.ThrowIfCancellationRequested()
		change.Jobs = jobs
		change.ReviewedCalendar = fresh.Revision
		change.ReviewedRevision = change.Revision
		change.ReviewedOperation = operation
		' Effect counts follow the family size: deleting a series with three other entries (length
		' 4) reports 4 records and 3 exception records. Future eligibility is flagged for any
		' delete, or when a timing, recurrence or DataFieldOne column changes.
		Return New ReviewState With {.Ready = ready, .Columns = columns, .Result = New With {.change_id = change.Id, .expected_revision = change.Revision, .operation = operation, .scope = change.Scope, .calendar_revision = fresh.Revision, .appointment_revision = change.TargetRevision, .ready_to_commit = ready, .calendar_locked = Not ready AndAlso Not configuration.CalendarUseSql, .before = change.Original, .changed_fields = columns.Keys.ToArray(), .upcoming_occurrences = changes, .selected_occurrence_after = selectedPreview, .occurrence_index = change.OccurrenceIndex, .occurrence_start_local = change.OccurrenceStartLocal, .effect = New With {.records_to_remove = If(operation = "delete", family.Length, 0), .exception_records_to_remove = If(operation = "delete", family.Length - 1, 0), .linked_exception_created = change.Scope = "occurrence" AndAlso occurrenceException Is Nothing AndAlso columns.Count > 0, .linked_exception_updated = change.Scope = "occurrence" AndAlso occurrenceException IsNot Nothing AndAlso columns.Count > 0, .whole_series_delete_will_include_occurrence = change.Scope = "occurrence", .other_occurrences_preserved = change.Scope = "occurrence", .exception_records_preserved = operation = "update", .history_preserved_on_update = True, .deletion_removes_target_history = operation = "delete", .future_job_execution_eligibility_changes = If(operation = "delete", True, columns.Keys.Any(Function(key) {"StartDate", "EndDate", "TimeZoneId", "RecurrenceInfo", "DataFieldOne"}.Contains(key))), .running_jobs_cancelled = False}, .warnings = New String() {"Preview shows at most ten native future occurrences within ten years and includes stored changed/deleted exceptions. No missed runs are backfilled.", "An occurrence edit remains linked to its original series/index. The original slot is replaced, not duplicated; whole-series deletion includes the exception. Other exceptions retain their overrides/history.", "Native locks and scheduler reservations are respected. MCP never stops services, clears runtime state or cancels running jobs.", "Whole-series deletion removes the series and linked exceptions together; file backups/SQL transaction guards apply. Series timing edits that would remap exceptions remain blocked."}, .calendar_changed = False, .job_run_invoked = False, .email_sent = False}}
	End Function
End Class
