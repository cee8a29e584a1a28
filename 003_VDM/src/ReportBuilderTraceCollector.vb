' Builds one diagnostic trace object per report-builder chat turn by normalizing each pipeline
' stage's inputs and outputs into it. Initialize fills the request fields and registers the trace
' as the chat's current one. Later stage calls either receive the trace directly or, for agent
' invocations, look it up by chat id. Complete stamps the final disposition and unregisters the
' trace. Every recording step ends in LogTraceEvent, so a snapshot is emitted after each stage
' rather than only at the end. The module holds no fields of its own; all state lives on the trace
' and the two registries it calls.
Option Compare Text

Friend Module ReportBuilderTraceCollector

    ''' <summary>
    ''' Must run before any stage records into the trace. RecordAgentInvocation finds the trace only
    ''' through the registry entry made here, so invocations logged earlier are dropped. A Nothing
    ''' trace makes the whole call a no-op, including registration. Envelope fields stay at their
    ''' defaults when no envelope is passed. The boolean context flags are always overwritten.
    ''' </summary>
    Friend Sub Initialize(trace As ReportBuilderTurnTrace, chatId As String, connectionName As String, viewName As String, latestUserMessage As String, priorUserMessage As String, priorAssistantMessage As String, hasCurrentReportContext As Boolean, hasCurrentSql As Boolean, isRepairFeedback As Boolean, slashCommand As String, Optional turnEnvelope As ReportBuilderWorkflowTurnEnvelope = Nothing)
        If trace Is Nothing Then Return

        ' Null text is turned into an empty string before trimming, so trace string fields are
        ' never Nothing. The same pattern is used throughout this module.
        trace.ChatId = If(chatId, "").Trim()
        trace.ConnectionName = If(connectionName, "").Trim()
        trace.ViewName = If(viewName, "").Trim()
        trace.Request.LatestUserMessage = SummarizeForTrace(latestUserMessage)
        trace.Request.PriorSubstantiveUserMessage = SummarizeForTrace(priorUserMessage)
        trace.Request.PriorAssistantMessage = SummarizeForTrace(priorAssistantMessage)
        If turnEnvelope IsNot Nothing Then
            trace.Request.InteractionMode = If(turnEnvelope.InteractionMode, "").Trim()
            trace.Request.InputKind = If(turnEnvelope.InputKind, "").Trim()
            trace.Request.OriginalUserText = SummarizeForTrace(turnEnvelope.OriginalUserText)
            trace.Request.EffectiveUserRequest = SummarizeForTrace(turnEnvelope.EffectiveUserRequest)
            trace.Request.OriginalSpokenUserRequest = SummarizeForTrace(turnEnvelope.OriginalSpokenUserRequest)
            trace.Request.UserRequestRevision = turnEnvelope.UserRequestRevision
            trace.Request.CurrentReportAvailable = turnEnvelope.CurrentReportAvailable
            trace.Request.LatestVisibleResultAvailable = turnEnvelope.LatestVisibleResultAvailable
        End If
        trace.Request.HasCurrentReportContext = hasCurrentReportContext
        trace.Request.HasCurrentSql = hasCurrentSql
        trace.Request.IsRepairFeedback = isRepairFeedback
        trace.Request.SlashCommand = If(slashCommand, "").Trim()
        ' The trimmed chat id is the registry key. It must be set before this call, and Complete
        ' later removes the same key.
        ReportBuilderActiveTraceRegistry.SetCurrent(trace.ChatId, trace)
        LogTraceEvent(trace, "reportbuilder.turn_trace_started")
    End Sub

    ''' <summary>
    ''' Invoked by agent callers that hold only a chat id, not the trace. If no trace is registered
    ''' for that id, for example before Initialize or after Complete, the call silently records
    ''' nothing. Each call appends one entry, so repeated or retried stages appear as separate
    ''' invocations in call order.
    ''' </summary>
    Friend Sub RecordAgentInvocation(chatId As String, stageName As String, stageConversationKey As String, model As String, startedAtUtc As Date, elapsedMilliseconds As Long, usedPreviousResponse As Boolean, storedResponse As Boolean, succeeded As Boolean, Optional failureType As String = "", Optional usage As BridgitTokenUsage = Nothing, Optional requestedReasoningEffort As String = Nothing)
        Dim trace As ReportBuilderTurnTrace = Nothing
        If Not ReportBuilderActiveTraceRegistry.TryGetCurrent(chatId, trace) Then Exit Sub

        Dim normalizedStageName = (If(stageName, "")).Trim()
        ' A stage is flagged as conditional repair when its trimmed name contains "repair" or
        ' "refusal review" in any case. For example, "SQL Repair Agent" gives True and "Query
        ' Planner Agent" gives False.
        Dim conditionalRepair =
            normalizedStageName.IndexOf("repair", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse normalizedStageName.IndexOf("refusal review", StringComparison.OrdinalIgnoreCase) >= 0
        trace.AgentInvocations.Add(New ReportBuilderAgentInvocationTrace With {
            .StageName = normalizedStageName,
            .StageConversationKey = If(stageConversationKey, "").Trim(),
            .Model = If(model, "").Trim(),
            .StartedAtUtc = startedAtUtc,
            .ElapsedMilliseconds = Math.Max(0L, elapsedMilliseconds),
            .UsedPreviousResponse = usedPreviousResponse,
            .StoredResponse = storedResponse,
            .ConditionalRepair = conditionalRepair,
            .Succeeded = succeeded,
            .FailureType = If(failureType, "").Trim(),
            .RequestedReasoningEffort = requestedReasoningEffort,
            .InputTokens = usage?.InputTokens,
            .OutputTokens = usage?.OutputTokens,
            .TotalTokens = usage?.TotalTokens,
            .CachedInputTokens = usage?.CachedInputTokens,
            .CacheWriteTokens = usage?.CacheWriteTokens,
            .ReasoningTokens = usage?.ReasoningTokens
        })
        LogTraceEvent(trace, "reportbuilder.turn_trace_agent_invocation")
    End Sub

    ''' <summary>
    ''' Overwrites the routing section wholesale on each call, so only the last routing decision of
    ''' the turn survives. Optional arguments that are omitted reset their fields to empty strings
    ''' or empty lists rather than keeping earlier values.
    ''' </summary>
    Friend Sub RecordRouting(trace As ReportBuilderTurnTrace, requestedIntent As String, resolvedIntent As String, queryAction As String, openedReportAction As String, pendingUnboundedAction As String, memoryAction As String, successfulQueryFeedbackAction As String, pendingStateTarget As String, isReplyToPendingQuestion As Boolean, requiresSchemaLookup As Boolean, userCorrectionTarget As String, savedExampleReferenceKind As String, savedExampleDisposition As String, currentSqlEditKind As String, safetyDecisionIntent As String, decisionSource As String, reasonCode As String, summary As String, Optional workflowPath As String = "", Optional userGoal As String = "", Optional sourceReferences As IEnumerable(Of String) = Nothing, Optional blockingReason As String = "", Optional blockingAlternatives As IEnumerable(Of String) = Nothing, Optional overrideKind As String = "", Optional overrideCoverageTag As String = "", Optional requestKind As String = "", Optional savedExampleMode As String = "", Optional savedExampleSearchText As String = "")
        If trace Is Nothing Then Return

        trace.Routing.RequestedIntent = If(requestedIntent, "").Trim()
        trace.Routing.ResolvedIntent = If(resolvedIntent, "").Trim()
        trace.Routing.QueryAction = If(queryAction, "").Trim()
        trace.Routing.OpenedReportAction = If(openedReportAction, "").Trim()
        trace.Routing.PendingUnboundedAction = If(pendingUnboundedAction, "").Trim()
        trace.Routing.MemoryAction = If(memoryAction, "").Trim()
        trace.Routing.SuccessfulQueryFeedbackAction = If(successfulQueryFeedbackAction, "").Trim()
        trace.Routing.PendingStateTarget = If(pendingStateTarget, "").Trim()
        trace.Routing.IsReplyToPendingQuestion = isReplyToPendingQuestion
        trace.Routing.RequiresSchemaLookup = requiresSchemaLookup
        trace.Routing.UserCorrectionTarget = If(userCorrectionTarget, "").Trim()
        trace.Routing.SavedExampleReferenceKind = If(savedExampleReferenceKind, "").Trim()
        trace.Routing.SavedExampleDisposition = If(savedExampleDisposition, "").Trim()
        trace.Routing.CurrentSqlEditKind = If(currentSqlEditKind, "").Trim()
        trace.Routing.SafetyDecisionIntent = If(safetyDecisionIntent, "").Trim()
        trace.Routing.WorkflowPath = If(workflowPath, "").Trim()
        trace.Routing.UserGoal = If(userGoal, "").Trim()
        trace.Routing.RequestKind = If(requestKind, "").Trim()
        trace.Routing.SavedExampleMode = If(savedExampleMode, "").Trim()
        trace.Routing.SavedExampleSearchText = If(savedExampleSearchText, "").Trim()
        ' Source references drop blank entries, are trimmed, and are de-duplicated
        ' case-insensitively with the first spelling kept. For example, {" A ", "a", ""} becomes
        ' ["A"].
        trace.Routing.SourceReferences = (If(sourceReferences, Array.Empty(Of String)())).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Select(Function(item) item.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        trace.Routing.BlockingReason = If(blockingReason, "").Trim()
        ' Unlike source references, blocking alternatives are not de-duplicated. Order and repeats
        ' are kept after blanks are removed.
        trace.Routing.BlockingAlternatives = (If(blockingAlternatives, Array.Empty(Of String)())).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Select(Function(item) item.Trim()).ToList()
        trace.Routing.DecisionSource = If(decisionSource, "").Trim()
        trace.Routing.ReasonCode = If(reasonCode, "").Trim()
        trace.Routing.OverrideKind = If(overrideKind, "").Trim()
        trace.Routing.OverrideCoverageTag = If(overrideCoverageTag, "").Trim()
        trace.Routing.Summary = If(summary, "").Trim()
        LogTraceEvent(trace, "reportbuilder.turn_trace_routing")
    End Sub

    ''' <summary>
    ''' Replaces all five ranked lanes with fresh lists from the selection, each capped at 12
    ''' entries by the Ranked* helpers. A Nothing selection leaves the previous retrieval data
    ''' untouched and logs nothing.
    ''' </summary>
    Friend Sub RecordKnowledge(trace As ReportBuilderTurnTrace, selection As KnowledgeRetrievalSelection, reasonCode As String)
        If trace Is Nothing OrElse selection Is Nothing Then Return

        trace.Retrieval.ReasonCode = If(reasonCode, "").Trim()
        trace.Retrieval.JoinRules = RankedJoinRules(selection.JoinRules)
        trace.Retrieval.ExampleReports = RankedExamples(selection.ExampleReports)
        trace.Retrieval.SuccessfulQueries = RankedSuccessfulQueries(selection.SuccessfulQueries)
        trace.Retrieval.RepairLessons = RankedRepairLessons(selection.RepairLessons)
        trace.Retrieval.Memories = RankedMemories(selection.Memories)
        LogTraceEvent(trace, "reportbuilder.turn_trace_retrieval")
    End Sub

    ''' <summary>
    ''' Appends one diagnostics entry per call, so several retrieval passes in a turn each leave a
    ''' row. No log event is emitted here, so the entry only appears in the next logged snapshot.
    ''' </summary>
    Friend Sub RecordKnowledgeRetrievalDiagnostics(trace As ReportBuilderTurnTrace, selection As KnowledgeRetrievalSelection, reasonCode As String)
        If trace Is Nothing OrElse selection Is Nothing Then Return

        ' The numeric and flag diagnostics are only meaningful when an index was loaded. With a
        ' blank IndexLoadScope they are stored as Nothing rather than as zero or False. The
        ' embedding model and status strings are copied as given either way.
        Dim includeIndexDiagnostics = Not String.IsNullOrWhiteSpace(selection.IndexLoadScope)
        trace.Retrieval.Diagnostics.Add(New ReportBuilderRetrievalDiagnosticsTrace With {
            .ReasonCode = If(reasonCode, ""),
            .LoadedIndexEntryCount = If(includeIndexDiagnostics, New Integer?(selection.LoadedIndexEntryCount), Nothing),
            .IndexLoadScope = selection.IndexLoadScope,
            .IndexCacheHit = If(includeIndexDiagnostics, New Boolean?(selection.IndexCacheHit), Nothing),
            .RequestEmbeddingUsed = If(includeIndexDiagnostics, New Boolean?(selection.RequestEmbeddingUsed), Nothing),
            .RequestEmbeddingModel = selection.RequestEmbeddingModel,
            .RequestEmbeddingCacheHit = If(includeIndexDiagnostics, New Boolean?(selection.RequestEmbeddingCacheHit), Nothing),
            .RequestEmbeddingStatus = selection.RequestEmbeddingStatus,
            .IndexLoadElapsedMilliseconds = If(includeIndexDiagnostics, New Long?(selection.IndexLoadElapsedMilliseconds), Nothing),
            .RequestEmbeddingElapsedMilliseconds = If(includeIndexDiagnostics, New Long?(selection.RequestEmbeddingElapsedMilliseconds), Nothing),
            .RankingElapsedMilliseconds = If(includeIndexDiagnostics, New Long?(selection.RankingElapsedMilliseconds), Nothing)
        })
    End Sub

    ''' <summary>
    ''' Replaces the stored plan on every call. A Nothing plan is accepted, so a failed planning
    ''' step can still be recorded with only a decision source and failure reason. In that case
    ''' schema role and reason are empty and both lists are empty.
    ''' </summary>
    Friend Sub RecordKnowledgeRetrievalPlan(trace As ReportBuilderTurnTrace, plan As ReportKnowledgeRetrievalPlanPayload, decisionSource As String, Optional failureReason As String = "")
        If trace Is Nothing Then Return

        trace.KnowledgeRetrievalPlan = New ReportBuilderKnowledgeRetrievalPlanTrace With {
            .DecisionSource = If(decisionSource, "").Trim(),
            .SchemaRole = If(plan?.schemaRole, "").Trim(),
            .Reason = SummarizeForTrace(If(plan?.reason, "")),
            .FailureReason = SummarizeForTrace(failureReason),
            .Searches = (If(plan?.searches, New List(Of ReportKnowledgeLaneSearchPayload)())).
                Where(Function(item) item IsNot Nothing).
                Select(Function(item) New ReportBuilderKnowledgeSearchTrace With {
                    .Lane = If(item.lane, "").Trim(),
                    .SearchText = SummarizeForTrace(If(item.searchText, "")),
                    .RequiredConcepts = (If(item.requiredConcepts, New List(Of String)())).
                        Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                        Select(Function(value) value.Trim()).
                        Distinct(StringComparer.OrdinalIgnoreCase).
                        ToList(),
                    .Purpose = SummarizeForTrace(If(item.purpose, ""))
                }).ToList(),
            .OpenedReportEvidenceRequests = (If(plan?.openedReportEvidenceRequests, New List(Of OpenedReportEvidenceRequestPayload)())).
                Where(Function(item) item IsNot Nothing).
                Select(Function(item) New ReportBuilderOpenedReportEvidenceRequestTrace With {
                    .Section = If(item.section, "").Trim(),
                    .ExactReferences = (If(item.exactReferences, New List(Of String)())).
                        Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                        Select(Function(value) value.Trim()).
                        Distinct(StringComparer.OrdinalIgnoreCase).
                        ToList(),
                    .Purpose = SummarizeForTrace(If(item.purpose, ""))
                }).ToList()
        }
        LogTraceEvent(trace, "reportbuilder.turn_trace_knowledge_retrieval_plan")
    End Sub

    ''' <summary>
    ''' Replaces the coordination section on each call. A Nothing payload yields empty roles and
    ''' references, so only the decision source and failure reason carry information.
    ''' </summary>
    Friend Sub RecordKnowledgeCoordination(trace As ReportBuilderTurnTrace, coordination As ReportKnowledgeAgentPayload, decisionSource As String, Optional failureReason As String = "")
        If trace Is Nothing Then Return

        trace.KnowledgeCoordination = New ReportBuilderKnowledgeCoordinationTrace With {
            .DecisionSource = If(decisionSource, "").Trim(),
            .KnowledgeRole = If(coordination?.knowledgeRole, "").Trim(),
            .SchemaRole = If(coordination?.schemaRole, "").Trim(),
            .SelectedKnowledgeReferences = (If(coordination?.selectedKnowledgeReferences, New List(Of String)())).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                Select(Function(value) value.Trim()).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList(),
            .Reason = SummarizeForTrace(If(coordination?.reason, "")),
            .FailureReason = SummarizeForTrace(failureReason)
        }
        LogTraceEvent(trace, "reportbuilder.turn_trace_knowledge_coordination")
    End Sub

    ''' <summary>
    ''' Appends instead of replacing, so every state change in the turn is kept in order. The list
    ''' is created lazily because the trace may arrive with it unset. The before and after flags let
    ''' a reader see whether state was created, cleared, or replaced.
    ''' </summary>
    Friend Sub RecordStateTransition(trace As ReportBuilderTurnTrace, stateArea As String, action As String, reasonCode As String, summary As String, hadStateBefore As Boolean, hasStateAfter As Boolean)
        If trace Is Nothing Then Return
        If trace.StateTransitions Is Nothing Then trace.StateTransitions = New List(Of ReportBuilderStateTransitionTrace)()

        trace.StateTransitions.Add(New ReportBuilderStateTransitionTrace With {
            .StateArea = If(stateArea, "").Trim(),
            .Action = If(action, "").Trim(),
            .ReasonCode = If(reasonCode, "").Trim(),
            .Summary = SummarizeForTrace(summary),
            .HadStateBefore = hadStateBefore,
            .HasStateAfter = hasStateAfter
        })
        LogTraceEvent(trace, "reportbuilder.turn_trace_state_transition")
    End Sub

    ''' <summary>
    ''' Overwrites the schema section from the schema context result. A Nothing result leaves it
    ''' unchanged and logs nothing.
    ''' </summary>
    Friend Sub RecordSchema(trace As ReportBuilderTurnTrace, schemaResult As ReportBuilderSchemaContextResult, reasonCode As String)
        If trace Is Nothing OrElse schemaResult Is Nothing Then Return

        trace.SchemaSelection.ReasonCode = If(reasonCode, "").Trim()
        trace.SchemaSelection.DeliveryMode = If(schemaResult.DeliveryMode, "").Trim()
        trace.SchemaSelection.CatalogTableCount = schemaResult.CatalogTableCount
        trace.SchemaSelection.CatalogColumnCount = schemaResult.CatalogColumnCount
        trace.SchemaSelection.SelectedTableCount = schemaResult.SelectedTableCount
        trace.SchemaSelection.SelectedColumnCount = schemaResult.SelectedColumnCount
        trace.SchemaSelection.OmittedColumnCount = schemaResult.OmittedColumnCount
        trace.SchemaSelection.PromptCharacterCount = schemaResult.PromptCharacterCount
        trace.SchemaSelection.BudgetProfile = If(schemaResult.BudgetProfile, "").Trim()
        trace.SchemaSelection.BudgetTableLimit = schemaResult.BudgetTableLimit
        trace.SchemaSelection.BudgetColumnLimitPerTable = schemaResult.BudgetColumnLimitPerTable
        trace.SchemaSelection.BudgetTotalColumnLimit = schemaResult.BudgetTotalColumnLimit
        trace.SchemaSelection.BudgetPromptTargetCharacters = schemaResult.BudgetPromptTargetCharacters
        trace.SchemaSelection.RelationshipContextSummary = If(schemaResult.RelationshipContextSummary, "").Trim()
        trace.SchemaSelection.RelationshipContextHash = If(schemaResult.RelationshipContextHash, "").Trim()
        trace.SchemaSelection.RelationshipContextCharacterCount = schemaResult.RelationshipContextCharacterCount
        ' Each list is copied into a new List, so later changes to the result's own list objects
        ' do not alter what the trace holds. Null source lists become empty lists.
        trace.SchemaSelection.ForcedTableMatches = New List(Of String)(If(schemaResult.ForcedTableMatches, New List(Of String)()))
        trace.SchemaSelection.SuppressedIdentifiers = New List(Of String)(If(schemaResult.SuppressedIdentifiers, New List(Of String)()))
        trace.SchemaSelection.InactiveOnlyTables = New List(Of String)(If(schemaResult.InactiveOnlyTables, New List(Of String)()))
        trace.SchemaSelection.AllowedInactiveOnlyTables = New List(Of String)(If(schemaResult.AllowedInactiveOnlyTables, New List(Of String)()))
        ' The typed SelectedTraceTables are preferred when non-empty. Otherwise selected tables
        ' are read by reflection from the untyped SelectionTrace object. Rejected tables and join
        ' paths always come from SelectionTrace.
        If schemaResult.SelectedTraceTables IsNot Nothing AndAlso schemaResult.SelectedTraceTables.Count > 0 Then
            trace.SchemaSelection.SelectedTables = New List(Of ReportBuilderSchemaTraceTable)(schemaResult.SelectedTraceTables)
        Else
            trace.SchemaSelection.SelectedTables = TraceTablesFromSelectionTrace(schemaResult.SelectionTrace, "SelectedTables")
        End If
        trace.SchemaSelection.RejectedTables = TraceTablesFromSelectionTrace(schemaResult.SelectionTrace, "RejectedTables")
        trace.SchemaSelection.JoinPathCandidates = JoinPathsFromSelectionTrace(schemaResult.SelectionTrace)
        trace.SchemaSelection.OmittedTables = New List(Of String)(If(schemaResult.OmittedTables, New List(Of String)()))
        trace.SchemaSelection.OmittedColumns = New List(Of String)(If(schemaResult.OmittedColumns, New List(Of String)()))
        ' An explicit coverage gap wins. Without one, a fixed message is written when either
        ' selected count is zero. For example, 3 tables with 0 columns still records the message,
        ' while 3 tables with 12 columns records an empty string.
        trace.SchemaSelection.CoverageGap = If(Not String.IsNullOrWhiteSpace(schemaResult.CoverageGap), schemaResult.CoverageGap, If(schemaResult.SelectedTableCount = 0 OrElse schemaResult.SelectedColumnCount = 0, "No focused schema objects were selected for this request.", ""))
        LogTraceEvent(trace, "reportbuilder.turn_trace_schema")
    End Sub

    ''' <summary>
    ''' Only an exact, case-insensitive match on "Query Planner Agent" writes to the planning
    ''' section. Every other stage name, including repair stages, writes to the SQL generation
    ''' section and overwrites its previous contents. The log event name follows the same split.
    ''' </summary>
    Friend Sub RecordAgentStage(trace As ReportBuilderTurnTrace, stageName As String, model As String, responseId As String, reasonCode As String, summary As String, clarificationQuestion As String)
        If trace Is Nothing Then Return

        Dim target = If(String.Equals(stageName, "Query Planner Agent", StringComparison.OrdinalIgnoreCase), trace.Planning, trace.SqlGeneration)
        target.StageName = If(stageName, "").Trim()
        target.Model = If(model, "").Trim()
        target.ResponseId = If(responseId, "").Trim()
        target.ReasonCode = If(reasonCode, "").Trim()
        target.Summary = SummarizeForTrace(summary)
        target.ClarificationQuestion = SummarizeForTrace(clarificationQuestion)
        LogTraceEvent(trace, If(String.Equals(stageName, "Query Planner Agent", StringComparison.OrdinalIgnoreCase), "reportbuilder.turn_trace_planning", "reportbuilder.turn_trace_sql_generation"))
    End Sub

    ''' <summary>
    ''' Unlike most Record methods, this accumulates across calls. List sections are unioned with
    ''' de-duplication, while StageName and Coverage.Outcome take the latest call's value. Coverage
    ''' lists are only merged when the incoming contract has a Coverage object.
    ''' </summary>
    Friend Sub RecordContextSelection(trace As ReportBuilderTurnTrace, contract As ReportBuilderContextSelectionContract)
        If trace Is Nothing OrElse contract Is Nothing Then Return

        If trace.ContextSelection Is Nothing Then trace.ContextSelection = New ReportBuilderContextSelectionContract()
        trace.ContextSelection.StageName = If(contract.StageName, "").Trim()
        MergeEvidenceNeeds(trace.ContextSelection.EvidenceNeeds, contract.EvidenceNeeds)
        MergeContextSelectionItems(trace.ContextSelection.ProtectedItems, contract.ProtectedItems)
        MergeContextSelectionItems(trace.ContextSelection.IncludedItems, contract.IncludedItems)
        MergeContextSelectionItems(trace.ContextSelection.ExcludedItems, contract.ExcludedItems)

        If contract.Coverage IsNot Nothing Then
            trace.ContextSelection.Coverage.Outcome = If(contract.Coverage.Outcome, "").Trim()
            AddDistinct(trace.ContextSelection.Coverage.MissingRequiredNeeds, contract.Coverage.MissingRequiredNeeds)
            AddDistinct(trace.ContextSelection.Coverage.NeedsClarification, contract.Coverage.NeedsClarification)
            AddDistinct(trace.ContextSelection.Coverage.NeedsRetrievalSubstep, contract.Coverage.NeedsRetrievalSubstep)
            AddDistinct(trace.ContextSelection.Coverage.NotFound, contract.Coverage.NotFound)
            AddDistinct(trace.ContextSelection.Coverage.Notes, contract.Coverage.Notes)
        End If
        LogTraceEvent(trace, "reportbuilder.turn_trace_context_selection")
    End Sub

    ''' <summary>
    ''' Each optimizer decision is stored as its own entry and also folded into the turn-level
    ''' summary. The summary keeps the reason codes joined, the first non-blank policy name, the
    ''' highest confidence score, appended fallback reasons, and unioned lanes. The decision's
    ''' context sources are then passed on to the context manifest.
    ''' </summary>
    Friend Sub RecordPayloadOptimization(trace As ReportBuilderTurnTrace, decision As ReportBuilderPayloadOptimizationDecision)
        If trace Is Nothing OrElse decision Is Nothing Then Return

        If trace.PayloadOptimization Is Nothing Then trace.PayloadOptimization = New ReportBuilderPayloadOptimizationTrace()
        Dim decisionTrace As New ReportBuilderPayloadOptimizationDecisionTrace With {
            .StageName = If(decision.StageName, "").Trim(),
            .ReasonCode = If(decision.ReasonCode, "").Trim(),
            .PolicyName = If(decision.PolicyName, "").Trim(),
            .ConfidenceScore = decision.ConfidenceScore,
            .FallbackReason = If(decision.FallbackReason, "").Trim(),
            .BaselineBudget = If(decision.BaselineBudget, New ReportBuilderPayloadBudgetTrace()),
            .OptimizedBudget = If(decision.OptimizedBudget, New ReportBuilderPayloadBudgetTrace()),
            .ExpandedLanes = New List(Of String)(If(decision.ExpandedLanes, New List(Of String)())),
            .ProtectedLanes = New List(Of String)(If(decision.ProtectedLanes, New List(Of String)())),
            .IncludedContextSources = New List(Of String)(If(decision.IncludedContextSources, New List(Of String)())),
            .ExcludedContextSources = New List(Of String)(If(decision.ExcludedContextSources, New List(Of String)())),
            .ContextCompressionReason = If(decision.ContextCompressionReason, "").Trim(),
            .ContextRelevanceSignals = New List(Of String)(If(decision.ContextRelevanceSignals, New List(Of String)()))
        }

        trace.PayloadOptimization.Decisions.Add(decisionTrace)
        ' Reason codes accumulate with ";" separators through AppendReason. For example, "a" then
        ' "b" becomes "a;b", and a repeated "a" is not added again.
        trace.PayloadOptimization.ReasonCode = AppendReason(trace.PayloadOptimization.ReasonCode, decisionTrace.ReasonCode)
        ' The first non-blank policy name sticks; later decisions cannot replace it.
        trace.PayloadOptimization.PolicyName = If(String.IsNullOrWhiteSpace(trace.PayloadOptimization.PolicyName), decisionTrace.PolicyName, trace.PayloadOptimization.PolicyName)
        ' Aggregate confidence never goes down. For example, scores 0.4 then 0.7 then 0.5 leave
        ' 0.7.
        trace.PayloadOptimization.ConfidenceScore = Math.Max(trace.PayloadOptimization.ConfidenceScore, decisionTrace.ConfidenceScore)
        If Not String.IsNullOrWhiteSpace(decisionTrace.FallbackReason) Then trace.PayloadOptimization.FallbackReason = AppendReason(trace.PayloadOptimization.FallbackReason, decisionTrace.FallbackReason)
        AddDistinct(trace.PayloadOptimization.ExpandedLanes, decisionTrace.ExpandedLanes)
        AddDistinct(trace.PayloadOptimization.ProtectedLanes, decisionTrace.ProtectedLanes)
        ' The manifest estimate comes from the optimized budget's schema prompt target, or from
        ' 512 per included source when that target is not positive.
        RecordContextManifest(trace, decisionTrace.IncludedContextSources, decisionTrace.ExcludedContextSources, decisionTrace.ContextCompressionReason, decisionTrace.ContextRelevanceSignals, EstimateContextManifestCharacters(decisionTrace.OptimizedBudget, decisionTrace.IncludedContextSources))
        LogTraceEvent(trace, "reportbuilder.turn_trace_payload_optimizer")
    End Sub

    ''' <summary>
    ''' Unions each evidence-need list from source into target using AddDistinct's trimmed,
    ''' case-insensitive rules. Either side being Nothing makes it a no-op.
    ''' </summary>
    Private Sub MergeEvidenceNeeds(target As ReportBuilderEvidenceNeeds, source As ReportBuilderEvidenceNeeds)
        If target Is Nothing OrElse source Is Nothing Then Return
        AddDistinct(target.Fields, source.Fields)
        AddDistinct(target.Tables, source.Tables)
        AddDistinct(target.RequiredSqlTables, source.RequiredSqlTables)
        AddDistinct(target.Filters, source.Filters)
        AddDistinct(target.Outputs, source.Outputs)
        AddDistinct(target.Joins, source.Joins)
        AddDistinct(target.CurrentSqlDependencies, source.CurrentSqlDependencies)
        AddDistinct(target.SelectedExamples, source.SelectedExamples)
        AddDistinct(target.RepairNeeds, source.RepairNeeds)
    End Sub

    ''' <summary>
    ''' Items are identified by the pair of source lane and item id plus their disposition, all
    ''' compared case-insensitively. The same item included once and excluded once is therefore kept
    ''' twice. Non-duplicate items are added by reference and null items are skipped.
    ''' </summary>
    Private Sub MergeContextSelectionItems(target As List(Of ReportBuilderContextSelectionItem), source As IEnumerable(Of ReportBuilderContextSelectionItem))
        If target Is Nothing OrElse source Is Nothing Then Return
        For Each item In source
            If item Is Nothing Then Continue For
            If target.Any(Function(existing) String.Equals(existing.SourceLane, item.SourceLane, StringComparison.OrdinalIgnoreCase) AndAlso
                                            String.Equals(existing.ItemId, item.ItemId, StringComparison.OrdinalIgnoreCase) AndAlso
                                            String.Equals(existing.Disposition, item.Disposition, StringComparison.OrdinalIgnoreCase)) Then Continue For
            target.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Also called from RecordPayloadOptimization, so sources from several optimizer decisions
    ''' accumulate in one manifest. The payload section and the manifest are created lazily on first
    ''' use. Each source string is expected as "lane:name"; see AddContextManifestSource.
    ''' </summary>
    Friend Sub RecordContextManifest(trace As ReportBuilderTurnTrace, includedSources As IEnumerable(Of String), excludedSources As IEnumerable(Of String), compressionReason As String, relevanceSignals As IEnumerable(Of String), Optional approximateCharacters As Integer = 0)
        If trace Is Nothing Then Return

        If trace.PayloadOptimization Is Nothing Then trace.PayloadOptimization = New ReportBuilderPayloadOptimizationTrace()
        Dim manifest = trace.PayloadOptimization.ContextManifest
        If manifest Is Nothing Then
            manifest = New ReportBuilderContextManifestTrace()
            trace.PayloadOptimization.ContextManifest = manifest
        End If

        For Each source In If(includedSources, Array.Empty(Of String)())
            AddContextManifestSource(manifest.IncludedSources, source, "included")
        Next

        For Each source In If(excludedSources, Array.Empty(Of String)())
            AddContextManifestSource(manifest.ExcludedSources, source, "excluded")
        Next

        ' Compression reasons accumulate the same way as reason codes: joined with ";" and skipped
        ' when already contained.
        manifest.CompressionReason = AppendReason(manifest.CompressionReason, compressionReason)
        AddDistinct(manifest.TopRelevanceSignals, If(relevanceSignals, Array.Empty(Of String)()).ToList())
        ' The approximate size only grows. It is the largest of the previous value, the passed
        ' estimate, and the sum of per-source estimates for included sources. For example,
        ' "schema:schema_candidates" (3600) plus "runtime_state:current_sql" (2400) with a passed
        ' 512 gives 6000.
        manifest.ApproximateCharacters = Math.Max(Math.Max(0, manifest.ApproximateCharacters), Math.Max(approximateCharacters, manifest.IncludedSources.Sum(Function(item) Math.Max(0, item.ApproximateCharacters))))
        LogTraceEvent(trace, "reportbuilder.turn_trace_context_manifest")
    End Sub

    ''' <summary>
    ''' Splits on the first colon only. "knowledge:a:b" gives lane "knowledge" and name "a:b", while
    ''' "foo" gives an empty lane and name "foo". A source already present with the same lane, name
    ''' and disposition, ignoring case, is skipped. This keeps repeated optimizer decisions from
    ''' listing it twice.
    ''' </summary>
    Private Sub AddContextManifestSource(target As List(Of ReportBuilderContextManifestSourceTrace), source As String, disposition As String)
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(source) Then Return

        Dim parts = source.Split(New Char() {":"c}, 2)
        Dim lane = If(parts.Length = 2, parts(0).Trim(), "")
        Dim sourceName = If(parts.Length = 2, parts(1).Trim(), source.Trim())
        If target.Any(Function(item) String.Equals(item.Lane, lane, StringComparison.OrdinalIgnoreCase) AndAlso
                                     String.Equals(item.SourceName, sourceName, StringComparison.OrdinalIgnoreCase) AndAlso
                                     String.Equals(item.Disposition, disposition, StringComparison.OrdinalIgnoreCase)) Then Return

        target.Add(New ReportBuilderContextManifestSourceTrace With {
            .SourceName = sourceName,
            .Lane = lane,
            .Disposition = disposition,
            .ReasonCode = ResolveContextManifestSourceReason(lane, sourceName, disposition),
            .ApproximateCharacters = EstimateContextManifestSourceCharacters(lane, sourceName, disposition),
            .RelevanceSignals = BuildContextManifestSourceSignals(lane, sourceName, disposition)
        })
    End Sub

    ''' <summary>
    ''' Uses only the schema prompt target from the budget. If that is zero, negative, or the budget
    ''' is missing, it falls back to 512 per included source. For example, 3 sources give 1536.
    ''' </summary>
    Private Function EstimateContextManifestCharacters(budget As ReportBuilderPayloadBudgetTrace, includedSources As IEnumerable(Of String)) As Integer
        Dim estimate = 0
        If budget IsNot Nothing Then
            estimate += Math.Max(0, budget.SchemaPromptTargetCharacters)
        End If

        If estimate > 0 Then Return estimate
        Return If(includedSources, Array.Empty(Of String)()).Count * 512
    End Function

    ''' <summary>
    ''' Excluded sources count as 0 characters. Included sources get a fixed per-source size by lane
    ''' and name. Any unmatched name, including an unknown name within a known lane such as
    ''' "schema:other", falls through to the 512 default.
    ''' </summary>
    Private Function EstimateContextManifestSourceCharacters(lane As String, sourceName As String, disposition As String) As Integer
        If Not String.Equals(If(disposition, ""), "included", StringComparison.OrdinalIgnoreCase) Then Return 0

        Dim normalizedLane = (If(lane, "")).Trim().ToLowerInvariant()
        Dim normalizedSource = (If(sourceName, "")).Trim().ToLowerInvariant()
        Select Case normalizedLane
            Case "runtime_state"
                Select Case normalizedSource
                    Case "current_sql", "prior_schema_results"
                        Return 2400
                    Case "repair_feedback"
                        Return 1800
                End Select
            Case "schema"
                Select Case normalizedSource
                    Case "schema_candidates"
                        Return 3600
                    Case "schema_coverage_gap"
                        Return 800
                End Select
            Case "knowledge"
                If String.Equals(normalizedSource, "knowledge_candidates", StringComparison.OrdinalIgnoreCase) Then Return 3000
        End Select

        Return 512
    End Function

    ''' <summary>
    ''' Included sources get a reason based only on their lane. Excluded ones get a lane-based "not
    ''' available" reason, except the specific "input:none" pair, which is reported as
    ''' input_unavailable.
    ''' </summary>
    Private Function ResolveContextManifestSourceReason(lane As String, sourceName As String, disposition As String) As String
        Dim normalizedLane = (If(lane, "")).Trim().ToLowerInvariant()
        Dim normalizedSource = (If(sourceName, "")).Trim().ToLowerInvariant()

        If String.Equals(If(disposition, ""), "included", StringComparison.OrdinalIgnoreCase) Then
            Select Case normalizedLane
                Case "runtime_state"
                    Return "quality_first_runtime_state_available"
                Case "schema"
                    Return "quality_first_schema_evidence_available"
                Case "knowledge"
                    Return "quality_first_knowledge_available"
                Case Else
                    Return "quality_first_relevant"
            End Select
        End If

        If String.Equals(normalizedLane, "input", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(normalizedSource, "none", StringComparison.OrdinalIgnoreCase) Then Return "input_unavailable"

        Select Case normalizedLane
            Case "runtime_state"
                Return "runtime_state_not_available"
            Case "schema"
                Return "schema_evidence_not_available"
            Case "knowledge"
                Return "knowledge_candidates_not_available"
            Case Else
                Return "source_not_available_or_not_relevant"
        End Select
    End Function

    ''' <summary>
    ''' Produces up to three "key=value" tags in lane, source, disposition order, skipping blank
    ''' parts. For example, "schema:schema_candidates" included yields ["lane=schema",
    ''' "source=schema_candidates", "disposition=included"].
    ''' </summary>
    Private Function BuildContextManifestSourceSignals(lane As String, sourceName As String, disposition As String) As List(Of String)
        Dim signals As New List(Of String)()
        Dim normalizedLane = (If(lane, "")).Trim()
        Dim normalizedSource = (If(sourceName, "")).Trim()
        Dim normalizedDisposition = (If(disposition, "")).Trim()

        If Not String.IsNullOrWhiteSpace(normalizedLane) Then signals.Add($"lane={normalizedLane}")
        If Not String.IsNullOrWhiteSpace(normalizedSource) Then signals.Add($"source={normalizedSource}")
        If Not String.IsNullOrWhiteSpace(normalizedDisposition) Then signals.Add($"disposition={normalizedDisposition}")
        Return signals
    End Function

    ''' <summary>
    ''' Returns existing unchanged when the addition is blank or already appears anywhere inside it
    ''' as a case-insensitive substring. For example, adding "timeout" to "timeout_retry" leaves
    ''' "timeout_retry", while adding "x" to "a;b" gives "a;b;x".
    ''' </summary>
    Private Function AppendReason(existing As String, addition As String) As String
        Dim normalizedAddition = (If(addition, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedAddition) Then Return (If(existing, "")).Trim()

        Dim normalizedExisting = (If(existing, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedExisting) Then Return normalizedAddition
        If normalizedExisting.IndexOf(normalizedAddition, StringComparison.OrdinalIgnoreCase) >= 0 Then Return normalizedExisting
        Return $"{normalizedExisting};{normalizedAddition}"
    End Function

    ''' <summary>
    ''' Values are trimmed and blanks dropped. A value matching an existing entry case-insensitively
    ''' is skipped, so the first spelling seen is the one kept. The target list is modified in
    ''' place.
    ''' </summary>
    Private Sub AddDistinct(target As IList(Of String), values As IEnumerable(Of String))
        If target Is Nothing OrElse values Is Nothing Then Return
        For Each value In values
            Dim normalized = (If(value, "")).Trim()
            If String.IsNullOrWhiteSpace(normalized) Then Continue For
            If target.Any(Function(existing) String.Equals(existing, normalized, StringComparison.OrdinalIgnoreCase)) Then Continue For
            target.Add(normalized)
        Next
    End Sub

    ''' <summary>
    ''' Appends one row per validation pass, so a turn with repairs shows each validation in order.
    ''' The outcome enum name is lowercased, and a missing issue list counts as 0 issues.
    ''' </summary>
    Friend Sub RecordValidation(trace As ReportBuilderTurnTrace, stageName As String, result As ReportBuilderTypeValidationResult, reasonCode As String, Optional disposition As String = "")
        If trace Is Nothing OrElse result Is Nothing Then Return

        trace.Validation.Add(New ReportBuilderValidationTrace With {
            .StageName = If(stageName, "").Trim(),
            .Outcome = result.Outcome.ToString().ToLowerInvariant(),
            .Disposition = If(disposition, "").Trim(),
            .ReasonCode = If(reasonCode, "").Trim(),
            .Summary = If(result.Summary, "").Trim(),
            .IssueCount = If(result.Issues, New List(Of ReportBuilderTypeValidationIssue)()).Count
        })
        LogTraceEvent(trace, "reportbuilder.turn_trace_validation")
    End Sub

    ''' <summary>
    ''' Overwrites the repair fields except the attempt count, which never decreases within a turn.
    ''' For example, a prior 2 followed by a call with 1 keeps 2.
    ''' </summary>
    Friend Sub RecordRepair(trace As ReportBuilderTurnTrace, attempted As Boolean, attemptCount As Integer, outcome As String, reasonCode As String, summary As String)
        If trace Is Nothing Then Return

        trace.Repair.Attempted = attempted
        trace.Repair.AttemptCount = Math.Max(trace.Repair.AttemptCount, attemptCount)
        trace.Repair.Outcome = If(outcome, "").Trim()
        trace.Repair.ReasonCode = If(reasonCode, "").Trim()
        trace.Repair.Summary = SummarizeForTrace(summary)
        LogTraceEvent(trace, "reportbuilder.turn_trace_repair")
    End Sub

    ''' <summary>
    ''' Ends the turn. The completion time is taken here, not from the caller, and the final
    ''' snapshot is logged before the trace is unregistered. After this, RecordAgentInvocation calls
    ''' for the same chat find no active trace until the next Initialize.
    ''' </summary>
    Friend Sub Complete(trace As ReportBuilderTurnTrace, intent As String, queryAction As String, disposition As String, reasonCode As String, hasSql As Boolean, hasAnswer As Boolean, clarificationQuestion As String)
        If trace Is Nothing Then Return

        trace.CompletedAtUtc = Date.UtcNow
        trace.FinalDisposition.Intent = If(intent, "").Trim()
        trace.FinalDisposition.QueryAction = If(queryAction, "").Trim()
        trace.FinalDisposition.Disposition = If(disposition, "").Trim()
        trace.FinalDisposition.ReasonCode = If(reasonCode, "").Trim()
        trace.FinalDisposition.HasSql = hasSql
        trace.FinalDisposition.HasAnswer = hasAnswer
        trace.FinalDisposition.ClarificationQuestion = If(clarificationQuestion, "").Trim()
        LogTraceEvent(trace, "reportbuilder.turn_trace_completed")
        ReportBuilderActiveTraceRegistry.RemoveCurrent(trace.ChatId, trace)
    End Sub

    ''' <summary>
    ''' All five Ranked* helpers drop null wrappers and null items before taking the first 12. Null
    ''' entries therefore never use up a slot, and the input ranking order is preserved.
    ''' </summary>
    Private Function RankedJoinRules(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))) As List(Of ReportBuilderRankedTraceItem)
        Return (If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))())).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Take(12).
            Select(Function(item) New ReportBuilderRankedTraceItem With {
                .Id = item.Item.Id,
                .Name = $"{item.Item.FromTable}.{item.Item.FromColumn}->{item.Item.ToTable}.{item.Item.ToColumn}",
                .Kind = "join_rule",
                .Score = item.Score,
                .OutcomeScore = item.OutcomeScore,
                .ReasonCode = If(item.Item.IsPreferred, "preferred_join_rule", "ranked_join_rule")
            }).ToList()
    End Function

    Private Function RankedExamples(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))) As List(Of ReportBuilderRankedTraceItem)
        Return (If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))())).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Take(12).
            Select(Function(item) New ReportBuilderRankedTraceItem With {
                .Id = item.Item.Id,
                .Name = If(String.IsNullOrWhiteSpace(item.Item.Name), item.Item.SourceViewName, item.Item.Name),
                .Kind = "example_report",
                .Score = item.Score,
                .OutcomeScore = item.OutcomeScore,
                .ReasonCode = "curated_example_report"
            }).ToList()
    End Function

    Private Function RankedSuccessfulQueries(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As List(Of ReportBuilderRankedTraceItem)
        Return (If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))())).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Take(12).
            Select(Function(item) New ReportBuilderRankedTraceItem With {
                .Id = item.Item.Id,
                .Name = If(String.IsNullOrWhiteSpace(item.Item.Description), item.Item.UserRequest, item.Item.Description),
                .Kind = "successful_query",
                .Score = item.Score,
                .OutcomeScore = item.OutcomeScore,
                .ReasonCode = If(item.Item.DisabledAtUtc.HasValue, "disabled_successful_query", "validated_successful_query")
            }).ToList()
    End Function

    Private Function RankedRepairLessons(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))) As List(Of ReportBuilderRankedTraceItem)
        Return (If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))())).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Take(12).
            Select(Function(item) New ReportBuilderRankedTraceItem With {
                .Id = item.Item.Id,
                .Name = If(String.IsNullOrWhiteSpace(item.Item.Guidance), item.Item.LessonKind, item.Item.Guidance),
                .Kind = "repair_lesson",
                .Score = item.Score,
                .OutcomeScore = item.OutcomeScore,
                .ReasonCode = If(item.Item.DisabledAtUtc.HasValue, "disabled_repair_lesson", "validated_repair_lesson")
            }).ToList()
    End Function

    Private Function RankedMemories(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))) As List(Of ReportBuilderRankedTraceItem)
        Return (If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))())).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Take(12).
            Select(Function(item) New ReportBuilderRankedTraceItem With {
                .Id = item.Item.Id,
                .Name = item.Item.Content,
                .Kind = $"memory:{item.Item.Kind}",
                .Score = item.Score,
                .OutcomeScore = item.OutcomeScore,
                .ReasonCode = If(String.Equals(item.Item.Importance, "high", StringComparison.OrdinalIgnoreCase), "high_importance_memory", "ranked_memory")
            }).ToList()
    End Function

    ''' <summary>
    ''' Reads the selection trace by reflection because it arrives as a plain Object. Each element
    ''' must expose a non-blank "table" value or it is skipped. At most one column is taken per
    ''' element, from "column". A non-numeric confidence becomes 0, and a required flag that is not
    ''' "True" or "False" becomes False.
    ''' </summary>
    Private Function TraceTablesFromSelectionTrace(selectionTrace As Object, propertyName As String) As List(Of ReportBuilderSchemaTraceTable)
        Dim values = TryCast(TryGetPropertyValue(selectionTrace, propertyName), System.Collections.IEnumerable)
        If values Is Nothing Then Return New List(Of ReportBuilderSchemaTraceTable)()

        Dim tables As New List(Of ReportBuilderSchemaTraceTable)()
        For Each item In values.Cast(Of Object)()
            If item Is Nothing Then Continue For

            Dim tableKey = ReadTraceProperty(item, "table")
            If String.IsNullOrWhiteSpace(tableKey) Then Continue For

            Dim columnName = ReadTraceProperty(item, "column")
            Dim columns As New List(Of String)()
            If Not String.IsNullOrWhiteSpace(columnName) Then columns.Add(columnName.Trim())

            tables.Add(New ReportBuilderSchemaTraceTable With {
                .TableKey = tableKey.Trim(),
                .ReasonCode = ReadTraceProperty(item, "reason"),
                .Confidence = ReadTraceInteger(item, "confidence"),
                .Columns = columns,
                .SourceLane = ReadTraceProperty(item, "sourceLane"),
                .MatchedNeed = ReadTraceProperty(item, "matchedNeed"),
                .Disposition = ReadTraceProperty(item, "disposition"),
                .Required = ReadTraceBoolean(item, "required")
            })
        Next

        Return tables
    End Function

    ''' <summary>
    ''' Join paths come only from the "join" values on selected tables. Blank values are removed,
    ''' duplicates are dropped case-insensitively, and at most 20 are kept.
    ''' </summary>
    Private Function JoinPathsFromSelectionTrace(selectionTrace As Object) As List(Of String)
        Dim values = TryCast(TryGetPropertyValue(selectionTrace, "SelectedTables"), System.Collections.IEnumerable)
        If values Is Nothing Then Return New List(Of String)()

        Return values.Cast(Of Object)().
            Select(Function(item) ReadTraceProperty(item, "join")).
            Where(Function(joinText) Not String.IsNullOrWhiteSpace(joinText)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(20).
            ToList()
    End Function

    ''' <summary>
    ''' Property names are matched case-insensitively among the type's public properties, so "table"
    ''' finds a property named Table. Any exception from the getter is swallowed and reported as
    ''' Nothing, so a bad selection-trace element yields empty fields instead of failing the trace.
    ''' </summary>
    Private Function TryGetPropertyValue(instance As Object, propertyName As String) As Object
        If instance Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return Nothing

        Dim propertyInfo = instance.GetType().GetProperties().FirstOrDefault(Function(item) String.Equals(item.Name, propertyName, StringComparison.OrdinalIgnoreCase))
        If propertyInfo Is Nothing Then Return Nothing

        Try
            Return propertyInfo.GetValue(instance, Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ReadTraceProperty(instance As Object, propertyName As String) As String
        ' Missing properties and null values both become an empty string; other values use their
        ' ToString text, trimmed.
        Return If(TryGetPropertyValue(instance, propertyName)?.ToString(), "").Trim()
    End Function

    Private Function ReadTraceInteger(instance As Object, propertyName As String) As Integer
        Dim parsed As Integer
        Return If(Integer.TryParse(ReadTraceProperty(instance, propertyName), parsed), parsed, 0)
    End Function

    Private Function ReadTraceBoolean(instance As Object, propertyName As String) As Boolean
        Dim parsed As Boolean
        Return If(Boolean.TryParse(ReadTraceProperty(instance, propertyName), parsed), parsed, False)
    End Function

    ''' <summary>
    ''' Only trims and maps Nothing to an empty string. No length limit is applied, so full message
    ''' text reaches the trace.
    ''' </summary>
    Private Function SummarizeForTrace(value As String) As String
        Return (If(value, "")).Trim()
    End Function

    ''' <summary>
    ''' When the current pipeline dependency scope provides a trace sink, the event goes only to
    ''' that sink. In that case the diagnostics registry and chat logger are skipped. Otherwise the
    ''' trace is recorded in the diagnostics registry and a snapshot built for this event type is
    ''' logged under the chat id, connection name and report-builder chat type.
    ''' </summary>
    Private Sub LogTraceEvent(trace As ReportBuilderTurnTrace, eventType As String)
        If trace Is Nothing Then Return

        Dim dependencies = ReportBuilderPipelineDependencyScope.Current
        If Not dependencies Is Nothing AndAlso Not dependencies.TraceSink Is Nothing Then
            dependencies.TraceSink.LogTrace(trace, eventType)
            Return
        End If

        ReportBuilderTraceDiagnosticsRegistry.Record(trace)
        BridgitChatLogger.LogEvent(trace.ChatId, eventType, ReportBuilderTraceLogSnapshotBuilder.BuildForEvent(trace, eventType), trace.ConnectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub

End Module
