' Turns this orchestrator's own methods into the callback objects that two response services use,
' one for saved-example requests and one for memory-intent requests. Each factory fills a
' callbacks object through an initializer, mostly with AddressOf delegates. A few members use
' lambdas to reshape arguments or reach a dependency, and the service receives that object in its
' constructor. Control then passes to the service, which calls back into this class whenever it
' needs a payload built, the agent invoked or state saved. Every delegate is bound to this
' instance, so the services share its fields and dependencies rather than holding copies of their
' own.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTreeList.Nodes
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.AI
Imports Microsoft.Web.WebView2.Core

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Builds a new saved-example service on each call, with its callbacks bound to this instance's
    ''' methods. The BuildSafeQueryResponseAsync lambda always passes True as the final argument, so
    ''' this service cannot pass False. The ApplyStoredReportParameters lambda ignores the
    ''' placeholders argument and reads parameters, SQL and variable filters from the candidate. If
    ''' the candidate is Nothing, it passes Nothing for all three rather than failing here.
    ''' </summary>
    Private Function CreateSavedExampleResponseService() As ReportBuilderSavedExampleResponseService
        ' Because the lambdas capture this instance, _dependencies.KnowledgeRepository and
        ' SavedExampleReviews are read when LoadProfile or ResolveReview actually runs, not when
        ' the service is built, so a later change to either field is seen by an existing service.
        ' SearchTableUsageCandidates is wired to SearchSavedExampleTableUsageCandidates despite
        ' the different name, and QueueOpenedReportRun only forwards its two arguments unchanged.
        ' Anyone renaming a callback member must update both this initializer and the callbacks
        ' type, since each delegate's signature has to match its target method's.
        Return New ReportBuilderSavedExampleResponseService(New ReportBuilderSavedExampleResponseCallbacks With {
            .ApplySuppliedVdmParameterValues = AddressOf ApplySuppliedVdmParameterValues,
            .BuildAmbiguousSavedExampleQueryAnswer = AddressOf BuildAmbiguousSavedExampleQueryAnswer,
            .BuildAvailableSavedExampleCandidateNames = AddressOf BuildAvailableSavedExampleCandidateNames,
            .BuildAvailableSavedExamplesAnswer = AddressOf BuildAvailableSavedExamplesAnswer,
            .BuildSavedExampleCatalogCategories = AddressOf BuildSavedExampleCatalogCategories,
            .ClassifySavedExampleCatalogAsync = AddressOf ClassifySavedExampleCatalogAsync,
            .ResolveVisibleSavedExampleSelectionAsync = AddressOf ResolveVisibleSavedExampleSelectionAsync,
            .BuildContractResponse = AddressOf BuildContractResponse,
            .BuildEffectiveTaskRequest = AddressOf BuildEffectiveTaskRequest,
            .BuildSafeQueryResponseAsync = Function(ctx, candidateSql, candidateExplanation, responseId, token) BuildSafeQueryResponseAsync(ctx, candidateSql, candidateExplanation, responseId, token, True),
            .BuildSavedExampleCandidateSourceLabel = AddressOf BuildSavedExampleCandidateSourceLabel,
            .BuildSavedExampleFilterInspectionAnswer = AddressOf BuildSavedExampleFilterInspectionAnswer,
            .BuildSavedExampleFilterTargetDisplayText = AddressOf BuildSavedExampleFilterTargetDisplayText,
            .BuildSavedExampleQueryNotFoundAnswer = AddressOf BuildSavedExampleQueryNotFoundAnswer,
            .BuildSavedExampleQueryReviewExplanation = AddressOf BuildSavedExampleQueryReviewExplanation,
            .BuildSavedExamplesCatalogFactsForPolishing = AddressOf BuildSavedExamplesCatalogFactsForPolishing,
            .BuildSavedExamplesFactsForPolishing = AddressOf BuildSavedExamplesFactsForPolishing,
            .BuildSavedExampleTableUsageClarificationAnswer = AddressOf BuildSavedExampleTableUsageClarificationAnswer,
            .BuildVdmParameterValueRequest = AddressOf BuildVdmParameterValueRequest,
            .ExtractVdmParameterPlaceholders = AddressOf ExtractVdmParameterPlaceholders,
            .IsParameterizedExampleReportCandidate = AddressOf IsParameterizedExampleReportCandidate,
            .IsSavedExampleFilterInspectionRequest = AddressOf IsSavedExampleFilterInspectionRequest,
            .LoadProfile = Function(connectionName) _dependencies.KnowledgeRepository.LoadProfile(connectionName),
            .NormalizeRetrievedSavedExampleSqlForReview = AddressOf NormalizeRetrievedSavedExampleSqlForReview,
            .ApplyStoredReportParameters = Function(ctx, candidate, placeholders) ApplyStoredReportParameters(ctx, candidate?.Parameters, candidate?.Sql, candidate?.VariableFilters),
            .MarkRetrievedSavedExampleRunParameterPrompt = AddressOf MarkRetrievedSavedExampleRunParameterPrompt,
            .QueueOpenedReportRun = Function(chatId, sqlToApplyBeforeRun) QueueOpenedReportRun(chatId, sqlToApplyBeforeRun),
            .ResolveReview = Function(ctx, profile) SavedExampleReviews.Resolve(ctx, profile),
            .SaveLastSavedExampleCategoryReferences = AddressOf SaveLastSavedExampleCategoryReferences,
            .SaveLastSavedExampleReferences = AddressOf SaveLastSavedExampleReferences,
            .SaveRetrievedSavedExampleRunContext = AddressOf SaveRetrievedSavedExampleRunContext,
            .SeedRetrievedSavedExampleForAdaptation = AddressOf SeedRetrievedSavedExampleForAdaptation,
            .ShouldAdaptRetrievedSavedExampleQuery = AddressOf ShouldAdaptRetrievedSavedExampleQuery,
            .ShouldApplyRetrievedSavedExampleSql = AddressOf ShouldApplyRetrievedSavedExampleSql,
            .SearchTableUsageCandidates = AddressOf SearchSavedExampleTableUsageCandidates,
            .TryPolishSavedExamplesAnswerAsync = AddressOf TryPolishSavedExamplesAnswerAsync
        })
    End Function

    ''' <summary>
    ''' Builds a new memory-intent service on each call. EnsureAnswerPayload and
    ''' InvokeAnswerAgentAsync are both fixed to AnswerAgentPayload, so this service's answers are
    ''' validated against the same type the agent returns. The invoke lambda always passes True for
    ''' both trailing arguments.
    ''' </summary>
    Private Function CreateMemoryIntentResponseService() As ReportBuilderMemoryIntentResponseService
        ' AddressOf EnsurePayload(Of AnswerAgentPayload) closes the generic method over one type,
        ' so the delegate stored in EnsureAnswerPayload is non-generic. The invoke lambda forwards
        ' its eight parameters to InvokeAgentAsync in the same order. Swapping two adjacent
        ' parameters there, such as bootstrapInput and inputText, would still compile if their
        ' types match but would send the wrong text to the agent. Both factories are independent
        ' and can be called in either order, each returning a service wired to the same instance.
        Return New ReportBuilderMemoryIntentResponseService(New ReportBuilderMemoryIntentResponseCallbacks With {
            .BuildAnswerSchema = AddressOf BuildAnswerSchema,
            .BuildContractResponse = AddressOf BuildContractResponse,
            .BuildMemoryAnswerBootstrap = AddressOf BuildMemoryAnswerBootstrap,
            .BuildMemoryAnswerInput = AddressOf BuildMemoryAnswerInput,
            .ClearSavedQueryFeedbackContext = AddressOf ClearSavedQueryFeedbackContext,
            .EnsureAnswerPayload = AddressOf EnsurePayload(Of AnswerAgentPayload),
            .InvokeAnswerAgentAsync = Function(chatId, stageName, stageConversationKey, model, bootstrapInput, inputText, schema, token) InvokeAgentAsync(Of AnswerAgentPayload)(chatId, stageName, stageConversationKey, model, bootstrapInput, inputText, schema, token, True, True),
            .NormalizeSummary = AddressOf NormalizeSummary,
            .ResolveStageModel = AddressOf ResolveStageModel
        })
    End Function

End Class
