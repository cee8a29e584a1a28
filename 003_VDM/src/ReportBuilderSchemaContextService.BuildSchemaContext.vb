' Builds the schema part of a report-builder prompt for one connection profile, plus a result
' object that records what was chosen, what was left out and why. It loads the profile's knowledge
' and the live schema catalog, and returns an empty result when either is missing. It then
' collects candidate tables and columns from several sources: the current SQL, table names written
' in the task, model-declared evidence, saved knowledge and the working state. Selection runs in
' either broad or focused mode. A staged budget limits the output, and each column line is
' appended only while the character, column and table limits allow.
Imports System.Text
Imports System.Threading

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Every early exit returns a bare new ReportBuilderSchemaContextResult, so callers get the
    ''' same shape for a blank profile name, a missing knowledge profile and an empty catalog. When
    ''' userQuestion is Nothing, the declared evidence of latestAssistantMessage takes its place.
    ''' </summary>
    Public Async Function BuildSchemaContextAsync(connectionProfileName As String, schemaDiscoveryTask As String, activeDiscoverySql As String, conversationContext As String, cancellationToken As CancellationToken, activeWorkingState As ReportBuilderWorkingContext, latestAssistantMessage As ReportBuilderRequestContext, userQuestion As IntentAgentPayload) As Task(Of ReportBuilderSchemaContextResult)
        ' Cancellation is checked here once; after this point only the catalog load receives the
        ' token.
        cancellationToken.ThrowIfCancellationRequested()
        If String.IsNullOrWhiteSpace(connectionProfileName) Then
            Return New ReportBuilderSchemaContextResult()
        End If
        ' A knowledge repository on the ambient dependency scope is preferred; otherwise a store
        ' is created for the profile name and read directly.
        Dim dependencies As ReportBuilderPipelineDependencies = ReportBuilderPipelineDependencyScope.Current
        Dim knowledgeProfile As ConnectionKnowledgeProfile = Nothing
        If dependencies IsNot Nothing AndAlso dependencies.KnowledgeRepository IsNot Nothing Then
            knowledgeProfile = dependencies.KnowledgeRepository.LoadProfile(connectionProfileName)
        Else
            Dim knowledgeStore As ConnectionKnowledgeStore = New ConnectionKnowledgeStore(connectionProfileName)
            knowledgeProfile = knowledgeStore.LoadProfile()
        End If
        ' Because the method returns here when the profile is Nothing, the later
        ' If(knowledgeProfile IsNot Nothing, …) guards always take their first branch.
        If knowledgeProfile Is Nothing Then
            Return New ReportBuilderSchemaContextResult()
        End If

        ' The loaded catalog is kept on the result as well, together with the CacheHit and
        ' SharedInFlight flags of this load.
        Dim catalogLoad As ReportBuilderSchemaContextService.CatalogLoadResult = Await Me.BuildCatalogLoadAsync(connectionProfileName, cancellationToken, False, Nothing).ConfigureAwait(False)
        Dim catalog As ReportBuilderSchemaCatalog = catalogLoad.Catalog
        If catalog Is Nothing OrElse catalog.Tables.Count = 0 Then
            Return New ReportBuilderSchemaContextResult()
        End If

        ' Evidence from the last assistant message is reused only when there is no new user
        ' question and that message declared needs; in every other case the needs are rebuilt from
        ' userQuestion, which may itself be Nothing.
        Dim declaredEvidence As ReportBuilderEvidenceNeeds = If(userQuestion Is Nothing AndAlso latestAssistantMessage IsNot Nothing AndAlso latestAssistantMessage.DeclaredEvidenceNeeds IsNot Nothing, latestAssistantMessage.DeclaredEvidenceNeeds, ReportBuilderContextSelectionContractService.BuildEvidenceNeeds(userQuestion, Nothing))
        Dim includePriorSchemaResultContext As Boolean = ReportBuilderSchemaContextService.ShouldIncludePriorSchemaResultContext(latestAssistantMessage)
        Dim schemaScope As ReportBuilderSchemaContextService.ActiveWorkingSchemaStateSelection = ReportBuilderSchemaContextService.BuildActiveWorkingSchemaStateSelection(latestAssistantMessage, activeWorkingState, declaredEvidence, includePriorSchemaResultContext)
        Dim promptContext As String = ReportBuilderSchemaContextService.BuildWorkingContextSelectionText(activeWorkingState, includePriorSchemaResultContext, schemaScope)
        Dim modelContext As String = ReportBuilderSchemaContextService.BuildModelDeclaredSchemaEvidenceText(declaredEvidence)
        ' The trailing Trim removes the joining space when modelContext is empty. For example,
        ' task "sales by region" with empty model text gives "sales by region". This narrower
        ' text, without SQL or working context, drives the knowledge and forced column matching
        ' below.
        Dim schemaDiscoveryContext As String = String.Format("{0} {1}", schemaDiscoveryTask, modelContext).Trim()
        Dim currentSqlSchemaSelectionText As String = ReportBuilderSchemaContextService.ResolveCurrentSqlSchemaSelectionText(latestAssistantMessage, activeDiscoverySql)
        ' The wider text also adds the current SQL selection and the working-context text; it is
        ' used for support identifiers and for per-table column relevance.
        Dim coreDiscoveryContext As String = String.Format("{0} {1} {2}", schemaDiscoveryContext, currentSqlSchemaSelectionText, promptContext).Trim()
        Dim suppressedRequestIdentifiers As HashSet(Of String) = ReportBuilderSchemaContextService.BuildSuppressedSchemaRequestIdentifiers(activeWorkingState)
        Dim inactiveOnlyTableKeys As HashSet(Of String) = ReportBuilderSchemaContextService.BuildInactiveOnlySchemaTableKeys(activeWorkingState)
        Dim useBroadSchemaCatalog As Boolean = ReportBuilderSchemaContextService.ShouldUseBroadSchemaCatalog(schemaDiscoveryTask)
        Dim supportIdentifiers As HashSet(Of String) = ReportBuilderSchemaContextService.BuildSupportIdentifiers(knowledgeProfile, coreDiscoveryContext)
        ' The base budget depends only on broad versus focused mode; the profile's context limits
        ' are then applied under the label "base". The same call is repeated after each later
        ' budget stage.
        Dim schemaBudget As ReportBuilderSchemaContextService.SchemaContextBudget = ReportBuilderSchemaContextService.ApplyProfileSchemaLimits(ReportBuilderSchemaContextService.CreateSchemaContextBudget(useBroadSchemaCatalog), If(knowledgeProfile IsNot Nothing, knowledgeProfile.ContextLimits, Nothing), "base")
        Dim relationshipHintIdentifiers As HashSet(Of String) = ReportBuilderSchemaContextService.ExtractRelationshipHintIdentifiers(schemaDiscoveryTask)
        Dim currentSqlDependencyTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.SelectCurrentSqlTableMatches(catalog, currentSqlSchemaSelectionText)
        ' Table keys are compared case-insensitively throughout, so "dbo.Orders" and "DBO.ORDERS"
        ' count as one table in every set and grouping here.
        Dim currentSqlScopedTableKeys As HashSet(Of String) = New HashSet(Of String)(currentSqlDependencyTables.Select(Function(table) table.Key), StringComparer.OrdinalIgnoreCase)
        Dim currentSqlDependencyColumnMatches As List(Of ReportBuilderSchemaContextService.SchemaSelectionDecision) = ReportBuilderSchemaContextService.SelectCurrentSqlScopedColumnMatches(catalog, currentSqlSchemaSelectionText, currentSqlDependencyTables, suppressedRequestIdentifiers)
        ' The scope event is logged only when there is current SQL text and the assistant message
        ' carries a chat id; otherwise nothing is recorded.
        If Not String.IsNullOrWhiteSpace(currentSqlSchemaSelectionText) AndAlso latestAssistantMessage IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(latestAssistantMessage.ChatId) Then
            ' This counts distinct, non-blank table keys among the scoped column matches, which
            ' may differ from the count of scoped tables logged next to it.
            Dim scopedColumnTableCount As Integer = currentSqlDependencyColumnMatches.Select(Function(match) match.TableKey).Where(Function(tableKey) Not String.IsNullOrWhiteSpace(tableKey)).Distinct(StringComparer.OrdinalIgnoreCase).Count()
            BridgitChatLogger.LogEvent(latestAssistantMessage.ChatId, "reportbuilder.current_sql_dependency_scope", New With {.Reason = "scoped_current_sql_tables", .ScopedTableCount = currentSqlScopedTableKeys.Count, .ScopedColumnCount = currentSqlDependencyColumnMatches.Count, .ScopedColumnTableCount = scopedColumnTableCount}, connectionProfileName, BridgitChatType.ReportBuilder.ToString())
        End If

        Dim explicitTableMatches As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.SelectStrictExplicitTableMatches(catalog, schemaDiscoveryTask)
        Dim explicitTableKeys As HashSet(Of String) = New HashSet(Of String)(explicitTableMatches.Select(Function(table) table.Key), StringComparer.OrdinalIgnoreCase)
        ' The table keys named in the task, joined with the current-SQL tables, form the set
        ' passed as the last argument to every FilterInactiveOnlyTables and
        ' FilterInactiveOnlyDecisions call. The same set is reported as AllowedInactiveOnlyTables.
        Dim activeSchemaTableKeys As HashSet(Of String) = New HashSet(Of String)(explicitTableKeys, StringComparer.OrdinalIgnoreCase)
        activeSchemaTableKeys.UnionWith(currentSqlScopedTableKeys)
        ' Knowledge-forced tables are matched against the narrower schemaDiscoveryContext, not
        ' coreDiscoveryContext.
        Dim knowledgeForcedTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(ReportBuilderSchemaContextService.SelectKnowledgeForcedTableMatches(catalog, knowledgeProfile, schemaDiscoveryContext), inactiveOnlyTableKeys, activeSchemaTableKeys)
        Dim knowledgeForcedColumns As List(Of ReportBuilderSchemaContextService.SchemaSelectionDecision) = ReportBuilderSchemaContextService.SelectKnowledgeForcedColumnMatches(catalog, knowledgeProfile, schemaDiscoveryContext, knowledgeForcedTables, relationshipHintIdentifiers)
        ' Owner tables are derived from the knowledge-forced columns and filtered the same way, so
        ' a column can bring in its table even when that table was not matched by name.
        Dim requiredKnowledgeOwnerTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(ReportBuilderSchemaContextService.ResolveRequiredOwnerTables(catalog, knowledgeForcedColumns), inactiveOnlyTableKeys, activeSchemaTableKeys)
        ' The ?. operators pass Nothing for Tables and RequiredSqlTables when no evidence exists.
        Dim modelDeclaredTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(ReportBuilderSchemaContextService.SelectModelDeclaredTableMatches(catalog, declaredEvidence?.Tables), inactiveOnlyTableKeys, activeSchemaTableKeys)
        Dim requiredSqlTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(ReportBuilderSchemaContextService.SelectModelDeclaredTableMatches(catalog, declaredEvidence?.RequiredSqlTables), inactiveOnlyTableKeys, activeSchemaTableKeys)
        Dim currentSqlDependencyTraceTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(explicitTableMatches, inactiveOnlyTableKeys, activeSchemaTableKeys)
        ' Keeping the first entry per key means the task-named table object wins over a
        ' model-declared duplicate with the same key.
        Dim declaredTableMatches As List(Of ReportBuilderSchemaTableMetadata) = currentSqlDependencyTraceTables.Concat(modelDeclaredTables).GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).Select(Function(group) group.First()).ToList()
        ' Only keys are kept here, non-blank and distinct; this list goes to RequiredTableMatches
        ' and is not used for selection.
        Dim requiredTableMatches As List(Of String) = currentSqlDependencyTraceTables.Concat(requiredSqlTables).Select(Function(table) table.Key).Where(Function(tableKey) Not String.IsNullOrWhiteSpace(tableKey)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Dim modelDeclaredColumnMatches As List(Of ReportBuilderSchemaContextService.SchemaSelectionDecision) = ReportBuilderSchemaContextService.SelectModelDeclaredColumnMatches(catalog, declaredEvidence, suppressedRequestIdentifiers)
        ' Column decisions from four sources are joined in a fixed order: qualified names in the
        ' task, model-declared, forced, then knowledge. Only the knowledge decisions are built
        ' without the suppressed identifiers.
        Dim forcedColumnMatches As IEnumerable(Of ReportBuilderSchemaContextService.SchemaSelectionDecision) = ReportBuilderSchemaContextService.SelectExplicitQualifiedColumnMatches(catalog, schemaDiscoveryContext, suppressedRequestIdentifiers).Concat(modelDeclaredColumnMatches).Concat(ReportBuilderSchemaContextService.SelectForcedColumnMatches(catalog, schemaDiscoveryContext, relationshipHintIdentifiers, suppressedRequestIdentifiers)).Concat(knowledgeForcedColumns)
        Dim columnGroups As IEnumerable(Of IGrouping(Of String, ReportBuilderSchemaContextService.SchemaSelectionDecision)) = forcedColumnMatches.GroupBy(Function(match) String.Format("{0}|{1}", match.TableKey, match.ColumnName), StringComparer.OrdinalIgnoreCase)
        ' For each table and column pair the highest confidence wins. For example, a model
        ' decision at 80 and a knowledge decision at 95 for "dbo.Orders|Id" keep the knowledge
        ' one. Because OrderByDescending is stable, ties keep the earlier source in the join order
        ' above.
        Dim selectedColumnMatches As List(Of ReportBuilderSchemaContextService.SchemaSelectionDecision) = columnGroups.Select(Function(group) group.OrderByDescending(Function(item) item.Confidence).First()).ToList()
        Dim contextForcedTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(ReportBuilderSchemaContextService.SelectWorkingContextForcedTableMatches(catalog, activeWorkingState, includePriorSchemaResultContext, schemaScope), inactiveOnlyTableKeys, activeSchemaTableKeys)
        Dim contextForcedColumns As List(Of ReportBuilderSchemaContextService.SchemaSelectionDecision) = ReportBuilderSchemaContextService.FilterInactiveOnlyDecisions(ReportBuilderSchemaContextService.SelectWorkingContextForcedColumnMatches(catalog, activeWorkingState, includePriorSchemaResultContext, schemaScope), inactiveOnlyTableKeys, activeSchemaTableKeys)
        ' The order current SQL, then working context, then declared decides which metadata object
        ' survives First() when keys repeat.
        Dim tableGroups As IEnumerable(Of IGrouping(Of String, ReportBuilderSchemaTableMetadata)) = currentSqlDependencyTables.Concat(contextForcedTables).Concat(declaredTableMatches).GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase)
        Dim forcedContextTables As List(Of ReportBuilderSchemaTableMetadata) = tableGroups.Select(Function(group) group.First()).ToList()
        Dim forcedContextTableKeys As HashSet(Of String) = New HashSet(Of String)(forcedContextTables.Select(Function(table) table.Key), StringComparer.OrdinalIgnoreCase)

        Dim tableSelectionTrace As ReportBuilderSchemaContextService.SchemaSelectionTrace = Nothing
        Dim tableSelectionPlan As ReportBuilderSchemaContextService.SchemaSelectionPlan = Nothing
        Dim necessityCatalog As SchemaSemanticCatalog = Nothing
        Dim knowledgeSqlDependencyTables As List(Of ReportBuilderSchemaTableMetadata) = New List(Of ReportBuilderSchemaTableMetadata)()
        Dim tableCandidates As List(Of ReportBuilderSchemaTableMetadata)
        If useBroadSchemaCatalog Then
            ' Broad mode takes catalog tables in catalog order, skipping forced ones, up to the
            ' table limit minus the forced count. With limit 40 and 12 forced tables, 28 are
            ' taken; if the forced count exceeds the limit, Math.Max makes it 0.
            tableCandidates = catalog.Tables.Where(Function(table) Not forcedContextTableKeys.Contains(table.Key)).Take(Math.Max(0, schemaBudget.TableLimit - forcedContextTables.Count)).ToList()
        Else
            ' Focused mode ranks tables through a necessity plan built over a semantic catalog.
            ' That plan also supplies column decisions and the vocabulary used later.
            necessityCatalog = ReportBuilderSchemaContextService.BuildSemanticCatalog(catalog, knowledgeProfile)
            tableSelectionPlan = ReportBuilderSchemaContextService.BuildNecessitySelectionPlan(necessityCatalog, schemaDiscoveryTask, currentSqlSchemaSelectionText, declaredTableMatches.Concat(contextForcedTables), currentSqlDependencyColumnMatches.Concat(selectedColumnMatches).Concat(contextForcedColumns), currentSqlDependencyTables, relationshipHintIdentifiers, declaredEvidence)
            knowledgeSqlDependencyTables = ReportBuilderSchemaContextService.SelectKnowledgeSqlDependencyTablesForFocusedPlan(schemaDiscoveryContext, knowledgeForcedTables, requiredKnowledgeOwnerTables)
            ' Each saved-SQL dependency table is added to the plan at confidence 100, so it sorts
            ' among the top entries below.
            For Each sql As ReportBuilderSchemaTableMetadata In knowledgeSqlDependencyTables
                ReportBuilderSchemaContextService.AddSelectedTable(tableSelectionPlan, necessityCatalog, sql.Key, "", Nothing, "knowledge_sql_dependency_table", 100, "saved SQL dependency")
            Next
            ' Forced context tables are excluded here because they join the candidate list
            ' separately. The rest are ordered by confidence, then key. Plan keys that FindTable
            ' cannot resolve are dropped.
            Dim plannedTables As List(Of ReportBuilderSchemaTableMetadata) = tableSelectionPlan.SelectedTables.Values.Where(Function(item) Not forcedContextTableKeys.Contains(item.TableKey)).OrderByDescending(Function(item) item.Confidence).ThenBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase).Select(Function(item) necessityCatalog.FindTable(item.TableKey)).Where(Function(table) table IsNot Nothing).ToList()
            plannedTables = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(plannedTables, inactiveOnlyTableKeys, activeSchemaTableKeys)
            tableSelectionTrace = ReportBuilderSchemaContextService.BuildNecessitySelectionTrace(tableSelectionPlan, necessityCatalog, forcedContextTables, currentSqlScopedTableKeys, schemaDiscoveryTask)
            ' Knowledge-forced tables are traced as rejected against the union of owner tables and
            ' saved-SQL dependencies, after the trace itself is built from the plan.
            ReportBuilderSchemaContextService.AddRejectedKnowledgeTableTrace(tableSelectionTrace, knowledgeForcedTables, requiredKnowledgeOwnerTables.Concat(knowledgeSqlDependencyTables))
            tableCandidates = plannedTables
        End If

        ' In broad mode there is no plan, so plan decisions are empty and only the non-plan column
        ' sources feed the maps below.
        Dim planDecisions As IEnumerable(Of ReportBuilderSchemaContextService.SchemaSelectionDecision) = If(tableSelectionPlan Is Nothing, Enumerable.Empty(Of ReportBuilderSchemaContextService.SchemaSelectionDecision)(), tableSelectionPlan.ForcedColumnMatches.Concat(tableSelectionPlan.ResolvedOutputOwners).Concat(tableSelectionPlan.ResolvedFilterOwners))
        planDecisions = ReportBuilderSchemaContextService.FilterInactiveSchemaSelectionDecisions(planDecisions, activeWorkingState, suppressedRequestIdentifiers)
        ' This joined list feeds both maps: column names per table, which mark columns as forced,
        ' and the decision per column, which supplies trace reasons.
        Dim list As List(Of ReportBuilderSchemaContextService.SchemaSelectionDecision) = currentSqlDependencyColumnMatches.Concat(selectedColumnMatches).Concat(contextForcedColumns).Concat(planDecisions).ToList()
        Dim forcedColumnNameMap As Dictionary(Of String, HashSet(Of String)) = ReportBuilderSchemaContextService.BuildForcedColumnNameMap(list)
        Dim forcedColumnDecisionMap As Dictionary(Of String, ReportBuilderSchemaContextService.SchemaSelectionDecision) = ReportBuilderSchemaContextService.BuildColumnSelectionDecisionMap(list)
        Dim requiredOwnerTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.ResolveRequiredOwnerTables(catalog, planDecisions)
        requiredOwnerTables = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(requiredOwnerTables, inactiveOnlyTableKeys, activeSchemaTableKeys)
        ' Order sets priority, because the grouping below keeps the first table per key. Broad
        ' mode puts forced context tables first. Focused mode puts current-SQL tables, then
        ' working-context tables, required owners, task-named tables and planned tables.
        Dim originalTableCandidates As IEnumerable(Of ReportBuilderSchemaTableMetadata) = If(useBroadSchemaCatalog, forcedContextTables.Concat(requiredOwnerTables).Concat(tableCandidates), currentSqlDependencyTables.Concat(contextForcedTables).Concat(requiredOwnerTables).Concat(currentSqlDependencyTraceTables).Concat(tableCandidates))
        ' Null tables and blank keys are dropped before grouping so that they cannot form a group
        ' of their own.
        Dim candidateTables As List(Of ReportBuilderSchemaTableMetadata) = originalTableCandidates.Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).Select(Function(group) group.First()).ToList()
        candidateTables = ReportBuilderSchemaContextService.FilterInactiveOnlyTables(candidateTables, inactiveOnlyTableKeys, activeSchemaTableKeys)
        Dim requiredOwnerTableKeys As HashSet(Of String) = New HashSet(Of String)(requiredOwnerTables.Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).Select(Function(table) table.Key), StringComparer.OrdinalIgnoreCase)
        ' The budget is resized from the actual candidates and column pressure, then passed
        ' through the profile limits under the label "adaptive".
        schemaBudget = ReportBuilderSchemaContextService.ResolveAdaptiveSchemaContextBudget(useBroadSchemaCatalog, schemaBudget, candidateTables, planDecisions, forcedColumnNameMap, requiredOwnerTableKeys, currentSqlScopedTableKeys)
        schemaBudget = ReportBuilderSchemaContextService.ApplyProfileSchemaLimits(schemaBudget, If(knowledgeProfile IsNot Nothing, knowledgeProfile.ContextLimits, Nothing), "adaptive")
        Dim schemaOptimizationDecision As ReportBuilderPayloadOptimizationDecision = ReportBuilderSchemaContextService.ResolveSchemaOptimizationDecision(latestAssistantMessage, connectionProfileName, schemaDiscoveryTask, catalog, schemaBudget, candidateTables, requiredOwnerTableKeys, currentSqlScopedTableKeys, activeWorkingState, includePriorSchemaResultContext)
        ' The optimizer stage runs only when a decision came back and is enabled, and it is
        ' followed by its own pass through the profile limits.
        If schemaOptimizationDecision IsNot Nothing AndAlso schemaOptimizationDecision.Enabled Then
            schemaBudget = ReportBuilderSchemaContextService.ApplySchemaOptimizationDecision(schemaBudget, schemaOptimizationDecision)
            schemaBudget = ReportBuilderSchemaContextService.ApplyProfileSchemaLimits(schemaBudget, If(knowledgeProfile IsNot Nothing, knowledgeProfile.ContextLimits, Nothing), "optimizer")
        End If
        Dim selectedTables As List(Of ReportBuilderSchemaTableMetadata) = ReportBuilderSchemaContextService.SelectPromptTables(candidateTables, schemaBudget.TableLimit, currentSqlScopedTableKeys, requiredOwnerTableKeys)
        Dim selectedPromptTableKeys As HashSet(Of String) = New HashSet(Of String)(selectedTables.Select(Function(table) table.Key), StringComparer.OrdinalIgnoreCase)
        ' At this point the omitted tables are only those cut by table selection; tables dropped
        ' by the character budget in the loop below are added to the same list.
        Dim omittedTables As List(Of String) = candidateTables.Where(Function(table) Not selectedPromptTableKeys.Contains(table.Key)).Select(Function(table) table.Key).ToList()
        Dim shouldIncludeSelectedTableRelationshipContext As Boolean = ReportBuilderSchemaContextService.ShouldIncludeSelectedTableRelationshipContext(selectedTables, relationshipHintIdentifiers, declaredEvidence, currentSqlScopedTableKeys, requiredOwnerTableKeys)
        ReportBuilderSchemaContextService.ProtectPrimaryKeyColumns(selectedTables, forcedColumnNameMap, currentSqlScopedTableKeys, requiredOwnerTableKeys, shouldIncludeSelectedTableRelationshipContext)
        ' Focused mode reuses the semantic catalog's vocabulary; broad mode builds one from the
        ' knowledge profile.
        Dim contextByTable As Dictionary(Of String, HashSet(Of String)) = If(necessityCatalog IsNot Nothing, necessityCatalog.Vocabulary, ReportBuilderSchemaContextService.BuildSchemaVocabularyMap(knowledgeProfile))

        Dim stringBuilder As StringBuilder = New StringBuilder()
        stringBuilder.AppendLine(String.Format("Connection profile: {0}", connectionProfileName))
        stringBuilder.AppendLine(String.Format("Schema delivery mode: {0} live schema context from saved Discovery SQL.", If(useBroadSchemaCatalog, "broad", "focused")))
        stringBuilder.AppendLine("Focused schema note: this is a relevance-ranked slice of the live schema catalog for the current request. An omitted column is not guaranteed absent unless the metadata below explicitly says so.")
        ' This is read without a null check, which relies on the early return when no profile is
        ' loaded.
        If Not String.IsNullOrWhiteSpace(knowledgeProfile.SchemaDiscoveryInstructions) Then
            stringBuilder.AppendLine("Saved schema discovery guidance:")
            stringBuilder.AppendLine(knowledgeProfile.SchemaDiscoveryInstructions.Trim())
        End If
        Dim modelDeclaredSchemaEvidenceLookupSummary As String = ReportBuilderSchemaContextService.BuildModelDeclaredSchemaEvidenceLookupSummary(declaredEvidence, modelDeclaredColumnMatches, selectedTables)
        If Not String.IsNullOrWhiteSpace(modelDeclaredSchemaEvidenceLookupSummary) Then
            stringBuilder.AppendLine()
            stringBuilder.AppendLine(modelDeclaredSchemaEvidenceLookupSummary)
        End If
        stringBuilder.AppendLine()
        stringBuilder.AppendLine("Candidate tables and columns:")
        Dim promptTargetCharacters As Integer = schemaBudget.PromptTargetCharacters
        Dim columnLimitPerTable As Integer = schemaBudget.ColumnLimitPerTable
        Dim totalColumnLimit As Integer = schemaBudget.TotalColumnLimit
        Dim selectedColumnCount As Integer = 0
        Dim selectedTableCount As Integer = 0
        Dim omittedColumnCount As Integer = 0
        Dim omittedColumns As List(Of String) = New List(Of String)()
        Dim selectedTraceTables As List(Of ReportBuilderSchemaTraceTable) = New List(Of ReportBuilderSchemaTraceTable)()
        For Each table As ReportBuilderSchemaTableMetadata In selectedTables
            Dim forcedColumns As HashSet(Of String) = Nothing
            forcedColumnNameMap.TryGetValue(table.Key, forcedColumns)
            ' A table counts as forced whenever the column map has at least one forced column for
            ' it; this exempts its header from the character budget.
            Dim isTableForcedByContext As Boolean = forcedColumns IsNot Nothing AndAlso forcedColumns.Count > 0
            ' The forced flag reaches column selection only when the table is also one of the
            ' forced context tables.
            Dim selectedColumns As List(Of ReportBuilderSchemaColumnMetadata) = ReportBuilderSchemaContextService.SelectRelevantColumns(table, coreDiscoveryContext, supportIdentifiers, useBroadSchemaCatalog, columnLimitPerTable, If(Not forcedContextTableKeys.Contains(table.Key), False, isTableForcedByContext), forcedColumns, contextByTable)
            selectedColumns = ReportBuilderSchemaContextService.DeduplicateSchemaColumns(selectedColumns)
            ' A table with no relevant columns gets no header, and all its columns count as
            ' omitted. It is not added to omittedTables.
            If selectedColumns.Count = 0 Then
                omittedColumnCount += table.Columns.Count
                ReportBuilderSchemaContextService.AddOmittedColumnDiagnostics(omittedColumns, table.Key, table.Columns.Select(Function(column) column.Name))
            Else
                Dim tableTypeSuffix As String = If(String.IsNullOrWhiteSpace(table.ObjectType), "", String.Format(" [{0}]", table.ObjectType))
                Dim tableHeaderLine As String = String.Format("- {0}{1}", table.Key, tableTypeSuffix)
                ' The header is skipped only when it would pass the target, at least one column is
                ' already written, and the table is not forced. So the first table with columns
                ' always appears. For example, length 11950 plus header 60 plus newline 2 is
                ' 12012, which passes a 12000 target.
                If stringBuilder.Length + tableHeaderLine.Length + Environment.NewLine.Length > promptTargetCharacters AndAlso selectedColumnCount > 0 AndAlso Not isTableForcedByContext Then
                    omittedColumnCount += selectedColumns.Count
                    ReportBuilderSchemaContextService.AddOmittedTableDiagnostic(omittedTables, table.Key)
                    ReportBuilderSchemaContextService.AddOmittedColumnDiagnostics(omittedColumns, table.Key, selectedColumns.Select(Function(column) column.Name))
                Else
                    stringBuilder.AppendLine(tableHeaderLine)
                    selectedTableCount += 1
                    Dim tableSelectionDecision As ReportBuilderSchemaContextService.SchemaSelectionDecision = ReportBuilderSchemaContextService.ResolveSelectedTableTraceDecision(tableSelectionPlan, table.Key, currentSqlScopedTableKeys, isTableForcedByContext)
                    ' Tables whose reason maps to the inferred-candidate lane are marked advisory,
                    ' and that outranks the forced and confidence checks below.
                    Dim isAdvisoryCandidate As Boolean = String.Equals(ReportBuilderSchemaContextService.ResolveSchemaSourceLane(If(tableSelectionDecision?.Reason, "")), "local_inferred_candidate", StringComparison.Ordinal)
                    Dim selectedTableTrace As ReportBuilderSchemaTraceTable = New ReportBuilderSchemaTraceTable() With {
                        .TableKey = table.Key,
                        .ReasonCode = If(String.IsNullOrWhiteSpace(tableSelectionDecision?.Reason), If(isTableForcedByContext, "schema_prompt_emitted_required", "schema_prompt_emitted"), tableSelectionDecision.Reason),
                        .Confidence = If(tableSelectionDecision Is Nothing OrElse tableSelectionDecision.Confidence <= 0, 100, tableSelectionDecision.Confidence),
                        .SourceLane = ReportBuilderSchemaContextService.ResolveSchemaSourceLane(If(tableSelectionDecision?.Reason, "")),
                        .MatchedNeed = ReportBuilderSchemaContextService.ResolveSchemaMatchedNeed(tableSelectionDecision, table.Key)
                    }
                    ' The precedence is advisory, then required when forced or at confidence 100
                    ' or above, else relevant. Required is true exactly when the disposition is
                    ' "required".
                    selectedTableTrace.Disposition = If(isAdvisoryCandidate, "advisory", If(isTableForcedByContext, "required", If(tableSelectionDecision IsNot Nothing AndAlso tableSelectionDecision.Confidence >= 100, "required", "relevant")))
                    selectedTableTrace.Required = Not isAdvisoryCandidate AndAlso (isTableForcedByContext OrElse tableSelectionDecision IsNot Nothing AndAlso tableSelectionDecision.Confidence >= 100)
                    selectedTraceTables.Add(selectedTableTrace)
                    Dim index As Integer = 0
                    For Each column As ReportBuilderSchemaColumnMetadata In selectedColumns
                        Dim forcedCurrent As Boolean = ReportBuilderSchemaContextService.IsForcedColumnMatch(column, forcedColumns)
                        ' The column limit is shared across all tables, and forced columns pass
                        ' it. Exit For drops the rest of this table's list, forced columns after
                        ' it included. Those remaining columns are counted as omitted: with 10
                        ' selected and index 6, 4 are omitted.
                        If selectedColumnCount >= totalColumnLimit AndAlso Not forcedCurrent Then
                            omittedColumnCount += selectedColumns.Count - index
                            ReportBuilderSchemaContextService.AddOmittedColumnDiagnostics(omittedColumns, table.Key, selectedColumns.Skip(index).Select(Function(item) item.Name))
                            Exit For
                        End If
                        Dim primarySuffix As String = If(column.IsPrimaryKey, " PK", "")
                        Dim columnDescriptionSuffix As String = If(String.IsNullOrWhiteSpace(column.Description), "", String.Format(" - {0}", ReportBuilderSchemaContextService.TrimMetadata(column.Description)))
                        Dim columnLine As String = String.Format("  - {0} ({1}){2}{3}", column.Name, column.DataType, primarySuffix, columnDescriptionSuffix)
                        ' Same cut-off for the character target, with the same exemptions as the
                        ' header check: the first column written overall and forced columns.
                        If stringBuilder.Length + columnLine.Length + Environment.NewLine.Length > promptTargetCharacters AndAlso selectedColumnCount > 0 AndAlso Not forcedCurrent Then
                            omittedColumnCount += selectedColumns.Count - index
                            ReportBuilderSchemaContextService.AddOmittedColumnDiagnostics(omittedColumns, table.Key, selectedColumns.Skip(index).Select(Function(item) item.Name))
                            Exit For
                        End If
                        stringBuilder.AppendLine(columnLine)
                        selectedTableTrace.Columns.Add(column.Name)
                        Dim columnDecision As ReportBuilderSchemaContextService.SchemaSelectionDecision = ReportBuilderSchemaContextService.ResolveColumnTraceDecision(forcedColumnDecisionMap, table.Key, column.Name)
                        selectedTableTrace.ColumnReasonCodes(column.Name) = ReportBuilderSchemaContextService.ResolveColumnReasonCode(columnDecision, column)
                        selectedTableTrace.ColumnMatchedNeeds(column.Name) = ReportBuilderSchemaContextService.ResolveSchemaMatchedNeed(columnDecision, String.Format("{0}.{1}", table.Key, column.Name))
                        ' The lane comes from the column's decision, else "primary_key_context"
                        ' for a key column, else the table's reason code.
                        selectedTableTrace.ColumnSourceLanes(column.Name) = ReportBuilderSchemaContextService.ResolveSchemaSourceLane(If(columnDecision?.Reason, If(column.IsPrimaryKey, "primary_key_context", selectedTableTrace.ReasonCode)))
                        selectedColumnCount += 1
                        index += 1
                    Next
                    ' This adds table columns that never made the selected list, on top of any
                    ' counted when the loop stopped early.
                    omittedColumnCount += Math.Max(0, table.Columns.Count - selectedColumns.Count)
                    ReportBuilderSchemaContextService.AddOmittedColumnDiagnostics(omittedColumns, table.Key, table.Columns.Where(Function(column) Not selectedColumns.Contains(column)).Select(Function(column) column.Name))
                End If
            End If
        Next
        ' The note's count covers every omission path above: empty tables, skipped headers, column
        ' limit, character target and relevance filtering.
        If omittedColumnCount > 0 Then
            stringBuilder.AppendLine()
            stringBuilder.AppendLine(String.Format("Schema context note: {0} columns were not included by the active schema relevance filters; the full Discovery SQL catalog remains cached locally for follow-up schema lookups.", omittedColumnCount))
        End If

        Dim emittedTableKeys As HashSet(Of String) = New HashSet(Of String)(selectedTraceTables.Select(Function(table) table.TableKey), StringComparer.OrdinalIgnoreCase)
        ' Relationship context covers only tables whose header was actually written, kept in
        ' selectedTables order.
        Dim relationshipTables As List(Of ReportBuilderSchemaTableMetadata) = selectedTables.Where(Function(table) emittedTableKeys.Contains(table.Key)).ToList()
        Dim relationshipContext As String = ReportBuilderSchemaContextService.BuildSelectedTableRelationshipContext(relationshipTables, necessityCatalog, shouldIncludeSelectedTableRelationshipContext, knowledgeProfile)
        ' The space left is the target minus the current length and two newlines, one for the
        ' blank line and one for the line break after the text. Target 12000 with length 11000 and
        ' a 2-character newline leaves 10996; this never goes below 0.
        relationshipContext = ReportBuilderSchemaContextService.FitRelationshipContextToBudget(relationshipContext, Math.Max(0, promptTargetCharacters - stringBuilder.Length - Environment.NewLine.Length * 2))
        If Not String.IsNullOrWhiteSpace(relationshipContext) Then
            stringBuilder.AppendLine()
            stringBuilder.AppendLine(relationshipContext)
        End If
        ' An empty hash marks "no relationship context"; ComputeHash is not called for blank text.
        Dim relationshipContextHash As String = If(String.IsNullOrWhiteSpace(relationshipContext), "", ReportBuilderSchemaContextService.ComputeHash(relationshipContext))
        Dim relationshipContextSummary As String = ReportBuilderSchemaContextService.BuildRelationshipContextSummary(relationshipTables, relationshipContext)
        ' The length recorded and compared below is that of the trimmed text, without the advisory
        ' prefix added to Prompt.
        Dim schemaContext As String = stringBuilder.ToString().Trim()
        Dim requestedConcepts As ReportBuilderSchemaContextService.SchemaRequestConcepts = If(tableSelectionPlan Is Nothing, Nothing, tableSelectionPlan.RequestedConcepts)
        Dim coverageGap As String = ReportBuilderSchemaContextService.BuildSchemaCoverageGap(planDecisions, selectedTraceTables, requestedConcepts, declaredEvidence)
        Dim modelDeclaredSchemaIdentifiers As List(Of String) = ReportBuilderSchemaContextService.BuildModelDeclaredSchemaEvidenceIdentifiers(declaredEvidence).OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList()
        Dim contextSelectionContract As ReportBuilderContextSelectionContract = ReportBuilderContextSelectionContractService.BuildForContext(latestAssistantMessage, "Schema Context", userQuestion, Nothing)
        ' This can fire because forced tables and columns are written past the target. It only
        ' logs when a positive target and a chat id exist.
        If schemaBudget IsNot Nothing AndAlso schemaBudget.PromptTargetCharacters > 0 AndAlso schemaContext.Length > schemaBudget.PromptTargetCharacters AndAlso latestAssistantMessage IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(latestAssistantMessage.ChatId) Then
            BridgitChatLogger.LogEvent(latestAssistantMessage.ChatId, "reportbuilder.schema_context_render_budget_exceeded", New With {.PromptCharacterCount = schemaContext.Length, .PromptTargetCharacters = schemaBudget.PromptTargetCharacters, .SelectedTableCount = selectedTableCount, .SelectedColumnCount = selectedColumnCount, .OmittedTableCount = omittedTables.Count, .OmittedColumnCount = omittedColumnCount, .Reason = "required_schema_context_exceeded_budget"}, connectionProfileName, BridgitChatType.ReportBuilder.ToString())
        End If

        ' The advisory text goes before the schema text and is separated from it by a CR LF line
        ' break; it is not counted in PromptCharacterCount.
        Dim schemaResult As ReportBuilderSchemaContextResult = New ReportBuilderSchemaContextResult() With {
            .Prompt = "Schema retrieval evidence: locally inferred owners, relationship candidates, coverage gaps and trace requirement labels are advisory. They do not require SQL outputs or joins. Preserve model-selected saved-pattern mappings unless the user changes them or an actual database error disproves them." & vbCrLf & schemaContext
        }
        schemaResult.DeliveryMode = If(useBroadSchemaCatalog, "broad", "focused")
        schemaResult.Catalog = catalog
        schemaResult.CatalogCacheHit = catalogLoad.CacheHit
        schemaResult.CatalogSharedInFlight = catalogLoad.SharedInFlight
        schemaResult.CatalogTableCount = catalog.Tables.Count
        ' Null tables or null column lists count as zero columns.
        schemaResult.CatalogColumnCount = catalog.Tables.Sum(Function(table) If(table?.Columns?.Count, 0))
        schemaResult.SelectedTableCount = selectedTableCount
        schemaResult.SelectedColumnCount = selectedColumnCount
        schemaResult.OmittedColumnCount = omittedColumnCount
        schemaResult.PromptCharacterCount = schemaContext.Length
        schemaResult.CoverageGap = coverageGap
        schemaResult.BudgetProfile = schemaBudget.ProfileName
        schemaResult.BudgetTableLimit = schemaBudget.TableLimit
        schemaResult.BudgetColumnLimitPerTable = schemaBudget.ColumnLimitPerTable
        schemaResult.BudgetTotalColumnLimit = schemaBudget.TotalColumnLimit
        schemaResult.BudgetPromptTargetCharacters = schemaBudget.PromptTargetCharacters
        schemaResult.OmittedTables = omittedTables
        schemaResult.OmittedColumns = omittedColumns
        schemaResult.SelectedTraceTables = selectedTraceTables
        schemaResult.ForcedTableMatches = forcedContextTables.Select(Function(table) table.Key).ToList()
        schemaResult.RequiredTableMatches = requiredTableMatches
        ' The suppressed identifiers, inactive-only tables and allowed tables are sorted
        ' case-insensitively so the reported lists are stable between runs.
        schemaResult.SuppressedIdentifiers = suppressedRequestIdentifiers.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList()
        schemaResult.InactiveOnlyTables = inactiveOnlyTableKeys.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList()
        schemaResult.AllowedInactiveOnlyTables = activeSchemaTableKeys.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList()
        schemaResult.SelectionTrace = tableSelectionTrace
        schemaResult.SelectionPlan = tableSelectionPlan
        schemaResult.ModelDeclaredSchemaIdentifiers = modelDeclaredSchemaIdentifiers
        ' Evidence column mappings come from the plan decisions only, so they are built from an
        ' empty sequence in broad mode.
        schemaResult.EvidenceColumnMappings = ReportBuilderSchemaContextService.BuildEvidenceColumnMappings(planDecisions, modelDeclaredSchemaIdentifiers)
        schemaResult.PayloadOptimizationDecision = schemaOptimizationDecision
        schemaResult.RelationshipContextSummary = relationshipContextSummary
        schemaResult.RelationshipContextHash = relationshipContextHash
        schemaResult.RelationshipContextCharacterCount = If(relationshipContext, "").Length
        ' The selection contract is applied last because it takes the otherwise complete result as
        ' an argument.
        schemaResult.ContextSelectionContract = ReportBuilderSchemaContextService.ApplySchemaContextSelection(contextSelectionContract, schemaResult)
        Return schemaResult
    End Function

End Class
