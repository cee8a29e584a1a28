' Plans which saved report knowledge to search for on a turn, and renders that plan as prompt
' text. It also holds the routing checks that read an intent agent payload.
' PlanReportKnowledgeRetrievalAsync calls the retrieval agent, passes its reply through
' NormalizeReportKnowledgeRetrievalPlan and logs the result;
' BuildReportKnowledgeRetrievalPlanContext turns a plan into a text block. The remaining checks
' return a Boolean, an empty string or an empty list when nothing applies, and a reason text
' otherwise. The schema lookup and current SQL revision members forward to other services. Option
' Compare Text makes the file's `=`, `<>` and Select Case string comparisons case-insensitive.
Option Compare Text

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Turns a plan into a prompt block. It returns an empty string when the plan is Nothing or has
    ''' neither searches nor opened-report evidence requests, so an empty plan adds no text.
    ''' </summary>
    Private Shared Function BuildReportKnowledgeRetrievalPlanContext(plan As ReportKnowledgeRetrievalPlanPayload) As String
        If plan Is Nothing Then
            Return ""
        End If

        Dim hasSearches As Boolean = plan.searches IsNot Nothing AndAlso plan.searches.Count > 0
        Dim hasOpenedEvidenceRequests As Boolean = plan.openedReportEvidenceRequests IsNot Nothing AndAlso plan.openedReportEvidenceRequests.Count > 0
        If Not hasSearches AndAlso Not hasOpenedEvidenceRequests Then
            Return ""
        End If

        ' The header and instruction line appear whenever at least one search or request exists. A
        ' null schemaRole is shown as "primary" and a null reason as an empty value.
        Dim lines As New List(Of String) From {
            "MODEL-SHAPED REPORT KNOWLEDGE RETRIEVAL PLAN",
            $"- schemaRole={If(plan.schemaRole, "primary")}",
            $"- reason={If(plan.reason, "")}",
            "- The local host executed these searches safely. Use the resulting candidate manifest when selecting evidence and routing the turn."
        }
        ' Null lists are swapped for empty ones so the loops can run. Each search becomes one line
        ' with its concepts joined by ", ", for example "requiredConcepts=revenue, region".
        For Each search In If(plan.searches, New List(Of ReportKnowledgeLaneSearchPayload))
            lines.Add($"- lane={search.lane}; searchText={search.searchText}; requiredConcepts={String.Join(", ", If(search.requiredConcepts, New List(Of String)))}; purpose={search.purpose}")
        Next

        ' Each opened-report request becomes one line, and its exact references are joined the
        ' same way.
        For Each request In If(plan.openedReportEvidenceRequests, New List(Of OpenedReportEvidenceRequestPayload))
            lines.Add($"- openedReportSection={request.section}; exactReferences={String.Join(", ", If(request.exactReferences, New List(Of String)))}; purpose={request.purpose}")
        Next

        ' Lines are joined with CRLF, and the outer Trim removes only leading and trailing
        ' whitespace from the whole block.
        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Runs one stateless agent call: it reads the retrieval instructions, builds the input from
    ''' the context, calls the agent against the plan schema, normalizes the reply and logs the
    ''' counts.
    ''' </summary>
    Private Async Function PlanReportKnowledgeRetrievalAsync(
        context As ReportBuilderRequestContext,
        cancellationToken As Threading.CancellationToken
    ) As Task(Of ReportKnowledgeRetrievalPlanPayload)
        Dim instructions As String = ReportBuilderPromptCatalog.ReportKnowledgeRetrievalAgent()
        Dim input As String = BuildReportKnowledgeRetrievalPlanningInput(context)
        ' Blank input skips the agent call and returns a bare plan whose role is "primary".
        If String.IsNullOrWhiteSpace(input) Then
            Return New ReportKnowledgeRetrievalPlanPayload With {.schemaRole = "primary"}
        End If

        ' The logged sizes are String.Length values, so they count characters.
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.knowledge_retrieval_plan_started", New With {
            .instructionBytes = instructions.Length,
            .inputBytes = input.Length
        }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())

        ' The stage uses the model resolved for "Intent Agent". usePreviousResponse:=False and
        ' storeResponse:=False keep the call from chaining to or being kept for other turns. The
        ' `?.` yields Nothing when no result comes back, and normalization accepts that.
        Dim payload As ReportKnowledgeRetrievalPlanPayload = (Await InvokeAgentAsync(Of ReportKnowledgeRetrievalPlanPayload)(
            context.ChatId,
            "Report Knowledge Retrieval Agent",
            "report-knowledge-retrieval",
            ResolveStageModel("Intent Agent"),
            instructions,
            input,
            ReportBuilderAgentSchemaFactory.BuildReportKnowledgeRetrievalPlanSchema(),
            cancellationToken,
            usePreviousResponse:=False,
            storeResponse:=False).ConfigureAwait(False))?.Payload
        ' Every later count reads the normalized plan, so the logged values match what callers
        ' receive.
        Dim normalized As ReportKnowledgeRetrievalPlanPayload = NormalizeReportKnowledgeRetrievalPlan(payload)
        Dim searchCount As Integer = normalized.searches.Count
        ' The evidence request list is guarded with an empty list before counting.
        Dim evidenceRequestCount As Integer = If(normalized.openedReportEvidenceRequests, New List(Of OpenedReportEvidenceRequestPayload)).Count
        Dim expandCount As Integer = normalized.searches.Where(Function(search) String.Equals(search.lane, "expand_question", StringComparison.OrdinalIgnoreCase)).Count()
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.knowledge_retrieval_plan_completed", New With {
            .schemaRole = normalized.schemaRole,
            .searchCount = searchCount,
            .openedReportEvidenceRequestCount = evidenceRequestCount,
            .expandQuestionSearchCount = expandCount,
            .reason = normalized.reason
        }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
        Return normalized
    End Function

    ''' <summary>
    ''' Builds a fresh plan from the model reply and never changes the input. It keeps only the
    ''' allowed roles and lanes, drops blank or duplicate searches, and caps list sizes.
    ''' </summary>
    Private Shared Function NormalizeReportKnowledgeRetrievalPlan(plan As ReportKnowledgeRetrievalPlanPayload) As ReportKnowledgeRetrievalPlanPayload
        ' A Nothing plan or a null role becomes "primary" after trimming and lowercasing. The
        ' reason is passed to TrimForPrompt with a limit of 600.
        Dim normalized As New ReportKnowledgeRetrievalPlanPayload With {
            .schemaRole = If(plan?.schemaRole, "primary").Trim().ToLowerInvariant(),
            .reason = TrimForPrompt(If(plan?.reason, ""), 600)
        }
        ' Any role outside the four allowed values, including an empty one, falls back to
        ' "primary". For example, " Validate " becomes "validate" and is kept, while "secondary"
        ' becomes "primary".
        Dim allowedRoles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"primary", "validate", "expand", "not_needed"}
        If Not allowedRoles.Contains(normalized.schemaRole) Then
            normalized.schemaRole = "primary"
        End If

        ' Searches are taken in the order the model gave them, so earlier entries win the caps
        ' below. Null entries are skipped.
        For Each sourceSearch In If(plan?.searches, New List(Of ReportKnowledgeLaneSearchPayload))
            If sourceSearch Is Nothing Then
                Continue For
            End If
            ' Only the example_report and successful_query lanes survive. Any other lane,
            ' including an empty one, is dropped.
            Dim lane As String = If(sourceSearch.lane, "").Trim().ToLowerInvariant()
            If lane <> "example_report" AndAlso lane <> "successful_query" Then
                Continue For
            End If

            ' The search text is limited to 1200 through TrimForPrompt, and a blank result drops
            ' the search.
            Dim searchText As String = TrimForPrompt(If(sourceSearch.searchText, ""), 1200)
            If String.IsNullOrWhiteSpace(searchText) Then
                Continue For
            End If

            ' Each lane holds at most two searches, and a search text already used in any lane,
            ' compared case-insensitively, is dropped. For example, three example_report searches
            ' followed by two successful_query searches keep the first two of each, and the third
            ' example_report is skipped.
            Dim alreadyHasLane As Integer = normalized.searches.Where(Function(search) String.Equals(search.lane, lane, StringComparison.OrdinalIgnoreCase)).Count()
            If alreadyHasLane >= 2 OrElse normalized.searches.Any(Function(search) String.Equals(search.searchText, searchText, StringComparison.OrdinalIgnoreCase)) Then
                Continue For
            End If

            ' Required concepts are cleaned in order: blanks are removed, each is trimmed and
            ' limited to 160 through TrimForPrompt, case-insensitive duplicates are removed, and
            ' at most 12 are kept. The purpose is limited to 400.
            normalized.searches.Add(New ReportKnowledgeLaneSearchPayload With {
                .lane = lane,
                .searchText = searchText,
                .requiredConcepts = If(sourceSearch.requiredConcepts, New List(Of String)).
                    Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                    Select(Function(value) TrimForPrompt(value.Trim(), 160)).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    Take(12).
                    ToList(),
                .purpose = TrimForPrompt(If(sourceSearch.purpose, ""), 400)
            })
            ' The total cap of four searches, together with the per-lane cap of two, means a full
            ' plan holds two searches from each lane.
            If normalized.searches.Count >= 4 Then
                Exit For
            End If
        Next

        ' Opened-report evidence requests are normalized by their own service, separately from the
        ' search loop, and that service also receives Nothing when the plan is Nothing.
        normalized.openedReportEvidenceRequests = ReportBuilderOpenedReportEvidenceService.NormalizeRequests(plan?.openedReportEvidenceRequests)
        Return normalized
    End Function

    ''' <summary>
    ''' Decides whether report knowledge coordination applies to a turn. It returns False when the
    ''' payload is Nothing, or when a memory, successful-query or rejected-query feedback action is
    ''' anything other than "none".
    ''' </summary>
    Private Shared Function ShouldCoordinateReportKnowledge(payload As IntentAgentPayload, resolvedIntent As String) As Boolean
        If payload Is Nothing Then
            Return False
        End If
        ' A null action counts as "none". Non-null values are compared untrimmed, so " none" does
        ' not equal "none".
        If Not String.Equals(If(payload.memoryAction, "none"), "none", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(payload.successfulQueryFeedbackAction, "none"), "none", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(payload.rejectedQueryFeedbackAction, "none"), "none", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' The empty branch for "none" and "build_new" lets checking continue; any other query
        ' action stops here with False.
        Select Case If(payload.queryAction, "none").Trim().ToLowerInvariant()
            Case "none", "build_new"
            Case Else
                Return False
        End Select
        ' Catalog requests and saved report review or run requests never coordinate knowledge.
        Select Case If(payload.requestKind, "").Trim().ToLowerInvariant()
            Case "knowledge_catalog", "saved_report_review", "saved_report_run"
                Return False
        End Select

        ' A query intent needs "build_new", so a query intent with queryAction "none" gives False.
        ' The schema and answer intents give True, and every other intent gives False.
        If String.Equals(resolvedIntent, "query", StringComparison.OrdinalIgnoreCase) Then
            Return String.Equals(payload.queryAction, "build_new", StringComparison.OrdinalIgnoreCase)
        End If
        Return String.Equals(resolvedIntent, "schema", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(resolvedIntent, "answer", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Lists the ways an intent result breaks the voice handoff contract. Checks run only for a
    ''' voice handoff whose envelope asks for modify_current_query while current SQL exists;
    ''' otherwise the list is empty, and an empty list means no mismatch.
    ''' </summary>
    Private Shared Function BuildVoiceIntentContractMismatch(
        context As ReportBuilderRequestContext,
        payload As IntentAgentPayload,
        resolvedIntent As String
    ) As List(Of String)
        Dim mismatches As New List(Of String)()
        If context Is Nothing OrElse Not context.IsVoiceWorkflowHandoff OrElse context.TurnEnvelope Is Nothing Then
            Return mismatches
        End If
        If Not String.Equals(context.TurnEnvelope.WorkflowAction, "modify_current_query", StringComparison.OrdinalIgnoreCase) Then
            Return mismatches
        End If
        If String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)) Then
            Return mismatches
        End If

        ' A Nothing payload is itself reported as a mismatch, and the later code reads the payload
        ' only through `?.`.
        If payload Is Nothing OrElse Not String.Equals(If(payload.queryAction, ""), "modify_current", StringComparison.OrdinalIgnoreCase) Then
            mismatches.Add("workflowAction=modify_current_query requires queryAction=modify_current while current SQL exists")
        End If
        If Not String.Equals(If(resolvedIntent, ""), "query", StringComparison.OrdinalIgnoreCase) Then
            mismatches.Add("workflowAction=modify_current_query requires resolved intent=query")
        End If

        ' Declared dependencies are trimmed, blanks are removed, and they are matched
        ' case-insensitively.
        Dim selectedDependencies As HashSet(Of String) = New HashSet(Of String)(
            If(payload?.evidenceCurrentSqlDependencies, New List(Of String)()).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                Select(Function(value) value.Trim()),
            StringComparer.OrdinalIgnoreCase
        )
        ' Every current output reference must appear among the dependencies. For example,
        ' references "A" and "B" with dependencies {"a"} add one message, for "B".
        For Each currentReference In If(context.TurnEnvelope.CurrentOutputReferences, New List(Of String)())
            If Not selectedDependencies.Contains(currentReference.Trim()) Then
                mismatches.Add($"evidenceCurrentSqlDependencies is missing exact current output reference `{currentReference.Trim()}`")
            End If
        Next

        Return mismatches
    End Function

    ''' <summary>
    ''' Returns a saved example reference to retry, or an empty string. Every condition must hold:
    ''' the request is an ambiguous information request on the schema_lookup path with intent
    ''' schema, schema lookup is required, and the query, opened-report, memory and feedback actions
    ''' are all none-valued.
    ''' </summary>
    Private Shared Function ResolveSavedKnowledgeReviewRetryReference(
        context As ReportBuilderRequestContext,
        payload As IntentAgentPayload,
        resolvedIntent As String
    ) As String
        If context Is Nothing OrElse
           payload Is Nothing OrElse
           Not String.Equals(If(payload.requestKind, "").Trim(), "ambiguous_information", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(payload.workflowPath, "").Trim(), "schema_lookup", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(resolvedIntent, "").Trim(), "schema", StringComparison.OrdinalIgnoreCase) OrElse
           Not IsNoneValue(payload.queryAction) OrElse
           Not payload.requiresSchemaLookup OrElse
           Not IsNoneValue(payload.openedReportAction) OrElse
           Not IsNoneValue(payload.memoryAction) OrElse
           Not IsNoneValue(payload.successfulQueryFeedbackAction) OrElse
           Not IsNoneValue(payload.rejectedQueryFeedbackAction) Then
            Return ""
        End If

        ' Selected examples are filtered to saved knowledge references, trimmed and deduplicated
        ' case-insensitively. Because of the deduplication, "ref" and " REF" count as one.
        Dim savedKnowledgeReferences As List(Of String) = If(payload.evidenceSelectedExamples, New List(Of String)()).
            Where(AddressOf IsSavedExampleKnowledgeReference).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' With zero references there is nothing to retry, and with several the choice is
        ' ambiguous, so both cases return an empty string.
        If savedKnowledgeReferences.Count <> 1 Then
            Return ""
        End If

        Dim selectedReference As String = savedKnowledgeReferences(0)
        ' The single reference is returned only if it still matches saved knowledge that carries
        ' SQL.
        If Not HasReusableSavedKnowledgeReference(context, selectedReference) Then
            Return ""
        End If

        Return selectedReference
    End Function

    ''' <summary>
    ''' Rebuilds the reference string for each ranked example report and successful query from its
    ''' lane name and trace id, then compares it case-insensitively with the selected reference.
    ''' Items that are null or have blank SQL never match, so a hit always points at something with
    ''' SQL to reuse.
    ''' </summary>
    Private Shared Function HasReusableSavedKnowledgeReference(context As ReportBuilderRequestContext, selectedReference As String) As Boolean
        Dim selection As KnowledgeRetrievalSelection = EnsureKnowledgeSelection(context)
        For Each exampleItem In If(selection?.ExampleReports, New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))())
            If exampleItem?.Item IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(exampleItem.Item.SqlTemplate) AndAlso
               String.Equals(ReportBuilderKnowledgeEvidenceContractService.BuildReference("example_report", ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(exampleItem)), selectedReference, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        For Each successfulQuery In If(selection?.SuccessfulQueries, New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))())
            If successfulQuery?.Item IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(successfulQuery.Item.Sql) AndAlso
               String.Equals(ReportBuilderKnowledgeEvidenceContractService.BuildReference("successful_query", ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(successfulQuery)), selectedReference, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns a reason when a switch from a schema-prefixed mode to a query intent with a query
    ''' action reuses the old objective. For example, with previous objective "List tables",
    ''' stateActiveObjective "list tables" and task summary "Sales by region", it returns the
    ''' message. When the task summary equals the previous objective, or either is blank, it returns
    ''' an empty string.
    ''' </summary>
    Private Shared Function BuildStateModeTransitionMismatch(
        context As ReportBuilderRequestContext,
        payload As IntentAgentPayload,
        resolvedIntent As String
    ) As String
        If context Is Nothing OrElse payload Is Nothing OrElse context.ConversationState Is Nothing Then
            Return ""
        End If

        Dim currentMode As String = If(context.ConversationState.CurrentMode, "")
        If Not currentMode.StartsWith("schema", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(resolvedIntent, ""), "query", StringComparison.OrdinalIgnoreCase) OrElse
           IsNoneValue(payload.queryAction) Then
            Return ""
        End If

        Dim previousObjective As String = If(context.ConversationState.ActiveObjective, "").Trim()
        Dim stateObjective As String = If(payload.stateActiveObjective, "").Trim()
        Dim currentTaskSummary As String = If(payload.stateTaskSummary, "").Trim()
        If String.IsNullOrWhiteSpace(previousObjective) OrElse
           Not String.Equals(previousObjective, stateObjective, StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(currentTaskSummary) OrElse
           String.Equals(currentTaskSummary, previousObjective, StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If

        Return $"The structured mode changed from `{context.ConversationState.CurrentMode}` to query `{payload.queryAction}`, but stateActiveObjective repeated the prior schema objective instead of the current task summary `{currentTaskSummary}`."
    End Function

    Private Shared Function BuildIntentRecoveryInput(
        context As ReportBuilderRequestContext,
        trigger As ReportBuilderIntentRecoveryTrigger,
        originalPayload As IntentAgentPayload,
        resolvedIntent As String,
        routingOverrideReason As String
    ) As String
        ' A Nothing trigger passes empty strings for the reason code and the summary.
        Return AgentInputs.BuildIntentRecoveryInput(context, If(trigger?.ReasonCode, ""), If(trigger?.Summary, ""), originalPayload, resolvedIntent, routingOverrideReason)
    End Function

    Private Shared Function BuildReportDiscoveryInput(context As ReportBuilderRequestContext) As String
        Return AgentInputs.BuildReportDiscoveryInput(context)
    End Function

    Private Shared Function BuildConversationTaskFramePrompt(context As ReportBuilderRequestContext) As String
        Return ConversationTaskFrames.BuildPrompt(context)
    End Function

    Private Shared Function BuildCompactCurrentReportSummary(currentReportContext As String) As String
        ' Passes True to the shared summary builder and adds nothing else.
        Return AgentInputs.BuildCompactCurrentReportSummary(currentReportContext, True)
    End Function

    Friend Shared Function BuildAnswerBootstrap(usesSchema As Boolean) As String
        Return ReportBuilderPromptCatalog.AnswerAgent(usesSchema)
    End Function

    Private Async Function BuildLocalSchemaLookupContextAsync(
        context As ReportBuilderRequestContext,
        schemaService As ReportBuilderSchemaContextService,
        effectiveTaskRequest As String,
        cancellationToken As Threading.CancellationToken
    ) As Task(Of String)
        ' A missing context or schema service returns an empty string before any flow service is
        ' created.
        If context Is Nothing OrElse schemaService Is Nothing Then
            Return ""
        End If

        ' The schema lookup flow service builds the focused lookup context.
        Return Await CreateSchemaLookupFlowService().BuildLocalSchemaLookupContextAsync(context, schemaService, effectiveTaskRequest, cancellationToken).ConfigureAwait(False)
    End Function

    Private Async Function AugmentCurrentSqlRevisionSchemaContextAsync(
        context As ReportBuilderRequestContext,
        schemaService As ReportBuilderSchemaContextService,
        querySchema As ReportBuilderSchemaContextResult,
        effectiveTaskRequest As String,
        cancellationToken As Threading.CancellationToken
    ) As Task(Of ReportBuilderSchemaContextResult)
        ' Creates a new flow service on each call and returns its augmented schema result
        ' unchanged.
        Return Await CreateSchemaLookupFlowService().AugmentCurrentSqlRevisionSchemaContextAsync(context, schemaService, querySchema, effectiveTaskRequest, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' This member and the next three forward to CurrentSqlRevisionSchemas with the same arguments.
    ''' </summary>
    Private Shared Function ShouldSearchCurrentSqlRevisionMissingFields(context As ReportBuilderRequestContext, effectiveTaskRequest As String) As Boolean
        Return CurrentSqlRevisionSchemas.ShouldSearchMissingFields(context, effectiveTaskRequest)
    End Function

    Private Shared Function BuildCurrentSqlRevisionFieldLookupRequest(context As ReportBuilderRequestContext, effectiveTaskRequest As String) As String
        Return CurrentSqlRevisionSchemas.BuildFieldLookupRequest(context, effectiveTaskRequest)
    End Function

    Private Shared Function ShouldAppendCurrentSqlRevisionSchemaMatch(
        match As SchemaLookupResolvedMatch,
        focusedSchemaPrompt As String,
        currentSql As String
    ) As Boolean
        Return CurrentSqlRevisionSchemas.ShouldAppendSchemaMatch(match, focusedSchemaPrompt, currentSql)
    End Function

    Private Shared Sub LogCurrentSqlRevisionSchemaSearch(
        context As ReportBuilderRequestContext,
        effectiveTaskRequest As String,
        catalog As ReportBuilderSchemaCatalog,
        lookupTerms As List(Of SchemaLookupTerm),
        matches As List(Of SchemaLookupResolvedMatch),
        supplementalMatches As List(Of SchemaLookupResolvedMatch),
        outcome As String
    )
        CurrentSqlRevisionSchemas.LogSearch(context, effectiveTaskRequest, catalog, lookupTerms, matches, supplementalMatches, outcome)
    End Sub

    ''' <summary>
    ''' Logs a snapshot of the working context for the stage named by the caller. It returns early
    ''' when the context is Nothing.
    ''' </summary>
    Private Shared Sub LogWorkingContextUpdated(context As ReportBuilderRequestContext, sourceStage As String)
        If context Is Nothing Then
            Return
        End If

        ' Run before the read so that context.WorkingContext can be dereferenced.
        EnsureWorkingContext(context)
        Dim workingContext As ReportBuilderWorkingContext = context.WorkingContext
        ' The counts cover whole lists, while each itemized list is capped at its first 100
        ' entries. Null strings are logged as empty strings.
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.working_context_updated", New With {
            .sourceStage = If(sourceStage, "").Trim(),
            .resolvedMappingCount = If(workingContext.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)()).Count,
            .resolvedTableScopeCount = If(workingContext.ResolvedTableScope, New List(Of ReportBuilderResolvedTableScope)()).Count,
            .lastSchemaColumnCount = If(workingContext.LastSchemaResultSet?.Columns, New List(Of ReportBuilderSchemaResultColumn)()).Count,
            .resolvedMappings = (If(workingContext.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)())).
                Take(100).
                Select(Function(item) New With {
                    .userLabel = If(item.UserLabel, ""),
                    .tableKey = If(item.TableKey, ""),
                    .columnName = If(item.ColumnName, ""),
                    .confidence = item.Confidence,
                    .mappingStatus = If(item.MappingStatus, ""),
                    .supersededByLabel = If(item.SupersededByLabel, ""),
                    .supersededByTableKey = If(item.SupersededByTableKey, ""),
                    .supersededByColumnName = If(item.SupersededByColumnName, ""),
                    .sourceStage = If(item.SourceStage, ""),
                    .schemaFingerprint = If(item.SchemaFingerprint, "")
                }).ToList(),
            .resolvedTableScopes = (If(workingContext.ResolvedTableScope, New List(Of ReportBuilderResolvedTableScope)())).
                Take(100).
                Select(Function(item) New With {
                    .tableKey = If(item.TableKey, ""),
                    .scopeStatus = If(item.ScopeStatus, ""),
                    .sourceStage = If(item.SourceStage, ""),
                    .sourceReason = If(item.SourceReason, ""),
                    .schemaFingerprint = If(item.SchemaFingerprint, "")
                }).ToList()
        }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Forwards to the matching service and returns its list as is.
    ''' </summary>
    Private Shared Function BuildMultiRequiredSchemaLookupMatches(
        candidates As List(Of SchemaLookupCandidate),
        lookupTerms As List(Of SchemaLookupTerm),
        connectionName As String
    ) As List(Of SchemaLookupResolvedMatch)
        Return ReportBuilderSchemaLookupMatchingService.BuildMultiRequiredSchemaLookupMatches(candidates, lookupTerms, connectionName)
    End Function

End Class
