' Manages per-conversation drafts of native scheduler job definitions: creating or opening them,
' adding views and executions, applying settings, validating them and saving them, all through
' RunAsync. Each request passes through a single-slot semaphore, an access check against the
' session's scheduler access level and a caller-supplied verify callback before it is dispatched.
' Drafts live in a dictionary keyed by draft id and guarded by SyncLock. Edits are made on a clone
' and committed with a fresh revision GUID, so callers must echo the current revision to change,
' validate or save a draft. Validation collects path-coded issues and warnings across job, view
' and execution records. Option Compare Text makes every = and <> string comparison in this file
' ignore case, including the many "True" and "False" flag checks.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Threading
Imports DevExpress.Export
Imports ModelContextProtocol
Imports System.Text.Json
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitSchedulerJobService
    ''' <summary>
    ''' Runtime configuration that supplies the access level, the job and view root directories and
    ''' the captured email profiles; it is read throughout and never replaced.
    ''' </summary>
    Private ReadOnly session As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Created only when scheduler access is not Off, so it stays Nothing otherwise; members that
    ''' read it rely on access having been checked first.
    ''' </summary>
    Private ReadOnly catalog As VdmMcpSchedulerCatalog
    ''' <summary>
    ''' Callback given a connection profile name. ValidateNativeSetup treats an McpException from it
    ''' as an unavailable connection, and elsewhere such an exception aborts the current operation
    ''' or execution check.
    ''' </summary>
    Private ReadOnly approve As Action(Of String)
    ''' <summary>
    ''' Callback taking a connection id and SQL text; Validation hands it view query SQL whose
    ''' parameter references were rewritten to NULL.
    ''' </summary>
    Private ReadOnly validateQuery As Action(Of String, String)
    ''' <summary>
    ''' Serializes RunAsync calls, so at most one operation reads, validates or replaces drafts at a
    ''' time; Clear and DraftSummaries bypass it and rely only on the dictionary lock.
    ''' </summary>
    Private ReadOnly gate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Keyed by draft Id with ordinal comparison; the dictionary also serves as the lock object
    ''' that guards the active flag.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, VdmMcpSchedulerDocument)(StringComparer.Ordinal)
    ''' <summary>
    ''' Set to False by Clear and never set back in this class, so after Clear every RequireAccess
    ''' call throws and no draft can be added or committed.
    ''' </summary>
    Private active As Boolean = True

    Friend Sub New(configuration As VdmMcpRuntimeConfiguration, approveProfile As Action(Of String), validateProfileQuery As Action(Of String, String))
        session = configuration
        approve = approveProfile
        validateQuery = validateProfileQuery
        If session.SchedulerAccess <> VdmMcpSchedulerAccess.Off Then catalog = New VdmMcpSchedulerCatalog()
    End Sub

    ''' <summary>
    ''' Empties the drafts and disables this instance under the same lock that RequireAccess reads,
    ''' so an operation already in progress fails at its final commit check instead of storing a
    ''' draft into the emptied dictionary.
    ''' </summary>
    Friend Sub Clear()
        SyncLock drafts : active = False : drafts.Clear() : End SyncLock
    End Sub

    ''' <summary>
    ''' manage True demands the Manage level and False demands Browse, using the enum's numeric
    ''' order. The session check runs under the drafts lock; callers that already hold that lock
    ''' re-enter it, because SyncLock is reentrant for the same thread.
    ''' </summary>
    Private Sub RequireAccess(manage As Boolean)
        SyncLock drafts
            If Not active Then Throw New McpException("The Bridgit job-authoring session changed. Reopen/create the draft in the current conversation.")
        End SyncLock
        ' Raised after the session check, so a cleared instance always reports the session change
        ' rather than the access message.
        If session.SchedulerAccess < If(manage, VdmMcpSchedulerAccess.Manage, VdmMcpSchedulerAccess.Browse) Then Throw New McpException("Job authoring is unavailable in this captured desktop context.")
    End Sub

    ''' <summary>
    ''' The workflow list is the name field of each tool definition, so it tracks whatever
    ''' BridgitSchedulerTools exposes. The result is an anonymous object whose property names become
    ''' the JSON keys when serialized.
    ''' </summary>
    Private Shared Function JobToolset() As Object
        Return New With {.purpose = "Native desktop job authoring and saving only; no calendar or execution.",
            .workflow = BridgitSchedulerTools.Definitions().Select(Function(item) CStr(item("name"))).ToArray(),
            .parameters = "Preserved native definitions, fixed scalar/list inputs, named variable-filter choices, exact native runtime tokens and explicit local current/default inputs. Values remain local. No lookup SQL is run during setup.",
            .unavailable_setup = {"Calendar scheduling/activation/run-now", "New email profiles/authentication editing", "Structured query/View-of-Views sources and Gauge export", "Implicit lookup or SQL-default execution"}}
    End Function
    ''' <summary>
    ''' Walks a serialized capability tree recursively and rewrites it in place: job_toolset values
    ''' are replaced, matching dependency strings are reworded, and export_date_value guidance gains
    ''' discovery fields. Every other non-null member and array item is visited. Nodes that were
    ''' replaced or rewritten are not descended into. The same node that was passed in is returned.
    ''' </summary>
    Private Shared Function DesktopCapabilities(node As JsonNode) As JsonNode
        If TypeOf node Is JsonObject Then
            Dim item = node.AsObject()
            ' Key names are copied to an array first because assigning item(name) while
            ' enumerating the JsonObject itself would invalidate the enumerator.
            For Each name In item.Select(Function([property]) [property].Key).ToArray()
                If name = "job_toolset" Then
                    item(name) = JsonSerializer.SerializeToNode(JobToolset())
                ElseIf name = "dependencies" Then
                    ' AsArray requires the dependencies member to be a JSON array; another node
                    ' type makes it throw.
                    Dim values = item(name).AsArray()
                    For index = 0 To values.Count - 1
                        ' Only entries that begin with this exact prefix (ordinal comparison) are
                        ' replaced; all other dependency strings stay as serialized.
                        If CStr(values(index)).StartsWith("DateValue supports native ", StringComparison.Ordinal) Then values(index) = "DateValue supports native single-date tokens beyond its @Date default. Discover native_runtime_rule_patterns with get_scheduler_context; ranges are not a single DateValue. Parameter reserved-mode inputs preserve native runtime tokens without evaluating today's date. Parameter inputs and lookup/default SQL remain local; native definitions are preserved."
                    Next
                ElseIf name = "value_guidance" AndAlso TypeOf item(name) Is JsonObject AndAlso CStr(item(name)("context")) = "export_date_value" Then
                    item(name)("discovery_tool") = "get_scheduler_context"
                    item(name)("note") = "@Date is the default, not the only supported value. Discover native_runtime_rule_patterns with get_scheduler_context. Use native single-date tokens; resolution occurs when the native job runs."
                ElseIf item(name) IsNot Nothing Then
                    DesktopCapabilities(item(name))
                End If
            Next
        ElseIf TypeOf node Is JsonArray Then
            For Each child In node.AsArray()
                If child IsNot Nothing Then DesktopCapabilities(child)
            Next
        End If
        Return node
    End Function

    ''' <summary>
    ''' Builds guidance from the scheduler agent prompt, the access level in lower case, the toolset
    ''' and both root directories. The false flags report that producing it ran nothing.
    ''' </summary>
    Private Function Instructions() As Object
        Return New With {.scheduler_agent = ReportBuilderPromptCatalog.BridgitSchedulerAgent(), .access = session.SchedulerAccess.ToString().ToLowerInvariant(), .job_toolset = JobToolset(),
            .milestone = "These tools author native job definitions. Calendar scheduling, activation and run-now are outside this job-authoring capability. No calendar tools are exposed.",
            .job_root = session.SchedulerJobRoot, .view_root = session.SchedulerViewRoot,
            .runtime_analysis_invoked = False, .sql_executed = False, .email_sent = False, .scheduled = False}
    End Function

    ''' <summary>
    ''' Registers a newly created or opened draft. The access check, the 20-draft cap and the insert
    ''' share one lock, so Clear cannot slip in between them. Dictionary.Add throws if a draft with
    ''' the same Id is already present. The description is built after the lock is released.
    ''' </summary>
    Private Function AddDraft(draft As VdmMcpSchedulerDocument) As Object
        SyncLock drafts
            RequireAccess(False)
            If drafts.Count >= 20 Then Throw New McpException("This conversation has 20 job drafts. Start a new chat to create more drafts.")
            drafts.Add(draft.Id, draft)
        End SyncLock
        Return Describe(draft)
    End Function
    Friend Function DraftSummaries() As Object()
        ' ToArray materializes the snapshot before the lock is left, so callers never enumerate
        ' the live dictionary.
        SyncLock drafts : Return drafts.Values.Select(Function(item) New With {.job_id = item.Id, .expected_revision = item.Revision, .job_name = item.Name}).ToArray() : End SyncLock
    End Function

    ''' <summary>
    ''' Catalog fields are keyed as scope, a colon and the field path, for example "job:" followed
    ''' by the path; an unknown key returns False. It reads catalog directly, so it needs an
    ''' instance whose session access is not Off.
    ''' </summary>
    Friend Function IsSecretSetting(scope As String, path As String) As Boolean
        Dim field As VdmMcpSchedulerField = Nothing
        Return catalog.Fields.TryGetValue(scope & ":" & path, field) AndAlso field.IsSecret
    End Function

    ''' <summary>
    ''' Hands out a clone only when expectedRevision matches the stored draft. The native editor
    ''' then works on the exact revision the caller last read and cannot alter the stored draft.
    ''' </summary>
    Friend Function EditorDocument(jobId As String, expectedRevision As String) As VdmMcpSchedulerDocument
        RequireAccess(False)
        Dim draft = GetDraft(jobId)
        If draft.Revision <> expectedRevision Then Throw New McpException("The job draft changed before native presentation. Read its current revision again.")
        Return draft.Clone()
    End Function

    ''' <summary>
    ''' Resolves the view and execution inside a draft at the given revision, loads the saved source
    ''' view with the execution's connection profile, and returns that source together with the
    ''' execution's raw parameter records split into fields.
    ''' </summary>
    Friend Function ParameterInputMetadata(jobId As String, revision As String, viewId As String, executionId As String) As (Source As BridgitSchedulerSource, Definitions As List(Of String()))
        Dim draft = GetDraft(jobId)
        If draft.Revision <> revision Then Throw New McpException("The job revision changed. Read the draft again before collecting local input.")
        Dim view = FindView(draft, viewId), run = FindExecution(view, executionId)
        Dim source = ReadSource(RelativeView(view), VdmMcpSchedulerDocument.Value(run.Records, "ConnectionProfileName"))
        ' "!!Parameter!!" is 13 characters, so Substring(13) drops the marker. The rest is split
        ' on "!!" with empty entries kept, so field positions stay fixed; for example
        ' "!!Parameter!!Region!!!!x" gives {"Region", "", "x"}.
        Return (source, run.Records.Where(Function(line) line.StartsWith("!!Parameter!!", StringComparison.Ordinal)).Select(Function(line) line.Substring(13).Split({"!!"}, StringSplitOptions.None)).ToList())
    End Function

    ''' <summary>
    ''' Returns the stored instance, not a copy, so callers that mutate must work on a clone.
    ''' </summary>
    Private Function GetDraft(id As String) As VdmMcpSchedulerDocument
        SyncLock drafts
            Dim found As VdmMcpSchedulerDocument = Nothing
            ' A Nothing id is rejected before TryGetValue because a dictionary lookup throws on a
            ' null key; both cases give the same message.
            If id Is Nothing OrElse Not drafts.TryGetValue(id, found) Then Throw New McpException("Job draft is unavailable in this conversation.")
            Return found
        End SyncLock
    End Function
    ''' <summary>
    ''' Ids are compared with =, so Option Compare Text makes the lookup ignore case; a miss raises
    ''' an McpException that names view_id.
    ''' </summary>
    Private Shared Function FindView(draft As VdmMcpSchedulerDocument, id As String) As VdmMcpSchedulerView
        Dim found = draft.Views.FirstOrDefault(Function(item) item.Id = id)
        If found Is Nothing Then Throw New McpException("Unknown view_id in this job draft.")
        Return found
    End Function
    ''' <summary>
    ''' Same lookup rule as FindView, applied to one view's executions.
    ''' </summary>
    Private Shared Function FindExecution(view As VdmMcpSchedulerView, id As String) As VdmMcpSchedulerExecution
        Dim found = view.Executions.FirstOrDefault(Function(item) item.Id = id)
        If found Is Nothing Then Throw New McpException("Unknown execution_id in this job view.")
        Return found
    End Function
    ''' <summary>
    ''' A rooted View value is turned into a path relative to the view root, so the root plus
    ''' "Sales\Q1.vdm" becomes "Sales\Q1.vdm"; a relative value passes through unchanged. ReadSource
    ''' resolves names against that same root.
    ''' </summary>
    Private Function RelativeView(view As VdmMcpSchedulerView) As String
        Dim value = VdmMcpSchedulerDocument.Value(view.Records, "View")
        Return If(Path.IsPathRooted(value), Net48.GetRelativePath(session.SchedulerViewRoot, value), value)
    End Function
    ''' <summary>
    ''' Every source read passes the approve callback along with the connection id.
    ''' </summary>
    Private Function ReadSource(name As String, connectionId As String) As BridgitSchedulerSource
        Return BridgitSchedulerSource.Read(session.SchedulerViewRoot, name, connectionId, approve)
    End Function
    ''' <summary>
    ''' Builds the response for one draft. Without a request every view and execution is included. A
    ''' request's ViewId and ExecutionId narrow the lists, and its Output and Format choose which
    ''' detailed export settings and option effects the catalog reports. Each level's settings come
    ''' from catalog.ReadSettings for that scope.
    ''' </summary>
    Private Function Describe(draft As VdmMcpSchedulerDocument, Optional request As VdmMcpSchedulerRequest = Nothing) As Object
        Return New With {.job_id = draft.Id, .expected_revision = draft.Revision, .job_name = draft.Name, .job_toolset = JobToolset(), .source_revision = draft.SourceRevision, .settings = catalog.ReadSettings("job", draft.Records, Nothing, Nothing),
            .views = draft.Views.Where(Function(view) request?.ViewId Is Nothing OrElse view.Id = request.ViewId).Select(Function(view) New With {.view_id = view.Id, .view_name = RelativeView(view), .source_revision = view.SourceRevision, .settings = catalog.ReadSettings("view", view.Records, Nothing, Nothing),
                .executions = view.Executions.Where(Function(run) request?.ExecutionId Is Nothing OrElse run.Id = request.ExecutionId).Select(Function(run) New With {.execution_id = run.Id, .settings = catalog.ReadSettings("execution", run.Records, request?.Output, request?.Format), .exports = catalog.ExportSummary(run.Records), .parameters = BridgitSchedulerSource.DescribeParameters(run.Records), .export_option_effects = catalog.DescribeOptionEffects(run.Records, request?.Output, request?.Format), .untouched_native_records_preserved = True}).ToArray()}).ToArray(),
            .sql_executed = False, .email_sent = False, .scheduled = False, .displayed_in_vdm = False, .runtime_analysis_invoked = False,
            .next_step = "Summary includes general settings and configured export outputs. Request get_scheduler_job with view_id/execution_id/output/format for exact current export options before editing them; use get_scheduler_capabilities for choices and validate_scheduler_job for missing requirements."}
    End Function
    ''' <summary>
    ''' Maps raw parameter fields by position: 0 is the name with '?' trimmed, 1 kind, 2 dynamic, 3
    ''' a saved default when nonempty, 6 native type, 8 description, 12 variable filter and 16
    ''' required. Flags count as set only when the field equals "True", matched without case.
    ''' </summary>
    Private Shared Function DescribeSource(source As BridgitSchedulerSource) As Object
        Return New With {.view_name = Path.GetFileName(source.Document.SavedPath), .source_revision = source.Document.Revision, .components_with_saved_configuration = source.Components, .queries = source.Queries,
            .variable_filters = source.VariableFilters.Select(Function(item) New With {.name = item.Key, .statement = item.Value}).ToArray(),
            .parameters = source.Parameters.Select(Function(fields) New With {.name = fields(0).Trim("?"c), .native_type = fields(6), .kind = fields(1), .required = fields(16) = "True", .description = fields(8), .has_saved_default = fields(3) <> "", .dynamic = fields(2) = "True", .variable_filter = fields(12) = "True"}).ToArray(),
            .sql_executed = False, .note = "Saved layout/configuration metadata only; export results and runner access have not been tested."}
    End Function

    ''' <summary>
    ''' Checks a draft without changing it. Issues block saving and warnings do not. Job-level
    ''' checks run first, then each view and execution in order, then job-wide totals. The
    ''' destinations set is shared by every execution so output collisions are found across the
    ''' whole job, and masterFormats gathers export formats from executions that feed the master
    ''' email.
    ''' </summary>
    Private Function Validation(draft As VdmMcpSchedulerDocument, token As CancellationToken) As BridgitSchedulerValidation
        Dim result As New BridgitSchedulerValidation() With {.JobId = draft.Id, .ExpectedRevision = draft.Revision}
        ' Each issue is an anonymous object with path, code and message members, in that order.
        Dim add As Action(Of String, String, String) = Sub(path, code, message) result.Issues.Add(New With {path, code, message})
        If draft.Views.Count = 0 Then add("views", "missing_view", "Add at least one saved view.")
        ValidateAnalysis("job", draft.Records, "job", add)
        ValidateEmail(draft.Records, "SendMasterEmail", "Email", "job", False, add)
        Dim executionCount = 0
        Dim masterFormats As New List(Of String)()
        Dim destinations As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each view In draft.Views
            ' Cancellation is checked per view and per execution; the resulting
            ' OperationCanceledException propagates out instead of becoming an issue.
            token.ThrowIfCancellationRequested() : Dim prefix = $"views[{view.Id}]"
            If view.Executions.Count = 0 Then add($"{prefix}.executions", "missing_execution", "Add at least one execution for this view.")
            ' Scoped to one view, so equal execution names in different views are allowed; the
            ' comparison ignores case.
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each run In view.Executions
                token.ThrowIfCancellationRequested() : Dim executionPath = $"{prefix}.executions[{run.Id}]"
                ' Analysis fields are checked for every execution, but the delivery rule applies
                ' only when both the view and the execution are enabled. Any Enabled value other
                ' than "False" (in any case) counts as enabled.
                ValidateAnalysis("execution", run.Records, executionPath, add, VdmMcpSchedulerDocument.Value(view.Records, "Enabled") <> "False" AndAlso VdmMcpSchedulerDocument.Value(run.Records, "Enabled") <> "False")
                ' Duplicate names are reported even for disabled executions, because this check
                ' runs before the disabled skip below.
                If Not names.Add(VdmMcpSchedulerDocument.Value(run.Records, "JobName")) Then add(executionPath & ".JobName", "duplicate_name", "Execution names must be unique within a view.")
                ' Disabled executions skip everything after this point, so they add nothing to
                ' executionCount, to the master email formats or to the output collision set.
                If VdmMcpSchedulerDocument.Value(view.Records, "Enabled") = "False" OrElse VdmMcpSchedulerDocument.Value(run.Records, "Enabled") = "False" Then Continue For
                ' Counting and format collection happen before the Try, so an execution whose
                ' later checks throw still counts as enabled and still contributes its formats.
                executionCount += 1 : If VdmMcpSchedulerDocument.Value(run.Records, "IncludeInJobEmail") = "True" Then masterFormats.AddRange(EnabledExportFormats(run.Records))
                ' Any McpException thrown below becomes one invalid_configuration issue at the
                ' execution path. The checks after the throw are skipped for this execution only,
                ' and the loop moves on to the next one.
                Try
                    TextValue(VdmMcpSchedulerDocument.Value(run.Records, "JobName"), 120)
                    Dim profile = VdmMcpSchedulerDocument.Value(run.Records, "ConnectionProfileName") : approve(profile)
                    ' The source is read with the execution's own profile, and
                    ' ValidateDefinitionSql checks the view's definitions through validateQuery.
                    Dim source = ReadSource(RelativeView(view), profile) : source.ValidateDefinitionSql(profile, validateQuery)
                    ' A recorded source revision means the view file was read when it was added;
                    ' if the saved file's revision differs now, this execution fails. A Nothing
                    ' revision skips the check.
                    If view.SourceRevision IsNot Nothing AndAlso view.SourceRevision <> source.Document.Revision Then Throw New McpException("The saved source view changed after it was added. Reopen the job or remove/re-add the view before saving.")
                    Dim definedParameterNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each item In run.Records.Where(Function(line) line.StartsWith("!!Parameter!!", StringComparison.Ordinal))
                        Dim parts = item.Substring("!!Parameter!!".Length).Split({"!!"}, StringSplitOptions.None)
                        ' Definition and ValidateParameterValue may throw, which ends this
                        ' execution's checks through the catch below.
                        Dim parameter = BridgitSchedulerSource.Definition(parts, True)
                        BridgitSchedulerSource.ValidateParameterValue(parts)
                        ' A repeated name, ignoring case, aborts the remaining checks for this
                        ' execution instead of being recorded as a plain issue.
                        If Not definedParameterNames.Add(parameter.Name) Then Throw New McpException("Duplicate execution parameter: " & parameter.Name)
                        ' An empty field 20 means no value is stored. Only required parameters
                        ' that ParameterApplies reports for this execution are flagged.
                        If parts(20) = "" AndAlso parameter.Required AndAlso BridgitSchedulerSource.ParameterApplies(run.Records, parts) Then add($"{executionPath}.parameters.{parameter.Name}", "missing_parameter_value", $"Supply a value or explicit native runtime rule for {parameter.Name}. Use explicit input, a native reserved token or locally collected current values; values are not returned to the model.")
                    Next
                    ' Checks the other direction: every view parameter must exist in the execution
                    ' with the same data type. The '?' is trimmed for the name set but kept when
                    ' matching the raw record prefix, which ignores case.
                    For Each viewParameter In source.Parameters
                        If Not definedParameterNames.Contains(viewParameter(0).Trim("?"c)) Then add($"{executionPath}.parameters", "parameter_mismatch", "The execution is missing a parameter defined by its saved view: " & viewParameter(0))
                        Dim executionParameter = run.Records.FirstOrDefault(Function(line) line.StartsWith("!!Parameter!!" & viewParameter(0) & "!!", StringComparison.OrdinalIgnoreCase))
                        If executionParameter IsNot Nothing Then
                            Dim expectedType = BridgitSchedulerSource.Definition(viewParameter, False).DataType
                            If BridgitSchedulerSource.Definition(executionParameter.Substring("!!Parameter!!".Length).Split({"!!"}, StringSplitOptions.None), True).DataType <> expectedType Then add($"{executionPath}.parameters.{viewParameter(0)}", "parameter_type_mismatch", "The execution parameter type differs from the current saved view.")
                        End If
                    Next
                    ' The count comparison catches execution parameters that the view no longer
                    ' defines, which the loop above cannot see. With two view parameters and three
                    ' execution parameters, this is reported even when both view parameters
                    ' matched.
                    If definedParameterNames.Count <> source.Parameters.Count Then add($"{executionPath}.parameters", "parameter_mismatch", "Execution parameter definitions must match the saved view exactly.")
                    ' Only a view with exactly one query must match the execution's profile; views
                    ' with several queries are not compared here.
                    If source.Queries.Count = 1 AndAlso Not String.Equals(source.Queries(0).ConnectionId, profile, StringComparison.OrdinalIgnoreCase) Then add($"{executionPath}.ConnectionProfileName", "connection_conflict", "The saved query explicitly selects a different profile. Choose that query's actual approved connection or save a view configured for the requested profile.")
                    For Each viewQuery In source.Queries
                        ' Parameter references are replaced with NULL so the SQL can be checked
                        ' without values. MDS queries have their connection approved and then pass
                        ' the MDS policy; other queries go to validateQuery with the query's own
                        ' connection id.
                        Dim exampleSql = VdmMcpParameterService.Rewrite(viewQuery.Sql, Function(name) "NULL") : If viewQuery.IsMdsQuery Then approve(viewQuery.ConnectionId) : VdmMcpSqlPolicy.ValidateMdsQuery(exampleSql) Else validateQuery(viewQuery.ConnectionId, exampleSql)
                        ' Each reference that is not among the execution's parameter names becomes
                        ' its own undefined_parameter issue.
                        For Each name In VdmMcpParameterService.References(viewQuery.Sql).Where(Function(item) Not definedParameterNames.Contains(item)) : add($"{executionPath}.parameters.{name}", "undefined_parameter", "Define this SQL parameter in the saved view before configuring executions.") : Next
                    Next

                    ' Iterates a list of feature flags; only Gauge_Enabled is listed, and it is
                    ' reported whenever it is set.
                    For Each gaugeField In {"Gauge_Enabled"}.Where(Function(item) VdmMcpSchedulerDocument.Value(run.Records, item) = "True")
                        add($"{executionPath}.{gaugeField}", "unsupported", "This enabled native feature is preserved but cannot be saved through the current desktop job-authoring capability: " & gaugeField)
                    Next
                    ' Any source containing a StartCommandTable section is reported for every
                    ' enabled execution that uses it.
                    If source.Document.Sections.Contains("StartCommandTable") Then add($"{executionPath}.view", "unsupported", "Views with command tables require separate execution capability review; this milestone will not authorize them.")
                    ValidateExports(run.Records, source, executionPath, destinations, add, result.Warnings)
                    ValidateNativeSetup(run.Records, source, executionPath, add)
                    ValidateEmail(run.Records, "EmailOnSuccess", "SuccessEmailProfile", executionPath, True, add)
                    ValidateEmail(run.Records, "EmailOnFailure", "FailureEmailProfile", executionPath, True, add)
                    ValidateEmail(run.Records, "EmailAttachments", "EmailAttachmentsProfile", executionPath, False, add)
                    ValidateDelivery(run.Records, executionPath, add)
                    ' Analysis files are judged from this execution's own enabled export formats.
                    If VdmMcpSchedulerDocument.Value(run.Records, "AIAnalysis") = "True" Then ValidateAnalysisFiles("execution", run.Records, executionPath, EnabledExportFormats(run.Records), add)
                    ' Emits a warning only; this combination never blocks saving.
                    If VdmMcpSchedulerDocument.Value(run.Records, "AIAnalysis") = "True" AndAlso VdmMcpSchedulerDocument.Value(run.Records, "EmbedFR") = "True" Then result.Warnings.Add($"{executionPath}: Native Finished Report embedding uses the report's email body instead of the ordinary message/analysis body. These settings do not change that existing behavior.")
                    ' An execution that feeds the master email needs the job's SendMasterEmail
                    ' flag.
                    If VdmMcpSchedulerDocument.Value(run.Records, "IncludeInJobEmail") = "True" AndAlso VdmMcpSchedulerDocument.Value(draft.Records, "SendMasterEmail") <> "True" Then add($"{executionPath}.IncludeInJobEmail", "dependency", "Enable job SendMasterEmail and choose its profile, or leave IncludeInJobEmail disabled.")
                Catch issue As McpException
                    add(executionPath, "invalid_configuration", issue.Message)
                End Try
            Next
        Next
        ' The master email needs at least one contributing format, so enabled executions that are
        ' included but have no file exports still leave it empty.
        If VdmMcpSchedulerDocument.Value(draft.Records, "SendMasterEmail") = "True" AndAlso masterFormats.Count = 0 Then add("job.IncludeInJobEmail", "missing_master_email_exports", "Choose at least one enabled execution with IncludeInJobEmail and an enabled file export; the native master email is sent only when files contribute to it.")
        ' Job-level analysis is judged on the formats gathered from included executions, not on
        ' the job's own records.
        If VdmMcpSchedulerDocument.Value(draft.Records, "JobAIAnalysis") = "True" Then ValidateAnalysisFiles("job", draft.Records, "job", masterFormats, add)
        ' Counts only enabled executions in enabled views, including ones that failed inside the
        ' Try.
        If executionCount = 0 Then add("views", "missing_enabled_execution", "Enable at least one view and execution before saving a runnable job definition.")
        result.Warnings.Add("Configuration validation only. No query, export, email or schedule ran. Runner identity, filesystem permissions, profile connectivity, export contents and runtime behavior remain unverified.")
        result.Warnings.Add("Save creates a new native job file; it does not register a calendar appointment. Future activation must revalidate execution permissions and source files on the actual runner.")
        If VdmMcpSchedulerDocument.Value(draft.Records, "JobAIAnalysis") = "True" OrElse draft.Views.Any(Function(item) item.Executions.Any(Function(run) VdmMcpSchedulerDocument.Value(run.Records, "AIAnalysis") = "True")) Then result.Warnings.Add("AI analysis is configured only. At job-run time the existing VDM scheduler uses its configured API key/model and may upload exported files for analysis; MCP setup has made no model calls and has not checked API availability.")
        ' ReadyToSave and NeedsInput are always opposites and depend only on the issue count;
        ' warnings never affect them.
        result.ReadyToSave = result.Issues.Count = 0 : result.NeedsInput = Not result.ReadyToSave : Return result
    End Function
    ''' <summary>
    ''' Checks every catalog field of this scope that has a JsonProperty. A Nothing from Read marks
    ''' invalid JSON or a wrong type, and Timeout must lie from 1 to 1440, so 1440 passes while 0
    ''' and 1441 fail. When enabled, analysis must be paired with the scope's email delivery: the
    ''' job pairs JobAIAnalysis with SendMasterEmail, and an execution pairs AIAnalysis with
    ''' EmailAttachments.
    ''' </summary>
    Private Sub ValidateAnalysis(scope As String, records As List(Of String), path As String, add As Action(Of String, String, String), Optional enabled As Boolean = True)
        For Each field In catalog.Fields.Values.Where(Function(item) item.Scope = scope AndAlso item.JsonProperty IsNot Nothing)
            Dim value = field.Read(records)
            If value Is Nothing Then
                add($"{path}.{field.Path}", "invalid_analysis_setting", "The saved native analysis setting has invalid JSON or the wrong value type. Correct it without replacing unrelated settings.")
            ElseIf field.JsonProperty = "Timeout" AndAlso (CInt(value) < 1 OrElse CInt(value) > 1440) Then
                add($"{path}.{field.Path}", "invalid_analysis_timeout", "Timeout must be from 1 to 1440 minutes.")
            End If
        Next
        If enabled AndAlso VdmMcpSchedulerDocument.Value(records, If(scope = "job", "JobAIAnalysis", "AIAnalysis")) = "True" Then
            Dim delivery = If(scope = "job", "SendMasterEmail", "EmailAttachments") : If VdmMcpSchedulerDocument.Value(records, delivery) <> "True" Then add($"{path}.AIAnalysis", "analysis_delivery_required", $"AI analysis belongs to this scope's email delivery. Enable {delivery} and configure its email, or disable AIAnalysis.")
        End If
    End Sub

    ''' <summary>
    ''' PDF, CSV, HTML and Text may be supplied directly; any other format, such as XLSX, needs
    ''' CodeInterpreter set to True. The membership test is ordinal and uses the catalog's format
    ''' names, so it sees "Text" rather than "txt". An empty list is reported but still reaches the
    ''' CodeInterpreter check, which then finds nothing.
    ''' </summary>
    Private Sub ValidateAnalysisFiles(scope As String, records As List(Of String), path As String, formats As IEnumerable(Of String), add As Action(Of String, String, String))
        Dim selected = formats.Distinct(StringComparer.Ordinal).ToArray()
        If selected.Length = 0 Then add(path & ".AIAnalysis", "missing_analysis_exports", "Configure file exports for the existing scheduled analysis runtime. Job-level analysis uses executions included in the master email.")
        Dim rawInterpretationEnabled = catalog.Fields.Item(scope & ":AnalysisBridgitSettings.CodeInterpreter").Read(records)
        ' Equals(raw, True) is False for Nothing or a non-Boolean value, so an unreadable setting
        ' counts as disabled.
        If selected.Any(Function(item) Not {"PDF", "CSV", "HTML", "Text"}.Contains(item)) AndAlso Not Equals(rawInterpretationEnabled, True) Then add(path & ".AnalysisBridgitSettings.CodeInterpreter", "analysis_file_tool_required", "Enable CodeInterpreter to analyze workbook/Office/image exports through the existing native analysis runtime; otherwise those files are not supplied as direct input-file content.")
    End Sub

    ''' <summary>
    ''' For each enabled output, a format counts when the first "||"-separated field of its
    ''' output_format record is "True"; a PDF record beginning "True||" adds "PDF". An enabled
    ''' combined export adds "XLSX". Duplicates are kept, so callers apply Distinct.
    ''' </summary>
    Private Shared Function EnabledExportFormats(records As List(Of String)) As IEnumerable(Of String)
        Dim result As New List(Of String)()
        For Each output In VdmMcpSchedulerCatalog.Outputs.Where(Function(item) VdmMcpSchedulerDocument.Value(records, item & "_Enabled") = "True")
            For Each formatName In VdmMcpSchedulerCatalog.SupportedFormats(output).Where(Function(format) VdmMcpSchedulerDocument.Value(records, output & "_" & format).Split({"||"}, StringSplitOptions.None)(0) = "True")
                result.Add(formatName)
            Next
        Next
        If VdmMcpSchedulerDocument.Value(records, "CombinedExport_Enabled") = "True" Then result.Add("XLSX")
        Return result
    End Function
    ''' <summary>
    ''' Embedding the Finished Report needs both execution EmailAttachments and the FinishedReport
    ''' output to be enabled; each missing one is reported separately.
    ''' </summary>
    Private Shared Sub ValidateDelivery(records As List(Of String), path As String, add As Action(Of String, String, String))
        If VdmMcpSchedulerDocument.Value(records, "EmbedFR") = "True" Then
            If VdmMcpSchedulerDocument.Value(records, "EmailAttachments") <> "True" Then add(path & ".EmbedFR", "embedded_report_delivery_required", "Enable execution EmailAttachments and choose its profile to embed the Finished Report.")
            If VdmMcpSchedulerDocument.Value(records, "FinishedReport_Enabled") <> "True" Then add(path & ".EmbedFR", "embedded_report_required", "Enable the FinishedReport output and use a view with a saved Finished Report before embedding it.")
        End If
    End Sub

    ''' <summary>
    ''' Post-process flags need text; each enabled warehouse kind needs an approved connection, a
    ''' table name and a matching view component; Insights needs an absolute location and a
    ''' nonnegative integer duration, so "30" passes while "-1" or "thirty" fail; printing needs
    ''' FinishedReport and a printer name.
    ''' </summary>
    Private Sub ValidateNativeSetup(records As List(Of String), source As BridgitSchedulerSource, fieldPath As String, add As Action(Of String, String, String))
        For Each postProcess In {"Command", "PowerShell"}
            If VdmMcpSchedulerDocument.Value(records, "Enable" & postProcess & "PostProcess") = "True" AndAlso String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, postProcess & "Text")) Then add($"{fieldPath}.{postProcess}Text", "missing_post_process_text", "Supply the native post-process text, or disable this post-process. It is saved only; setup will not execute it.")
        Next
        For Each warehouseKind In {"Details", "Summary"}
            If VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & warehouseKind) = "True" Then
                Dim connection = VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & warehouseKind & "Connection")
                If String.IsNullOrWhiteSpace(connection) Then
                    add($"{fieldPath}.DataWarehouse{warehouseKind}Connection", "missing_warehouse_connection", "Select the destination connection profile for the existing native warehouse setup.")
                Else
                    Try
                        ' An approve failure becomes an issue, so one unavailable warehouse
                        ' connection does not stop the rest of this execution's checks.
                        approve(connection)
                    Catch issue As McpException
                        add($"{fieldPath}.DataWarehouse{warehouseKind}Connection", "unavailable_warehouse_connection", issue.Message)
                    End Try
                End If
                If String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & warehouseKind & "Table")) Then add($"{fieldPath}.DataWarehouse{warehouseKind}Table", "missing_warehouse_table", "Specify the destination table name; no table lookup or write is performed during setup.")
                If Not source.Components.Contains(warehouseKind) Then add($"{fieldPath}.DataWarehouse{warehouseKind}", "missing_view_component", $"The saved view has no {warehouseKind} configuration.")
            End If
        Next
        If VdmMcpSchedulerDocument.Value(records, "Insights") = "True" Then
            Dim location = VdmMcpSchedulerDocument.Value(records, "InsightsDataLocation")
            If String.IsNullOrWhiteSpace(location) OrElse Not Net48.IsPathFullyQualified(location) Then add($"{fieldPath}.InsightsDataLocation", "missing_insights_location", "Supply the absolute Insights data location for the runner; setup does not create or inspect it.")
            Dim retentionDays As Integer
            If Not Integer.TryParse(VdmMcpSchedulerDocument.Value(records, "InsightsDataDuration"), retentionDays) OrElse retentionDays < 0 Then add($"{fieldPath}.InsightsDataDuration", "invalid_insights_duration", "Supply a nonnegative number of retention days, matching native Insights setup.")
        End If
        If VdmMcpSchedulerDocument.Value(records, "FinishedReport_EnablePrint") = "True" Then
            If VdmMcpSchedulerDocument.Value(records, "FinishedReport_Enabled") <> "True" Then add($"{fieldPath}.FinishedReport.Enabled", "printing_report_required", "Enable FinishedReport to use its configured print setup.")
            If String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, "FinishedReport_Printer")) Then add($"{fieldPath}.FinishedReport.Printer", "missing_printer", "Specify the printer name available on the runner. Printer availability is not tested by MCP.")
        End If
    End Sub
    ''' <summary>
    ''' alert is True for success and failure alerts. The job scope reads EmailTo and EmailCC, while
    ''' executions read MailTo and MailCC. A missing profile, matched by name without case, or
    ''' unreadable profile metadata gives one issue and ends the check.
    ''' </summary>
    Private Sub ValidateEmail(records As List(Of String), enabledKey As String, profileKey As String, path As String, alert As Boolean, add As Action(Of String, String, String))
        If VdmMcpSchedulerDocument.Value(records, enabledKey) = "True" Then
            Dim profileName = VdmMcpSchedulerDocument.Value(records, profileKey)
            Dim profile = session.SchedulerEmailProfiles.FirstOrDefault(Function(item) String.Equals(item.Name, profileName, StringComparison.OrdinalIgnoreCase))
            If profile Is Nothing Then add(path & "." & profileKey, "missing_email_profile", "Choose a configured profile from list_scheduler_email_profiles.") : Return
            If Not profile.MetadataAvailable Then add(path & "." & profileKey, "unverified_email_profile", "This profile's non-secret metadata could not be read. Review it in VDM.") : Return
            ' Success/failure alerts always use the profile default recipients; attachment delivery can use EmailTo or the same defaults. The master sender does not take recipient defaults from a job email profile.
            Dim recipients = If(alert, profile.DefaultRecipients, VdmMcpSchedulerDocument.Value(records, If(path = "job", "EmailTo", "MailTo")))
            Dim cc = VdmMcpSchedulerDocument.Value(records, If(path = "job", "EmailCC", "MailCC"))
            ' Attachment delivery with a blank MailTo falls back to the profile's default
            ' recipients; the job's master email has no such fallback.
            If Not alert AndAlso path <> "job" AndAlso recipients = "" Then recipients = profile.DefaultRecipients
            If Not ValidRecipients(profile.FromAddress) Then add(path & "." & profileKey, "invalid_sender", "The selected profile needs a valid sender.")
            ' For the job, a blank EmailTo is accepted when EmailCC holds a valid list; when both
            ' are blank, the issue is reported.
            If Not ValidRecipients(recipients) AndAlso Not (path = "job" AndAlso recipients = "" AndAlso ValidRecipients(cc)) Then add(path & ".EmailTo", "missing_recipients", If(path = "job", "Master email requires explicit EmailTo or EmailCC; the native master sender does not use profile default recipients.", "Choose valid recipients. Success/failure alerts always use profile default recipients; attachment delivery can use EmailTo or profile defaults."))
            ' CC is checked only for non-alert deliveries, and only when it is non-empty.
            If Not alert AndAlso cc <> "" AndAlso Not ValidRecipients(cc) Then add(path & ".EmailCC", "invalid_recipients", "Supply valid CC addresses separated by semicolons.")
        End If
    End Sub
    ''' <summary>
    ''' Blank text is False. Each semicolon-separated piece is trimmed and parsed as a MailAddress,
    ''' and any parse failure gives False; a trailing semicolon leaves an empty piece that fails to
    ''' parse.
    ''' </summary>
    Private Shared Function ValidRecipients(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Try
            For Each item In text.Split(";"c)
                Dim address As New MailAddress(item.Trim())
            Next
            Return True
        Catch ex As FormatException
            Return False
        Catch ex As ArgumentException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks each enabled output and the combined export of one execution for file names,
    ''' directories, view components, date stamps, sheet order, format support, packed option
    ''' layouts and Excel options. Every resulting file name is added to the job-wide destinations
    ''' set to find collisions.
    ''' </summary>
    Private Sub ValidateExports(records As List(Of String), source As BridgitSchedulerSource, fieldPath As String, destinations As HashSet(Of String), add As Action(Of String, String, String), warnings As List(Of String))
        For Each [option] In catalog.OptionEffects(records, Nothing, Nothing)
            ' Option effects that conflict with raw-data mode become issues; the others become
            ' warnings that state the configured and effective values.
            If [option].Conflict Then add($"{fieldPath}.{[option].Path}", "incompatible_raw_data_formatting", $"{[option].Reason} Set RawDataMode=false to retain formatting, or set this option to {[option].EffectiveValue}.") Else warnings.Add($"{fieldPath}.{[option].Path}: {[option].Reason} Configured value: {[option].ConfiguredValue}; effective value: {[option].EffectiveValue}.")
        Next
        For Each item In VdmMcpSchedulerCatalog.Outputs.Concat({"CombinedExport"})
            If VdmMcpSchedulerDocument.Value(records, item & "_Enabled") <> "True" Then Continue For
            Dim exportPath = $"{fieldPath}.{item}", sourceFileName = VdmMcpSchedulerDocument.Value(records, item & "_FileName"), location = VdmMcpSchedulerDocument.Value(records, item & "_ExportLocation")
            ' Non-file outputs may still use the native date-stamp option; file outputs provide the base filename.
            Dim writesFile = item = "CombinedExport" OrElse VdmMcpSchedulerCatalog.Formats.Any(Function(format) VdmMcpSchedulerDocument.Value(records, item & "_" & format).Split({"||"}, StringSplitOptions.None)(0) = "True")
            ' The base name must be nonblank, at most 120 characters, free of invalid file-name
            ' characters and must not end with a dot.
            If writesFile AndAlso (String.IsNullOrWhiteSpace(sourceFileName) OrElse sourceFileName.Length > 120 OrElse sourceFileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse sourceFileName.EndsWith(".", StringComparison.Ordinal)) Then add($"{exportPath}.FileName", "missing_filename", "Choose a valid output base filename; the native exporter appends the extension.")
            ' An absolute directory is required for file outputs and also for FinishedReport even
            ' when it only prints or embeds.
            If writesFile OrElse item = "FinishedReport" Then If String.IsNullOrWhiteSpace(location) OrElse Not Net48.IsPathFullyQualified(location) Then add($"{exportPath}.ExportLocation", "missing_output_directory", "Specify the absolute directory accessible to the scheduler runner. Native Finished Report setup needs it even for printing/embedding; setup does not create or test it.")
            If item <> "CombinedExport" AndAlso Not source.Components.Contains(item) Then add(exportPath, "missing_view_component", $"The source view has no saved configuration for {item}")
            If VdmMcpSchedulerDocument.Value(records, item & "_AddDateBefore") = "True" OrElse VdmMcpSchedulerDocument.Value(records, item & "_AddDateAfter") = "True" Then
                Dim dateFormat = VdmMcpSchedulerDocument.Value(records, item & "_DateFormat")
                If String.IsNullOrWhiteSpace(dateFormat) Then
                    add($"{exportPath}.DateFormat", "missing_date_format", "Supply the native date-stamp format, for example yyyyMMdd.")
                Else
                    Try
                        ' The format is applied to a fixed sample date with the invariant culture.
                        ' Bad specifiers throw FormatException, and output with invalid file-name
                        ' characters is turned into the same exception, so both cases give one
                        ' issue. "yyyyMMdd" passes, while "yyyy/MM/dd" yields '/' and fails.
                        Dim sample = New Date(2026, 1, 2).ToString(dateFormat, CultureInfo.InvariantCulture)
                        If sample.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Throw New FormatException()
                    Catch ex As FormatException
                        add($"{exportPath}.DateFormat", "invalid_date_format", "Date format must produce filename-safe text.")
                    End Try
                End If
            End If
            Dim formats As New List(Of String)()
            If item = "CombinedExport" Then
                formats.Add("XLSX")
                Dim combined = {"Details", "Summary", "Pivot", "Chart"}.Where(Function(component) VdmMcpSchedulerDocument.Value(records, "CombinedExport_" & component) = "True").ToArray()
                Dim sheetOrder = VdmMcpSchedulerDocument.Value(records, "CombinedExport_Order").Split({"||"}, StringSplitOptions.RemoveEmptyEntries)
                ' The order must hold exactly the four component names once each, and at least one
                ' component must be included; "Details||Summary||Pivot||Chart" passes, while
                ' "Details||Summary" or a repeated name fails.
                If combined.Length = 0 OrElse sheetOrder.Length <> 4 OrElse sheetOrder.Distinct(StringComparer.Ordinal).Count() <> sheetOrder.Length OrElse {"Details", "Summary", "Pivot", "Chart"}.Except(sheetOrder, StringComparer.Ordinal).Any() Then add($"{exportPath}.Order", "missing_sheet_order", "Choose combined components and set Order to their desired sequence; the adapter retains the four native order entries while inclusion flags select exported sheets.")
                For Each component In combined
                    If Not source.Components.Contains(component) Then add($"{exportPath}.{component}", "missing_view_component", $"The view has no saved {component} configuration for this combined workbook.")
                Next
            Else
                For Each formatName In VdmMcpSchedulerCatalog.Formats
                    Dim selected = VdmMcpSchedulerDocument.Value(records, $"{item}_{formatName}").Split({"||"}, StringSplitOptions.None)
                    If selected(0) <> "True" Then Continue For
                    ' An enabled format that the output does not support is reported and left out
                    ' of the collision list.
                    If Not VdmMcpSchedulerCatalog.SupportedFormats(item).Contains(formatName) Then add($"{exportPath}.{formatName}", "unsupported_export_format", "VDM's native scheduler has no active exporter for this output/format. Disable it and choose a supported format from get_scheduler_capabilities.") : Continue For
                    ' Collision labels are extension-like: an image uses its saved subtype in
                    ' field 2, Text becomes "txt", and every other format keeps its name.
                    formats.Add(If(formatName = "Image", selected.ElementAtOrDefault(2), If(formatName = "Text", "txt", formatName)))
                    ' Catalog fields with Index >= 0 live inside this output/format's packed "||"
                    ' record, and each must split into exactly FieldCount parts; otherwise the
                    ' layout is treated as legacy and the remaining checks for this format are
                    ' skipped.
                    Dim imageFormats = catalog.Fields.Values.Where(Function(field) field.Output = item AndAlso field.Format = formatName AndAlso field.Index >= 0).ToArray()
                    If imageFormats.Any(Function(field) VdmMcpSchedulerDocument.Value(records, field.Record).Split({"||"}, StringSplitOptions.None).Length <> field.FieldCount) Then add($"{exportPath}.{formatName}", "legacy_export_layout", "This export uses an older or incomplete native option layout. Resave it in VDM before editing/saving through these tools.") : Continue For
                    For Each imageField In imageFormats.Where(Function(field) field.IsImageFormat)
                        Dim savedImageFormat = TryCast(imageField.Read(records), String)
                        ' Each image-format field's saved value must be one of its Choices,
                        ' ignoring case; Nothing never matches.
                        If Not imageField.Choices().Contains(savedImageFormat, StringComparer.OrdinalIgnoreCase) Then add($"{fieldPath}.{imageField.Path}", "invalid_image_format", "Choose a supported native image format from get_scheduler_capabilities; an unknown saved format must not silently fall back to PNG.")
                    Next
                    ' The Length >= 43 guard ensures positions 17, 18 and 29 exist. Field 29 is
                    ' the sheet name, 17 the export mode and 18 the export type; the last two are
                    ' parsed by enum name or number.
                    If formatName = "XLSX" AndAlso selected.Length >= 43 Then
                        If selected(29).Length > 31 OrElse selected(29).IndexOfAny("[]:*?/\".ToCharArray()) >= 0 Then add($"{exportPath}.XLSX.Options.SheetName", "invalid_sheet_name", "Worksheet names must be at most 31 characters without []:*?/\.")
                        Dim exportMode = [Enum].Parse(GetType(DevExpress.XtraPrinting.XlsxExportMode), selected(17)).ToString(), exportType = [Enum].Parse(GetType(ExportType), selected(18)).ToString()
                        ' Any mode other than SingleFile needs the WYSIWYG type, and the Details,
                        ' Summary and Pivot outputs also need UsePreviewExport.
                        If exportMode <> "SingleFile" AndAlso (exportType <> "WYSIWYG" OrElse ({"Details", "Summary", "Pivot"}.Contains(item) AndAlso VdmMcpSchedulerDocument.Value(records, item & "_UsePreviewExport") <> "True")) Then add($"{exportPath}.XLSX.Options.ExportMode", "incompatible_export_mode", "Page-based XLSX export requires ExportType=WYSIWYG and, for grid outputs, UsePreviewExport=true. Otherwise choose SingleFile.")
                    ElseIf formatName = "XLS" Then
                        ' For XLS, field 11 is the sheet name and field 2 the export mode; there
                        ' is no length guard before these indexes are read.
                        If selected(11).Length > 31 OrElse selected(11).IndexOfAny("[]:*?/\".ToCharArray()) >= 0 Then add($"{exportPath}.XLS.Options.SheetName", "invalid_sheet_name", "Worksheet names must be at most 31 characters without []:*?/\.")
                        Dim legacyExportMode = [Enum].Parse(GetType(DevExpress.XtraPrinting.XlsExportMode), selected(2)).ToString()
                        If legacyExportMode <> "SingleFile" AndAlso {"Details", "Summary", "Pivot"}.Contains(item) AndAlso VdmMcpSchedulerDocument.Value(records, item & "_UsePreviewExport") <> "True" Then add($"{exportPath}.XLS.Options.ExportMode", "incompatible_export_mode", "Page-based XLS grid exports require UsePreviewExport=true.")
                    End If
                Next
                ' FinishedReport may have no file format when it prints or is embedded; any other
                ' output without a format is reported.
                If formats.Count = 0 AndAlso (item <> "FinishedReport" OrElse (VdmMcpSchedulerDocument.Value(records, "FinishedReport_EnablePrint") <> "True" AndAlso VdmMcpSchedulerDocument.Value(records, "EmbedFR") <> "True")) Then add(exportPath, "missing_export_format", "Enable a supported file format, or use native Finished Report printing/embedding setup.")
            End If
            For Each formatName In formats
                ' With location "C:\Out\" or "C:\Out", base name Report and PDF, the key is
                ' "C:\Out\Report.PDF"; destinations ignores case, so "report.pdf" in another
                ' execution collides with it too.
                Dim outputPath = location.TrimEnd("\"c, "/"c) & "\" & sourceFileName & "." & formatName
                If Not destinations.Add(outputPath) Then add($"{exportPath}.FileName", "output_collision", "Two enabled exports target the same base filename/location/format. Choose distinct names to avoid runtime overwrites.")
            Next
        Next
    End Sub
    ''' <summary>
    ''' "Daily" becomes "Daily.vdmj". A name that already ends in .vdmj, in any case, and Nothing
    ''' are returned unchanged.
    ''' </summary>
    Private Shared Function WithExtension(name As String) As String
        If name Is Nothing OrElse name.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase) Then Return name
        Return name & ".vdmj"
    End Function
    ''' <summary>
    ''' Validates the text, then rejects directory parts, invalid characters and a trailing dot, and
    ''' strips a .vdmj ending; "Daily.vdmj" gives "Daily" and "sub\Daily" throws.
    ''' </summary>
    Private Shared Function JobName(name As String) As String
        TextValue(name, 120)
        If Path.GetFileName(name) <> name OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse name.EndsWith(".", StringComparison.Ordinal) Then Throw New McpException("Supply a job filename without directories or reserved characters.")
        Dim result = If(name.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase), Path.GetFileNameWithoutExtension(name), name)
        Return result
    End Function
    ''' <summary>
    ''' Values must be nonblank, within the length limit and carry no leading or trailing spaces, so
    ''' " Name" fails. "!!" is the record field delimiter and would split the value into extra
    ''' fields; NUL, CR and LF are rejected to keep the value on one line.
    ''' </summary>
    Private Shared Sub TextValue(value As String, length As Integer)
        If String.IsNullOrWhiteSpace(value) OrElse value.Length > length OrElse value <> value.Trim() OrElse value.Contains("!!", StringComparison.Ordinal) OrElse value.IndexOfAny({ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then Throw New McpException("Supply nonempty single-line text within native format limits.")
    End Sub

    ''' <summary>
    ''' Dispatches one named operation on the drafts. Read-only operations and draft creation return
    ''' early; every other operation needs an existing draft, and all except get also need the
    ''' matching revision. Edits are applied to a clone and committed at the end.
    ''' </summary>
    Friend Async Function RunAsync(operation As String, request As VdmMcpSchedulerRequest, verify As Action, token As CancellationToken) As Task(Of Object)
        ' The wait is outside the Try, so a cancelled wait never reaches the Finally and never
        ' releases a slot it did not take.
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            ' The listed read-only operations need Browse access, and every other operation needs
            ' Manage access.
            RequireAccess(Not {"instructions", "capabilities", "discover", "email_profiles", "inspect_view", "open", "get", "validate"}.Contains(operation))
            ' verify is the caller's own check; it runs here and again before a save or a commit.
            verify()
            token.ThrowIfCancellationRequested()
            Select Case operation
                Case "instructions"
                    Return Instructions()
                Case "capabilities"
                    ' The catalog's description is serialized and then rewritten by
                    ' DesktopCapabilities before it is returned.
                    Return DesktopCapabilities(JsonSerializer.SerializeToNode(catalog.Describe(request.Scope, request.Output, request.Format)))
                Case "discover"
                    If Not {"jobs", "views"}.Contains(request.Resource) Then Throw New McpException("resource must be jobs or views.")
                    ' Jobs are listed from the job root with .vdmj and views from the view root
                    ' with .vdm, using the request's offset and limit.
                    Return VdmMcpSchedulerFiles.List(If(request.Resource = "jobs", session.SchedulerJobRoot, session.SchedulerViewRoot), If(request.Resource = "jobs", ".vdmj", ".vdm"), request.Offset, request.Limit)
                Case "email_profiles"
                    If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then Throw New McpException("Use offset >= 0 and limit between 1 and 100.")
                    ' Profiles are optionally filtered by name and sorted without case before
                    ' paging, so each offset addresses the same order.
                    Dim profiles = session.SchedulerEmailProfiles.Where(Function(profile) request.ProfileName Is Nothing OrElse String.Equals(profile.Name, request.ProfileName, StringComparison.OrdinalIgnoreCase)).OrderBy(Function(profile) profile.Name, StringComparer.OrdinalIgnoreCase).ToArray()
                    Return New With {.profiles = profiles.Skip(request.Offset).Take(request.Limit).ToArray(), .total = profiles.Length, .offset = request.Offset, .limit = request.Limit, .captured_at_startup = True, .credentials_included = False, .email_sent = False,
                        .note = "Configured profile names, transport, sender and default recipients only. Success/failure alerts use profile default recipients; attachment/job delivery can override recipients. No delivery/connectivity was tested. Start a new job workspace after changing email profiles."}
                Case "inspect_view"
                    Return DescribeSource(ReadSource(request.ViewName, request.ConnectionId))
                Case "create"
                    Dim name = JobName(request.JobName)
                    ' Records are copied from the template, so edits to the draft never change the
                    ' catalog's template list.
                    Return AddDraft(New VdmMcpSchedulerDocument() With {.Name = name, .Records = New List(Of String)(catalog.JobTemplate)})
                Case "open"
                    ' The name gets a .vdmj extension and is resolved under the job root before
                    ' the file is read.
                    Dim jobPath = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(request.JobName), ".vdmj")
                    Return AddDraft(VdmMcpSchedulerDocument.Read(jobPath))
            End Select
            ' Every operation below works on an existing draft found by its id.
            Dim draft = GetDraft(request.JobId)
            ' ExecutionId without ViewId is rejected. The catalog.Describe call is used only for
            ' its checks, so an unknown output or format throws before the description is built.
            If operation = "get" Then
                If request.ViewId IsNot Nothing Then
                    Dim view = FindView(draft, request.ViewId)
                    If request.ExecutionId IsNot Nothing Then FindExecution(view, request.ExecutionId)
                ElseIf request.ExecutionId IsNot Nothing Then
                    Throw New McpException("Supply view_id when selecting an execution.")
                End If
                If request.Output IsNot Nothing Then catalog.Describe("execution", request.Output, request.Format)
                Return Describe(draft, request)
            End If
            ' validate, save and every edit require the caller's revision to match the stored one.
            If request.ExpectedRevision <> draft.Revision Then Throw New McpException("The job revision changed. Read get_scheduler_job and reassess before updating, validating or saving.")
            If operation = "validate" Then Return Validation(draft, token)
            ' A draft with issues is returned unsaved. Otherwise Manage access, verify and
            ' cancellation are rechecked just before the file is written, under the name given in
            ' the request.
            If operation = "save" Then
                Dim result = Validation(draft, token)
                If result.Issues.Count > 0 Then Return New With {.job_id = draft.Id, .expected_revision = draft.Revision, .saved = False, .ready_to_save = False, .needs_input = True, .issues = result.Issues, .warnings = result.Warnings, .scheduled = False, .executed = False}
                RequireAccess(True)
                verify()
                token.ThrowIfCancellationRequested()
                Dim savedJob = VdmMcpSchedulerFiles.Save(session.SchedulerJobRoot, JobName(request.JobName), draft, token)
                Return New With {.job_id = draft.Id, .expected_revision = draft.Revision, .saved = savedJob, .warnings = result.Warnings, .sql_executed = False, .email_sent = False, .displayed_in_vdm = False, .scheduled = False, .runtime_analysis_invoked = False}
            End If
            ' Every edit works on this clone, so an exception leaves the stored draft untouched.
            Dim updated = draft.Clone()
            Select Case operation
                Case "add_view"
                    ' A job can have at most 50 views.
                    If updated.Views.Count >= 50 Then Throw New McpException("A job supports at most 50 views.")
                    Dim source = ReadSource(request.ViewName, request.ConnectionId)
                    ' A view already in the job, matched by its stored View value against the
                    ' source's saved path without case, cannot be added twice.
                    If updated.Views.Any(Function(candidate) String.Equals(VdmMcpSchedulerDocument.Value(candidate.Records, "View"), source.Document.SavedPath, StringComparison.OrdinalIgnoreCase)) Then Throw New McpException("That view is already in the job. Add another execution to its existing view_id.")
                    Dim view As New VdmMcpSchedulerView() With {.Records = New List(Of String) From {"!!View!!" & source.Document.SavedPath, "!!Enabled!!True"}}
                    updated.Views.Add(view)
                    ' The recorded revision lets Validation detect a later change to the saved
                    ' view file.
                    view.SourceRevision = source.Document.Revision
                Case "add_execution"
                    Dim view = FindView(updated, request.ViewId)
                    ' The cap of 200 counts executions across all views of the job.
                    If updated.Views.Sum(Function(item) item.Executions.Count) >= 200 Then Throw New McpException("A job supports at most 200 executions.")
                    Dim execution As VdmMcpSchedulerExecution
                    If request.CopyFromExecutionId IsNot Nothing Then
                        ' A copied execution keeps the original's records but gets a new Id; its
                        ' name, connection and settings are then set below.
                        execution = FindExecution(view, request.CopyFromExecutionId).Clone()
                        execution.Id = Guid.NewGuid().ToString("N")
                    Else
                        ' A new execution starts from the template plus the parameter records of a
                        ' freshly read source, and the view's recorded revision is refreshed to
                        ' match that source.
                        Dim source = ReadSource(RelativeView(view), request.ConnectionId)
                        view.SourceRevision = source.Document.Revision
                        execution = New VdmMcpSchedulerExecution() With {.Records = New List(Of String)(catalog.ExecutionTemplate)}
                        execution.Records.AddRange(BridgitSchedulerSource.ExecutionParameters(source))
                    End If
                    TextValue(request.ExecutionName, 120)
                    ' Names must be unique within the view, ignoring case.
                    If view.Executions.Any(Function(item) String.Equals(VdmMcpSchedulerDocument.Value(item.Records, "JobName"), request.ExecutionName, StringComparison.OrdinalIgnoreCase)) Then Throw New McpException("Execution names must be unique within their view.")
                    approve(request.ConnectionId)
                    VdmMcpSchedulerDocument.SetValue(execution.Records, "JobName", request.ExecutionName)
                    VdmMcpSchedulerDocument.SetValue(execution.Records, "ConnectionProfileName", request.ConnectionId)
                    ' The execution's View value is copied from the view record so the two always
                    ' agree.
                    VdmMcpSchedulerDocument.SetValue(execution.Records, "View", VdmMcpSchedulerDocument.Value(view.Records, "View"))
                    catalog.Apply("execution", execution.Records, request.Settings)
                    ' The source is read again with the requested connection so parameter values
                    ' are set against the current saved view.
                    BridgitSchedulerSource.SetParameters(execution.Records, request.ParameterValues, ReadSource(RelativeView(view), request.ConnectionId))
                    view.Executions.Add(execution)
                Case "update"
                    Dim records As List(Of String)
                    Select Case request.Scope
                        Case "job"
                            records = updated.Records
                        Case "view"
                            records = FindView(updated, request.ViewId).Records
                        Case "execution"
                            records = FindExecution(FindView(updated, request.ViewId), request.ExecutionId).Records
                        Case Else
                            Throw New McpException("scope must be job, view or execution.")
                    End Select
                    catalog.Apply(request.Scope, records, request.Settings)
                    ' Settings are applied before this check, but any throw discards the clone, so
                    ' a request that is not for an execution changes nothing.
                    If request.ParameterValues IsNot Nothing Then
                        If request.Scope <> "execution" Then Throw New McpException("Parameter values belong to an execution.")
                        BridgitSchedulerSource.SetParameters(records, request.ParameterValues, ReadSource(RelativeView(FindView(updated, request.ViewId)), VdmMcpSchedulerDocument.Value(records, "ConnectionProfileName")))
                    End If
                Case "remove"
                    Dim view = FindView(updated, request.ViewId)
                    ' Without an ExecutionId the whole view, with all its executions, is removed.
                    If request.ExecutionId Is Nothing Then
                        updated.Views.Remove(view)
                    Else
                        view.Executions.Remove(FindExecution(view, request.ExecutionId))
                    End If
                Case Else
                    Throw New McpException("Unknown scheduler draft operation.")
            End Select
            ' Access and verify are rechecked after the edit and before the commit.
            RequireAccess(True)
            verify()
            token.ThrowIfCancellationRequested()
            ' A fresh revision GUID means any caller still holding the old revision is rejected on
            ' its next change.
            updated.Revision = Guid.NewGuid().ToString("N")
            SyncLock drafts
                ' Rechecked inside the lock, so a Clear that happened during this call stops the
                ' clone from being stored.
                RequireAccess(True)
                drafts(updated.Id) = updated
            End SyncLock
            Return Describe(updated)
        Finally
            ' Released on every path after the wait succeeded, including exceptions and early
            ' returns.
            gate.Release()
        End Try
    End Function
End Class
