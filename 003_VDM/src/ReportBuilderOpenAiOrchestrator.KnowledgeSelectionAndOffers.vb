' Builds the knowledge-retrieval request for a report-builder turn, selects and caches ranked
' connection knowledge on the request context, and records assistant offers to revise the current
' SQL so a later turn can act on them. EnsureKnowledgeSelection is the main entry. It loads the
' connection profile and runs a baseline retrieval built by BuildKnowledgeRequest. It then re-runs
' retrieval for each planned lane search, merges those rankings, adds global user memories,
' applies flagged ranking and caches the result. BuildContractResponse is the exit path for
' assistant payloads: after building the response it stores or clears a pending offer on both the
' request context and the chat context registry.
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' This wrapper and those below it, down to BuildSelectionSeed, pass their arguments straight
    ''' to SqlRevisionSafety, RequestFocus or ResponseText and return that result unchanged.
    ''' </summary>
    Private Shared Function DetectConflictingDuplicateProjectionAliases(sql As String) As String
        Return SqlRevisionSafety.DetectConflictingDuplicateProjectionAliases(sql)
    End Function

    Private Shared Function DetectRetainedOutputAliasLineageChange(context As ReportBuilderRequestContext, proposedSql As String) As String
        Return SqlRevisionSafety.DetectRetainedOutputAliasLineageChange(context, proposedSql)
    End Function

    Private Shared Function DetectRequestedMonthGrainDateFieldIssue(context As ReportBuilderRequestContext, proposedSql As String) As String
        Return SqlRevisionSafety.DetectRequestedMonthGrainDateFieldIssue(context, proposedSql)
    End Function

    Private Shared Function BuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        Return RequestFocus.BuildEffectiveTaskRequest(context)
    End Function

    Private Shared Function NormalizeSummary(primary As String, fallback As String) As String
        Return ResponseText.NormalizeSummary(primary, fallback)
    End Function

    Private Shared Function NormalizeAgentClarificationQuestion(value As String) As String
        Return ResponseText.NormalizeAgentClarificationQuestion(value)
    End Function

    Private Shared Function BuildSelectionSeed(context As ReportBuilderRequestContext) As String
        Return RequestFocus.BuildSelectionSeed(context)
    End Function

    ''' <summary>
    ''' A null context yields an empty request. Otherwise the search text is the trimmed
    ''' retrievalSearchText when given, else the effective task request. Expansion text from the
    ''' declared evidence needs is appended with a space. For example, "  sales by month " plus
    ''' expansion "order_date" becomes "sales by month order_date". When DeclaredEvidenceNeeds is
    ''' null, every evidence list comes back empty.
    ''' </summary>
    Private Shared Function BuildKnowledgeRequest(context As ReportBuilderRequestContext, Optional profile As ConnectionKnowledgeProfile = Nothing, Optional retrievalSearchText As String = "") As KnowledgeRetrievalRequestContext
        If context Is Nothing Then
            Return New KnowledgeRetrievalRequestContext()
        End If

        Dim baseRequest = If(String.IsNullOrWhiteSpace(retrievalSearchText),
                             BuildEffectiveTaskRequest(context),
                             retrievalSearchText.Trim())
        Dim contractExpansion = ReportBuilderKnowledgeEvidenceContractService.BuildExpansionSearchText(context.DeclaredEvidenceNeeds)
        If Not String.IsNullOrWhiteSpace(contractExpansion) Then
            ' This flag is set on the shared context and is never reset here. Every call that
            ' applies expansion, including each planned lane search, sets it again and logs
            ' another expansion event.
            context.KnowledgeRetrievalExpansionApplied = True
            baseRequest = String.Join(" ", {baseRequest, contractExpansion}).Trim()
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.knowledge_retrieval_expansion",
                New With {
                    .requests = ReportBuilderKnowledgeEvidenceContractService.GetExpansionRequests(context.DeclaredEvidenceNeeds).Select(Function(item) New With {
                        .lane = item.Lane,
                        .query = item.Query
                    }).ToList()
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End If

        ' Provider kind and schema fingerprint are resolved on every call, so each request built
        ' here reloads the schema catalog twice.
        Return New KnowledgeRetrievalRequestContext() With {
            .ConnectionName = context.ConnectionName,
            .ViewName = context.ViewName,
            .ProviderKind = ResolveCurrentProviderKind(context.ConnectionName, profile),
            .SchemaFingerprint = ResolveCurrentSchemaFingerprint(context.ConnectionName, profile),
            .LatestUserMessage = baseRequest,
            .PriorSubstantiveUserMessage = context.PriorSubstantiveUserMessage,
            .PriorAssistantMessage = context.PriorAssistantMessage,
            .CurrentReportContext = BuildCurrentReportOrSqlContextForKnowledge(context),
            .EvidenceFields = CopyEvidenceList(context.DeclaredEvidenceNeeds?.Fields),
            .EvidenceTables = CopyEvidenceList(context.DeclaredEvidenceNeeds?.Tables),
            .EvidenceFilters = CopyEvidenceList(context.DeclaredEvidenceNeeds?.Filters),
            .EvidenceOutputs = CopyEvidenceList(context.DeclaredEvidenceNeeds?.Outputs),
            .EvidenceJoins = CopyEvidenceList(context.DeclaredEvidenceNeeds?.Joins),
            .EvidenceSelectedExamples = CopyEvidenceList(context.DeclaredEvidenceNeeds?.SelectedExamples),
            .EvidenceRepairNeeds = CopyEvidenceList(context.DeclaredEvidenceNeeds?.RepairNeeds)
        }
    End Function

    ''' <summary>
    ''' Null input gives an empty list. Blank entries are dropped and the rest are trimmed, then
    ''' de-duplicated ignoring case, keeping the first spelling. For example, {" Region", "region",
    ''' "", "Sales"} becomes {"Region", "Sales"}.
    ''' </summary>
    Private Shared Function CopyEvidenceList(values As IEnumerable(Of String)) As List(Of String)
        Return If(values, Enumerable.Empty(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    Private Shared Function BuildCurrentReportOrSqlContextForKnowledge(context As ReportBuilderRequestContext) As String
        Return BuildSchemaCurrentContext(context)
    End Function

    ''' <summary>
    ''' Joins the caller's report context and, when useful, a fenced block holding the current SQL,
    ''' with a blank line between parts. A null context yields an empty string.
    ''' </summary>
    Private Shared Function BuildSchemaCurrentContext(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then
            Return ""
        End If

        Dim parts As New List(Of String)
        Dim currentReportContext = (If(context.CurrentReportContext, "")).Trim()
        If Not String.IsNullOrWhiteSpace(currentReportContext) Then
            parts.Add(currentReportContext)
        End If

        Dim currentSql = ResolveCurrentSqlForModification(context)
        If LooksLikeReadOnlySql(currentSql) Then
            ' The SQL block is skipped when the report context already contains the trimmed SQL
            ' text (compared ignoring case), so the same query is not sent twice. SQL that does
            ' not look read-only is never added.
            If String.IsNullOrWhiteSpace(currentReportContext) OrElse currentReportContext.IndexOf(currentSql.Trim(), StringComparison.OrdinalIgnoreCase) < 0 Then
                parts.Add(
                    String.Join(vbCrLf, {
                        "Current SQL context:",
                        "- Treat these tables as current-query tables for schema grounding and follow-up edits.",
                        "- Include referenced current-query columns and any requested replacement join/filter columns for these tables.",
                        "```sql",
                        currentSql.Trim(),
                        "```"
                    }))
            End If
        End If

        Return String.Join(vbCrLf & vbCrLf, parts).Trim()
    End Function

    ''' <summary>
    ''' The result is cached on the context, so only the first call per context does retrieval,
    ''' logging and tracing; later calls return the cached object. A blank connection name caches an
    ''' empty selection and returns before any logging.
    ''' </summary>
    Private Shared Function EnsureKnowledgeSelection(context As ReportBuilderRequestContext) As KnowledgeRetrievalSelection
        If context Is Nothing Then
            Return New KnowledgeRetrievalSelection()
        End If

        If context.CachedKnowledgeSelection IsNot Nothing Then
            Return context.CachedKnowledgeSelection
        End If

        If String.IsNullOrWhiteSpace(context.ConnectionName) Then
            context.CachedKnowledgeSelection = New KnowledgeRetrievalSelection()
            Return context.CachedKnowledgeSelection
        End If

        Try
            Dim deps = ReportBuilderPipelineDependencyScope.Current
            ' Repository, selector and feature flags come from the current dependency scope when
            ' one is present, otherwise from default instances. Semantic ranking defaults to
            ' enabled when no flags are available.
            Dim knowledgeRepo As IReportBuilderKnowledgeRepository = If(deps?.KnowledgeRepository, New ConnectionKnowledgeRepository())
            Dim knowledgeSelector = If(deps?.KnowledgeSelector, New ReportBuilderKnowledgeSelector(knowledgeRepo, If(deps?.FeatureFlags, New ReportBuilderFeatureFlags())))
            Dim profile = knowledgeRepo.LoadProfile(context.ConnectionName)
            Dim selection = KnowledgeRetrievalIndexService.SelectRelevantKnowledge(context.ConnectionName, profile, BuildKnowledgeRequest(context, profile), If(deps?.FeatureFlags?.EnableSemanticKnowledgeRanking, True))
            ReportBuilderTraceCollector.RecordKnowledgeRetrievalDiagnostics(context.Trace, selection, "baseline_selection")
            ' Global user memories are merged into the baseline before planned searches run; the
            ' planned searches below replace only example reports and successful queries.
            selection.Memories = MergeGlobalUserMemorySelection(selection.Memories)

            Dim exampleRankings = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))()
            Dim successfulQueryRankings = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))()
            ' Each planned search uses its search text followed by its required concepts,
            ' separated by spaces. For example, "revenue" with {"region", "month"} becomes
            ' "revenue region month". Searches with blank combined text are skipped. Every search
            ' runs a full retrieval and is traced, but only results from the "example_report" and
            ' "successful_query" lanes are kept.
            For Each search In If(context.ReportKnowledgeRetrievalPlan?.searches, New List(Of ReportKnowledgeLaneSearchPayload)())
                Dim searchText = String.Join(" ", {
                    search.searchText,
                    String.Join(" ", If(search.requiredConcepts, New List(Of String)()))
                }).Trim()
                If String.IsNullOrWhiteSpace(searchText) Then Continue For

                Dim plannedSelection = KnowledgeRetrievalIndexService.SelectRelevantKnowledge(
                    context.ConnectionName,
                    profile,
                    BuildKnowledgeRequest(context, profile, searchText),
                    If(deps?.FeatureFlags?.EnableSemanticKnowledgeRanking, True))
                ReportBuilderTraceCollector.RecordKnowledgeRetrievalDiagnostics(context.Trace, plannedSelection, "planned_selection")

                If String.Equals(search.lane, "example_report", StringComparison.OrdinalIgnoreCase) Then
                    exampleRankings = MergeReportKnowledgeRankings(exampleRankings, plannedSelection.ExampleReports)
                ElseIf String.Equals(search.lane, "successful_query", StringComparison.OrdinalIgnoreCase) Then
                    successfulQueryRankings = MergeReportKnowledgeRankings(successfulQueryRankings, plannedSelection.SuccessfulQueries)
                End If
            Next

            ' The merge lists start empty, so baseline rankings are not part of them. When a
            ' planned lane returns any items, they replace the baseline list for that category
            ' outright. When a lane returns nothing, the baseline list stays.
            If exampleRankings.Count > 0 Then
                selection.ExampleReports = exampleRankings
            End If
            If successfulQueryRankings.Count > 0 Then
                selection.SuccessfulQueries = successfulQueryRankings
            End If

            ' Flagged ranking is the last step. Its output, not the raw selection, is what gets
            ' cached.
            context.CachedKnowledgeSelection = knowledgeSelector.ApplyFlaggedRanking(
                selection,
                ResolveCurrentSchemaFingerprint(context.ConnectionName, profile),
                ResolveCurrentProviderKind(context.ConnectionName, profile),
                context.Trace)
        Catch
            ' Any exception in loading, retrieval, merging or ranking leaves an empty selection
            ' cached. Callers always get a non-null result, and the logging below still runs.
            context.CachedKnowledgeSelection = New KnowledgeRetrievalSelection()
        End Try

        ' Logging and tracing describe whatever was cached, whether that was a computed selection
        ' or the empty fallback.
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.knowledge_selection",
            BridgitChatLogger.DescribeKnowledgeSelection(context.CachedKnowledgeSelection),
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
        BridgitTextLog.LogKnowledgeUsed(context, context.CachedKnowledgeSelection)
        ReportBuilderTraceCollector.RecordKnowledge(context.Trace, context.CachedKnowledgeSelection, "ranked_knowledge_selection")
        Return context.CachedKnowledgeSelection
    End Function

    ''' <summary>
    ''' Keeps existing non-null memories. It then appends up to the first 20 stored memories whose
    ''' content is not blank and whose id is new (ignoring case). Scores descend 1000, 999, 998 and
    ''' so on, and the score drops only when a memory is actually added. The merged list is sorted
    ''' by score, then by newest CreatedAtUtc, and cut to 32. Existing memories scoring below 1000
    ''' therefore rank after the appended ones.
    ''' </summary>
    Private Shared Function MergeGlobalUserMemorySelection(existing As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))) As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))
        Dim merged = (If(existing, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)))).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            ToList()
        Dim seen As New HashSet(Of String)(
            merged.Select(Function(item) If(item.Item.Id, "").Trim()).Where(Function(id) Not String.IsNullOrWhiteSpace(id)),
            StringComparer.OrdinalIgnoreCase)
        Dim score = 1000.0R

        For Each memory In BridgitUserMemoryStore.LoadMemories().Take(20)
            If memory Is Nothing OrElse String.IsNullOrWhiteSpace(memory.Content) Then Continue For
            ' The seen set starts without blank ids, so the first stored memory with a blank id is
            ' added. Any later blank-id memory is rejected because the empty key is then already
            ' present.
            If seen.Add(If(memory.Id, "").Trim()) Then
                merged.Add(New KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)() With {
                    .Item = ConnectionKnowledgeStore.CloneUserMemory(memory),
                    .Score = score,
                    .StructuredScore = score
                })
                score -= 1.0R
            End If
        Next

        Return merged.
            OrderByDescending(Function(item) item.Score).
            ThenByDescending(Function(item) item.Item.CreatedAtUtc).
            Take(32).
            ToList()
    End Function

    ''' <summary>
    ''' Items are keyed by their trace id, ignoring case, and items with a blank id are dropped. The
    ''' highest Score wins per id, and because the comparison is strict, a tie keeps the earlier
    ''' item. For example, baseline A at 0.4 and planned A at 0.7 keeps the planned A. The output is
    ''' ordered by Score, then RecallScore, and holds at most MinSchemaLookupTableScopeConfidence
    ''' entries.
    ''' </summary>
    Private Shared Function MergeReportKnowledgeRankings(Of T)(baseline As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)), planned As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T))) As List(Of KnowledgeRetrievalRankedItem(Of T))
        Dim merged As New Dictionary(Of String, KnowledgeRetrievalRankedItem(Of T))(StringComparer.OrdinalIgnoreCase)

        For Each item In If(baseline, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))()).Concat(If(planned, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))()))
            If item Is Nothing OrElse item.Item Is Nothing Then Continue For
            Dim id = ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item)
            If String.IsNullOrWhiteSpace(id) Then Continue For

            If Not merged.ContainsKey(id) OrElse item.Score > merged(id).Score Then
                merged(id) = item
            End If
        Next

        Return merged.Values.
            OrderByDescending(Function(item) item.Score).
            ThenByDescending(Function(item) item.RecallScore).
            Take(MinSchemaLookupTableScopeConfidence).
            ToList()
    End Function

    ''' <summary>
    ''' Returns an empty string when there is no connection, no profile or no discovery query, or
    ''' when loading the catalog fails. It constructs a new store and loads the catalog on each
    ''' call.
    ''' </summary>
    Private Shared Function ResolveCurrentSchemaFingerprint(connectionName As String, profile As ConnectionKnowledgeProfile) As String
        If String.IsNullOrWhiteSpace(connectionName) OrElse profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
            Return ""
        End If

        Try
            Dim store As New ConnectionKnowledgeStore(connectionName)
            Return If(store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)?.SchemaFingerprint, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Uses the same guards and fallback as ResolveCurrentSchemaFingerprint but reads ProviderKind
    ''' from the catalog, so the two together load the catalog twice.
    ''' </summary>
    Private Shared Function ResolveCurrentProviderKind(connectionName As String, profile As ConnectionKnowledgeProfile) As String
        If String.IsNullOrWhiteSpace(connectionName) OrElse profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
            Return ""
        End If

        Try
            Dim store As New ConnectionKnowledgeStore(connectionName)
            Return If(store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)?.ProviderKind, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Picks one of two fixed answers depending on whether saved Discovery SQL exists, logs the
    ''' condition, and returns an answer payload with no SQL. The profile is read from a new store
    ''' rather than from the dependency scope.
    ''' </summary>
    Private Shared Function BuildSchemaCatalogUnavailableResponse(context As ReportBuilderRequestContext, responseId As String) As ChatResponse
        Dim hasDiscoverySql = False
        Try
            Dim store As New ConnectionKnowledgeStore(If(context?.ConnectionName, ""))
            Dim profile = store.LoadProfile()
            hasDiscoverySql = profile IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery)
        Catch
            ' A failure to load the profile is treated the same as missing Discovery SQL, which
            ' selects the "not configured" message.
            hasDiscoverySql = False
        End Try

        BridgitChatLogger.LogEvent(
            If(context?.ChatId, ""),
            "reportbuilder.schema_catalog_unavailable",
            New With {
                .connectionName = If(context?.ConnectionName, ""),
                .hasDiscoverySql = hasDiscoverySql,
                .latestUserMessage = If(context?.LatestUserMessage, "")
            },
            If(context?.ConnectionName, ""),
            BridgitChatType.ReportBuilder.ToString())

        Dim answer As String
        Dim explanation As String
        If hasDiscoverySql Then
            answer = "I do not have a saved schema catalog for this connection yet. Open Edit Knowledge and run Refresh Schema, then ask the question again."
            explanation = "Discovery SQL is configured, but the saved local schema catalog is empty or unavailable. Chat does not run schema refresh automatically."
        Else
            answer = "I do not have schema discovery configured for this connection yet. Open Edit Knowledge, enter and save Discovery SQL, then run Refresh Schema before asking schema or SQL-building questions."
            explanation = "No saved Discovery SQL is configured, so there is no authoritative local schema catalog to answer from. Chat does not invent schema metadata."
        End If

        Return BuildContractResponse(
            New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = answer,
                .sql = "",
                .explanation = explanation
            },
            responseId,
            context)
    End Function

    ''' <summary>
    ''' The response is built before offer and artifact tracking run. Every contract response
    ''' therefore updates pending-offer state on the context and in the registry.
    ''' </summary>
    Private Shared Function BuildContractResponse(contract As ReportBuilderAssistantPayload, responseId As String, Optional context As ReportBuilderRequestContext = Nothing) As ChatResponse
        Dim response = ContractResponses.Build(contract, responseId, context)
        TrackPendingAssistantOfferFromContract(context, contract)
        TrackActiveQueryArtifactFromContract(context, contract)
        Return response
    End Function

    ''' <summary>
    ''' A contract that carries SQL clears any pending offer. Otherwise, an offer is stored only
    ''' when all of these hold: the intent is "answer", the current SQL looks read-only, the answer
    ''' text matches the revision-offer patterns, the chat exists in the registry, and the effective
    ''' request is not blank. When any of these checks fails, an existing offer is left untouched.
    ''' </summary>
    Private Shared Sub TrackPendingAssistantOfferFromContract(context As ReportBuilderRequestContext, contract As ReportBuilderAssistantPayload)
        If context Is Nothing OrElse contract Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        If Not String.IsNullOrWhiteSpace(contract.sql) Then
            ClearPendingAssistantOffer(context)
            Return
        End If

        If Not String.Equals(If(contract.intent, "").Trim(), "answer", StringComparison.OrdinalIgnoreCase) OrElse
           Not LooksLikeReadOnlySql(ResolveCurrentSqlForModification(context)) OrElse
           Not LooksLikeConcreteCurrentSqlRevisionOffer(contract.answer) Then
            Return
        End If

        Dim stored As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, stored) OrElse stored Is Nothing Then
            Return
        End If

        Dim effectiveRequest = BuildPendingAssistantOfferEffectiveRequest(context, contract)
        If String.IsNullOrWhiteSpace(effectiveRequest) Then
            Return
        End If

        stored.PendingAssistantOfferAction = "modify_current"
        stored.PendingAssistantOfferTarget = "current_sql"
        stored.PendingAssistantOfferEffectiveRequest = effectiveRequest
        ' The offer is stamped with the user request revision it answered, so a later turn can
        ' compare revisions to decide whether the offer still applies.
        stored.PendingAssistantOfferSourceUserRequestRevision = stored.LatestUserRequestRevision
        stored.PendingAssistantOfferCreatedAtUtc = DateTime.UtcNow
        BuilderChatContextRegistry.Upsert(stored)

        ' The stored values are mirrored onto the context so the rest of this turn sees them
        ' without another registry read. The creation time is kept only in the registry.
        context.PendingAssistantOfferAction = stored.PendingAssistantOfferAction
        context.PendingAssistantOfferTarget = stored.PendingAssistantOfferTarget
        context.PendingAssistantOfferEffectiveRequest = stored.PendingAssistantOfferEffectiveRequest
        context.PendingAssistantOfferSourceUserRequestRevision = stored.PendingAssistantOfferSourceUserRequestRevision
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.pending_assistant_offer_stored",
            New With {
                .action = stored.PendingAssistantOfferAction,
                .target = stored.PendingAssistantOfferTarget,
                .sourceRequestRevision = stored.PendingAssistantOfferSourceUserRequestRevision
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Always clears the offer fields on the context. The registry entry is rewritten only when its
    ''' action, target or effective request holds something. A stored revision or timestamp on its
    ''' own does not trigger an upsert.
    ''' </summary>
    Private Shared Sub ClearPendingAssistantOffer(context As ReportBuilderRequestContext)
        If context Is Nothing Then
            Return
        End If

        context.PendingAssistantOfferAction = ""
        context.PendingAssistantOfferTarget = ""
        context.PendingAssistantOfferEffectiveRequest = ""
        context.PendingAssistantOfferSourceUserRequestRevision = 0

        If String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        Dim stored As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, stored) OrElse stored Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(stored.PendingAssistantOfferAction) AndAlso
           String.IsNullOrWhiteSpace(stored.PendingAssistantOfferTarget) AndAlso
           String.IsNullOrWhiteSpace(stored.PendingAssistantOfferEffectiveRequest) Then
            Return
        End If

        stored.PendingAssistantOfferAction = ""
        stored.PendingAssistantOfferTarget = ""
        stored.PendingAssistantOfferEffectiveRequest = ""
        stored.PendingAssistantOfferSourceUserRequestRevision = 0
        stored.PendingAssistantOfferCreatedAtUtc = Nothing
        BuilderChatContextRegistry.Upsert(stored)
    End Sub

    Private Shared Function LooksLikeConcreteCurrentSqlRevisionOffer(value As String) As Boolean
        Dim text = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
                text,
                "\bI\s+can\b.{0,140}\b(?:revise|fix|update|change|adjust|remove)\b.{0,180}\b(?:current\s+(?:report|query|sql)|report\s+definition|query\s+shape|sql)\b",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline) OrElse
            System.Text.RegularExpressions.Regex.IsMatch(
                text,
                "\b(?:revise|fix|update|change|adjust|remove)\b.{0,140}\b(?:current\s+(?:report|query|sql)|report\s+definition|query\s+shape|sql)\b.{0,180}\bnow\b",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
    End Function

End Class
