' Exposes the view, remote view transfer, Finished Report and Visualize operations as MCP tools,
' each a thin wrapper that packages its arguments into a delegate and hands it to
' ApplicationResultAsync under the tool's own name. Tools that work on a local view call
' service.RequireApproval on connection_id before building that delegate. The quanevo tools
' instead reach their host through QuaneVoHost inside the delegate. Every Finished Report tool
' funnels into applicationTools.FinishedReportAsync with an operation string and a
' VdmMcpFinishedReportRequest that fills only the fields that operation uses. A report's revision
' string, first returned by create and then by apply, is threaded through the later context,
' apply, preview and save calls.
Imports System.ComponentModel
Imports ModelContextProtocol
Imports ModelContextProtocol.Protocol
Imports ModelContextProtocol.Server
Imports System.Text.Json

Partial Friend NotInheritable Class VdmMcpTools

    ''' <summary>
    ''' ReadOnly, Destructive and OpenWorld are hints advertised to the client. OpenWorld is True
    ''' here because the refresh reaches the database behind connection_id. This tool runs through
    ''' service rather than applicationTools, and passes the session on.
    ''' </summary>
    <McpServerTool(Name:="refresh_schema", [ReadOnly]:=False, Destructive:=False, OpenWorld:=True),
     Description("Refresh schema and, with Knowledge Manage, verify the MCP catalog, update vocabulary and joins, apply native safe maintenance to MCP Knowledge, and prepare the MCP retrieval index. Uses configured discovery SELECTs or provider defaults on a dedicated connection, or driver metadata if no discovery recipe applies. Reports actual stages via MCP progress. Inspect knowledge_refresh and metadata_warnings. No VDM API key or writes to Bridgit. A user-requested full MCP setup or schema refresh authorizes running the already-installed compatible offline model for the requested profiles. Complete all pending MCP embeddings in the same workflow without asking again. Verify the embedded count and index freshness with get_external_knowledge_status before reporting completion. If the model or index is unavailable, report the pending count and the blocker. Respect an explicit schema-only request.")>
    Public Function RefreshSchema(connection_id As String, session As McpServer, context As RequestContext(Of CallToolRequestParams),
                                  cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' ProgressToken is Nothing when the client did not ask for progress. The callback below
        ' then drops every update.
        Dim progressToken = context.Params.ProgressToken
        ' The lambda captures progressToken, context and cancellationToken, so every step reported
        ' during the refresh reuses the values read when the call began. Each update reports
        ' stepNumber against a fixed total of 18. For example, step 9 reaches the client as
        ' progress 9 of 18, with the step's message attached. applicationTools.RefreshSchemaAsync
        ' receives this object and decides when each step is reported.
        Dim progress = New VdmMcpSchemaRefreshProgress(
            Sub(stepNumber, message)
                ' The test runs on every update, not once. The callback object is built even when
                ' no token was supplied, and the refresh code can call it freely without knowing
                ' whether the client listens.
                If progressToken IsNot Nothing Then
                    ' Sends use the request's cancellationToken, so notifications stop once the
                    ' request is cancelled. The refresh has a fixed 18 steps (KnowledgeRetrievalIndexService).
                    context.Server.SendNotificationAsync(
                        NotificationMethods.ProgressNotification,
                        New ProgressNotificationParams With {.ProgressToken = progressToken, .Progress = New ProgressNotificationValue With {
                            .Progress = stepNumber, .Total = 18, .Message = message}}, cancellationToken:=cancellationToken)
                End If
            End Sub)
        ' The first argument must match the Name in the attribute above, as in every tool here.
        Return ApplicationResultAsync("refresh_schema",
            Async Function(token) Await applicationTools.RefreshSchemaAsync(connection_id, progress, token), cancellationToken)
    End Function

    ''' <summary>
    ''' These hints are only advertised to the client, and nothing in the method enforces them.
    ''' Creating a draft changes session state, so ReadOnly is False. OpenWorld is False because the
    ''' draft is built without contacting the database behind connection_id.
    ''' </summary>
    <McpServerTool(Name:="open_query_view", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False),
     Description("Create a headless query-view draft from SQL and approved connection_id. Accepts native multi-query SQL with ;; BETWEEN queries and optional MQN_As names; every profile marker must be approved. One segment may start with {MDSQuery} (no profile marker): VDM runs it on its MDS SQL Database over the other queries' results as #Name temp tables. If the view will be uploaded to QuaneVo, first ask the user for QuaneVo' backend database (SQL Server or MySQL) and write the MDS query for it (MySQL: Name, not #Name). Optional mq_name names a single query for use when a second query is appended. Returns view_id, queries, query_count and is_multi_query. Single queries contain plain SQL without trailing ;;. Does not display or execute SQL.")>
    Public Function OpenQueryView(connection_id As String, sql As String, cancellationToken As Threading.CancellationToken,
                                  Optional mq_name As String = Nothing) As Task(Of CallToolResult)
        ' This approval gate runs synchronously before ApplicationResultAsync is entered. Anything
        ' it throws ends the call before any application work starts. Keep it ahead of the
        ' delegate here and in the other tools that use it.
        service.RequireApproval(connection_id)
        ' A plain lambda that returns the Task directly works the same as the Async/Await form in
        ' refresh_schema. ApplicationResultAsync receives a function from token to task either
        ' way. mq_name is passed after the token to match the positional order of
        ' OpenQueryViewAsync.
        Return ApplicationResultAsync("open_query_view",
            Function(token) applicationTools.OpenQueryViewAsync(connection_id, sql, token, mq_name), cancellationToken)
    End Function

    ''' <summary>
    ''' Saving writes a new file, so ReadOnly is False. The tool still counts as non-destructive
    ''' because, by its description, it never overwrites an existing file.
    ''' </summary>
    <McpServerTool(Name:="save_query_view", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False),
     Description("Save supplied SQL as a new native .vdm query view under Views/MCP. Accepts native multi-query SQL separated by ;; and MQN_As names, including one {MDSQuery} segment that VDM runs over the other results on its MDS SQL Database (for a view going to QuaneVo, write it for QuaneVo' backend database as the user confirms it). Optional mq_name names a single query for future multi-query use. Use save_view to preserve an assembled draft by view_id. view_name is a filename. Never overwrites files, displays a view or executes SQL.")>
    Public Function SaveQueryView(connection_id As String, sql As String, view_name As String,
                                  cancellationToken As Threading.CancellationToken, Optional mq_name As String = Nothing) As Task(Of CallToolResult)
        ' Same approval gate as open_query_view. It runs before a file name or SQL reaches the
        ' application tools.
        service.RequireApproval(connection_id)
        ' Arguments are positional. sql and view_name are both strings, so swapping them would
        ' still compile but would save the SQL text under a file name taken from the SQL and the
        ' reverse. Keep this order in line with SaveQueryViewAsync.
        Return ApplicationResultAsync("save_query_view",
            Function(token) applicationTools.SaveQueryViewAsync(connection_id, sql, view_name, token, mq_name), cancellationToken)
    End Function

    ''' <summary>
    ''' The added query's profile, query_connection_id, can differ from the view's connection_id.
    ''' The draft is replaced by a new view_id rather than edited in place.
    ''' </summary>
    <McpServerTool(Name:="add_query_to_view", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False),
     Description("Append ONE SQL query to an MCP draft. connection_id identifies the view; optional query_connection_id selects another approved profile for the added query. Optional mq_name sets its MQName/result table name (default ResultsN). Returns a NEW unsaved view_id, leaving the original draft/file intact. Automatically adds ;; between queries and connection markers. Start sql with {MDSQuery} to add the view's Advanced Query MDS query; if the view will be uploaded to QuaneVo, first ask the user for QuaneVo' backend database (SQL Server or MySQL) and write it for that database. Does not display or execute SQL.")>
    Public Function AddQueryToView(connection_id As String, view_id As String, sql As String, cancellationToken As Threading.CancellationToken,
                                   Optional query_connection_id As String = Nothing, Optional mq_name As String = Nothing) As Task(Of CallToolResult)
        ' Only connection_id goes through RequireApproval here. query_connection_id is passed on
        ' to the application tools as given.
        service.RequireApproval(connection_id)
        ' The argument order differs from the other draft tools. query_connection_id and mq_name
        ' come before the token here. Both may be Nothing when the caller omits them, and they
        ' reach AddQueryToViewAsync unchanged.
        Return ApplicationResultAsync("add_query_to_view",
            Function(token) applicationTools.AddQueryToViewAsync(connection_id, view_id, sql, query_connection_id, mq_name, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Renaming produces a new unsaved view_id, so the caller must use the returned id for any
    ''' later call. The old id still names the unchanged draft.
    ''' </summary>
    <McpServerTool(Name:="set_query_name", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False),
     Description("Set a draft query's MQName/result table name by 1-based query_index. Omit mq_name to restore ResultsN. Names must be unique. Returns a NEW unsaved view_id. Names are emitted as native MQN_As only when the view has multiple queries; a single-query name is retained for future additions. Does not display, save or execute SQL.")>
    Public Function SetQueryName(connection_id As String, view_id As String, query_index As Integer,
                                 cancellationToken As Threading.CancellationToken, Optional mq_name As String = Nothing) As Task(Of CallToolResult)
        ' Same approval gate as open_query_view. query_index is 1-based and passed on unchanged.
        service.RequireApproval(connection_id)
        ' query_index arrives as the caller sent it. For example, 2 names the second query of a
        ' three-query draft. Zero, negative or too-large values are not caught in this wrapper and
        ' are left to SetQueryNameAsync.
        Return ApplicationResultAsync("set_query_name",
            Function(token) applicationTools.SetQueryNameAsync(connection_id, view_id, query_index, mq_name, token), cancellationToken)
    End Function

    ''' <summary>
    ''' save_view is the path for drafts that already have a view_id, while save_query_view starts
    ''' from raw SQL. Both keep the same hint values.
    ''' </summary>
    <McpServerTool(Name:="save_view", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False),
     Description("Save an MCP draft to a NEW view_name under Views/MCP. Query drafts preserve SQL, parameters, approved profiles and MQNames. Complete native views loaded with open_view are copied byte-for-byte, preserving every saved section and unknown record; query-only editing tools cannot change them. Never overwrites existing files, displays a view or executes SQL.")>
    Public Function SaveView(connection_id As String, view_id As String, view_name As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Same approval gate as open_query_view, applied before the draft is written under
        ' view_name.
        service.RequireApproval(connection_id)
        ' view_id picks the draft in session state. view_name is the new file name, passed as
        ' given without extension or path checks in this wrapper.
        Return ApplicationResultAsync("save_view",
            Function(token) applicationTools.SaveViewAsync(connection_id, view_id, view_name, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Loading puts the view into the MCP session, so ReadOnly is False, although no query runs.
    ''' The approval recheck of referenced profiles happens in the application tools, after the gate
    ''' on connection_id below.
    ''' </summary>
    <McpServerTool(Name:="open_view", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False),
     Description("Load a saved .vdm from Views/MCP into the MCP session. Query-only MCP files expose SQL/typed parameters. Complete native views retain the entire file, including FR, chart, notes, Visualize, grids, saved settings and unknown sections; return native_document, native_revision and sections. Rechecks referenced profile approvals. Does not create forms, deserialize layouts or execute queries/scripts. Use show_view_in_vdm only when the user asks for desktop display. Full native documents support unchanged save_view copies; query-only editing/execution tools reject them to avoid losing sections. Fully embedded .vdmv snapshots are supported; external linked/nested VoVs and encrypted files are unavailable. VoV Finished Report design explicitly selects saved results with use_saved_data=true.")>
    Public Function OpenView(connection_id As String, view_name As String,
                             cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Same approval gate as open_query_view, applied to the connection_id the view is opened
        ' under.
        service.RequireApproval(connection_id)
        ' view_name is a file name under the MCP views location, passed unchanged. The view_id and
        ' sections that later tools need come back in the result of OpenViewAsync.
        Return ApplicationResultAsync("open_view",
            Function(token) applicationTools.OpenViewAsync(connection_id, view_name, token), cancellationToken)
    End Function

    ''' <summary>
    ''' This tool takes no connection_id and has no approval gate, unlike the local view tools. The
    ''' hints mark it read-only because it reports only the names of saved profiles.
    ''' </summary>
    <McpServerTool(Name:="list_quanevo_profiles", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False),
     Description("List the names of enabled saved VDM QuaneVo profiles. This reads captured configuration only and returns no server address or credentials. For every new request to list, open, pull or publish QuaneVo views, ask which saved VDM QuaneVo profile to use unless the user named it for this request. List eligible names with list_quanevo_profiles. Never default to the current, previous, or only available profile. Confirm the selected profile in the result.")>
    Public Function ListQuaneVoProfiles(cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' ListQuaneVoProfiles is synchronous. Task.FromResult(Of Object) fits it to the async
        ' delegate shape. QuaneVoHost is resolved inside the delegate, so its McpException is
        ' raised while ApplicationResultAsync runs the call rather than before it.
        Return ApplicationResultAsync("list_quanevo_profiles",
            Function(token) Task.FromResult(Of Object)(QuaneVoHost().ListQuaneVoProfiles()), cancellationToken)
    End Function

    ''' <summary>
    ''' OpenWorld is True because the listing comes from the remote side reached through the chosen
    ''' profile. quanevo_profile is required, with no default. Paging moves forward by passing the
    ''' returned next_offset as offset on the next call.
    ''' </summary>
    <McpServerTool(Name:="list_quanevo_views", [ReadOnly]:=True, Destructive:=False, OpenWorld:=True),
     Description("List saved view names and categories visible to the chosen saved QuaneVo profile using its existing QuaneVo authentication. Search matches report names. Follow catalog.next_offset. Requires quanevo_profile from this request. No query execution.")>
    Public Function ListQuaneVoViews(quanevo_profile As String, cancellationToken As Threading.CancellationToken,
                                        Optional search As String = "", Optional offset As Integer = 0,
                                        Optional limit As Integer = 25) As Task(Of CallToolResult)
        ' Defaults ask for the first page: offset 0, limit 25, empty search. The values are passed
        ' on unchecked.
        Return ApplicationResultAsync("list_quanevo_views",
            Async Function(token) Await QuaneVoHost().ListQuaneVoViewsAsync(quanevo_profile, search, offset, limit, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Downloading writes a new local file, so ReadOnly is False. No RequireApproval runs in this
    ''' wrapper, even when connection_id is given. Any check on that binding happens in
    ''' PullQuaneVoViewAsync.
    ''' </summary>
    <McpServerTool(Name:="pull_quanevo_view", [ReadOnly]:=False, Destructive:=False, OpenWorld:=True),
     Description("Download the exact report_name from the explicitly chosen quanevo_profile and save it as a new .vdm or .vdmv view_name under Views/MCP. By default the saved view uses that approved QuaneVo profile. Supply connection_id when the view belongs to a different approved VDM connection. Pass the returned connection_id and local filename to open_view to open the saved copy in MCP. Preserves the native definition without running SQL, scripts, or opening VDM forms.")>
    Public Function PullQuaneVoView(quanevo_profile As String, report_name As String, view_name As String,
                                       cancellationToken As Threading.CancellationToken,
                                       Optional connection_id As String = Nothing) As Task(Of CallToolResult)
        ' connection_id is optional here. Nothing leaves the binding choice to the QuaneVo
        ' host.
        Return ApplicationResultAsync("pull_quanevo_view",
            Async Function(token) Await QuaneVoHost().PullQuaneVoViewAsync(quanevo_profile, report_name, view_name, connection_id, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Marked Destructive because publishing under an existing name updates that definition.
    ''' </summary>
    <McpServerTool(Name:="publish_quanevo_view", [ReadOnly]:=False, Destructive:=True, OpenWorld:=True),
     Description("Publish a saved native .vdm or .vdmv to the explicitly chosen quanevo_profile using its existing publisher credentials. connection_id is the approved local view binding. Use source=mcp_views for a view saved by MCP or source=views for a saved view in VDM's Views folder. Save session drafts first. Uses the exact saved filename, including its extension. The standard QuaneVo publish operation updates the definition if that name already exists and preserves report assignments. Pass include_saved_data=true only if the user explicitly approves uploading embedded data. A view with an {MDSQuery} query also needs quanevo_database: sql_server or mysql, the QuaneVo server's own backend database as the user confirmed it. QuaneVo runs the MDS query there, so it must be written for that database (sql_server: T-SQL over #Name; mysql: MySQL over Name). Ask the user; never assume. No SQL or desktop interaction. If the outcome is uncertain, check the saved definition before trying again.")>
    Public Function PublishQuaneVoView(quanevo_profile As String, connection_id As String, view_name As String,
                                          cancellationToken As Threading.CancellationToken,
                                          Optional source As String = "mcp_views",
                                          Optional include_saved_data As Boolean = False,
                                          Optional quanevo_database As String = Nothing) As Task(Of CallToolResult)
        ' source defaults to "mcp_views". include_saved_data defaults to False.
        ' quanevo_database stays Nothing unless the caller supplies it.
        Return ApplicationResultAsync("publish_quanevo_view",
            Async Function(token) Await QuaneVoHost().PublishQuaneVoViewAsync(quanevo_profile, connection_id, view_name, source,
                                                                                     include_saved_data, quanevo_database, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Returns the QuaneVo side of applicationTools. A host that implements only
    ''' IVdmMcpApplicationTools still lists the QuaneVo tools, but each call fails here with an
    ''' McpException.
    ''' </summary>
    Private Function QuaneVoHost() As IVdmMcpQuaneVoTools
        ' TryCast gives Nothing instead of throwing when applicationTools does not implement
        ' IVdmMcpQuaneVoTools. The explicit test on the next line then turns that into a
        ' client-facing error.
        Dim tools = TryCast(applicationTools, IVdmMcpQuaneVoTools)
        ' The cast is repeated on each quanevo tool call and the result is not cached. Every such
        ' call therefore fails the same way, with this one message, on a host that lacks the
        ' interface.
        If tools Is Nothing Then Throw New McpException("QuaneVo view transfers are unavailable in this host.")
        ' The returned object is applicationTools itself, seen through the second interface. No
        ' new instance is created, so any state it holds is shared with the application tool
        ' calls.
        Return tools
    End Function

    ''' <summary>
    ''' show_view_in_vdm is the only tool in this file that acts on the desktop. It takes a view_id
    ''' already in the session, never a file name, so open_view or open_query_view must come first.
    ''' </summary>
    <McpServerTool(Name:="show_view_in_vdm", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False),
     Description("Display an MCP view ONLY when the user explicitly asks to open it in VDM. Requires connection_id and view_id from open_view/open_query_view. Complete saved views use VDM's native loader with the approved whole-file snapshot, preserving FR, charts, notes, Visualize, grids and settings. Query drafts use their independent SQL/parameters. Checks unsaved-work/designer/running-query guards and stale saved files. Opens no FR/Visualize designer and does not run the view or prompt to execute saved data. Never call for ordinary headless loading/saving.")>
    Public Function ShowViewInVdm(connection_id As String, view_id As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' The approval gate comes before any desktop action. An unapproved connection_id stops the
        ' call before ShowViewInVdmAsync can check for unsaved work or running queries.
        service.RequireApproval(connection_id)
        ' The guards named in the description, such as unsaved work, an open designer, a running
        ' query or a stale file, all live in ShowViewInVdmAsync. This wrapper adds nothing beyond
        ' the approval check.
        Return ApplicationResultAsync("show_view_in_vdm",
            Function(token) applicationTools.ShowViewInVdmAsync(connection_id, view_id, token), cancellationToken)
    End Function

    ''' <summary>
    ''' The instructions carry a guidance_revision that apply_finished_report_design later expects
    ''' as an argument, so this read must happen before a design is applied.
    ''' </summary>
    <McpServerTool(Name:="get_finished_report_instructions", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False),
     Description("Read VDM's current shared Finished Reports design-agent.md, MCP workflow adapter, native operation schema and installed capabilities. Includes compiled excel_export_guidance with native examples for one workbook/multiple sheets, fixed and dynamic sheet names, group/query-section pagination, summary sheets, scheduler options and repeated XLSX export review. The connected assistant owns design thinking and rendered review; VDM makes no model/API calls. Read before authoring a report contract; retain guidance_revision. No SQL or UI.")>
    Public Function GetFinishedReportInstructions(cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' The instructions read goes through the general FinishedReportAsync entry with operation
        ' "instructions" and an empty request.
        Return ApplicationResultAsync("get_finished_report_instructions",
            Function(token) applicationTools.FinishedReportAsync("instructions", New VdmMcpFinishedReportRequest(), token), cancellationToken)
    End Function

    ''' <summary>
    ''' Marked Destructive because inspection can execute source SQL and, with allow_scripts, native
    ''' scripts. The defaults max_rows 100 and timeout_seconds 30 sit inside the described 1–1000
    ''' and 1–60 bounds. They are forwarded without clamping here.
    ''' </summary>
    <McpServerTool(Name:="inspect_saved_finished_report", [ReadOnly]:=False, Destructive:=True, OpenWorld:=False),
     Description("Render and inspect the EXISTING Finished Report layout in a complete saved open_view view_id; does not rebuild, edit, save, display or repair it. Executes each approved source query once with typed parameter_values unless use_saved_data=true explicitly selects native saved data. Live sources support MCP/ordinary Advanced Query views; query-builder/Summary/VoV sources need compatible saved data. Query inputs and all grants/SQL are preflighted. Never automatically retry: SQL Server EXEC can have database-account effects. Saved native scripts require explicit allow_scripts=true; code has native VDM permissions/external effects and the worker is not a security sandbox. Optional report_parameter_values supply typed native report inputs, separate from query values. Returns immutable inspection_id/expected_revision, source/layout/data hashes, actual PDF/PNG artifacts, native analyzer findings and explicit data/page coverage. Initial images sample first/middle/last PDF pages; request further pages separately. No forms or VDM model calls. Bounds: max_rows 1–1000 per table, query timeout_seconds 1–60, rendering 40 seconds, artifacts 16 MiB each, session cache 128 MiB.")>
    Public Function InspectSavedFinishedReport(connection_id As String, view_id As String, cancellationToken As Threading.CancellationToken,
                                               Optional parameter_values As Dictionary(Of String, JsonElement) = Nothing,
                                               Optional use_saved_data As Boolean = False,
                                               Optional allow_scripts As Boolean = False,
                                               Optional report_parameter_values As Dictionary(Of String, JsonElement) = Nothing,
                                               Optional max_rows As Integer = 100, Optional timeout_seconds As Integer = 30) As Task(Of CallToolResult)
        ' Nothing for either dictionary means no values were supplied. Query values and report
        ' parameter values stay separate arguments.
        Return ApplicationResultAsync("inspect_saved_finished_report",
            Function(token) applicationTools.FinishedReportAsync("inspect_saved", New VdmMcpFinishedReportRequest With {.ConnectionId = connection_id, .ViewId = view_id, .ParameterValues = parameter_values, .UseSavedData = use_saved_data, .AllowScripts = allow_scripts, .ReportParameterValues = report_parameter_values, .MaxRows = max_rows, .TimeoutSeconds = timeout_seconds}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' pages holds 1-based PDF page numbers passed unchanged. For example, {1, 5} asks for the
    ''' first and fifth pages. The 1–10 count limit and range checks sit in FinishedReportAsync, not
    ''' here.
    ''' </summary>
    <McpServerTool(Name:="get_saved_finished_report_pages", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False),
     Description("Read retained inspection metadata and PNG images for 1–10 requested 1-based PDF pages, using inspection_id/current expected_revision. Omit pages to retrieve the original sample and current artifact/coverage inventory. Additional pages rasterize the retained PDF in an isolated worker; never rerun source SQL, scripts or report creation. Checks current source hash, all source grants and session ownership. Reports exactly which PDF pages are available as images, bounded resolution and saved PDF page-range coverage. Does not edit/display the report or imply that the assistant reviewed every page.")>
    Public Function GetSavedFinishedReportPages(connection_id As String, inspection_id As String, expected_revision As String,
                                                cancellationToken As Threading.CancellationToken,
                                                Optional pages As Integer() = Nothing) As Task(Of CallToolResult)
        ' pages Nothing asks for the original sample rather than specific pages.
        Return ApplicationResultAsync("get_saved_finished_report_pages",
            Function(token) applicationTools.FinishedReportAsync("inspection_pages", New VdmMcpFinishedReportRequest With {.ConnectionId = connection_id, .InspectionId = inspection_id, .ExpectedRevision = expected_revision, .Pages = pages}, token),
            cancellationToken)
    End Function

    ''' <summary>
    ''' The default max_bytes is 256 * 1024 = 262144, the top of the described 1–262144 range.
    ''' offset_bytes starts at 0 for the first chunk.
    ''' </summary>
    <McpServerTool(Name:="get_saved_finished_report_artifact", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False),
     Description("Fetch actual retained PDF or PNG bytes from a saved-report inspection as base64 chunks. Use only returned inspection_id, expected_revision and artifact_id; never supply a filesystem path. offset_bytes is 0-based within the artifact, max_bytes is 1–262144. Follow next_offset until null; verify total_bytes/SHA-256 after decoding and assembling in order. Rechecks source hash, all profile grants and active MCP session. No SQL, scripts, rendering, forms, model calls or source-file writes.")>
    Public Function GetSavedFinishedReportArtifact(connection_id As String, inspection_id As String, expected_revision As String,
                                                  artifact_id As String, cancellationToken As Threading.CancellationToken,
                                                  Optional offset_bytes As Integer = 0, Optional max_bytes As Integer = 256 * 1024) As Task(Of CallToolResult)
        ' Chunking example with the defaults: a 600000-byte artifact comes back as bytes 0–262143,
        ' then from offset 262144, then from 524288 with the last 75712 bytes. Each next offset
        ' comes from next_offset as the description directs, and the caller joins the chunks in
        ' order.
        Return ApplicationResultAsync("get_saved_finished_report_artifact",
            Function(token) applicationTools.FinishedReportAsync("inspection_artifact", New VdmMcpFinishedReportRequest With {.ConnectionId = connection_id, .InspectionId = inspection_id, .ExpectedRevision = expected_revision, .ArtifactId = artifact_id, .OffsetBytes = offset_bytes, .MaxBytes = max_bytes}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Marked Destructive because live sources execute each query. Defaults match
    ''' inspect_saved_finished_report: max_rows 100, timeout_seconds 30, use_saved_data False.
    ''' </summary>
    <McpServerTool(Name:="create_finished_report", [ReadOnly]:=False, Destructive:=True, OpenWorld:=False),
     Description("Start a detached native Finished Report from a single/multi-query MCP view_id or a fully embedded VoV saved with data. Live sources execute each query ONCE after all grants, SQL and typed inputs pass preflight; preview max_rows is per table and timeout_seconds covers the entire initialization. VoV requires explicit use_saved_data=true: reads captured results only, rejects parameter_values, never runs the desktop VoV pipeline. Returns native report_mode (Details/Multi), exact named tables, scaffold section bindings and revision. Multi keeps an unbound root and separately bound DetailReport sections. Submit read-only SQL only; MCP rejects recognized write statements, but SQL and stored procedures run with the connection's database permissions. Never automatically retry: earlier queries may have executed before a later failure. Missing inputs return needs_parameters before opening a connection. No model key/forms, saving or display.")>
    Public Function CreateFinishedReport(connection_id As String, view_id As String,
                                         cancellationToken As Threading.CancellationToken,
                                         Optional parameter_values As Dictionary(Of String, Text.Json.JsonElement) = Nothing,
                                         Optional max_rows As Integer = 100, Optional timeout_seconds As Integer = 30,
                                         Optional use_saved_data As Boolean = False) As Task(Of CallToolResult)
        ' This request sets only the source, limits and saved-data choice. AllowScripts and
        ' ReportParameterValues are left unset here, unlike inspect_saved_finished_report, so
        ' script permission and report inputs are not supplied when a report is created.
        Return ApplicationResultAsync("create_finished_report",
            Function(token) applicationTools.FinishedReportAsync("create", New VdmMcpFinishedReportRequest With {.ConnectionId = connection_id, .ViewId = view_id, .ParameterValues = parameter_values, .MaxRows = max_rows, .TimeoutSeconds = timeout_seconds, .UseSavedData = use_saved_data}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' component_names Nothing together with all_components False asks for the inventory without
    ''' full component properties.
    ''' </summary>
    <McpServerTool(Name:="get_finished_report_context", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False),
     Description("Inspect an MCP report's current revision, retained brief, live fields and component inventory. Request exact component_names or all_components for full properties/expressions before editing existing components. No SQL, API calls or desktop interaction.")>
    Public Function GetFinishedReportContext(connection_id As String, report_id As String,
                                             cancellationToken As Threading.CancellationToken,
                                             Optional component_names As String() = Nothing,
                                             Optional all_components As Boolean = False) As Task(Of CallToolResult)
        ' With component_names set, only those components come back with full properties. With
        ' all_components True, every component does. Before editing existing components, the apply
        ' description relies on this context, including its current expectedScriptHash when
        ' scripts are edited.
        Return ApplicationResultAsync("get_finished_report_context",
            Function(token) applicationTools.FinishedReportAsync("context", New VdmMcpFinishedReportRequest With {.ConnectionId = connection_id, .ReportId = report_id, .ComponentNames = component_names, .AllComponents = all_components}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' The contract is checked here before the application tools see it. A malformed or
    ''' revision-less contract never reaches ApplyFinishedReportDesignAsync.
    ''' </summary>
    <McpServerTool(Name:="apply_finished_report_design", [ReadOnly]:=False, Destructive:=True, OpenWorld:=True),
     Description("Apply one native create/apply contract authored by the connected assistant following get_finished_report_instructions. contract must follow contract_schema, carry the current expectedRevision and cumulative designBrief, and set workflowComplete honestly. Pass the current guidance_revision. Builds and renders a detached candidate; failures preserve the previous report revision. Supports native controls/expressions/grouping/totals/charts and set_report_scripts. For scripts, first request report context and preserve complete source/bindings using its current expectedScriptHash and native language. Native scripts execute locally with VDM permissions in a disposable render worker; that worker is not a security sandbox and custom code can have external effects. Keep scripts focused on explicitly requested report behavior. Success returns a NEW expectedRevision, PNG previews and arithmetic/export/script evidence; inspect actual XLSX names/order/content and repeat stability for worksheet naming. Uploaded images/subreports/scripted chart bridges remain unavailable. The host makes no source SQL or model calls, saves no file and opens no forms.")>
    Public Function ApplyFinishedReportDesign(connection_id As String, report_id As String,
                                              guidance_revision As String,
                                              <Description("JSON object matching contract_schema with current expectedRevision. A JSON string encoding that object is also accepted.")> contract As JsonElement,
                                              cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Some clients send the object serialized as a JSON string. It is unwrapped first, so the
        ' object checks below apply to what the string decodes to.
        If contract.ValueKind = JsonValueKind.String Then
            ' Only the parse sits inside the Try. A JsonException from malformed text becomes an
            ' McpException with a client-facing message. Other exception types pass through
            ' unchanged.
            Try
                ' Clone is required. parsed is disposed at End Using, and its RootElement is
                ' backed by that document's buffers. The clone stays valid after disposal.
                Using parsed = JsonDocument.Parse(contract.GetString())
                    ' From here on, contract holds the decoded value instead of the string. For
                    ' example, the string "{\"expectedRevision\":\"r1\"}" becomes an object with
                    ' one property, and the object checks below see that object.
                    contract = parsed.RootElement.Clone()
                End Using
            Catch ex As JsonException
                ' For example, the text {bad ends here. Only the fixed message reaches the client,
                ' and the parser's own exception is not attached.
                Throw New McpException("Invalid Finished Report contract JSON. Supply an object matching contract_schema, or a JSON string encoding that object.")
            End Try
        End If
        ' Declared outside the If because TryGetProperty fills it through its ByRef argument. The
        ' same element is read again after the check to get the revision text.
        Dim revision As JsonElement
        ' This runs after unwrapping. A string that decodes to an array, number or null is
        ' rejected here, the same as a bare non-object.
        If contract.ValueKind <> JsonValueKind.Object Then Throw New McpException("Invalid Finished Report contract. Supply a JSON object matching contract_schema, or a JSON string encoding that object.")
        ' OrElse short-circuits, so GetString is called only once ValueKind is String. On any
        ' other kind GetString throws InvalidOperationException. For example, "expectedRevision":
        ' 3 or "expectedRevision": "  " both end in the McpException below.
        If Not contract.TryGetProperty("expectedRevision", revision) OrElse revision.ValueKind <> JsonValueKind.String OrElse String.IsNullOrWhiteSpace(revision.GetString()) Then
            ' A contract such as {} with no expectedRevision property also ends here, because the
            ' failed TryGetProperty short-circuits the rest of the condition.
            Throw New McpException("The Finished Report contract requires a nonempty expectedRevision string from the current report context.")
        End If
        ' The revision is also passed as its own argument. The contract still carries the same
        ' value inside it.
        Dim expectedRevision = revision.GetString()
        ' The whole contract is forwarded, including its own expectedRevision, next to the
        ' extracted copy. For a string input, the decoded clone is what reaches
        ' FinishedReportAsync, not the original string.
        Return ApplicationResultAsync("apply_finished_report_design",
            Function(token) applicationTools.FinishedReportAsync("apply", New VdmMcpFinishedReportRequest With {.ConnectionId = connection_id, .ReportId = report_id, .GuidanceRevision = guidance_revision, .ExpectedRevision = expectedRevision, .Contract = contract}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Preview reads retained evidence only, so the hints mark it read-only and closed-world even
    ''' though it returns images.
    ''' </summary>
    <McpServerTool(Name:="get_finished_report_preview", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False),
     Description("Retrieve the current validated MCP report's actual PNG previews and validation/export evidence for client review. Requires exact expected_revision. Uses retained evidence; never reexecutes SQL or opens UI. Observe preview coverage and bounded source-row scope.")>
    Public Function GetFinishedReportPreview(connection_id As String, report_id As String, expected_revision As String,
                                             cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' expected_revision is passed through unchecked here. Matching it against the current
        ' revision is left to the application tools.
        Return ApplicationResultAsync("get_finished_report_preview",
            Function(token) applicationTools.FinishedReportAsync("preview", New VdmMcpFinishedReportRequest With {.ConnectionId = connection_id, .ReportId = report_id, .ExpectedRevision = expected_revision}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Saving writes a new file, so ReadOnly is False. Destructive stays False because existing
    ''' files are never overwritten, by the description. The revision must match the current report,
    ''' so a stale revision from an earlier apply is refused by the application tools.
    ''' </summary>
    <McpServerTool(Name:="save_finished_report", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False),
     Description("Save a validated workflowComplete MCP report as a NEW native .vdm or, for a VoV source, an explicit .vdmv filename in Views/MCP. Preserve native Details/Multi mode and unrelated source sections. Requires current expected_revision and review_notes summarizing the client's actual preview/evidence review, including unverified coverage. Existing files are never overwritten. Preserves original SQL/VoV child definitions, native parameters, unrelated sections, report layout and design brief. Excludes new preview rows and execution values; existing saved VoV data remains unchanged. No SQL, model calls or forms. To open this complete saved view, call open_view and then show_view_in_vdm ONLY when the user explicitly requests desktop display. The native report layout is retained; display does not run the query.")>
    Public Function SaveFinishedReport(connection_id As String, report_id As String, expected_revision As String,
                                       view_name As String, review_notes As String, cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' review_notes is forwarded as given. Nothing here checks that it is nonempty.
        Return ApplicationResultAsync("save_finished_report",
            Function(token) applicationTools.FinishedReportAsync("save", New VdmMcpFinishedReportRequest With {.ConnectionId = connection_id, .ReportId = report_id, .ExpectedRevision = expected_revision, .ViewName = view_name, .ReviewNotes = review_notes}, token), cancellationToken)
    End Function

    ''' <summary>
    ''' This is the only Visualize tool in this file. Like the Finished Report instructions, it
    ''' reads guidance and runs no SQL, which is why the hints mark it read-only and closed-world.
    ''' </summary>
    <McpServerTool(Name:="get_visualize_instructions", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False),
     Description("Read the current shared Visualize render-review-agent.md verbatim, installed native capability index, data-role guidance and independent MCP workflow. The connected assistant owns design and review; this adapter accepts complete native dashboard XML. No VDM API key/model call, SQL or forms. Read before designing and retain guidance_revision.")>
    Public Function GetVisualizeInstructions(cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Mirrors get_finished_report_instructions. The Visualize entry gets operation
        ' "instructions" and an empty VdmMcpVisualizeRequest.
        Return ApplicationResultAsync("get_visualize_instructions",
            Function(token) applicationTools.VisualizeAsync("instructions", New VdmMcpVisualizeRequest(), token), cancellationToken)
    End Function

End Class
