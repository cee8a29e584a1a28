' Builds the callback bundles that hand the orchestrator's own helpers to the knowledge-reuse,
' SQL-repair, SQL-generation and schema-lookup working-context services. Each factory fills a
' callbacks object with lambdas that call back into orchestrator members or into `_dependencies`,
' then returns it or passes it to a service constructor. Values known only at build time, such as
' the saved-example service and the schema lookup coordinator, are captured by the lambdas and
' reused on every later call. The repair and generation paths share helpers such as
' `BuildContractResponse` and `BuildSafeQueryResponseAsync`, but pass a different final flag to
' `BuildSafeQueryResponseAsync`.
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports ReportBuilderPromptCatalog

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Two saved-example callbacks go to a service object, and the rest go straight to orchestrator
    ''' methods.
    ''' </summary>
    Private Function BuildKnowledgeReuseCallbacks() As ReportBuilderKnowledgeReuseCallbacks
        ' A single service instance is created per bundle and captured by both saved-example
        ' lambdas, so those two callbacks share it for the bundle's lifetime.
        Dim savedExampleResponseService = CreateSavedExampleResponseService()

        Return New ReportBuilderKnowledgeReuseCallbacks() With {
            .TryBuildRetrievedSavedExampleParameterValueResponseAsync = Function(ctx, latestUserMessage, token) savedExampleResponseService.TryBuildRetrievedSavedExampleParameterValueResponseAsync(ctx, latestUserMessage, token),
            .IsRetrieveSavedExampleQueryIntent = Function(payload) IsRetrieveSavedExampleQueryIntent(payload),
            .ClearPendingQueryClarification = Sub(ctx) ClearPendingQueryClarification(ctx),
            .TryBuildSavedExampleQueryReviewResponseAsync = Function(ctx, latestUserMessage, token) savedExampleResponseService.TryBuildSavedExampleQueryReviewResponseAsync(ctx, latestUserMessage, token),
            .SelectRelevantExamples = Function(ctx) SelectRelevantExamples(ctx),
            .BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx)
        }
    End Function

    ''' <summary>
    ''' The coordinator passed in is captured by both schema-prompt lambdas, so every repair step
    ''' built from this bundle looks up schema through the same coordinator.
    ''' </summary>
    Private Function BuildSqlRepairCallbacks(schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator) As ReportBuilderSqlRepairCallbacks
        Dim callbacks = New ReportBuilderSqlRepairCallbacks()

        callbacks.ClearPendingQueryClarification = Sub(ctx) ClearPendingQueryClarification(ctx)
        callbacks.BuildContractResponse = Function(payload, responseId, ctx) BuildContractResponse(payload, responseId, ctx)
        callbacks.BuildManualRepairSchemaPromptAsync = Function(ctx, token) BuildManualRepairSchemaPromptAsync(ctx, schemaLookupCoordinator, token)
        callbacks.BuildPreApplyRepairSchemaPromptAsync = Function(ctx, validation, latestUserMessage, token) BuildPreApplyRepairSchemaPromptAsync(ctx, schemaLookupCoordinator, validation, latestUserMessage, token)
        ' The model is resolved on each repair run from the fixed stage name "SQL Repair Agent"
        ' and the context. The repair output is constrained by the same SQL builder schema the
        ' generation flow uses, so repaired and generated payloads share one shape.
        callbacks.RunRepairAgentAsync = Function(ctx, schemaPrompt, token) _dependencies.RepairCoordinator.RepairAsync(ctx.ChatId, ResolveSqlCapacityStageModel("SQL Repair Agent", ctx), BuildRepairInput(ctx, schemaPrompt), BuildSqlBuilderSchema(), token)
        callbacks.NormalizeSummary = Function(primary, fallback) NormalizeSummary(primary, fallback)
        callbacks.TrimForPrompt = Function(value, maxLength) TrimForPrompt(value, maxLength)
        callbacks.BuildValidationIssueDetails = Function(validation) BuildValidationIssueDetails(validation)
        callbacks.BuildValidationFailureAnswer = Function(validation) BuildValidationFailureAnswer(validation)
        callbacks.PreserveRepairVdmDateTokens = Function(ctx, repairedSql) PreserveRepairVdmDateTokens(ctx, repairedSql)
        callbacks.PreserveRepairParameterValues = Function(ctx, repairedSql) PreserveRepairParameterValues(ctx, repairedSql)
        callbacks.BuildBlockedSqlPreviewAnswer = Function(fallback) BuildBlockedSqlPreviewAnswer(fallback)
        callbacks.BuildBlockedSqlPreviewExplanation = Function(validationSummary, fallback) BuildBlockedSqlPreviewExplanation(validationSummary, fallback)
        callbacks.BuildAppliedQueryExplanation = Function(ctx, fallback) BuildAppliedQueryExplanation(ctx, fallback)
        callbacks.BuildQueryResponseExplanationAsync = Function(ctx, repairedSql, repairExplanation, token) BuildQueryResponseExplanationAsync(ctx, repairedSql, repairExplanation, token)
        ' Each validation builds a fresh safety service from the current safety callbacks. The
        ' last argument to `Evaluate` is passed as False.
        callbacks.ValidateRepairedSql = Function(ctx, repairedSql, repairExplanation)
                                            Return New ReportBuilderSqlSafetyService(BuildSqlSafetyCallbacks()).Evaluate(ctx, repairedSql, repairExplanation, False)
                                        End Function
        ' The final argument is False here, while the generation bundle passes True to the same
        ' helper.
        callbacks.BuildSafeQueryResponseAsync = Function(ctx, repairedSql, repairExplanation, repairResponseId, token) BuildSafeQueryResponseAsync(ctx, repairedSql, repairExplanation, repairResponseId, token, False)

        Return callbacks
    End Function

    ''' <summary>
    ''' `GenerateSqlAsync` is set in the initializer and the remaining callbacks are assigned
    ''' afterwards. The finished bundle is passed straight to the flow service's constructor.
    ''' </summary>
    Private Function CreateSqlGenerationFlowService() As ReportBuilderSqlGenerationFlowService
        Dim callbacks = New ReportBuilderSqlGenerationFlowCallbacks() With {
            .GenerateSqlAsync = Function(chatId, model, useKnowledgeOverride, input, schema, token) _dependencies.SqlGenerator.GenerateAsync(chatId, model, useKnowledgeOverride, input, schema, token)
        }

        callbacks.ResolveStageModel = Function(stageName) ResolveStageModel(stageName)
        ' The stage name is ignored, so every stage that asks for a high-capability model gets the
        ' same resolver result.
        callbacks.ResolveHighCapabilityStageModel = Function(stageName) BridgitModelResolver.ResolveHighCapabilityModel()
        callbacks.BuildSqlBuilderSchema = Function() BuildSqlBuilderSchema()
        callbacks.EnsureSqlPayload = Function(payload) EnsurePayload(payload)
        callbacks.NormalizeSummary = Function(value, fallback) NormalizeSummary(value, fallback)
        ' The final argument is True here, while the repair bundle passes False to the same
        ' helper.
        callbacks.BuildSafeQueryResponseAsync = Function(ctx, sql, explanation, responseId, token) BuildSafeQueryResponseAsync(ctx, sql, explanation, responseId, token, True)
        callbacks.BuildContractResponse = Function(payload, responseId, ctx) BuildContractResponse(payload, responseId, ctx)
        callbacks.ResolveCurrentSqlForModification = Function(ctx) ResolveCurrentSqlForModification(ctx)
        callbacks.LooksLikeReadOnlySql = Function(sql) LooksLikeReadOnlySql(sql)
        callbacks.TrimForPrompt = Function(value, maxCharacters) TrimForPrompt(value, maxCharacters)
        ' The caller cannot change these settings: all four flags are fixed at True and the stage
        ' label is fixed at "SQL Builder Agent".
        callbacks.BuildRuntimeContext = Function(ctx) BuildRuntimeContext(ctx, True, True, True, True, "SQL Builder Agent")
        ' The layout scope comes from the latest user message together with the prior substantive
        ' one, and examples are rendered in full direct-reuse mode.
        callbacks.BuildDirectReuseExampleContext = Function(ctx, alternateExamples) BuildExplicitExampleContext(
            alternateExamples,
            ReportBuilderImportedLayoutContextHelper.ResolveLayoutScope(ctx.LatestUserMessage, ctx.PriorSubstantiveUserMessage),
            ReportBuilderExampleRenderMode.DirectReuseFull)
        callbacks.ExtractSqlProjections = Function(sql) ExtractSqlProjections(sql)
        callbacks.ExtractKnowledgeFieldTokens = Function(text) ExtractKnowledgeFieldTokens(text)
        callbacks.BuildEffectiveTaskRequest = Function(ctx) BuildEffectiveTaskRequest(ctx)
        ' The continuity review goes through the generic agent invoker with a fixed agent name,
        ' key, prompt and output schema. Only the chat id, model and input vary, and both trailing
        ' flags are passed as False.
        callbacks.ReviewCurrentOutputContinuityAsync = Function(chatId, model, input, token) InvokeAgentAsync(Of CurrentOutputContinuityAgentPayload)(chatId, "Current Output Continuity Agent", "current-output-continuity", model, CurrentOutputContinuityAgent(), input, ReportBuilderAgentSchemaFactory.BuildCurrentOutputContinuitySchema(), token, False, False)

        Return New ReportBuilderSqlGenerationFlowService(callbacks)
    End Function

    ''' <summary>
    ''' Because this factory is Shared, its callbacks can reach only shared members and no
    ''' orchestrator instance state.
    ''' </summary>
    Private Shared Function CreateSchemaLookupWorkingContextService() As ReportBuilderSchemaLookupWorkingContextService
        Dim callbacks = New ReportBuilderSchemaLookupWorkingContextCallbacks()

        callbacks.EnsureWorkingContext = Sub(ctx) EnsureWorkingContext(ctx)
        callbacks.PersistWorkingContext = Sub(ctx) PersistWorkingContext(ctx)
        callbacks.LogWorkingContextUpdated = Sub(ctx, sourceStage) LogWorkingContextUpdated(ctx, sourceStage)

        Return New ReportBuilderSchemaLookupWorkingContextService(callbacks)
    End Function

End Class
