' Keeps per-session scheduler job drafts in memory and lets a caller discover saved jobs and
' views, create or open drafts, edit them, validate them against their saved source views and save
' them as native job files. RunAsync and InspectForCalendarAsync each hold a single-permit
' semaphore, so only one of them runs at a time. RunAsync first checks the access level, then
' dispatches the operation. Operations that change a draft work on a clone and commit it with a
' fresh revision only after access and the verify callback pass again. Clear shares the dictionary
' lock with that commit and permanently deactivates the session. Validation collects path-coded
' issues and warnings instead of stopping at the first problem, and both saving and calendar
' inspection depend on it. Under Option Compare Text, every = and <> string comparison and every
' Select Case on strings ignores case.
Option Compare Text

Friend NotInheritable Class VdmMcpSchedulerService

    ''' <summary>
    ''' Supplies the access level, the job and view roots and the email profiles. Every check in
    ''' this class reads these values from here.
    ''' </summary>
    Private ReadOnly session As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Stays Nothing when the configured scheduler access is Disabled. Otherwise it supplies
    ''' templates, field definitions and setting descriptions.
    ''' </summary>
    Private ReadOnly catalog As VdmMcpSchedulerCatalog

    ''' <summary>
    ''' Receives a connection profile name and rejects it by throwing. It is called before a profile
    ''' is written into an execution and again during validation, and it is handed on to
    ''' VdmMcpSchedulerSource.Read.
    ''' </summary>
    Private ReadOnly approve As Action(Of String)

    ''' <summary>
    ''' Receives a query's connection id and its SQL, with every parameter reference rewritten to
    ''' NULL. Validation calls it once for each query of each enabled execution's source view.
    ''' </summary>
    Private ReadOnly validateQuery As Action(Of String, String)

    ''' <summary>
    ''' Has one permit, so RunAsync and InspectForCalendarAsync never overlap. Clear does not take
    ''' it and can therefore run while an operation is in progress.
    ''' </summary>
    Private ReadOnly gate As New Threading.SemaphoreSlim(1, 1)

    ''' <summary>
    ''' Maps draft Id to draft with ordinal keys and holds at most 20 drafts. The dictionary is also
    ''' the lock object that guards itself and the active flag.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, VdmMcpSchedulerDocument)(StringComparer.Ordinal)

    ''' <summary>
    ''' Only Clear changes this, and nothing sets it back, so a cleared service rejects every later
    ''' request.
    ''' </summary>
    Private active As Boolean = True

    Friend Sub New(configuration As VdmMcpRuntimeConfiguration,
                   approveProfile As Action(Of String),
                   validateProfileQuery As Action(Of String, String))
        session = configuration
        approve = approveProfile
        validateQuery = validateProfileQuery
        ' When access is Disabled the catalog is never built, so the catalog-dependent operations
        ' below rely on RequireAccess rejecting the call first.
        If session.SchedulerAccess <> VdmMcpCapabilityAccess.Disabled Then catalog = New VdmMcpSchedulerCatalog()
    End Sub

    ''' <summary>
    ''' Takes the dictionary lock but not the gate. An operation already in progress fails at its
    ''' next RequireAccess, including the check made inside the commit lock.
    ''' </summary>
    Friend Sub Clear()
        SyncLock drafts
            active = False
            drafts.Clear()
        End SyncLock
    End Sub

    Friend Async Function InspectForCalendarAsync(name As String, token As Threading.CancellationToken) As Task(Of KeyValuePair(Of String, String))
        ' The wait happens before Try, so a cancelled wait never reaches the Finally and cannot
        ' release a permit it never took.
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            RequireAccess(False)
            ' A bare name gets .vdmj appended. Resolve then places it under the configured job
            ' root.
            Dim jobPath = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(name), ".vdmj")
            ' Hashes the raw bytes before parsing. The second hash below detects a change to the
            ' file between reading and validating.
            Dim digest = VdmMcpCalendarStore.Digest(IO.File.ReadAllBytes(jobPath))
            Dim document = VdmMcpSchedulerDocument.Read(jobPath)
            Dim result = Validation(document, token)
            ' Any issue blocks scheduling, while warnings are ignored. The issues are serialized
            ' into the message so the caller can see them all.
            If result.Issues.Count > 0 Then
                Throw New ModelContextProtocol.McpException("The saved job is not ready for scheduling. Open and validate it with the scheduler job tools: " & name & ". Requirements: " & Text.Json.JsonSerializer.Serialize(result.Issues))
            End If
            If VdmMcpCalendarStore.Digest(IO.File.ReadAllBytes(jobPath)) <> digest Then
                Throw New ModelContextProtocol.McpException("The saved job changed while it was inspected. Validate the appointment again.")
            End If
            ' Returns the resolved path together with the digest of the bytes that were actually
            ' validated.
            Return New KeyValuePair(Of String, String)(jobPath, digest)
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Checks the active flag under the lock first and the level second. manage=False needs at
    ''' least Browse, and manage=True needs Manage.
    ''' </summary>
    Private Sub RequireAccess(manage As Boolean)
        SyncLock drafts
            If Not active Then
                Throw New ModelContextProtocol.McpException("The MCP scheduler session changed. Reopen/create a job draft in the current session.")
            End If
        End SyncLock
        If session.SchedulerAccess < If(manage, VdmMcpCapabilityAccess.Manage, VdmMcpCapabilityAccess.Browse) Then
            Throw New ModelContextProtocol.McpException("Scheduler access is disabled or insufficient. Only the VDM user can enable Scheduler Browse/Manage in MCP settings.")
        End If
    End Sub

    Friend Async Function RunAsync(operation As String, request As VdmMcpSchedulerRequest, verify As Action, token As Threading.CancellationToken) As Task(Of Object)
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            ' Operations in this list need only Browse, and every other operation needs Manage.
            ' The array lookup is case-sensitive, while the Select Case below compares text
            ' without regard to case.
            RequireAccess(Not {"instructions", "capabilities", "discover", "email_profiles", "inspect_view", "open", "get", "validate"}.Contains(operation))
            ' Runs once before any work. For saves and draft edits it runs again just before the
            ' result is written, so its condition is rechecked after the slow part.
            verify()
            token.ThrowIfCancellationRequested()
            ' Handles the operations that need no existing draft. Each branch returns, and
            ' anything else falls through to GetDraft.
            Select Case operation
                Case "instructions" : Return Instructions()
                Case "capabilities" : Return catalog.Describe(request.Scope, request.Output, request.Format)
                Case "discover"
                    ' This membership test is ordinal, so only lowercase jobs or views is
                    ' accepted, although the comparisons on the next line ignore case.
                    If Not {"jobs", "views"}.Contains(request.Resource) Then Throw New ModelContextProtocol.McpException("resource must be jobs or views.")
                    ' Jobs are listed from the job root with the .vdmj extension, and views from
                    ' the view root with .vdm.
                    Return VdmMcpSchedulerFiles.List(If(request.Resource = "jobs", session.SchedulerJobRoot, session.SchedulerViewRoot), If(request.Resource = "jobs", ".vdmj", ".vdm"), request.Offset, request.Limit)
                Case "email_profiles"
                    ' Checks paging only for this branch. For example, an offset of 0 with a limit
                    ' of 101 is rejected.
                    If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then
                        Throw New ModelContextProtocol.McpException("Use offset >= 0 and limit between 1 and 100.")
                    End If
                    ' A null ProfileName returns every profile. Sorting by name without regard to
                    ' case keeps the pages stable between calls.
                    Dim profiles = session.SchedulerEmailProfiles.
                        Where(Function(profile) request.ProfileName Is Nothing OrElse String.Equals(profile.Name, request.ProfileName, StringComparison.OrdinalIgnoreCase)).
                        OrderBy(Function(profile) profile.Name, StringComparer.OrdinalIgnoreCase).ToArray()
                    ' totalCount is taken before paging. With 7 profiles, offset 5 and limit 100,
                    ' two profiles are returned and totalCount is 7.
                    Return New With {
                        .profiles = profiles.Skip(request.Offset).Take(request.Limit).ToArray(),
                        .totalCount = profiles.Length,
                        .offset = request.Offset,
                        .limit = request.Limit,
                        .credentialsReturned = True,
                        .credentialsAvailable = False,
                        .testedAgainstRecipient = False,
                        .note = "Configured profile names, transport, sender and default recipients only. Success/failure alerts use profile default recipients; attachment/job delivery can override recipients. No delivery/connectivity was tested. Restart sharing to recapture profile changes."}
                ' Reads the saved view through the approve callback, then reports only its
                ' metadata.
                Case "inspect_view" : Return DescribeSource(ReadSource(request.ViewName, request.ConnectionId))
                Case "create"
                    ' JobName validates the name and strips any .vdmj suffix. The template is
                    ' copied into a new list, so editing the draft leaves the catalog template
                    ' unchanged.
                    Dim name = JobName(request.JobName)
                    Return AddDraft(New VdmMcpSchedulerDocument With {.Name = name, .Records = New List(Of String)(catalog.JobTemplate)})
                Case "open"
                    ' Opening only reads the file. The resulting draft lives in this session until
                    ' Clear runs and is written back only by save.
                    Dim saved = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(request.JobName), ".vdmj")
                    Return AddDraft(VdmMcpSchedulerDocument.Read(saved))
            End Select

            ' Every remaining operation needs a draft owned by this session. A null or unknown
            ' JobId throws.
            Dim draft = GetDraft(request.JobId)
            ' get checks that any requested view and execution exist before describing. Describe
            ' only filters, so an unknown id would otherwise just produce an empty list.
            If operation = "get" Then
                Dim selectedView As VdmMcpSchedulerView = Nothing
                If request.ViewId IsNot Nothing Then
                    selectedView = FindView(draft, request.ViewId)
                    If request.ExecutionId IsNot Nothing Then FindExecution(selectedView, request.ExecutionId)
                ElseIf request.ExecutionId IsNot Nothing Then
                    Throw New ModelContextProtocol.McpException("Supply view_id when selecting an execution.")
                End If
                ' The return value is discarded, so this call matters only for any exception it
                ' raises before Describe runs.
                If request.Output IsNot Nothing Then catalog.Describe("execution", request.Output, request.Format)
                Return Describe(draft, request)
            End If
            ' Applies optimistic concurrency to validate, save and every edit. A caller whose
            ' revision is stale must read again with get before trying again.
            If request.ExpectedRevision <> draft.Revision Then
                Throw New ModelContextProtocol.McpException("The job revision changed. Read get_scheduler_job and reassess before updating, validating or saving.")
            End If
            ' Validation needs only Browse and does not change the draft or its revision.
            If operation = "validate" Then Return Validation(draft, token)
            If operation = "save" Then
                Dim result = Validation(draft, token)
                ' A draft with issues is reported without checking Manage access or writing
                ' anything.
                If result.Issues.Count > 0 Then Return New With {draft.Id, draft.Revision, .saved = False, .validationOnly = False, .reloaded = True, .Issues = result.Issues, .Warnings = result.Warnings, .aiAnalysisConfirmationRequired = False, .bridgitValidationEnabled = False}
                ' Access and verify are rechecked after validation, which reads files and calls
                ' callbacks, and just before the file is written.
                RequireAccess(True)
                verify()
                token.ThrowIfCancellationRequested()
                ' The file name comes from the request, not from the draft's Name. The stored
                ' draft and its revision stay unchanged after saving.
                Dim saved = VdmMcpSchedulerFiles.Save(session.SchedulerJobRoot, JobName(request.JobName), draft, token)
                Return New With {draft.Id, draft.Revision, .savedJob = saved, result.Warnings, .reloaded = False, .enabledForScheduler = False, .calendarAppointmentCreated = False, .calendarPermissionGrantsAllowed = False, .validationOnly = False}
            End If

            ' Every edit is applied to a clone. An exception part way through leaves the stored
            ' draft exactly as it was, because only the commit below replaces it.
            Dim updated = draft.Clone()
            Select Case operation
                Case "add_view"
                    ' A job holds at most 50 views, and the count is checked before the source
                    ' view is read.
                    If updated.Views.Count >= 50 Then Throw New ModelContextProtocol.McpException("A job supports at most 50 views.")
                    Dim source = ReadSource(request.ViewName, request.ConnectionId)
                    ' The same saved path, compared without regard to case, may appear only once
                    ' per job. Further runs of that view become executions.
                    If updated.Views.Any(Function(candidate) String.Equals(VdmMcpSchedulerDocument.Value(candidate.Records, "View"), source.Document.SavedPath, StringComparison.OrdinalIgnoreCase)) Then
                        Throw New ModelContextProtocol.McpException("That view is already in the job. Add another execution to its existing view_id.")
                    End If
                    ' A new view starts with only its source path and Enabled=True.
                    Dim view = New VdmMcpSchedulerView With {.Records = New List(Of String) From {"!!View!!" & source.Document.SavedPath, "!!Enabled!!True"}}
                    updated.Views.Add(view)
                    ' Records the source revision, which Validation later compares with the saved
                    ' view to detect changes made after the view was added.
                    view.SourceRevision = source.Document.Revision
                Case "add_execution"
                    Dim view = FindView(updated, request.ViewId)
                    ' The limit of 200 counts executions across all views of the job, not per
                    ' view.
                    If updated.Views.Sum(Function(item) item.Executions.Count) >= 200 Then Throw New ModelContextProtocol.McpException("A job supports at most 200 executions.")
                    Dim execution As VdmMcpSchedulerExecution
                    If request.CopyFromExecutionId IsNot Nothing Then
                        ' A copied execution keeps all of its records but gets a fresh
                        ' 32-hex-digit Id, so the two never share an identifier.
                        execution = FindExecution(view, request.CopyFromExecutionId).Clone()
                        execution.Id = Guid.NewGuid().ToString("N")
                    Else
                        ' A new execution reads the view again and refreshes SourceRevision, since
                        ' the parameters taken from that view now match its current revision.
                        Dim source = ReadSource(RelativeView(view), request.ConnectionId)
                        view.SourceRevision = source.Document.Revision
                        execution = New VdmMcpSchedulerExecution With {.Records = New List(Of String)(catalog.ExecutionTemplate)}
                        execution.Records.AddRange(VdmMcpSchedulerSource.ExecutionParameters(source))
                        Dim values As New Dictionary(Of String, Text.Json.JsonElement)(StringComparer.OrdinalIgnoreCase)
                        For Each parameter In source.Parameters
                            ' Field 3 of a source parameter is its default value. For example, a
                            ' parameter ?Region with default West becomes values("Region") set to
                            ' the JSON string "West".
                            If parameter(3) <> "" Then values(parameter(0).Trim("?"c)) = Text.Json.JsonSerializer.SerializeToElement(parameter(3))
                        Next
                        VdmMcpSchedulerSource.SetParameters(execution.Records, values)
                    End If
                    ' The execution name must pass TextValue for both the copied and the new
                    ' branch.
                    TextValue(request.ExecutionName, 120)
                    If view.Executions.Any(Function(item) String.Equals(VdmMcpSchedulerDocument.Value(item.Records, "JobName"), request.ExecutionName, StringComparison.OrdinalIgnoreCase)) Then
                        Throw New ModelContextProtocol.McpException("Execution names must be unique within their view.")
                    End If
                    ' The connection is approved before it is written. The JobName record holds
                    ' the execution's own name.
                    approve(request.ConnectionId) : VdmMcpSchedulerDocument.SetValue(execution.Records, "JobName", request.ExecutionName) : VdmMcpSchedulerDocument.SetValue(execution.Records, "ConnectionProfileName", request.ConnectionId)
                    ' The execution's View record is copied from the view, so the two always name
                    ' the same source.
                    VdmMcpSchedulerDocument.SetValue(execution.Records, "View", VdmMcpSchedulerDocument.Value(view.Records, "View"))
                    catalog.Apply("execution", execution.Records, request.Settings)
                    ' Explicit values are applied after the source defaults, so values from the
                    ' request are written last.
                    VdmMcpSchedulerSource.SetParameters(execution.Records, request.ParameterValues)
                    view.Executions.Add(execution)
                Case "update"
                    Dim records As List(Of String)
                    ' Choosing the scope throws for an unknown view or execution id before any
                    ' setting is changed.
                    Select Case request.Scope
                        Case "job" : records = updated.Records
                        Case "view" : records = FindView(updated, request.ViewId).Records
                        Case "execution" : records = FindExecution(FindView(updated, request.ViewId), request.ExecutionId).Records
                        Case Else : Throw New ModelContextProtocol.McpException("scope must be job, view or execution.")
                    End Select
                    ' Settings are applied before the check on parameter values. A rejected
                    ' request still discards those settings, because the clone is never committed.
                    catalog.Apply(request.Scope, records, request.Settings)
                    If request.ParameterValues IsNot Nothing Then
                        If request.Scope <> "execution" Then Throw New ModelContextProtocol.McpException("Parameter values belong to an execution.")
                        VdmMcpSchedulerSource.SetParameters(records, request.ParameterValues)
                    End If
                Case "remove"
                    Dim view = FindView(updated, request.ViewId)
                    ' Without an ExecutionId the whole view is removed together with all of its
                    ' executions.
                    If request.ExecutionId Is Nothing Then updated.Views.Remove(view) Else view.Executions.Remove(FindExecution(view, request.ExecutionId))
                Case Else
                    Throw New ModelContextProtocol.McpException("Unknown scheduler draft operation.")
            End Select

            ' Edits always need Manage, even though the operation name was already checked. This
            ' recheck also catches a Clear that ran during the edit.
            RequireAccess(True)
            verify()
            token.ThrowIfCancellationRequested()
            ' Every committed edit gets a new revision, which makes any revision held by another
            ' caller stale.
            updated.Revision = Guid.NewGuid().ToString("N")
            SyncLock drafts
                RequireAccess(True)
                ' Replaces the draft under its existing Id, so the dictionary count does not
                ' change.
                drafts(updated.Id) = updated
            End SyncLock
            Return Describe(updated)
        Finally
            gate.Release()
        End Try
    End Function

    Private Function Instructions() As Object
        ' The access level is reported in lowercase, and the two roots appear under their own
        ' property names. The false capability flags are constants and are not read from
        ' configuration.
        Return New With {.agent = ReportBuilderPromptCatalog.McpSchedulerAgent(), .SchedulerAccess = session.SchedulerAccess.ToString().ToLowerInvariant(), .toolset = VdmMcpSchedulerCatalog.JobToolset(), .calendarTools = "These tools author native job definitions. Calendar appointment creation/recurrence/activation is a separate Calendar grant and toolset (get_calendar_status). Run-now and desktop job display are unavailable.", session.SchedulerJobRoot, session.SchedulerViewRoot, .runNowCapability = False, .desktopJobDisplay = False, .immediateDesktopFeedback = False, .immediateCalendarFeedback = False}
    End Function

    Private Function AddDraft(draft As VdmMcpSchedulerDocument) As Object
        SyncLock drafts
            ' The active check happens under the lock that also guards the count, so a cleared
            ' session cannot gain a draft.
            RequireAccess(False)
            ' The limit of 20 is per service instance. Only Clear empties the dictionary.
            If drafts.Count >= 20 Then Throw New ModelContextProtocol.McpException("The MCP session already has 20 scheduler drafts. Restart sharing to clear them.")
            ' Dictionary.Add throws if a draft with the same Id is already present.
            drafts.Add(draft.Id, draft)
        End SyncLock
        Return Describe(draft)
    End Function

    Private Function GetDraft(id As String) As VdmMcpSchedulerDocument
        SyncLock drafts
            Dim draft As VdmMcpSchedulerDocument = Nothing
            If id Is Nothing OrElse Not drafts.TryGetValue(id, draft) Then Throw New ModelContextProtocol.McpException("Job draft is unavailable in this MCP session.")
            ' Returns the stored instance itself. The edit operations clone it first, and get and
            ' validate only read it.
            Return draft
        End SyncLock
    End Function

    Private Shared Function FindView(draft As VdmMcpSchedulerDocument, id As String) As VdmMcpSchedulerView
        ' Ids are compared with =, so under Option Compare Text the match ignores case.
        Dim view = draft.Views.FirstOrDefault(Function(item) item.Id = id)
        If view Is Nothing Then Throw New ModelContextProtocol.McpException("Unknown view_id in this job draft.")
        Return view
    End Function

    Private Shared Function FindExecution(view As VdmMcpSchedulerView, id As String) As VdmMcpSchedulerExecution
        Dim execution = view.Executions.FirstOrDefault(Function(item) item.Id = id)
        If execution Is Nothing Then Throw New ModelContextProtocol.McpException("Unknown execution_id in this job view.")
        Return execution
    End Function

    Private Function RelativeView(view As VdmMcpSchedulerView) As String
        Dim path = VdmMcpSchedulerDocument.Value(view.Records, "View")
        ' A rooted View record is shown relative to the view root, and a relative one is returned
        ' as stored. The result is used both for display and for reading the source again.
        Return If(Not IO.Path.IsPathRooted(path), path, Net48.GetRelativePath(session.SchedulerViewRoot, path))
    End Function

    Private Function ReadSource(name As String, connectionId As String) As VdmMcpSchedulerSource
        ' Passing approve lets the source reader reject a connection profile it is not allowed to
        ' use.
        Return VdmMcpSchedulerSource.Read(session.SchedulerViewRoot, name, connectionId,
                                          approve)
    End Function

    Private Function Describe(draft As VdmMcpSchedulerDocument, Optional request As VdmMcpSchedulerRequest = Nothing) As Object
        ' A null request describes every view and execution. When ids are given, only those are
        ' listed. Output and format narrow only the execution settings and option effects.
        Return New With {draft.Id, draft.Revision, draft.Name, .toolset = VdmMcpSchedulerCatalog.JobToolset(), draft.SourceRevision, .settings = catalog.ReadSettings("job", draft.Records, Nothing, Nothing), .views = draft.Views.Where(Function(view) request?.ViewId Is Nothing OrElse view.Id = request.ViewId).Select(Function(view) New With {view.Id, .viewName = RelativeView(view), .sourceRevision = view.SourceRevision, .viewSettings = catalog.ReadSettings("view", view.Records, Nothing, Nothing), .executions = view.Executions.Where(Function(run) request?.ExecutionId Is Nothing OrElse run.Id = request.ExecutionId).Select(Function(run) New With {run.Id, .settings = catalog.ReadSettings("execution", run.Records, request?.Output, request?.Format), .exports = catalog.ExportSummary(run.Records), .parameters = VdmMcpSchedulerSource.DescribeParameters(run.Records), .optionEffects = catalog.DescribeOptionEffects(run.Records, request?.Output, request?.Format), .defaultDelivery = True}).ToArray()}).ToArray(), .validationOnly = False, .reloaded = False, .enabledForScheduler = False, .calendarAppointmentCreated = False, .calendarPermissionGrantsAllowed = False, .note = "Summary includes general settings and configured export outputs. Request get_scheduler_job with view_id/execution_id/output/format for exact current export options before editing them; use get_scheduler_capabilities for choices and validate_scheduler_job for missing requirements."}
    End Function

    Private Shared Function DescribeSource(source As VdmMcpSchedulerSource) As Object
        ' Only the file name of the saved path is returned. The parameter fields are index-based:
        ' 0 is the name without its ? marks, 6 the type, 8 the description, 3 the default, and 16
        ' must equal True for the parameter to be required.
        Return New With {.savedFile = IO.Path.GetFileName(source.Document.SavedPath), source.Document.Revision, source.Components, source.Queries, .parameters = source.Parameters.Select(Function(fields) New With {.name = fields(0).Trim("?"c), .dataType = fields(6), .required = fields(16) = "True", .description = fields(8), .defaultValue = fields(3)}).ToArray(), .executedAgainstData = False, .note = "Saved layout/configuration metadata only; export results and runner access have not been tested."}
    End Function

    Private Function Validation(draft As VdmMcpSchedulerDocument, token As Threading.CancellationToken) As VdmMcpSchedulerValidation
        ' Revision is captured at the start, so the result identifies which state of the draft was
        ' checked.
        Dim result = New VdmMcpSchedulerValidation With {.JobId = draft.Id, .ExpectedRevision = draft.Revision}
        ' Issues are collected and not thrown, so one call reports every problem it finds. Only
        ' cancellation, ValidateAnalysis errors and exceptions other than McpException escape.
        Dim add As Action(Of String, String, String) = Sub(path As String, code As String, message As String) result.Issues.Add(New With {.path = path, .code = code, .message = message})
        If draft.Views.Count = 0 Then add("views", "missing_view", "Add at least one saved view.")
        ValidateAnalysis("job", draft.Records, "job", add)
        ValidateEmail(draft.Records, "SendMasterEmail", "Email", "job", False, add)
        ' destinations is shared by all executions, so output collisions are found across the
        ' whole job and not only within one execution.
        Dim runnable = 0, includedEmailFormats As New List(Of String), destinations As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each view In draft.Views
            token.ThrowIfCancellationRequested()
            Dim viewPath = "views[" & view.Id & "]"
            ' A view without executions is an issue, yet the other views are still checked.
            If view.Executions.Count = 0 Then add(viewPath & ".executions", "missing_execution", "Add at least one execution for this view.")
            Dim executionNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each execution In view.Executions
                token.ThrowIfCancellationRequested()
                Dim executionPath = viewPath & ".executions[" & execution.Id & "]", records = execution.Records
                ' The delivery requirement applies only when both the view and the execution are
                ' enabled. Any Enabled value other than False counts as enabled.
                ValidateAnalysis("execution", records, executionPath, add,
                                 VdmMcpSchedulerDocument.Value(view.Records, "Enabled") <> "False" AndAlso
                                 VdmMcpSchedulerDocument.Value(records, "Enabled") <> "False")
                ' HashSet.Add returns False for a name seen earlier in this view, compared without
                ' regard to case.
                If Not executionNames.Add(VdmMcpSchedulerDocument.Value(records, "JobName")) Then _
                    add(executionPath & ".JobName", "duplicate_name", "Execution names must be unique within a view.")
                ' Disabled executions skip every deep check below, so they cannot fail because of
                ' their source, email or exports.
                If VdmMcpSchedulerDocument.Value(view.Records, "Enabled") <> "False" AndAlso VdmMcpSchedulerDocument.Value(records, "Enabled") <> "False" Then
                    runnable += 1
                    If VdmMcpSchedulerDocument.Value(records, "IncludeInJobEmail") = "True" Then
                        ' Only enabled executions that join the job email add formats. Those
                        ' formats decide the master email and job-level analysis checks after the
                        ' loop.
                        includedEmailFormats.AddRange(EnabledExportFormats(records))
                    End If
                    ' Any McpException in this block becomes a single invalid_configuration issue,
                    ' and the remaining checks for this execution are skipped.
                    Try
                        TextValue(VdmMcpSchedulerDocument.Value(records, "JobName"), 120)
                        Dim profile = VdmMcpSchedulerDocument.Value(records, "ConnectionProfileName")
                        approve(profile)
                        Dim source = ReadSource(RelativeView(view), profile)
                        ' A view with no recorded SourceRevision is not compared. Otherwise a
                        ' changed saved view makes the execution invalid.
                        If view.SourceRevision IsNot Nothing AndAlso view.SourceRevision <> source.Document.Revision Then
                            Throw New ModelContextProtocol.McpException("The saved source view changed after it was added. Reopen the job or remove/re-add the view before saving.")
                        End If
                        Dim parameterNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        For Each line In records.Where(Function(item) item.StartsWith("!!Parameter!!", StringComparison.Ordinal))
                            ' Field 20 of a parameter record is treated as its fixed value, and an
                            ' empty value fails a required parameter.
                            Dim fields = line.Substring("!!Parameter!!".Length).Split("!!")
                            Dim definition = VdmMcpSchedulerSource.Definition(fields, True)
                            VdmMcpSchedulerSource.ValidateParameterValue(fields)
                            ' A duplicate parameter throws instead of adding an issue, so the
                            ' catch below turns it into invalid_configuration.
                            If Not parameterNames.Add(definition.Name) Then Throw New ModelContextProtocol.McpException("Duplicate execution parameter: " & definition.Name)
                            If fields(20) = "" AndAlso definition.Required Then
                                add(executionPath & ".parameters." & definition.Name, "missing_parameter_value", "Supply a fixed typed value for " & definition.Name & ". Relative/dynamic parameter rules are unavailable in this milestone.")
                            End If
                        Next
                        For Each parameter In source.Parameters
                            ' Execution parameters must include every parameter of the view. Names
                            ' are compared after removing the ? marks.
                            If Not parameterNames.Contains(parameter(0).Trim("?"c)) Then add(executionPath & ".parameters", "parameter_mismatch", "The execution is missing a parameter defined by its saved view: " & parameter(0))
                            ' The record line is found by the view's raw parameter name, including
                            ' any ? marks, without regard to case.
                            Dim line = records.FirstOrDefault(Function(item) item.StartsWith("!!Parameter!!" & parameter(0) & "!!", StringComparison.OrdinalIgnoreCase))
                            If line IsNot Nothing Then
                                Dim type = VdmMcpSchedulerSource.Definition(parameter, False).DataType
                                If VdmMcpSchedulerSource.Definition(line.Substring("!!Parameter!!".Length).Split("!!"), True).DataType <> type Then add(executionPath & ".parameters." & parameter(0), "parameter_type_mismatch", "The execution parameter type differs from the current saved view.")
                            End If
                        Next
                        ' Catches extra parameters as well. For example, a view with 2 parameters
                        ' and an execution with 3 fails here even when all 2 are present.
                        If parameterNames.Count <> source.Parameters.Count Then add(executionPath & ".parameters", "parameter_mismatch", "Execution parameter definitions must match the saved view exactly.")
                        ' The check applies only to a view with exactly one query, whose
                        ' connection must match the execution's profile.
                        If source.Queries.Count = 1 AndAlso Not String.Equals(source.Queries(0).ConnectionId, profile, StringComparison.OrdinalIgnoreCase) Then
                            add(executionPath & ".ConnectionProfileName", "connection_conflict", "The saved query explicitly selects a different profile. Choose that query's actual approved connection or save a view configured for the requested profile.")
                        End If
                        For Each query In source.Queries
                            ' Rewriting each parameter reference to NULL lets the callback check
                            ' the SQL without real parameter values.
                            validateQuery(query.ConnectionId, VdmMcpParameterService.Rewrite(query.Sql, Function(name) "NULL"))
                            For Each reference In VdmMcpParameterService.References(query.Sql)
                                ' Every SQL reference must also be an execution parameter, which
                                ' by the check above means a parameter of the view.
                                If Not parameterNames.Contains(reference) Then add(executionPath & ".parameters." & reference, "undefined_parameter", "Define this SQL parameter in the saved view before configuring executions.")
                            Next
                        Next
                        For Each unsupportedSettingKey In {"Gauge_Enabled"}
                            If VdmMcpSchedulerDocument.Value(records, unsupportedSettingKey) = "True" Then
                                add(executionPath & "." & unsupportedSettingKey, "unsupported", "This enabled native feature is preserved but cannot be saved through the current MCP authoring milestone: " & unsupportedSettingKey)
                            End If
                        Next
                        If source.Document.Sections.Contains("StartCommandTable") Then
                            add(executionPath & ".view", "unsupported", "Views with command tables require separate execution capability review; this milestone will not authorize them.")
                        End If
                        ' The exports, native setup, email and delivery checks run in this order,
                        ' and each adds its own issues without stopping the others.
                        ValidateExports(records, source, executionPath, destinations, add, result.Warnings)
                        ValidateNativeSetup(records, source, executionPath, add)
                        ValidateEmail(records, "EmailOnSuccess", "SuccessEmailProfile", executionPath, True, add)
                        ValidateEmail(records, "EmailOnFailure", "FailureEmailProfile", executionPath, True, add)
                        ValidateEmail(records, "EmailAttachments", "EmailAttachmentsProfile", executionPath, False, add)
                        ValidateDelivery(records, executionPath, add)
                        If VdmMcpSchedulerDocument.Value(records, "AIAnalysis") = "True" Then
                            ' Execution-level analysis checks only the formats this execution
                            ' exports itself.
                            ValidateAnalysisFiles("execution", records, executionPath, EnabledExportFormats(records), add)
                        End If
                        If VdmMcpSchedulerDocument.Value(records, "AIAnalysis") = "True" AndAlso VdmMcpSchedulerDocument.Value(records, "EmbedFR") = "True" Then
                            result.Warnings.Add(executionPath & ": Native Finished Report embedding uses the report's email body instead of the ordinary message/analysis body. These settings do not change that existing behavior.")
                        End If
                        ' Including an execution in the job email needs the job's SendMasterEmail
                        ' switched on.
                        If VdmMcpSchedulerDocument.Value(records, "IncludeInJobEmail") = "True" AndAlso VdmMcpSchedulerDocument.Value(draft.Records, "SendMasterEmail") <> "True" Then
                            add(executionPath & ".IncludeInJobEmail", "dependency", "Enable job SendMasterEmail and choose its profile, or leave IncludeInJobEmail disabled.")
                        End If
                    Catch ex As ModelContextProtocol.McpException
                        add(executionPath, "invalid_configuration", ex.Message)
                    End Try
                End If
            Next
        Next

        ' An enabled master email with no contributing files is an issue, because the master email
        ' is built from those files.
        If VdmMcpSchedulerDocument.Value(draft.Records, "SendMasterEmail") = "True" AndAlso includedEmailFormats.Count = 0 Then
            add("job.IncludeInJobEmail", "missing_master_email_exports", "Choose at least one enabled execution with IncludeInJobEmail and an enabled file export; the native master email is sent only when files contribute to it.")
        End If
        If VdmMcpSchedulerDocument.Value(draft.Records, "JobAIAnalysis") = "True" Then
            ' Job-level analysis is checked against the formats collected from the included
            ' executions, not from every execution.
            ValidateAnalysisFiles("job", draft.Records, "job", includedEmailFormats, add)
        End If
        ' Disabled views and executions do not count. A job with every execution disabled cannot
        ' be saved.
        If runnable = 0 Then add("views", "missing_enabled_execution", "Enable at least one view and execution before saving a runnable job definition.")
        result.Warnings.Add("Configuration validation only. No query, export, email or schedule ran. Runner identity, filesystem permissions, profile connectivity, export contents and runtime behavior remain unverified.")
        result.Warnings.Add("Save creates a new native job file; it does not register a calendar appointment. Future activation must revalidate execution permissions and source files on the actual runner.")
        If VdmMcpSchedulerDocument.Value(draft.Records, "JobAIAnalysis") = "True" OrElse draft.Views.Any(Function(item) item.Executions.Any(Function(run) VdmMcpSchedulerDocument.Value(run.Records, "AIAnalysis") = "True")) Then
            result.Warnings.Add("AI analysis is configured only. At job-run time the existing VDM scheduler uses its configured API key/model and may upload exported files for analysis; MCP setup has made no model calls and has not checked API availability.")
        End If
        ' Ready means zero issues, and warnings never block saving.
        result.ReadyToSave = result.Issues.Count = 0
        result.NeedsInput = Not result.ReadyToSave
        Return result
    End Function

    Private Sub ValidateAnalysis(scope As String, records As List(Of String), path As String, add As Action(Of String, String, String), Optional enabled As Boolean = True)
        ' Checks every catalog field of this scope that has a JSON property. A Read result of
        ' Nothing means the stored JSON is invalid or has the wrong type.
        For Each field In catalog.Fields.Values.Where(Function(item) item.Scope = scope AndAlso item.JsonProperty IsNot Nothing)
            Dim value = field.Read(records)
            If value Is Nothing Then add(path & "." & field.Path, "invalid_analysis_setting", "The saved native analysis setting has invalid JSON or the wrong value type. Correct it without replacing unrelated settings.") : Continue For
            ' The timeout is in minutes and may be at most 1440, which is one day. CInt converts
            ' the value that Read returned.
            If field.JsonProperty = "Timeout" AndAlso (CInt(value) < 1 OrElse CInt(value) > 1440) Then
                add(path & "." & field.Path, "invalid_analysis_timeout", "Timeout must be from 1 to 1440 minutes.")
            End If
        Next
        ' Disabled executions stop here, so their analysis delivery is not required.
        If Not enabled Then Return
        If VdmMcpSchedulerDocument.Value(records, If(scope = "job", "JobAIAnalysis", "AIAnalysis")) = "True" Then
            ' Job analysis depends on SendMasterEmail, and execution analysis on EmailAttachments.
            Dim delivery = If(scope = "job", "SendMasterEmail", "EmailAttachments")
            If VdmMcpSchedulerDocument.Value(records, delivery) <> "True" Then add(path & ".AIAnalysis", "analysis_delivery_required", "AI analysis belongs to this scope's email delivery. Enable " & delivery & " and configure its email, or disable AIAnalysis.")
        End If
    End Sub

    Private Sub ValidateAnalysisFiles(scope As String, records As List(Of String), path As String, formats As IEnumerable(Of String), add As Action(Of String, String, String))
        ' Duplicates are removed first, since several outputs can yield the same format.
        Dim configuredFormats = formats.Distinct(StringComparer.Ordinal).ToArray()
        If configuredFormats.Length = 0 Then _
            add(path & ".AIAnalysis", "missing_analysis_exports", "Configure file exports for the existing scheduled analysis runtime. Job-level analysis uses executions included in the master email.")
        Dim codeInterpreter = catalog.Fields(scope & ":AnalysisBridgitSettings.CodeInterpreter").Read(records)
        ' Formats other than PDF, CSV, HTML and Text need CodeInterpreter=True. For example, {PDF,
        ' XLSX} without it adds an issue because of XLSX. Equals treats Nothing or a non-Boolean
        ' value as not enabled.
        If configuredFormats.Any(Function(item) Not {"PDF", "CSV", "HTML", "Text"}.Contains(item)) AndAlso Not Equals(codeInterpreter, True) Then
            add(path & ".AnalysisBridgitSettings.CodeInterpreter", "analysis_file_tool_required", "Enable CodeInterpreter to analyze workbook/Office/image exports through the existing native analysis runtime; otherwise those files are not supplied as direct input-file content.")
        End If
    End Sub

    ''' <summary>
    ''' For each enabled output, collects the supported formats whose first ||-separated field is
    ''' True. A combined export adds XLSX. For example, Details_Enabled=True with Details_PDF
    ''' starting True|| yields PDF.
    ''' </summary>
    Private Shared Function EnabledExportFormats(records As List(Of String)) As IEnumerable(Of String)
        Dim formats As New List(Of String)
        For Each output In VdmMcpSchedulerCatalog.Outputs
            If VdmMcpSchedulerDocument.Value(records, output & "_Enabled") = "True" Then
                For Each format In VdmMcpSchedulerCatalog.SupportedFormats(output)
                    If VdmMcpSchedulerDocument.Value(records, output & "_" & format).Split("||")(0) = "True" Then formats.Add(format)
                Next
            End If
        Next
        ' The list can hold duplicates, and callers remove them where that matters.
        If VdmMcpSchedulerDocument.Value(records, "CombinedExport_Enabled") = "True" Then formats.Add("XLSX")
        Return formats
    End Function

    Private Shared Sub ValidateDelivery(records As List(Of String), path As String, add As Action(Of String, String, String))
        ' Embedding the finished report needs both attachment email delivery and the
        ' FinishedReport output enabled.
        If VdmMcpSchedulerDocument.Value(records, "EmbedFR") = "True" Then
            If VdmMcpSchedulerDocument.Value(records, "EmailAttachments") <> "True" Then add(path & ".EmbedFR", "embedded_report_delivery_required", "Enable execution EmailAttachments and choose its profile to embed the Finished Report.")
            If VdmMcpSchedulerDocument.Value(records, "FinishedReport_Enabled") <> "True" Then add(path & ".EmbedFR", "embedded_report_required", "Enable the FinishedReport output and use a view with a saved Finished Report before embedding it.")
        End If
    End Sub

    Private Sub ValidateNativeSetup(records As List(Of String), source As VdmMcpSchedulerSource, path As String, add As Action(Of String, String, String))
        ' Post-process programs intentionally follow the saved VDM configuration model:
        ' each enabled program must have nonblank text, but this command is never executed by MCP.
        For Each program In {"Command", "PowerShell"}
            If VdmMcpSchedulerDocument.Value(records, "Enable" & program & "PostProcess") = "True" AndAlso String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, program & "Text")) Then
                add(path & "." & program & "Text", "missing_post_process_text", "Supply the native post-process text, or disable this post-process. It is saved only; MCP will not execute it.")
            End If
        Next
        ' VDM's native warehouse configuration consists of a connection profile and
        ' table names for the Details and Summary datasets. Database existence/permission
        ' cannot be tested safely by MCP, but the required setup fields should be complete.
        For Each dataset In {"Details", "Summary"}
            If VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & dataset) = "True" Then
                Dim connection = VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & dataset & "Connection")
                If String.IsNullOrWhiteSpace(connection) Then
                    add(path & ".DataWarehouse" & dataset & "Connection", "missing_warehouse_connection", "Select the destination connection profile for the existing native warehouse setup.")
                Else
                    ' An unapproved connection becomes an issue here instead of aborting the
                    ' execution's other checks.
                    Try : approve(connection) : Catch e As ModelContextProtocol.McpException : add(path & ".DataWarehouse" & dataset & "Connection", "unavailable_warehouse_connection", e.Message) : End Try
                End If
                If String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & dataset & "Table")) Then
                    add(path & ".DataWarehouse" & dataset & "Table", "missing_warehouse_table", "Specify the destination table name; no table lookup or write is performed during setup.")
                End If
                ' The view itself must contain the dataset that the warehouse setting names.
                If Not source.Components.Contains(dataset) Then add(path & ".DataWarehouse" & dataset, "missing_view_component", "The saved view has no " & dataset & " configuration.")
            End If
        Next
        If VdmMcpSchedulerDocument.Value(records, "Insights") = "True" Then
            Dim location = VdmMcpSchedulerDocument.Value(records, "InsightsDataLocation")
            ' The location must be fully qualified. A relative path and an empty value are both
            ' rejected.
            If String.IsNullOrWhiteSpace(location) OrElse Not Net48.IsPathFullyQualified(location) Then add(path & ".InsightsDataLocation", "missing_insights_location", "Supply the absolute Insights data location for the runner; MCP does not create or inspect it.")
            Dim duration As Integer
            ' An empty or non-numeric value fails TryParse and adds the same issue as a negative
            ' number.
            If Not Integer.TryParse(VdmMcpSchedulerDocument.Value(records, "InsightsDataDuration"), duration) OrElse duration < 0 Then add(path & ".InsightsDataDuration", "invalid_insights_duration", "Supply a nonnegative number of retention days, matching native Insights setup.")
        End If
        ' Printing needs the FinishedReport output enabled and a printer name that is not blank.
        If VdmMcpSchedulerDocument.Value(records, "FinishedReport_EnablePrint") = "True" Then
            If VdmMcpSchedulerDocument.Value(records, "FinishedReport_Enabled") <> "True" Then add(path & ".FinishedReport.Enabled", "printing_report_required", "Enable FinishedReport to use its configured print setup.")
            If String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, "FinishedReport_Printer")) Then add(path & ".FinishedReport.Printer", "missing_printer", "Specify the printer name available on the runner. Printer availability is not tested by MCP.")
        End If
    End Sub

    Private Sub ValidateEmail(records As List(Of String), enabledKey As String, profileKey As String, path As String, alert As Boolean, add As Action(Of String, String, String))
        If VdmMcpSchedulerDocument.Value(records, enabledKey) = "True" Then
            ' The profile is found by name without regard to case, among the profiles captured in
            ' the session configuration.
            Dim name = VdmMcpSchedulerDocument.Value(records, profileKey), profile = session.SchedulerEmailProfiles.FirstOrDefault(Function(item) String.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase))
            ' Without a usable profile the sender and recipient checks cannot run, so the method
            ' returns after a single issue.
            If profile Is Nothing Then add(path & "." & profileKey, "missing_email_profile", "Choose a configured profile from list_scheduler_email_profiles.") : Return
            If Not profile.MetadataAvailable Then add(path & "." & profileKey, "unverified_email_profile", "This profile's non-secret metadata could not be read. Review it in VDM.") : Return
            ' Alerts always use the profile's default recipients. Job delivery uses EmailTo and
            ' EmailCC, and execution delivery uses MailTo and MailCC.
            Dim recipients = If(alert, profile.DefaultRecipients, VdmMcpSchedulerDocument.Value(records, If(path = "job", "EmailTo", "MailTo"))), cc = VdmMcpSchedulerDocument.Value(records, If(path = "job", "EmailCC", "MailCC"))
            ' For execution attachment delivery only, an empty MailTo falls back to the profile
            ' defaults. The job master email never falls back.
            If Not alert AndAlso path <> "job" AndAlso recipients = "" Then recipients = profile.DefaultRecipients
            If Not ValidRecipients(profile.FromAddress) Then add(path & "." & profileKey, "invalid_sender", "The selected profile needs a valid sender.")
            If Not ValidRecipients(recipients) AndAlso (path <> "job" OrElse recipients <> "" OrElse Not ValidRecipients(cc)) Then add(path & ".EmailTo", "missing_recipients", If(path = "job", "Master email requires explicit EmailTo or EmailCC; the native master sender does not use profile default recipients.", "Choose valid recipients. Success/failure alerts always use profile default recipients; attachment delivery can use EmailTo or profile defaults."))
            ' Alert scopes skip the CC check, since alerts take their recipients from the profile.
            If Not alert AndAlso cc <> "" AndAlso Not ValidRecipients(cc) Then add(path & ".EmailCC", "invalid_recipients", "Supply valid CC addresses separated by semicolons.")
        End If
    End Sub

    Private Shared Function ValidRecipients(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Try
            For Each address In text.Split(";"c)
                Dim parsed = New Net.Mail.MailAddress(address.Trim())
            Next
            Return True
        Catch ex As FormatException
            Return False
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    Private Sub ValidateExports(records As List(Of String), source As VdmMcpSchedulerSource, path As String, destinations As HashSet(Of String), add As Action(Of String, String, String), warnings As List(Of String))
        ' Option effects are computed with no output or format filter, so every configured export
        ' option is considered.
        For Each effect In catalog.OptionEffects(records, Nothing, Nothing)
            If effect.Conflict Then
                add(path & "." & effect.Path, "incompatible_raw_data_formatting", effect.Reason & " Set RawDataMode=false to retain formatting, or set this option to " & effect.EffectiveValue.ToString() & ".")
            Else
                ' A non-conflicting change of the effective value is reported as non-blocking.
                warnings.Add(path & "." & effect.Path & ": " & effect.Reason & " Configured value: " & effect.ConfiguredValue.ToString() & "; effective value: " & effect.EffectiveValue.ToString() & ".")
            End If
        Next
        ' CombinedExport is not in Outputs and is handled here along with them.
        For Each output In VdmMcpSchedulerCatalog.Outputs.Concat({"CombinedExport"})
            If VdmMcpSchedulerDocument.Value(records, output & "_Enabled") <> "True" Then Continue For
            Dim exportPath = path & "." & output, fileName = VdmMcpSchedulerDocument.Value(records, output & "_FileName"), directory = VdmMcpSchedulerDocument.Value(records, output & "_ExportLocation")
            ' A combined export always writes a file. Any other output writes only if at least one
            ' format's first field is True.
            Dim writes = output = "CombinedExport" OrElse VdmMcpSchedulerCatalog.Formats.Any(Function(item) VdmMcpSchedulerDocument.Value(records, output & "_" & item).Split("||")(0) = "True")
            ' The base name may be at most 120 characters, must contain no invalid file-name
            ' characters and must not end with a dot.
            If writes AndAlso (String.IsNullOrWhiteSpace(fileName) OrElse fileName.Length > 120 OrElse fileName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse fileName.EndsWith(".", StringComparison.Ordinal)) Then add(exportPath & ".FileName", "missing_filename", "Choose a valid output base filename; the native exporter appends the extension.")
            ' FinishedReport needs a directory even when it only prints or embeds.
            If writes OrElse output = "FinishedReport" Then
                If String.IsNullOrWhiteSpace(directory) OrElse Not Net48.IsPathFullyQualified(directory) Then add(exportPath & ".ExportLocation", "missing_output_directory", "Specify the absolute directory accessible to the scheduler runner. Native Finished Report setup needs it even for printing/embedding; MCP does not create or test it.")
            End If
            ' Every single output must exist in the source view. The combined workbook checks its
            ' sheets separately below.
            If output <> "CombinedExport" AndAlso Not source.Components.Contains(output) Then add(exportPath, "missing_view_component", "The source view has no saved configuration for " & output)
            If VdmMcpSchedulerDocument.Value(records, output & "_AddDateBefore") = "True" OrElse VdmMcpSchedulerDocument.Value(records, output & "_AddDateAfter") = "True" Then
                Dim dateFormat = VdmMcpSchedulerDocument.Value(records, output & "_DateFormat")
                If String.IsNullOrWhiteSpace(dateFormat) Then
                    add(exportPath & ".DateFormat", "missing_date_format", "Supply the native date-stamp format, for example yyyyMMdd.")
                Else
                    Try
                        ' Formats a fixed sample date to test the pattern. An invalid pattern
                        ' throws FormatException, and a pattern such as yyyy/MM/dd produces
                        ' 2026/01/02, whose / is not allowed in a file name.
                        Dim formattedDate = New DateTime(2026, 1, 2).ToString(dateFormat, Globalization.CultureInfo.InvariantCulture)
                        If formattedDate.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then Throw New FormatException()
                    Catch ex As FormatException
                        add(exportPath & ".DateFormat", "invalid_date_format", "Date format must produce filename-safe text.")
                    End Try
                End If
            End If
            Dim formats As New List(Of String)
            If output = "CombinedExport" Then
                formats.Add("XLSX")
                ' These names/order entries are combined-workbook definitions, not
                ' unsupported single-output scope. They remain distinct from ordinary
                ' Details/Summary/Pivot/... exports and must not use their catalogue rules.
                Dim sheets = {"Details", "Summary", "Pivot", "Chart"}.Where(Function(component) VdmMcpSchedulerDocument.Value(records, "CombinedExport_" & component) = "True").ToArray()
                Dim order = VdmMcpSchedulerDocument.Value(records, "CombinedExport_Order").Split("||", StringSplitOptions.RemoveEmptyEntries)
                ' Order must name Details, Summary, Pivot and Chart exactly once each, for example
                ' Details||Summary||Pivot||Chart, and at least one sheet must be selected.
                If sheets.Length = 0 OrElse order.Length <> 4 OrElse order.Distinct(StringComparer.Ordinal).Count() <> order.Length OrElse {"Details", "Summary", "Pivot", "Chart"}.Except(order, StringComparer.Ordinal).Any() Then
                    add(exportPath & ".Order", "missing_sheet_order", "Choose combined components and set Order to their desired sequence; the adapter retains the four native order entries while inclusion flags select exported sheets.")
                End If
                For Each component In sheets
                    ' Only the selected sheets must exist in the source view.
                    If Not source.Components.Contains(component) Then add(exportPath & "." & component, "missing_view_component", "The view has no saved " & component & " configuration for this combined workbook.")
                Next
            Else
                For Each format In VdmMcpSchedulerCatalog.Formats
                    Dim value = VdmMcpSchedulerDocument.Value(records, output & "_" & format).Split("||")
                    If value(0) = "True" Then
                        ' A format that is enabled but unsupported adds an issue and is skipped,
                        ' so it never adds an extension.
                        If Not VdmMcpSchedulerCatalog.SupportedFormats(output).Contains(format) Then
                            add(exportPath & "." & format, "unsupported_export_format", "VDM's native scheduler has no active exporter for this output/format. Disable it and choose a supported format from get_scheduler_capabilities.")
                            Continue For
                        End If
                        ' The extension is the image type from field 2 for Image, txt for Text,
                        ' and the format name for every other format.
                        formats.Add(If(format = "Image", value.ElementAtOrDefault(2), If(format = "Text", "txt", format)))
                        Dim imageFields = catalog.Fields.Values.Where(Function(item) item.Output = output AndAlso item.Format = format AndAlso item.Index >= 0).ToArray()
                        ' The stored field count must match the catalog's definition. Otherwise
                        ' the remaining checks for this format are skipped, since fixed indexes
                        ' would read the wrong fields.
                        If imageFields.Any(Function(item) VdmMcpSchedulerDocument.Value(records, item.Record).Split("||").Length <> item.FieldCount) Then
                            add(exportPath & "." & format, "legacy_export_layout", "This export uses an older or incomplete native option layout. Resave it in VDM before editing/saving through MCP.")
                            Continue For
                        End If
                        For Each imageField In imageFields.Where(Function(item) item.IsImageFormat)
                            Dim savedFormat = TryCast(imageField.Read(records), String)
                            ' A saved image format must be one of the field's choices, compared
                            ' without regard to case.
                            If Not imageField.Choices().Contains(savedFormat, StringComparer.OrdinalIgnoreCase) Then add(path & "." & imageField.Path, "invalid_image_format", "Choose a supported native image format from get_scheduler_capabilities; an unknown saved format must not silently fall back to PNG.")
                        Next
                        ' These indexes apply only to the full XLSX layout: 29 is the sheet name,
                        ' 17 the export mode and 18 the export type.
                        If format = "XLSX" AndAlso value.Length >= 43 Then
                            If value(29).Length > 31 OrElse value(29).IndexOfAny("[]:*?/\".ToCharArray()) >= 0 Then add(exportPath & ".XLSX.Options.SheetName", "invalid_sheet_name", "Worksheet names must be at most 31 characters without []:*?/\.")
                            Dim xlsxMode = System.Enum.Parse(GetType(DevExpress.XtraPrinting.XlsxExportMode), value(17)).ToString()
                            Dim exportType = System.Enum.Parse(GetType(DevExpress.Export.ExportType), value(18)).ToString()
                            ' AndAlso binds more tightly than OrElse, so a mode other than
                            ' SingleFile fails when the export type is not WYSIWYG, or when a grid
                            ' output lacks UsePreviewExport=True.
                            If xlsxMode <> "SingleFile" AndAlso (exportType <> "WYSIWYG" OrElse New String() {"Details", "Summary", "Pivot"}.Contains(output) AndAlso VdmMcpSchedulerDocument.Value(records, output & "_UsePreviewExport") <> "True") Then
                                add(exportPath & ".XLSX.Options.ExportMode", "incompatible_export_mode", "Page-based XLSX export requires ExportType=WYSIWYG and, for grid outputs, UsePreviewExport=true. Otherwise choose SingleFile.")
                            End If
                        ElseIf format = "XLS" Then
                            ' In the XLS layout, 11 is the sheet name and 2 the export mode. The
                            ' sheet-name rule is the same as for XLSX.
                            If value(11).Length > 31 OrElse value(11).IndexOfAny("[]:*?/\".ToCharArray()) >= 0 Then add(exportPath & ".XLS.Options.SheetName", "invalid_sheet_name", "Worksheet names must be at most 31 characters without []:*?/\.")
                            Dim xlsMode = System.Enum.Parse(GetType(DevExpress.XtraPrinting.XlsExportMode), value(2)).ToString()
                            If xlsMode <> "SingleFile" AndAlso New String() {"Details", "Summary", "Pivot"}.Contains(output) AndAlso VdmMcpSchedulerDocument.Value(records, output & "_UsePreviewExport") <> "True" Then add(exportPath & ".XLS.Options.ExportMode", "incompatible_export_mode", "Page-based XLS grid exports require UsePreviewExport=true.")
                        End If
                    End If
                Next
                If formats.Count = 0 Then
                    ' FinishedReport with printing or embedding needs no file format, and Continue
                    ' For also skips the collision check.
                    If output = "FinishedReport" AndAlso (VdmMcpSchedulerDocument.Value(records, "FinishedReport_EnablePrint") = "True" OrElse VdmMcpSchedulerDocument.Value(records, "EmbedFR") = "True") Then Continue For
                    add(exportPath, "missing_export_format", "Enable a supported file format, or use native Finished Report printing/embedding setup.")
                End If
            End If
            For Each ext In formats
                ' Trailing slashes are removed so that C:\Out and C:\Out\ give the same key. Two
                ' exports of Sales as PDF there collide, since the set ignores case.
                Dim id = directory.TrimEnd("\"c, "/"c) & "\" & fileName & "." & ext
                If Not destinations.Add(id) Then add(exportPath & ".FileName", "output_collision", "Two enabled exports target the same base filename/location/format. Choose distinct names to avoid runtime overwrites.")
            Next
        Next
    End Sub

    Private Shared Function WithExtension(name As String) As String
        ' A null name passes through unchanged, and a name already ending in .vdmj gets no second
        ' suffix.
        If name Is Nothing OrElse name.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase) Then Return name
        Return name & ".vdmj"
    End Function

    Private Shared Function JobName(name As String) As String
        TextValue(name, 120)
        ' GetFileName differs from the input when directories are present, so a\b is rejected. A
        ' trailing dot and reserved characters are also rejected.
        If IO.Path.GetFileName(name) <> name OrElse name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse name.EndsWith(".", StringComparison.Ordinal) Then
            Throw New ModelContextProtocol.McpException("Supply a job filename without directories or reserved characters.")
        End If
        ' Weekly.vdmj becomes Weekly. Other names are returned as given.
        Return If(name.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase), IO.Path.GetFileNameWithoutExtension(name), name)
    End Function

    Private Shared Sub TextValue(value As String, length As Integer)
        ' Rejects empty or padded text, anything longer than the limit, the !! record delimiter,
        ' NUL and line breaks. The records shown here are !!Key!!value lines, so any of these
        ' would corrupt them.
        If String.IsNullOrWhiteSpace(value) OrElse value.Length > length OrElse value <> value.Trim() OrElse value.Contains("!!", StringComparison.Ordinal) OrElse value.IndexOfAny({ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then
            Throw New ModelContextProtocol.McpException("Supply nonempty single-line text within native format limits.")
        End If
    End Sub
End Class
