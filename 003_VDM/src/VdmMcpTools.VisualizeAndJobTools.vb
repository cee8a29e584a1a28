' Exposes Visualize dashboard, scheduler job and master job operations as MCP server tools, each a
' thin adapter that copies its snake_case arguments into a request object. It then hands that
' object, with a fixed tool name and an operation verb, to one of three shared result helpers in
' this partial class. Visualize tools build a VdmMcpVisualizeRequest and pass a lambda that calls
' applicationTools.VisualizeAsync. Scheduler tools build a VdmMcpSchedulerRequest for
' SchedulerResultAsync, and master-job tools, plus single-job run preparation, build a
' VdmMcpMasterJobRequest for MasterJobResultAsync. No method checks, defaults or transforms input
' beyond the defaults in its own signature, so every revision, permission and draft rule applies
' after the handoff. The Description texts set the client call order: create or open a draft, edit
' with the current expected_revision, validate, then save.
Imports System.ComponentModel
Imports System.Text.Json
Imports ModelContextProtocol.Protocol
Imports ModelContextProtocol.Server

Partial Friend NotInheritable Class VdmMcpTools

    ''' <summary>
    ''' Clients see the attribute values as the tool definition: Name is the tool identifier, the
    ''' ReadOnly, Destructive and OpenWorld flags are behaviour hints, and the Description text is
    ''' the tool's instructions. ReadOnly is bracketed because it is a Visual Basic keyword. In this
    ''' class only create_visualize, remove_scheduler_job_item and run_master_job_in_vdm set
    ''' Destructive to True, and only run_master_job_in_vdm sets OpenWorld to True. Visual Basic
    ''' requires Optional parameters to come last, which is why cancellationToken sits between the
    ''' required and optional arguments.
    ''' </summary>
    <McpServerTool(Name:="create_visualize", [ReadOnly]:=False, Destructive:=True, OpenWorld:=False), Description("Start a detached native Visualize dashboard from one query in a session view_id. Executes SQL ONCE under existing per-connection permissions with typed parameter_values and bounded rows. Submit read-only SQL only; MCP rejects recognized write statements, but SQL and stored procedures run with the connection's database permissions. Never automatically retry initialization. Missing values return needs_parameters before opening a connection. Returns dashboard_id, expected_revision, exact fields, full XML and native examples. Complete MCP-created source views preserve other sections such as Finished Reports. No saving, model call or forms.")>
    Public Function CreateVisualize(connection_id As String, view_id As String, cancellationToken As Threading.CancellationToken, Optional parameter_values As Dictionary(Of String, JsonElement) = Nothing, Optional max_rows As Integer = 100, Optional timeout_seconds As Integer = 30) As Task(Of CallToolResult)
        ' The outer cancellationToken goes to ApplicationResultAsync, but VisualizeAsync receives
        ' the token the helper passes into the lambda, so cancelling the dashboard work follows
        ' whatever token the helper supplies. max_rows and timeout_seconds arrive as 100 and 30
        ' when omitted and are forwarded unchanged. parameter_values stays Nothing when omitted.
        ' The string "create_visualize" must match the attribute Name, as in every other tool
        ' here.
        Return ApplicationResultAsync("create_visualize", Function(token) applicationTools.VisualizeAsync("create", New VdmMcpVisualizeRequest With {.ConnectionId = connection_id, .ViewId = view_id, .ParameterValues = parameter_values, .MaxRows = max_rows, .TimeoutSeconds = timeout_seconds}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' capability_ids is an array that is Nothing when the client omits it. The count limit stated
    ''' in the description is not applied in this method.
    ''' </summary>
    <McpServerTool(Name:="get_visualize_context", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Read a detached dashboard's current expected_revision, complete row-free native XML, exact field types, bounded preview scope and known-good native example XML. Request up to 8 capability_ids from get_visualize_instructions for installed native capability cards. No SQL/model calls/forms; context contains no raw preview rows.")>
    Public Function GetVisualizeContext(connection_id As String, dashboard_id As String, cancellationToken As Threading.CancellationToken, Optional capability_ids As String() = Nothing) As Task(Of CallToolResult)
        ' Verb "context" selects the read path. Only ConnectionId, DashboardId and CapabilityIds
        ' are set, so every other request property keeps its default value.
        Return ApplicationResultAsync("get_visualize_context", Function(token) applicationTools.VisualizeAsync("context", New VdmMcpVisualizeRequest With {.ConnectionId = connection_id, .DashboardId = dashboard_id, .CapabilityIds = capability_ids}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Unlike create_visualize, this tool carries two revision strings, one for the dashboard and
    ''' one for the guidance the XML was written against. Both come from earlier calls:
    ''' create_visualize or get_visualize_context for the dashboard, and get_visualize_instructions
    ''' for the guidance.
    ''' </summary>
    <McpServerTool(Name:="apply_visualize_design", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Validate and render COMPLETE native dashboard_xml authored by the connected assistant following get_visualize_instructions. Requires current expected_revision and guidance_revision. Preserve the Detail source and exact live fields. Uses an isolated cancellable native renderer, returning a NEW revision plus PNGs and XML for client review. Failed designs retain the previous revision. No SQL, model calls, files saved or forms. No external sources/assets/maps/scripts/custom items/native commands. Review every returned tab image, bindings, formatting, filters and bounded data scope before saving.")>
    Public Function ApplyVisualizeDesign(connection_id As String, dashboard_id As String, expected_revision As String, guidance_revision As String, dashboard_xml As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' dashboard_xml is forwarded whole as DashboardXml. No parsing, trimming or size limit is
        ' applied at this layer, so the complete document reaches VisualizeAsync under verb
        ' "apply".
        Return ApplicationResultAsync("apply_visualize_design", Function(token) applicationTools.VisualizeAsync("apply", New VdmMcpVisualizeRequest With {.ConnectionId = connection_id, .DashboardId = dashboard_id, .ExpectedRevision = expected_revision, .GuidanceRevision = guidance_revision, .DashboardXml = dashboard_xml}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Takes the same identifiers as apply_visualize_design without the XML or guidance revision.
    ''' This makes it a lookup keyed by dashboard and exact revision.
    ''' </summary>
    <McpServerTool(Name:="get_visualize_preview", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Retrieve retained native PNGs and complete row-free XML for a validated dashboard's exact expected_revision. No SQL or rendering rerun, model call or form. Images cover each tab individually, not all interactions or full-query results. The connected assistant must inspect this evidence using the shared render-review agent.")>
    Public Function GetVisualizePreview(connection_id As String, dashboard_id As String, expected_revision As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "preview" with ConnectionId, DashboardId and ExpectedRevision set. A client holding
        ' a revision returned by apply_visualize_design passes it back here unchanged.
        Return ApplicationResultAsync("get_visualize_preview", Function(token) applicationTools.VisualizeAsync("preview", New VdmMcpVisualizeRequest With {.ConnectionId = connection_id, .DashboardId = dashboard_id, .ExpectedRevision = expected_revision}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' view_name names the new saved view and review_notes carries the client's free-text review.
    ''' Both are plain strings with no format enforced in this method.
    ''' </summary>
    <McpServerTool(Name:="save_visualize", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Save a rendered and client-reviewed Visualize dashboard to a NEW native .vdm in Views/MCP. Supply current expected_revision and review_notes describing actual PNG/XML inspection, completeness and unverified scope. Preserves full SQL/native parameter definitions and other source-view sections including Finished Reports, notes and charts; excludes captured preview rows and supplied execution values. Never overwrites. No SQL/model call/forms. Only if explicitly asked to display, use open_view then show_view_in_vdm.")>
    Public Function SaveVisualize(connection_id As String, dashboard_id As String, expected_revision As String, view_name As String, review_notes As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "save". ViewName and ReviewNotes are the only properties beyond the shared
        ' identifiers that this tool adds to the request.
        Return ApplicationResultAsync("save_visualize", Function(token) applicationTools.VisualizeAsync("save", New VdmMcpVisualizeRequest With {.ConnectionId = connection_id, .DashboardId = dashboard_id, .ExpectedRevision = expected_revision, .ViewName = view_name, .ReviewNotes = review_notes}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' This tool and the next are the discovery entry points of the scheduler workflow. Neither
    ''' takes an identifier, so both can be called before any draft exists.
    ''' </summary>
    <McpServerTool(Name:="get_scheduler_instructions", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Read the shared MCP scheduler authoring agent/workflow and current access. The connected assistant discovers native settings, asks focused questions, builds detached job/view/execution drafts, validates and saves native .vdmj files. No scheduling, SQL, execution, email, exports, forms or model API calls. Requires Scheduler Browse or Manage.")>
    Public Function GetSchedulerInstructions(cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' SchedulerResultAsync takes the request object directly rather than a lambda, unlike the
        ' Visualize helper. The empty VdmMcpSchedulerRequest means no property is set for the
        ' "instructions" verb.
        Return SchedulerResultAsync("get_scheduler_instructions", "instructions", New VdmMcpSchedulerRequest, cancellationToken)
    End Function

    ''' <summary>
    ''' scope defaults to "all", and output and format default to Nothing. A client calling with no
    ''' arguments therefore asks for every settings level without export drill-down.
    ''' </summary>
    <McpServerTool(Name:="get_scheduler_capabilities", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Discover the COMPLETE scheduler JOB SETUP toolset, workflow, supported/unavailable features, and exact typed native settings/defaults. Default scope=all returns job, view and execution settings together; choose scope job/view/execution to drill down. Includes master and execution emails, messages, AIAnalysis and separate AnalysisBridgitSettings. For export options supply output Details/Summary/Pivot/Chart/FinishedReport/CombinedExport and optional format XLSX/XLS/PDF/CSV/DOCX/HTML/MHT/RTF/Text/Image (availability varies). Configuration only: no job execution, model calls, API-key access or forms. Saved analysis uses VDM's existing runtime at job-run time.")>
    Public Function GetSchedulerCapabilities(cancellationToken As Threading.CancellationToken, Optional scope As String = "all", Optional output As String = Nothing, Optional format As String = Nothing) As Task(Of CallToolResult)
        ' The same Scope property is also used by update_scheduler_job, where it names the node
        ' level being edited rather than a discovery filter.
        Return SchedulerResultAsync("get_scheduler_capabilities", "capabilities", New VdmMcpSchedulerRequest With {.Scope = scope, .Output = output, .Format = format}, cancellationToken)
    End Function

    ''' <summary>
    ''' resource defaults to "jobs", offset to 0 and limit to 50, so a bare call asks for the first
    ''' page of job filenames. No bounds are applied to offset or limit here.
    ''' </summary>
    <McpServerTool(Name:="list_scheduler_resources", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("List paged native job or view filenames under VDM's captured scheduler/view directories. resource is jobs or views. Returns relative names suitable for open_scheduler_job/inspect_scheduler_view/add_scheduler_job_view. Does not load layouts, run jobs/SQL or send email. Requires Scheduler Browse/Manage.")>
    Public Function ListSchedulerResources(cancellationToken As Threading.CancellationToken, Optional resource As String = "jobs", Optional offset As Integer = 0, Optional limit As Integer = 50) As Task(Of CallToolResult)
        ' Verb "discover" is also used by list_master_jobs, but that call goes through
        ' MasterJobResultAsync. Verb strings only need to be distinct within one helper; "create",
        ' "open", "get", "validate", "save" and "instructions" are reused the same way.
        Return SchedulerResultAsync("list_scheduler_resources", "discover", New VdmMcpSchedulerRequest With {.Resource = resource, .Offset = offset, .Limit = limit}, cancellationToken)
    End Function

    ''' <summary>
    ''' profile_name narrows the listing to one profile when given and is Nothing otherwise. The
    ''' paging defaults match list_scheduler_resources.
    ''' </summary>
    <McpServerTool(Name:="list_scheduler_email_profiles", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Discover available email profiles for job delivery, attachments and success/failure alerts. Returns configured name, transport, sender, default recipients and metadata availability only; never passwords, SMTP login or Graph secrets/identifiers. Optional profile_name selects one profile. Captured when sharing starts. Alert recipients come from the selected profile; delivery overrides are separate. No email is sent and connectivity is untested. Requires Scheduler Browse/Manage.")>
    Public Function ListSchedulerEmailProfiles(cancellationToken As Threading.CancellationToken, Optional profile_name As String = Nothing, Optional offset As Integer = 0, Optional limit As Integer = 50) As Task(Of CallToolResult)
        ' ProfileName, Offset and Limit are the only properties set for verb "email_profiles".
        ' Paging and selection travel together, so one call can carry both.
        Return SchedulerResultAsync("list_scheduler_email_profiles", "email_profiles", New VdmMcpSchedulerRequest With {.ProfileName = profile_name, .Offset = offset, .Limit = limit}, cancellationToken)
    End Function

    ''' <summary>
    ''' This is a standalone read that takes a connection and a relative view name but no job_id. It
    ''' can be used before a job draft exists, ahead of add_scheduler_job_view.
    ''' </summary>
    <McpServerTool(Name:="inspect_scheduler_view", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Inspect a saved Advanced Query view's actual native parameter requirements, configured components, source revision and queries before adding job executions. view_name is relative to the captured VDM Views directory; connection_id must be approved. Complete view sections are read as opaque records; no forms, parameter SQL, source SQL or layouts are executed. Static scalar parameters only in this authoring milestone.")>
    Public Function InspectSchedulerView(connection_id As String, view_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "inspect_view" with ConnectionId and ViewName. These are the same two properties
        ' add_scheduler_job_view sends, together with a job and revision.
        Return SchedulerResultAsync("inspect_scheduler_view", "inspect_view", New VdmMcpSchedulerRequest With {.ConnectionId = connection_id, .ViewName = view_name}, cancellationToken)
    End Function

    ''' <summary>
    ''' Starting point of the single-job draft workflow. The returned job_id and expected_revision
    ''' feed every later edit, validate and save call.
    ''' </summary>
    <McpServerTool(Name:="create_scheduler_job", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Create a detached native scheduler job draft with captured VDM defaults. Returns job_id and expected_revision. job_name is a filename/base name. Requires Scheduler Manage. Does not save, schedule, execute, send email, produce exports or open forms. Read instructions/capabilities and add views/executions before validation.")>
    Public Function CreateSchedulerJob(job_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Only JobName is set. The same property also carries the relative filename for
        ' open_scheduler_job and the new filename for save_scheduler_job.
        Return SchedulerResultAsync("create_scheduler_job", "create", New VdmMcpSchedulerRequest With {.JobName = job_name}, cancellationToken)
    End Function

    ''' <summary>
    ''' Produces a draft from an existing file, after which the draft is handled exactly like one
    ''' from create_scheduler_job. Both return a job_id and revisions for the edit tools.
    ''' </summary>
    <McpServerTool(Name:="open_scheduler_job", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Read a native .vdmj job under the captured scheduler directory into a detached draft. Returns job/view/execution IDs and revisions with editable settings/parameters; unknown native records are preserved without being exposed as arbitrary settings. No existing file or desktop job is changed. Saving edits creates a NEW job file. Requires Scheduler Browse/Manage; no execution/scheduling.")>
    Public Function OpenSchedulerJob(job_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "open" with JobName taken from list_scheduler_resources output. The file name is
        ' passed as given, with no path handling in this method.
        Return SchedulerResultAsync("open_scheduler_job", "open", New VdmMcpSchedulerRequest With {.JobName = job_name}, cancellationToken)
    End Function

    ''' <summary>
    ''' view_id, execution_id, output and format are optional selectors that default to Nothing. A
    ''' call with only job_id therefore asks for the whole draft.
    ''' </summary>
    <McpServerTool(Name:="get_scheduler_job", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Read a detached job's revision, general settings, configured-export summary, view/execution hierarchy and native-literal parameter values. To inspect exact CURRENT export options before editing, select view_id/execution_id/output and optional format XLSX/XLS/PDF/CSV/DOCX/HTML/MHT/RTF/Text/Image (availability varies by output); capability discovery supplies choices separately. Reread after conflicts; reassess before retrying. Does not run/schedule/alter anything. Requires Scheduler Browse/Manage.")>
    Public Function GetSchedulerJob(job_id As String, cancellationToken As Threading.CancellationToken, Optional view_id As String = Nothing, Optional execution_id As String = Nothing, Optional output As String = Nothing, Optional format As String = Nothing) As Task(Of CallToolResult)
        ' Verb "get" sets all five selector properties, including those left as Nothing. The
        ' helper receives the full request shape whether or not selectors were supplied.
        Return SchedulerResultAsync("get_scheduler_job", "get", New VdmMcpSchedulerRequest With {.JobId = job_id, .ViewId = view_id, .ExecutionId = execution_id, .Output = output, .Format = format}, cancellationToken)
    End Function

    ''' <summary>
    ''' Each edit tool from here to remove_scheduler_job_item takes expected_revision and, according
    ''' to its description, returns a new one. A client must carry the latest revision forward into
    ''' the next edit.
    ''' </summary>
    <McpServerTool(Name:="add_scheduler_job_view", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Add a saved native Advanced Query view to a detached job. Requires current expected_revision, approved connection_id and view_name relative to captured Views directory. Returns a stable view_id and NEW revision. One view can contain multiple named executions; do not duplicate the view for different parameter values. Inspects native definitions without SQL/forms and retains a source revision for change detection. Requires Scheduler Manage.")>
    Public Function AddSchedulerJobView(job_id As String, expected_revision As String, connection_id As String, view_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "add_view" combines the job identity and revision with the connection and relative
        ' view name used by inspect_scheduler_view.
        Return SchedulerResultAsync("add_scheduler_job_view", "add_view", New VdmMcpSchedulerRequest With {.JobId = job_id, .ExpectedRevision = expected_revision, .ConnectionId = connection_id, .ViewName = view_name}, cancellationToken)
    End Function

    ''' <summary>
    ''' settings and parameter_values are dictionaries of raw JsonElement values. Strings, numbers
    ''' and mode objects such as {mode:reserved} reach the helper without being converted to .NET
    ''' types. copy_from_execution_id defaults to Nothing, meaning no source execution.
    ''' </summary>
    <McpServerTool(Name:="add_scheduler_job_execution", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Add a named execution to one job view using captured native defaults, or copy_from_execution_id from that same view to preserve its settings/values. Supply approved connection_id, current expected_revision, optional settings with exact discovered paths and parameter_values as typed scalars or fixed/reserved/saved_default mode objects. Scalar date/datetime reserved values stay unquoted tokens for native runtime resolution; exact bare single-date tokens are also accepted. saved_default uses the default stored in the execution definition. Concrete dates stay fixed on later runs. Range/contextual tokens and SQL expressions are unsupported. Missing required inputs remain unresolved. Returns execution_id and NEW revision; no SQL/email/export/run/schedule. Requires Scheduler Manage.")>
    Public Function AddSchedulerJobExecution(job_id As String, expected_revision As String, view_id As String, execution_name As String, connection_id As String, cancellationToken As Threading.CancellationToken, Optional settings As Dictionary(Of String, JsonElement) = Nothing, Optional parameter_values As Dictionary(Of String, JsonElement) = Nothing, Optional copy_from_execution_id As String = Nothing) As Task(Of CallToolResult)
        ' Verb "add_execution" sets eight properties, the most of any scheduler call. Settings and
        ' ParameterValues are assigned the caller's dictionary objects directly rather than
        ' copies.
        Return SchedulerResultAsync("add_scheduler_job_execution", "add_execution", New VdmMcpSchedulerRequest With {.JobId = job_id, .ExpectedRevision = expected_revision, .ViewId = view_id, .ExecutionName = execution_name, .ConnectionId = connection_id, .Settings = settings, .ParameterValues = parameter_values, .CopyFromExecutionId = copy_from_execution_id}, cancellationToken)
    End Function

    ''' <summary>
    ''' scope is required here, unlike in get_scheduler_capabilities. view_id and execution_id are
    ''' optional, so the level named by scope decides which identifiers a valid call needs.
    ''' </summary>
    <McpServerTool(Name:="update_scheduler_job", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Atomically update only requested settings on a detached job/view/execution, preserving all untouched native/unknown fields. scope job needs job_id; view also needs view_id; execution also needs execution_id. Pass current expected_revision. settings maps exact get_scheduler_capabilities paths to correctly typed values. parameter_values applies only to executions: typed scalars or {mode:fixed/reserved,value:...}, or {mode:saved_default} with an omitted/null value. Single-date tokens are date/datetime only and stay unresolved for each native run; fixed dates stay frozen. No ranges, contextual words, expressions or dynamic SQL. Failed updates preserve the previous revision. Requires Scheduler Manage. No execution/email/scheduling/forms.")>
    Public Function UpdateSchedulerJob(job_id As String, expected_revision As String, scope As String, cancellationToken As Threading.CancellationToken, Optional view_id As String = Nothing, Optional execution_id As String = Nothing, Optional settings As Dictionary(Of String, JsonElement) = Nothing, Optional parameter_values As Dictionary(Of String, JsonElement) = Nothing) As Task(Of CallToolResult)
        ' Verb "update" forwards scope, identifiers, settings and parameter_values together, so
        ' one call can change settings and parameter values at the same node.
        Return SchedulerResultAsync("update_scheduler_job", "update", New VdmMcpSchedulerRequest With {.JobId = job_id, .ExpectedRevision = expected_revision, .Scope = scope, .ViewId = view_id, .ExecutionId = execution_id, .Settings = settings, .ParameterValues = parameter_values}, cancellationToken)
    End Function

    ''' <summary>
    ''' view_id is a required argument even when execution_id is given, because the signature only
    ''' makes execution_id optional. Removing an execution therefore always names its view too.
    ''' </summary>
    <McpServerTool(Name:="remove_scheduler_job_item", [ReadOnly]:=False, Destructive:=True, OpenWorld:=False), Description("Remove a node ONLY when the user requests it. With view_id alone removes that view and its executions from the detached draft; with execution_id removes only that execution. Requires current expected_revision and Scheduler Manage. Returns NEW revision. Does not delete saved job/view files, change schedules or stop running jobs.")>
    Public Function RemoveSchedulerJobItem(job_id As String, expected_revision As String, view_id As String, cancellationToken As Threading.CancellationToken, Optional execution_id As String = Nothing) As Task(Of CallToolResult)
        ' When execution_id is omitted, ExecutionId is Nothing in the request. That difference
        ' alone separates removing a whole view from removing one execution.
        Return SchedulerResultAsync("remove_scheduler_job_item", "remove", New VdmMcpSchedulerRequest With {.JobId = job_id, .ExpectedRevision = expected_revision, .ViewId = view_id, .ExecutionId = execution_id}, cancellationToken)
    End Function

    ''' <summary>
    ''' Sits between the edit tools and save_scheduler_job. It takes the same job_id and
    ''' expected_revision pair, so a client validates exactly the revision it intends to save.
    ''' </summary>
    <McpServerTool(Name:="validate_scheduler_job", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Validate the current job revision and return ready_to_save, needs_input, precise issue paths and warnings. Checks native view files/parameters, approved connection SQL policy from actual provider types, export modes/destinations/collisions/combined order and email profile requirements. Constructs no UI and opens/executes no database or delivery connection. Does not prove access on the actual runner or test exports/emails. Ask only for unresolved user choices, repair and revalidate. No schedule is activated.")>
    Public Function ValidateSchedulerJob(job_id As String, expected_revision As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "validate" with only JobId and ExpectedRevision set.
        Return SchedulerResultAsync("validate_scheduler_job", "validate", New VdmMcpSchedulerRequest With {.JobId = job_id, .ExpectedRevision = expected_revision}, cancellationToken)
    End Function

    ''' <summary>
    ''' job_name here is the new file's name and can differ from the name given to
    ''' create_scheduler_job or open_scheduler_job.
    ''' </summary>
    <McpServerTool(Name:="save_scheduler_job", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Revalidate and save a detached job as a NEW native .vdmj under VDM's captured scheduler directory. Supply current expected_revision and a new job_name. Incomplete configurations return saved=false with missing requirements. Preserves untouched/unknown native settings; never overwrites existing jobs or view files. Requires Scheduler Manage. Does not register recurrence/calendar entries, activate/run jobs, execute SQL, send email, create exports or open forms. Review the full configuration before saving; use the separately permitted calendar appointment tools only when scheduling is requested.")>
    Public Function SaveSchedulerJob(job_id As String, expected_revision As String, job_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "save" reuses the JobName property for the destination name.
        Return SchedulerResultAsync("save_scheduler_job", "save", New VdmMcpSchedulerRequest With {.JobId = job_id, .ExpectedRevision = expected_revision, .JobName = job_name}, cancellationToken)
    End Function

#Region "Master job scheduler MCP workflow"
    ''' <summary>
    ''' The master-job tools mirror the scheduler draft workflow but hold an ordered list of saved
    ''' child jobs instead of views and executions.
    ''' </summary>
    <McpServerTool(Name:="get_master_job_instructions", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Discover native master-job authoring: an ordered collection of existing saved .vdmj scheduler jobs. Describes draft revisions, source validation and new .vdmmj saving. Scheduler Browse/Manage required. No execution, scheduling, email, exports or forms. Master containers cannot be passed directly to calendar tools.")>
    Public Function GetMasterJobInstructions(cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' MasterJobResultAsync receives an empty VdmMcpMasterJobRequest for verb "instructions",
        ' matching how get_scheduler_instructions calls its own helper.
        Return MasterJobResultAsync("get_master_job_instructions", "instructions", New VdmMcpMasterJobRequest, cancellationToken)
    End Function

    ''' <summary>
    ''' The paging defaults match list_scheduler_resources, with offset 0 and limit 50.
    ''' </summary>
    <McpServerTool(Name:="list_master_jobs", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("List saved .vdmmj master jobs relative to the captured scheduler directory with bounded pagination. Use list_scheduler_resources resource=jobs to discover child .vdmj jobs. Requires Scheduler Browse/Manage; does not execute jobs or inspect desktop state.")>
    Public Function ListMasterJobs(cancellationToken As Threading.CancellationToken, Optional offset As Integer = 0, Optional limit As Integer = 50) As Task(Of CallToolResult)
        ' Verb "discover", distinct from the scheduler helper's "discover" only by which helper
        ' receives it.
        Return MasterJobResultAsync("list_master_jobs", "discover", New VdmMcpMasterJobRequest With {.Offset = offset, .Limit = limit}, cancellationToken)
    End Function

    ''' <summary>
    ''' Starts an empty master draft. Children are added afterwards by set_master_job_jobs rather
    ''' than through this call.
    ''' </summary>
    <McpServerTool(Name:="create_master_job", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Create an empty detached native master-job draft. master_job_name is a filename/base name. Use set_master_job_jobs to supply ordered saved child .vdmj jobs, then validate and save. Returns master_job_id and expected_revision. Requires Scheduler Manage. Does not save, schedule or run anything.")>
    Public Function CreateMasterJob(master_job_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Only MasterJobName is set. The same property is reused by open_master_job for the source
        ' name and by save_master_job for the destination name.
        Return MasterJobResultAsync("create_master_job", "create", New VdmMcpMasterJobRequest With {.MasterJobName = master_job_name}, cancellationToken)
    End Function

    ''' <summary>
    ''' Mirrors open_scheduler_job: a saved file becomes a session draft identified by the returned
    ''' master_job_id.
    ''' </summary>
    <McpServerTool(Name:="open_master_job", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Read a saved .vdmmj master job into an independent session draft, preserving its ordered native scheduler-job references and source revisions. master_job_name is relative to the captured scheduler directory. Unsupported/unsafe layouts are rejected. Existing files and desktop state remain untouched; edits save as a new file. Requires Scheduler Browse/Manage.")>
    Public Function OpenMasterJob(master_job_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "open" with MasterJobName passed as given.
        Return MasterJobResultAsync("open_master_job", "open", New VdmMcpMasterJobRequest With {.MasterJobName = master_job_name}, cancellationToken)
    End Function

    ''' <summary>
    ''' Takes no expected_revision, which makes it the call a client uses to learn the current
    ''' revision after a conflict.
    ''' </summary>
    <McpServerTool(Name:="get_master_job", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Read a detached master-job draft's ordered jobs, captured child/source revisions, warnings and current expected_revision. Re-read after conflicts before making further changes. Requires Scheduler Browse/Manage; no execution, scheduling or forms.")>
    Public Function GetMasterJob(master_job_id As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "get" with only MasterJobId set.
        Return MasterJobResultAsync("get_master_job", "get", New VdmMcpMasterJobRequest With {.MasterJobId = master_job_id}, cancellationToken)
    End Function

    ''' <summary>
    ''' The whole child list is replaced in one call rather than edited item by item. For example,
    ''' sending ["a.vdmj","b.vdmj","a.vdmj"] asks for three entries with a repeated child job.
    ''' </summary>
    <McpServerTool(Name:="set_master_job_jobs", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Replace the detached master-job draft's full ordered list of child .vdmj filenames, relative to the captured scheduler directory. Supply current expected_revision and at most 100 job_names. Order and intentional repeats are preserved; repeats return warnings because the native runner executes them repeatedly. Nested .vdmmj containers are unsupported. Requires Scheduler Manage; changes only the draft.")>
    Public Function SetMasterJobJobs(master_job_id As String, expected_revision As String, job_names As List(Of String), cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' JobNames is assigned the caller's List object itself, not a copy. The order and any
        ' repeats reach the helper exactly as the client sent them.
        Return MasterJobResultAsync("set_master_job_jobs", "set_jobs", New VdmMcpMasterJobRequest With {.MasterJobId = master_job_id, .ExpectedRevision = expected_revision, .JobNames = job_names}, cancellationToken)
    End Function

    ''' <summary>
    ''' Takes the same master_job_id and expected_revision pair as save_master_job, so validation
    ''' and saving refer to one revision.
    ''' </summary>
    <McpServerTool(Name:="validate_master_job", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Validate the current master-job revision, saved child-job/source revisions, enabled views/executions, required scalar parameters and approved profile/query access. Returns structured issues, warnings and ready_to_save. Missing/stale children prevent saving. Requires Scheduler Browse/Manage. Validation never opens a source connection, runs SQL, sends email or activates a schedule.")>
    Public Function ValidateMasterJob(master_job_id As String, expected_revision As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "validate" with only MasterJobId and ExpectedRevision set.
        Return MasterJobResultAsync("validate_master_job", "validate", New VdmMcpMasterJobRequest With {.MasterJobId = master_job_id, .ExpectedRevision = expected_revision}, cancellationToken)
    End Function

    ''' <summary>
    ''' master_job_name here names the new file. Per the description it must be a base name without
    ''' subdirectories.
    ''' </summary>
    <McpServerTool(Name:="save_master_job", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False), Description("Validate and save a detached master job as a NEW native .vdmmj in VDM's captured scheduler directory. Supply current expected_revision and a filename/base name without subdirectories. Preserves ordered/repeated child references; refuses existing destinations or changed sources. Requires Scheduler Manage. Returns authoritative file_path. Does not execute, schedule, email or modify the native runner.")>
    Public Function SaveMasterJob(master_job_id As String, expected_revision As String, master_job_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "save" reuses MasterJobName for the destination.
        Return MasterJobResultAsync("save_master_job", "save", New VdmMcpMasterJobRequest With {.MasterJobId = master_job_id, .ExpectedRevision = expected_revision, .MasterJobName = master_job_name}, cancellationToken)
    End Function

    ''' <summary>
    ''' First half of the two-step run: this call returns a run_id that run_master_job_in_vdm
    ''' consumes. Per its description, that run_id expires after ten minutes.
    ''' </summary>
    <McpServerTool(Name:="prepare_master_job_run", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Prepare and validate an already SAVED master job for an explicitly requested run in the current VDM desktop session. First open_master_job; supply its master_job_id and current expected_revision. Returns run_id, job/execution counts, profiles and configured effect flags (queries, exports, email, printing, post-processing and possible VDM model API use). Review child job settings and these effects before run_master_job_in_vdm. Captures master/child/source-view revisions; expires in ten minutes. Scheduler Manage required. Does not execute, schedule, send mail or touch forms.")>
    Public Function PrepareMasterJobRun(master_job_id As String, expected_revision As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Verb "prepare_run" identifies the master draft by id and revision, not by file name.
        Return MasterJobResultAsync("prepare_master_job_run", "prepare_run", New VdmMcpMasterJobRequest With {.MasterJobId = master_job_id, .ExpectedRevision = expected_revision}, cancellationToken)
    End Function

    ''' <summary>
    ''' Second half of the two-step run, and the only tool in this class flagged OpenWorld. It takes
    ''' nothing but run_id, so what runs is fixed by the earlier prepare call.
    ''' </summary>
    <McpServerTool(Name:="run_master_job_in_vdm", [ReadOnly]:=False, Destructive:=True, OpenWorld:=True), Description("Explicitly START a prepared saved master job in the current VDM DESKTOP, only when the user asked to run it there. Supply the reviewed run_id from prepare_master_job_run. Requires Scheduler Manage, enabled read-only query profiles, unchanged files and desktop bridge. Refuses unsaved work, open designers and active runs. Native execution can write exports, send configured emails, print, run configured post-processing and use the VDM model API key. Does not create a calendar appointment. Return is a handoff receipt, NOT proof of successful completion. Reusing the SAME run_id cannot start another accepted run; inspect get_master_job_run and logs after timeouts/uncertainty. Never prepare a fresh run to retry an uncertain one. Cancellation before dispatch prevents launch; after launch the native run continues.")>
    Public Function RunMasterJobInVdm(run_id As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Only RunId is set. No master job id, revision or name travels with this request, so
        ' run_id is its only link to the prepared run.
        Return MasterJobResultAsync("run_master_job_in_vdm", "run", New VdmMcpMasterJobRequest With {.RunId = run_id}, cancellationToken)
    End Function

    ''' <summary>
    ''' Prepares a single saved job for running, yet it is routed through the master-job helper
    ''' rather than SchedulerResultAsync.
    ''' </summary>
    <McpServerTool(Name:="prepare_scheduler_job_run", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False), Description("Prepare a saved .vdmj job for explicitly requested execution through VDM's existing native desktop queue. Supply its relative job_name from list_scheduler_resources. Returns run_id, source/job/view revisions, profiles and effect flags for review. Scheduler Manage and supported approved source profiles required. No master file is needed or created. No SQL, export, email, calendar or UI operation occurs during preparation.")>
    Public Function PrepareSchedulerJobRun(job_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Uses VdmMcpMasterJobRequest with its JobName property and verb "prepare_job_run". This
        ' keeps both run preparations on one helper while identifying the target by file name
        ' instead of a draft id.
        Return MasterJobResultAsync("prepare_scheduler_job_run", "prepare_job_run", New VdmMcpMasterJobRequest With {.JobName = job_name}, cancellationToken)
    End Function
#End Region

End Class
