' Builds the schema context for a report-builder request and records what was selected in chat
' logs and the request trace. BuildAndTraceAsync hands the build to the schema context service,
' then calls Record with the same context and reason; Record can also be called directly with an
' existing result. Record writes a summary log event and builds a decision text from the reason,
' budget profile and optimizer reason code. It then updates the trace and logs a selection
' snapshot when the trace holds one. Feature flags come from the current pipeline dependency
' scope, with environment settings as the fallback.
Imports System.Text.Json.Nodes

Friend NotInheritable Class ReportBuilderSchemaLookupCoordinator
    Private ReadOnly _schemaContextService As ReportBuilderSchemaContextService

    Friend Sub New(Optional schemaContextService As ReportBuilderSchemaContextService = Nothing)
        ' Without an injected service, a new default service is created for this coordinator.
        _schemaContextService = If(schemaContextService, New ReportBuilderSchemaContextService())
    End Sub

    Friend Async Function BuildAndTraceAsync(context As ReportBuilderRequestContext,
                                             reason As String,
                                             latestRequest As String,
                                             currentReportContext As String,
                                             conversationContext As String,
                                             cancellationToken As Threading.CancellationToken,
                                             Optional workingContext As ReportBuilderWorkingContext = Nothing,
                                             Optional intentPayload As IntentAgentPayload = Nothing) As Task(Of ReportBuilderSchemaContextResult)
        ' A missing context gives an empty connection name, and an explicit working context takes
        ' precedence over the one stored on the request context.
        Dim schemaResult = Await _schemaContextService.BuildSchemaContextAsync(
            If(context?.ConnectionName, ""),
            latestRequest,
            currentReportContext,
            conversationContext,
            cancellationToken,
            If(workingContext, context?.WorkingContext),
            context,
            intentPayload).ConfigureAwait(False)
        ' Recording happens only after the build completes; if the awaited build throws, the
        ' exception propagates and nothing is recorded.
        Record(context, reason, schemaResult)
        Return schemaResult
    End Function

    Friend Sub Record(context As ReportBuilderRequestContext,
                      reason As String,
                      schemaResult As ReportBuilderSchemaContextResult)
        ' Without a request context there is no chat id or trace to write to, so nothing is
        ' recorded.
        If context Is Nothing Then
            Return
        End If

        Dim featureFlags = ResolveFeatureFlags()
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.schema_context_built",
            BuildSchemaContextBuiltLogPayload(reason, schemaResult, featureFlags),
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())

        ' The decision text starts from the trimmed reason or "schema_context", then gains
        ' semicolon-separated markers. For example, reason "retry" with a focused_adaptive budget
        ' and optimizer code "trimmed" becomes "retry;adaptive_schema_budget_expanded;trimmed".
        Dim decisionText = If(String.IsNullOrWhiteSpace(reason), "schema_context", reason.Trim())
        If schemaResult IsNot Nothing AndAlso
           String.Equals(schemaResult.BudgetProfile, "focused_adaptive", StringComparison.OrdinalIgnoreCase) Then
            decisionText &= ";adaptive_schema_budget_expanded"
        End If
        If schemaResult IsNot Nothing AndAlso schemaResult.PayloadOptimizationDecision IsNot Nothing Then
            ' The optimizer decision goes to the trace and to its own log event; its reason code
            ' is added to the decision text only when it is not blank.
            ReportBuilderTraceCollector.RecordPayloadOptimization(context.Trace, schemaResult.PayloadOptimizationDecision)
            LogPayloadOptimizerDecision(context, schemaResult.PayloadOptimizationDecision)

            If Not String.IsNullOrWhiteSpace(schemaResult.PayloadOptimizationDecision.ReasonCode) Then
                decisionText &= $";{schemaResult.PayloadOptimizationDecision.ReasonCode}"
            End If
        End If
        ' RecordSchema is called even when schemaResult is Nothing, and then receives the
        ' reason-only decision text.
        ReportBuilderTraceCollector.RecordSchema(context.Trace, schemaResult, decisionText)
        If schemaResult IsNot Nothing AndAlso schemaResult.ContextSelectionContract IsNot Nothing Then
            ReportBuilderContextSelectionContractService.RecordTrace(context, schemaResult.ContextSelectionContract)
        End If

        ' This reads the trace after RecordSchema and the contract trace have run, and is skipped
        ' when the trace or its SchemaSelection is Nothing.
        If schemaResult IsNot Nothing AndAlso context.Trace IsNot Nothing AndAlso context.Trace.SchemaSelection IsNot Nothing Then
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.schema_context_selection",
                ReportBuilderTraceLogSnapshotBuilder.BuildSchemaSelectionSnapshot(context.Trace.SchemaSelection),
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End If
    End Sub

    Private Shared Function ResolveFeatureFlags() As ReportBuilderFeatureFlags
        ' Flags from the scoped dependency set win; otherwise they are read from the environment
        ' on each call.
        Dim dependencies = ReportBuilderPipelineDependencyScope.Current
        If dependencies IsNot Nothing AndAlso dependencies.FeatureFlags IsNot Nothing Then
            Return dependencies.FeatureFlags
        End If

        Return ReportBuilderFeatureFlags.FromEnvironment()
    End Function

    Private Shared Function BuildSchemaContextBuiltLogPayload(reason As String,
                                                              schemaResult As ReportBuilderSchemaContextResult,
                                                              featureFlags As ReportBuilderFeatureFlags) As JsonObject
        ' Falls back to environment flags when Nothing is passed in.
        Dim flags = If(featureFlags, ReportBuilderFeatureFlags.FromEnvironment())
        ' The prompt is hashed even when empty, so the summary always has a promptSha256 key,
        ' while the full text is added only when a flag allows it.
        Dim prompt = If(schemaResult?.Prompt, "")
        ' Each field is null-safe: missing values become empty strings, False or 0, and missing
        ' lists count as 0, so a Nothing result still yields the same keys.
        Dim payload = New JsonObject From {
            {"reason", If(reason, "")},
            {"deliveryMode", If(schemaResult?.DeliveryMode, "")},
            {"catalogCacheHit", If(schemaResult?.CatalogCacheHit, False)},
            {"catalogSharedInFlight", If(schemaResult?.CatalogSharedInFlight, False)},
            {"catalogTableCount", If(schemaResult?.CatalogTableCount, 0)},
            {"catalogColumnCount", If(schemaResult?.CatalogColumnCount, 0)},
            {"selectedTableCount", If(schemaResult?.SelectedTableCount, 0)},
            {"selectedColumnCount", If(schemaResult?.SelectedColumnCount, 0)},
            {"omittedColumnCount", If(schemaResult?.OmittedColumnCount, 0)},
            {"coverageGap", If(schemaResult?.CoverageGap, "")},
            {"budgetProfile", If(schemaResult?.BudgetProfile, "")},
            {"budgetTableLimit", If(schemaResult?.BudgetTableLimit, 0)},
            {"budgetColumnLimitPerTable", If(schemaResult?.BudgetColumnLimitPerTable, 0)},
            {"budgetTotalColumnLimit", If(schemaResult?.BudgetTotalColumnLimit, 0)},
            {"budgetPromptTargetCharacters", If(schemaResult?.BudgetPromptTargetCharacters, 0)},
            {"omittedTableCount", If(schemaResult?.OmittedTables, New List(Of String)()).Count},
            {"omittedColumnDiagnosticCount", If(schemaResult?.OmittedColumns, New List(Of String)()).Count},
            {"forcedTableMatchCount", If(schemaResult?.ForcedTableMatches, New List(Of String)()).Count},
            {"promptCharacterCount", If(schemaResult?.PromptCharacterCount, 0)},
            {"promptSha256", ReportBuilderAgentInvoker.ComputeSha256Hex(prompt)},
            {"relationshipContextSummary", If(schemaResult?.RelationshipContextSummary, "")},
            {"relationshipContextHash", If(schemaResult?.RelationshipContextHash, "")},
            {"relationshipContextCharacterCount", If(schemaResult?.RelationshipContextCharacterCount, 0)},
            {"fullPayloadLogging", flags.ChatLogFullPayloads},
            {"excerptLogging", flags.PayloadOptimizerLogExcerpts}
        }
        ' Full payload logging takes precedence over excerpts. With both flags off the prompt text
        ' is left out and only its length and hash are logged; excerpts pass a 3000-character
        ' limit to TruncateForLog.
        If flags.ChatLogFullPayloads Then
            payload("prompt") = JsonValue.Create(prompt)
        ElseIf flags.PayloadOptimizerLogExcerpts Then
            payload("promptExcerpt") = JsonValue.Create(ReportBuilderAgentInvoker.TruncateForLog(prompt, 3000))
        End If

        Return payload
    End Function

    Private Shared Sub LogPayloadOptimizerDecision(context As ReportBuilderRequestContext,
                                                   decision As ReportBuilderPayloadOptimizationDecision)
        If context Is Nothing OrElse decision Is Nothing Then
            Return
        End If

        ' Every string field defaults to empty and every list to an empty list, so the event keeps
        ' the same shape; numeric fields are passed as they are.
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.payload_optimizer_decision",
            New With {
                .stageName = If(decision.StageName, ""),
                .policyName = If(decision.PolicyName, ""),
                .reasonCode = If(decision.ReasonCode, ""),
                .fallbackReason = If(decision.FallbackReason, ""),
                .confidenceScore = decision.ConfidenceScore,
                .baselineBudget = decision.BaselineBudget,
                .optimizedBudget = decision.OptimizedBudget,
                .expandedLanes = If(decision.ExpandedLanes, New List(Of String)()),
                .protectedLanes = If(decision.ProtectedLanes, New List(Of String)()),
                .includedContextSources = If(decision.IncludedContextSources, New List(Of String)()),
                .excludedContextSources = If(decision.ExcludedContextSources, New List(Of String)()),
                .contextCompressionReason = If(decision.ContextCompressionReason, ""),
                .contextRelevanceSignals = If(decision.ContextRelevanceSignals, New List(Of String)()),
                .requestShapeSignature = If(decision.RequestShapeSignature, ""),
                .payloadDecisionSignature = If(decision.PayloadDecisionSignature, "")
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
    End Sub
End Class
