' Keeps per-session drafts of native master-job files (.vdmmj), each an ordered list of references
' to saved scheduler jobs (.vdmj), and turns a saved master into a prepared run that can be handed
' once to a desktop runner. RunAsync is the single entry point. It holds the gate so only one
' operation runs at a time, checks the access level, and then dispatches by operation name. Drafts
' and runs live in two dictionaries guarded by a lock on drafts, and Clear empties both and
' switches the instance off for good. Every file is identified by a content digest, and each step
' rehashes the files so that a change made on disk between steps is refused. Under Option Compare
' Text, the = and <> string comparisons and Select Case in this file ignore case.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Text

Friend NotInheritable Class VdmMcpMasterJobService
    ''' <summary>
    ''' Each line of a native master is this prefix followed by a job path. The prefix also serves
    ''' as the marker for nested master records inside .vdmj files, which are rejected.
    ''' </summary>
    Private Const Prefix As String = "!!MasterJobs!!"
    ''' <summary>
    ''' MaximumJobs caps the job references in a master, whether read or set. MaximumBytes caps the
    ''' master and job files that are read or written.
    ''' </summary>
    Private Const MaximumJobs As Integer = 100, MaximumBytes As Integer = 4 * 1024 * 1024
    ''' <summary>
    ''' The inspectJob callback returns a (resolved path, revision) pair that ValidateAsync compares
    ''' with the stored reference. The gate lets RunAsync run one call at a time. The drafts and
    ''' runs dictionaries use case-sensitive id keys and are changed only under SyncLock drafts. The
    ''' runDesktop callback may be Nothing, in which case runs can be prepared but never started.
    ''' </summary>
    Private ReadOnly session As VdmMcpRuntimeConfiguration, inspectJob As Func(Of String, Threading.CancellationToken, Task(Of KeyValuePair(Of String, String))),
        gate As New Threading.SemaphoreSlim(1, 1),
        drafts As New Dictionary(Of String, MasterDocument)(StringComparer.Ordinal), runs As New Dictionary(Of String, MasterRun)(StringComparer.Ordinal),
        runDesktop As Func(Of VdmMcpMasterJobRunPlan, Action, Threading.CancellationToken, Task(Of Object))
    ''' <summary>
    ''' Only Clear sets this flag to False, and nothing sets it back, so after Clear every operation
    ''' on this instance fails.
    ''' </summary>
    Private active As Boolean = True

    Friend Sub New(configuration As VdmMcpRuntimeConfiguration,
                   inspectSavedJob As Func(Of String, Threading.CancellationToken, Task(Of KeyValuePair(Of String, String))),
                   Optional desktopRunner As Func(Of VdmMcpMasterJobRunPlan, Action, Threading.CancellationToken, Task(Of Object)) = Nothing)
        If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
        If inspectSavedJob Is Nothing Then Throw New ArgumentNullException(NameOf(inspectSavedJob))
        session = configuration
        inspectJob = inspectSavedJob
        runDesktop = desktopRunner
    End Sub

    ''' <summary>
    ''' Takes the drafts lock but not the gate, so it can run while a RunAsync call is in progress.
    ''' That call then fails at its next RequireAccess or active check instead of writing into the
    ''' cleared dictionaries.
    ''' </summary>
    Friend Sub Clear()
        SyncLock drafts
            active = False
            drafts.Clear()
            runs.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads need SchedulerAccess of at least 1 and manage operations need at least 2, compared as
    ''' integers. The session check comes first, so a cleared session reports that error rather than
    ''' an access error.
    ''' </summary>
    Private Sub RequireAccess(manage As Boolean)
        SyncLock drafts
            If Not active Then Throw New ModelContextProtocol.McpException("The MCP master-job session changed. Reopen/create a draft in the current session.")
        End SyncLock
        If CInt(session.SchedulerAccess) < If(manage, 2, 1) Then Throw New ModelContextProtocol.McpException("Scheduler access is disabled or insufficient. Only the VDM user can enable Scheduler Browse/Manage in MCP settings.")
    End Sub

    ''' <summary>
    ''' Holds the gate until the Finally block, so calls never overlap, including the awaited
    ''' validation and desktop handoff. The verify callback is run right after each access check.
    ''' </summary>
    Friend Async Function RunAsync(operation As String, request As VdmMcpMasterJobRequest, verify As Action, token As Threading.CancellationToken) As Task(Of Object)
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            If request Is Nothing Then Throw New ModelContextProtocol.McpException("Supply a master-job request.")
            ' Every name outside this read list needs the manage level, including unknown names.
            ' Unknown names still pass through GetDraft and the revision check before the inner
            ' Case Else rejects them.
            Dim manage = Not {"instructions", "discover", "open", "get", "validate", "get_run"}.Contains(operation)
            RequireAccess(manage) : verify() : token.ThrowIfCancellationRequested()
            Select Case operation
                Case "instructions" : Return Instructions()
                Case "discover" : Return VdmMcpSchedulerFiles.List(session.SchedulerJobRoot, ".vdmmj", request.Offset, request.Limit)
                Case "create"
                    ' A new draft has no SourcePath or OriginalBytes, so it can be validated and
                    ' saved but never prepared for a run.
                    Dim document As New MasterDocument With {.Name = MasterName(request.MasterJobName)}
                    If request.JobNames IsNot Nothing Then document.Jobs = ReadJobs(request.JobNames, token)
                    Return AddDraft(document)
                Case "open" : Return AddDraft(ReadMaster(request.MasterJobName, token))
                Case "run", "get_run" : Return Await RunPreparedAsync(operation, request.RunId, verify, token).ConfigureAwait(False)
                Case Else
                    ' Every remaining operation works on an existing draft. Only "get" is served
                    ' without matching the caller's expected revision.
                    Dim draft = GetDraft(request.MasterJobId)
                    If operation = "get" Then Return Describe(draft)
                    ' Revisions are random GUIDs that change on set_jobs, so a caller holding an
                    ' older revision cannot overwrite, validate or save on the basis of stale
                    ' state.
                    If request.ExpectedRevision <> draft.Revision Then Throw New ModelContextProtocol.McpException("The master-job revision changed. Read get_master_job and reassess before updating, validating or saving.")
                    Select Case operation
                        Case "prepare_run"
                            ' OriginalBytes survives only on a master opened from disk and not
                            ' edited since, because set_jobs clears it. A run therefore always
                            ' matches a file that already exists on disk.
                            If draft.SourcePath Is Nothing OrElse draft.OriginalBytes Is Nothing Then Throw New ModelContextProtocol.McpException("Save the master job, then open that saved .vdmmj before preparing desktop execution. Unsaved master drafts cannot run.")
                            ' The plan is captured before validation so that its digests are the
                            ' ones later rechecked by CheckRunFiles and again at handoff.
                            Dim plan = CaptureRun(draft, token)
                            Dim result = Await ValidateAsync(draft, token).ConfigureAwait(False)
                            If result.Issues.Count > 0 Then Return DescribeValidation(draft, result)
                            ' Validation awaited on other code, so the files, access level and
                            ' callback are all checked again before the run is registered.
                            CheckRunFiles(plan) : RequireAccess(True) : verify() : token.ThrowIfCancellationRequested()
                            Dim run As New MasterRun With {.Plan = plan, .Document = draft}
                            SyncLock drafts
                                If Not active Then Throw New ModelContextProtocol.McpException("The MCP master-job session changed.")
                                ' Runs are removed only by Clear, so this cap counts every run
                                ' prepared during the session.
                                If runs.Count >= 20 Then Throw New ModelContextProtocol.McpException("This session already has 20 prepared master-job runs. Restart sharing to clear them; do not recreate an uncertain run.")
                                runs.Add(plan.RunId, run)
                            End SyncLock
                            Return DescribeRun(run)
                        Case "set_jobs"
                            ' The opened source master must still match. SourcePath is kept on the
                            ' replacement, so later saves and validations keep checking it.
                            RequireSourceUnchanged(draft)
                            ' Edits go to a clone, so a failure while reading the new job list
                            ' leaves the stored draft and its revision untouched.
                            Dim jobs = ReadJobs(request.JobNames, token), replacement = draft.Clone()
                            ' OriginalBytes is cleared so that SaveNew writes the new job list
                            ' rather than the original file, and so that prepare_run refuses this
                            ' draft until it is saved and reopened.
                            replacement.Jobs = jobs : replacement.OriginalBytes = Nothing
                            replacement.Revision = Guid.NewGuid().ToString("N")
                            RequireAccess(True) : verify() : token.ThrowIfCancellationRequested()
                            SyncLock drafts
                                If Not active Then Throw New ModelContextProtocol.McpException("The MCP master-job session changed.")
                                ' The replacement keeps the same Id, so it takes the place of the
                                ' old draft, and any caller still holding the old revision is
                                ' refused at the revision check.
                                drafts(replacement.Id) = replacement
                            End SyncLock
                            Return Describe(replacement)
                        Case "validate", "save"
                            Dim result = Await ValidateAsync(draft, token).ConfigureAwait(False)
                            ' Validation needs only the browse level, while save needs manage.
                            ' Both recheck access after the awaited validation.
                            RequireAccess(operation = "save") : verify() : token.ThrowIfCancellationRequested()
                            If operation = "validate" OrElse result.Issues.Count > 0 Then Return DescribeValidation(draft, result)
                            ' The draft is left unchanged by saving. To run the result, the caller
                            ' opens the newly saved file, which produces a draft with a source
                            ' path.
                            Dim saved = SaveNew(draft, request.MasterJobName, verify, token)
                            Return New With {.MasterJobId = draft.Id, .MasterRevision = draft.Revision, .NativeFile = saved, .Warnings = result.Warnings,
                                             .Saved = True, .ScheduledOrQueued = False, .Started = False, .ExecutionStarted = False, .VdmNotified = False, .EmailSent = False}
                        Case Else
                            Throw New ModelContextProtocol.McpException("Unknown master-job operation.")
                    End Select
            End Select
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Builds the run plan: the master and job digests, the digest of each referenced view, the
    ''' count of enabled executions, the used connection ids, and flags for the side effects the
    ''' saved settings allow. It throws as soon as any file differs from what the draft recorded.
    ''' </summary>
    Private Function CaptureRun(draft As MasterDocument, token As Threading.CancellationToken) As VdmMcpMasterJobRunPlan
        RequireSourceUnchanged(draft)
        Dim result As New VdmMcpMasterJobRunPlan With {.MasterPath = draft.SourcePath, .MasterRevision = draft.SourceRevision},
            profiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The Files map collects every path whose digest must still match at handoff, starting
        ' with the master itself.
        result.Files.Add(draft.SourcePath, draft.SourceRevision)
        Dim emails, aiAnalysis, scripts, exports, viewPrint As Boolean
        For Each jobReference In draft.Jobs
            ' The Jobs list keeps duplicates in order. The Files map simply gets the same path and
            ' revision again for each repeat.
            token.ThrowIfCancellationRequested() : RequireJobUnchanged(jobReference) : result.Jobs.Add(New KeyValuePair(Of String, String)(jobReference.Path, jobReference.Revision))
            result.Files(jobReference.Path) = jobReference.Revision
            Dim job = VdmMcpSchedulerDocument.Read(jobReference.Path)
            ' The job is parsed again, and the parsed copy must carry the same revision that was
            ' captured, so the settings scanned below belong to the exact file that was hashed.
            If job.SourceRevision <> jobReference.Revision Then Throw New ModelContextProtocol.McpException("A child job changed while preparing execution. Reopen the master.")
            emails = emails OrElse VdmMcpSchedulerDocument.Value(job.Records, "SendMasterEmail") = "True"
            aiAnalysis = aiAnalysis OrElse VdmMcpSchedulerDocument.Value(job.Records, "JobAIAnalysis") = "True"
            For Each view In job.Views
                ' A view or execution is skipped only when Enabled is explicitly "False"; a
                ' missing value counts as enabled.
                If VdmMcpSchedulerDocument.Value(view.Records, "Enabled") = "False" Then Continue For
                For Each execution In view.Executions
                    Dim records = execution.Records
                    If VdmMcpSchedulerDocument.Value(records, "Enabled") = "False" Then Continue For
                    Dim profile = VdmMcpSchedulerDocument.Value(records, "ConnectionProfileName")
                    Dim viewPath = VdmMcpSchedulerDocument.Value(view.Records, "View"),
                        relativeView = If(IO.Path.IsPathRooted(viewPath), Net48.GetRelativePath(session.SchedulerViewRoot, viewPath), viewPath)
                    ' The callback receives each connection id the source uses. It refuses any id
                    ' not present in the session's ConnectionFactories and collects the rest for
                    ' the plan.
                    Dim source = VdmMcpSchedulerSource.Read(session.SchedulerViewRoot, relativeView, profile, Sub(id)
                                                                                                                  If Not session.ConnectionFactories.ContainsKey(id) Then Throw New ModelContextProtocol.McpException("A source profile is not enabled for this MCP session.")
                                                                                                                  profiles.Add(id)
                                                                                                              End Sub)
                    ' A view used by several executions must give one revision throughout. If the
                    ' file changes between two reads, the plan is refused.
                    If result.Files.ContainsKey(source.Document.SavedPath) AndAlso result.Files(source.Document.SavedPath) <> source.Document.Revision Then Throw New ModelContextProtocol.McpException("A saved view changed while preparing execution.")
                    result.Files(source.Document.SavedPath) = source.Document.Revision
                    With result : .ExecutionCount += 1 : End With
                    ' Each flag becomes True once any enabled execution sets a matching key to
                    ' "True", and it stays True after that.
                    emails = emails OrElse {"EmailOnSuccess", "EmailOnFailure", "EmailAttachments", "EmbedFR"}.Any(Function(key) VdmMcpSchedulerDocument.Value(records, key) = "True")
                    aiAnalysis = aiAnalysis OrElse VdmMcpSchedulerDocument.Value(records, "AIAnalysis") = "True"
                    scripts = scripts OrElse {"EnableCommandPostProcess", "EnablePowerShellPostProcess"}.Any(Function(key) VdmMcpSchedulerDocument.Value(records, key) = "True")
                    viewPrint = viewPrint OrElse VdmMcpSchedulerDocument.Value(records, "FinishedReport_EnablePrint") = "True"
                    exports = exports OrElse {"Details", "Summary", "Pivot", "Chart", "FinishedReport", "CombinedExport"}.Any(Function(output) VdmMcpSchedulerDocument.Value(records, output & "_Enabled") = "True")
                Next
            Next
        Next
        ' A master whose views and executions are all disabled has nothing to hand over, so it
        ' cannot become a run.
        If result.ExecutionCount = 0 Then Throw New ModelContextProtocol.McpException("The saved master has no enabled executions.")
        ' Sorted, with duplicates that differ only in case removed, so the same master always
        ' reports the same ordered list of connection ids.
        result.ConnectionIds = profiles.OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase).ToArray()
        ' The flags only show what the saved settings permit. The note attached to them says that
        ' none of them confirms an effect.
        result.Effects = New With {.ExportDestinationAllowed = True, .AllowsExport = exports, .AllowsEmail = emails, .AllowsAIAnalysis = aiAnalysis, .AllowsPostProcessScripts = scripts, .AllowsPrinting = viewPrint,
                                   .Note = "Execution uses saved native settings, including delivery destinations and scripts. Inspect the child scheduler jobs for full configuration; these flags do not prove any effect has occurred."}
        Return result
    End Function

    ''' <summary>
    ''' Rehashes every file in the plan. A path ending in .vdm is resolved under the view root and
    ''' may be up to 16 MiB; any other path is resolved under the job root and limited to 4 MiB. For
    ''' example, a .vdmj or .vdmmj path goes under the job root, because neither extension ends with
    ''' ".vdm".
    ''' </summary>
    Private Sub CheckRunFiles(plan As VdmMcpMasterJobRunPlan)
        For Each expected In plan.Files
            Dim root = If(expected.Key.EndsWith(".vdm", StringComparison.OrdinalIgnoreCase), session.SchedulerViewRoot, session.SchedulerJobRoot),
                path = VdmMcpSchedulerFiles.Resolve(root, Net48.GetRelativePath(root, expected.Key), IO.Path.GetExtension(expected.Key)),
                limit = If(path.EndsWith(".vdm", StringComparison.OrdinalIgnoreCase), 16 * 1024 * 1024, MaximumBytes)
            ' A missing file, a file over the limit or a changed digest all give the same error,
            ' and the caller must prepare a new run.
            If Not IO.File.Exists(path) OrElse New IO.FileInfo(path).Length > limit OrElse Digest(IO.File.ReadAllBytes(path)) <> expected.Value Then Throw New ModelContextProtocol.McpException("A prepared master, child job or source view changed. Prepare and review a new run before execution.")
        Next
    End Sub

    Private Async Function RunPreparedAsync(operation As String, id As String, verify As Action, token As Threading.CancellationToken) As Task(Of Object)
        Dim run As MasterRun = Nothing
        SyncLock drafts
            ' A Nothing id is checked first because Dictionary.TryGetValue throws on a null key.
            If id Is Nothing OrElse Not runs.TryGetValue(id, run) Then Throw New ModelContextProtocol.McpException("Prepared run is unavailable in this MCP session. Do not recreate or retry a previously uncertain run; inspect VDM/logs first.")
        End SyncLock
        ' A run that already has a receipt, including an outcome_unknown receipt, is only
        ' described and never started again.
        If operation = "get_run" OrElse run.Receipt IsNot Nothing Then Return DescribeRun(run)
        ' This guard means one run id can be handed over at most once, unless the handoff failed
        ' with an MCP or cancellation exception.
        If run.Attempted Then Return DescribeRun(run)
        ' Runs expire 10 minutes after they were prepared. For example, a run prepared 11 minutes
        ' ago is refused, and a fresh run must be prepared.
        If Date.UtcNow - run.CreatedUtc > TimeSpan.FromMinutes(10) Then Throw New ModelContextProtocol.McpException("The prepared run expired. Prepare and review a fresh run before starting it.")
        If runDesktop Is Nothing Then Throw New ModelContextProtocol.McpException("No desktop execution bridge is attached. No run was started.")
        ' Files and validation are checked again at start time, because the files may have changed
        ' since prepare_run.
        CheckRunFiles(run.Plan)
        Dim validation = Await ValidateAsync(run.Document, token).ConfigureAwait(False)
        If validation.Issues.Count > 0 Then Return DescribeValidation(run.Document, validation)
        ' Runs once here, and the runner also receives it, so the runner can repeat the access,
        ' expiry and file checks right before the handoff itself.
        Dim beginAttempt As Action = Sub()
                                         RequireAccess(True) : verify() : token.ThrowIfCancellationRequested()
                                         If Date.UtcNow - run.CreatedUtc > TimeSpan.FromMinutes(10) Then Throw New ModelContextProtocol.McpException("The prepared run expired before desktop handoff. Prepare and review a fresh run.")
                                         CheckRunFiles(run.Plan)
                                     End Sub
        beginAttempt()
        ' Set before the await, so if the runner fails with an unexpected exception the run stays
        ' marked as attempted and is reported as outcome_unknown.
        run.Attempted = True
        Try
            run.Receipt = Await runDesktop(run.Plan, beginAttempt, token).ConfigureAwait(False)
        Catch exception As ModelContextProtocol.McpException
            ' An MCP or cancellation exception is taken to mean nothing was started, so Attempted
            ' is reset and the same run id can be tried again.
            run.Attempted = False : Throw
        Catch exception As OperationCanceledException
            run.Attempted = False : Throw
        Catch ex As Exception
            ' Any other failure leaves the outcome unknown. A receipt is stored so that later
            ' calls only describe the run, and it cannot be sent again.
            run.HandoffUnknown = True
            run.Receipt = New With {.Status = "outcome_unknown", .RunId = id, .HandoffRecorded = False,
                                    .Warning = "Desktop handoff could not be confirmed. Inspect VDM and its logs; this run cannot be automatically resubmitted."}
        End Try
        Return DescribeRun(run)
    End Function

    Private Shared Function DescribeRun(current As MasterRun) As Object
        ' Status is "handoff_recorded" only when a receipt exists and the handoff was not marked
        ' unknown. Otherwise it is "outcome_unknown" if an attempt was made and "prepared" if not.
        ' For example, a runner that threw an unexpected exception leaves Receipt set,
        ' HandoffUnknown True and Attempted True, which gives "outcome_unknown".
        Return New With {.RunId = current.Plan.RunId, .MasterJobName = IO.Path.GetFileName(current.Plan.MasterPath),
                         .MasterRevision = current.Plan.MasterRevision, .Status = If(current.Receipt Is Nothing OrElse current.HandoffUnknown, If(current.Attempted, "outcome_unknown", "prepared"), "handoff_recorded"),
                         .CreatedUtc = current.CreatedUtc, .ExpiresUtc = current.CreatedUtc.AddMinutes(10), .JobCount = current.Plan.Jobs.Count,
                         .ExecutionCount = current.Plan.ExecutionCount, .ConnectionIds = current.Plan.ConnectionIds, .Effects = current.Plan.Effects, .Receipt = current.Receipt,
                         .Warning = "Only run_master_job_in_vdm starts native execution. Reuse run_id to inspect/retry a handoff safely; creating a fresh run_id authorizes another run. Native completion/export/email outcomes must be checked in VDM and its logs."}
    End Function

    ''' <summary>
    ''' Returns a fixed description of the workflow and of the operation names for callers; it reads
    ''' no session state.
    ''' </summary>
    Private Shared Function Instructions() As Object
        Return New With {.file_extensions = ".vdmmj", .child_file_extensions = ".vdmj", .maximum_jobs = MaximumJobs, .maximum_attempted_batch_size = 20,
                         .execution_schedule_retry_limits = New With {.minimum = 1, .maximum = MaximumJobs, .default_when_omitted = 50},
                         .workflow = {"Discover saved scheduler jobs with the scheduler tools and inspect/validate their exports, executions and email settings first.",
                                      "Create a master-job draft or open an existing native .vdmmj in the captured scheduler directory.",
                                      "Use set_master_job_jobs with the COMPLETE ordered job_names list of relative .vdmj filenames, including subdirectories when needed. This replaces the list atomically; an empty list clears a draft but cannot be saved.",
                                      "Repeated entries are preserved and will run the same saved job repeatedly in the native runner. They are never deduplicated.",
                                      "Use the latest expected_revision for changes, validation and saving. Changed source master/job files require reopening or explicitly setting the jobs again.",
                                      "Validate, then save under a NEW master_job_name. Existing files are never overwritten. The native master stores absolute references; moving the scheduler directory later requires updating those references.",
                                      "Authoring never executes or schedules. To RUN in the VDM desktop, open the SAVED master, prepare_master_job_run, review its effects, then explicitly run_master_job_in_vdm with that run_id. Unsaved/busy/designer guards can refuse execution. Saved native emails/exports/scripts/printing/model settings apply. Handoff is not completion; reuse run_id and inspect get_master_job_run/VDM logs after uncertainty. No calendar appointment is created by desktop execution.",
                                      "Nested master jobs, cycles and unknown/blank native records are unsupported and rejected; they are never flattened or discarded."},
                         .operations = New With {.read_after_discover_open = {"instructions", "discover", "open", "get", "validate", "get_run"}, .write_after_discover_open = {"create", "set_jobs", "save", "prepare_run", "run"}},
                         .attach = False, .detach = False, .clear_queue_state = False, .start_or_retry = False, .create_move_or_delete = False, .edit_or_cancel_jobs = False}
    End Function

    ''' <summary>
    ''' Each create or open adds a new draft under a new GUID id, even when the same master is
    ''' opened twice, up to 20 drafts per session.
    ''' </summary>
    Private Function AddDraft(draft As MasterDocument) As Object
        SyncLock drafts
            If Not active Then Throw New ModelContextProtocol.McpException("The MCP master-job session changed.")
            If drafts.Count >= 20 Then Throw New ModelContextProtocol.McpException("The MCP session already has 20 master-job drafts. Restart sharing to clear them.")
            drafts.Add(draft.Id, draft)
        End SyncLock
        Return Describe(draft)
    End Function

    Private Function GetDraft(id As String) As MasterDocument
        Dim result As MasterDocument = Nothing
        SyncLock drafts
            If String.IsNullOrWhiteSpace(id) OrElse Not drafts.TryGetValue(id, result) Then Throw New ModelContextProtocol.McpException("Master-job draft is unavailable in this MCP session. Open/create a draft first.")
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' The flags in the reply are constants: describing a draft never saves, schedules or starts
    ''' anything.
    ''' </summary>
    Private Shared Function Describe(draft As MasterDocument) As Object
        Return New With {.MasterJobId = draft.Id, .Revision = draft.Revision, .MasterJobName = draft.Name, .SourceRevision = draft.SourceRevision,
                         .Jobs = DescribeJobs(draft), .JobCount = draft.Jobs.Count, .Warnings = DuplicateWarnings(draft), .Saved = False,
                         .ScheduledOrQueued = False, .Started = False, .ExecutionStarted = False, .VdmNotified = False, .EmailSent = False}
    End Function

    Private Shared Function DescribeJobs(draft As MasterDocument) As Object()
        ' Order is 1-based, so the first job is Order 1, in line with the jobs[n] issue paths used
        ' by ValidateAsync.
        Return draft.Jobs.Select(Function(job, index) CObj(New With {.Order = index + 1, .JobName = job.Name, .Revision = job.Revision})).ToArray()
    End Function

    Private Shared Function DescribeValidation(draft As MasterDocument, result As MasterValidation) As Object
        Return New With {.MasterJobId = draft.Id, .Revision = draft.Revision, .SourceRevision = draft.SourceRevision, .Saved = False,
                         .Valid = result.Issues.Count = 0, .Blocked = result.Issues.Count > 0, .Issues = result.Issues,
                         .Warnings = result.Warnings, .Jobs = DescribeJobs(draft), .ScheduledOrQueued = False, .Started = False,
                         .ExecutionStarted = False, .VdmNotified = False, .EmailSent = False}
    End Function

    ''' <summary>
    ''' The source revision is the digest of the exact bytes that are parsed, and those bytes are
    ''' kept so that saving an unedited opened master copies them byte for byte.
    ''' </summary>
    Private Function ReadMaster(name As String, token As Threading.CancellationToken) As MasterDocument
        Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(name, ".vdmmj"), ".vdmmj"), bytes = ReadBytes(path)
        Dim document As New MasterDocument With {.Name = IO.Path.GetFileNameWithoutExtension(path), .SourcePath = path,
                                                 .SourceRevision = Digest(bytes), .OriginalBytes = bytes}
        ' A file written by SaveNew ends with CRLF, and ReadLine returns no extra empty line after
        ' the last break, so it reads back cleanly. A blank line anywhere else is refused. An
        ' empty file gives a draft with no jobs, which validation then reports as missing_job.
        For Each line In NativeLines(bytes)
            token.ThrowIfCancellationRequested()
            If String.IsNullOrWhiteSpace(line) OrElse Not line.StartsWith(Prefix, StringComparison.Ordinal) Then Throw New ModelContextProtocol.McpException("Unsupported native master-job record. Empty or unknown records cannot be executed safely and are not discarded.")
            Dim jobPath = line.Substring(Prefix.Length) : NativePathText(jobPath)
            ' Only absolute paths are accepted. Each one is made relative to the job root and
            ' resolved again through ReadJob, so every job is checked exactly as a user-supplied
            ' name would be.
            If Not IO.Path.IsPathRooted(jobPath) Then Throw New ModelContextProtocol.McpException("This native master uses relative job paths. Save it with absolute scheduler-job references in VDM before opening it through MCP.")
            Dim relative = Net48.GetRelativePath(session.SchedulerJobRoot, jobPath)
            document.Jobs.Add(ReadJob(relative, token))
            ' The check runs after each job is added, so the file is refused as soon as the 101st
            ' reference is read.
            If document.Jobs.Count > MaximumJobs Then Throw New ModelContextProtocol.McpException("A master job supports at most 100 saved scheduler-job references.")
        Next
        ' Rehashes the file on disk against the bytes that were parsed, which catches a change
        ' made while the lines were being read.
        RequireSourceUnchanged(document)
        Return document
    End Function

    Private Function ReadJobs(names As List(Of String), token As Threading.CancellationToken) As List(Of JobReference)
        ' An empty list is allowed, so set_jobs can clear a draft, but validation reports such a
        ' draft as missing_job.
        If names Is Nothing OrElse names.Count > MaximumJobs Then Throw New ModelContextProtocol.McpException("Supply the complete job_names array containing 0–100 relative .vdmj filenames.")
        Dim result As New List(Of JobReference)
        For Each name In names
            token.ThrowIfCancellationRequested() : result.Add(ReadJob(name, token))
        Next
        Return result
    End Function

    Private Function ReadJob(name As String, token As Threading.CancellationToken) As JobReference
        token.ThrowIfCancellationRequested()
        ' Referencing a master from a master is refused by file name here, and by content in the
        ' loop below.
        If name IsNot Nothing AndAlso name.EndsWith(".vdmmj", StringComparison.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("Nested master jobs and master-job cycles are unsupported. Reference saved .vdmj scheduler jobs only.")
        ' NativePathText runs on the resolved path, because that path is later written after the
        ' prefix in a master line and must not contain "!!" or a line break.
        Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(name, ".vdmj"), ".vdmj") : NativePathText(path)
        Dim bytes = ReadBytes(path), lines = NativeLines(bytes)
        Dim parsedVersion As Version = Nothing
        ' The first line must be "!!Version!!" followed by a version that Version.TryParse
        ' accepts. For example, "!!Version!!3.1.0" passes, but "!!Version!!3" fails, because at
        ' least a major and a minor part are required.
        If lines.Count = 0 OrElse Not lines(0).StartsWith("!!Version!!", StringComparison.Ordinal) OrElse Not Version.TryParse(lines(0).Substring("!!Version!!".Length), parsedVersion) Then Throw New ModelContextProtocol.McpException("A referenced scheduler job must begin with its native Version record. Save it from VDM before adding it to a master job.")
        For Each line In lines
            If line.StartsWith(Prefix, StringComparison.Ordinal) Then Throw New ModelContextProtocol.McpException("A referenced .vdmj contains nested master-job records. Nested layouts are unsupported.")
        Next
        ' Name is kept relative to the job root so that RequireJobUnchanged can resolve it again.
        ' Path is the resolved location, and Revision is the digest of the bytes that were
        ' checked.
        Return New JobReference With {.Name = Net48.GetRelativePath(session.SchedulerJobRoot, path), .Path = path, .Revision = Digest(bytes)}
    End Function

    ''' <summary>
    ''' Collects problems as issues instead of throwing, so one reply lists every failing job. Issue
    ''' paths are 1-based, so the first job is reported as "jobs[1]". Exceptions other than MCP, IO
    ''' and access errors still propagate.
    ''' </summary>
    Private Async Function ValidateAsync(draft As MasterDocument, token As Threading.CancellationToken) As Task(Of MasterValidation)
        Dim result As New MasterValidation With {.Warnings = DuplicateWarnings(draft)}
        Dim addIssue As Action(Of String, String, String) = Sub(path, code, message) result.Issues.Add(New With {.Path = path, .Code = code, .Message = message})
        If draft.Jobs.Count = 0 Then addIssue("jobs", "missing_job", "Add at least one saved .vdmj scheduler job.")
        Try
            RequireSourceUnchanged(draft)
        Catch exception As ModelContextProtocol.McpException
            addIssue("source_revision", "source_changed", exception.Message)
        End Try
        For index = 0 To draft.Jobs.Count - 1
            token.ThrowIfCancellationRequested()
            Dim jobReference = draft.Jobs(index)
            Try
                RequireJobUnchanged(jobReference)
                Dim rebound = Await inspectJob(jobReference.Name, token).ConfigureAwait(False)
                ' The callback must give back the same resolved path, compared without case, and
                ' the same revision. The job is then hashed once more, so a change made while the
                ' callback ran is also caught.
                If Not String.Equals(rebound.Key, jobReference.Path, StringComparison.OrdinalIgnoreCase) OrElse rebound.Value <> jobReference.Revision Then Throw New ModelContextProtocol.McpException("The saved scheduler job changed during validation. Set the jobs again or reopen the master draft.")
                RequireJobUnchanged(jobReference)
            Catch exception As ModelContextProtocol.McpException
                addIssue("jobs[" & (index + 1) & "]", "job_not_ready", exception.Message)
            Catch exception As IO.IOException
                addIssue("jobs[" & (index + 1) & "]", "job_unavailable", "The saved scheduler job is unavailable or locked. Retry after the file is available.")
            Catch exception As UnauthorizedAccessException
                addIssue("jobs[" & (index + 1) & "]", "job_unavailable", "The saved scheduler job cannot be read with the current file permissions.")
            End Try
        Next
        ' Added on every call, so validation always returns at least this one warning.
        result.Warnings.Add("Child jobs are validated individually without execution. Interactions between their output destinations and runtime results have not been tested.")
        Return result
    End Function

    ''' <summary>
    ''' Writes to a temporary file first and then moves it into place without overwriting, so an
    ''' existing master is never replaced and a failed save leaves no partial file. An unedited
    ''' opened master is saved as its original bytes; any other draft is written as one prefix line
    ''' per job, joined and ended with CRLF.
    ''' </summary>
    Private Function SaveNew(draft As MasterDocument, name As String, verify As Action, token As Threading.CancellationToken) As Object
        Dim fileName = MasterName(name) & ".vdmmj",
            path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, fileName, ".vdmmj"),
            bytes = If(draft.OriginalBytes, New UTF8Encoding(False).GetBytes(String.Join(vbCrLf, draft.Jobs.Select(Function(job) Prefix & job.Path)) & vbCrLf))
        ' Checked before anything touches the disk, so an oversized master creates no file.
        If bytes.Length > MaximumBytes Then Throw New ModelContextProtocol.McpException("Native master job exceeds the 4 MiB file limit.")
        IO.Directory.CreateDirectory(session.SchedulerJobRoot)
        ' The temporary name starts with a dot and uses CreateNew, so it cannot collide with or
        ' reuse an existing file.
        Dim temporary = IO.Path.Combine(session.SchedulerJobRoot, "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            Using stream As New IO.FileStream(temporary, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                ' Flush(True) pushes the bytes to disk before the move, so the final file is
                ' complete once it appears.
                stream.Write(bytes, 0, bytes.Length) : stream.Flush(True)
            End Using
            ' These checks run after the write and right before the move, which shortens the
            ' window in which a source could change without being noticed.
            RequireAccess(True) : verify() : token.ThrowIfCancellationRequested() : RequireSourceUnchanged(draft)
            For Each jobReference In draft.Jobs
                RequireJobUnchanged(jobReference)
            Next
            ' The return value is discarded, so only what Resolve checks or throws matters at this
            ' point.
            VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, fileName, ".vdmmj")
            Try
                Net48.Move(temporary, path, False)
            Catch exception As IO.IOException When IO.File.Exists(path)
                Throw New ModelContextProtocol.McpException("A master job with that filename already exists. Choose a new master_job_name; existing files are never overwritten.")
            End Try
        Finally
            ' After a successful move the temporary file no longer exists. It is deleted only when
            ' the save failed before or during the move.
            If IO.File.Exists(temporary) Then IO.File.Delete(temporary)
        End Try
        ' When the original bytes were reused, the returned revision equals the source revision of
        ' the opened master.
        Return New With {.FileName = fileName, .RelativePath = path, .Revision = Digest(bytes), .JobCount = draft.Jobs.Count, .ExecutionStarted = False, .VdmNotified = False}
    End Function

    Private Sub RequireSourceUnchanged(draft As MasterDocument)
        ' A draft made by create has no source file, so there is nothing to recheck.
        If draft.SourcePath Is Nothing Then Return
        Dim relative = Net48.GetRelativePath(session.SchedulerJobRoot, draft.SourcePath),
            path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, relative, ".vdmmj")
        If Not IO.File.Exists(path) OrElse Digest(ReadBytes(path)) <> draft.SourceRevision Then Throw New ModelContextProtocol.McpException("The saved source master job changed or was removed. Reopen it before editing or saving this draft.")
    End Sub

    ''' <summary>
    ''' The stored relative name is resolved again, and the result must equal the stored path,
    ''' compared without case. A name that now resolves somewhere else counts as a changed job, just
    ''' like a changed digest.
    ''' </summary>
    Private Sub RequireJobUnchanged(job As JobReference)
        Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, job.Name, ".vdmj")
        If Not String.Equals(path, job.Path, StringComparison.OrdinalIgnoreCase) OrElse Not IO.File.Exists(path) OrElse Digest(ReadBytes(path)) <> job.Revision Then Throw New ModelContextProtocol.McpException("A referenced saved scheduler job changed or was removed. Set the jobs again or reopen the master draft before validating or saving.")
    End Sub

    Private Shared Function DuplicateWarnings(draft As MasterDocument) As List(Of String)
        Dim result As New List(Of String)
        ' Repeats are found by path, ignoring case, and produce one warning however many there
        ' are; the repeated entries themselves are kept.
        If draft.Jobs.GroupBy(Function(job) job.Path, StringComparer.OrdinalIgnoreCase).Any(Function(group) group.Count > 1) Then result.Add("The ordered list contains repeated jobs. Native execution will run every occurrence; duplicates are intentionally preserved.")
        Return result
    End Function

    Private Shared Function ReadBytes(path As String) As Byte()
        ' The size is checked before reading, to avoid loading a large file, and again after
        ' reading, because the file can grow in between.
        If Not IO.File.Exists(path) OrElse New IO.FileInfo(path).Length > 4 * 1024 * 1024 Then Throw New ModelContextProtocol.McpException("The native job was not found or exceeds the 4 MiB file limit.")
        Dim bytes = IO.File.ReadAllBytes(path)
        If bytes.Length > MaximumBytes Then Throw New ModelContextProtocol.McpException("The native job exceeds the 4 MiB file limit.")
        Return bytes
    End Function

    Private Shared Function NativeLines(bytes As Byte()) As List(Of String)
        Dim result As New List(Of String)
        Try
            ' The decoder throws on invalid UTF-8, which is turned into an MCP error below.
            ' Byte-order-mark detection is on, so a file with a BOM is decoded as that mark says.
            ' ReadLine splits on CR, LF or CRLF.
            Using reader As New IO.StreamReader(New IO.MemoryStream(bytes), New UTF8Encoding(False, True), True)
                While Not reader.EndOfStream
                    result.Add(reader.ReadLine())
                End While
            End Using
        Catch exception As DecoderFallbackException
            Throw New ModelContextProtocol.McpException("The native job contains an unsupported text encoding. Save it from VDM before opening it through MCP.")
        End Try
        Return result
    End Function

    Private Shared Function Digest(bytes As Byte()) As String
        Return Net48.ToHexString(Net48.HashData(bytes))
    End Function

    Private Shared Function WithExtension(name As String, extension As String) As String
        ' Appends the extension unless it is already present in any case. For example, "daily"
        ' becomes "daily.vdmj", while "Daily.VDMJ" is left as it is; Nothing is passed through.
        Return If(name Is Nothing OrElse name.EndsWith(extension, StringComparison.OrdinalIgnoreCase), name, name & extension)
    End Function

    ''' <summary>
    ''' Returns the master file name without its extension. The 120-character limit counts the
    ''' extension, if one was given. For example, "Q1 Reports.vdmmj" gives "Q1 Reports", and
    ''' ".vdmmj" on its own is reduced to nothing and refused by the nonempty check.
    ''' </summary>
    Private Shared Function MasterName(name As String) As String
        ' This runs first, so a Nothing or blank name is refused before Length or Trim is used.
        NativePathText(name)
        If name.Length > 120 OrElse name <> name.Trim() OrElse IO.Path.GetFileName(name) <> name OrElse name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse name.EndsWith(".", StringComparison.Ordinal) Then Throw New ModelContextProtocol.McpException("Supply a master-job filename of at most 120 characters, without directories or reserved characters.")
        Dim result = If(name.EndsWith(".vdmmj", StringComparison.OrdinalIgnoreCase), IO.Path.GetFileNameWithoutExtension(name), name)
        If String.IsNullOrWhiteSpace(result) Then Throw New ModelContextProtocol.McpException("Supply a nonempty master-job filename.")
        Return result
    End Function

    Private Shared Sub NativePathText(value As String)
        ' Paths are written as single lines after a "!!" prefix, so NUL, CR, LF or "!!" inside a
        ' path would break or confuse the record format.
        If String.IsNullOrWhiteSpace(value) OrElse value.Contains("!!", StringComparison.Ordinal) OrElse value.IndexOfAny({ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then Throw New ModelContextProtocol.McpException("Native job paths must be nonempty single-line text without !! delimiters.")
    End Sub

    ''' <summary>
    ''' Id is fixed for the life of a draft. Revision is regenerated on each set_jobs. SourcePath,
    ''' SourceRevision and OriginalBytes are set only for a master opened from disk.
    ''' </summary>
    Private NotInheritable Class MasterDocument
        Friend Property Id As String = Guid.NewGuid().ToString("N")
        Friend Property Revision As String = Guid.NewGuid().ToString("N")
        Friend Property Name As String
        Friend Property Jobs As New List(Of JobReference)
        Friend Property SourcePath As String
        Friend Property SourceRevision As String
        Friend Property OriginalBytes As Byte()

        ''' <summary>
        ''' The job list is copied into a new list, but the JobReference objects and the
        ''' OriginalBytes array are shared with the original.
        ''' </summary>
        Friend Function Clone() As MasterDocument
            Return New MasterDocument With {.Id = Id, .Revision = Revision, .Name = Name, .Jobs = New List(Of JobReference)(Jobs),
                                            .SourcePath = SourcePath, .SourceRevision = SourceRevision, .OriginalBytes = OriginalBytes}
        End Function
    End Class

    Private NotInheritable Class JobReference
        Friend Property Name As String
        Friend Property Path As String
        Friend Property Revision As String
    End Class

    Private NotInheritable Class MasterValidation
        Friend Property Issues As New List(Of Object)
        Friend Property Warnings As New List(Of String)
    End Class

    Private NotInheritable Class MasterRun
        ''' <summary>
        ''' CreatedUtc is set when the run is registered and starts the 10-minute window. Attempted
        ''' and Receipt together give the run status reported by DescribeRun.
        ''' </summary>
        Friend Plan As VdmMcpMasterJobRunPlan, Document As MasterDocument, CreatedUtc As Date = Date.UtcNow, Attempted As Boolean, Receipt As Object, HandoffUnknown As Boolean
    End Class

End Class
