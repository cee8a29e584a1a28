' Manages master jobs for one MCP session: drafts that hold ordered lists of saved .vdmj scheduler
' jobs, saving them as new .vdmmj files, and preparing, starting and observing desktop runs of a
' saved master or a single job. RunAsync is the entry point: it serializes calls on a semaphore,
' checks Browse or Manage access and dispatches by operation name. Drafts, runs and the active
' flag live under a SyncLock on the drafts dictionary, and Clear turns the session off for good.
' Every file involved is pinned by a hash digest of its bytes and checked again before validation,
' saving, preparation and handoff, so any change forces a reopen or a fresh run. A run moves from
' prepare (CaptureRun, ValidateAsync, record) to run (recheck, runDesktop handoff, receipt), and
' is then observed through the ReadRun and ReadOutput delegates.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpMasterJobService

    ''' <summary>
    ''' Every line of a native .vdmmj is this marker followed by an absolute .vdmj path; ReadMaster
    ''' requires it on each line, SaveNew writes it, and ReadJob rejects any .vdmj that contains it,
    ''' which blocks nesting.
    ''' </summary>
    Private Const Prefix As String = "!!MasterJobs!!"
    ''' <summary>
    ''' Caps the job references per master in ReadJobs and ReadMaster, and also bounds the limit
    ''' paging value for run observations.
    ''' </summary>
    Private Const MaximumJobs As Integer = 100

    ''' <summary>
    ''' An unstarted preparation can be run only inside this window after CreatedUtc;
    ''' PrepareRunAsync also purges unattempted, receipt-less runs older than this.
    ''' </summary>
    Private Shared ReadOnly RunPreparationLifetime As TimeSpan = TimeSpan.FromMinutes(10)
    ''' <summary>
    ''' 4194304 bytes is 4 MiB, the size cap for .vdmj and .vdmmj files read or written here;
    ''' CheckRunFiles allows 16 MiB for .vdm views.
    ''' </summary>
    Private Const MaximumBytes As Integer = 4194304

    Private ReadOnly session As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Called with a job name during validation; the returned pair's Key is compared with the job's
    ''' resolved path and its Value with the stored revision digest.
    ''' </summary>
    Private ReadOnly inspectJob As Func(Of String, CancellationToken, Task(Of KeyValuePair(Of String, String)))
    ''' <summary>
    ''' Serializes whole RunAsync calls, awaits included, so only one master-job operation runs at a
    ''' time; the SyncLock on drafts still guards the dictionaries and the active flag against
    ''' Clear.
    ''' </summary>
    Private ReadOnly gate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Keyed by draft Id with ordinal comparison and capped at 20 by AddDraft; this object is also
    ''' the lock for runs and active.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, MasterDocument)(StringComparer.Ordinal)
    ''' <summary>
    ''' Keyed by the plan's RunId; holds prepared, attempted and receipted runs, all counted against
    ''' the limit of 20.
    ''' </summary>
    Private ReadOnly runs As New Dictionary(Of String, MasterRun)(StringComparer.Ordinal)
    ''' <summary>
    ''' Optional handoff bridge: it gets the plan, the pre-handoff check action to call again and
    ''' the token, and its result becomes the run's Receipt; without it, run refuses to start
    ''' anything.
    ''' </summary>
    Private ReadOnly runDesktop As Func(Of VdmMcpMasterJobRunPlan, Action, CancellationToken, Task(Of Object))
    ''' <summary>
    ''' ReadRun takes run id, offset and limit and its result is merged into run observations;
    ''' ReadOutput serves read_output; VerifyResultProfiles, when set, gets the plan's connection
    ''' ids before either reader is called.
    ''' </summary>
    Friend Property ReadRun As Func(Of String, Integer, Integer, CancellationToken, Task(Of Object))
    Friend Property ReadOutput As Func(Of String, String, Integer, Integer, CancellationToken, Task(Of Object))
    Friend Property VerifyResultProfiles As Action(Of IEnumerable(Of String))

    ''' <summary>
    ''' Set to False by Clear and never set back here, so every later draft, run or access check on
    ''' this instance throws.
    ''' </summary>
    Private active As Boolean = True

    ''' <summary>
    ''' configuration and inspectSavedJob are required; desktopRunner may be Nothing, which only
    ''' disables starting runs.
    ''' </summary>
    Friend Sub New(configuration As VdmMcpRuntimeConfiguration, inspectSavedJob As Func(Of String, CancellationToken, Task(Of KeyValuePair(Of String, String))), Optional desktopRunner As Func(Of VdmMcpMasterJobRunPlan, Action, CancellationToken, Task(Of Object)) = Nothing)
        If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
        If inspectSavedJob Is Nothing Then Throw New ArgumentNullException(NameOf(inspectSavedJob))
        session = configuration
        inspectJob = inspectSavedJob
        runDesktop = desktopRunner
    End Sub

    ''' <summary>
    ''' Marks the session inactive and empties drafts and runs under one lock, so an operation
    ''' already past its checks fails when it next takes the lock to store its result.
    ''' </summary>
    Friend Sub Clear()
        SyncLock drafts
            active = False
            drafts.Clear()
            runs.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks the session is still active, then compares the configured access level with Manage
    ''' for writes or Browse otherwise; since the test is less-than, a higher level such as Manage
    ''' also satisfies Browse.
    ''' </summary>
    Private Sub RequireAccess(manage As Boolean)
        SyncLock drafts
            If Not active Then Throw New McpException("The MCP master-job session changed. Reopen/create a draft in the current session.")
        End SyncLock
        If session.SchedulerAccess < If(manage, VdmMcpSchedulerAccess.Manage, VdmMcpSchedulerAccess.Browse) Then Throw New McpException("Scheduler access is disabled or insufficient. Only the VDM user can enable Scheduler Browse/Manage in MCP settings.")
    End Sub

    ''' <summary>
    ''' In-memory draft. Id stays fixed across edits, while Revision gets a new GUID on each edit
    ''' and is the token clients echo as expected_revision. The source fields are set only when
    ''' loaded from a saved file, with SourceRevision the digest of those bytes.
    ''' </summary>
    Private NotInheritable Class MasterDocument
        Friend Property Id As String = Guid.NewGuid.ToString("N")
        Friend Property Revision As String = Guid.NewGuid.ToString("N")
        Friend Property Name As String
        Friend Property Jobs As New List(Of JobReference)
        Friend Property SourcePath As String
        Friend Property SourceRevision As String
        Friend Property OriginalBytes As Byte()

        ''' <summary>
        ''' Copies the job list so the clone's list can be replaced without touching the stored
        ''' draft; the JobReference objects and the OriginalBytes array are shared.
        ''' </summary>
        Friend Function Clone() As MasterDocument
            Return New MasterDocument With {.Id = Id, .Revision = Revision, .Name = Name, .Jobs = New List(Of JobReference)(Jobs), .SourcePath = SourcePath, .SourceRevision = SourceRevision, .OriginalBytes = OriginalBytes}
        End Function
    End Class

    ''' <summary>
    ''' Name is the path relative to the scheduler job root, Path the resolved absolute path,
    ''' Revision the digest of the file bytes when read.
    ''' </summary>
    Private NotInheritable Class JobReference
        Friend Property Name As String
        Friend Property Path As String
        Friend Property Revision As String
    End Class

    ''' <summary>
    ''' Issues block saving and running; Warnings are only reported.
    ''' </summary>
    Private NotInheritable Class MasterValidation
        Friend Property Issues As New List(Of Object)
        Friend Property Warnings As New List(Of String)
    End Class

    ''' <summary>
    ''' Status comes from two fields: neither set means prepared, Attempted without Receipt means
    ''' outcome_unknown, and a Receipt means handoff_recorded unless HandoffUnknown is set.
    ''' </summary>
    Private NotInheritable Class MasterRun
        Friend Plan As VdmMcpMasterJobRunPlan
        Friend Document As MasterDocument
        Friend CreatedUtc As Date = Date.UtcNow
        ''' <summary>
        ''' Set just before handoff and reset when handoff throws an McpException or cancellation;
        ''' otherwise it stays True so the run cannot be started again.
        ''' </summary>
        Friend Attempted As Boolean
        ''' <summary>
        ''' Holds runDesktop's result, or a synthesized outcome_unknown object when the handoff
        ''' threw any other exception.
        ''' </summary>
        Friend Receipt As Object
        Friend HandoffUnknown As Boolean
    End Class

    ''' <summary>
    ''' Read-only operations need Browse, all others Manage. Operations without a draft return from
    ''' the first Select; the rest load the draft by MasterJobId and, except get, require
    ''' ExpectedRevision to equal its current Revision.
    ''' </summary>
    Friend Async Function RunAsync(operation As String, request As VdmMcpMasterJobRequest, verify As Action, token As CancellationToken) As Task(Of Object)
        ' The wait sits before Try, so Release runs only after a successful wait; a cancelled wait
        ' throws without releasing.
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            If request Is Nothing Then Throw New McpException("Supply a master-job request.")
            ' Any name not in this read list, unknown names included, counts as a write and must
            ' pass the Manage check before reaching Case Else.
            Dim write = Not {"instructions", "discover", "open", "get", "validate", "get_run", "read_output"}.Contains(operation)
            RequireAccess(write)
            ' Caller-supplied check run after the session check; it, access and cancellation are
            ' checked again after slow steps, right before state changes.
            verify()
            token.ThrowIfCancellationRequested()
            Select Case operation
                Case "instructions" : Return Instructions()
                Case "discover" : Return VdmMcpSchedulerFiles.List(session.SchedulerJobRoot, ".vdmmj", request.Offset, request.Limit)
                Case "create"
                    ' A new draft has no SourcePath, so it can be validated and saved but not run
                    ' until saved and reopened; Nothing JobNames leaves the list empty.
                    Dim document = New MasterDocument With {.Name = MasterName(request.MasterJobName)}
                    If request.JobNames IsNot Nothing Then document.Jobs = ReadJobs(request.JobNames, token)
                    Return AddDraft(document)
                ' Registers the parsed file as a new draft with its own Id, so opening the same
                ' file twice gives two independent drafts.
                Case "open" : Return AddDraft(ReadMaster(request.MasterJobName, token))
                Case "prepare_job_run"
                    Dim references = ReadJobs(New List(Of String) From {request.JobName}, token)
                    Dim savedJob = references.Single
                    ' A single saved .vdmj is wrapped as a one-job document whose source is the
                    ' job itself, so CaptureRun marks it scheduler_job and pins the same path and
                    ' digest as both source and child.
                    Dim job = New MasterDocument With {.Name = savedJob.Name, .SourcePath = savedJob.Path, .SourceRevision = savedJob.Revision,
                                                       .OriginalBytes = ReadBytes(savedJob.Path), .Jobs = references}
                    Return Await PrepareRunAsync(job, verify, token).ConfigureAwait(False)
                Case "read_output"
                    Dim current = FindRun(request.RunId)
                    ' Output is readable only after a handoff produced a Receipt, including a
                    ' synthesized outcome_unknown one, and only when a reader is attached.
                    If current.Receipt Is Nothing OrElse ReadOutput Is Nothing Then Throw New McpException("No observed native output is available for this run. Start the reviewed run and inspect its status first.")
                    ' Byte window bounds: max_bytes from 1 to 262144 (256 KiB), so offset 0 with
                    ' max_bytes 300000 is rejected.
                    If request.OffsetBytes < 0 OrElse request.MaxBytes < 1 OrElse request.MaxBytes > 262144 Then Throw New McpException("Use offset_bytes >= 0 and max_bytes from 1 through 262144.")
                    VerifyResultProfiles?.Invoke(current.Plan.ConnectionIds)
                    Return Await ReadOutput.Invoke(request.RunId, request.OutputId, request.OffsetBytes, request.MaxBytes, token).ConfigureAwait(False)
                Case "run", "get_run"
                    ' Paging for observed executions uses the same 1 to 100 bound and is checked
                    ' before the run is looked up.
                    If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > MaximumJobs Then Throw New McpException("Use offset >= 0 and limit from 1 through 100 for observed executions.")
                    Return Await RunPreparedAsync(operation, request.RunId, verify, token, request.Offset, request.Limit).ConfigureAwait(False)
            End Select
            Dim draft = GetDraft(request.MasterJobId)
            If operation = "get" Then Return Describe(draft)
            ' Each edit issues a new Revision, so a client holding an older expected_revision must
            ' read again before changing, validating, saving or preparing; under Option Compare
            ' Text this comparison ignores case.
            If request.ExpectedRevision <> draft.Revision Then Throw New McpException("The master-job revision changed. Read get_master_job and reassess before updating, validating or saving.")
            Select Case operation
                Case "prepare_run"
                    ' Only drafts opened from a saved file carry OriginalBytes, and set_jobs
                    ' clears them, so an edited draft must be saved and reopened before it can
                    ' run.
                    If draft.SourcePath Is Nothing OrElse draft.OriginalBytes Is Nothing Then Throw New McpException("Save the master job, then open that saved .vdmmj before preparing desktop execution. Unsaved master drafts cannot run.")
                    Return Await PrepareRunAsync(draft, verify, token).ConfigureAwait(False)
                Case "set_jobs"
                    ' Fails if the draft's source master changed on disk since it was opened;
                    ' drafts never saved have no source and pass.
                    RequireSourceUnchanged(draft)
                    Dim jobs = ReadJobs(request.JobNames, token)
                    ' Edits a clone so a failure in the checks below leaves the stored draft and
                    ' its Revision untouched.
                    Dim updated = draft.Clone()
                    updated.Jobs = jobs
                    ' Without the original bytes SaveNew writes a fresh job list instead of
                    ' copying the opened file, and prepare_run refuses until the draft is saved
                    ' and reopened.
                    updated.OriginalBytes = Nothing
                    updated.Revision = Guid.NewGuid.ToString("N")
                    ' Access, caller check and cancellation are repeated after the file reads,
                    ' just before the stored draft is replaced.
                    RequireAccess(True)
                    verify()
                    token.ThrowIfCancellationRequested()
                    SyncLock drafts
                        ' If Clear ran meanwhile, the update is refused rather than re-added to an
                        ' emptied session.
                        If Not active Then Throw New McpException("The MCP master-job session changed.")
                        drafts(updated.Id) = updated
                    End SyncLock
                    Return Describe(updated)
                Case "validate", "save"
                    Dim result = Await ValidateAsync(draft, token).ConfigureAwait(False)
                    ' Browse was already checked for both; saving additionally requires Manage,
                    ' checked after validation.
                    RequireAccess(operation = "save")
                    verify()
                    token.ThrowIfCancellationRequested()
                    ' Validate always returns the report; save returns it instead of writing when
                    ' any issue exists.
                    If operation = "validate" OrElse result.Issues.Count > 0 Then Return DescribeValidation(draft, result)
                    ' Saving creates a new file and leaves the draft's Id, Revision and source
                    ' fields unchanged.
                    Dim createdJob = SaveNew(draft, request.MasterJobName, verify, token)
                    Return New With {.master_job_id = draft.Id, .expected_revision = draft.Revision, .saved = createdJob, .warnings = result.Warnings, .sql_executed = False, .email_sent = False,
                        .executed = False, .scheduled = False, .displayed_in_vdm = False, .uses_vdm_model_api = False}

                Case Else : Throw New McpException("Unknown master-job operation.")
            End Select
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' CaptureRun runs first and throws on hard failures such as changed files, no enabled
    ''' executions or a disabled profile; validation issues come back as a report instead of a run,
    ''' and only a fully checked plan is recorded.
    ''' </summary>
    Private Async Function PrepareRunAsync(document As MasterDocument, verify As Action, token As CancellationToken) As Task(Of Object)
        Dim newRun = CaptureRun(document, token)
        Dim validation = Await ValidateAsync(document, token).ConfigureAwait(False)
        If validation.Issues.Count > 0 Then Return DescribeValidation(document, validation)
        CheckRunFiles(newRun)
        RequireAccess(True)
        verify()
        token.ThrowIfCancellationRequested()
        Dim record = New MasterRun With {.Plan = newRun, .Document = document}
        SyncLock drafts
            If Not active Then Throw New McpException("The MCP job execution session changed.")
            Dim currentTime = Date.UtcNow
            ' Expired means never attempted, no receipt, and CreatedUtc plus ten minutes not after
            ' now: a run prepared at time T is purged from T plus ten minutes on, while attempted
            ' or receipted runs stay.
            Dim expired = (From pair In runs Where Not pair.Value.Attempted AndAlso pair.Value.Receipt Is Nothing AndAlso Not pair.Value.CreatedUtc.Add(RunPreparationLifetime) > currentTime).Select(Function(pair) pair.Key).ToArray()
            For Each key In expired : runs.Remove(key) : Next
            ' Retained attempted runs count toward the 20 too and only Clear removes them; only
            ' unstarted preparations expire.
            If runs.Count >= 20 Then Throw New McpException("This session already has 20 active preparations or retained run receipts. Unstarted preparations expire after ten minutes. Inspect attempted runs before making new preparations.")
            ' Dictionary.Add throws if this RunId is already present.
            runs.Add(newRun.RunId, record)
        End SyncLock
        Return DescribeRun(record)
    End Function

    ''' <summary>
    ''' Starts from DescribeRun's JSON; with a receipt and a reader, the native observation is
    ''' attached as result, the handoff status is kept as handoff_status, and status takes the
    ''' native status when present.
    ''' </summary>
    Private Async Function ObservedRunAsync(current As MasterRun, token As CancellationToken, offset As Integer, limit As Integer) As Task(Of Object)
        Dim observed = JsonSerializer.SerializeToNode(DescribeRun(current)).AsObject()
        If current.Receipt IsNot Nothing AndAlso ReadRun IsNot Nothing Then
            VerifyResultProfiles?.Invoke(current.Plan.ConnectionIds)
            Dim result As JsonNode
            Try
                result = JsonSerializer.SerializeToNode(Await ReadRun.Invoke(current.Plan.RunId, offset, limit, token).ConfigureAwait(False))
            Catch failure As OperationCanceledException
                Throw
            Catch
                result = JsonSerializer.SerializeToNode(New With {.status = "outcome_unknown", .execution_completion_verified = False, .note = "The native observation is unavailable. Preserve this run_id and inspect its existing receipt/logs; do not relaunch automatically."})
            End Try
            ' DeepClone is needed because a JsonNode can have only one parent; attaching the same
            ' node twice would throw.
            observed("handoff_status") = observed("status")?.DeepClone()
            observed("result") = result
            If result?("status") IsNot Nothing Then observed("status") = result("status").DeepClone()
        End If
        Return observed
    End Function

    ''' <summary>
    ''' get_run and any run that has a receipt or a prior attempt only observe, so each prepared
    ''' RunId is started at most once unless its handoff was refused.
    ''' </summary>
    Private Async Function RunPreparedAsync(operation As String, id As String, verify As Action, token As CancellationToken, offset As Integer, limit As Integer) As Task(Of Object)
        Dim current As MasterRun = Nothing
        SyncLock drafts
            If id Is Nothing OrElse Not runs.TryGetValue(id, current) Then Throw New McpException("Prepared run is unavailable in this MCP session. Do not recreate or retry a previously uncertain run; inspect VDM/logs first.")
        End SyncLock
        If operation = "get_run" OrElse current.Receipt IsNot Nothing Then Return Await ObservedRunAsync(current, token, offset, limit).ConfigureAwait(False)
        ' An attempted run without a receipt is uncertain, so it is reported rather than started
        ' again.
        If current.Attempted Then Return Await ObservedRunAsync(current, token, offset, limit).ConfigureAwait(False)
        ' Uses >= like the purge rule: at exactly CreatedUtc plus ten minutes the run counts as
        ' expired.
        If Date.UtcNow >= current.CreatedUtc.Add(RunPreparationLifetime) Then Throw New McpException("The prepared run expired. Prepare and review a fresh run before starting it.")
        If runDesktop Is Nothing Then Throw New McpException("No desktop execution bridge is attached. No run was started.")
        ' Files and validation are checked again at start time; issues return a report and leave
        ' the run unattempted.
        CheckRunFiles(current.Plan)
        Dim validation = Await ValidateAsync(current.Document, token).ConfigureAwait(False)
        If validation.Issues.Count > 0 Then Return DescribeValidation(current.Document, validation)
        ' These checks run once here and are also passed to runDesktop so it can repeat them at
        ' the moment of handoff.
        Dim beforeHandoff As Action = Sub()
                                          RequireAccess(True)
                                          verify()
                                          token.ThrowIfCancellationRequested()
                                          If Date.UtcNow >= current.CreatedUtc.Add(RunPreparationLifetime) Then
                                              Throw New McpException("The prepared run expired before desktop handoff. Prepare and review a fresh run.")
                                          End If
                                          CheckRunFiles(current.Plan)
                                      End Sub
        beforeHandoff()
        ' Marked before the handoff so that, if the bridge fails in an unknown way, the run stays
        ' attempted and cannot be started again.
        current.Attempted = True
        Try
            current.Receipt = Await runDesktop(current.Plan, beforeHandoff, token).ConfigureAwait(False)
        Catch failure As McpException
            ' McpException and cancellation are treated as the handoff not having started, so the
            ' run returns to prepared and may be run again.
            current.Attempted = False : Throw
        Catch failure As OperationCanceledException
            current.Attempted = False : Throw
        Catch
            ' Any other failure leaves the outcome unknown: Attempted stays True and a receipt
            ' with retry_safe False is stored, which also blocks further starts.
            current.HandoffUnknown = True
            current.Receipt = New With {.status = "outcome_unknown", .run_id = id, .retry_safe = False, .message = "Desktop handoff could not be confirmed. Inspect VDM and its logs; this run cannot be automatically resubmitted."}
        End Try
        Return Await ObservedRunAsync(current, token, offset, limit).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Collects problems as issues rather than throwing, except for cancellation and unhandled
    ''' exception types. Each job is checked against disk before and after inspectJob, so a file
    ''' changing during inspection is caught. Issue paths are 1-based: the third job reports
    ''' jobs[3].
    ''' </summary>
    Private Async Function ValidateAsync(draft As MasterDocument, token As CancellationToken) As Task(Of MasterValidation)
        Dim result = New MasterValidation With {.Warnings = DuplicateWarnings(draft)}
        Dim addIssue As Action(Of String, String, String) = Sub(path, code, message) result.Issues.Add(New With {.path = path, .code = code, .message = message})
        ' An empty list is an issue, so an emptied draft can be neither saved nor run.
        If draft.Jobs.Count = 0 Then addIssue("jobs", "missing_job", "Add at least one saved .vdmj scheduler job.")
        Try
            RequireSourceUnchanged(draft)
        Catch ex As McpException
            addIssue("source_revision", "source_changed", ex.Message)
        End Try
        For index = 0 To draft.Jobs.Count - 1
            token.ThrowIfCancellationRequested()
            Dim job = draft.Jobs(index)
            Try
                RequireJobUnchanged(job)
                Dim inspected = Await inspectJob(job.Name, token).ConfigureAwait(False)
                ' The path is compared ignoring case; the revision comparison also ignores case
                ' under Option Compare Text.
                If Not String.Equals(inspected.Key, job.Path, StringComparison.OrdinalIgnoreCase) OrElse inspected.Value <> job.Revision Then Throw New McpException("The saved scheduler job changed during validation. Set the jobs again or reopen the master draft.")
                RequireJobUnchanged(job)
            Catch ex As McpException
                addIssue("jobs[" & (index + 1).ToString(CultureInfo.InvariantCulture) & "]", "job_not_ready", ex.Message)
            Catch ex As IOException
                addIssue("jobs[" & (index + 1).ToString(CultureInfo.InvariantCulture) & "]", "job_unavailable", "The saved scheduler job is unavailable or locked. Retry after the file is available.")
            Catch ex As UnauthorizedAccessException
                addIssue("jobs[" & (index + 1).ToString(CultureInfo.InvariantCulture) & "]", "job_unavailable", "The saved scheduler job cannot be read with the current file permissions.")
            End Try
        Next
        ' Always appended, so a validation result never has empty Warnings.
        result.Warnings.Add("Child jobs are validated individually without execution. Interactions between their output destinations and runtime results have not been tested.")
        Return result
    End Function

    ''' <summary>
    ''' Builds the run plan: pins every file involved (source, child jobs, views) by digest in
    ''' plan.Files, counts enabled executions and derives effect flags from saved settings. Callers
    ''' only pass documents with SourcePath set.
    ''' </summary>
    Private Function CaptureRun(draft As MasterDocument, token As CancellationToken) As VdmMcpMasterJobRunPlan
        RequireSourceUnchanged(draft)
        ' scheduler_job when the source itself is a .vdmj, as with prepare_job_run; master_job
        ' otherwise.
        Dim plan = New VdmMcpMasterJobRunPlan With {.MasterPath = draft.SourcePath, .MasterRevision = draft.SourceRevision, .SourceKind = If(draft.SourcePath.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase), "scheduler_job", "master_job")}
        plan.Files.Add(draft.SourcePath, draft.SourceRevision)
        Dim connectionIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim sendsEmail = False, usesModelApi = False, runsPostProcess = False, writesExports = False, prints = False
        For Each job In draft.Jobs
            token.ThrowIfCancellationRequested()
            RequireJobUnchanged(job)
            plan.Jobs.Add(New KeyValuePair(Of String, String)(job.Path, job.Revision))
            ' Indexer assignment tolerates repeated jobs and the single-job case where the child
            ' path equals the source path; both write the same digest.
            plan.Files(job.Path) = job.Revision
            Dim document = VdmMcpSchedulerDocument.Read(job.Path)
            ' The parsed document's revision must equal the digest captured when the job was
            ' added, so edits since then abort preparation.
            If document.SourceRevision <> job.Revision Then Throw New McpException("A child job changed while preparing execution. Reopen the master.")
            sendsEmail = sendsEmail OrElse VdmMcpSchedulerDocument.Value(document.Records, "SendMasterEmail") = "True"
            usesModelApi = usesModelApi OrElse VdmMcpSchedulerDocument.Value(document.Records, "JobAIAnalysis") = "True"
            For Each view In document.Views
                ' Views and executions count unless Enabled is exactly False (case-insensitive
                ' under Option Compare Text); any other value counts as enabled.
                If VdmMcpSchedulerDocument.Value(view.Records, "Enabled") <> "False" Then
                    For Each execution In view.Executions
                        Dim records = execution.Records
                        If VdmMcpSchedulerDocument.Value(records, "Enabled") <> "False" Then
                            Dim profileName = VdmMcpSchedulerDocument.Value(records, "ConnectionProfileName")
                            Dim viewName = VdmMcpSchedulerDocument.Value(view.Records, "View")
                            ' Rooted view paths are made relative to the view root before the
                            ' source is read.
                            Dim relativeView = If(Path.IsPathRooted(viewName), Net48.GetRelativePath(session.SchedulerViewRoot, viewName), viewName)
                            Dim source = VdmMcpSchedulerSource.Read(session.SchedulerViewRoot, relativeView, profileName,
                                                                    Sub(id)
                                                                        If Not session.ConnectionFactories.ContainsKey(id) Then Throw New McpException("A source profile is not enabled for this MCP session.")
                                                                        connectionIds.Add(id)
                                                                    End Sub)
                            ' A view shared by several executions must keep one digest; a
                            ' different digest for an already pinned path means it changed during
                            ' preparation.
                            If plan.Files.ContainsKey(source.Document.SavedPath) AndAlso plan.Files(source.Document.SavedPath) <> source.Document.Revision Then Throw New McpException("A saved view changed while preparing execution.")
                            plan.Files(source.Document.SavedPath) = source.Document.Revision
                            With plan
                                ' Each enabled execution in each enabled view counts once, so two
                                ' jobs with three enabled executions each give 6.
                                .ExecutionCount += 1
                                ' Flags are OR-ed across all executions, so one True setting
                                ' anywhere marks the whole plan; under Option Compare Text a value
                                ' of true in any case matches.
                                sendsEmail = sendsEmail OrElse {"EmailOnSuccess", "EmailOnFailure", "EmailAttachments", "EmbedFR"}.Any(Function(key) VdmMcpSchedulerDocument.Value(records, key) = "True")
                                usesModelApi = usesModelApi OrElse VdmMcpSchedulerDocument.Value(records, "AIAnalysis") = "True"
                                runsPostProcess = runsPostProcess OrElse {"EnableCommandPostProcess", "EnablePowerShellPostProcess"}.Any(Function(key) VdmMcpSchedulerDocument.Value(records, key) = "True")
                                prints = prints OrElse VdmMcpSchedulerDocument.Value(records, "FinishedReport_EnablePrint") = "True"
                                ' Export outputs are detected through keys such as Details_Enabled
                                ' or CombinedExport_Enabled.
                                writesExports = writesExports OrElse {"Details", "Summary", "Pivot", "Chart", "FinishedReport", "CombinedExport"}.Any(Function(output) VdmMcpSchedulerDocument.Value(records, output & "_Enabled") = "True")
                            End With
                        End If
                    Next
                End If
            Next
        Next
        If plan.ExecutionCount = 0 Then Throw New McpException("The saved master has no enabled executions.")
        ' Sorted for a stable order; the set already dropped duplicates ignoring case.
        plan.ConnectionIds = connectionIds.OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase).ToArray()
        plan.Effects = New With {.database_queries = True, .may_write_exports = writesExports, .may_send_email = sendsEmail, .may_use_vdm_model_api = usesModelApi, .may_run_post_process = runsPostProcess, .may_print = prints,
            .note = "Execution uses saved native settings, including delivery destinations and scripts. Inspect the child scheduler jobs for full configuration; these flags do not prove any effect has occurred."}
        Return plan
    End Function

    ''' <summary>
    ''' Re-reads every pinned file and compares its digest with the plan. Paths ending in .vdm
    ''' resolve against the view root with a 16 MiB cap (16777216 bytes), all others against the job
    ''' root with 4 MiB; a missing, oversized or changed file aborts.
    ''' </summary>
    Private Sub CheckRunFiles(plan As VdmMcpMasterJobRunPlan)
        For Each entry In plan.Files
            Dim root = If(entry.Key.EndsWith(".vdm", StringComparison.OrdinalIgnoreCase), session.SchedulerViewRoot, session.SchedulerJobRoot)
            ' Resolving again from the relative path re-applies the root and extension rules to
            ' each stored absolute path.
            Dim path = VdmMcpSchedulerFiles.Resolve(root, Net48.GetRelativePath(root, entry.Key), IO.Path.GetExtension(entry.Key))
            Dim maximum = If(path.EndsWith(".vdm", StringComparison.OrdinalIgnoreCase), 16777216, MaximumBytes)
            If Not File.Exists(path) OrElse New FileInfo(path).Length > maximum OrElse Digest(File.ReadAllBytes(path)) <> entry.Value Then Throw New McpException("A prepared master, child job or source view changed. Prepare and review a new run before execution.")
        Next
    End Sub

    ''' <summary>
    ''' Shared response for prepare, run and get_run; master_job_name and source_name both come from
    ''' MasterPath, and expires_at_utc is CreatedUtc plus ten minutes.
    ''' </summary>
    Private Shared Function DescribeRun(current As MasterRun) As Object
        Return New With {.run_id = current.Plan.RunId, .master_job_name = Path.GetFileName(current.Plan.MasterPath), .source_kind = current.Plan.SourceKind, .source_name = Path.GetFileName(current.Plan.MasterPath),
            .source_revision = current.Plan.MasterRevision,
            .status = If(current.Receipt Is Nothing OrElse current.HandoffUnknown, If(current.Attempted, "outcome_unknown", "prepared"), "handoff_recorded"), .prepared_at_utc = current.CreatedUtc, .expires_at_utc = current.CreatedUtc.Add(RunPreparationLifetime), .job_count = current.Plan.Jobs.Count,
            .execution_count = current.Plan.ExecutionCount, .connection_ids = current.Plan.ConnectionIds, .effects = current.Plan.Effects, .receipt = current.Receipt,
            .note = "run_scheduler_job and run_master_job_in_vdm explicitly start native execution. Reuse run_id to inspect a handoff safely; creating a fresh run_id authorizes another run. Native completion is verified only by result.execution_completion_verified. Captured exports use get_scheduler_job_output; email delivery remains unverified."}
    End Function

    ''' <summary>
    ''' Same lookup as RunPreparedAsync, used by read_output; a Nothing id is rejected before
    ''' TryGetValue, which throws on a null key.
    ''' </summary>
    Private Function FindRun(id As String) As MasterRun
        SyncLock drafts
            Dim current As MasterRun : If id Is Nothing OrElse Not runs.TryGetValue(id, current) Then Throw New McpException("Prepared run is unavailable in this MCP session. Inspect existing native work rather than creating a new run to retry uncertainty.")
            Return current
        End SyncLock
    End Function

    ''' <summary>
    ''' Does nothing for never-saved drafts; otherwise re-resolves the source with the extension it
    ''' was opened with (.vdmj for single-job runs, else .vdmmj) and compares the current file
    ''' digest with SourceRevision.
    ''' </summary>
    Private Sub RequireSourceUnchanged(draft As MasterDocument)
        If draft.SourcePath Is Nothing Then Return
        Dim relative = Net48.GetRelativePath(session.SchedulerJobRoot, draft.SourcePath)
        Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, relative, If(draft.SourcePath.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase), ".vdmj", ".vdmmj"))
        If Not File.Exists(path) OrElse Digest(ReadBytes(path)) <> draft.SourceRevision Then Throw New McpException("The saved source master job changed or was removed. Reopen it before editing or saving this draft.")
    End Sub

    ''' <summary>
    ''' Static guidance and limits returned to clients; it performs no checks itself.
    ''' </summary>
    Private Shared Function Instructions() As Object
        Return New With {.native_format = ".vdmmj", .job_format = ".vdmj", .maximum_jobs = MaximumJobs, .maximum_drafts = 20,
            .discovery_limit = New With {.minimum = 1, .maximum = MaximumJobs, .default_value = 50},
            .workflow = {"Discover saved scheduler jobs with the scheduler tools and inspect/validate their exports, executions and email settings first.",
                         "Create a master-job draft or open an existing native .vdmmj in the captured scheduler directory.",
                         "Use set_master_job_jobs with the COMPLETE ordered job_names list of relative .vdmj filenames, including subdirectories when needed. This replaces the list atomically; an empty list clears a draft but cannot be saved.",
                         "Repeated entries are preserved and will run the same saved job repeatedly in the native runner. They are never deduplicated.",
                         "Use the latest expected_revision for changes, validation and saving. Changed source master/job files require reopening or explicitly setting the jobs again.",
                         "Validate, then save under a NEW master_job_name. Existing files are never overwritten. The native master stores absolute references; moving the scheduler directory later requires updating those references.",
                         "Authoring never executes or schedules. To RUN in the VDM desktop, open the SAVED master, prepare_master_job_run, review its effects, then explicitly run_master_job_in_vdm with that run_id. Unsaved/busy/designer guards can refuse execution. Saved native emails/exports/scripts/printing/model settings apply. Handoff is not completion; reuse run_id and inspect get_master_job_run/VDM logs after uncertainty. No calendar appointment is created by desktop execution.",
                         "Nested master jobs, cycles and unknown/blank native records are unsupported and rejected; they are never flattened or discarded."},
             .grants = New With {.browse = {"instructions", "discover", "open", "get", "validate", "get_run"}, .manage = {"create", "set_jobs", "save", "prepare_run", "run"}},
             .sql_executed = False, .email_sent = False, .executed = False, .scheduled = False, .displayed_in_vdm = False, .uses_vdm_model_api = False}
    End Function

    ''' <summary>
    ''' The 20-draft cap is reached for good once hit, since only Clear removes drafts.
    ''' </summary>
    Private Function AddDraft(draft As MasterDocument) As Object
        SyncLock drafts
            If Not active Then Throw New McpException("The MCP master-job session changed.")
            If drafts.Count >= 20 Then Throw New McpException("The MCP session already has 20 master-job drafts. Restart sharing to clear them.")
            drafts.Add(draft.Id, draft)
        End SyncLock
        Return Describe(draft)
    End Function
    ''' <summary>
    ''' Blank ids are rejected up front, which also keeps a Nothing key away from the dictionary.
    ''' </summary>
    Private Function GetDraft(id As String) As MasterDocument
        Dim draft As MasterDocument = Nothing
        SyncLock drafts
            If String.IsNullOrWhiteSpace(id) OrElse Not drafts.TryGetValue(id, draft) Then Throw New McpException("Master-job draft is unavailable in this MCP session. Open/create a draft first.")
        End SyncLock
        Return draft
    End Function

    ''' <summary>
    ''' Warnings are recomputed from the job list on every call, not stored with the draft.
    ''' </summary>
    Private Shared Function Describe(draft As MasterDocument) As Object
        Return New With {.master_job_id = draft.Id, .expected_revision = draft.Revision, .master_job_name = draft.Name, .source_revision = draft.SourceRevision,
            .jobs = DescribeJobs(draft), .job_count = draft.Jobs.Count, .warnings = DuplicateWarnings(draft),
            .sql_executed = False, .email_sent = False, .executed = False, .scheduled = False, .displayed_in_vdm = False, .uses_vdm_model_api = False}
    End Function
    ''' <summary>
    ''' Positions are 1-based, matching the jobs[n] paths in validation issues.
    ''' </summary>
    Private Shared Function DescribeJobs(draft As MasterDocument) As Object()
        Return draft.Jobs.Select(Function(job, index) CObj(New With {.position = index + 1, .job_name = job.Name, .source_revision = job.Revision})).ToArray()
    End Function

    Private Shared Function DescribeValidation(draft As MasterDocument, result As MasterValidation) As Object
        Return New With {.master_job_id = draft.Id, .expected_revision = draft.Revision, .source_revision = draft.SourceRevision, .saved = False, .ready_to_save = result.Issues.Count = 0, .needs_input = result.Issues.Count > 0, .issues = result.Issues, .warnings = result.Warnings,
            .jobs = DescribeJobs(draft), .sql_executed = False, .email_sent = False, .executed = False, .scheduled = False, .displayed_in_vdm = False, .uses_vdm_model_api = False}
    End Function
    ''' <summary>
    ''' Each line must be Prefix plus an absolute path, which is made root-relative again and read
    ''' like any job, so every child gets the same checks and digest; the source is re-verified at
    ''' the end to catch changes during parsing.
    ''' </summary>
    Private Function ReadMaster(name As String, token As CancellationToken) As MasterDocument
        Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(name, ".vdmmj"), ".vdmmj")
        Dim bytes = ReadBytes(path)
        Dim document = New MasterDocument With {.Name = IO.Path.GetFileNameWithoutExtension(path), .SourcePath = path, .SourceRevision = Digest(bytes), .OriginalBytes = bytes}
        For Each line In NativeLines(bytes)
            token.ThrowIfCancellationRequested()
            ' A final line break yields no extra line, but any blank line, such as a doubled line
            ' break at the end, is rejected.
            If String.IsNullOrWhiteSpace(line) OrElse Not line.StartsWith(Prefix, StringComparison.Ordinal) Then Throw New McpException("Unsupported native master-job record. Empty or unknown records cannot be executed safely and are not discarded.")
            Dim nativePath = line.Substring(Prefix.Length) : NativePathText(nativePath)
            If Not IO.Path.IsPathRooted(nativePath) Then Throw New McpException("This native master uses relative job paths. Save it with absolute scheduler-job references in VDM before opening it through MCP.")
            Dim jobName = Net48.GetRelativePath(session.SchedulerJobRoot, nativePath)
            document.Jobs.Add(ReadJob(jobName, token))
            ' Counted after adding, so the 101st reference raises the error.
            If document.Jobs.Count > MaximumJobs Then Throw New McpException("A master job supports at most 100 saved scheduler-job references.")
        Next
        RequireSourceUnchanged(document)
        Return document
    End Function

    Private Function ReadJobs(names As List(Of String), token As CancellationToken) As List(Of JobReference)
        ' Nothing is rejected but an empty list is allowed and clears the jobs; more than 100
        ' names fail before any file is read.
        If names Is Nothing OrElse names.Count > MaximumJobs Then Throw New McpException("Supply the complete job_names array containing 0–100 relative .vdmj filenames.")
        Dim result As New List(Of JobReference)
        For Each name In names
            token.ThrowIfCancellationRequested() : result.Add(ReadJob(name, token))
        Next
        Return result
    End Function
    Private Function ReadJob(name As String, token As CancellationToken) As JobReference
        token.ThrowIfCancellationRequested()
        ' The extension check blocks referencing a master directly; the Prefix scan below blocks
        ' .vdmj files that contain master records.
        If name IsNot Nothing AndAlso name.EndsWith(".vdmmj", StringComparison.OrdinalIgnoreCase) Then Throw New McpException("Nested master jobs and master-job cycles are unsupported. Reference saved .vdmj scheduler jobs only.")
        Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(name, ".vdmj"), ".vdmj")
        NativePathText(path)
        Dim bytes = ReadBytes(path), lines = NativeLines(bytes), parsedVersion As Version = Nothing
        ' The first line must be the version marker followed by text Version.TryParse accepts; the
        ' parsed value itself is not used.
        If lines.Count = 0 OrElse Not lines(0).StartsWith("!!Version!!", StringComparison.Ordinal) OrElse Not Version.TryParse(lines(0).Substring("!!Version!!".Length), parsedVersion) Then Throw New McpException("A referenced scheduler job must begin with its native Version record. Save it from VDM before adding it to a master job.")
        For Each line In lines
            If line.StartsWith(Prefix, StringComparison.Ordinal) Then Throw New McpException("A referenced .vdmj contains nested master-job records. Nested layouts are unsupported.")
        Next
        ' Name is recomputed from the resolved path, so RequireJobUnchanged can resolve Name back
        ' to the same Path later.
        Return New JobReference With {.Name = Net48.GetRelativePath(session.SchedulerJobRoot, path), .Path = path, .Revision = Digest(bytes)}
    End Function

    ''' <summary>
    ''' Writes to a hidden temporary file in the job root, re-checks access, caller, cancellation
    ''' and every source digest, then moves it into place without overwriting; Finally deletes the
    ''' temporary file if it is still there.
    ''' </summary>
    Private Function SaveNew(draft As MasterDocument, name As String, verify As Action, token As CancellationToken) As Object
        Dim fileName = MasterName(name) & ".vdmmj", path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, fileName, ".vdmmj")
        ' An opened, unedited draft is saved byte for byte as the original; otherwise each job
        ' becomes Prefix plus its absolute path, joined by CRLF with a trailing CRLF, as UTF-8
        ' without BOM, so two jobs give two lines each ending in CRLF.
        Dim bytes = If(draft.OriginalBytes, New UTF8Encoding(False).GetBytes(String.Join(vbCrLf, draft.Jobs.Select(Function(job) Prefix & job.Path)) & vbCrLf))
        If bytes.Length > MaximumBytes Then Throw New McpException("Native master job exceeds the 4 MiB file limit.")
        Directory.CreateDirectory(session.SchedulerJobRoot)
        Dim temporary = IO.Path.Combine(session.SchedulerJobRoot, "." & Guid.NewGuid.ToString("N") & ".tmp")
        Try
            ' CreateNew fails if the temporary name already exists; Flush(True) asks the OS to
            ' write through to disk before the move.
            Using stream As New FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None) : stream.Write(bytes, 0, bytes.Length) : stream.Flush(True) : End Using
            RequireAccess(True)
            verify()
            token.ThrowIfCancellationRequested()
            RequireSourceUnchanged(draft)
            For Each job In draft.Jobs
                RequireJobUnchanged(job)
            Next
            ' Resolves the target again, result unused, so its path checks run right before the
            ' move.
            VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, fileName, ".vdmmj")
            Try
                ' An IOException while the target exists is reported as a name clash; other
                ' failures propagate.
                Net48.Move(temporary, path, False)
            Catch ex As IO.IOException When File.Exists(path)
                Throw New McpException("A master job with that filename already exists. Choose a new master_job_name; existing files are never overwritten.")
            End Try
        Finally
            If File.Exists(temporary) Then File.Delete(temporary)
        End Try
        ' source_revision is the digest of the bytes just written.
        Return New With {.master_job_name = fileName, .file_path = path, .source_revision = Digest(bytes), .job_count = draft.Jobs.Count, .executed = False, .scheduled = False}
    End Function

    Private Sub RequireJobUnchanged(job As JobReference)
        Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, job.Name, ".vdmj")
        ' Resolving Name must give back the stored Path ignoring case, the file must exist, and
        ' its digest must still match.
        If Not String.Equals(path, job.Path, StringComparison.OrdinalIgnoreCase) OrElse Not File.Exists(path) OrElse Digest(ReadBytes(path)) <> job.Revision Then Throw New McpException("A referenced saved scheduler job changed or was removed. Set the jobs again or reopen the master draft before validating or saving.")
    End Sub
    Private Shared Function DuplicateWarnings(draft As MasterDocument) As List(Of String)
        Dim result As New List(Of String)
        ' Duplicates are found by path ignoring case; they are reported, never removed.
        If draft.Jobs.GroupBy(Function(job) job.Path, StringComparer.OrdinalIgnoreCase).Any(Function(group) group.Count > 1) Then result.Add("The ordered list contains repeated jobs. Native execution will run every occurrence; duplicates are intentionally preserved.")
        Return result
    End Function

    ''' <summary>
    ''' Size is checked before and after reading because the file can grow in between.
    ''' </summary>
    Private Shared Function ReadBytes(path As String) As Byte()
        If Not File.Exists(path) OrElse New FileInfo(path).Length > MaximumBytes Then Throw New McpException("The native job was not found or exceeds the 4 MiB file limit.")
        Dim bytes = File.ReadAllBytes(path)
        If bytes.Length > MaximumBytes Then Throw New McpException("The native job exceeds the 4 MiB file limit.")
        Return bytes
    End Function
    Private Shared Function NativeLines(bytes As Byte()) As List(Of String)
        Dim result As New List(Of String)
        Try
            ' Strict UTF-8 decoding throws on invalid bytes, which becomes an McpException; a byte
            ' order mark is still detected.
            Using reader As New StreamReader(New MemoryStream(bytes), New UTF8Encoding(False, True), True)
                While Not reader.EndOfStream : result.Add(reader.ReadLine()) : End While
            End Using
        Catch ex As DecoderFallbackException
            Throw New McpException("The native job contains an unsupported text encoding. Save it from VDM before opening it through MCP.")
        End Try
        Return result
    End Function

    Private Shared Function Digest(bytes As Byte()) As String
        ' Every revision string here is this hex digest of raw bytes, so equal bytes give equal
        ' revisions.
        Return Net48.ToHexString(Net48.HashData(bytes))
    End Function
    Private Shared Function WithExtension(name As String, extension As String) As String
        ' Appends the extension only when missing, ignoring case; Nothing passes through.
        Return If(name Is Nothing OrElse name.EndsWith(extension, StringComparison.OrdinalIgnoreCase), name, name & extension)
    End Function

    Private Shared Function MasterName(name As String) As String
        NativePathText(name)
        ' Accepts a bare file name of at most 120 characters, with no surrounding spaces,
        ' directories, invalid characters or trailing dot; the length limit applies before the
        ' suffix is stripped.
        If name.Length > 120 OrElse name <> name.Trim() OrElse Path.GetFileName(name) <> name OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse name.EndsWith(".", StringComparison.Ordinal) Then Throw New McpException("Supply a master-job filename of at most 120 characters, without directories or reserved characters.")
        ' Strips a .vdmmj suffix, so Weekly.vdmmj becomes Weekly.
        Dim result = If(name.EndsWith(".vdmmj", StringComparison.OrdinalIgnoreCase), Path.GetFileNameWithoutExtension(name), name)
        ' Catches names that become empty after stripping, such as .vdmmj alone.
        If String.IsNullOrWhiteSpace(result) Then Throw New McpException("Supply a nonempty master-job filename.")
        Return result
    End Function
    Private Shared Sub NativePathText(value As String)
        ' Rejects values that would break the one-record-per-line format: blank text, the !!
        ' marker, NUL, CR or LF.
        If String.IsNullOrWhiteSpace(value) OrElse value.Contains("!!", StringComparison.Ordinal) OrElse value.IndexOfAny(New Char() {ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then Throw New McpException("Native job paths must be nonempty single-line text without !! delimiters.")
    End Sub
End Class
