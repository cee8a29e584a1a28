' Exposes VDM operations as MCP server tools. Each method only packs its arguments and forwards
' them, returning the receiver's task unchanged. Knowledge, finished-report and visualization
' tools build a request object and call one applicationTools method, passing an operation string
' that names the action. Query and view tools call QueryFeedbackHost(), QuaneVoHost(),
' applicationTools or async members of this class. The Description strings, which clients read,
' set the call order: knowledge_health before change_knowledge_health, refresh_schema then polling
' schema_cache, list_views for pageIds, inspect_saved before inspection_pages and
' inspection_artifact, and apply, preview, save for edits.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Tasks
Imports ModelContextProtocol.Protocol
Imports ModelContextProtocol.Server

Partial Friend NotInheritable Class VdmMcpTools

    ''' <summary>
    ''' Offset and limit reach the request unchanged; any bounds on them are applied, if at all, by
    ''' KnowledgeAsync, not here.
    ''' </summary>
    <McpServerTool(Name:="knowledge_health"), Description("Returns VDM Knowledge health, readiness, findings, safe actions, draft counts, active counts, and disk paths for the requested cache connection. Use offset/limit to page finding details.")>
    Public Function KnowledgeHealth(connectionId As String, expectedRevision As String, offset As Integer, limit As Integer, token As CancellationToken) As Task(Of Object)
        Return applicationTools.KnowledgeAsync("knowledge_health", New VdmMcpKnowledgeRequest() With {.ConnectionId = connectionId, .ExpectedRevision = expectedRevision, .Offset = offset, .Limit = limit}, token)
    End Function

    <McpServerTool(Name:="change_knowledge_health"), Description("Acknowledges or resolves one health finding in the in-memory Knowledge draft. Call knowledge_health first if ids may be stale; this only changes the draft.")>
    Public Function ChangeKnowledgeHealth(connectionId As String, category As String, entryId As String, reviewAction As String, expectedRevision As String, expectedSchemaFingerprint As String, token As CancellationToken) As Task(Of Object)
        ' category and entryId pick one finding, and both expectedRevision and
        ' expectedSchemaFingerprint travel with it. This method only carries them and does not
        ' compare either value.
        Return applicationTools.KnowledgeAsync("change_knowledge_health", New VdmMcpKnowledgeRequest() With {.ConnectionId = connectionId, .Category = category, .EntryId = entryId, .ReviewAction = reviewAction, .ExpectedRevision = expectedRevision, .ExpectedSchemaFingerprint = expectedSchemaFingerprint}, token)
    End Function

    ''' <summary>
    ''' Uses the same request type as the two tools above but sets ExpectedBridgitRevision and
    ''' ReplaceExisting instead of Offset, Limit or ExpectedSchemaFingerprint, so those stay at the
    ''' request type's defaults.
    ''' </summary>
    <McpServerTool(Name:="publish"), Description("Publishes the current in-memory Knowledge draft for one schema cache and optionally installs it into a loaded editable VDM report/dashboard Bridgit workspace. reviewAction is required for every reviewed draft: approved, draft, needs_review, or no_change_needed. It does not activate environment guidance.")>
    Public Function Publish(connectionId As String, category As String, entryId As String, reviewAction As String, expectedRevision As String, expectedBridgitRevision As String, replaceExisting As Boolean, token As CancellationToken) As Task(Of Object)
        Return applicationTools.KnowledgeAsync("publish", New VdmMcpKnowledgeRequest() With {.ConnectionId = connectionId, .Category = category, .EntryId = entryId, .ReviewAction = reviewAction, .ExpectedRevision = expectedRevision, .ExpectedBridgitRevision = expectedBridgitRevision, .ReplaceExisting = replaceExisting}, token)
    End Function

    ''' <summary>
    ''' token comes before the Optional parameters because VB requires Optional parameters to come
    ''' last. queryIndex is passed on as -1 when the caller omits it.
    ''' </summary>
    <McpServerTool(Name:="query"), Description("Runs SQL against the requested active schema cache with optional report/dashboard parameters or query-specific parameters and returns columns plus capped rows. Use get_query_view_parameters with open_query_view or set_view_parameters to create or change the editable VDM view parameters; query calls may override declared values for one execution.")>
    Public Function Query(connectionId As String, sql As String, offset As Integer, limit As Integer, token As CancellationToken, Optional viewParameters As List(Of VdmMcpViewParameter) = Nothing, Optional parameterValues As Dictionary(Of String, JsonElement) = Nothing, Optional viewId As String = Nothing, Optional queryIndex As Integer = -1, Optional queryName As String = Nothing, Optional reportId As String = Nothing, Optional dashboardId As String = Nothing, Optional itemName As String = Nothing) As Task(Of Object)
        ' The binary If returns the feedback host's task unless that call returns Nothing. Only
        ' then is applicationTools.ExecuteQueryAsync called, and it does not receive queryName,
        ' reportId, dashboardId or itemName. A returned task that later faults or is cancelled is
        ' still passed back as is and does not trigger the fallback.
        Return If(QueryFeedbackHost().ExecuteQueryWithFeedbackAsync(connectionId, sql, offset, limit, token, viewParameters, parameterValues, viewId, queryIndex, queryName, reportId, dashboardId, itemName), applicationTools.ExecuteQueryAsync(connectionId, sql, offset, limit, token, viewParameters, parameterValues, viewId, queryIndex))
    End Function

    ''' <summary>
    ''' Every parameter after feedbackType is Optional, including token, so a caller can give only
    ''' connectionId and feedbackType. success stays Nothing when unknown rather than defaulting to
    ''' False.
    ''' </summary>
    <McpServerTool(Name:="query_feedback"), Description("Records agent feedback from one query interaction. Use feedbackType useful/not_useful/wrong_output and optional sentiment when known. Best_practice may include reportItemName or queryName to enrich a specific report query; otherwise it applies to the active cache.")>
    Public Function QueryFeedback(connectionId As String, feedbackType As String, Optional sentiment As String = Nothing, Optional note As String = Nothing, Optional bestPractice As String = Nothing, Optional triggerUserPrompt As String = Nothing, Optional workspaceKind As String = Nothing, Optional viewId As String = Nothing, Optional queryIndex As Integer = -1, Optional queryName As String = Nothing, Optional reportId As String = Nothing, Optional dashboardId As String = Nothing, Optional itemName As String = Nothing, Optional sql As String = Nothing, Optional success As Nullable(Of Boolean) = Nothing, Optional message As String = Nothing, Optional viewParameters As List(Of VdmMcpViewParameter) = Nothing, Optional token As CancellationToken = Nothing) As Task(Of Object)
        ' The forwarded order differs from this signature: token goes sixth, right after
        ' bestPractice. A new parameter must be placed by position in both lists.
        Return QueryFeedbackHost().SubmitQueryFeedbackAsync(connectionId, feedbackType, sentiment, note, bestPractice, token, triggerUserPrompt, workspaceKind, viewId, queryIndex, queryName, reportId, dashboardId, itemName, sql, success, message, viewParameters)
    End Function

    <McpServerTool(Name:="set_view_parameters"), Description("Sets declared values for editable query-view parameters and refreshes parameterized views that already have cached data.")>
    Public Function SetViewParameters(connectionId As String, viewId As String, values As List(Of VdmMcpViewParameter), action As String, pageSize As Integer, token As CancellationToken) As Task(Of Object)
        ' values, action and pageSize go straight to SetViewParametersAsync with no local checks.
        Return applicationTools.SetViewParametersAsync(connectionId, viewId, values, action, pageSize, token)
    End Function

    ''' <summary>
    ''' DefaultValue attributes only describe defaults in the tool metadata; in VB they do not make
    ''' preview Optional, so a direct caller must still pass it.
    ''' </summary>
    <McpServerTool(Name:="refresh_schema"), Description("Starts an asynchronous refresh of the active schema cache metadata for one connection through the isolated VDM MCP server. Poll schema_cache every few seconds until status is idle or failed; refresh continues while other tools remain available.")>
    Public Function RefreshSchema(<Description("Connection identifier inside the requested cache identity.")> connectionId As String, <Description("If true, return a aggregate preflight without starting refresh."), DefaultValue(False)> preview As Boolean, token As CancellationToken) As Task(Of Object)
        ' The third argument of RefreshSchemaAsync is always Nothing from this tool.
        Return RefreshSchemaAsync(connectionId, preview, Nothing, token)
    End Function

    ''' <summary>
    ''' CStr(Nothing) gives the DefaultValue attribute a typed String constant. A bare Nothing would
    ''' fit several of its constructor overloads.
    ''' </summary>
    <McpServerTool(Name:="cancel_schema_refresh"), Description("Cancels active schema refresh and removes the temporary preparing cache for a connection or all preparing caches.")>
    Public Function CancelSchemaRefresh(<Description("Optional connection identifier to cancel."), DefaultValue(CStr(Nothing))> connectionId As String, token As CancellationToken) As Task(Of Object)
        ' A Nothing connectionId is forwarded as is, which the description ties to cancelling
        ' every preparing cache.
        Return applicationTools.CancelSchemaRefreshAsync(connectionId, token)
    End Function

    <McpServerTool(Name:="schema_catalog"), Description("Search cached database object metadata for the requested schema cache and return typed objects with stable schema-local objectId values. Pair objectId with connectionId in VDM open tools when an entry point needs a database object scope.")>
    Public Function SchemaCatalog(connectionId As String, typedQuery As String, offset As Integer, pageSize As Integer, includeColumns As Boolean, token As CancellationToken) As Task(Of Object)
        ' offset, pageSize and includeColumns pass straight through to SchemaCatalogAsync without
        ' range checks here.
        Return SchemaCatalogAsync(connectionId, typedQuery, offset, pageSize, includeColumns, token)
    End Function

    <McpServerTool(Name:="schema_cache"), Description("Return VDM schema cache listing when connectionId is omitted, or connection cache details including refresh status when connectionId identifies one requested cache identity.")>
    Public Function SchemaCache(<Description("Optional connection identifier. Omit to list schema caches."), DefaultValue(CStr(Nothing))> connectionId As String, token As CancellationToken) As Task(Of Object)
        ' The same call serves both the listing (connectionId Nothing) and single-cache details;
        ' the branch between them is not made here.
        Return SchemaCacheAsync(connectionId, token)
    End Function

    <McpServerTool(Name:="open_query_view"), Description("Opens an editable single-query view from request SQL used against the requested active schema cache. sql may be omitted only when creating a parameterized view with explicit viewParameters; query-specific parameters stay separate from report parameters. databaseObject targets the entry point by schema-local objectId from schema_catalog.")>
    Public Function OpenQueryView(connectionId As String, name As String, sql As String, token As CancellationToken, Optional viewParameters As List(Of VdmMcpViewParameter) = Nothing, Optional parameterValues As Dictionary(Of String, JsonElement) = Nothing, Optional databaseObject As VdmMcpDatabaseObjectTarget = Nothing) As Task(Of Object)
        ' Forwarding reorders the arguments: token goes third and sql comes after it, following
        ' OpenQueryViewAsync's parameter order rather than this method's.
        Return applicationTools.OpenQueryViewAsync(connectionId, name, token, sql, viewParameters, parameterValues, databaseObject)
    End Function

    <McpServerTool(Name:="add_query_to_view"), Description("Adds a secondary query to an existing opened query view. parameterValues are query-specific and are persisted alongside view parameters for this query only. databaseObject targets the secondary entry point by schema-local objectId from schema_catalog.")>
    Public Function AddQueryToView(connectionId As String, viewId As String, sql As String, expectedRevision As String, queryName As String, token As CancellationToken, Optional databaseObject As VdmMcpDatabaseObjectTarget = Nothing) As Task(Of Object)
        ' expectedRevision travels with the added query. token comes before databaseObject in the
        ' forwarded call.
        Return applicationTools.AddQueryToViewAsync(connectionId, viewId, sql, expectedRevision, queryName, token, databaseObject)
    End Function

    <McpServerTool(Name:="set_query_name"), Description("Renames one query in an opened query view. queryIndex is zero-based.")>
    Public Function SetQueryName(connectionId As String, viewId As String, expectedRevision As String, queryIndex As Integer, name As String, token As CancellationToken) As Task(Of Object)
        ' queryIndex is forwarded as given; this method does no check that the zero-based index is
        ' in range.
        Return applicationTools.SetQueryNameAsync(connectionId, viewId, expectedRevision, queryIndex, name, token)
    End Function

    <McpServerTool(Name:="list_views"), Description("Lists reports and editable query views with stable pageIds.")>
    Public Function ListViews(connectionId As String, offset As Integer, pageSize As Integer, token As CancellationToken) As Task(Of Object)
        ' The second argument of ListQuaneVoViewsAsync is always Nothing from this tool.
        Return QuaneVoHost().ListQuaneVoViewsAsync(connectionId, Nothing, offset, pageSize, token)
    End Function

    <McpServerTool(Name:="pull_view"), Description("Pulls one saved report or editable query view by stable pageId from list_views. Dashboards are unsupported.")>
    Public Function PullView(connectionId As String, pageId As String, Optional localPath As String = Nothing, Optional force As Boolean = False, Optional expectedRevision As String = Nothing, Optional token As CancellationToken = Nothing) As Task(Of Object)
        ' localPath, force and expectedRevision default to Nothing, False and Nothing and are
        ' passed in the same order as declared.
        Return QuaneVoHost().PullQuaneVoViewAsync(connectionId, pageId, localPath, force, expectedRevision, token)
    End Function

    <McpServerTool(Name:="publish_view"), Description("Publishes one saved pulled report or editable query view even when it is not active in VDM. Overwrites by default; set version true to create a new public version.")>
    Public Function PublishView(connectionId As String, pageId As String, expectedRevision As String, Optional version As Boolean = False, Optional versionName As String = Nothing, Optional expectedPublishedRevision As String = Nothing, Optional token As CancellationToken = Nothing) As Task(Of Object)
        ' versionName is passed before version, the reverse of this signature. When either
        ' parameter list changes, the positions must still match PublishQuaneVoViewAsync's order.
        Return QuaneVoHost().PublishQuaneVoViewAsync(connectionId, pageId, expectedRevision, versionName, version, expectedPublishedRevision, token)
    End Function

    <McpServerTool(Name:="view_in_vdm"), Description("Brings an already pulled report or editable query view to the front in VDM. The file must exist and its modified time is recorded so later MCP edits preserve user changes by giving them precedence.")>
    Public Function ViewInVdm(connectionId As String, path As String, Optional token As CancellationToken = Nothing) As Task(Of Object)
        ' path passes through unchanged; this method does no file check itself.
        Return applicationTools.ShowViewInVdmAsync(connectionId, path, token)
    End Function

    ''' <summary>
    ''' Only inspect_saved among the report-view tools accepts a token and forwards it; the tools
    ''' after it pass CancellationToken.None.
    ''' </summary>
    <McpServerTool(Name:="inspect_saved"), Description("Starts one asynchronous saved report-view inspection for an existing or prepared saved screenshot cache. It returns immediately with an inspection envelope; retrieve report-view renderer pages later with inspection_pages using ExtendedPages as the reusable rendered-page window. If the saved snapshot is missing or unusable, the result reports screenshot preparation and the caller retries inspect_saved.")>
    Public Function InspectSaved(connectionId As String, viewId As String, Optional parameterValues As Dictionary(Of String, JsonElement) = Nothing, Optional useSavedData As Boolean = True, Optional allowScripts As Boolean = False, Optional reportParameterValues As Dictionary(Of String, JsonElement) = Nothing, Optional maxRows As Integer = 0, Optional timeoutSeconds As Integer = 60, Optional token As CancellationToken = Nothing) As Task(Of Object)
        ' Defaults reach the request unchanged: saved data on, scripts off, maxRows 0 and a 60
        ' second timeout. parameterValues and reportParameterValues stay separate request fields.
        Return applicationTools.FinishedReportAsync("inspect_saved", New VdmMcpFinishedReportRequest() With {.ConnectionId = connectionId, .ViewId = viewId, .ParameterValues = parameterValues, .UseSavedData = useSavedData, .AllowScripts = allowScripts, .ReportParameterValues = reportParameterValues, .MaxRows = maxRows, .TimeoutSeconds = timeoutSeconds}, token)
    End Function

    <McpServerTool(Name:="inspection_pages"), Description("Returns portable screenshot pages for an asynchronous inspection. ExtendedPages is the server-aligned reusable window when available; it remains fixed across pages until a fresh saved snapshot prepares it. RendererPages are report-view content surfaces in the active renderer. PortablePages are the capped MCP image set. RendererPages avoid stale portable-page responses without changing the screenshot source, and pages outside the intersection return placeholders.")>
    Public Function InspectionPages(connectionId As String, inspectionId As String, expectedRevision As String, pages As Integer()) As Task(Of Object)
        ' With no token parameter, CancellationToken.None is passed, so the forwarded call cannot
        ' be cancelled through this method. Pages is sent as the raw integer array.
        Return applicationTools.FinishedReportAsync("inspection_pages", New VdmMcpFinishedReportRequest() With {.ConnectionId = connectionId, .InspectionId = inspectionId, .ExpectedRevision = expectedRevision, .Pages = pages}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="inspection_artifact"), Description("Returns a text slice of one supported inspection artifact from a prepared screenshot snapshot. artifactId must match one listed in inspection_pages.Artifacts. Portable report-designer output also includes a ReportDesigner.json artifact with the full report object model; read it by default unless it exceeds supported MCP response limits.")>
    Public Function InspectionArtifact(connectionId As String, inspectionId As String, expectedRevision As String, artifactId As String, Optional offsetBytes As Integer = 0, Optional maxBytes As Integer = 65536) As Task(Of Object)
        ' The defaults 0 and 65536 (64 KiB) are forwarded as OffsetBytes and MaxBytes; this method
        ' does no slicing or bounds checking itself.
        Return applicationTools.FinishedReportAsync("inspection_artifact", New VdmMcpFinishedReportRequest() With {.ConnectionId = connectionId, .InspectionId = inspectionId, .ExpectedRevision = expectedRevision, .ArtifactId = artifactId, .OffsetBytes = offsetBytes, .MaxBytes = maxBytes}, CancellationToken.None)
    End Function

    ''' <summary>
    ''' UseStructuredContent asks the MCP library to return the result as structured content. The
    ''' same flag is set on every report-view and visualization tool below.
    ''' </summary>
    <McpServerTool(Name:="create", UseStructuredContent:=True), Description("Creates or refreshes a live inspection process for one report-view. It stays loaded until deadline or action change, and it captures portable and structured inspection data before timeout instead of failing on missing screenshots.")>
    Public Function CreateFinishedReport(connectionId As String, viewId As String, Optional parameterValues As Dictionary(Of String, JsonElement) = Nothing, Optional maxRows As Integer = 0, Optional timeoutSeconds As Integer = 60, Optional useSavedData As Boolean = True) As Task(Of Object)
        ' Unlike InspectSaved, this sets neither AllowScripts nor ReportParameterValues, so those
        ' request properties keep the request type's defaults.
        Return applicationTools.FinishedReportAsync("create", New VdmMcpFinishedReportRequest() With {.ConnectionId = connectionId, .ViewId = viewId, .ParameterValues = parameterValues, .MaxRows = maxRows, .TimeoutSeconds = timeoutSeconds, .UseSavedData = useSavedData}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="context", UseStructuredContent:=True), Description("Shows report-view context rows scoped by a live findedreport reportId. Use activeProfile/profiles/currentProfileGuidance for safe report-view profiles and the component catalog for component names, types, properties, context sources, bindings, and available actions. Call component_guidance for any component or deeper setup before editing, for renderer failure, unexpected screenshots, or ambiguous property meaning, and for export/connectivity/data-refresh/completion checks. Exploratory context does not require a preview; apply and save still require a fresh preview.")>
    Public Function CodeSnippetContext(connectionId As String, reportId As String, componentNames As String(), allComponents As Boolean) As Task(Of Object)
        ' VisualizeContext uses the same tool name and operation string context. Here the request
        ' goes to FinishedReportAsync with ReportId, so the receiving method, not the string,
        ' decides which handler runs.
        Return applicationTools.FinishedReportAsync("context", New VdmMcpFinishedReportRequest() With {.ConnectionId = connectionId, .ReportId = reportId, .ComponentNames = componentNames, .AllComponents = allComponents}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="apply", UseStructuredContent:=True), Description("Applies a structured report-view contract patch to the open live report-view. The accepted contract schemas are listed once in vdm_instructions.Contracts. Use profile.set as the only supported profile mutation; raw properties.write is only for documented component settings. If component_guidance warns that properties.write can clear data, tell the user the data config disappeared and use a different approach. reportId is the context document target. Apply is an edit tool, not the finish check: do not stop after apply.ok or apply.diagnostics. Continue with preview, then fix reported preview, behavior, exploratory inspection, or save diagnostics until editable save succeeds, the user stops, or the documented retry cap is reached.")>
    Public Function CodeSnippetApply(connectionId As String, reportId As String, expectedRevision As String, guidanceRevision As String, contract As JsonElement) As Task(Of Object)
        ' contract is a JsonElement forwarded unparsed; this method does not validate it or
        ' compare expectedRevision and guidanceRevision.
        Return applicationTools.FinishedReportAsync("apply", New VdmMcpFinishedReportRequest() With {.ConnectionId = connectionId, .ReportId = reportId, .ExpectedRevision = expectedRevision, .GuidanceRevision = guidanceRevision, .Contract = contract}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="preview", UseStructuredContent:=True), Description("Activates and waits for the report-view preview. Preview diagnostics are actionable editor facts; fix reported issues before save. Preview is a gate for save and final behavior checking, not a finish step by itself.")>
    Public Function PreviewReportView(connectionId As String, reportId As String, expectedRevision As String) As Task(Of Object)
        ' Sends only connectionId, reportId and expectedRevision; no token is accepted.
        Return applicationTools.FinishedReportAsync("preview", New VdmMcpFinishedReportRequest() With {.ConnectionId = connectionId, .ReportId = reportId, .ExpectedRevision = expectedRevision}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="save", UseStructuredContent:=True), Description("Finishes a preview-clean report-view change by reindexing lineage and publishing an editable report-view replacement. Save diagnostics are actionable editor facts; fix reported issues when plausible instead of stopping early. The only intended stop points are successful save, explicit user stop, or the documented retry cap after repeated validation failure; success is mutationPublished with editableSaved=true and no relevant reported issue left fixable.")>
    Public Function SaveReportView(connectionId As String, reportId As String, expectedRevision As String, viewName As String, reviewNotes As String) As Task(Of Object)
        ' Among the report-view tools, only save sets ViewName and ReviewNotes on the request.
        Return applicationTools.FinishedReportAsync("save", New VdmMcpFinishedReportRequest() With {.ConnectionId = connectionId, .ReportId = reportId, .ExpectedRevision = expectedRevision, .ViewName = viewName, .ReviewNotes = reviewNotes}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="context", UseStructuredContent:=True), Description("Shows generic visualization DashboardX guidance for the active schema cache. Provide dashboardId/viewId when guidance should resolve against retained dashboard capability context; do not add component catalogs in extension guidance.")>
    Public Function VisualizeContext(connectionId As String, dashboardId As String, capabilityIds As String()) As Task(Of Object)
        ' Goes to VisualizeAsync with DashboardId and CapabilityIds, using the same context
        ' operation string as CodeSnippetContext.
        Return applicationTools.VisualizeAsync("context", New VdmMcpVisualizeRequest() With {.ConnectionId = connectionId, .DashboardId = dashboardId, .CapabilityIds = capabilityIds}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="create", UseStructuredContent:=True), Description("Creates or refreshes a read-only visualization preview process for the active schema cache.")>
    Public Function CreateVisualization(connectionId As String, viewId As String, parameterValues As Dictionary(Of String, JsonElement), maxRows As Integer, timeoutSeconds As Integer) As Task(Of Object)
        ' All five parameters are required here, unlike CreateFinishedReport, where
        ' parameterValues, maxRows and timeoutSeconds have defaults.
        Return applicationTools.VisualizeAsync("create", New VdmMcpVisualizeRequest() With {.ConnectionId = connectionId, .ViewId = viewId, .ParameterValues = parameterValues, .MaxRows = maxRows, .TimeoutSeconds = timeoutSeconds}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="apply", UseStructuredContent:=True), Description("Applies a DashboardX patch to the active dashboard-page. The accepted dashboard-page schemas are listed once in vdm_instructions.Contracts. Use profile.set as the only supported profile mutation. If component_guidance warns that property setting can clear data or vital link, tell the user the config disappeared and use a different approach. Preview every changed visualization before save. On save failure, use diagnostics/errors/warnings/actions.")>
    Public Function ApplyVisualization(connectionId As String, dashboardId As String, expectedRevision As String, guidanceRevision As String, dashboardXml As String) As Task(Of Object)
        ' The patch travels as raw text in DashboardXml rather than as a JsonElement as in
        ' CodeSnippetApply; this method does not parse it.
        Return applicationTools.VisualizeAsync("apply", New VdmMcpVisualizeRequest() With {.ConnectionId = connectionId, .DashboardId = dashboardId, .ExpectedRevision = expectedRevision, .GuidanceRevision = guidanceRevision, .DashboardXml = dashboardXml}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="preview", UseStructuredContent:=True), Description("Activates and waits for the visualization preview or unavailability notice. Preview every changed visualization reported by apply or active inspection before save.")>
    Public Function PreviewVisualization(connectionId As String, dashboardId As String, expectedRevision As String) As Task(Of Object)
        ' Carries only the dashboard id and expected revision, matching the shape of
        ' PreviewReportView but routed to VisualizeAsync.
        Return applicationTools.VisualizeAsync("preview", New VdmMcpVisualizeRequest() With {.ConnectionId = connectionId, .DashboardId = dashboardId, .ExpectedRevision = expectedRevision}, CancellationToken.None)
    End Function

    <McpServerTool(Name:="save", UseStructuredContent:=True), Description("Finishes a preview-clean visualization dashboard-page change. On editable save failure, use diagnostics/errors/warnings/actions.")>
    Public Function SaveVisualization(connectionId As String, dashboardId As String, expectedRevision As String, viewName As String, reviewNotes As String) As Task(Of Object)
        ' ViewName and ReviewNotes are set only by this save among the visualization tools.
        Return applicationTools.VisualizeAsync("save", New VdmMcpVisualizeRequest() With {.ConnectionId = connectionId, .DashboardId = dashboardId, .ExpectedRevision = expectedRevision, .ViewName = viewName, .ReviewNotes = reviewNotes}, CancellationToken.None)
    End Function
End Class
