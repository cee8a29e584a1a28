' Exposes knowledge retrieval, knowledge editing, learning review, health checks, query execution
' and view-parameter editing as MCP server tools on the VdmMcpTools partial class. Most tools pack
' their arguments into a VdmMcpKnowledgeRequest tagged with an action string. They then hand a
' delegate to ApplicationResultAsync, which receives the caller's cancellation token and produces
' the CallToolResult. The shared applicationTools object does the actual work through
' KnowledgeAsync, ExecuteQueryAsync or SetViewParametersAsync. Query execution with feedback
' fields, and feedback voting, go through QueryFeedbackHost instead, which needs applicationTools
' to also implement IVdmMcpQueryFeedbackTools. Some tools call service.RequireApproval before
' building the delegate, and revision strings read by one tool travel back on later requests as
' plain request fields.
Imports ModelContextProtocol
Imports ModelContextProtocol.Protocol
Imports ModelContextProtocol.Server
Imports System.ComponentModel
Imports System.Text.Json

Partial Friend NotInheritable Class VdmMcpTools
    ''' <summary>
    ''' Vector search under action "external_search". The optional cancellationToken defaults to
    ''' Nothing, which in VB is CancellationToken.None, so a caller that omits it gets a call that
    ''' cannot be cancelled. dimensions and query_vector are forwarded exactly as received, with no
    ''' length or range check in this method. For example, dimensions=4 with a three-element vector
    ''' reaches KnowledgeAsync unchanged. source defaults to "external", and expected_revision
    ''' defaults to Nothing.
    ''' </summary>
    <McpServerTool(Name:="retrieve_external_query_knowledge", ReadOnly:=True, Destructive:=False, OpenWorld:=False), Description("Search with real external query_vector and exactly matching embedding_space_id/dimensions, no VDM key/API/model/install calls. source=external selects current separate corpus; source=native reads current compatible native embeddings without writing original files and also requires expected_revision for saved profile. expected_index_revision is selected source revision from status. Returns explicit cosine evidence plus native learned/structured/outcome/trust rankings. Equal dimensions do not make different models compatible; native OpenAI vectors require compatible external OpenAI query vectors. Client asserts provenance. No API/lexical fallback; fetch full evidence, assistant owns relevance/SQL. Browse/Manage; user_request 1..16000; limit_per_category 1..25.")>
    Public Function RetrieveExternalQueryKnowledge(connection_id As String,
                                                   expected_index_revision As String,
                                                   embedding_space_id As String,
                                                   dimensions As Integer,
                                                   query_vector As Double(),
                                                   user_request As String,
                                                   Optional source As String = "external",
                                                   Optional expected_revision As String = Nothing,
                                                   Optional limit_per_category As Integer = 10,
                                                   Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of CallToolResult)
        ' expected_index_revision lands on ExpectedIndexRevision here, whereas
        ' refresh_knowledge_retrieval_index stores its argument of the same name on
        ' SnapshotRevision. limit_per_category becomes the generic Limit field, so the default of
        ' 10 travels as Limit=10. No approval check precedes this tool.
        Return ApplicationResultAsync("retrieve_external_query_knowledge",
            Function(token) applicationTools.KnowledgeAsync("external_search", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .Source = source, .ExpectedRevision = expected_revision, .ExpectedIndexRevision = expected_index_revision, .EmbeddingSpaceId = embedding_space_id, .Dimensions = dimensions, .QueryVector = query_vector, .UserRequest = user_request, .Limit = limit_per_category}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Status read under action "retrieval_status". Only ConnectionId is set, so every other
    ''' request field keeps its default. The revision strings the caller later passes to the refresh
    ''' and external-search tools are expected to come from this result.
    ''' </summary>
    <McpServerTool(Name:="get_knowledge_retrieval_status", ReadOnly:=True, Destructive:=False, OpenWorld:=False), Description("Inspect an approved profile's persisted native SQLite retrieval index, embedding coverage, MCP API grant and captured model/key availability (never credentials). Knowledge Browse/Manage required. Returns expected_revision and expected_index_revision for an explicit refresh. Does not generate embeddings, migrate/create indexes, execute SQL, learn or open forms. Status is persisted metadata, not live schema validation.")>
    Public Function GetKnowledgeRetrievalStatus(connection_id As String,
                                                cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' The lambda uses the token that ApplicationResultAsync hands it and never captures
        ' cancellationToken itself. Cancellation therefore reaches KnowledgeAsync only in the form
        ' ApplicationResultAsync passes it on.
        Return ApplicationResultAsync("get_knowledge_retrieval_status",
            Function(token) applicationTools.KnowledgeAsync("retrieval_status", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Native retrieval under action "retrieve". cancellationToken is a required parameter yet sits
    ''' before the optional ones, because VB demands that optional parameters come last.
    ''' use_embeddings defaults to True, so omitting it sends UseEmbeddings=True downstream.
    ''' </summary>
    <McpServerTool(Name:="retrieve_query_knowledge", ReadOnly:=True, Destructive:=False, OpenWorld:=True), Description("Retrieve SQL-building evidence using Bridgit's existing SQLite vectors, learned vocabulary, native ranking, outcome weights and configured trust/curation rules. Knowledge Browse/Manage and approved profile required. With use_embeddings=true (default), requires the separate MCP embedding-API opt-in and uses VDM's captured Bridgit API key/model to embed the supplied request/context through OpenAI; this can incur usage. Keys/vectors are never returned. use_embeddings=false performs native nonsemantic ranking only. Return includes score components, actual embedding/cache/fallback diagnostics, entry IDs and snapshot_revision; fetch complete selected entries and all profile instructions/vocabulary before authoring SQL. The external assistant owns intent/SQL. No SQL, index refresh, knowledge writes, automatic learning, desktop forms or full Bridgit orchestration. MCP-owned records can be ranked in memory together with Bridgit evidence when its index is unavailable. Report persisted snapshot limits and semantic fallbacks honestly; never silently claim vector search succeeded.")>
    Public Function RetrieveQueryKnowledge(connection_id As String,
                                           user_request As String,
                                           cancellationToken As Threading.CancellationToken,
                                           Optional use_embeddings As Boolean = True,
                                           Optional report_context As String = Nothing,
                                           Optional prior_user_message As String = Nothing,
                                           Optional limit_per_category As Integer = 10) As Task(Of CallToolResult)
        ' report_context and prior_user_message default to Nothing and are forwarded as Nothing
        ' when absent. Unlike the external search, this request sets no Source, EmbeddingSpaceId,
        ' Dimensions or QueryVector, so those fields keep their defaults.
        Return ApplicationResultAsync("retrieve_query_knowledge",
            Function(token) applicationTools.KnowledgeAsync("retrieve", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .UserRequest = user_request, .UseEmbeddings = use_embeddings, .ReportContext = report_context, .PriorUserMessage = prior_user_message, .Limit = limit_per_category}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Index rebuild under action "refresh_index". target_store defaults to Nothing and is
    ''' forwarded unchanged. Any requirement that it name a particular store is therefore applied by
    ''' whatever handles the request, not by this method.
    ''' </summary>
    <McpServerTool(Name:="refresh_knowledge_retrieval_index", ReadOnly:=False, Destructive:=True, OpenWorld:=True), Description("Explicitly rebuild/refresh the approved profile's derived native SQLite retrieval index using Bridgit's existing index builder and missing/stale embedding refresh with its configured API key/model. Requires Knowledge Manage, separate MCP embedding-API opt-in, explicit target_store=bridgit, explicit user refresh intent and current expected_revision/expected_index_revision from get_knowledge_retrieval_status. Can incur OpenAI usage and changes the shared derived index used by Bridgit. Does not save/edit the knowledge JSON, execute discovery/query SQL, run learning, use forms or modify desktop orchestration. Returns actual embedding coverage; partial API failures must not be described as fully embedded. No automatic retries; inspect status after failure/cancellation because index/API side effects may already have occurred.")>
    Public Function RefreshKnowledgeRetrievalIndex(connection_id As String,
                                                   expected_revision As String,
                                                   expected_index_revision As String,
                                                   cancellationToken As Threading.CancellationToken,
                                                   Optional target_store As String = Nothing) As Task(Of CallToolResult)
        ' The index revision goes into SnapshotRevision rather than ExpectedIndexRevision. Any
        ' change to which field carries it must be matched in the handler for "refresh_index", or
        ' that handler will see an unset field.
        Return ApplicationResultAsync("refresh_knowledge_retrieval_index",
            Function(token) applicationTools.KnowledgeAsync("refresh_index", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .ExpectedRevision = expected_revision, .SnapshotRevision = expected_index_revision, .TargetStore = target_store}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Read of editing rules under action "capabilities". The request shape is the same as the
    ''' status tool's, with only ConnectionId set, so the action string alone selects different
    ''' behaviour.
    ''' </summary>
    <McpServerTool(Name:="get_knowledge_capabilities", ReadOnly:=True, Destructive:=False, OpenWorld:=False), Description("Read Knowledge Browse/Manage access and the exact editable categories/fields, create/curation restrictions, revision requirements and native preservation policy. Read before managing knowledge. MCP edits do not automatically run maintenance, learning, SQL, models or retrieval-index refresh. Use prepare_external_knowledge_index for MCP documents. Publish an entry to Bridgit only on explicit request. No UI or writes.")>
    Public Function GetKnowledgeCapabilities(connection_id As String,
                                             cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' RequireApproval runs synchronously, before any task or delegate exists. Anything it
        ' throws therefore leaves this method directly instead of passing through
        ' ApplicationResultAsync. Every tool in this file that calls it does so as its first
        ' statement.
        service.RequireApproval(connection_id)
        ' The tool-name string given to ApplicationResultAsync and the action string given to
        ' KnowledgeAsync are independent literals. In this case they differ
        ' ("get_knowledge_capabilities" versus "capabilities"), so renaming one does not rename
        ' the other.
        Return ApplicationResultAsync("get_knowledge_capabilities",
            Function(token) applicationTools.KnowledgeAsync("capabilities", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Reload of persisted knowledge under action "refresh", which is a different action from the
    ''' index rebuild's "refresh_index". Only ConnectionId is sent.
    ''' </summary>
    <McpServerTool(Name:="refresh_connection_knowledge", ReadOnly:=True, Destructive:=False, OpenWorld:=False), Description("Reload persisted knowledge from the captured approved-profile directory into MCP and return the current snapshot/expected revision. Use before editing or after conflicts/saved desktop edits. Does not read unsaved editor state, repair/write files, rebuild indexes, open forms or call models. Missing profiles return expected_revision='missing' for deliberate creation with Manage.")>
    Public Function RefreshConnectionKnowledge(connection_id As String,
                                               cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Approval is checked before the reload delegate is built, in the same order as the
        ' capabilities tool.
        service.RequireApproval(connection_id)
        ' The result comes entirely from KnowledgeAsync. This method adds nothing to the returned
        ' snapshot or revision.
        Return ApplicationResultAsync("refresh_connection_knowledge",
            Function(token) applicationTools.KnowledgeAsync("refresh", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Creation under action "create". changes is a JsonElement passed through untouched, and it is
    ''' not parsed or shape-checked here. No EntryId is set on the request, so the new entry's
    ''' identity is decided downstream.
    ''' </summary>
    <McpServerTool(Name:="create_knowledge_entry", ReadOnly:=False, Destructive:=False, OpenWorld:=False), Description("Create one MCP-owned entry with Knowledge Manage, approved connection_id and current expected_revision. category and changes use get_knowledge_capabilities (exact PascalCase fields). Supports join_rules/schema_vocabulary/example_reports/profile memories, generates native Id and preserves every other record/unknown field. Cannot manufacture successful-query/repair evidence, modify learning metadata or execute saved SQL. Returns new revision and native backup availability. Refresh/reassess conflicts; never blindly retry.")>
    Public Function CreateKnowledgeEntry(connection_id As String,
                                         category As String,
                                         changes As JsonElement,
                                         expected_revision As String,
                                         cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Approval comes first, so an unapproved connection never builds the create request.
        service.RequireApproval(connection_id)
        ' Category, Changes and ExpectedRevision are the only payload fields. ExpectedRevision
        ' carries, unchanged, the revision string the client last obtained.
        Return ApplicationResultAsync("create_knowledge_entry",
            Function(token) applicationTools.KnowledgeAsync("create", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .Category = category, .Changes = changes, .ExpectedRevision = expected_revision}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Patch under action "update". It adds EntryId to the create request's shape. entry_id is
    ''' forwarded verbatim, so any distinction between ID forms is made by the handler, not by
    ''' string inspection here.
    ''' </summary>
    <McpServerTool(Name:="update_knowledge_entry", ReadOnly:=False, Destructive:=True, OpenWorld:=False), Description("Patch one knowledge entry with Manage and current expected_revision, preserving all untouched native fields. Supply the exact listed entry_id. A Bridgit source creates a copy in MCP, and an mcp: ID edits the MCP copy. Use PascalCase changes from get_knowledge_capabilities. instructions supports AgentInstructions/SchemaDiscoveryInstructions with changes.Content; AgentInstructions also updates its native prompt mirror/date. Empty Content clears guidance explicitly. No discovery SQL (use save_schema_discovery_query), layouts, parameter definitions, learning metadata or validated SQL rewrites. Full native examples require Knowledge Center for SQL edits. Report-history curation preserves original validation/provenance. No SQL/model/index execution.")>
    Public Function UpdateKnowledgeEntry(connection_id As String,
                                         category As String,
                                         entry_id As String,
                                         changes As JsonElement,
                                         expected_revision As String,
                                         cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Same approval-first order as create.
        service.RequireApproval(connection_id)
        ' Changes is again a raw JsonElement. An empty or partial object reaches KnowledgeAsync as
        ' received.
        Return ApplicationResultAsync("update_knowledge_entry",
            Function(token) applicationTools.KnowledgeAsync("update", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .Category = category, .EntryId = entry_id, .Changes = changes, .ExpectedRevision = expected_revision}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Removal under action "delete". The request carries category, entry ID and revision, but no
    ''' Changes field.
    ''' </summary>
    <McpServerTool(Name:="delete_knowledge_entry", ReadOnly:=False, Destructive:=True, OpenWorld:=False), Description("Delete ONE MCP-owned knowledge entry only when the user explicitly requested deletion. Requires Manage, exact category and mcp: entry_id and current expected_revision. No bulk clear or profile deletion. Referenced/promoted entries are rejected to prevent broken relationships; use native Knowledge Center handling. Unknown records and every other entry are preserved; existing files get the native .bak backup. No SQL, models or automatic retry.")>
    Public Function DeleteKnowledgeEntry(connection_id As String,
                                         category As String,
                                         entry_id As String,
                                         expected_revision As String,
                                         cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Approval is checked before the delete request exists.
        service.RequireApproval(connection_id)
        ' Exactly one EntryId is sent per call. This method has no loop or list parameter, so each
        ' deletion is a separate tool call.
        Return ApplicationResultAsync("delete_knowledge_entry",
            Function(token) applicationTools.KnowledgeAsync("delete", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .Category = category, .EntryId = entry_id, .ExpectedRevision = expected_revision}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Toggle under action "enable". The target state travels in Enabled, so True and False both
    ''' take the same path with the same action name. Only the Enabled value differs between
    ''' enabling and disabling.
    ''' </summary>
    <McpServerTool(Name:="set_knowledge_entry_enabled", ReadOnly:=False, Destructive:=True, OpenWorld:=False), Description("Set the enabled state of an MCP record or make an MCP copy of a Bridgit record. Supports one join rule, vocabulary entry, successful query or repair lesson with Knowledge Manage and current expected_revision. Preserves SQL and validation/provenance. Quarantined joins require native Knowledge Center validation before reactivation. Saved histories remain historical evidence, not fresh validation. No global memories, SQL, models, learning or automatic index rebuild.")>
    Public Function SetKnowledgeEntryEnabled(connection_id As String,
                                             category As String,
                                             entry_id As String,
                                             enabled As Boolean,
                                             expected_revision As String,
                                             cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Approval first, as for the other edit tools.
        service.RequireApproval(connection_id)
        ' Category and EntryId select the record, and ExpectedRevision is forwarded unchanged.
        Return ApplicationResultAsync("set_knowledge_entry_enabled",
            Function(token) applicationTools.KnowledgeAsync("enable", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .Category = category, .EntryId = entry_id, .Enabled = enabled, .ExpectedRevision = expected_revision}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Dry run of a view import. It shares action "import_example" with the real import and sets
    ''' ReviewAction="preview". It sets neither ExpectedViewRevision nor ExpectedRevision. source
    ''' defaults to "views".
    ''' </summary>
    <McpServerTool(Name:="preview_knowledge_example_report_import", ReadOnly:=True, Destructive:=False, OpenWorld:=False), Description("Preview importing one saved .vdm as a full MCP Knowledge example. Specify the exact filename in VDM Views (source=views) or the MCP Views subfolder (source=mcp_views). Returns view and Knowledge revisions for import. Single-profile files only. No SQL, layout execution, model calls or writes.")>
    Public Function PreviewKnowledgeExampleReportImport(connection_id As String,
                                                        view_name As String,
                                                        cancellationToken As Threading.CancellationToken,
                                                        Optional source As String = "views") As Task(Of CallToolResult)
        ' The ReviewAction marker is what separates this request from
        ' import_knowledge_example_report's, which uses the same action string. Without it, a
        ' preview would differ from an import only by its missing revision fields.
        Return ApplicationResultAsync("preview_knowledge_example_report_import",
            Function(token) applicationTools.KnowledgeAsync("import_example", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .ViewName = view_name, .Source = source, .ReviewAction = "preview"}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Real import under "import_example", with ReviewAction left unset. Both revisions from the
    ''' preview are forwarded: the view revision in ExpectedViewRevision and the knowledge revision
    ''' in ExpectedRevision.
    ''' </summary>
    <McpServerTool(Name:="import_knowledge_example_report", ReadOnly:=False, Destructive:=False, OpenWorld:=False), Description("Import one reviewed saved .vdm into MCP Knowledge, including native SQL, parameter definitions, filters, expressions and supported layouts. Requires Manage and both revisions from the preview. Returns result.embedding_document_id on new and already-imported reports. Unless the user opts out, continue the import workflow from get_external_knowledge_status in this request when an authorized compatible model is available. This save itself makes no model/API calls and executes no SQL. Report import and embedding outcomes separately.")>
    Public Function ImportKnowledgeExampleReport(connection_id As String,
                                                 view_name As String,
                                                 expected_view_revision As String,
                                                 expected_revision As String,
                                                 cancellationToken As Threading.CancellationToken,
                                                 Optional source As String = "views",
                                                 Optional example_request As String = Nothing) As Task(Of CallToolResult)
        ' example_request is stored in UserRequest, the same field the retrieval tools use for
        ' search text, and it is Nothing when omitted. No approval call precedes this tool.
        Return ApplicationResultAsync("import_knowledge_example_report",
            Function(token) applicationTools.KnowledgeAsync("import_example", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .ViewName = view_name, .Source = source, .ExpectedViewRevision = expected_view_revision, .ExpectedRevision = expected_revision, .UserRequest = example_request}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Promotion under action "promote_query". Only the entry ID and revision accompany the
    ''' connection.
    ''' </summary>
    <McpServerTool(Name:="promote_knowledge_query", ReadOnly:=False, Destructive:=False, OpenWorld:=False), Description("Promote an enabled successful query from either source to an MCP example report. Select its exact successful_queries entry_id and current combined Knowledge expected_revision. Preserves saved SQL, definitions and variable filters. A query already promoted in MCP returns its existing example. Requires Manage. No SQL or API calls.")>
    Public Function PromoteKnowledgeQuery(connection_id As String,
                                          entry_id As String,
                                          expected_revision As String,
                                          cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' No Category is set, so entry_id alone identifies the query in this request.
        Return ApplicationResultAsync("promote_knowledge_query",
            Function(token) applicationTools.KnowledgeAsync("promote_query", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .EntryId = entry_id, .ExpectedRevision = expected_revision}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Paged listing under action "list_learning_candidates". With no paging arguments, offset=0
    ''' and limit=25 ask for items 0 through 24. A follow-up page would pass offset=25 with the same
    ''' limit. Neither value is clamped or checked here.
    ''' </summary>
    <McpServerTool(Name:="list_knowledge_learning_candidates", ReadOnly:=True, Destructive:=False, OpenWorld:=False), Description("List learning candidates for an approved connection in MCP and Bridgit. Follow next_offset and pass expected_revision on later pages. For a specific entry pass its exact entry_id to include bounded SQL evidence. Pending candidates are review material and do not become runtime recommendations until promoted. No SQL, model calls or writes.")>
    Public Function ListKnowledgeLearningCandidates(connection_id As String,
                                                    cancellationToken As Threading.CancellationToken,
                                                    Optional entry_id As String = Nothing,
                                                    Optional expected_revision As String = Nothing,
                                                    Optional offset As Integer = 0,
                                                    Optional limit As Integer = 25) As Task(Of CallToolResult)
        ' entry_id and expected_revision default to Nothing and are forwarded as Nothing when
        ' absent, so a first-page call carries no revision.
        Return ApplicationResultAsync("list_knowledge_learning_candidates",
            Function(token) applicationTools.KnowledgeAsync("list_learning_candidates", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .EntryId = entry_id, .ExpectedRevision = expected_revision, .Offset = offset, .Limit = limit}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Candidate review under action "review_learning_candidate". The caller's action string goes
    ''' into ReviewAction unvalidated, so the handler decides which values it accepts.
    ''' </summary>
    <McpServerTool(Name:="review_knowledge_learning_candidate", ReadOnly:=False, Destructive:=True, OpenWorld:=False), Description("On explicit user review, promote validated successful-query or repair evidence, dismiss a candidate, or delete an MCP-owned candidate. Actions are promote, dismiss and delete. A Bridgit candidate's review decision is stored in MCP. Requires Manage, the exact reviewed ID and current expected_revision. No SQL, API calls or changes to Bridgit.")>
    Public Function ReviewKnowledgeLearningCandidate(connection_id As String,
                                                     entry_id As String,
                                                     action As String,
                                                     expected_revision As String,
                                                     cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' No RequireApproval call precedes this write-capable tool. Only the fields listed on the
        ' request reach the handler.
        Return ApplicationResultAsync("review_knowledge_learning_candidate",
            Function(token) applicationTools.KnowledgeAsync("review_learning_candidate", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .EntryId = entry_id, .ReviewAction = action, .ExpectedRevision = expected_revision}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Health audit under action "knowledge_health". It is paged the same way as the learning
    ''' candidates, with defaults offset=0 and limit=25. expected_revision is optional and defaults
    ''' to Nothing.
    ''' </summary>
    <McpServerTool(Name:="get_knowledge_health", ReadOnly:=True, Destructive:=False, OpenWorld:=False), Description("Audit MCP and Bridgit Knowledge against the captured MCP schema. Returns source-labeled, paged issues, current Knowledge revision and schema fingerprint. Only actionable MCP entries are eligible for changes. Use get_external_knowledge_status for embedding coverage. Does not execute SQL, rebuild indexes, call APIs or save changes.")>
    Public Function GetKnowledgeHealth(connection_id As String,
                                       cancellationToken As Threading.CancellationToken,
                                       Optional expected_revision As String = Nothing,
                                       Optional offset As Integer = 0,
                                       Optional limit As Integer = 25) As Task(Of CallToolResult)
        ' This request sets only ExpectedRevision, Offset and Limit beyond the connection. No
        ' category or entry filter is available.
        Return ApplicationResultAsync("get_knowledge_health",
            Function(token) applicationTools.KnowledgeAsync("knowledge_health", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .ExpectedRevision = expected_revision, .Offset = offset, .Limit = limit}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Applies one health change under action "change_knowledge_health". The action again travels
    ''' in ReviewAction. This is the only tool here that sets ExpectedSchemaFingerprint.
    ''' </summary>
    <McpServerTool(Name:="apply_knowledge_health_action", ReadOnly:=False, Destructive:=True, OpenWorld:=True), Description("Apply one explicitly reviewed MCP Health issue (revalidate, quarantine or restore) using its exact category, entry ID, Knowledge revision and schema fingerprint. Manage required. Revalidation also requires query execution permission and uses SQL Server result metadata for a single unparameterized SELECT or CTE. The underlying report SQL is never executed. Inconclusive checks leave evidence unchanged. No Bridgit writes or API calls.")>
    Public Function ApplyKnowledgeHealthAction(connection_id As String,
                                               category As String,
                                               entry_id As String,
                                               action As String,
                                               expected_revision As String,
                                               expected_schema_fingerprint As String,
                                               cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' Two concurrency values travel together: the knowledge revision and the schema
        ' fingerprint. Both are forwarded exactly as the client supplied them.
        Return ApplicationResultAsync("apply_knowledge_health_action",
            Function(token) applicationTools.KnowledgeAsync("change_knowledge_health", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .Category = category, .EntryId = entry_id, .ReviewAction = action, .ExpectedRevision = expected_revision, .ExpectedSchemaFingerprint = expected_schema_fingerprint}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Copy to Bridgit under action "publish". The MCP revision maps to ExpectedRevision, and the
    ''' Bridgit revision maps to ExpectedBridgitRevision. replace_existing defaults to False, so
    ''' overwriting requires the client to pass True explicitly.
    ''' </summary>
    <McpServerTool(Name:="publish_knowledge_entry_to_bridgit", ReadOnly:=False, Destructive:=True, OpenWorld:=False), Description("Only when the user explicitly asks to publish to Bridgit, copy one reviewed MCP-owned Knowledge entry to the same connection's native Knowledge Center. Requires Manage and the current per-store MCP and Bridgit revisions from get_connection_knowledge. For edits to an existing entry with the same ID, review both entries and pass replace_existing=true only with explicit overwrite intent. Validation history and native designs are protected. This does not publish vectors, learn weights, refresh an index, run SQL or call an API.")>
    Public Function PublishKnowledgeEntryToBridgit(connection_id As String,
                                                   category As String,
                                                   entry_id As String,
                                                   expected_mcp_revision As String,
                                                   expected_bridgit_revision As String,
                                                   cancellationToken As Threading.CancellationToken,
                                                   Optional replace_existing As Boolean = False) As Task(Of CallToolResult)
        ' Approval is checked before the publish request is built.
        service.RequireApproval(connection_id)
        ' ReplaceExisting is forwarded as a plain Boolean. This method itself compares no entries
        ' and checks no revisions.
        Return ApplicationResultAsync("publish_knowledge_entry_to_bridgit",
            Function(token) applicationTools.KnowledgeAsync("publish", New VdmMcpKnowledgeRequest With {.ConnectionId = connection_id, .Category = category, .EntryId = entry_id, .ExpectedRevision = expected_mcp_revision, .ExpectedBridgitRevision = expected_bridgit_revision, .ReplaceExisting = replace_existing}, token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Runs one query along one of two paths, chosen by the feedback-related arguments. parameters
    ''' and parameter_values default to Nothing, query_index defaults to 1, max_rows to 100 and
    ''' timeout_seconds to 30. All of these are forwarded without clamping.
    ''' </summary>
    <McpServerTool(Name:="execute_query", ReadOnly:=False, Destructive:=True, OpenWorld:=True), Description("Execute ONE query using either raw sql plus optional typed parameters, OR view_id plus 1-based query_index (default 1). Supply parameter_values as a JSON object keyed by parameter name without ?. Dates use yyyy-MM-dd, datetimes yyyy-MM-ddTHH:mm:ss. Unquoted ?Name? placeholders bind as typed database parameters. Definitions with is_list=true accept JSON arrays of 1-100 typed elements; list_parentheses=true binds IN ?Name?, false binds IN (?Name?). Missing/empty lists require user input and never remove filters. If input is missing, returns needs_parameters=true, missing_parameters and undefined_parameters with sql_executed=false; ASK THE USER, do not invent values, then resubmit. View mode uses saved draft definitions and the selected query's approved connection. Schema-only denies execution. Enabled profiles permit one validated read-only SELECT/CTE, including Cache/IRIS, ACE and RevQ, or one named stored procedure on any provider using this connection's existing database permissions: SQL Server permits local DECLARE/SET followed by EXEC; other providers accept CALL name(args), EXEC name args or {CALL name(args)} with literal or typed-parameter arguments. MCP does not inspect or restrict procedure internals. Submit read-only SQL only; MCP rejects recognized write statements and batches, but the connection's database permissions are the real limit. max_rows bounds RETURNED rows (1-1000, default 100), never affected rows; timeout_seconds 1-60, default 30. Returns result_sets, records_affected and truncation flags. If knowledge_feedback.feedback_id is returned, show the results and ask whether to save the query as useful Knowledge for this connection. Pass the user's explicit vote to submit_query_feedback. Never displays a view. Completion can be uncertain after an error/timeout; never automatically retry execution.")>
    Public Function ExecuteQuery(connection_id As String,
                                 cancellationToken As Threading.CancellationToken,
                                 Optional sql As String = Nothing,
                                 Optional max_rows As Integer = 100,
                                 Optional timeout_seconds As Integer = 30,
                                 Optional parameters As List(Of VdmMcpViewParameter) = Nothing,
                                 Optional parameter_values As Dictionary(Of String, JsonElement) = Nothing,
                                 Optional view_id As String = Nothing,
                                 Optional query_index As Integer = 1,
                                 <Description("Receipt from the Knowledge retrieval actually used to build this query.")> Optional retrieval_id As String = Nothing,
                                 <Description("Entries actually used from that retrieval, in category:entry_id form.")> Optional used_knowledge_ids As List(Of String) = Nothing,
                                 <Description("Failure receipt from the original execution when running its corrected SQL.")> Optional repair_of As String = Nothing) As Task(Of CallToolResult)
        ' Approval runs first for both paths, before either delegate is built.
        service.RequireApproval(connection_id)
        ' A single variable is assigned by each branch, so the method has one Return regardless of
        ' which path was chosen.
        Dim result As Task(Of CallToolResult)
        ' Any one of the three feedback fields being non-Nothing selects the feedback path. The
        ' test is against Nothing, not emptiness, so a call with only used_knowledge_ids set to an
        ' empty list still takes the feedback path.
        If retrieval_id IsNot Nothing OrElse used_knowledge_ids IsNot Nothing OrElse repair_of IsNot Nothing Then
            ' QueryFeedbackHost() is evaluated inside the lambda. A host lacking
            ' IVdmMcpQueryFeedbackTools therefore fails when ApplicationResultAsync invokes the
            ' delegate, not at this line. The leading arguments match ExecuteQueryAsync's order,
            ' with the token fifth, and the three feedback fields are appended at the end.
            result = ApplicationResultAsync("execute_query",
                Function(token) QueryFeedbackHost().ExecuteQueryWithFeedbackAsync(connection_id, sql, max_rows, timeout_seconds, token, parameters, parameter_values, view_id, query_index, retrieval_id, used_knowledge_ids, repair_of),
                cancellationToken)
        Else
            ' The plain path passes the same nine arguments minus the feedback fields. It never
            ' touches the feedback interface, so it works on any applicationTools.
            result = ApplicationResultAsync("execute_query",
                Function(token) applicationTools.ExecuteQueryAsync(connection_id, sql, max_rows, timeout_seconds, token, parameters, parameter_values, view_id, query_index),
                cancellationToken)
        End If
        ' Both branches report the tool name "execute_query", so the name ApplicationResultAsync
        ' sees does not reveal which path ran.
        Return result
    End Function
    ''' <summary>
    ''' Vote recording always goes through the feedback host. decision and feedback_id are forwarded
    ''' as strings without validation, and user_request defaults to Nothing.
    ''' </summary>
    <McpServerTool(Name:="submit_query_feedback", ReadOnly:=False, Destructive:=False, OpenWorld:=False), Description("Record the user's explicit vote on the exact execute_query result identified by knowledge_feedback.feedback_id. Approve saves the validated SQL template and any confirmed repair to that connection's MCP Knowledge. Reject discards the candidate and can lower the ranking of evidence used for it. Skip requires no call. An optional short, non-sensitive user_request helps others find the approved query. Voting never reruns SQL.")>
    Public Function SubmitQueryFeedback(connection_id As String,
                                        feedback_id As String,
                                        decision As String,
                                        cancellationToken As Threading.CancellationToken,
                                        Optional user_request As String = Nothing) As Task(Of CallToolResult)
        ' Approval is checked before the feedback host is looked up.
        service.RequireApproval(connection_id)
        ' The argument order differs from the feedback execute call: user_request comes before the
        ' token, and the token is last.
        Return ApplicationResultAsync("submit_query_feedback",
            Function(token) QueryFeedbackHost().SubmitQueryFeedbackAsync(connection_id,
                                                                        feedback_id,
                                                                        decision,
                                                                        user_request,
                                                                        token),
            cancellationToken)
    End Function
    ''' <summary>
    ''' Resolves the feedback capability from the same applicationTools instance on every call.
    ''' Nothing is cached, so the cast is repeated each time it runs.
    ''' </summary>
    Private Function QueryFeedbackHost() As IVdmMcpQueryFeedbackTools
        ' TryCast yields Nothing instead of throwing when applicationTools does not implement the
        ' interface or is itself Nothing. That lets the next check raise a specific error.
        Dim feedbackTools As IVdmMcpQueryFeedbackTools = TryCast(applicationTools, IVdmMcpQueryFeedbackTools)
        If feedbackTools Is Nothing Then
            ' An McpException with a fixed message, raised from inside the delegate for both
            ' execute_query's feedback path and submit_query_feedback.
            Throw New McpException("Query feedback is unavailable in this VDM host.")
        End If
        ' The returned reference is applicationTools itself, viewed through the feedback
        ' interface.
        Return feedbackTools
    End Function
    ''' <summary>
    ''' Replaces a view draft's parameter definitions, with an optional SQL replacement for one
    ''' query. The parameters list is required and forwarded as received. sql defaults to Nothing,
    ''' and query_index defaults to 1.
    ''' </summary>
    <McpServerTool(Name:="set_view_parameters", ReadOnly:=False, Destructive:=False, OpenWorld:=False), Description("Replace ALL typed parameter definitions for an MCP view draft and optionally replace one query's complete SQL atomically using sql/query_index (1-based, default 1). Returns a NEW unsaved view_id; use that id for save_view/execute_query. Parameters have name (without ?), data_type (date/datetime/string/integer/decimal/boolean), optional description, required (default true), default_value (optional typed text for scalars). Scalar date/datetime defaults also accept one exact native single-date reserved word. Optional default_value_mode=fixed/reserved makes the choice explicit; omitted mode is inferred for supported date tokens. Reserved defaults stay saved as tokens for native VDM use; direct MCP SQL needs a concrete typed override. Ranges, contextual words, expressions and SQL defaults are unsupported. For typed lists set is_list=true and supply parameter_values as a nonempty JSON array of 1-100 elements. list_parentheses=true (default) uses IN ?Name? and native IN; false uses IN (?Name?) and native IN No Parenthesis. Optional static list_options preserve native Value/Description choices. List defaults, null elements and automatic dynamic lookups are unsupported; empty/missing lists require input. Boolean values accept JSON true/false or 1/0; defaults use text true/false/1/0. Boolean definitions persist in MCP view metadata and use native Integer 1/0 for VDM/library/scheduler compatibility. To add a date filter, inspect live schema, choose field/operator from user intent, write unquoted ?Name? into the complete SQL, and define that parameter here. Do not guess date ranges or rewrite fields mechanically. Every referenced placeholder must have a definition. Definitions are shared across queries and saved as native VDM parameters. No SQL execution or desktop changes.")>
    Public Function SetViewParameters(connection_id As String,
                                      view_id As String,
                                      parameters As List(Of VdmMcpViewParameter),
                                      cancellationToken As Threading.CancellationToken,
                                      Optional sql As String = Nothing,
                                      Optional query_index As Integer = 1) As Task(Of CallToolResult)
        ' Approval is checked before the draft change is built.
        service.RequireApproval(connection_id)
        ' SetViewParametersAsync takes the token last, unlike ExecuteQueryAsync, which takes it
        ' fifth. Argument lists for the two are not interchangeable.
        Return ApplicationResultAsync("set_view_parameters",
            Function(token) applicationTools.SetViewParametersAsync(connection_id,
                                                                   view_id,
                                                                   parameters,
                                                                   sql,
                                                                   query_index,
                                                                   token),
            cancellationToken)
    End Function
End Class
