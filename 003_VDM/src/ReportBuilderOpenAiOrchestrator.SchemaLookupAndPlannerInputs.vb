' Gathers the schema-lookup and planner-input helpers for the orchestrator. It derives lookup
' terms from the task decision, or from declared evidence when the decision has none, and decides
' whether a task decision carries a structured schema handoff. It also picks which existing SQL a
' revision should start from and labels that source, and flattens a catalog into numbered column
' candidates. Almost every other member forwards to a shared matching, prompt, resolution or
' planning service, fixing some arguments (such as False or Integer.MaxValue) along the way.
' ResolveCurrentSqlForModification and ResolveCurrentSqlSourceLabel check their SQL sources in the
' same priority order and must be kept in step.
Imports System.Threading

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Prefers the task decision's own lookup terms and broadens them for unresolved planned
    ''' tables. Only when normalization leaves no terms does it build plain terms from the declared
    ''' evidence needs and the unresolved names. A null context or a null term list simply produces
    ''' an empty concept payload, which leads into the fallback path.
    ''' </summary>
    Private Shared Function BuildTaskDecisionSchemaLookupTerms(context As ReportBuilderRequestContext,
                                                               unresolvedPlannedTableNames As IEnumerable(Of String)) As List(Of SchemaLookupTerm)
        ' The raw decision terms are wrapped in a concept payload so the same normalizer used for
        ' concept payloads can process them.
        Dim conceptPayload As New SchemaLookupConceptPayload() With {
            .terms = If(context?.TaskDecision?.schemaLookupTerms, New List(Of SchemaLookupConceptTermPayload)())
        }
        Dim normalizedTerms = ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupTerms(conceptPayload)
        ' A non-empty normalized result ends the method here, so the declared evidence needs are
        ' never mixed into structured decision terms.
        If normalizedTerms.Count > 0 Then
            ' Broadening happens only on the structured path and only when unresolved names were
            ' supplied; the sequence is materialized with ToList because the service takes a list.
            If unresolvedPlannedTableNames IsNot Nothing Then
                normalizedTerms = ReportBuilderSchemaLookupMatchingService.BroadenUnresolvedPlannedTableLookupTerms(normalizedTerms, unresolvedPlannedTableNames.ToList())
            End If
            Return normalizedTerms
        End If

        ' The order of these AddRange calls matters, because Distinct keeps the first spelling it
        ' meets and Take(40) cuts after de-duplication. Example: Tables holding "Orders" and
        ' unresolved names holding " orders " yield a single term, "Orders".
        Dim fallbackValues As New List(Of String)()
        ' Each evidence list may be null on its own and is replaced by an empty list, so one
        ' missing category does not drop the others.
        If context?.DeclaredEvidenceNeeds IsNot Nothing Then
            fallbackValues.AddRange(If(context.DeclaredEvidenceNeeds.Tables, New List(Of String)()))
            fallbackValues.AddRange(If(context.DeclaredEvidenceNeeds.Fields, New List(Of String)()))
            fallbackValues.AddRange(If(context.DeclaredEvidenceNeeds.Outputs, New List(Of String)()))
            fallbackValues.AddRange(If(context.DeclaredEvidenceNeeds.Filters, New List(Of String)()))
            fallbackValues.AddRange(If(context.DeclaredEvidenceNeeds.Joins, New List(Of String)()))
            fallbackValues.AddRange(If(context.DeclaredEvidenceNeeds.CurrentSqlDependencies, New List(Of String)()))
        End If
        ' Unresolved planned table names come last, so they are the first values lost when more
        ' than 40 distinct values exist.
        fallbackValues.AddRange(If(unresolvedPlannedTableNames, Enumerable.Empty(Of String)()))

        ' Blank values are dropped, the rest are trimmed and de-duplicated case-insensitively, and
        ' at most 40 survive. Each survivor becomes an optional exact-match term whose only
        ' variant is itself. With no usable values the result is an empty list.
        Return fallbackValues.
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(40).
            Select(Function(value) New SchemaLookupTerm() With {
                .Term = value,
                .Variants = New List(Of String) From {value},
                .MatchScope = "any",
                .Required = False,
                .MatchClass = "exact"
            }).
            ToList()
    End Function

    ''' <summary>
    ''' Reports whether the task decision hands over schema intent in a structured form. Any
    ''' non-blank entry in a table, term or evidence list is enough. With all lists empty, the
    ''' answer is still True except for one specific concept/mixed shape, checked at the end. A null
    ''' context or decision gives False.
    ''' </summary>
    Private Shared Function HasStructuredTaskDecisionSchemaHandoff(context As ReportBuilderRequestContext) As Boolean
        Dim decision = context?.TaskDecision
        If decision Is Nothing Then Return False

        If If(decision.schemaTableNames, New List(Of String)()).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then Return True
        ' A lookup term counts only through its term text, so null items and items with blank text
        ' are ignored even if they carry other data.
        If If(decision.schemaLookupTerms, New List(Of SchemaLookupConceptTermPayload)()).Any(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.term)) Then Return True
        If If(decision.evidenceTables, New List(Of String)()).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then Return True
        If If(decision.evidenceFields, New List(Of String)()).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then Return True
        If If(decision.evidenceOutputs, New List(Of String)()).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then Return True
        If If(decision.evidenceFilters, New List(Of String)()).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then Return True
        If If(decision.evidenceJoins, New List(Of String)()).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then Return True
        If If(decision.evidenceCurrentSqlDependencies, New List(Of String)()).Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then Return True

        ' The retrieval mode and result kind are trimmed and compared case-insensitively. Example:
        ' mode " Concept ", kind "MIXED", both include flags False and an empty column selection
        ' mode give False. Setting either flag, or any other mode or kind, falls through to True.
        If String.Equals(If(decision.schemaRetrievalMode, "").Trim(), "concept", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(If(decision.schemaRequestedResultKind, "").Trim(), "mixed", StringComparison.OrdinalIgnoreCase) AndAlso
           Not decision.schemaIncludeColumns AndAlso
           Not decision.schemaIncludeRelationships Then
            ' In that exact shape, only a non-blank column selection mode makes the decision count
            ' as structured.
            Return Not String.IsNullOrWhiteSpace(decision.schemaColumnSelectionMode)
        End If

        ' Reached with every list empty, so a decision whose fields are all blank or default still
        ' returns True here.
        Return True
    End Function

    ''' <summary>
    ''' This and the following thin wrappers forward unchanged to the shared services, keeping the
    ''' service calls behind class-private names.
    ''' </summary>
    Private Shared Function NormalizeSchemaLookupMatchScope(value As String) As String
        Return ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchScope(value)
    End Function

    Friend Shared Function BuildSchemaLookupConceptBootstrap() As String
        Return ReportBuilderSchemaLookupPromptService.BuildConceptBootstrap()
    End Function

    ''' <summary>
    ''' Integer.MaxValue is supplied as the final argument, the same value the other prompt builders
    ''' in this class pass to the prompt service.
    ''' </summary>
    Private Shared Function BuildSchemaLookupConceptInput(context As ReportBuilderRequestContext, effectiveTaskRequest As String, unresolvedPlannedTableNames As List(Of String)) As String
        Return ReportBuilderSchemaLookupPromptService.BuildConceptInput(context, effectiveTaskRequest, unresolvedPlannedTableNames, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' This is the only instance member in this part of the class: it hands Me to the planning
    ''' service. ConfigureAwait(False) lets the continuation run without the captured
    ''' synchronization context.
    ''' </summary>
    Private Async Function BuildSchemaLookupRetrievalPlanAsync(context As ReportBuilderRequestContext, effectiveTaskRequest As String, cancellationToken As CancellationToken) As Task(Of SchemaLookupRetrievalPlanPayload)
        Return Await ReportBuilderSchemaPlanningService.BuildRetrievalPlanAsync(
            context,
            Me,
            effectiveTaskRequest,
            cancellationToken).ConfigureAwait(False)
    End Function

    Friend Shared Function BuildSchemaLookupRetrievalPlanBootstrap() As String
        Return ReportBuilderSchemaLookupPromptService.BuildRetrievalPlanBootstrap()
    End Function

    ''' <summary>
    ''' The current SQL is resolved once and passed both as text and as its read-only check, so the
    ''' prompt and the flag always describe the same SQL. The working-context block is labelled for
    ''' the schema context planner.
    ''' </summary>
    Private Shared Function BuildSchemaLookupRetrievalPlanInput(context As ReportBuilderRequestContext, effectiveTaskRequest As String) As String
        Dim currentSql = ResolveCurrentSqlForModification(context)
        Dim workingContext = BuildWorkingContextPrompt(context, "Schema Context Planner Agent")
        Return ReportBuilderSchemaLookupPromptService.BuildRetrievalPlanInput(context, effectiveTaskRequest, currentSql, LooksLikeReadOnlySql(currentSql), workingContext)
    End Function

    ''' <summary>
    ''' This is a Sub, so any normalization has to be applied to the passed plan object. An omitted
    ''' task request is sent as an empty string, and the service always receives False for its last
    ''' argument.
    ''' </summary>
    Private Shared Sub NormalizeSchemaLookupRetrievalPlan(plan As SchemaLookupRetrievalPlanPayload, Optional effectiveTaskRequest As String = "")
        ReportBuilderSchemaLookupPromptService.NormalizeRetrievalPlan(plan, effectiveTaskRequest, False)
    End Sub

    Private Shared Function ExtractSchemaLookupTokens(value As String) As List(Of String)
        Return ReportBuilderSchemaLookupMatchingService.ExtractSchemaLookupTokens(value)
    End Function

    Private Shared Function ExtractSchemaTextTokens(value As String) As List(Of String)
        Return ReportBuilderSchemaLookupMatchingService.ExtractSchemaTextTokens(value)
    End Function

    Private Shared Function BuildSchemaLookupTextProfile(value As String) As SchemaLookupTextProfile
        Return ReportBuilderSchemaLookupMatchingService.BuildSchemaLookupTextProfile(value)
    End Function

    Private Shared Function ResolveSchemaTermMatchStrength(lookupTerm As SchemaLookupTerm,
                                                           candidateProfile As SchemaLookupTextProfile) As Integer
        Return ReportBuilderSchemaLookupMatchingService.ResolveSchemaTermMatchStrength(lookupTerm, candidateProfile)
    End Function

    Private Shared Function NormalizeSchemaLookupSeparatorless(value As String) As String
        Return ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupSeparatorless(value)
    End Function

    Private Shared Function ResolveExplicitSchemaLookupTables(catalog As ReportBuilderSchemaCatalog,
                                                              effectiveTaskRequest As String) As List(Of ReportBuilderSchemaTableMetadata)
        Return SchemaLookupResolution.ResolveExplicitTables(catalog, effectiveTaskRequest)
    End Function

    Private Shared Function ResolveSchemaLookupObjectMatches(catalog As ReportBuilderSchemaCatalog,
                                                             effectiveTaskRequest As String,
                                                             plan As SchemaLookupRetrievalPlanPayload) As List(Of SchemaLookupObjectMatch)
        ' The match list and the match count below receive identical arguments, including False,
        ' so a count reported alongside the list comes from the same inputs.
        Return SchemaLookupResolution.ResolveObjectMatches(catalog, effectiveTaskRequest, plan, False)
    End Function

    Private Shared Function ResolveSchemaLookupObjectMatchCount(catalog As ReportBuilderSchemaCatalog,
                                                                effectiveTaskRequest As String,
                                                                plan As SchemaLookupRetrievalPlanPayload) As Integer
        Return SchemaLookupResolution.CountObjectMatches(catalog, effectiveTaskRequest, plan, False)
    End Function

    Private Shared Function ShouldForceSchemaObjectLookup(effectiveTaskRequest As String,
                                                          plan As SchemaLookupRetrievalPlanPayload) As Boolean
        ' False is passed here as well, matching the resolution and count calls above.
        Return SchemaLookupResolution.ShouldForceObjectLookup(effectiveTaskRequest, plan, False)
    End Function

    Private Shared Function ExtractSchemaObjectLookupHints(value As String) As HashSet(Of String)
        Return SchemaLookupResolution.ExtractObjectLookupHints(value)
    End Function

    Private Shared Function ResolveSchemaLookupPlanTables(catalog As ReportBuilderSchemaCatalog,
                                                          plan As SchemaLookupRetrievalPlanPayload) As List(Of ReportBuilderSchemaTableMetadata)
        Return SchemaLookupResolution.ResolvePlanTables(catalog, plan)
    End Function

    Private Shared Function ResolveSchemaLookupTermTables(catalog As ReportBuilderSchemaCatalog,
                                                          lookupTerms As List(Of SchemaLookupTerm)) As List(Of ReportBuilderSchemaTableMetadata)
        Return SchemaLookupResolution.ResolveTermTables(catalog, lookupTerms)
    End Function

    Private Shared Function ResolveSchemaLookupTermTableCount(catalog As ReportBuilderSchemaCatalog,
                                                              lookupTerms As List(Of SchemaLookupTerm)) As Integer
        Return SchemaLookupResolution.CountTermTables(catalog, lookupTerms)
    End Function

    Private Shared Function RequestsSchemaTableNameResults(plan As SchemaLookupRetrievalPlanPayload) As Boolean
        Return ReportBuilderSchemaLookupResolutionService.RequestsTableNameResults(plan)
    End Function

    Private Shared Function ShouldIncludeSchemaLookupRelationships(plan As SchemaLookupRetrievalPlanPayload) As Boolean
        Return ReportBuilderSchemaLookupResolutionService.ShouldIncludeRelationships(plan)
    End Function

    Private Shared Function ShouldIncludeSchemaLookupColumns(plan As SchemaLookupRetrievalPlanPayload,
                                                             includeRelationships As Boolean) As Boolean
        Return ReportBuilderSchemaLookupResolutionService.ShouldIncludeColumns(plan, includeRelationships)
    End Function

    Private Shared Function SelectJoinRulesForTables(connectionName As String,
                                                     tables As IEnumerable(Of ReportBuilderSchemaTableMetadata)) As List(Of KnowledgeJoinRule)
        Return SchemaLookupResolution.SelectJoinRulesForTables(connectionName, tables)
    End Function

    Private Shared Function GetSchemaTableLookupAliases(table As ReportBuilderSchemaTableMetadata) As List(Of String)
        Return SchemaLookupResolution.GetTableLookupAliases(table)
    End Function

    Private Shared Function IsSchemaLookupStopWord(token As String) As Boolean
        Return ReportBuilderSchemaLookupMatchingService.IsSchemaLookupStopWord(token)
    End Function

    ''' <summary>
    ''' Flattens the catalog into one candidate per column. Tables are sorted by Key and columns by
    ''' Name, case-insensitively, and null entries are skipped, so the same catalog always yields
    ''' the same row IDs whatever order its lists arrive in. A null catalog or column-less tables
    ''' contribute nothing.
    ''' </summary>
    Private Shared Function BuildSchemaLookupCandidates(catalog As ReportBuilderSchemaCatalog) As List(Of SchemaLookupCandidate)
        Dim candidates As New List(Of SchemaLookupCandidate)()
        Dim index As Integer = 0

        For Each table In (If(catalog?.Tables, New List(Of ReportBuilderSchemaTableMetadata)())).
                Where(Function(item) item IsNot Nothing).
                OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
            For Each column In (If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)())).
                    Where(Function(item) item IsNot Nothing).
                    OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
                ' The counter runs across all tables, not per table, and starts at 1, so the first
                ' column overall is C000001 and the twelfth is C000012. Past 999999 the "000000"
                ' format simply shows more digits.
                index += 1
                candidates.Add(New SchemaLookupCandidate() With {
                    .RowId = $"C{index:000000}",
                    .TableName = table.Key,
                    .ColumnName = column.Name,
                    .DataType = column.DataType,
                    .Description = column.Description
                })
            Next
        Next

        Return candidates
    End Function

    ''' <summary>
    ''' retrievalMode is compared case-insensitively but not trimmed, unlike the trimmed
    ''' schemaRetrievalMode check in the handoff test, so padded values do not match here.
    ''' </summary>
    Private Shared Function IsSchemaTableInventoryPlan(plan As SchemaLookupRetrievalPlanPayload) As Boolean
        Return plan IsNot Nothing AndAlso
               String.Equals(plan.retrievalMode, "table_inventory", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsSchemaLookupConceptPlan(plan As SchemaLookupRetrievalPlanPayload) As Boolean
        Return plan IsNot Nothing AndAlso
               String.Equals(plan.retrievalMode, "concept", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function BuildSchemaTableInventoryPrompt(context As ReportBuilderRequestContext,
                                                            effectiveTaskRequest As String,
                                                            catalog As ReportBuilderSchemaCatalog,
                                                            plan As SchemaLookupRetrievalPlanPayload) As String
        ' The include-columns flag comes from the plan and is False when the plan is null. Both
        ' numeric arguments are Integer.MaxValue.
        Return ReportBuilderSchemaLookupPromptService.BuildTableInventoryPrompt(context, effectiveTaskRequest, catalog, Integer.MaxValue, Integer.MaxValue, If(plan?.includeColumns, False))
    End Function

    Private Shared Function BuildSchemaTableNameLookupPrompt(context As ReportBuilderRequestContext,
                                                             effectiveTaskRequest As String,
                                                             catalog As ReportBuilderSchemaCatalog,
                                                             matchedTables As List(Of ReportBuilderSchemaTableMetadata),
                                                             totalMatchedObjectCount As Integer) As String
        ' The total matched object count is forwarded separately from the matched table list, so
        ' the prompt can state a total that differs from the number of tables listed.
        Return ReportBuilderSchemaLookupPromptService.BuildTableNameLookupPrompt(context, effectiveTaskRequest, catalog, matchedTables, totalMatchedObjectCount, Integer.MaxValue)
    End Function

    Private Shared Function BuildExplicitTableSchemaLookupPrompt(context As ReportBuilderRequestContext,
                                                                 effectiveTaskRequest As String,
                                                                 catalog As ReportBuilderSchemaCatalog,
                                                                 explicitTables As List(Of ReportBuilderSchemaTableMetadata),
                                                                 includeColumns As Boolean,
                                                                 relationshipRules As List(Of KnowledgeJoinRule),
                                                                 Optional objectMatches As List(Of SchemaLookupObjectMatch) = Nothing) As String
        Return ReportBuilderSchemaLookupPromptService.BuildExplicitTableLookupPrompt(context, effectiveTaskRequest, catalog, explicitTables, includeColumns, relationshipRules, Integer.MaxValue, objectMatches)
    End Function

    Private Shared Function BuildSchemaColumnTypeSummary(column As ReportBuilderSchemaColumnMetadata) As String
        Return ReportBuilderSchemaLookupPromptService.BuildColumnTypeSummary(column)
    End Function

    Private Shared Function BuildSchemaColumnDescriptionSuffix(column As ReportBuilderSchemaColumnMetadata) As String
        Return ReportBuilderSchemaLookupPromptService.BuildColumnDescriptionSuffix(column, Integer.MaxValue)
    End Function

    Private Shared Function BuildSchemaLookupResultPrompt(context As ReportBuilderRequestContext,
                                                          effectiveTaskRequest As String,
                                                          catalog As ReportBuilderSchemaCatalog,
                                                          candidateCount As Integer,
                                                          matches As List(Of SchemaLookupResolvedMatch)) As String
        ' The candidate count is passed as given; it is not recomputed from the matches list.
        Return ReportBuilderSchemaLookupPromptService.BuildResultPrompt(context, effectiveTaskRequest, catalog, candidateCount, matches, Integer.MaxValue)
    End Function

    Private Shared Function NormalizeLookupLine(value As String) As String
        Return ReportBuilderSchemaLookupPromptService.NormalizeLookupLine(value)
    End Function

    Private Shared Function BuildMatchedOwnerTableSchemaResultPrompt(context As ReportBuilderRequestContext,
                                                                     effectiveTaskRequest As String,
                                                                     catalog As ReportBuilderSchemaCatalog,
                                                                     candidateCount As Integer,
                                                                     matches As List(Of SchemaLookupResolvedMatch)) As String
        Return ReportBuilderSchemaLookupPromptService.BuildOwnerTableResultPrompt(context, effectiveTaskRequest, catalog, candidateCount, matches, Integer.MaxValue)
    End Function

    Friend Shared Function BuildMemoryAnswerBootstrap() As String
        ' The five instruction lines are joined with CRLF into one bootstrap string. The last line
        ' fixes the reply for an empty or inconclusive memory context.
        Return String.Join(vbCrLf, {
            "Answer the user's memory-recall question using only the retrieved saved memory context provided in the current turn data.",
            "Write the answer field as clean Markdown. Use bullets for memory lists and short paragraphs for simple answers.",
            "Do not invent facts that are not supported by the retrieved memory context.",
            "Respond naturally and conversationally instead of echoing the raw saved memory text unless the user explicitly asks for the exact stored wording.",
            "If the retrieved memory context is empty or inconclusive, say that no matching saved memory was found."
        })
    End Function

    Private Shared Function BuildAnswerInput(context As ReportBuilderRequestContext,
                                             intentSummary As String,
                                             schemaSummary As String,
                                             usesSchema As Boolean) As String
        Return AgentInputs.BuildAnswerInput(context, intentSummary, schemaSummary, usesSchema)
    End Function

    Private Shared Function BuildMemoryAnswerInput(context As ReportBuilderRequestContext,
                                                   memoryContext As String) As String
        Return AgentInputs.BuildMemoryAnswerInput(context, memoryContext)
    End Function

    Friend Shared Function BuildPlannerBootstrap(useKnowledgeOverride As Boolean) As String
        ' The knowledge override flag only selects which planner prompt the catalog returns;
        ' nothing else is built here.
        Return ReportBuilderPromptCatalog.QueryPlannerAgent(useKnowledgeOverride)
    End Function

    Private Shared Function BuildPlannerInput(context As ReportBuilderRequestContext,
                                              intentSummary As String,
                                              schemaSummary As String) As String
        Return AgentInputs.BuildPlannerInput(context, intentSummary, schemaSummary)
    End Function

    ''' <summary>
    ''' The narrow revision path needs a trimmed, case-insensitive QueryAction of "modify_current"
    ''' and resolved current SQL that passes the read-only check. A null context or any other action
    ''' gives False.
    ''' </summary>
    Private Shared Function ShouldUseNarrowCurrentSqlRevisionPath(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then Return False
        If Not String.Equals(If(context.QueryAction, "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) Then Return False
        ' The check runs on whichever source ResolveCurrentSqlForModification picks, which can be
        ' pending-unbounded, opened-report or conversation SQL.
        Return LooksLikeReadOnlySql(ResolveCurrentSqlForModification(context))
    End Function

    ''' <summary>
    ''' The intent payload can only veto the narrow path, never force it. A required schema lookup
    ''' aimed at a "schema_object" correction turns it off; anything else, including a null payload,
    ''' defers to the context-only overload.
    ''' </summary>
    Private Shared Function ShouldUseNarrowCurrentSqlRevisionPath(context As ReportBuilderRequestContext,
                                                                  intentPayload As IntentAgentPayload) As Boolean
        If intentPayload IsNot Nothing AndAlso
           intentPayload.requiresSchemaLookup AndAlso
           String.Equals(If(intentPayload.userCorrectionTarget, "").Trim(), "schema_object", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return ShouldUseNarrowCurrentSqlRevisionPath(context)
    End Function

    Private Shared Function DetectCurrentSqlProjectionChallenge(context As ReportBuilderRequestContext) As List(Of Object)
        Return SqlRevisionSafety.DetectCurrentSqlProjectionChallenge(context)
    End Function

    Private Shared Function ExtractSqlProjections(sql As String) As List(Of SqlProjectionInfo)
        Return SqlProjections.Extract(sql)
    End Function
    Private Shared Function NormalizeSqlProjectionText(value As String) As String
        Return SqlProjections.NormalizeText(value)
    End Function

    ''' <summary>
    ''' Picks the SQL a modification should start from, in priority order. First comes pending
    ''' unbounded SQL, but only during an "add_filters" pending action. Next comes the opened
    ''' report's SQL, and last the existing conversation SQL. The first two are used only when they
    ''' pass the read-only check and are returned trimmed. A null context gives an empty string.
    ''' </summary>
    Private Shared Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""
        If String.Equals(If(context.PendingUnboundedAction, "").Trim(), "add_filters", StringComparison.OrdinalIgnoreCase) Then
            Dim pendingUnboundedSql = ResolvePendingUnboundedRunSql(context)
            ' If the pending SQL fails the read-only check, the method falls through to the opened
            ' report instead of returning it.
            If LooksLikeReadOnlySql(pendingUnboundedSql) Then
                Return pendingUnboundedSql.Trim()
            End If
        End If

        If LooksLikeReadOnlySql(context.CurrentOpenedReportSql) Then
            Return context.CurrentOpenedReportSql.Trim()
        End If

        ' Conversation SQL is returned as resolved, without the read-only check or trimming
        ' applied to the other two sources.
        Return ResolveExistingConversationSql(context)
    End Function

    ''' <summary>
    ''' Names the source ResolveCurrentSqlForModification would use, by checking in the same order.
    ''' Example: an opened report with read-only SQL and no pending "add_filters" action gives
    ''' "opened-report".
    ''' </summary>
    Private Shared Function ResolveCurrentSqlSourceLabel(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return "none"
        If String.Equals(If(context.PendingUnboundedAction, "").Trim(), "add_filters", StringComparison.OrdinalIgnoreCase) AndAlso
           LooksLikeReadOnlySql(ResolvePendingUnboundedRunSql(context)) Then
            Return "pending-unbounded"
        End If
        If LooksLikeReadOnlySql(context.CurrentOpenedReportSql) Then Return "opened-report"
        ' Unlike the resolver, this label requires conversation SQL to pass the read-only check.
        ' Conversation SQL that fails it is still returned by the resolver but labelled "none".
        If LooksLikeReadOnlySql(ResolveExistingConversationSql(context)) Then Return "conversation"
        Return "none"
    End Function

    Private Shared Function BuildCurrentSqlRevisionPlan(context As ReportBuilderRequestContext,
                                                        intentSummary As String) As QueryPlannerAgentPayload
        ' The revision plan is built from context and the intent summary alone; it has no schema
        ' summary input, unlike BuildPlannerInput.
        Return AgentInputs.BuildCurrentSqlRevisionPlan(context, intentSummary)
    End Function
End Class
