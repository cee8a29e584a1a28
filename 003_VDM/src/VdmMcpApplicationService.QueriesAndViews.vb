' Runs SQL for MCP tools, keeps per-session in-memory view drafts, records Knowledge feedback
' votes and guards QuaneVo transfer paths and profiles. Each draft tool builds a new QueryDraft
' through CreateDraft, which registers it under a fresh id; edits copy the query list into a new
' draft rather than changing the old one, and carry the first draft's id as lineage. GetDraft and
' CreateDraft hold syncRoot and compare the captured session with the current configuration by
' reference, so drafts from a replaced session are refused. ExecuteQueryCoreAsync resolves
' parameters and returns a parameter request without running anything when values are missing;
' otherwise it hands a QueryRun to a background task bounded by the timeout. Approvals captured by
' schemas.AuthorizeExecution are checked again before connecting and during execution.
Option Compare Text
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Threading
Imports System.Text.Json
Imports System.Linq

Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService

    Implements IVdmMcpApplicationTools,
               IVdmMcpEmailProfileTools,
               IVdmMcpSavedCalendarTools,
               IVdmMcpArtifactHistoryTools,
               IVdmMcpQueryFeedbackTools,
               IVdmMcpQuaneVoTools

    ''' <summary>
    ''' Accepts either a draft reference (viewId plus 1-based queryIndex) or raw sql with
    ''' parameters, never both. MDS queries pull the view's other queries in as staged sources. The
    ''' result is an anonymous object, either a parameter request or whatever QueryRun.RunAsync
    ''' produces.
    ''' </summary>
    Private Function ExecuteQueryCoreAsync(ByVal connectionId As String, ByVal sql As String, ByVal maxRows As Integer, _
                                    ByVal timeoutSeconds As Integer, ByVal cancellationToken As CancellationToken, _
                                    Optional ByVal parameters As List(Of VdmMcpViewParameter) = Nothing, _
                                    Optional ByVal parameterValues As Dictionary(Of String, JsonElement) = Nothing, _
                                    Optional ByVal viewId As String = Nothing, _
                                    Optional ByVal queryIndex As Integer = 1, _
                                    Optional ByVal reportData As DataSet = Nothing, _
                                    Optional ByVal offerFeedback As Boolean = False, _
                                    Optional ByVal retrievalId As String = Nothing, _
                                    Optional ByVal usedKnowledgeIds As List(Of String) = Nothing, _
                                    Optional ByVal repairOf As String = Nothing, _
                                    Optional ByVal mdsView As List(Of VdmMcpViewQuery) = Nothing) As Task(Of Object)

        ' The session is captured once so later approval checks and RequireSession compare against
        ' this exact instance.
        Dim session = Context(connectionId)
        Dim lineage As String = Nothing

        ' In view mode the SQL, the parameter definitions and even the connection id come from the
        ' draft, so the approval at the next step is for the chosen query's own profile. For
        ' example, queryIndex 2 reads Queries(1).
        If viewId IsNot Nothing Then
            If Not String.IsNullOrEmpty(sql) OrElse parameters IsNot Nothing Then Throw New McpException("Use view_id or raw sql/parameters, not both.")
            Dim draft = GetDraft(session, connectionId, viewId, True)
            If queryIndex < 1 OrElse queryIndex > draft.Queries.Count Then Throw New McpException("query_index must identify an existing query, starting at 1.")
            ' Choosing an MDS query makes the whole query list the MDS view, so its sibling
            ' queries become staged sources below.
            If draft.Queries(queryIndex - 1).IsMdsQuery Then mdsView = draft.Queries
            sql = draft.Queries(queryIndex - 1).Sql
            connectionId = draft.Queries(queryIndex - 1).ConnectionId
            parameters = draft.Parameters
            ' Lineage points to the root draft, so repeated edits still trace back to the first
            ' id.
            lineage = If(draft.Lineage, draft.Id)
        ElseIf queryIndex <> 1 Then
            ' A queryIndex other than the default 1 means nothing without a view.
            Throw New McpException("query_index requires view_id.")
        End If
        Dim approval = schemas.AuthorizeExecution(connectionId)
        VdmMcpQueryViewStore.ValidateSql(sql)
        ' Both bounds are inclusive: 1 and 1000 pass, while 0 and 1001 throw.
        If maxRows < 1 OrElse maxRows > 1000 Then Throw New McpException("max_rows must be between 1 and 1000.")
        If timeoutSeconds < 1 OrElse timeoutSeconds > DiscoveryTestLifetimeMinutes Then Throw New McpException("timeout_seconds must be between 1 and 60.")
        ' Missing and Undefined are copied into mutable lists so gaps found in MDS source queries
        ' can be appended to them.
        Dim input = VdmMcpParameterService.Resolve(sql, parameters, parameterValues)
        Dim missing = input.Missing.ToList()
        Dim undefined = input.Undefined.ToList()
        Dim allSources As List(Of VdmMcpMdsRun.Source) = Nothing
        If mdsView IsNot Nothing Then
            If session.MdsSqlFactory Is Nothing Then Throw New McpException("No MDS SQL Database is configured. Select one in VDM Settings > MDS > SQL Database, then restart MCP sharing.")
            allSources = New List(Of VdmMcpMdsRun.Source)()
            ' Source numbers follow the position in the full query list, so skipped MDS entries
            ' leave gaps. For example, [plain, MDS, plain] yields sources 1 and 3.
            For sourceIndex = 0 To mdsView.Count - 1
                Dim sourceQuery = mdsView(sourceIndex)
                If sourceQuery.IsMdsQuery Then Continue For
                ' Each source is resolved against the same definitions and values as the main
                ' query, but keeps its own bound Values.
                Dim sourceInput = VdmMcpParameterService.Resolve(sourceQuery.Sql, parameters, parameterValues)
                ' A name already bound for the main query is not reported again. The same name
                ' missing from two sources is reported twice.
                missing.AddRange(sourceInput.Missing.Where(Function(item) Not input.Values.ContainsKey(item.Name)))
                ' Undefined entries that begin with "?" are not reported for source queries.
                undefined.AddRange(sourceInput.Undefined.Where(Function(item) Not item.StartsWith("?", StringComparison.Ordinal)))
                Dim mdsFactory As Func(Of DbConnection) = Nothing
                ' Every source must have its own connection factory; a source without one stops
                ' the whole run before anything executes.
                If Not session.ConnectionFactories.TryGetValue(sourceQuery.ConnectionId, mdsFactory) Then Throw New McpException("An approved MDS source profile has no independent connection factory: " & sourceQuery.ConnectionId)
                allSources.Add(New VdmMcpMdsRun.Source With {
                    .Number = sourceIndex + 1,
                    .Name = VdmMcpMdsRun.SourceName(sourceQuery, sourceIndex + 1),
                    .ConnectionId = sourceQuery.ConnectionId,
                    .Sql = sourceQuery.Sql,
                    .Factory = mdsFactory,
                    .Approval = schemas.AuthorizeExecution(sourceQuery.ConnectionId),
                    .Values = sourceInput.Values
                })
            Next
        End If
        ' Nothing runs here; the caller gets an already-completed task that lists what to supply.
        ' No connection is opened.
        If missing.Count > 0 OrElse undefined.Count > 0 Then
            Return Task.FromResult(Of Object)(New With {.connection_id = connectionId, .view_id = viewId, .query_index = queryIndex, .sql_executed = False, .execution_status = "parameter_input_required", .needs_parameters = True, .missing_parameters = missing, .undefined_parameters = undefined, .note = "No SQL was executed. Ask the user for missing values; configure undefined parameter types first. Resubmit parameter_values with the same query/view when values are available. Do not invent dates or values."})
        End If
        ' An MDS run connects to the configured MDS database, not to the selected query's profile.
        Dim databaseFactory As Func(Of DbConnection) = Nothing
        If allSources IsNot Nothing Then
            databaseFactory = session.MdsSqlFactory
        ElseIf Not session.ConnectionFactories.TryGetValue(connectionId, databaseFactory) Then
            Throw New McpException("The approved profile has no independent connection factory.")
        End If
        Dim activeQueryFeedback As VdmMcpQueryFeedback
        Dim activeKnowledge As VdmMcpKnowledgeService
        ' Both services are read together under the lock, so one run uses a matching pair even if
        ' the fields are swapped later.
        SyncLock syncRoot
            activeQueryFeedback = queryFeedback
            activeKnowledge = knowledge
        End SyncLock
        ' Supplying any one of the three repair fields marks this as a repair retrieval.
        Dim repairRetrieval = retrievalId IsNot Nothing OrElse usedKnowledgeIds IsNot Nothing OrElse repairOf IsNot Nothing
        ' Feedback is recorded only for non-MDS runs that offered it, under Knowledge Manage
        ' access, and whose SQL passes Shareable.
        Dim recordFeedback = offerFeedback AndAlso allSources Is Nothing AndAlso session.KnowledgeAccess = VdmMcpKnowledgeAccess.Manage AndAlso VdmMcpQueryFeedback.Shareable(sql)
        ' Repair fields on an ineligible query throw rather than being silently ignored.
        If repairRetrieval AndAlso Not recordFeedback Then Throw New McpException("This query is ineligible for Knowledge feedback. Use an executable shared profile, Knowledge Manage and a SELECT template with bound parameters.")
        ' Confirms, before connecting and inside the executor, that the approval captured above
        ' still holds and the session was not replaced.
        Dim verifyApproval As Action = Sub()
                                           schemas.VerifyExecutionApproval(connectionId, approval)
                                           RequireSession(session)
                                       End Sub
        ' An MDS run stages every source's result into the MDS database before the MDS query runs.
        Dim prepareConnection As Func(Of DbConnection, CancellationToken, Task) = Nothing
        ' For a single-profile run, prepareConnection stays Nothing.
        If allSources IsNot Nothing Then prepareConnection = Function(cn, token) VdmMcpMdsRun.StageSourcesAsync(cn, allSources, verifyApproval, token)
        ' The linked source fires on the caller's cancellation or after timeoutSeconds, whichever
        ' comes first; for example, 30 gives a 30-second limit.
        Dim boundedScope = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
        boundedScope.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))
        Dim boundedToken = boundedScope.Token
        ' Everything the background work needs is copied into the QueryRun here, so it does not
        ' reread these locals or arguments later.
        Dim run As New QueryRun With {.connectionId = connectionId, .approval = approval, .session = session, .verifyApproval = verifyApproval, .boundedToken = boundedToken,
            .databaseFactory = databaseFactory, .recordFeedback = recordFeedback, .activeKnowledge = activeKnowledge, .sql = sql, .lineage = lineage, .queryIndex = queryIndex,
            .parameters = parameters, .activeQueryFeedback = activeQueryFeedback, .retrievalId = retrievalId, .usedKnowledgeIds = usedKnowledgeIds, .repairOf = repairOf,
            .repairRetrieval = repairRetrieval, .maxRows = maxRows, .timeoutSeconds = timeoutSeconds, .input = input, .reportData = reportData,
            .prepareConnection = prepareConnection, .boundedScope = boundedScope, .service = Me}
        ' The work is started with CancellationToken.None so it always begins (and always disposes
        ' the scope), and WaitAsync(boundedToken) lets the caller stop waiting on cancel or timeout.
        Return Task.Run(Function() run.RunAsync(), CancellationToken.None).WaitAsync(boundedToken)
    End Function

    ''' <summary>
    ''' Option Compare Text makes the &lt;&gt; checks case-insensitive, so "Approve" is accepted as
    ''' well as "approve".
    ''' </summary>
    Public Function SubmitQueryFeedbackAsync(ByVal connectionId As String, ByVal feedbackId As String, ByVal decision As String, ByVal userRequest As String, ByVal cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpQueryFeedbackTools.SubmitQueryFeedbackAsync
        If decision <> "approve" AndAlso decision <> "reject" Then
            Throw New McpException("Use approve or reject for the user's decision.")
        End If
        ' A null request counts as empty; 2000 characters passes and 2001 throws.
        If If(userRequest, "").Length > 2000 Then Throw New McpException("Use a non-sensitive report description of up to 2,000 characters.")
        Dim session = Context(connectionId)
        If session.KnowledgeAccess <> VdmMcpKnowledgeAccess.Manage Then Throw New McpException("Knowledge Manage access is required.")
        ' The approval is taken before the ballot lookup so its Version can key that lookup.
        Dim approval = schemas.AuthorizeExecution(connectionId)
        Dim activeQueryFeedback As VdmMcpQueryFeedback
        Dim activeKnowledge As VdmMcpKnowledgeService
        SyncLock syncRoot
            activeQueryFeedback = queryFeedback
            activeKnowledge = knowledge
        End SyncLock
        ' The lookup receives the feedback id, the connection and the current approval version
        ' together.
        Dim ballot = activeQueryFeedback.GetBallot(feedbackId, connectionId, approval.Version)
        Dim missedProposal = ballot.Plan
        ' The vote is saved once per ballot; verify re-checks the approval and the session before
        ' and during the save.
        Dim vote As New QueryFeedbackVote With {.cancellationToken = cancellationToken, .connectionId = connectionId, .approval = approval, .session = session,
            .activeQueryFeedback = activeQueryFeedback, .ballot = ballot, .missedProposal = missedProposal, .decision = decision, .activeKnowledge = activeKnowledge,
            .userRequest = userRequest, .service = Me}
        ' verify is assigned after construction because it is a delegate to the vote's own method.
        vote.verify = AddressOf vote.VerifyApprovalAndSession
        ' If the token is already cancelled, SaveVote never starts.
        Return Task.Run(Function() vote.SaveVote(), cancellationToken)
    End Function

    ''' <summary>
    ''' Creates an unsaved single-query draft. Profile approval is checked inside CreateDraft under
    ''' the lock.
    ''' </summary>
    Public Function OpenQueryViewAsync(ByVal connectionId As String, ByVal sql As String, ByVal cancellationToken As CancellationToken, Optional ByVal mqName As String = Nothing) As Task(Of Object) Implements IVdmMcpApplicationTools.OpenQueryViewAsync
        Dim session = Context(connectionId)
        ' The session is resolved on the calling thread; validation and draft creation run on the
        ' pool thread.
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            VdmMcpQueryViewStore.ValidateSql(sql)
                            Dim queries As New List(Of VdmMcpViewQuery) From {New VdmMcpViewQuery With {.ConnectionId = connectionId, .Sql = sql, .MqName = mqName}}
                            Return CreateDraft(session, connectionId, queries, Nothing)
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Validates the query and requires approval for its profile before Save, so nothing is written
    ''' for an unapproved profile. The file is saved without parameter definitions.
    ''' </summary>
    Public Function SaveQueryViewAsync(ByVal connectionId As String, ByVal sql As String, ByVal viewName As String, ByVal cancellationToken As CancellationToken, Optional ByVal mqName As String = Nothing) As Task(Of Object) Implements IVdmMcpApplicationTools.SaveQueryViewAsync
        Dim session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            VdmMcpQueryViewStore.ValidateSql(sql)
                            Dim queries As New List(Of VdmMcpViewQuery) From {New VdmMcpViewQuery With {.ConnectionId = connectionId, .Sql = sql, .MqName = mqName}}
                            RequireQueries(connectionId, queries)
                            Dim savedPath = VdmMcpQueryViewStore.Save(session, connectionId, viewName, queries, Nothing)
                            ' The returned draft records the saved path, so later saves and
                            ' renames can keep it.
                            Return CreateDraft(session, connectionId, queries, savedPath)
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Resolves the session first, then delegates the file loading to OpenView on a pool thread.
    ''' </summary>
    Public Function OpenViewAsync(ByVal connectionId As String, ByVal viewName As String, ByVal cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.OpenViewAsync
        Dim session = Context(connectionId)
        Return Task.Run(Function() As Object
                            Return OpenView(session, connectionId, viewName, cancellationToken)
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Passes False so native-document drafts are accepted here, unlike in the query-only tools.
    ''' </summary>
    Public Function ShowViewInVdmAsync(ByVal connectionId As String, ByVal viewId As String, ByVal cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.ShowViewInVdmAsync
        Dim session = Context(connectionId)
        Dim draft = GetDraft(session, connectionId, viewId, False)
        If UserInterface Is Nothing Then
            Throw New McpException("No VDM desktop display bridge is attached. The MCP view remains available independently.")
        End If
        If draft.NativeDocument IsNot Nothing Then
            ' The verify callback re-runs GetDraft, which checks again that the session is
            ' unchanged and that every profile of the native document is still approved.
            Dim verify As Action = Sub() GetDraft(session, connectionId, viewId, False)
            Return UserInterface.ShowSavedViewAsync(connectionId, draft.NativeDocument, verify, cancellationToken)
        Else
            ' Query drafts with undefined placeholders cannot be displayed; native documents skip
            ' this check.
            RequireDefinedParameters(draft.Queries, draft.Parameters)
            Return UserInterface.ShowViewAsync(draft.ConnectionId, VdmMcpViewQuery.Render(connectionId, draft.Queries), draft.SavedPath, cancellationToken, draft.Parameters)
        End If
    End Function

    ''' <summary>
    ''' Appends a query to a copy of the draft's list; the query's profile defaults to the view's
    ''' connection when none is given.
    ''' </summary>
    Public Function AddQueryToViewAsync(ByVal connectionId As String, ByVal viewId As String, ByVal sql As String, ByVal queryConnectionId As String, ByVal mqName As String, ByVal cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.AddQueryToViewAsync
        Dim session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim draft = GetDraft(session, connectionId, viewId)
                            VdmMcpQueryViewStore.ValidateSql(sql)
                            Dim queries As New List(Of VdmMcpViewQuery)(draft.Queries)
                            queries.Add(New VdmMcpViewQuery With {.ConnectionId = If(queryConnectionId, connectionId), .Sql = sql, .MqName = mqName})
                            ' The new draft has no saved path, because its contents no longer
                            ' match any saved file. Its parameters and lineage carry over, and the
                            ' old draft stays registered.
                            Return CreateDraft(session, connectionId, queries, Nothing, draft.Parameters, If(draft.Lineage, draft.Id))
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Renames one query by replacing it with a new object that has the same connection and SQL.
    ''' Unlike AddQueryToViewAsync, this keeps the saved path.
    ''' </summary>
    Public Function SetQueryNameAsync(ByVal connectionId As String, ByVal viewId As String, ByVal queryIndex As Integer, ByVal mqName As String, ByVal cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.SetQueryNameAsync
        Dim session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim draft = GetDraft(session, connectionId, viewId)
                            If queryIndex < 1 OrElse queryIndex > draft.Queries.Count Then Throw New McpException("query_index must identify an existing query, starting at 1.")
                            ' The list is copied, and the query replaced rather than edited, so
                            ' the earlier draft's queries stay unchanged.
                            Dim queries As New List(Of VdmMcpViewQuery)(draft.Queries)
                            Dim current = queries(queryIndex - 1)
                            queries(queryIndex - 1) = New VdmMcpViewQuery With {.ConnectionId = current.ConnectionId, .Sql = current.Sql, .MqName = mqName}
                            Return CreateDraft(session, connectionId, queries, draft.SavedPath, draft.Parameters, If(draft.Lineage, draft.Id))
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Replaces the whole parameter list. If sql is given, it also replaces the SQL of the query at
    ''' queryIndex; the index is checked only in that case.
    ''' </summary>
    Public Function SetViewParametersAsync(ByVal connectionId As String, ByVal viewId As String, ByVal parameters As List(Of VdmMcpViewParameter), ByVal sql As String, ByVal queryIndex As Integer, ByVal cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.SetViewParametersAsync
        Dim session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim draft = GetDraft(session, connectionId, viewId)
                            Dim queries As New List(Of VdmMcpViewQuery)(draft.Queries)
                            If Not String.IsNullOrEmpty(sql) Then
                                If queryIndex < 1 OrElse queryIndex > queries.Count Then Throw New McpException("query_index must identify an existing query, starting at 1.")
                                VdmMcpQueryViewStore.ValidateSql(sql)
                                Dim current = queries(queryIndex - 1)
                                ' The query keeps its connection and name; only the SQL changes.
                                queries(queryIndex - 1) = New VdmMcpViewQuery With {.ConnectionId = current.ConnectionId, .Sql = sql, .MqName = current.MqName}
                            End If
                            Return CreateDraft(session, connectionId, queries, draft.SavedPath, parameters, If(draft.Lineage, draft.Id))
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Matching is case-insensitive, so a reference "StartDate" is satisfied by a definition named
    ''' "startdate".
    ''' </summary>
    Private Shared Sub RequireDefinedParameters(ByVal queries As List(Of VdmMcpViewQuery), ByVal parameters As List(Of VdmMcpViewParameter))
        Dim defined As New HashSet(Of String)(parameters.Select(Function(item) item.Name), StringComparer.OrdinalIgnoreCase)
        If queries.Any(Function(query) VdmMcpParameterService.References(query.Sql).Any(Function(reference) Not defined.Contains(reference))) Then _
            Throw New McpException("The view contains undefined ?Name? placeholders. Supply every parameter definition before saving or displaying it.")
    End Sub

    ''' <summary>
    ''' Refuses to save while any placeholder lacks a definition, then saves the draft's queries and
    ''' parameters together.
    ''' </summary>
    Public Function SaveViewAsync(ByVal connectionId As String, ByVal viewId As String, ByVal viewName As String, ByVal cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.SaveViewAsync
        Dim session = Context(connectionId)
        Return Task.Run(Function() As Object
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim draft = GetDraft(session, connectionId, viewId)
                            RequireDefinedParameters(draft.Queries, draft.Parameters)
                            Dim savedPath = VdmMcpQueryViewStore.Save(session, connectionId, viewName, draft.Queries, draft.Parameters)
                            ' A fresh draft id is issued that carries the saved path; the old id
                            ' remains registered.
                            Return CreateDraft(session, connectionId, draft.Queries, savedPath, draft.Parameters, If(draft.Lineage, draft.Id))
                        End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' All checks run under syncRoot. A replaced session, a null id and an unknown id all produce
    ''' the same message.
    ''' </summary>
    Private Function GetDraft(ByVal session As VdmMcpRuntimeConfiguration, ByVal connectionId As String, ByVal viewId As String, Optional ByVal requireQueryTools As Boolean = True) As QueryDraft
        SyncLock syncRoot
            Dim draft As QueryDraft = Nothing
            If Not ReferenceEquals(configuration, session) OrElse viewId Is Nothing OrElse Not drafts.TryGetValue(viewId, draft) Then _
                Throw New McpException("View draft is unavailable in this MCP session. Use open_view or open_query_view first.")
            ' The connection comparison ignores case. A draft can only be reached through the
            ' connection id it was created with, even when its queries use other profiles.
            If Not String.Equals(draft.ConnectionId, connectionId, StringComparison.OrdinalIgnoreCase) Then _
                Throw New McpException("This view draft belongs to connection_id '" & draft.ConnectionId & "'. Pass that connection_id with this view_id. For a multi-query view, use query_index to choose a query; each query still runs on its own profile.")
            ' For native documents, every profile the document uses must still be approved. Query
            ' tools (requireQueryTools True, the default) are then refused so the saved sections
            ' are not lost.
            If draft.NativeDocument IsNot Nothing Then
                For Each profile In draft.NativeDocument.ConnectionIds
                    schemas.RequireApproval(profile)
                Next
                If requireQueryTools Then Throw New McpException("This draft contains a complete native view. Query-only tools cannot edit or execute it without losing saved sections. Use show_view_in_vdm to open it, or create a separate query draft explicitly.")
            Else
                ' Query drafts are checked again on every access, so a profile approval removed
                ' since creation makes the draft unusable.
                RequireQueries(connectionId, draft.Queries)
            End If
            Return draft
        End SyncLock
    End Function

    ''' <summary>
    ''' The rendered SQL is discarded, so only Render's exceptions matter here. Then the owning
    ''' connection and each query's profile must be approved.
    ''' </summary>
    Private Sub RequireQueries(ByVal connectionId As String, ByVal queries As List(Of VdmMcpViewQuery))
        VdmMcpViewQuery.Render(connectionId, queries)
        schemas.RequireApproval(connectionId)
        For Each query In queries
            schemas.RequireApproval(query.ConnectionId)
        Next
    End Sub

    ''' <summary>
    ''' Validation, canonicalizing and rendering run outside the lock. Only the approval check, the
    ''' session check, the size cap and the registration run under it.
    ''' </summary>
    Private Function CreateDraft(ByVal session As VdmMcpRuntimeConfiguration, ByVal connectionId As String, ByVal queries As List(Of VdmMcpViewQuery), _
                                 ByVal savedPath As String, Optional ByVal parameters As List(Of VdmMcpViewParameter) = Nothing, _
                                 Optional ByVal lineage As String = Nothing) As Object
        Dim definitions = VdmMcpParameterService.ValidateDefinitions(parameters)
        queries = VdmMcpParameterService.Canonicalize(queries, definitions)
        Dim sql = VdmMcpViewQuery.Render(connectionId, queries)
        ' References are collected from all queries and de-duplicated case-insensitively, so
        ' "Region" in two queries counts once.
        Dim references = queries.SelectMany(Function(query) VdmMcpParameterService.References(query.Sql)).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
        Dim defined As New HashSet(Of String)(definitions.Select(Function(item) item.Name), StringComparer.OrdinalIgnoreCase)
        Dim draft As New QueryDraft With {.Id = Guid.NewGuid().ToString("N"), .Lineage = lineage, .ConnectionId = connectionId, .Queries = queries, .SavedPath = savedPath, .Parameters = definitions}
        SyncLock syncRoot
            RequireQueries(connectionId, queries)
            If Not ReferenceEquals(configuration, session) Then Throw New McpException("The MCP session changed; reopen the view in the current session.")
            ' The cap is checked before adding: with 99 drafts the next one is stored, and with
            ' 100 it throws.
            If drafts.Count >= 100 Then Throw New McpException("The MCP session already has 100 view drafts. Restart sharing to clear them.")
            drafts.Add(draft.Id, draft)
        End SyncLock
        ' undefined_parameters lists references with no definition, and required_parameters lists
        ' definitions that are actually referenced. For example, definitions A and B with
        ' references A and C give undefined [C] and required [A].
        Return New With {.view_id = draft.Id, .connection_id = connectionId, .sql = sql, .queries = queries, .query_count = queries.Count, .is_multi_query = queries.Count > 1, .parameters = definitions, .undefined_parameters = references.Where(Function(reference) Not defined.Contains(reference)).ToArray(), .required_parameters = definitions.Where(Function(definition) references.Contains(definition.Name, StringComparer.OrdinalIgnoreCase)).Select(Function(item) item.Name).ToArray(), .saved = savedPath IsNot Nothing, .file_path = savedPath, .displayed_in_vdm = False, .sql_executed = False}
    End Function

    ''' <summary>
    ''' Profile names are read under the lock and sorted case-insensitively; only names are
    ''' returned, not clients.
    ''' </summary>
    Public Function ListQuaneVoProfiles() As Object Implements IVdmMcpQuaneVoTools.ListQuaneVoProfiles
        SyncLock syncRoot
            If configuration Is Nothing Then Throw New McpException("The MCP application session is not configured.")
            Dim profiles = configuration.QuaneVoProfiles.Keys.OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).Select(Function(name) New With {.quanevo_profile = name}).ToArray()
            Return New With {.profiles = profiles, .guidance = "For every new request to list, open, pull or publish QuaneVo views, ask which saved VDM QuaneVo profile to use unless the user named it for this request. List eligible names with list_quanevo_profiles. Never default to the current, previous, or only available profile. Confirm the selected profile in the result."}
        End SyncLock
    End Function

    ''' <summary>
    ''' The approval version is captured when the guard is created. Each call of the returned action
    ''' throws OperationCanceledException on cancellation, on a replaced session, or on a changed
    ''' version for the profile.
    ''' </summary>
    Private Function TransferGuard(ByVal session As VdmMcpRuntimeConfiguration, ByVal profile As String, ByVal token As CancellationToken) As Action
        Dim version = schemas.RequireApproval(profile)
        Return Sub()
                   token.ThrowIfCancellationRequested()
                   If Not ReferenceEquals(configuration, session) OrElse schemas.CurrentVersion(profile) <> version Then Throw New OperationCanceledException("The MCP profile changed.")
               End Sub
    End Function

    ''' <summary>
    ''' Looks the profile up by name with the dictionary's own comparer and throws when it is
    ''' absent.
    ''' </summary>
    Private Shared Function RequireQuaneVoProfile(ByVal session As VdmMcpRuntimeConfiguration, ByVal profile As String) As VdmMcpQuaneVoClient
        Dim client As VdmMcpQuaneVoClient = Nothing
        If Not session.QuaneVoProfiles.TryGetValue(profile, client) Then _
            Throw New McpException("Choose an enabled saved QuaneVo profile from list_quanevo_profiles.")
        Return client
    End Function

    ''' <summary>
    ''' The target connection and every profile used by the native document must be approved before
    ''' a transfer.
    ''' </summary>
    Private Sub RequireTransferSources(ByVal document As VdmMcpNativeViewDocument, ByVal connectionId As String)
        schemas.RequireApproval(connectionId)
        For Each profile In document.ConnectionIds
            schemas.RequireApproval(profile)
        Next
    End Sub

    ''' <summary>
    ''' The extension check ignores case, so "Sales.VDMV" passes while "Sales" and "Sales.txt"
    ''' throw.
    ''' </summary>
    Private Shared Function ResolveTransferPath(ByVal root As String, ByVal name As String) As String
        Dim extension = Path.GetExtension(name)
        If Not String.Equals(extension, ".vdm", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(extension, ".vdmv", StringComparison.OrdinalIgnoreCase) Then _
            Throw New McpException("Supply a local .vdm or .vdmv filename, including its extension.")
        Dim transferPath = VdmMcpQueryViewStore.ResolvePath(root, name, True)
        Dim current = transferPath
        ' Walks from the resolved path up through each parent until GetDirectoryName returns null
        ' at the root. Parts that do not exist yet are skipped, and any existing part that is a
        ' reparse point rejects the transfer.
        While Not String.IsNullOrEmpty(current)
            If File.Exists(current) OrElse Directory.Exists(current) Then
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then _
                    Throw New McpException("Linked files and folders are unavailable for QuaneVo transfers.")
            End If
            current = Path.GetDirectoryName(current)
        End While
        Return transferPath
    End Function

    Private Partial NotInheritable Class DiscoveryTest
        ''' <summary>
        ''' Plain Friend fields with no validation of their own; the code that creates a
        ''' DiscoveryTest must fill them.
        ''' </summary>
        Friend ConnectionId As String
        Friend SqlHash As String
        Friend Configuration As VdmMcpRuntimeConfiguration
        ''' <summary>
        ''' Stored as a UTC DateTime.
        ''' </summary>
        Friend CreatedUtc As DateTime
        Friend FailingSavedSchemaHash As String
    End Class
End Class
