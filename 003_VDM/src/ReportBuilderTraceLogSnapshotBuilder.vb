' Turns a report-builder turn trace into anonymous objects shaped for JSON logging, with every
' list bounded so that a large trace still yields a log entry of limited size. Build returns one
' full snapshot of the turn. BuildForEvent picks only the slice that matches a lifecycle event
' name and wraps it in a shared envelope of trace identity and timestamps. Both paths go through
' the same per-section helpers: null entries and blank strings are dropped, the first N items are
' kept, and the result carries the pre-cap count and a truncated flag. The schema and context
' events send only a summary, plus a SHA-256 hash of the full section snapshot, so that log
' entries can be matched without repeating the whole section.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Friend Module ReportBuilderTraceLogSnapshotBuilder

    ''' <summary>
    ''' Caps on how many items each list section renders. The counts reported next to each list are
    ''' taken before these caps, so a reader can always see how much was left out.
    ''' </summary>
    Private Const MaxSchemaTables As Integer = 80
    Private Const MaxSchemaColumnsPerTable As Integer = 40
    Private Const MaxRejectedTables As Integer = 40
    Private Const MaxJoinPathCandidates As Integer = 60
    Private Const MaxOmittedTables As Integer = 80
    Private Const MaxOmittedColumns As Integer = 120
    Private Const MaxContextProtectedItems As Integer = 120
    Private Const MaxContextIncludedItems As Integer = 200
    Private Const MaxContextExcludedItems As Integer = 80
    Private Const MaxContextManifestSources As Integer = 120
    Private Const MaxPayloadDecisions As Integer = 20
    Private Const MaxStateTransitions As Integer = 50
    Private Const MaxValidationItems As Integer = 30
    ''' <summary>
    ''' Shared cap for every plain string list, including the lanes, evidence needs, coverage notes
    ''' and relevance signals in the nested snapshots.
    ''' </summary>
    Private Const MaxStringListItems As Integer = 80

    ''' <summary>
    ''' Returns Nothing for a missing trace and otherwise copies the scalar sections as they are.
    ''' Sections that can grow without limit (schema selection, validation, payload optimization,
    ''' context selection, state transitions and agent invocations) go through the bounded helpers.
    ''' </summary>
    Friend Function Build(trace As ReportBuilderTurnTrace) As Object
        If trace Is Nothing Then Return Nothing
        Return New With {
            .traceId = trace.TraceId,
            .chatId = trace.ChatId,
            .connectionName = trace.ConnectionName,
            .viewName = trace.ViewName,
            .startedAtUtc = trace.StartedAtUtc,
            .completedAtUtc = trace.CompletedAtUtc,
            .request = trace.Request,
            .routing = trace.Routing,
            .knowledgeRetrievalPlan = trace.KnowledgeRetrievalPlan,
            .knowledgeCoordination = trace.KnowledgeCoordination,
            .retrieval = trace.Retrieval,
            .schemaSelection = BuildSchemaSelectionSnapshot(trace.SchemaSelection),
            .planning = trace.Planning,
            .sqlGeneration = trace.SqlGeneration,
            .validation = BuildValidationSnapshot(trace.Validation),
            .repair = trace.Repair,
            .payloadOptimization = BuildPayloadOptimizationSnapshot(trace.PayloadOptimization),
            .contextSelection = BuildContextSelectionSnapshot(trace.ContextSelection),
            .stateTransitions = BuildStateTransitionSnapshot(trace.StateTransitions),
            .agentInvocations = BuildAgentInvocationSnapshot(trace.AgentInvocations),
            .finalDisposition = trace.FinalDisposition
        }
    End Function

    ''' <summary>
    ''' Matching ignores case and surrounding spaces, because the name is trimmed and lowercased
    ''' first. For example, "  ReportBuilder.Turn_Trace_Routing " selects the routing slice. Any
    ''' name that is not recognised, including Nothing, falls through to the completed snapshot. The
    ''' envelope, however, records the eventType exactly as the caller passed it.
    ''' </summary>
    Friend Function BuildForEvent(trace As ReportBuilderTurnTrace, eventType As String) As Object
        If trace Is Nothing Then Return Nothing

        Dim payload As Object
        Select Case If(eventType, "").Trim().ToLowerInvariant()
            Case "reportbuilder.turn_trace_started"
                payload = New With {.request = trace.Request}
            Case "reportbuilder.turn_trace_routing"
                payload = New With {.routing = trace.Routing}
            Case "reportbuilder.turn_trace_knowledge_retrieval_plan"
                payload = New With {.knowledgeRetrievalPlan = trace.KnowledgeRetrievalPlan}
            Case "reportbuilder.turn_trace_knowledge_coordination"
                payload = New With {.knowledgeCoordination = trace.KnowledgeCoordination}
            Case "reportbuilder.turn_trace_retrieval"
                payload = New With {.retrieval = trace.Retrieval}
            Case "reportbuilder.turn_trace_schema"
                ' Sends a summary with a hash in place of the full schema snapshot. The hash lets
                ' this entry be matched against a full snapshot of the same selection logged by
                ' Build.
                payload = New With {.schemaSelection = BuildSchemaSelectionCorrelationSnapshot(trace)}
            Case "reportbuilder.turn_trace_planning"
                payload = New With {.planning = trace.Planning}
            Case "reportbuilder.turn_trace_sql_generation"
                payload = New With {.sqlGeneration = trace.SqlGeneration}
            Case "reportbuilder.turn_trace_validation"
                payload = New With {.validation = BuildValidationSnapshot(trace.Validation)}
            Case "reportbuilder.turn_trace_repair"
                payload = New With {.repair = trace.Repair}
            Case "reportbuilder.turn_trace_payload_optimizer"
                payload = New With {.payloadOptimization = BuildPayloadOptimizationSnapshot(trace.PayloadOptimization)}
            Case "reportbuilder.turn_trace_context_manifest"
                payload = New With {
                    .contextManifest = BuildContextManifestSnapshot(trace.PayloadOptimization?.ContextManifest)
                }
            Case "reportbuilder.turn_trace_context_selection"
                payload = New With {.contextSelection = BuildContextSelectionCorrelationSnapshot(trace)}
            Case "reportbuilder.turn_trace_state_transition"
                ' Null entries are filtered out before LastOrDefault, so the reported transition
                ' is the latest non-null one. The count matches the same filtered list, and an
                ' empty or missing list gives Nothing and 0.
                Dim transitions = If(trace.StateTransitions, Enumerable.Empty(Of ReportBuilderStateTransitionTrace)()).Where(Function(item) item IsNot Nothing).ToList()
                payload = New With {
                    .transition = transitions.LastOrDefault(),
                    .transitionCount = transitions.Count
                }
            Case "reportbuilder.turn_trace_agent_invocation"
                payload = New With {
                    .agentInvocations = BuildAgentInvocationSnapshot(trace.AgentInvocations),
                    .modelCallCount = CountSemanticModelCalls(trace.AgentInvocations),
                    .conditionalRepairCount = CountConditionalRepairCalls(trace.AgentInvocations)
                }
            Case "reportbuilder.turn_trace_completed"
                payload = BuildCompletedTraceSnapshot(trace)
            Case Else
                payload = BuildCompletedTraceSnapshot(trace)
        End Select

        Return BuildTraceEventEnvelope(trace, eventType, payload)
    End Function

    ''' <summary>
    ''' Supplies the fields common to all per-event entries, so each entry can be tied to its turn
    ''' without looking inside the payload. A missing eventType becomes an empty string.
    ''' </summary>
    Private Function BuildTraceEventEnvelope(trace As ReportBuilderTurnTrace, eventType As String, payload As Object) As Object
        Return New With {
            .traceId = trace.TraceId,
            .chatId = trace.ChatId,
            .connectionName = trace.ConnectionName,
            .viewName = trace.ViewName,
            .startedAtUtc = trace.StartedAtUtc,
            .completedAtUtc = trace.CompletedAtUtc,
            .eventType = If(eventType, ""),
            .payload = payload
        }
    End Function

    ''' <summary>
    ''' userRequestRevision falls back to 0 when the request or its revision is missing. The hash is
    ''' taken over the bounded output of BuildSchemaSelectionSnapshot, not over the raw selection.
    ''' As a result, tables or columns beyond the caps do not change it, while any change to that
    ''' method's fields or their order does.
    ''' </summary>
    Private Function BuildSchemaSelectionCorrelationSnapshot(trace As ReportBuilderTurnTrace) As Object
        Dim selection = trace?.SchemaSelection
        If selection Is Nothing Then Return Nothing
        Return New With {
            .traceId = trace.TraceId,
            .reasonCode = If(selection.ReasonCode, ""),
            .userRequestRevision = If(trace.Request?.UserRequestRevision, 0L),
            .payloadHash = BuildPayloadHash(BuildSchemaSelectionSnapshot(selection)),
            .catalogTables = selection.CatalogTableCount,
            .catalogColumns = selection.CatalogColumnCount,
            .selectedTables = selection.SelectedTableCount,
            .selectedColumns = selection.SelectedColumnCount,
            .omittedColumns = selection.OmittedColumnCount
        }
    End Function

    ''' <summary>
    ''' The item counts here skip null entries but are not capped, so they can be larger than the
    ''' item lists held inside the hashed snapshot. coverageOutcome is an empty string rather than
    ''' Nothing when there is no coverage audit or no outcome.
    ''' </summary>
    Private Function BuildContextSelectionCorrelationSnapshot(trace As ReportBuilderTurnTrace) As Object
        Dim contract = trace?.ContextSelection
        If contract Is Nothing Then Return Nothing
        Return New With {
            .traceId = trace.TraceId,
            .stageName = If(contract.StageName, ""),
            .userRequestRevision = If(trace.Request?.UserRequestRevision, 0L),
            .payloadHash = BuildPayloadHash(BuildContextSelectionSnapshot(contract)),
            .protectedCount = If(contract.ProtectedItems, Enumerable.Empty(Of ReportBuilderContextSelectionItem)()).Count(Function(item) item IsNot Nothing),
            .includedCount = If(contract.IncludedItems, Enumerable.Empty(Of ReportBuilderContextSelectionItem)()).Count(Function(item) item IsNot Nothing),
            .excludedCount = If(contract.ExcludedItems, Enumerable.Empty(Of ReportBuilderContextSelectionItem)()).Count(Function(item) item IsNot Nothing),
            .coverageOutcome = If(contract.Coverage?.Outcome, "")
        }
    End Function

    ''' <summary>
    ''' Serializes the anonymous object to JSON, encodes it as UTF-8 and hashes it with SHA-256. The
    ''' digest is returned as lowercase hex text. A Nothing payload gives an empty string rather
    ''' than a hash of "null". Equal snapshots produce equal hashes only as long as the serialized
    ''' property order stays the same.
    ''' </summary>
    Private Function BuildPayloadHash(payload As Object) As String
        If payload Is Nothing Then Return ""
        Dim bytes = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(payload))
        Using sha256 As SHA256 = SHA256.Create()
            Return Net48.ToHexString(sha256.ComputeHash(bytes)).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Lighter than Build. Retrieval is reduced to its Diagnostics, schema selection, payload
    ''' optimization and context selection use their summary forms, and state transitions are
    ''' reduced to a non-null count. Unlike Build, it has no trace-identity fields, because
    ''' BuildTraceEventEnvelope adds them.
    ''' </summary>
    Private Function BuildCompletedTraceSnapshot(trace As ReportBuilderTurnTrace) As Object
        Return New With {
            .request = trace.Request,
            .routing = trace.Routing,
            .knowledgeRetrievalPlan = trace.KnowledgeRetrievalPlan,
            .knowledgeCoordination = trace.KnowledgeCoordination,
            .retrieval = trace.Retrieval?.Diagnostics,
            .schemaSelection = BuildSchemaSelectionSummarySnapshot(trace.SchemaSelection),
            .planning = trace.Planning,
            .sqlGeneration = trace.SqlGeneration,
            .validation = BuildValidationSnapshot(trace.Validation),
            .repair = trace.Repair,
            .payloadOptimization = BuildPayloadOptimizationSummarySnapshot(trace.PayloadOptimization),
            .contextSelection = BuildContextSelectionSummarySnapshot(trace.ContextSelection),
            .stateTransitionCount = If(trace.StateTransitions, Enumerable.Empty(Of ReportBuilderStateTransitionTrace)()).Count(Function(item) item IsNot Nothing),
            .agentInvocations = BuildAgentInvocationSnapshot(trace.AgentInvocations),
            .modelCallCount = CountSemanticModelCalls(trace.AgentInvocations),
            .conditionalRepairCount = CountConditionalRepairCalls(trace.AgentInvocations),
            .finalDisposition = trace.FinalDisposition
        }
    End Function

    ''' <summary>
    ''' Keeps the first 40 non-null invocations in their original order. This cap is a literal here
    ''' rather than one of the named constants above.
    ''' </summary>
    Private Function BuildAgentInvocationSnapshot(items As IEnumerable(Of ReportBuilderAgentInvocationTrace)) As List(Of ReportBuilderAgentInvocationTrace)
        Return If(items, Enumerable.Empty(Of ReportBuilderAgentInvocationTrace)()).
            Where(Function(item) item IsNot Nothing).
            Take(40).
            ToList()
    End Function

    ''' <summary>
    ''' Counts non-null invocations whose ConditionalRepair flag is false.
    ''' CountConditionalRepairCalls counts the true case, so the two together partition all non-null
    ''' invocations.
    ''' </summary>
    Private Function CountSemanticModelCalls(items As IEnumerable(Of ReportBuilderAgentInvocationTrace)) As Integer
        Return If(items, Enumerable.Empty(Of ReportBuilderAgentInvocationTrace)()).
            Count(Function(item) item IsNot Nothing AndAlso Not item.ConditionalRepair)
    End Function

    Private Function CountConditionalRepairCalls(items As IEnumerable(Of ReportBuilderAgentInvocationTrace)) As Integer
        Return If(items, Enumerable.Empty(Of ReportBuilderAgentInvocationTrace)()).
            Count(Function(item) item IsNot Nothing AndAlso item.ConditionalRepair)
    End Function

    ''' <summary>
    ''' Used by Build, and also by BuildContextSelectionCorrelationSnapshot as the input to the
    ''' payload hash. Changing its shape therefore changes those hashes as well.
    ''' </summary>
    Friend Function BuildContextSelectionSnapshot(contract As ReportBuilderContextSelectionContract) As Object
        If contract Is Nothing Then Return Nothing
        Return New With {
            .stageName = contract.StageName,
            .evidenceNeeds = BuildEvidenceNeedsSnapshot(contract.EvidenceNeeds),
            .coverage = BuildCoverageSnapshot(contract.Coverage),
            .protectedItems = BuildContextItemListSnapshot(contract.ProtectedItems, MaxContextProtectedItems),
            .includedItems = BuildContextItemListSnapshot(contract.IncludedItems, MaxContextIncludedItems),
            .excludedItems = BuildContextItemListSnapshot(contract.ExcludedItems, MaxContextExcludedItems)
        }
    End Function

    ''' <summary>
    ''' Keeps evidence needs and coverage but replaces the three item lists with non-null counts.
    ''' Those counts are not capped by the context item limits.
    ''' </summary>
    Private Function BuildContextSelectionSummarySnapshot(contract As ReportBuilderContextSelectionContract) As Object
        If contract Is Nothing Then Return Nothing
        Return New With {
            .stageName = contract.StageName,
            .evidenceNeeds = BuildEvidenceNeedsSnapshot(contract.EvidenceNeeds),
            .coverage = BuildCoverageSnapshot(contract.Coverage),
            .protectedItemCount = If(contract.ProtectedItems, Enumerable.Empty(Of ReportBuilderContextSelectionItem)()).Count(Function(item) item IsNot Nothing),
            .includedItemCount = If(contract.IncludedItems, Enumerable.Empty(Of ReportBuilderContextSelectionItem)()).Count(Function(item) item IsNot Nothing),
            .excludedItemCount = If(contract.ExcludedItems, Enumerable.Empty(Of ReportBuilderContextSelectionItem)()).Count(Function(item) item IsNot Nothing)
        }
    End Function

    ''' <summary>
    ''' Null tables are removed before anything is counted. This lets the rendered counts and
    ''' truncated flags below agree with what BuildSchemaTableListSnapshot actually emits. For
    ''' example, 95 non-null selected tables give 80 rendered, selectedTableRenderedCount 80 and
    ''' selectedTablesTruncated true.
    ''' </summary>
    Friend Function BuildSchemaSelectionSnapshot(selection As ReportBuilderSchemaSelectionTrace) As Object
        If selection Is Nothing Then Return Nothing

        Dim selectedTables = If(selection.SelectedTables, Enumerable.Empty(Of ReportBuilderSchemaTraceTable)()).
            Where(Function(table) table IsNot Nothing).
            ToList()
        Dim rejectedTables = If(selection.RejectedTables, Enumerable.Empty(Of ReportBuilderSchemaTraceTable)()).
            Where(Function(table) table IsNot Nothing).
            ToList()

        Return New With {
            .reasonCode = selection.ReasonCode,
            .deliveryMode = selection.DeliveryMode,
            .catalogTableCount = selection.CatalogTableCount,
            .catalogColumnCount = selection.CatalogColumnCount,
            .selectedTableCount = selection.SelectedTableCount,
            .selectedColumnCount = selection.SelectedColumnCount,
            .omittedColumnCount = selection.OmittedColumnCount,
            .promptCharacterCount = selection.PromptCharacterCount,
            .budgetProfile = selection.BudgetProfile,
            .budgetTableLimit = selection.BudgetTableLimit,
            .budgetColumnLimitPerTable = selection.BudgetColumnLimitPerTable,
            .budgetTotalColumnLimit = selection.BudgetTotalColumnLimit,
            .budgetPromptTargetCharacters = selection.BudgetPromptTargetCharacters,
            .relationshipContextSummary = selection.RelationshipContextSummary,
            .relationshipContextHash = selection.RelationshipContextHash,
            .relationshipContextCharacterCount = selection.RelationshipContextCharacterCount,
            .forcedTableMatches = BuildStringListSnapshot(selection.ForcedTableMatches, MaxStringListItems),
            .suppressedIdentifiers = BuildStringListSnapshot(selection.SuppressedIdentifiers, MaxStringListItems),
            .inactiveOnlyTables = BuildStringListSnapshot(selection.InactiveOnlyTables, MaxStringListItems),
            .allowedInactiveOnlyTables = BuildStringListSnapshot(selection.AllowedInactiveOnlyTables, MaxStringListItems),
            .selectedTables = BuildSchemaTableListSnapshot(selectedTables, MaxSchemaTables),
            .selectedTableRenderedCount = Math.Min(selectedTables.Count, MaxSchemaTables),
            .selectedTablesTruncated = selectedTables.Count > MaxSchemaTables,
            .rejectedTables = BuildSchemaTableListSnapshot(rejectedTables, MaxRejectedTables),
            .rejectedTableRenderedCount = Math.Min(rejectedTables.Count, MaxRejectedTables),
            .rejectedTablesTruncated = rejectedTables.Count > MaxRejectedTables,
            .joinPathCandidates = BuildStringListSnapshot(selection.JoinPathCandidates, MaxJoinPathCandidates),
            .coverageGap = selection.CoverageGap,
            .omittedTables = BuildStringListSnapshot(selection.OmittedTables, MaxOmittedTables),
            .omittedColumns = BuildStringListSnapshot(selection.OmittedColumns, MaxOmittedColumns)
        }
    End Function

    ''' <summary>
    ''' omittedColumnCount comes from the trace's own counter, while omittedColumnCount2 is the
    ''' length of the OmittedColumns list. The two are reported side by side and can differ. Both
    ''' list lengths count every entry, blank ones included, whereas BuildStringListSnapshot drops
    ''' blanks.
    ''' </summary>
    Private Function BuildSchemaSelectionSummarySnapshot(selection As ReportBuilderSchemaSelectionTrace) As Object
        If selection Is Nothing Then Return Nothing
        Return New With {
            .reasonCode = selection.ReasonCode,
            .deliveryMode = selection.DeliveryMode,
            .catalogTableCount = selection.CatalogTableCount,
            .catalogColumnCount = selection.CatalogColumnCount,
            .selectedTableCount = selection.SelectedTableCount,
            .selectedColumnCount = selection.SelectedColumnCount,
            .omittedColumnCount = selection.OmittedColumnCount,
            .promptCharacterCount = selection.PromptCharacterCount,
            .budgetProfile = selection.BudgetProfile,
            .relationshipContextSummary = selection.RelationshipContextSummary,
            .relationshipContextHash = selection.RelationshipContextHash,
            .relationshipContextCharacterCount = selection.RelationshipContextCharacterCount,
            .coverageGap = selection.CoverageGap,
            .omittedTableCount = If(selection.OmittedTables, New List(Of String)()).Count,
            .omittedColumnCount2 = If(selection.OmittedColumns, New List(Of String)()).Count
        }
    End Function

    ''' <summary>
    ''' A negative limit is raised to zero, which gives an empty list. Null tables are skipped
    ''' before the limit is applied, so the limit counts only real tables.
    ''' </summary>
    Private Function BuildSchemaTableListSnapshot(tables As IEnumerable(Of ReportBuilderSchemaTraceTable), tableLimit As Integer) As List(Of Object)
        Return If(tables, Enumerable.Empty(Of ReportBuilderSchemaTraceTable)()).
            Where(Function(table) table IsNot Nothing).
            Take(Math.Max(0, tableLimit)).
            Select(Function(table) BuildSchemaTableSnapshot(table)).
            ToList()
    End Function

    ''' <summary>
    ''' Blank column names are dropped before counting. The first 40 remaining columns are rendered,
    ''' and the three per-column dictionaries are filtered to just those rendered columns, so every
    ''' metadata entry lines up with a listed column. For example, 52 columns of which 3 are blank
    ''' give columnCount 49, renderedColumnCount 40 and truncated true.
    ''' </summary>
    Private Function BuildSchemaTableSnapshot(table As ReportBuilderSchemaTraceTable) As Object
        If table Is Nothing Then Return Nothing
        Dim allColumns = If(table.Columns, Enumerable.Empty(Of String)()).
            Where(Function(column) Not String.IsNullOrWhiteSpace(column)).
            ToList()
        Dim columns = allColumns.Take(MaxSchemaColumnsPerTable).ToList()
        Return New With {
            .tableKey = table.TableKey,
            .reasonCode = table.ReasonCode,
            .confidence = table.Confidence,
            .sourceLane = table.SourceLane,
            .matchedNeed = table.MatchedNeed,
            .disposition = table.Disposition,
            .required = table.Required,
            .columnCount = allColumns.Count,
            .renderedColumnCount = columns.Count,
            .truncated = allColumns.Count > columns.Count,
            .columns = columns,
            .columnReasonCodes = BuildDictionarySnapshot(table.ColumnReasonCodes, columns),
            .columnMatchedNeeds = BuildDictionarySnapshot(table.ColumnMatchedNeeds, columns),
            .columnSourceLanes = BuildDictionarySnapshot(table.ColumnSourceLanes, columns)
        }
    End Function

    ''' <summary>
    ''' decisionCount is the number of non-null decisions, while only the first 20 are rendered in
    ''' detail. decisionsTruncated is true exactly when that count exceeds 20.
    ''' </summary>
    Private Function BuildPayloadOptimizationSnapshot(payloadOptimization As ReportBuilderPayloadOptimizationTrace) As Object
        If payloadOptimization Is Nothing Then Return Nothing
        Dim decisions = If(payloadOptimization.Decisions, Enumerable.Empty(Of ReportBuilderPayloadOptimizationDecisionTrace)()).
            Where(Function(decision) decision IsNot Nothing).
            ToList()
        Return New With {
            .reasonCode = payloadOptimization.ReasonCode,
            .policyName = payloadOptimization.PolicyName,
            .confidenceScore = payloadOptimization.ConfidenceScore,
            .fallbackReason = payloadOptimization.FallbackReason,
            .expandedLanes = BuildStringListSnapshot(payloadOptimization.ExpandedLanes, MaxStringListItems),
            .protectedLanes = BuildStringListSnapshot(payloadOptimization.ProtectedLanes, MaxStringListItems),
            .decisionCount = decisions.Count,
            .decisions = decisions.
                Take(MaxPayloadDecisions).
                Select(Function(decision) BuildPayloadDecisionSnapshot(decision)).
                ToList(),
            .decisionsTruncated = decisions.Count > MaxPayloadDecisions,
            .contextManifest = BuildContextManifestSnapshot(payloadOptimization.ContextManifest)
        }
    End Function

    ''' <summary>
    ''' Matches BuildPayloadOptimizationSnapshot except that the decision list and its truncated
    ''' flag are dropped. decisionCount is kept, so the completed-event summary still shows how many
    ''' decisions were made.
    ''' </summary>
    Private Function BuildPayloadOptimizationSummarySnapshot(payloadOptimization As ReportBuilderPayloadOptimizationTrace) As Object
        If payloadOptimization Is Nothing Then Return Nothing
        Dim decisions = If(payloadOptimization.Decisions, Enumerable.Empty(Of ReportBuilderPayloadOptimizationDecisionTrace)()).
            Where(Function(decision) decision IsNot Nothing).
            ToList()
        Return New With {
            .reasonCode = payloadOptimization.ReasonCode,
            .policyName = payloadOptimization.PolicyName,
            .confidenceScore = payloadOptimization.ConfidenceScore,
            .fallbackReason = payloadOptimization.FallbackReason,
            .expandedLanes = BuildStringListSnapshot(payloadOptimization.ExpandedLanes, MaxStringListItems),
            .protectedLanes = BuildStringListSnapshot(payloadOptimization.ProtectedLanes, MaxStringListItems),
            .decisionCount = decisions.Count,
            .contextManifest = BuildContextManifestSnapshot(payloadOptimization.ContextManifest)
        }
    End Function

    Private Function BuildPayloadDecisionSnapshot(decision As ReportBuilderPayloadOptimizationDecisionTrace) As Object
        If decision Is Nothing Then Return Nothing
        Return New With {
            .stageName = decision.StageName,
            .reasonCode = decision.ReasonCode,
            .policyName = decision.PolicyName,
            .confidenceScore = decision.ConfidenceScore,
            .fallbackReason = decision.FallbackReason,
            .baselineBudget = decision.BaselineBudget,
            .optimizedBudget = decision.OptimizedBudget,
            .expandedLanes = BuildStringListSnapshot(decision.ExpandedLanes, MaxStringListItems),
            .protectedLanes = BuildStringListSnapshot(decision.ProtectedLanes, MaxStringListItems),
            .includedContextSources = BuildStringListSnapshot(decision.IncludedContextSources, MaxStringListItems),
            .excludedContextSources = BuildStringListSnapshot(decision.ExcludedContextSources, MaxStringListItems),
            .contextCompressionReason = decision.ContextCompressionReason,
            .contextRelevanceSignals = BuildStringListSnapshot(decision.ContextRelevanceSignals, MaxStringListItems)
        }
    End Function

    ''' <summary>
    ''' Both source lists share the same cap. Each list reports its own count and truncated flag, so
    ''' they are capped independently of each other.
    ''' </summary>
    Private Function BuildContextManifestSnapshot(manifest As ReportBuilderContextManifestTrace) As Object
        If manifest Is Nothing Then Return Nothing
        Return New With {
            .includedSources = BuildManifestSourceListSnapshot(manifest.IncludedSources, MaxContextManifestSources),
            .excludedSources = BuildManifestSourceListSnapshot(manifest.ExcludedSources, MaxContextManifestSources),
            .compressionReason = manifest.CompressionReason,
            .approximateCharacters = manifest.ApproximateCharacters,
            .topRelevanceSignals = BuildStringListSnapshot(manifest.TopRelevanceSignals, MaxStringListItems)
        }
    End Function

    ''' <summary>
    ''' truncated compares the non-null total with the number actually rendered. With a limit of 120
    ''' and 130 non-null sources, it gives count 130, 120 items and truncated true. A limit of zero
    ''' or below renders nothing and marks any non-empty input as truncated.
    ''' </summary>
    Private Function BuildManifestSourceListSnapshot(sources As IEnumerable(Of ReportBuilderContextManifestSourceTrace), limit As Integer) As Object
        Dim allSources = If(sources, Enumerable.Empty(Of ReportBuilderContextManifestSourceTrace)()).
            Where(Function(source) source IsNot Nothing).
            ToList()
        Dim selected = allSources.Take(Math.Max(0, limit)).Select(Function(source) New With {
                .sourceName = source.SourceName,
                .lane = source.Lane,
                .disposition = source.Disposition,
                .reasonCode = source.ReasonCode,
                .approximateCharacters = source.ApproximateCharacters,
                .relevanceSignals = BuildStringListSnapshot(source.RelevanceSignals, MaxStringListItems)
            }).ToList()
        Return New With {
            .count = allSources.Count,
            .items = selected,
            .truncated = allSources.Count > selected.Count
        }
    End Function

    ''' <summary>
    ''' Validation entries are passed through as the original trace objects rather than reshaped, so
    ''' every property they expose reaches the log. Only their number is limited.
    ''' </summary>
    Private Function BuildValidationSnapshot(validation As IEnumerable(Of ReportBuilderValidationTrace)) As Object
        Dim allItems = If(validation, Enumerable.Empty(Of ReportBuilderValidationTrace)()).
            Where(Function(item) item IsNot Nothing).
            ToList()
        Dim selected = allItems.Take(MaxValidationItems).ToList()
        Return New With {
            .count = allItems.Count,
            .items = selected,
            .truncated = allItems.Count > MaxValidationItems
        }
    End Function

    ''' <summary>
    ''' Used only by Build. The per-event paths report the latest transition and a count instead of
    ''' this list, and state transitions are passed through as the original objects in the same way
    ''' as validation entries.
    ''' </summary>
    Private Function BuildStateTransitionSnapshot(transitions As IEnumerable(Of ReportBuilderStateTransitionTrace)) As Object
        Dim allItems = If(transitions, Enumerable.Empty(Of ReportBuilderStateTransitionTrace)()).
            Where(Function(item) item IsNot Nothing).
            ToList()
        Dim selected = allItems.Take(MaxStateTransitions).ToList()
        Return New With {
            .count = allItems.Count,
            .items = selected,
            .truncated = allItems.Count > MaxStateTransitions
        }
    End Function

    ''' <summary>
    ''' Every evidence category is bounded with the same string-list cap. Each one therefore appears
    ''' as a count, an items list and a truncated flag, never as a bare array.
    ''' </summary>
    Private Function BuildEvidenceNeedsSnapshot(needs As ReportBuilderEvidenceNeeds) As Object
        If needs Is Nothing Then Return Nothing
        Return New With {
            .fields = BuildStringListSnapshot(needs.Fields, MaxStringListItems),
            .tables = BuildStringListSnapshot(needs.Tables, MaxStringListItems),
            .requiredSqlTables = BuildStringListSnapshot(needs.RequiredSqlTables, MaxStringListItems),
            .filters = BuildStringListSnapshot(needs.Filters, MaxStringListItems),
            .outputs = BuildStringListSnapshot(needs.Outputs, MaxStringListItems),
            .joins = BuildStringListSnapshot(needs.Joins, MaxStringListItems),
            .currentSqlDependencies = BuildStringListSnapshot(needs.CurrentSqlDependencies, MaxStringListItems),
            .selectedExamples = BuildStringListSnapshot(needs.SelectedExamples, MaxStringListItems),
            .repairNeeds = BuildStringListSnapshot(needs.RepairNeeds, MaxStringListItems)
        }
    End Function

    ''' <summary>
    ''' A missing audit gives Nothing, while a present audit with empty lists gives entries with
    ''' count 0 and an empty items list.
    ''' </summary>
    Private Function BuildCoverageSnapshot(coverage As ReportBuilderContextCoverageAudit) As Object
        If coverage Is Nothing Then Return Nothing
        Return New With {
            .outcome = coverage.Outcome,
            .missingRequiredNeeds = BuildStringListSnapshot(coverage.MissingRequiredNeeds, MaxStringListItems),
            .needsClarification = BuildStringListSnapshot(coverage.NeedsClarification, MaxStringListItems),
            .needsRetrievalSubstep = BuildStringListSnapshot(coverage.NeedsRetrievalSubstep, MaxStringListItems),
            .notFound = BuildStringListSnapshot(coverage.NotFound, MaxStringListItems),
            .notes = BuildStringListSnapshot(coverage.Notes, MaxStringListItems)
        }
    End Function

    ''' <summary>
    ''' Each item is copied into a fixed set of fields rather than serialized whole. Any property
    ''' added to the item type stays out of the log until it is listed here.
    ''' </summary>
    Private Function BuildContextItemListSnapshot(items As IEnumerable(Of ReportBuilderContextSelectionItem), limit As Integer) As Object
        Dim allItems = If(items, Enumerable.Empty(Of ReportBuilderContextSelectionItem)()).
            Where(Function(item) item IsNot Nothing).
            ToList()
        Dim selectedItems = allItems.Take(Math.Max(0, limit))
        Dim renderedItems = selectedItems.Select(Function(item) New With {
            .itemId = item.ItemId,
            .itemName = item.ItemName,
            .sourceLane = item.SourceLane,
            .reasonCode = item.ReasonCode,
            .matchedNeed = item.MatchedNeed,
            .score = item.Score,
            .disposition = item.Disposition,
            .required = item.Required
        }).ToList()
        Return New With {
            .count = allItems.Count,
            .items = renderedItems,
            .truncated = allItems.Count > renderedItems.Count
        }
    End Function

    ''' <summary>
    ''' Null, empty and whitespace-only strings are dropped before counting. For example, {"a", " ",
    ''' Nothing, "b"} with a limit of 1 gives count 2, items {"a"} and truncated true. Order is kept
    ''' and duplicates are not removed.
    ''' </summary>
    Private Function BuildStringListSnapshot(values As IEnumerable(Of String), limit As Integer) As Object
        Dim allValues = If(values, Enumerable.Empty(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()
        Dim selected = allValues.Take(Math.Max(0, limit)).ToList()
        Return New With {
            .count = allValues.Count,
            .items = selected,
            .truncated = allValues.Count > selected.Count
        }
    End Function

    ''' <summary>
    ''' Returns an empty dictionary, never Nothing, when either input is missing. Only keys that are
    ''' present in values are copied. A null value becomes an empty string and other values are
    ''' trimmed.
    ''' </summary>
    Private Function BuildDictionarySnapshot(values As IDictionary(Of String, String), keys As IEnumerable(Of String)) As Dictionary(Of String, String)
        ' The snapshot ignores case in its keys. Two requested keys that differ only by case
        ' therefore land in a single entry, and the later one wins. Whether such a key is found at
        ' all depends on the comparer of the values dictionary, because ContainsKey and the
        ' indexer use it.
        Dim snapshot As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If values Is Nothing OrElse keys Is Nothing Then Return snapshot
        For Each key In keys
            If String.IsNullOrWhiteSpace(key) OrElse Not values.ContainsKey(key) Then Continue For
            snapshot(key) = If(values(key), "").Trim()
        Next
        Return snapshot
    End Function

End Module
