' Builds the three collaborating services the orchestrator relies on for prompt input rendering,
' knowledge relevance and targeted knowledge context. Each factory fills a callbacks object with
' lambdas that forward their arguments unchanged to the orchestrator's own shared helpers, then
' hands that object to the service constructor. The services thus reach orchestrator logic only
' through these delegates. The lambdas capture no instance state, so the factories can be called
' in any order and each call returns a fresh service.
Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Each call creates a new rendering service. The delegates let it reach the orchestrator's
    ''' prompt builders, SQL resolvers and text trimming without referencing this class.
    ''' </summary>
    Private Shared Function CreateAgentInputRenderingService() As ReportBuilderAgentInputRenderingService
        Dim callbacks As New ReportBuilderAgentInputRenderingCallbacks() With {
            .BuildConversationTaskFramePrompt = Function(ctx) BuildConversationTaskFramePrompt(ctx),
            .BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx),
            .BuildExplainCurrentReportOrQueryContext = Function(ctx) BuildExplainCurrentReportOrQueryContext(ctx),
            .BuildLastSavedExampleReferenceSummary = Function(ctx) BuildLastSavedExampleReferenceSummary(ctx),
            .BuildRuntimeContext = Function(ctx, includeKnowledge, includeSystemPrompt, includeCurrentReport, includeConversationBridge, stageName) _
               BuildRuntimeContext(ctx, includeKnowledge, includeSystemPrompt, includeCurrentReport, includeConversationBridge, stageName),
            .BuildWorkingContextPrompt = Function(ctx, stageName) BuildWorkingContextPrompt(ctx, stageName),
            .HasActiveSavedExampleSelectionContext = Function(ctx) HasActiveSavedExampleSelectionContext(ctx),
            .IsExplainSlashCommand = Function(ctx) IsExplainSlashCommand(ctx),
            .LooksLikeReadOnlySql = Function(sql) LooksLikeReadOnlySql(sql),
            .NormalizeSummary = Function(primary, fallback) NormalizeSummary(primary, fallback),
            .ResolveApprovedUnboundedSql = Function(ctx) ResolveApprovedUnboundedSql(ctx),
            .ResolveCurrentSqlForModification = Function(ctx) ResolveCurrentSqlForModification(ctx),
            .ResolveCurrentSqlSourceLabel = Function(ctx) ResolveCurrentSqlSourceLabel(ctx),
            .ResolvePendingRejectedSqlCorrectionContext = Function(ctx)
                                                              ' The delegate returns a single value, so it adapts
                                                              ' the Try pattern. The ByRef variable starts as
                                                              ' Nothing and is returned only when the Try call
                                                              ' reports success.
                                                              Dim pendingRejectedSqlCorrectionContext As BuilderChatContext = Nothing
                                                              ' A False result yields Nothing even if the Try call
                                                              ' assigned the variable. The service therefore
                                                              ' treats Nothing as "no pending rejected-SQL
                                                              ' correction" and never receives a partial value.
                                                              Return If(TryGetPendingRejectedSqlCorrectionContext(ctx, pendingRejectedSqlCorrectionContext), pendingRejectedSqlCorrectionContext, Nothing)
                                                          End Function,
            .ResolvePendingUnboundedRunSql = Function(ctx) ResolvePendingUnboundedRunSql(ctx),
            .TrimForPrompt = Function(text, maxCharacters) TrimForPrompt(text, maxCharacters)
        }
        Return New ReportBuilderAgentInputRenderingService(callbacks)
    End Function

    ''' <summary>
    ''' The relevance service receives only three hooks: the effective task request, the SQL already
    ''' in the conversation, and the check that this SQL's filters are grounded enough for direct
    ''' reuse.
    ''' </summary>
    Private Shared Function CreateKnowledgeRelevanceService() As ReportBuilderKnowledgeRelevanceService
        Dim callbacks As New ReportBuilderKnowledgeRelevanceCallbacks() With {
            .BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx),
            .ResolveExistingConversationSql = Function(ctx) ResolveExistingConversationSql(ctx),
            .AreSqlFiltersGroundedForDirectReuse = Function(ctx, sql) AreSqlFiltersGroundedForDirectReuse(ctx, sql)
        }
        Return New ReportBuilderKnowledgeRelevanceService(callbacks)
    End Function

    ''' <summary>
    ''' This service gets the widest hook set. It has a stage-to-policy builder, the
    ''' payload-optimizer policy step, a per-kind relevance predicate and a per-kind renderer for
    ''' each knowledge kind, plus the example-suppression check for SQL revisions.
    ''' </summary>
    Private Shared Function CreateTargetedKnowledgeContextService() As ReportBuilderTargetedKnowledgeContextService
        Dim callbacks As New ReportBuilderTargetedKnowledgeContextCallbacks() With {
            .ApplyPayloadOptimizerKnowledgePolicy = Function(ctx, stageName, policy, selection) ApplyPayloadOptimizerKnowledgePolicy(ctx, stageName, policy, selection),
            .BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx),
            .BuildExplicitExampleContext = Function(examples, layoutScope, renderMode) BuildExplicitExampleContext(examples, layoutScope, renderMode),
            .BuildKnowledgeContextPolicy = Function(stageName) BuildKnowledgeContextPolicy(stageName),
            .BuildProfileGuidanceContext = Function(profile) BuildProfileGuidanceContext(profile),
            .BuildSelectedJoinRuleContext = Function(items) BuildSelectedJoinRuleContext(items),
            .BuildSelectedMemoryContext = Function(items) BuildSelectedMemoryContext(items),
            .BuildSelectedRepairLessonContext = Function(items) BuildSelectedRepairLessonContext(items),
            .BuildSelectedSuccessfulQueryContext = Function(items) BuildSelectedSuccessfulQueryContext(items),
            .BuildSelectedSuccessfulQuerySummaryContext = Function(items) BuildSelectedSuccessfulQuerySummaryContext(items),
            .BuildSelectedJoinSkeletonSupportContext = Function(items) BuildSelectedJoinSkeletonSupportContext(items),
            .BuildSuccessfulQueryShapeSignature = Function(query) BuildSuccessfulQueryShapeSignature(query),
            .EnsureKnowledgeSelection = Function(ctx) EnsureKnowledgeSelection(ctx),
            .IsExampleReportRelevantToStage = Function(item, ctx, policy) IsExampleReportRelevantToStage(item, ctx, policy),
            .IsJoinSkeletonSupportRelevantToStage = Function(item, ctx, policy) IsJoinSkeletonSupportRelevantToStage(item, ctx, policy),
            .IsMemoryRelevantToStage = Function(item, ctx, policy) IsMemoryRelevantToStage(item, ctx, policy),
            .IsRepairLessonRelevantToStage = Function(item, ctx, stageName, policy) IsRepairLessonRelevantToStage(item, ctx, stageName, policy),
            .IsSuccessfulQueryRelevantToStage = Function(item, ctx, policy) IsSuccessfulQueryRelevantToStage(item, ctx, policy),
            .ShouldSuppressExamplesForCurrentSqlRevision = Function(ctx, selection) ShouldSuppressExamplesForCurrentSqlRevision(ctx, selection)
        }
        ' The service gets its own callbacks instance. Because each factory call builds a new
        ' object, no delegate set is shared between services.
        Return New ReportBuilderTargetedKnowledgeContextService(callbacks)
    End Function
End Class
