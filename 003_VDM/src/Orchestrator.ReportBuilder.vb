' Turns an intent decision into a query plan and decides whether the combined query-builder path
' may run, then hands most other orchestration work to helper modules. Those modules cover runtime
' context, schema result-set refinement, knowledge policy and relevance, planner schema gaps,
' agent JSON schemas, and saved-example retrieval and follow-up routing. Every member is Shared
' and keeps no state of its own, so any state between calls lives in the
' ReportBuilderRequestContext passed in. Option Compare Text makes plain string comparisons in
' this file, including the Select Case over stage names, ignore case.
Option Compare Text

Imports System.Text.Json.Nodes
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

	''' <summary>
	''' Builds a planner payload straight from the intent decision so the separate planner agent can
	''' be skipped. The decision's evidence lists are carried over, and three of them are also
	''' flattened into the join, filter and output strategy text. The clarification question is
	''' always left empty, because the plan is only built when the decision has no open asks.
	''' </summary>
	Private Shared Function BuildTaskDecisionQueryPlan(context As ReportBuilderRequestContext, decision As IntentAgentPayload) As QueryPlannerAgentPayload
		' Each strategy line checks the count through a null-coalesced list first, so a Nothing
		' decision or list takes the default sentence. The String.Join branch, which dereferences
		' decision directly, is reached only when the list has at least one entry. Blank entries
		' still count, so a list of one empty string joins to an empty strategy.
		Return New QueryPlannerAgentPayload With {
			.summary = NormalizeSummary(decision?.summary, "Build the requested read-only query from the Task Decision contract."),
			.joinStrategy = If((If(decision?.evidenceJoins, New List(Of String)())).Count = 0, "Use only joins grounded by live schema, current SQL, or selected knowledge.", String.Join("; ", decision.evidenceJoins)),
			.filterStrategy = If((If(decision?.evidenceFilters, New List(Of String)())).Count = 0, "Apply only filters explicitly grounded by the request and active context.", String.Join("; ", decision.evidenceFilters)),
			.outputShape = If((If(decision?.evidenceOutputs, New List(Of String)())).Count = 0, "Preserve the exact requested output shape.", String.Join("; ", decision.evidenceOutputs)),
			.evidenceFields = CopyEvidenceList(decision?.evidenceFields),
			.evidenceTables = CopyEvidenceList(decision?.evidenceTables),
			.evidenceFilters = CopyEvidenceList(decision?.evidenceFilters),
			.evidenceOutputs = CopyEvidenceList(decision?.evidenceOutputs),
			.evidenceJoins = CopyEvidenceList(decision?.evidenceJoins),
			.evidenceCurrentSqlDependencies = CopyEvidenceList(decision?.evidenceCurrentSqlDependencies),
			.evidenceSelectedExamples = CopyEvidenceList(decision?.evidenceSelectedExamples),
			.evidenceRepairNeeds = CopyEvidenceList(decision?.evidenceRepairNeeds),
			.currentOutputDecisions = (If(context?.ActiveCurrentOutputDecisions, New List(Of CurrentOutputDecisionPayload)())).ToList(),
			.clarificationQuestion = ""
		}
	End Function

	''' <summary>
	''' Decides whether the query can be built directly from the intent decision. It returns False
	''' for a Nothing decision or any non-blank unresolved ask. Without schema lookup, any non-blank
	''' evidence in the seven listed categories is enough. With schema lookup, it needs at least one
	''' table and one field, plus join grounding when more than one table is involved.
	''' </summary>
	Private Shared Function CanUseCombinedTaskDecisionQueryBuilder(decision As IntentAgentPayload) As Boolean
		' An unresolved ask made only of whitespace does not block the combined path; only a
		' non-blank ask does.
		If decision Is Nothing OrElse (If(decision.stateUnresolvedAsks, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then
			Return False
		End If

		' When no schema lookup is required, evidenceRepairNeeds is not among the lists checked,
		' so repair needs alone do not qualify the decision.
		If Not decision.requiresSchemaLookup Then
			Return (If(decision.evidenceFields, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) OrElse
				(If(decision.evidenceTables, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) OrElse
				(If(decision.evidenceFilters, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) OrElse
				(If(decision.evidenceOutputs, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) OrElse
				(If(decision.evidenceJoins, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) OrElse
				(If(decision.evidenceCurrentSqlDependencies, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) OrElse
				(If(decision.evidenceSelectedExamples, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value))
		End If

		' Evidence tables and schema tables are merged and deduplicated case-insensitively. For
		' example, evidenceTables {"Orders"} and schemaTableNames {"orders", "Customers"} give 2
		' tables: "Orders" and "Customers".
		Dim tableNames = (If(decision.evidenceTables, New List(Of String)()).Concat(If(decision.schemaTableNames, New List(Of String)()))).
			Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
			Distinct(StringComparer.OrdinalIgnoreCase).
			ToList()
		' Field names are only filtered for blanks and are not deduplicated; only the count
		' matters below.
		Dim columnNames = (If(decision.evidenceFields, New List(Of String)())).
			Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
			ToList()
		' Both a table and a field must be grounded. With tables but no evidence fields, the
		' combined path is refused.
		If tableNames.Count = 0 OrElse columnNames.Count = 0 Then
			Return False
		End If

		' A single table needs no join grounding. With two or more tables, the path needs either a
		' non-blank evidence join or a schema lookup that includes relationships. In the Orders
		' and Customers example, with no joins and schemaIncludeRelationships False, the result is
		' False.
		If tableNames.Count > 1 AndAlso Not (If(decision.evidenceJoins, New List(Of String)())).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) AndAlso
		   Not decision.schemaIncludeRelationships Then
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Returns the system prompt text for the SQL builder stage. The flag is passed straight to the
	''' prompt catalog, which chooses the knowledge variant.
	''' </summary>
	Friend Shared Function BuildSqlBuilderBootstrap(useKnowledgeOverride As Boolean) As String
		Return ReportBuilderPromptCatalog.SqlBuilderAgent(useKnowledgeOverride)
	End Function

	Friend Shared Function BuildRepairBootstrap() As String
		Return ReportBuilderPromptCatalog.SqlRepairAgent()
	End Function

	Private Shared Function BuildRepairInput(context As ReportBuilderRequestContext, schemaSummary As String) As String
		Return AgentInputs.BuildRepairInput(context, schemaSummary)
	End Function

	Private Shared Function BuildWorkingContextPrompt(context As ReportBuilderRequestContext, stageName As String) As String
		Return RuntimeContexts.BuildWorkingContextPrompt(context, stageName)
	End Function

	''' <summary>
	''' Each include flag is forwarded unchanged to RuntimeContexts, which assembles the runtime
	''' context string. stageName defaults to an empty string when a caller does not name a stage.
	''' </summary>
	Private Shared Function BuildRuntimeContext(
			context As ReportBuilderRequestContext,
			includeKnowledge As Boolean,
			includeSystemPrompt As Boolean,
			includeCurrentReport As Boolean,
			includeConversationBridge As Boolean,
			Optional stageName As String = "") As String
		Return RuntimeContexts.BuildRuntimeContext(context, includeKnowledge, includeSystemPrompt, includeCurrentReport, includeConversationBridge, stageName)
	End Function

#Region "Schema Result Set Refinement"

	''' <summary>
	''' The members in this region forward to SchemaResultSetRefinement. They check for the last
	''' schema result set, recognise refinement wording, and render either a filtered answer or the
	''' full set without a model call.
	''' </summary>
	Private Shared Function HasCompleteLastSchemaResultSet(context As ReportBuilderRequestContext) As Boolean
		Return SchemaResultSetRefinement.HasCompleteResultSet(context)
	End Function

	Private Shared Function BuildSchemaResultSetRefinementRequestText(context As ReportBuilderRequestContext) As String
		Return SchemaResultSetRefinement.BuildRequestText(context)
	End Function

	Private Shared Function LooksLikeSchemaResultSetRefinementText(value As String) As Boolean
		Return SchemaResultSetRefinement.LooksLikeRefinementText(value)
	End Function

	Private Shared Function RequestTextAsksForExecutableQueryOutput(value As String) As Boolean
		Return SchemaResultSetRefinement.RequestTextAsksForExecutableQueryOutput(value)
	End Function

	Private Shared Function NormalizeSchemaResultSetRefinementTerms(terms As IEnumerable(Of SchemaLookupTerm), requestText As String) As List(Of SchemaLookupTerm)
		Return SchemaResultSetRefinement.NormalizeTerms(terms, requestText)
	End Function

	Private Shared Function BuildSchemaResultSetRefinementAnswer(
			resultSet As ReportBuilderSchemaResultSet,
			matchedColumns As List(Of ReportBuilderSchemaResultColumn),
			terms As List(Of SchemaLookupTerm)) As String
		Return SchemaResultSetRefinement.BuildRefinementAnswer(resultSet, matchedColumns, terms)
	End Function

	Private Shared Function ShouldRenderFullSchemaResultSetDirectly(context As ReportBuilderRequestContext) As Boolean
		Return SchemaResultSetRefinement.ShouldRenderFullDirectly(context)
	End Function

	Private Shared Function SchemaResultRequestNamesDifferentExplicitTable(
			requestText As String,
			resultSet As ReportBuilderSchemaResultSet) As Boolean
		Return SchemaResultSetRefinement.RequestNamesDifferentExplicitTable(requestText, resultSet)
	End Function

	Private Shared Function BuildFullSchemaResultSetAnswer(context As ReportBuilderRequestContext) As String
		Return SchemaResultSetRefinement.BuildFullAnswer(context)
	End Function

#End Region

	''' <summary>
	''' Provider scope and conversation bridge text come from ReportBuilderRuntimeContextService,
	''' and targeted knowledge text comes from TargetedKnowledgeContexts. All of them are keyed by
	''' the same context and, where given, the stage name.
	''' </summary>
	Private Shared Function BuildActiveProviderScopeContext(context As ReportBuilderRequestContext, stageName As String) As String
		Return ReportBuilderRuntimeContextService.BuildActiveProviderScopeContext(context, stageName)
	End Function

	Private Shared Function BuildConversationBridgeContext(context As ReportBuilderRequestContext) As String
		Return ReportBuilderRuntimeContextService.BuildConversationBridgeContext(context)
	End Function

	Private Shared Function BuildTargetedKnowledgeContext(context As ReportBuilderRequestContext, Optional stageName As String = "") As String
		Return TargetedKnowledgeContexts.Build(context, stageName)
	End Function

	''' <summary>
	''' Knowledge policy is built per stage name, then optionally adjusted by the payload optimizer
	''' using the retrieved knowledge selection. Callers pass the policy from BuildPolicy into
	''' ApplyPayloadOptimizerPolicy and use the returned policy.
	''' </summary>
	Private Shared Function BuildKnowledgeContextPolicy(stageName As String) As KnowledgeContextPolicy
		Return KnowledgeContextPolicies.BuildPolicy(stageName)
	End Function

	Private Shared Function ApplyPayloadOptimizerKnowledgePolicy(context As ReportBuilderRequestContext,
																stageName As String,
																policy As KnowledgeContextPolicy,
																knowledgeSelection As KnowledgeRetrievalSelection) As KnowledgeContextPolicy
		Return KnowledgeContextPolicies.ApplyPayloadOptimizerPolicy(context, stageName, policy, knowledgeSelection)
	End Function

	Private Shared Function CountRankedKnowledge(selection As KnowledgeRetrievalSelection) As Integer
		Return KnowledgeContextPolicies.CountRankedKnowledge(selection)
	End Function

	Private Shared Sub LogPayloadOptimizerDecision(context As ReportBuilderRequestContext, decision As ReportBuilderPayloadOptimizationDecision)
		KnowledgeContextPolicies.LogPayloadOptimizerDecision(context, decision)
	End Sub

	Private Shared Function ShouldSuppressExamplesForCurrentSqlRevision(context As ReportBuilderRequestContext,
																		knowledgeSelection As KnowledgeRetrievalSelection) As Boolean
		Return KnowledgeContextPolicies.ShouldSuppressExamplesForCurrentSqlRevision(context, knowledgeSelection)
	End Function

	''' <summary>
	''' The relevance checks each take one ranked knowledge item plus the stage's policy and forward
	''' to KnowledgeRelevance. Only the repair-lesson check also receives the stage name.
	''' </summary>
	Private Shared Function IsRepairLessonRelevantToStage(
			item As KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson),
			context As ReportBuilderRequestContext,
			stageName As String,
			policy As KnowledgeContextPolicy) As Boolean
		Return KnowledgeRelevance.IsRepairLessonRelevantToStage(item, context, stageName, policy)
	End Function

	Private Shared Function IsExampleReportRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport), context As ReportBuilderRequestContext, policy As KnowledgeContextPolicy) As Boolean
		Return KnowledgeRelevance.IsExampleReportRelevantToStage(item, context, policy)
	End Function

	Private Shared Function IsMemoryRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory), context As ReportBuilderRequestContext, policy As KnowledgeContextPolicy) As Boolean
		Return KnowledgeRelevance.IsMemoryRelevantToStage(item, context, policy)
	End Function

	Private Shared Function IsSuccessfulQueryRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery), context As ReportBuilderRequestContext, policy As KnowledgeContextPolicy) As Boolean
		Return KnowledgeRelevance.IsSuccessfulQueryRelevantToStage(item, context, policy)
	End Function

	Private Shared Function IsJoinSkeletonSupportRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery), context As ReportBuilderRequestContext, policy As KnowledgeContextPolicy) As Boolean
		Return KnowledgeRelevance.IsJoinSkeletonSupportRelevantToStage(item, context, policy)
	End Function

	Private Shared Function ExtractKnowledgeFieldTokens(text As String) As HashSet(Of String)
		Return KnowledgeRelevance.ExtractKnowledgeFieldTokens(text)
	End Function

	Private Shared Function BuildFocusedRequestOverlapText(context As ReportBuilderRequestContext) As String
		Return KnowledgeRelevance.BuildFocusedRequestOverlapText(context)
	End Function

	''' <summary>
	''' Planner schema gaps: retry terms are extracted from the planner payload, then appended into
	''' a rebuilt request text for a second schema pass. A grounded clarification can be suppressed
	''' against the schema prompt.
	''' </summary>
	Private Shared Function ExtractPlannerSchemaGapRetryTerms(plannerPayload As QueryPlannerAgentPayload) As List(Of String)
		Return PlannerSchemaGaps.ExtractRetryTerms(plannerPayload)
	End Function

	Private Shared Function BuildPlannerSchemaGapRetryRequest(originalRequest As String, retryTerms As IEnumerable(Of String)) As String
		Return PlannerSchemaGaps.BuildRetryRequest(originalRequest, retryTerms)
	End Function

	Private Shared Function TrySuppressGroundedPlannerClarification(context As ReportBuilderRequestContext,
																	plannerPayload As QueryPlannerAgentPayload,
																	schemaPrompt As String) As String
		Return PlannerSchemaGaps.TrySuppressGroundedClarification(context, plannerPayload, schemaPrompt)
	End Function

	''' <summary>
	''' This generic wrapper passes its type argument explicitly, so it works for any ranked
	''' knowledge item type.
	''' </summary>
	Private Shared Function HasGroundedKnowledgeMatch(Of T)(item As KnowledgeRetrievalRankedItem(Of T)) As Boolean
		Return ReportBuilderKnowledgeTraceService.HasGroundedKnowledgeMatch(Of T)(item)
	End Function

	''' <summary>
	''' Reports whether the connection's stored knowledge profile holds runnable SQL. That means at
	''' least one example report with a non-blank SqlTemplate, or one successful query with
	''' non-blank Sql. A blank connection name returns False before any store is created.
	''' </summary>
	Private Shared Function HasSavedQueryKnowledge(connectionName As String) As Boolean
		If String.IsNullOrWhiteSpace(connectionName) Then
			Return False
		End If

		' A new ConnectionKnowledgeStore loads the profile on every call, and any exception from
		' loading or reading it is swallowed and treated as "no saved knowledge".
		Try
			Dim profile = (New ConnectionKnowledgeStore(connectionName)).LoadProfile()
			If profile Is Nothing Then
				Return False
			End If

			' Null items and null collections are tolerated. A profile whose only entries have
			' blank SQL returns False.
			Return If(profile.ExampleReports, New List(Of KnowledgeExampleReport)()).Any(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SqlTemplate)) OrElse
			   If(profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)()).Any(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Sql))
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Picks the chat model for an agent stage by its display name.
	''' </summary>
	Private Shared Function ResolveStageModel(stageName As String) As String
		' Under Option Compare Text, this match ignores case, so "sql builder agent" selects the
		' same branch as "SQL Builder Agent".
		Select Case stageName
			Case "Intent Agent", "Report Discovery Agent", "Answer Agent", "Schema Answer Agent",
				 "Schema Context Planner Agent", "Schema Lookup Concept Agent", "Query Summary Agent",
				 "Successful Query Summary Agent",
				 "Query Planner Agent", "SQL Builder Agent", "Refusal Review Agent",
				 "SQL Repair Agent"
				Return BridgitModelResolver.ResolveModel(BridgitChatType.ReportBuilder)
			' Any stage name not listed, including an empty name, uses whichever model is
			' configured, not the ReportBuilder chat type's model.
			Case Else
				Return BridgitModelResolver.ResolveAnyConfiguredModel()
		End Select
	End Function

	''' <summary>
	''' The structured-output schemas for each agent come from ReportBuilderAgentSchemaFactory. Each
	''' returned JsonObject describes the JSON payload the matching stage is asked to produce.
	''' </summary>
	Private Shared Function BuildIntentSchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildIntentSchema()
	End Function

	Private Shared Function BuildIntentRecoverySchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildIntentRecoverySchema()
	End Function

	Private Shared Function BuildReportDiscoverySchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildReportDiscoverySchema()
	End Function

	Private Shared Function BuildAnswerSchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildAnswerSchema()
	End Function

	Private Shared Function BuildSuccessfulQuerySummarySchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildSuccessfulQuerySummarySchema()
	End Function

	Private Shared Function BuildSavedExampleCatalogClassificationSchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildSavedExampleCatalogClassificationSchema()
	End Function

	Private Shared Function BuildSchemaLookupConceptSchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildSchemaLookupConceptSchema()
	End Function

	Private Shared Function BuildSchemaLookupRetrievalPlanSchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildSchemaLookupRetrievalPlanSchema()
	End Function

	Private Shared Function BuildPlannerSchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildPlannerSchema()
	End Function

	Private Shared Function BuildSqlBuilderSchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildSqlBuilderSchema()
	End Function

	Private Shared Function BuildRefusalReviewSchema() As JsonObject
		Return ReportBuilderAgentSchemaFactory.BuildRefusalReviewSchema()
	End Function

	''' <summary>
	''' Converts a stage display name into the schema name form used by
	''' ReportBuilderAgentSchemaFactory.
	''' </summary>
	Private Shared Function NormalizeSchemaName(stageName As String) As String
		Return ReportBuilderAgentSchemaFactory.NormalizeSchemaName(stageName)
	End Function

#Region "Retrieved Saved Examples"

	''' <summary>
	''' Friend, unlike most members here, so code outside this class in the same assembly can
	''' normalise saved-example SQL the same way before comparing or reviewing it.
	''' </summary>
	Friend Shared Function NormalizeRetrievedSavedExampleSqlForReview(sql As String) As String
		Return RetrievedSavedExamples.NormalizeSqlForReview(sql)
	End Function

	''' <summary>
	''' Seeds the context with the chosen saved example and its SQL. ShouldAdaptQuery,
	''' ShouldApplySql and IsLastRetrievedSql then read that context to decide whether to adapt, run
	''' or recognise it.
	''' </summary>
	Private Shared Sub SeedRetrievedSavedExampleForAdaptation(context As ReportBuilderRequestContext, selected As SavedExampleQueryCandidate, selectedSql As String)
		RetrievedSavedExamples.SeedForAdaptation(context, selected, selectedSql)
	End Sub

	Private Shared Function ShouldAdaptRetrievedSavedExampleQuery(context As ReportBuilderRequestContext) As Boolean
		Return RetrievedSavedExamples.ShouldAdaptQuery(context)
	End Function

	Private Shared Function ShouldApplyRetrievedSavedExampleSql(context As ReportBuilderRequestContext) As Boolean
		Return RetrievedSavedExamples.ShouldApplySql(context)
	End Function

	Private Shared Function IsParameterizedExampleReportCandidate(candidate As SavedExampleQueryCandidate) As Boolean
		Return RetrievedSavedExamples.IsParameterizedExampleReport(candidate)
	End Function

	Private Shared Sub SaveRetrievedSavedExampleRunContext(context As ReportBuilderRequestContext, candidate As SavedExampleQueryCandidate, sql As String)
		RetrievedSavedExamples.SaveRunContext(context, candidate, sql)
	End Sub

	Private Shared Function IsLastRetrievedSavedExampleSql(context As ReportBuilderRequestContext, sql As String) As Boolean
		Return RetrievedSavedExamples.IsLastRetrievedSql(context, sql)
	End Function

	Private Shared Sub MarkRetrievedSavedExampleRunParameterPrompt(context As ReportBuilderRequestContext)
		RetrievedSavedExamples.MarkRunParameterPrompt(context)
	End Sub

	Private Shared Function HasActiveSavedExampleUnresolvedParameters(context As ReportBuilderRequestContext) As Boolean
		Return False
	End Function

	Private Shared Function TryBuildActiveSavedExampleRunParameterPromptResponse(
			context As ReportBuilderRequestContext,
			responseId As String,
			runSql As String) As ChatResponse
		Return Nothing
	End Function

	''' <summary>
	''' Candidates are built from the connection's knowledge profile by SavedExampleSearch. The
	''' references saved here let later follow-up turns resolve numbered, collective,
	''' active-selection or implicit single picks against those candidates.
	''' </summary>
	Private Shared Function BuildSavedExampleQueryCandidates(profile As ConnectionKnowledgeProfile) As List(Of SavedExampleQueryCandidate)
		Return SavedExampleSearch.BuildCandidates(profile)
	End Function

	Private Shared Sub SaveLastSavedExampleReferences(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate))
		SavedExampleReferences.SaveLastReferences(context, candidates)
	End Sub

	Private Shared Sub SaveLastSavedExampleCategoryReferences(context As ReportBuilderRequestContext, categories As IEnumerable(Of SavedExampleCatalogCategory))
		SavedExampleReferences.SaveLastCategoryReferences(context, categories)
	End Sub

	Private Shared Function ResolveSavedExampleCatalogCategoryCandidates(
			context As ReportBuilderRequestContext,
			candidates As IEnumerable(Of SavedExampleQueryCandidate),
			searchText As String) As List(Of SavedExampleQueryCandidate)
		Return SavedExampleReferences.ResolveCategoryCandidates(context, candidates, searchText)
	End Function

	Private Shared Function HasLastSavedExampleReferences(context As ReportBuilderRequestContext) As Boolean
		Return SavedExampleReferences.HasLastReferences(context)
	End Function

	Private Shared Function HasLastSavedExampleCategoryReferences(context As ReportBuilderRequestContext) As Boolean
		Return SavedExampleReferences.HasLastCategoryReferences(context)
	End Function

	Private Shared Function HasActiveSavedExampleSelectionContext(context As ReportBuilderRequestContext) As Boolean
		Return SavedExampleReferences.HasActiveSelectionContext(context)
	End Function

	Private Shared Function BuildLastSavedExampleReferenceSummary(context As ReportBuilderRequestContext) As String
		Return SavedExampleReferences.BuildLastReferenceSummary(context)
	End Function

	''' <summary>
	''' The Boolean returned by these routing helpers comes from SavedExampleFollowupRouting, which
	''' works on the intent payload passed in for saved-example number references and collective
	''' filters.
	''' </summary>
	Private Shared Function NormalizeSavedExampleNumberReferenceRouting(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
		Return SavedExampleFollowupRouting.NormalizeNumberReference(context, payload)
	End Function

	Private Shared Function NormalizeSavedExampleCollectiveFilterRouting(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
		Return SavedExampleFollowupRouting.NormalizeCollectiveFilter(context, payload)
	End Function

	Private Shared Function ExtractSavedExampleReferenceNumbers(context As ReportBuilderRequestContext) As List(Of Integer)
		Return SavedExampleFollowupRouting.ExtractReferenceNumbers(context)
	End Function

	Private Shared Function ResolveNumberedSavedExampleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
		Return SavedExampleReferences.ResolveNumberedCandidates(context, candidates)
	End Function

	Private Shared Function ResolveCollectiveSavedExampleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
		Return SavedExampleReferences.ResolveCollectiveCandidates(context, candidates)
	End Function

	Private Shared Function ResolveActiveSelectionSavedExampleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
		Return SavedExampleReferences.ResolveActiveSelectionCandidates(context, candidates)
	End Function

	Private Shared Function ResolveImplicitSingleSavedExampleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
		Return SavedExampleReferences.ResolveImplicitSingleCandidates(context, candidates)
	End Function

	''' <summary>
	''' List and search detection, argument extraction and mode normalisation for saved-example
	''' commands all forward to SavedExampleSearch, working from the request context or the given
	''' text.
	''' </summary>
	Private Shared Function IsSavedExamplesListRequest(context As ReportBuilderRequestContext) As Boolean
		Return SavedExampleSearch.IsListRequest(context)
	End Function

	Private Shared Function ExtractSavedExamplesArgument(context As ReportBuilderRequestContext) As String
		Return SavedExampleSearch.ExtractArgument(context)
	End Function

	Private Shared Function NormalizeSavedExampleMode(value As String) As String
		Return SavedExampleSearch.NormalizeMode(value)
	End Function

	Private Shared Function IsSavedExamplesSearchRequest(context As ReportBuilderRequestContext, searchText As String) As Boolean
		Return SavedExampleSearch.IsSearchRequest(context, searchText)
	End Function

#End Region

End Class
