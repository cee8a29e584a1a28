' Authors scheduler job definitions over MCP by listing job and view files, holding up to 20
' in-memory job drafts, editing them, validating them against their saved source views and saving
' them as job files. RunAsync is the main entry point: it runs one call at a time behind a
' single-slot semaphore, checks the access level and dispatches on the operation name. Edits are
' applied to a clone, which replaces the stored draft only after access is checked again, and each
' accepted edit issues a new revision that callers must send back. Option Compare Text makes every
' = and <> string test here case-insensitive.
Option Compare Text

Imports System.Text.Json
Imports System.Net.Mail
Imports ModelContextProtocol

''' <summary>
''' Implements saved scheduler job/view/execution authoring for MCP: native discovery, type-aware drafts, validation and saves.
''' </summary>
''' <remarks>This service deliberately does not execute, schedule or create calendar activations.</remarks>
Friend NotInheritable Class VdmMcpSchedulerService
    ''' <summary>
    ''' Runtime settings read throughout: the access level, the job and view roots, and the captured
    ''' email profiles.
    ''' </summary>
    Private ReadOnly session As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Built only when access was not Off at construction, so it stays Nothing for an Off session
    ''' and every catalog use depends on RequireAccess having already rejected that session.
    ''' </summary>
    Private ReadOnly catalog As VdmMcpSchedulerCatalog
    ''' <summary>
    ''' Profile approval callback. Its McpException failures are caught in ValidateNativeSetup and
    ''' in Validation's per-execution Try, where they become issues instead of aborting validation.
    ''' </summary>
    Private ReadOnly approve As Action(Of String)
    ''' <summary>
    ''' Policy check for non-MDS queries. It receives the query's connection id and the SQL with
    ''' every parameter rewritten to NULL.
    ''' </summary>
    Private ReadOnly validateQuery As Action(Of String, String)
    ''' <summary>
    ''' Serializes RunAsync and InspectForCalendarAsync across awaits, which a SyncLock cannot do,
    ''' so draft reads, clones and commits never interleave.
    ''' </summary>
    Private ReadOnly gate As New System.Threading.SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Drafts keyed by their Id with ordinal comparison. The dictionary is also the lock object
    ''' that guards the active flag.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, VdmMcpSchedulerDocument)(StringComparer.Ordinal)
    ''' <summary>
    ''' Cleared by Clear and never set back, so after a clear every RequireAccess call throws for
    ''' the rest of this instance's life.
    ''' </summary>
    Private active As Boolean = True

    Friend Sub New(ByVal configuration As VdmMcpRuntimeConfiguration, ByVal approveProfile As Action(Of String), ByVal validateProfileQuery As Action(Of String, String))
        session = configuration
        approve = approveProfile
        validateQuery = validateProfileQuery
        If session.SchedulerAccess <> VdmMcpSchedulerAccess.Off Then catalog = New VdmMcpSchedulerCatalog()
    End Sub

    ''' <summary>
    ''' Takes the same lock that RunAsync's commit step takes, so a draft cannot be reinserted after
    ''' clearing: the commit rechecks active under this lock and throws.
    ''' </summary>
    Friend Sub Clear()
        SyncLock drafts
            active = False
            drafts.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks that the session is still live, then checks the level. manage=True requires Manage,
    ''' and False requires at least Browse, based on the enum's ordering. The SyncLock is
    ''' re-entrant, so AddDraft and the commit step can call this while already holding the drafts
    ''' lock.
    ''' </summary>
    Private Sub RequireAccess(ByVal manage As Boolean)
        SyncLock drafts
            If Not active Then
                Throw New McpException("The MCP scheduler session changed. Reopen/create a job draft in the current session.")
            End If
        End SyncLock
        ' Example: with Browse access, a "get" passes because Browse is not below Browse, but
        ' "add_view" asks for Manage and throws.
        If session.SchedulerAccess < If(manage, VdmMcpSchedulerAccess.Manage, VdmMcpSchedulerAccess.Browse) Then Throw New McpException("Scheduler access is disabled or insufficient. Only the VDM user can enable Scheduler Browse/Manage in MCP settings.")
    End Sub

    ''' <summary>
    ''' Static guidance returned by the "instructions" operation. The false flags state that none of
    ''' these tools runs SQL, sends email or schedules anything.
    ''' </summary>
    Private Function Instructions() As Object
        Return New With {
            .scheduler_agent = ReportBuilderPromptCatalog.McpSchedulerAgent(),
            .access = session.SchedulerAccess.ToString().ToLowerInvariant(),
            .job_toolset = VdmMcpSchedulerCatalog.JobToolset(),
            .milestone = "These authoring tools save native job definitions without running them. Explicit execution is separate: prepare_scheduler_job_run, review effects, run_scheduler_job, then poll get_scheduler_job_run and retrieve actual files with get_scheduler_job_output. Runs require the idle VDM desktop and preserve unsaved-work guards. Calendar activation is a separate Calendar toolset (get_calendar_status).",
            .job_root = session.SchedulerJobRoot,
            .view_root = session.SchedulerViewRoot,
            .uses_vdm_model_api = False,
            .sql_executed = False,
            .email_sent = False,
            .scheduled = False
        }
    End Function

    ''' <summary>
    ''' Checks access and the 20-draft cap inside the lock, so a Clear or a concurrent add cannot
    ''' slip between the check and the insert. Dictionary.Add throws ArgumentException if the Id
    ''' already exists.
    ''' </summary>
    Private Function AddDraft(ByVal draft As VdmMcpSchedulerDocument) As Object
        SyncLock drafts
            RequireAccess(False)
            If drafts.Count >= 20 Then Throw New McpException("The MCP session already has 20 scheduler drafts. Restart sharing to clear them.")
            drafts.Add(draft.Id, draft)
        End SyncLock
        ' The description is built outside the lock from the draft object that was just stored.
        Return Describe(draft)
    End Function

    ''' <summary>
    ''' Returns the stored draft itself. Callers that edit it clone it first, so the stored copy
    ''' changes only through the commit in RunAsync.
    ''' </summary>
    Private Function GetDraft(ByVal id As String) As VdmMcpSchedulerDocument
        SyncLock drafts
            Dim draft As VdmMcpSchedulerDocument = Nothing
            ' A null id is rejected before TryGetValue, because a null key makes Dictionary
            ' lookups throw ArgumentNullException.
            If id Is Nothing OrElse Not drafts.TryGetValue(id, draft) Then Throw New McpException("Job draft is unavailable in this MCP session.")
            Return draft
        End SyncLock
    End Function

    ''' <summary>
    ''' The = comparison ignores case under Option Compare Text, so an id that differs only in
    ''' letter case still finds the view.
    ''' </summary>
    Private Shared Function FindView(ByVal draft As VdmMcpSchedulerDocument, ByVal id As String) As VdmMcpSchedulerView
        Dim view = draft.Views.FirstOrDefault(Function(item) item.Id = id)
        If view Is Nothing Then Throw New McpException("Unknown view_id in this job draft.")
        Return view
    End Function

    ''' <summary>
    ''' Matches ids the same case-insensitive way FindView does, but searches only within the given
    ''' view.
    ''' </summary>
    Private Shared Function FindExecution(ByVal view As VdmMcpSchedulerView, ByVal id As String) As VdmMcpSchedulerExecution
        Dim execution = view.Executions.FirstOrDefault(Function(item) item.Id = id)
        If execution Is Nothing Then Throw New McpException("Unknown execution_id in this job view.")
        Return execution
    End Function

    ''' <summary>
    ''' Turns an absolute saved view path into one relative to the view root, for example root
    ''' C:\Views with C:\Views\Sales\A.vdm gives Sales\A.vdm. A path that is already relative is
    ''' returned unchanged.
    ''' </summary>
    Private Function RelativeView(ByVal view As VdmMcpSchedulerView) As String
        Dim path = VdmMcpSchedulerDocument.Value(view.Records, "View")
        If IO.Path.IsPathRooted(path) Then Return Net48.GetRelativePath(session.SchedulerViewRoot, path)
        Return path
    End Function

    ''' <summary>
    ''' Reads a view under the view root for a connection and passes the approval callback so the
    ''' source reader can check the profile.
    ''' </summary>
    Private Function ReadSource(ByVal name As String, ByVal connectionId As String) As VdmMcpSchedulerSource
        Return VdmMcpSchedulerSource.Read(session.SchedulerViewRoot, name, connectionId, approve)
    End Function

    ''' <summary>
    ''' Builds the draft summary. A request filters views and executions by id, and when the request
    ''' is Nothing every view and execution is included. Output and Format only narrow the execution
    ''' settings and option effects to one export's detailed options.
    ''' </summary>
    Private Function Describe(ByVal draft As VdmMcpSchedulerDocument, Optional ByVal request As VdmMcpSchedulerRequest = Nothing) As Object
        Return New With {
            .job_id = draft.Id,
            .expected_revision = draft.Revision,
            .job_name = draft.Name,
            .job_toolset = VdmMcpSchedulerCatalog.JobToolset(),
            .source_revision = draft.SourceRevision,
            .settings = catalog.ReadSettings("job", draft.Records, Nothing, Nothing),
            .views = draft.Views.Where(Function(view) request?.ViewId Is Nothing OrElse view.Id = request.ViewId).Select(Function(view) New With {
                .view_id = view.Id,
                .view_name = RelativeView(view),
                .source_revision = view.SourceRevision,
                .settings = catalog.ReadSettings("view", view.Records, Nothing, Nothing),
                .executions = view.Executions.Where(Function(run) request?.ExecutionId Is Nothing OrElse run.Id = request.ExecutionId).Select(Function(run) New With {
                    .execution_id = run.Id,
                    .settings = catalog.ReadSettings("execution", run.Records, request?.Output, request?.Format),
                    .exports = catalog.ExportSummary(run.Records),
                    .parameters = VdmMcpSchedulerSource.DescribeParameters(run.Records),
                    .export_option_effects = catalog.DescribeOptionEffects(run.Records, request?.Output, request?.Format),
                    .untouched_native_records_preserved = True
                }).ToArray()
            }).ToArray(),
            .sql_executed = False,
            .email_sent = False,
            .scheduled = False,
            .displayed_in_vdm = False,
            .uses_vdm_model_api = False,
            .next_step = "Summary includes general settings and configured export outputs. Request get_scheduler_job with view_id/execution_id/output/format for exact current export options before editing them; use get_scheduler_capabilities for choices and validate_scheduler_job for missing requirements."
        }
    End Function

    ''' <summary>
    ''' Reports a saved view's components, queries and parameters. Parameter fields are positional:
    ''' 0 is the name with ? markers trimmed, 3 the default, 6 the native type, 8 the description
    ''' and 16 the required flag. A DateTime default that is not a reserved word is reported as
    ''' "fixed" and, when nonempty, gets the warning. An empty default is "fixed" with no warning.
    ''' </summary>
    Private Shared Function DescribeSource(ByVal source As VdmMcpSchedulerSource) As Object
        Return New With {
            .view_name = IO.Path.GetFileName(source.Document.SavedPath),
            .source_revision = source.Document.Revision,
            .components_with_saved_configuration = source.Components,
            .queries = source.Queries,
            .parameters = source.Parameters.Select(Function(fields) New With {
                .name = fields(0).Trim("?"c),
                .native_type = fields(6),
                .required = fields(16) = "True",
                .description = fields(8),
                .default_value = fields(3),
                .default_value_mode = If(fields(6) = "DateTime" AndAlso VdmMcpParameterService.IsSingleDateReservedWord(fields(3)), "reserved", "fixed"),
                .fixed_date_warning = If(fields(6) = "DateTime" AndAlso fields(3) <> "" AndAlso Not VdmMcpParameterService.IsSingleDateReservedWord(fields(3)), "Copying this concrete default into a job fixes the date for every run. Use a single-date reserved word for a relative date.", Nothing)
            }).ToArray(),
            .sql_executed = False,
            .note = "Saved layout/configuration metadata only; export results and runner access have not been tested."
        }
    End Function

    ''' <summary>
    ''' Collects blocking issues and advisory warnings, and ReadyToSave means there are no issues.
    ''' Deep checks run only for executions whose view and execution are both enabled. Inside them,
    ''' any McpException becomes one invalid_configuration issue and skips that execution's
    ''' remaining checks. Checks that depend on all executions run after the loop.
    ''' </summary>
    Private Function Validation(ByVal draft As VdmMcpSchedulerDocument, ByVal token As System.Threading.CancellationToken) As VdmMcpSchedulerValidation
        Dim result As New VdmMcpSchedulerValidation() With {.JobId = draft.Id, .ExpectedRevision = draft.Revision}
        ' Records each issue as a path/code/message triple, with paths such as
        ' views[id].executions[id].field.
        Dim add As Action(Of String, String, String) = Sub(path As String, code As String, message As String) result.Issues.Add(New With {.path = path, .code = code, .message = message})
        If draft.Views.Count = 0 Then add("views", "missing_view", "Add at least one saved view.")
        ValidateAnalysis("job", draft.Records, "job", add)
        ValidateEmail(draft.Records, "SendMasterEmail", "Email", "job", False, add)
        Dim enabledExecutions = 0
        Dim emailFormats As New List(Of String)()
        ' Shared by every execution in every view, so two exports anywhere in the job that target
        ' the same file are caught.
        Dim exportDestinations As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each view In draft.Views
            token.ThrowIfCancellationRequested()
            Dim viewPath = $"views[{view.Id}]"
            If view.Executions.Count = 0 Then add($"{viewPath}.executions", "missing_execution", "Add at least one execution for this view.")
            ' Kept per view, so the same execution name may appear in different views.
            Dim executionNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each execution In view.Executions
                token.ThrowIfCancellationRequested()
                Dim executionPath = $"{viewPath}.executions[{execution.Id}]"
                Dim runRecords = execution.Records
                ' Any Enabled value other than "False", including a missing one, counts as
                ' enabled. The delivery-dependency check in ValidateAnalysis runs only when both
                ' the view and the execution are enabled, while the JSON and timeout checks always
                ' run.
                ValidateAnalysis("execution", runRecords, executionPath, add, VdmMcpSchedulerDocument.Value(view.Records, "Enabled") <> "False" AndAlso VdmMcpSchedulerDocument.Value(runRecords, "Enabled") <> "False")
                ' Duplicate names are checked for disabled executions too, ignoring case.
                If Not executionNames.Add(VdmMcpSchedulerDocument.Value(runRecords, "JobName")) Then add($"{executionPath}.JobName", "duplicate_name", "Execution names must be unique within a view.")
                If VdmMcpSchedulerDocument.Value(view.Records, "Enabled") <> "False" AndAlso VdmMcpSchedulerDocument.Value(runRecords, "Enabled") <> "False" Then
                    enabledExecutions += 1
                    ' Gathers the export formats that feed the master email. The job-level checks
                    ' after the loop use this list.
                    If VdmMcpSchedulerDocument.Value(runRecords, "IncludeInJobEmail") = "True" Then emailFormats.AddRange(EnabledExportFormats(runRecords))
                    Try
                        TextValue(VdmMcpSchedulerDocument.Value(runRecords, "JobName"), 120)
                        Dim profile = VdmMcpSchedulerDocument.Value(runRecords, "ConnectionProfileName")
                        approve(profile)
                        Dim source = ReadSource(RelativeView(view), profile)
                        ' Only applies when a revision was recorded when the view was added or its
                        ' execution created. A changed source file aborts this execution's checks
                        ' with one issue.
                        If view.SourceRevision IsNot Nothing AndAlso view.SourceRevision <> source.Document.Revision Then
                            Throw New McpException("The saved source view changed after it was added. Reopen the job or remove/re-add the view before saving.")
                        End If
                        ' Execution parameter names as defined in the execution records. Later
                        ' checks compare this set with the saved view's definitions and the SQL
                        ' references.
                        Dim expectedParameters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        For Each line In runRecords.Where(Function(value) value.StartsWith("!!Parameter!!", StringComparison.Ordinal))
                            ' A parameter record is "!!Parameter!!" followed by fields separated
                            ' by "!!", and field 20 holds the configured value.
                            Dim fields = line.Substring("!!Parameter!!".Length).Split({"!!"}, StringSplitOptions.None)
                            Dim definition = VdmMcpSchedulerSource.Definition(fields, True)
                            VdmMcpSchedulerSource.ValidateParameterValue(fields)
                            If Not expectedParameters.Add(definition.Name) Then Throw New McpException($"Duplicate execution parameter: {definition.Name}")
                            ' An empty value on a required parameter is an issue. A nonempty value
                            ' is type-checked by ValidateParameterValue above.
                            If fields(20) = "" AndAlso definition.Required Then add($"{executionPath}.parameters.{definition.Name}", "missing_parameter_value", $"Supply a fixed typed value, a supported single-date reserved word for a date parameter, or mode=saved_default for {definition.Name}.")
                            If definition.DataType = "date" OrElse definition.DataType = "datetime" Then
                                ' Concrete dates only warn, because they are valid but do not move
                                ' forward on later runs. NULL and reserved words produce no
                                ' warning.
                                If fields(20) <> "" AndAlso fields(20) <> "NULL" AndAlso Not VdmMcpParameterService.IsSingleDateReservedWord(fields(20)) Then result.Warnings.Add($"{executionPath}.parameters.{definition.Name}: This date is fixed in the saved job; it will not advance on later runs. Use a supported single-date reserved word for a relative date.")
                            End If
                        Next
                        ' Every view parameter must exist in the execution, and where a matching
                        ' record is found, its data type must equal the view's current type. The
                        ' record lookup uses the view's raw field 0 as the prefix.
                        For Each field In source.Parameters
                            If Not expectedParameters.Contains(field(0).Trim("?"c)) Then add($"{executionPath}.parameters", "parameter_mismatch", $"The execution is missing a parameter defined by its saved view: {field(0)}")
                            Dim value = runRecords.FirstOrDefault(Function(line) line.StartsWith("!!Parameter!!" & field(0) & "!!", StringComparison.OrdinalIgnoreCase))
                            If value IsNot Nothing Then
                                Dim sourceType = VdmMcpSchedulerSource.Definition(field, False).DataType
                                If VdmMcpSchedulerSource.Definition(value.Substring("!!Parameter!!".Length).Split({"!!"}, StringSplitOptions.None), True).DataType <> sourceType Then add($"{executionPath}.parameters.{field(0)}", "parameter_type_mismatch", "The execution parameter type differs from the current saved view.")
                            End If
                        Next
                        ' Catches extra execution parameters: for example, a view with 2
                        ' parameters and an execution defining 3 fails here even if both view
                        ' parameters were found.
                        If expectedParameters.Count <> source.Parameters.Count Then add($"{executionPath}.parameters", "parameter_mismatch", "Execution parameter definitions must match the saved view exactly.")
                        ' Applies only when the view has exactly one query. A view with several
                        ' queries can mix connections, so that comparison is skipped.
                        If source.Queries.Count = 1 AndAlso Not String.Equals(source.Queries(0).ConnectionId, profile, StringComparison.OrdinalIgnoreCase) Then add($"{executionPath}.ConnectionProfileName", "connection_conflict", "The saved query explicitly selects a different profile. Choose that query's actual approved connection or save a view configured for the requested profile.")
                        For Each query In source.Queries
                            ' Each parameter is rewritten to NULL so the policy checks see
                            ' complete SQL without real values. MDS queries need their own
                            ' connection approved and go through the MDS policy, while other
                            ' queries go to the validateQuery callback.
                            Dim sqlText = VdmMcpParameterService.Rewrite(query.Sql, Function(name) "NULL")
                            If query.IsMdsQuery Then
                                approve(query.ConnectionId)
                                VdmMcpSqlPolicy.ValidateMdsQuery(sqlText)
                            Else
                                validateQuery(query.ConnectionId, sqlText)
                            End If
                            ' References are taken from the original SQL, so every parameter the
                            ' query uses must be defined on the execution.
                            For Each reference In VdmMcpParameterService.References(query.Sql)
                                If Not expectedParameters.Contains(reference) Then add($"{executionPath}.parameters.{reference}", "undefined_parameter", "Define this SQL parameter in the saved view before configuring executions.")
                            Next
                        Next
                        ' Saved features listed here are kept in the file but block saving while
                        ' they are enabled.
                        For Each disabledKey In {"Gauge_Enabled"}
                            If VdmMcpSchedulerDocument.Value(runRecords, disabledKey) = "True" Then add($"{executionPath}.{disabledKey}", "unsupported", $"This enabled native feature is preserved but cannot be saved through the current MCP authoring milestone: {disabledKey}")
                        Next
                        ' Views that contain a StartCommandTable section are always reported as
                        ' unsupported for scheduling.
                        If source.Document.Sections.Contains("StartCommandTable") Then add($"{executionPath}.view", "unsupported", "Views with command tables require separate execution capability review; this milestone will not authorize them.")
                        ValidateExports(runRecords, source, executionPath, exportDestinations, add, result.Warnings)
                        ValidateNativeSetup(runRecords, source, executionPath, add)
                        ValidateEmail(runRecords, "EmailOnSuccess", "SuccessEmailProfile", executionPath, True, add)
                        ValidateEmail(runRecords, "EmailOnFailure", "FailureEmailProfile", executionPath, True, add)
                        ValidateEmail(runRecords, "EmailAttachments", "EmailAttachmentsProfile", executionPath, False, add)
                        ValidateDelivery(runRecords, executionPath, add)
                        ' Analysis input comes from this execution's own enabled export formats.
                        If VdmMcpSchedulerDocument.Value(runRecords, "AIAnalysis") = "True" Then ValidateAnalysisFiles("execution", runRecords, executionPath, EnabledExportFormats(runRecords), add)
                        ' Only a warning: the combination is valid, but the native runtime uses
                        ' the report's email body in place of the analysis body.
                        If VdmMcpSchedulerDocument.Value(runRecords, "AIAnalysis") = "True" AndAlso VdmMcpSchedulerDocument.Value(runRecords, "EmbedFR") = "True" Then result.Warnings.Add($"{executionPath}: Native Finished Report embedding uses the report's email body instead of the ordinary message/analysis body. These settings do not change that existing behavior.")
                        ' Including an execution in the job email depends on the job's master
                        ' email being enabled.
                        If VdmMcpSchedulerDocument.Value(runRecords, "IncludeInJobEmail") = "True" AndAlso VdmMcpSchedulerDocument.Value(draft.Records, "SendMasterEmail") <> "True" Then add($"{executionPath}.IncludeInJobEmail", "dependency", "Enable job SendMasterEmail and choose its profile, or leave IncludeInJobEmail disabled.")
                    Catch ex As McpException
                        add(executionPath, "invalid_configuration", ex.Message)
                    End Try
                End If
            Next
        Next
        ' Example: SendMasterEmail is True, but no enabled execution has IncludeInJobEmail with an
        ' enabled file export, so emailFormats is empty and this issue is raised.
        If VdmMcpSchedulerDocument.Value(draft.Records, "SendMasterEmail") = "True" AndAlso emailFormats.Count = 0 Then add("job.IncludeInJobEmail", "missing_master_email_exports", "Choose at least one enabled execution with IncludeInJobEmail and an enabled file export; the native master email is sent only when files contribute to it.")
        ' Job-level analysis can only read files that go out in the master email, so it is checked
        ' against the gathered emailFormats.
        If VdmMcpSchedulerDocument.Value(draft.Records, "JobAIAnalysis") = "True" Then ValidateAnalysisFiles("job", draft.Records, "job", emailFormats, add)
        If enabledExecutions = 0 Then add("views", "missing_enabled_execution", "Enable at least one view and execution before saving a runnable job definition.")
        result.Warnings.Add("Configuration validation only. No query, export, email or schedule ran. Runner identity, filesystem permissions, profile connectivity, export contents and runtime behavior remain unverified.")
        result.Warnings.Add("Save creates a new native job file; it does not register a calendar appointment. Future activation must revalidate execution permissions and source files on the actual runner.")
        ' Warns when any scope, at job or execution level, has analysis turned on, because
        ' scheduled runs may upload exported files.
        If VdmMcpSchedulerDocument.Value(draft.Records, "JobAIAnalysis") = "True" OrElse draft.Views.Any(Function(item) item.Executions.Any(Function(run) VdmMcpSchedulerDocument.Value(run.Records, "AIAnalysis") = "True")) Then result.Warnings.Add("AI analysis is configured only. At job-run time the existing VDM scheduler uses its configured API key/model and may upload exported files for analysis; MCP setup has made no model calls and has not checked API availability.")
        ' Warnings never block saving. Only issues do.
        result.ReadyToSave = result.Issues.Count = 0
        result.NeedsInput = Not result.ReadyToSave
        Return result
    End Function

    ''' <summary>
    ''' Checks every JSON-backed catalog field for the scope. Read returns Nothing for invalid JSON
    ''' or the wrong value type, and Timeout must be 1 to 1440 minutes, so 0 or 1441 fails. The
    ''' enabled flag controls only the delivery-dependency rule.
    ''' </summary>
    Private Sub ValidateAnalysis(ByVal scope As String, ByVal records As List(Of String), ByVal path As String, ByVal add As Action(Of String, String, String), Optional ByVal enabled As Boolean = True)
        For Each field In catalog.Fields.Values.Where(Function(item) item.Scope = scope AndAlso item.JsonProperty IsNot Nothing)
            Dim value = field.Read(records)
            If value Is Nothing Then
                add($"{path}.{field.Path}", "invalid_analysis_setting", "The saved native analysis setting has invalid JSON or the wrong value type. Correct it without replacing unrelated settings.")
            ElseIf field.JsonProperty = "Timeout" AndAlso (CInt(value) < 1 OrElse CInt(value) > 1440) Then
                add($"{path}.{field.Path}", "invalid_analysis_timeout", "Timeout must be from 1 to 1440 minutes.")
            End If
        Next
        If enabled Then
            Dim enabledKey = If(scope = "job", "JobAIAnalysis", "AIAnalysis")
            Dim deliveryKey = If(scope = "job", "SendMasterEmail", "EmailAttachments")
            ' At job scope, JobAIAnalysis needs SendMasterEmail. At execution scope, AIAnalysis
            ' needs EmailAttachments. Both issues are reported under the path's AIAnalysis entry.
            If VdmMcpSchedulerDocument.Value(records, enabledKey) = "True" AndAlso VdmMcpSchedulerDocument.Value(records, deliveryKey) <> "True" Then add($"{path}.AIAnalysis", "analysis_delivery_required", $"AI analysis belongs to this scope's email delivery. Enable {deliveryKey} and configure its email, or disable AIAnalysis.")
        End If
    End Sub

    ''' <summary>
    ''' Requires at least one export to analyse. Any format outside PDF, CSV, HTML and Text also
    ''' needs CodeInterpreter. For example, formats {PDF, XLSX} with CodeInterpreter not True raise
    ''' analysis_file_tool_required.
    ''' </summary>
    Private Sub ValidateAnalysisFiles(ByVal scope As String, ByVal records As List(Of String), ByVal path As String, ByVal formats As IEnumerable(Of String), ByVal add As Action(Of String, String, String))
        Dim supportedForSummary = New String() {"PDF", "CSV", "HTML", "Text"}
        Dim analysisFormats = formats.Distinct(StringComparer.Ordinal).ToArray()
        If analysisFormats.Length = 0 Then add($"{path}.AIAnalysis", "missing_analysis_exports", "Configure file exports for the existing scheduled analysis runtime. Job-level analysis uses executions included in the master email.")
        ' The catalog key combines scope and setting path. Object.Equals with True matches only a
        ' boxed Boolean True, so a missing or invalid value counts as not enabled.
        Dim codeInterpreterValue = catalog.Fields($"{scope}:AnalysisBridgitSettings.CodeInterpreter").Read(records)
        If analysisFormats.Any(Function(item) Not supportedForSummary.Contains(item)) AndAlso Not Object.Equals(codeInterpreterValue, True) Then add($"{path}.AnalysisBridgitSettings.CodeInterpreter", "analysis_file_tool_required", "Enable CodeInterpreter to analyze workbook/Office/image exports through the existing native analysis runtime; otherwise those files are not supplied as direct input-file content.")
    End Sub

    ''' <summary>
    ''' For each enabled output, adds every supported format whose record's first "||" field is
    ''' "True", so "True||..." counts. An enabled combined export always adds XLSX. Duplicates are
    ''' kept, and callers that need distinct values remove them.
    ''' </summary>
    Private Shared Function EnabledExportFormats(ByVal records As List(Of String)) As IEnumerable(Of String)
        Dim result As New List(Of String)()
        For Each output In VdmMcpSchedulerCatalog.Outputs
            If VdmMcpSchedulerDocument.Value(records, output & "_Enabled") = "True" Then
                For Each format As String In VdmMcpSchedulerCatalog.SupportedFormats(output)
                    If VdmMcpSchedulerDocument.Value(records, output & "_" & format).Split({"||"}, StringSplitOptions.None)(0) = "True" Then result.Add(format)
                Next
            End If
        Next
        If VdmMcpSchedulerDocument.Value(records, "CombinedExport_Enabled") = "True" Then result.Add("XLSX")
        Return result
    End Function

    ''' <summary>
    ''' Embedding the Finished Report needs both attachment email delivery and the FinishedReport
    ''' output. Each missing dependency is reported separately.
    ''' </summary>
    Private Shared Sub ValidateDelivery(ByVal records As List(Of String), ByVal path As String, ByVal add As Action(Of String, String, String))
        If VdmMcpSchedulerDocument.Value(records, "EmbedFR") = "True" Then
            If VdmMcpSchedulerDocument.Value(records, "EmailAttachments") <> "True" Then add($"{path}.EmbedFR", "embedded_report_delivery_required", "Enable execution EmailAttachments and choose its profile to embed the Finished Report.")
            If VdmMcpSchedulerDocument.Value(records, "FinishedReport_Enabled") <> "True" Then add($"{path}.EmbedFR", "embedded_report_required", "Enable the FinishedReport output and use a view with a saved Finished Report before embedding it.")
        End If
    End Sub

    ''' <summary>
    ''' Checks saved post-process, warehouse, Insights and print settings for completeness only.
    ''' Nothing here runs a command, connects to a database or touches a path.
    ''' </summary>
    Private Sub ValidateNativeSetup(ByVal records As List(Of String), ByVal source As VdmMcpSchedulerSource, ByVal path As String, ByVal add As Action(Of String, String, String))
        ' Checks EnableCommandPostProcess with CommandText, and EnablePowerShellPostProcess with
        ' PowerShellText.
        For Each key In {"Command", "PowerShell"}
            If VdmMcpSchedulerDocument.Value(records, "Enable" & key & "PostProcess") = "True" AndAlso String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, key & "Text")) Then add($"{path}.{key}Text", "missing_post_process_text", "Supply the native post-process text, or disable this post-process. It is saved only; MCP will not execute it.")
        Next
        For Each key In {"Details", "Summary"}
            ' Runs once for Details and once for Summary: the connection, the table and the
            ' matching view component must all be present.
            If VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & key) = "True" Then
                Dim connection = VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & key & "Connection")
                If String.IsNullOrWhiteSpace(connection) Then
                    add($"{path}.DataWarehouse{key}Connection", "missing_warehouse_connection", "Select the destination connection profile for the existing native warehouse setup.")
                Else
                    Try
                        ' An unapproved warehouse profile becomes an issue carrying the approval
                        ' message instead of aborting the execution's other checks.
                        approve(connection)
                    Catch ex As McpException
                        add($"{path}.DataWarehouse{key}Connection", "unavailable_warehouse_connection", ex.Message)
                    End Try
                End If
                If String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, "DataWarehouse" & key & "Table")) Then add($"{path}.DataWarehouse{key}Table", "missing_warehouse_table", "Specify the destination table name; no table lookup or write is performed during setup.")
                If Not source.Components.Contains(key) Then add($"{path}.DataWarehouse{key}", "missing_view_component", $"The saved view has no {key} configuration.")
            End If
        Next
        If VdmMcpSchedulerDocument.Value(records, "Insights") = "True" Then
            Dim location = VdmMcpSchedulerDocument.Value(records, "InsightsDataLocation")
            ' The location must be a fully qualified path. A relative path or a blank value fails.
            If String.IsNullOrWhiteSpace(location) OrElse Not Net48.IsPathFullyQualified(location) Then add($"{path}.InsightsDataLocation", "missing_insights_location", "Supply the absolute Insights data location for the runner; MCP does not create or inspect it.")
            Dim retentionDays As Integer
            ' Zero retention days is accepted. Empty or non-numeric text fails TryParse and is
            ' reported.
            If Not Integer.TryParse(VdmMcpSchedulerDocument.Value(records, "InsightsDataDuration"), retentionDays) OrElse retentionDays < 0 Then add($"{path}.InsightsDataDuration", "invalid_insights_duration", "Supply a nonnegative number of retention days, matching native Insights setup.")
        End If
        ' Printing needs the FinishedReport output enabled and a printer name. The printer itself
        ' is not looked up.
        If VdmMcpSchedulerDocument.Value(records, "FinishedReport_EnablePrint") = "True" Then
            If VdmMcpSchedulerDocument.Value(records, "FinishedReport_Enabled") <> "True" Then add($"{path}.FinishedReport.Enabled", "printing_report_required", "Enable FinishedReport to use its configured print setup.")
            If String.IsNullOrWhiteSpace(VdmMcpSchedulerDocument.Value(records, "FinishedReport_Printer")) Then add($"{path}.FinishedReport.Printer", "missing_printer", "Specify the printer name available on the runner. Printer availability is not tested by MCP.")
        End If
    End Sub

    ''' <summary>
    ''' Returns at once when the feature is off. The profile must exist (matched ignoring case) and
    ''' have readable metadata. Alerts always use the profile's default recipients. Job master email
    ''' uses EmailTo/EmailCC with no fallback. Execution attachments use MailTo and fall back to the
    ''' profile defaults when it is empty.
    ''' </summary>
    Private Sub ValidateEmail(ByVal records As List(Of String), ByVal enabledKey As String, ByVal profileKey As String, ByVal path As String, ByVal alert As Boolean, ByVal add As Action(Of String, String, String))
        If VdmMcpSchedulerDocument.Value(records, enabledKey) <> "True" Then Return
        Dim profile = VdmMcpSchedulerDocument.Value(records, profileKey)
        Dim selected = session.SchedulerEmailProfiles.FirstOrDefault(Function(item) String.Equals(item.Name, profile, StringComparison.OrdinalIgnoreCase))
        If selected Is Nothing Then add($"{path}.{profileKey}", "missing_email_profile", "Choose a configured profile from list_scheduler_email_profiles.") : Return
        If Not selected.MetadataAvailable Then add($"{path}.{profileKey}", "unverified_email_profile", "This profile's non-secret metadata could not be read. Review it in VDM.") : Return
        Dim recipients = If(alert, selected.DefaultRecipients, VdmMcpSchedulerDocument.Value(records, If(path = "job", "EmailTo", "MailTo")))
        Dim cc = VdmMcpSchedulerDocument.Value(records, If(path = "job", "EmailCC", "MailCC"))
        If Not alert AndAlso path <> "job" AndAlso recipients = "" Then recipients = selected.DefaultRecipients
        If Not ValidRecipients(selected.FromAddress) Then add($"{path}.{profileKey}", "invalid_sender", "The selected profile needs a valid sender.")
        If Not ValidRecipients(recipients) Then
            ' At job level an empty EmailTo is accepted when EmailCC is valid. For example,
            ' EmailTo "" with a valid CC raises no issue, but an invalid nonempty EmailTo is
            ' always reported.
            If path <> "job" OrElse recipients <> "" OrElse Not ValidRecipients(cc) Then add($"{path}.EmailTo", "missing_recipients", If(path = "job", "Master email requires explicit EmailTo or EmailCC; the native master sender does not use profile default recipients.", "Choose valid recipients. Success/failure alerts always use profile default recipients; attachment delivery can use EmailTo or profile defaults."))
        End If
        ' CC is checked only for non-alert email. Alerts ignore the CC setting.
        If Not alert AndAlso cc <> "" AndAlso Not ValidRecipients(cc) Then add($"{path}.EmailCC", "invalid_recipients", "Supply valid CC addresses separated by semicolons.")
    End Sub

    ''' <summary>
    ''' Every semicolon-separated part must parse as a MailAddress after trimming. A trailing
    ''' semicolon leaves an empty part, which MailAddress rejects, so the whole text is invalid.
    ''' </summary>
    Private Shared Function ValidRecipients(ByVal text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Try
            For Each recipient In text.Split(";"c)
                Dim address As New MailAddress(recipient.Trim())
            Next
            Return True
        Catch ex As FormatException
            Return False
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Raw-data option effects come first: a conflict becomes an issue and a mere override becomes
    ''' a warning. Then each enabled output, plus the combined workbook, is checked for filename,
    ''' directory, view component, date stamp, formats and layout, and its targets are added to the
    ''' job-wide destination set.
    ''' </summary>
    Private Sub ValidateExports(ByVal records As List(Of String), ByVal source As VdmMcpSchedulerSource, ByVal path As String, ByVal destinations As HashSet(Of String), ByVal add As Action(Of String, String, String), ByVal warnings As List(Of String))
        For Each definition In catalog.OptionEffects(records, Nothing, Nothing)
            If definition.Conflict Then
                add($"{path}.{definition.Path}", "incompatible_raw_data_formatting", $"{definition.Reason} Set RawDataMode=false to retain formatting, or set this option to {definition.EffectiveValue}.")
            Else
                warnings.Add($"{path}.{definition.Path}: {definition.Reason} Configured value: {definition.ConfiguredValue}; effective value: {definition.EffectiveValue}.")
            End If
        Next

        For Each output In VdmMcpSchedulerCatalog.Outputs.Concat({"CombinedExport"})
            If VdmMcpSchedulerDocument.Value(records, output & "_Enabled") <> "True" Then Continue For
            Dim outputPath = $"{path}.{output}"
            Dim fileName = VdmMcpSchedulerDocument.Value(records, output & "_FileName")
            Dim location = VdmMcpSchedulerDocument.Value(records, output & "_ExportLocation")
            ' An output counts as a file output when any catalog format record starts with "True",
            ' including formats this output does not support. The combined workbook always counts.
            Dim isFileOutput = output = "CombinedExport" OrElse VdmMcpSchedulerCatalog.Formats.Any(Function(item) VdmMcpSchedulerDocument.Value(records, output & "_" & item).Split({"||"}, StringSplitOptions.None)(0) = "True")
            If isFileOutput Then
                ' The base name is limited to 120 characters, must not contain invalid filename
                ' characters and must not end in a dot, because the exporter appends the
                ' extension.
                If String.IsNullOrWhiteSpace(fileName) OrElse fileName.Length > 120 OrElse fileName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse fileName.EndsWith(".", StringComparison.Ordinal) Then add($"{outputPath}.FileName", "missing_filename", "Choose a valid output base filename; the native exporter appends the extension.")
            End If
            ' A Finished Report needs an absolute directory even when it is only printed or
            ' embedded.
            If isFileOutput OrElse output = "FinishedReport" Then
                If String.IsNullOrWhiteSpace(location) OrElse Not Net48.IsPathFullyQualified(location) Then add($"{outputPath}.ExportLocation", "missing_output_directory", "Specify the absolute directory accessible to the scheduler runner. Native Finished Report setup needs it even for printing/embedding; MCP does not create or test it.")
            End If
            If output <> "CombinedExport" AndAlso Not source.Components.Contains(output) Then add(outputPath, "missing_view_component", $"The source view has no saved configuration for {output}")
            If VdmMcpSchedulerDocument.Value(records, output & "_AddDateBefore") = "True" OrElse VdmMcpSchedulerDocument.Value(records, output & "_AddDateAfter") = "True" Then
                Dim dateFormat = VdmMcpSchedulerDocument.Value(records, output & "_DateFormat")
                If String.IsNullOrWhiteSpace(dateFormat) Then
                    add($"{outputPath}.DateFormat", "missing_date_format", "Supply the native date-stamp format, for example yyyyMMdd.")
                Else
                    Try
                        ' Formats a fixed sample date with the invariant culture. "yyyyMMdd"
                        ' passes, while "yyyy/MM/dd" produces '/' and is rejected. A format string
                        ' that ToString cannot parse raises the same issue.
                        Dim probe = New DateTime(2026, 1, 2).ToString(dateFormat, Globalization.CultureInfo.InvariantCulture)
                        If probe.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then Throw New FormatException()
                    Catch ex As FormatException
                        add($"{outputPath}.DateFormat", "invalid_date_format", "Date format must produce filename-safe text.")
                    End Try
                End If
            End If

            Dim formats As New List(Of String)()
            If output = "CombinedExport" Then
                formats.Add("XLSX")
                Dim components = {"Details", "Summary", "Pivot", "Chart"}.Where(Function(item) VdmMcpSchedulerDocument.Value(records, "CombinedExport_" & item) = "True").ToArray()
                ' Order must list all four component names exactly once, in any order. For
                ' example, "Summary||Details||Chart||Pivot" passes, while a list with a repeat or
                ' a missing name fails. Which sheets are exported is set by the inclusion flags,
                ' not by Order.
                Dim order = VdmMcpSchedulerDocument.Value(records, "CombinedExport_Order").Split({"||"}, StringSplitOptions.RemoveEmptyEntries)
                If components.Length = 0 OrElse order.Length <> 4 OrElse order.Distinct(StringComparer.Ordinal).Count() <> order.Length OrElse ({"Details", "Summary", "Pivot", "Chart"}.Except(order, StringComparer.Ordinal).Any()) Then
                    add($"{outputPath}.Order", "missing_sheet_order", "Choose combined components and set Order to their desired sequence; the adapter retains the four native order entries while inclusion flags select exported sheets.")
                End If
                For Each component In components
                    If Not source.Components.Contains(component) Then add($"{outputPath}.{component}", "missing_view_component", $"The view has no saved {component} configuration for this combined workbook.")
                Next
            Else
                For Each format As String In VdmMcpSchedulerCatalog.Formats
                    ' Field 0 of a format record is its enabled flag, and the remaining "||"
                    ' fields are that format's options at fixed positions.
                    Dim config = VdmMcpSchedulerDocument.Value(records, output & "_" & format).Split({"||"}, StringSplitOptions.None)
                    If config(0) <> "True" Then Continue For
                    If Not VdmMcpSchedulerCatalog.SupportedFormats(output).Contains(format) Then
                        add($"{outputPath}.{format}", "unsupported_export_format", "VDM's native scheduler has no active exporter for this output/format. Disable it and choose a supported format from get_scheduler_capabilities.")
                        Continue For
                    End If
                    ' Adds the extension used for collision checks: an Image export uses the image
                    ' type stored in field 2 of its record, Text maps to "txt", and other formats
                    ' use their own name.
                    formats.Add(If(format = "Image", VdmMcpSchedulerDocument.Value(records, output & "_Image").Split({"||"}, StringSplitOptions.None).ElementAtOrDefault(2), If(format = "Text", "txt", format)))
                    Dim formatFields = catalog.Fields.Values.Where(Function(item) item.Output = output AndAlso item.Format = format AndAlso item.Index >= 0).ToArray()
                    ' Each positional catalog field has an expected field count. A record with a
                    ' different count is treated as an older layout, and the remaining checks for
                    ' that format are skipped.
                    If formatFields.Any(Function(item) VdmMcpSchedulerDocument.Value(records, item.Record).Split({"||"}, StringSplitOptions.None).Length <> item.FieldCount) Then
                        add($"{outputPath}.{format}", "legacy_export_layout", "This export uses an older or incomplete native option layout. Resave it in VDM before editing/saving through MCP.")
                        Continue For
                    End If
                    For Each field In formatFields.Where(Function(item) item.IsImageFormat)
                        Dim imageFormat = TryCast(field.Read(records), String)
                        ' The saved image format must be one of the field's choices, ignoring
                        ' case. A missing value is rejected too.
                        If Not field.Choices().Contains(imageFormat, StringComparer.OrdinalIgnoreCase) Then add($"{path}.{field.Path}", "invalid_image_format", "Choose a supported native image format from get_scheduler_capabilities; an unknown saved format must not silently fall back to PNG.")
                    Next
                    ' XLSX options are checked only on the full layout of at least 43 fields: 29
                    ' is the sheet name, 17 the export mode and 18 the export type, and both are
                    ' parsed by enum name from the printing library.
                    If format = "XLSX" AndAlso config.Length >= 43 Then
                        If config(29).Length > 31 OrElse config(29).IndexOfAny("[]:*?/\".ToCharArray()) >= 0 Then add($"{outputPath}.XLSX.Options.SheetName", "invalid_sheet_name", "Worksheet names must be at most 31 characters without []:*?/\.")
                        Dim xlsxMode = [Enum].Parse(GetType(DevExpress.XtraPrinting.XlsxExportMode), config(17)).ToString()
                        Dim xlsxType = [Enum].Parse(GetType(DevExpress.Export.ExportType), config(18)).ToString()
                        ' Any mode other than SingleFile is page-based. It needs the WYSIWYG type,
                        ' and grid outputs (Details, Summary, Pivot) also need UsePreviewExport.
                        If xlsxMode <> "SingleFile" AndAlso (xlsxType <> "WYSIWYG" OrElse ({"Details", "Summary", "Pivot"}.Contains(output) AndAlso VdmMcpSchedulerDocument.Value(records, output & "_UsePreviewExport") <> "True")) Then add($"{outputPath}.XLSX.Options.ExportMode", "incompatible_export_mode", "Page-based XLSX export requires ExportType=WYSIWYG and, for grid outputs, UsePreviewExport=true. Otherwise choose SingleFile.")
                    ElseIf format = "XLS" Then
                        ' In the XLS layout, field 11 is the sheet name and field 2 the export
                        ' mode. The same 31-character and character rules apply.
                        If config(11).Length > 31 OrElse config(11).IndexOfAny("[]:*?/\".ToCharArray()) >= 0 Then add($"{outputPath}.XLS.Options.SheetName", "invalid_sheet_name", "Worksheet names must be at most 31 characters without []:*?/\.")
                        If [Enum].Parse(GetType(DevExpress.XtraPrinting.XlsExportMode), config(2)).ToString() <> "SingleFile" AndAlso {"Details", "Summary", "Pivot"}.Contains(output) AndAlso VdmMcpSchedulerDocument.Value(records, output & "_UsePreviewExport") <> "True" Then add($"{outputPath}.XLS.Options.ExportMode", "incompatible_export_mode", "Page-based XLS grid exports require UsePreviewExport=true.")
                    End If
                Next
                If formats.Count = 0 Then
                    ' FinishedReport without a file format is a supported native setup: PDF is rendered for printing or embedding.
                    If output <> "FinishedReport" OrElse (VdmMcpSchedulerDocument.Value(records, "FinishedReport_EnablePrint") <> "True" AndAlso VdmMcpSchedulerDocument.Value(records, "EmbedFR") <> "True") Then add(outputPath, "missing_export_format", "Enable a supported file format, or use native Finished Report printing/embedding setup.")
                End If
            End If
            For Each format As String In formats
                ' Builds the job-wide key as directory, base name and extension with trailing
                ' separators trimmed. For example, C:\Out\ plus Sales plus PDF gives
                ' C:\Out\Sales.PDF, and a second export with that key, compared ignoring case, is
                ' a collision.
                Dim destination = $"{location.TrimEnd("\"c, "/"c)}\{fileName}.{format}"
                If Not destinations.Add(destination) Then add($"{outputPath}.FileName", "output_collision", "Two enabled exports target the same base filename/location/format. Choose distinct names to avoid runtime overwrites.")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends .vdmj unless the name already ends with it in any letter case. Nothing passes
    ''' through unchanged, and resolution handles it afterwards.
    ''' </summary>
    Private Shared Function WithExtension(ByVal name As String) As String
        If name Is Nothing OrElse name.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase) Then Return name
        Return name & ".vdmj"
    End Function

    ''' <summary>
    ''' Validates a bare job filename and returns it without the extension. For example,
    ''' "Daily.vdmj" gives "Daily", and "Reports\Daily" is rejected because GetFileName would strip
    ''' the directory.
    ''' </summary>
    Private Shared Function JobName(ByVal name As String) As String
        TextValue(name, 120)
        If IO.Path.GetFileName(name) <> name OrElse name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse name.EndsWith(".", StringComparison.Ordinal) Then Throw New McpException("Supply a job filename without directories or reserved characters.")
        If Not name.EndsWith(".vdmj", StringComparison.OrdinalIgnoreCase) Then Return name
        Return IO.Path.GetFileNameWithoutExtension(name)
    End Function

    ''' <summary>
    ''' Rejects blank text, text longer than the limit, leading or trailing spaces, the "!!" record
    ''' separator, and NUL, CR or LF, since any of these would break the line-based native record
    ''' format.
    ''' </summary>
    Private Shared Sub TextValue(ByVal value As String, ByVal length As Integer)
        If String.IsNullOrWhiteSpace(value) OrElse value.Length > length OrElse value <> value.Trim() OrElse value.Contains("!!", StringComparison.Ordinal) OrElse value.IndexOfAny({ChrW(0), ControlChars.Cr, ControlChars.Lf}) >= 0 Then Throw New McpException("Supply nonempty single-line text within native format limits.")
    End Sub

    ''' <summary>
    ''' Runs one tool operation at a time. Read-only operations need Browse and everything else
    ''' needs Manage. Draft edits clone the stored draft, apply the change, check access and the
    ''' caller's verify again, then commit the clone with a new revision. Cancellation is observed
    ''' before work and before each commit or save.
    ''' </summary>
    Friend Async Function RunAsync(operation As String, request As VdmMcpSchedulerRequest, verify As Action, token As Threading.CancellationToken) As Task(Of Object)
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            ' Operations in this list need only Browse, and any other operation name, including
            ' unknown ones, needs Manage.
            RequireAccess(Not {"instructions", "capabilities", "discover", "email_profiles", "inspect_view", "open", "get", "validate"}.Contains(operation))
            verify()
            token.ThrowIfCancellationRequested()
            Select Case operation
                Case "instructions" : Return Instructions()
                Case "capabilities" : Return catalog.Describe(request.Scope, request.Output, request.Format)
                Case "discover"
                    If Not {"jobs", "views"}.Contains(request.Resource) Then Throw New McpException("resource must be jobs or views.")
                    ' Lists .vdmj files under the job root or .vdm files under the view root, with
                    ' the caller's offset and limit.
                    Return VdmMcpSchedulerFiles.List(If(request.Resource = "jobs", session.SchedulerJobRoot, session.SchedulerViewRoot), If(request.Resource = "jobs", ".vdmj", ".vdm"), request.Offset, request.Limit)
                Case "email_profiles"
                    ' Example: 45 profiles with offset 40 and limit 20 return 5 profiles and total
                    ' 45. A limit of 0 or above 100, or a negative offset, is rejected.
                    If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then Throw New McpException("Use offset >= 0 and limit between 1 and 100.")
                    Dim profiles = session.SchedulerEmailProfiles.Where(Function(profile) request.ProfileName Is Nothing OrElse String.Equals(profile.Name, request.ProfileName, StringComparison.OrdinalIgnoreCase)).OrderBy(Function(profile) profile.Name, StringComparer.OrdinalIgnoreCase).ToArray()
                    ' captured_at_startup is true only while no refresh time has been recorded.
                    Return New With {.profiles = profiles.Skip(request.Offset).Take(request.Limit).ToArray(), .total = profiles.Length, .offset = request.Offset, .limit = request.Limit, .captured_at_startup = Not session.EmailProfilesRefreshedUtc.HasValue, .last_refreshed_at_utc = session.EmailProfilesRefreshedUtc, .credentials_included = False, .email_sent = False, .note = "Configured profile names, transport, sender and default recipients only. Success/failure alerts use profile default recipients; attachment/job delivery can override recipients. No delivery/connectivity was tested. Use refresh_scheduler_email_profiles after local saves to explicitly recapture safe metadata. Never put passwords or client secrets in MCP/chat."}
                Case "inspect_view" : Return DescribeSource(ReadSource(request.ViewName, request.ConnectionId))
                Case "create"
                    Dim name = JobName(request.JobName)
                    ' Copies the template so edits to the draft never change the catalog's shared
                    ' template list.
                    Return AddDraft(New VdmMcpSchedulerDocument() With {.Name = name, .Records = New List(Of String)(catalog.JobTemplate)})
                Case "open"
                    ' Resolves the name under the job root with the .vdmj extension and stores the
                    ' file's contents as a new draft, which counts toward the 20-draft cap.
                    Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(request.JobName), ".vdmj")
                    Return AddDraft(VdmMcpSchedulerDocument.Read(path))
                Case Else
                    ' Every remaining operation works on an existing draft from this session.
                    Dim draft = GetDraft(request.JobId)
                    If operation = "get" Then
                        If request.ViewId IsNot Nothing Then
                            Dim view = FindView(draft, request.ViewId)
                            ' Only checks that the ids exist, because Describe would otherwise
                            ' just filter them out silently.
                            If request.ExecutionId IsNot Nothing Then Call FindExecution(view, request.ExecutionId)
                        ElseIf request.ExecutionId IsNot Nothing Then
                            Throw New McpException("Supply view_id when selecting an execution.")
                        End If
                        ' Called only to reject an invalid output/format pair. Its result is
                        ' discarded.
                        If request.Output IsNot Nothing Then catalog.Describe("execution", request.Output, request.Format)
                        Return Describe(draft, request)
                    End If
                    ' Optimistic concurrency check: a caller that has not read the draft's latest
                    ' revision cannot validate, save or edit it.
                    If request.ExpectedRevision <> draft.Revision Then Throw New McpException("The job revision changed. Read get_scheduler_job and reassess before updating, validating or saving.")
                    If operation = "validate" Then Return Validation(draft, token)
                    If operation = "save" Then
                        Dim checks = Validation(draft, token)
                        ' Unresolved issues return a not-saved result instead of throwing, so the
                        ' caller gets the full list of issues.
                        If checks.Issues.Count > 0 Then Return New With {.job_id = draft.Id, .expected_revision = draft.Revision, .saved = False, .ready_to_save = False, .needs_input = True, .issues = checks.Issues, .warnings = checks.Warnings, .scheduled = False, .executed = False}
                        ' Checked again after the possibly long validation, so a session that lost
                        ' Manage access or was cleared during it cannot write.
                        RequireAccess(True) : verify() : token.ThrowIfCancellationRequested()
                        ' The filename comes from the request and goes through the same checks as
                        ' "create", not from the draft's stored name.
                        Dim saved = VdmMcpSchedulerFiles.Save(session.SchedulerJobRoot, JobName(request.JobName), draft, token)
                        Return New With {.job_id = draft.Id, .expected_revision = draft.Revision, .saved = saved, .warnings = checks.Warnings, .sql_executed = False, .email_sent = False, .displayed_in_vdm = False, .scheduled = False, .uses_vdm_model_api = False}
                    End If

                    ' Edits go to a clone, so an exception part way through an edit leaves the
                    ' stored draft and its revision unchanged.
                    Dim working = draft.Clone()
                    Select Case operation
                        Case "add_view"
                            If working.Views.Count >= 50 Then Throw New McpException("A job supports at most 50 views.")
                            Dim selected = ReadSource(request.ViewName, request.ConnectionId)
                            ' A source view may appear only once per job, matched by saved path
                            ' ignoring case. Further runs of it are added as executions.
                            If working.Views.Any(Function(candidate) String.Equals(VdmMcpSchedulerDocument.Value(candidate.Records, "View"), selected.Document.SavedPath, StringComparison.OrdinalIgnoreCase)) Then Throw New McpException("That view is already in the job. Add another execution to its existing view_id.")
                            Dim view As New VdmMcpSchedulerView() With {.Records = New List(Of String) From {"!!View!!" & selected.Document.SavedPath, "!!Enabled!!True"}}
                            working.Views.Add(view)
                            ' Records the source revision so Validation can detect a later change
                            ' to the view file.
                            view.SourceRevision = selected.Document.Revision
                        Case "add_execution"
                            Dim view = FindView(working, request.ViewId)
                            ' The 200-execution cap counts executions across all views of the job.
                            If working.Views.Sum(Function(item) item.Executions.Count) >= 200 Then Throw New McpException("A job supports at most 200 executions.")
                            Dim run As VdmMcpSchedulerExecution
                            If request.CopyFromExecutionId IsNot Nothing Then
                                ' A copied execution keeps its settings and parameters but gets a
                                ' fresh id. ConnectionProfileName, JobName and View are still
                                ' overwritten below.
                                run = FindExecution(view, request.CopyFromExecutionId).Clone()
                                run.Id = Guid.NewGuid().ToString("N")
                            Else
                                ' A new execution reads the view with the requested connection,
                                ' updates the view's revision, and starts from the template plus
                                ' the view's parameter definitions. Defaults from field 3 are
                                ' applied first, so request values can override them later.
                                Dim selected = ReadSource(RelativeView(view), request.ConnectionId)
                                view.SourceRevision = selected.Document.Revision
                                run = New VdmMcpSchedulerExecution() With {.Records = New List(Of String)(catalog.ExecutionTemplate)}
                                run.Records.AddRange(VdmMcpSchedulerSource.ExecutionParameters(selected))
                                Dim values As New Dictionary(Of String, Text.Json.JsonElement)(StringComparer.OrdinalIgnoreCase)
                                For Each field In selected.Parameters
                                    If field(3) <> "" Then values(field(0).Trim("?"c)) = JsonSerializer.SerializeToElement(field(3))
                                Next
                                VdmMcpSchedulerSource.SetParameters(run.Records, values)
                            End If
                            ' The name must pass the single-line text rules and be unique in this
                            ' view ignoring case, matching the check in Validation.
                            TextValue(request.ExecutionName, 120)
                            If view.Executions.Any(Function(item) String.Equals(VdmMcpSchedulerDocument.Value(item.Records, "JobName"), request.ExecutionName, StringComparison.OrdinalIgnoreCase)) Then Throw New McpException("Execution names must be unique within their view.")
                            approve(request.ConnectionId)
                            VdmMcpSchedulerDocument.SetValue(run.Records, "JobName", request.ExecutionName)
                            VdmMcpSchedulerDocument.SetValue(run.Records, "ConnectionProfileName", request.ConnectionId)
                            VdmMcpSchedulerDocument.SetValue(run.Records, "View", VdmMcpSchedulerDocument.Value(view.Records, "View"))
                            ' Settings are applied after the name, profile and view are set, and
                            ' parameter values last, so the request's values take priority.
                            catalog.Apply("execution", run.Records, request.Settings)
                            VdmMcpSchedulerSource.SetParameters(run.Records, request.ParameterValues)
                            view.Executions.Add(run)
                        Case "update"
                            Dim target As List(Of String)
                            ' The scope chooses which record list receives the settings. Execution
                            ' scope needs both view_id and execution_id.
                            Select Case request.Scope
                                Case "job" : target = working.Records
                                Case "view" : target = FindView(working, request.ViewId).Records
                                Case "execution" : target = FindExecution(FindView(working, request.ViewId), request.ExecutionId).Records
                                Case Else : Throw New McpException("scope must be job, view or execution.")
                            End Select
                            catalog.Apply(request.Scope, target, request.Settings)
                            If request.ParameterValues IsNot Nothing Then
                                If request.Scope <> "execution" Then Throw New McpException("Parameter values belong to an execution.")
                                VdmMcpSchedulerSource.SetParameters(target, request.ParameterValues)
                            End If
                        Case "remove"
                            Dim view = FindView(working, request.ViewId)
                            ' Without execution_id the whole view and all its executions are
                            ' removed.
                            If request.ExecutionId Is Nothing Then working.Views.Remove(view) Else view.Executions.Remove(FindExecution(view, request.ExecutionId))
                        Case Else : Throw New McpException("Unknown scheduler draft operation.")
                    End Select
                    ' Checked again after the edit, since reading a source view can take time. A
                    ' cleared session or lost Manage access leaves the stored draft unchanged.
                    RequireAccess(True) : verify() : token.ThrowIfCancellationRequested()
                    ' A new revision makes every earlier expected_revision stale for this draft.
                    working.Revision = Guid.NewGuid().ToString("N")
                    SyncLock drafts
                        ' Checked again under the drafts lock so a Clear that ran after the
                        ' previous check cannot be followed by this commit.
                        RequireAccess(True)
                        drafts(working.Id) = working
                    End SyncLock
                    Return Describe(working)
            End Select
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Checks that a saved job is ready for scheduling. It hashes the file, validates a fresh read
    ''' of it, then hashes the file again. The path and the first digest are returned only when
    ''' there are no issues and the file did not change in between.
    ''' </summary>
    Friend Async Function InspectForCalendarAsync(ByVal name As String, ByVal token As System.Threading.CancellationToken) As Task(Of KeyValuePair(Of String, String))
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            RequireAccess(False)
            Dim path = VdmMcpSchedulerFiles.Resolve(session.SchedulerJobRoot, WithExtension(name), ".vdmj")
            Dim digest = VdmMcpCalendarStore.Digest(IO.File.ReadAllBytes(path))
            Dim job = VdmMcpSchedulerDocument.Read(path)
            Dim checks = Validation(job, token)
            ' Issues are serialized into the message so the caller can see which requirements
            ' block scheduling.
            If checks.Issues.Count > 0 Then Throw New McpException("The saved job is not ready for scheduling. Open and validate it with the scheduler job tools: " & name & ". Requirements: " & JsonSerializer.Serialize(checks.Issues))
            ' A file rewritten during validation fails here, so the returned digest always matches
            ' the contents that were validated.
            If VdmMcpCalendarStore.Digest(IO.File.ReadAllBytes(path)) <> digest Then Throw New McpException("The saved job changed while it was inspected. Validate the appointment again.")
            Return New KeyValuePair(Of String, String)(path, digest)
        Finally
            gate.Release()
        End Try
    End Function

End Class
