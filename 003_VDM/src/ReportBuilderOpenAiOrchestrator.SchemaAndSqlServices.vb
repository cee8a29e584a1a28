' Constructs the orchestrator's helper services, each through its own Private Shared factory that
' returns a new instance on every call and keeps no state in this file. Most factories fill a
' callbacks object whose delegates are lambdas forwarding to Shared helpers of this class, so a
' service reaches the orchestrator's logic only through those delegates and needs no orchestrator
' instance. Several helpers are wired into more than one service, including
' ExtractTopLevelSelectClause, LooksLikeReadOnlySql, ResolveCurrentSqlForModification,
' ExtractSqlProjections, ExtractKnowledgeFieldTokens and BuildEffectiveTaskRequest, so a change to
' one of them changes the behaviour of every service that receives it.
Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    Private Shared Function CreateSqlProjectionService() As ReportBuilderSqlProjectionService

        ' Only one delegate is set, so the projection service gets its top-level SELECT extraction
        ' from this class and nothing else.
        Return New ReportBuilderSqlProjectionService(New ReportBuilderSqlProjectionCallbacks() With {
        .ExtractTopLevelSelectClause = Function(sql) ExtractTopLevelSelectClause(sql)
    })

    End Function

    Private Shared Function CreateSchemaResultSetRefinementService() As ReportBuilderSchemaResultSetRefinementService

        ' Each lambda forwards its single argument unchanged, so the refinement service applies
        ' the same normalization, tokenizing and stop-word rules as the rest of the class.
        Return New ReportBuilderSchemaResultSetRefinementService(New ReportBuilderSchemaResultSetRefinementCallbacks() With {
        .SlashCommandArgumentRequestsExecutableSql = Function(value) SlashCommandArgumentRequestsExecutableSql(value),
        .NormalizeSchemaLookupMatchScope = Function(value) NormalizeSchemaLookupMatchScope(value),
        .ExtractSchemaTextTokens = Function(value) ExtractSchemaTextTokens(value),
        .NormalizeSchemaLookupSeparatorless = Function(value) NormalizeSchemaLookupSeparatorless(value),
        .IsSchemaLookupStopWord = Function(value) IsSchemaLookupStopWord(value),
        .BuildSchemaLookupTextProfile = Function(value) BuildSchemaLookupTextProfile(value)
    })

    End Function

    Private Shared Function CreateSchemaLookupResolutionService() As ReportBuilderSchemaLookupResolutionService

        ' The service takes no callbacks, and all three constructor arguments are
        ' Integer.MaxValue.
        Return New ReportBuilderSchemaLookupResolutionService(Integer.MaxValue, Integer.MaxValue, Integer.MaxValue)

    End Function

    Private Shared Function CreateProtectedSchemaFieldResolutionService() As ReportBuilderProtectedSchemaFieldResolutionService

        ' The trailing Integer.MaxValue is a constructor argument of the service, separate from
        ' the per-call maxCharacters value that TrimForPrompt receives.
        Return New ReportBuilderProtectedSchemaFieldResolutionService(
        New ReportBuilderProtectedSchemaFieldResolutionCallbacks() With {
            .ExtractSchemaObjectLookupHints = Function(value) ExtractSchemaObjectLookupHints(value),
            .ExtractSqlProjections = Function(sql) ExtractSqlProjections(sql),
            .ResolveCurrentSqlForModification = Function(ctx) ResolveCurrentSqlForModification(ctx),
            .TrimForPrompt = Function(value, maxCharacters) TrimForPrompt(value, maxCharacters)
        }, Integer.MaxValue)

    End Function

    Private Shared Function CreateVdmParameterService() As ReportBuilderVdmParameterService

        ' ResolveExistingConversationSql is wired into this service only, while
        ' LooksLikeReadOnlySql is shared with the revision safety service, so both services apply
        ' the same read-only test to SQL.
        Return New ReportBuilderVdmParameterService(
        New ReportBuilderVdmParameterCallbacks() With {
            .ShouldBypassParameterizedValueRequest = Function(ctx, sql) ShouldBypassParameterizedValueRequest(ctx, sql),
            .LooksLikeReadOnlySql = Function(sql) LooksLikeReadOnlySql(sql),
            .ResolveExistingConversationSql = Function(ctx) ResolveExistingConversationSql(ctx)
        })

    End Function

    Private Shared Function CreateContractResponseService() As ReportBuilderContractResponseService

        ' Unlike the other factories, this one passes ResponseText and VdmParameters directly
        ' rather than a callbacks object.
        Return New ReportBuilderContractResponseService(ResponseText, VdmParameters)

    End Function

    Private Shared Function CreateSqlRevisionSafetyService() As ReportBuilderSqlRevisionSafetyService

        ' This factory wires the most callbacks, covering read-only detection, top-level clause
        ' and keyword search, projection extraction and normalization, and knowledge field tokens.
        ' If the signature of any of these helpers changes, the matching delegate type in the
        ' callbacks class has to change with it.
        Return New ReportBuilderSqlRevisionSafetyService(
        New ReportBuilderSqlRevisionSafetyCallbacks() With {
            .ResolveApprovedUnboundedSql = Function(ctx) ResolveApprovedUnboundedSql(ctx),
            .LooksLikeReadOnlySql = Function(sql) LooksLikeReadOnlySql(sql),
            .ExtractTopLevelFromAndTail = Function(sql) ExtractTopLevelFromAndTail(sql),
            .FindTopLevelKeyword = Function(text, keyword, startIndex) FindTopLevelKeyword(text, keyword, startIndex),
            .ExtractTopLevelSelectClause = Function(sql) ExtractTopLevelSelectClause(sql),
            .ExtractSqlProjections = Function(sql) ExtractSqlProjections(sql),
            .ResolveCurrentSqlForModification = Function(ctx) ResolveCurrentSqlForModification(ctx),
            .IsSuppliedParameterValueRevision = Function(ctx, sql) IsSuppliedParameterValueRevision(ctx, sql),
            .NormalizeSqlProjectionText = Function(value) NormalizeSqlProjectionText(value),
            .ExtractKnowledgeFieldTokens = Function(value) ExtractKnowledgeFieldTokens(value)
        })

    End Function

    Private Shared Function CreatePlannerSchemaGapService() As ReportBuilderPlannerSchemaGapService

        ' The gap service receives only the effective task request builder and the knowledge field
        ' tokenizer.
        Return New ReportBuilderPlannerSchemaGapService(
        New ReportBuilderPlannerSchemaGapCallbacks() With {
            .BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx),
            .ExtractKnowledgeFieldTokens = Function(value) ExtractKnowledgeFieldTokens(value)
        })

    End Function

    Private Shared Function CreateKnowledgeContextPolicyService() As ReportBuilderKnowledgeContextPolicyService

        ' ResolveCurrentProviderKind is adapted to a one-argument delegate by always passing
        ' Nothing as its second argument, and HasGroundedKnowledgeMatch is closed over
        ' KnowledgeSuccessfulQuery so the delegate applies only to successful-query items.
        Return New ReportBuilderKnowledgeContextPolicyService(
        New ReportBuilderKnowledgeContextPolicyCallbacks() With {
            .BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx),
            .ResolveCurrentProviderKind = Function(connectionName) ResolveCurrentProviderKind(connectionName, Nothing),
            .ResolveCurrentSqlForModification = Function(ctx) ResolveCurrentSqlForModification(ctx),
            .HasCompleteLastSchemaResultSet = Function(ctx) HasCompleteLastSchemaResultSet(ctx),
            .ShouldUseNarrowCurrentSqlRevisionPath = Function(ctx) ShouldUseNarrowCurrentSqlRevisionPath(ctx),
            .ExtractKnowledgeFieldTokens = Function(value) ExtractKnowledgeFieldTokens(value),
            .HasGroundedSuccessfulQueryMatch = Function(item) HasGroundedKnowledgeMatch(Of KnowledgeSuccessfulQuery)(item)
        })

    End Function

    Private Shared Function CreateRuntimeContextService() As ReportBuilderRuntimeContextService

        ' EnsureWorkingContext is wired as a Sub lambda because it returns no value, while every
        ' other callback here returns the prompt, guidance or request that its helper builds.
        Return New ReportBuilderRuntimeContextService(
        New ReportBuilderRuntimeContextCallbacks() With {
            .EnsureWorkingContext = Sub(ctx) EnsureWorkingContext(ctx),
            .BuildConversationTaskFramePrompt = Function(ctx) BuildConversationTaskFramePrompt(ctx),
            .BuildTargetedKnowledgeContext = Function(ctx, stageName) BuildTargetedKnowledgeContext(ctx, stageName),
            .BuildClarificationRecoveryGuidance = Function(ctx) BuildClarificationRecoveryGuidance(ctx),
            .BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx)
        })

    End Function

End Class
