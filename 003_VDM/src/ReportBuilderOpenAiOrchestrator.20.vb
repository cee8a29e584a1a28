Imports System.Runtime.CompilerServices
Imports System.Threading
Imports DevExpress.Utils.Controls
Imports DevExpress.XtraPivotGrid.Data
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Only the reply is returned; callers that need the pipeline details use
    ''' GeneratePipelineAsync.
    ''' </summary>
    Public Async Function GenerateResponseAsync(chatId As String, messages As IEnumerable(Of ChatMessage), cancellationToken As CancellationToken) As Task(Of ChatResponse)
        Dim result As ReportBuilderPipelineResult = Await GeneratePipelineAsync(chatId, messages, cancellationToken).ConfigureAwait(False)
        Return result.Response
    End Function

    Public Async Function DiscoverReportRequestAsync(chatId As String, messages As IEnumerable(Of ChatMessage), cancellationToken As CancellationToken) As Task(Of ReportBuilderDiscoveryPayload)
        Using ReportBuilderPipelineDependencyScope.BeginScope(_dependencies)
            Dim requestContext As ReportBuilderRequestContext = _dependencies.RequestContextBuilder.Build(chatId, messages, BuildRequestContextBuilderHooks())
            ReportBuilderStatusRegistry.TrySet(chatId, "Shaping Report Request...")
            BridgitChatLogger.LogEvent(requestContext.ChatId, "reportbuilder.discovery_requested", New With {
                requestContext.ConnectionName,
                requestContext.ViewName,
                requestContext.LatestUserMessage,
                requestContext.PriorSubstantiveUserMessage,
                requestContext.PriorAssistantMessage,
                requestContext.CurrentReportContext,
                requestContext.ConversationTranscript
            }, requestContext.ConnectionName, BridgitChatType.ReportBuilder.ToString())

            Dim invocationResult As AgentInvocationResult(Of ReportBuilderDiscoveryPayload) = Await _dependencies.DiscoveryAgent.DiscoverAsync(requestContext.ChatId, ResolveStageModel("Report Discovery Agent"), BuildReportDiscoveryInput(requestContext), BuildReportDiscoverySchema(), cancellationToken).ConfigureAwait(False)
            Dim discoveryPayload As ReportBuilderDiscoveryPayload = EnsurePayload(Of ReportBuilderDiscoveryPayload)(invocationResult.Payload)
            BridgitChatLogger.LogEvent(requestContext.ChatId, "reportbuilder.discovery_resolved", New With {
                .responseId = invocationResult.ResponseId,
                .userFacingReply = discoveryPayload.userFacingReply,
                .effectiveUserRequest = discoveryPayload.effectiveUserRequest,
                .reportObjective = discoveryPayload.reportObjective,
                .reportGrain = discoveryPayload.reportGrain,
                .suggestedNextAction = discoveryPayload.suggestedNextAction,
                .confidence = discoveryPayload.confidence,
                .unresolvedQuestions = If(discoveryPayload.unresolvedQuestions, New List(Of String)()),
                .schemaInterests = If(discoveryPayload.schemaInterests, New List(Of String)())
            }, requestContext.ConnectionName, BridgitChatType.ReportBuilder.ToString())
            Return discoveryPayload
        End Using
    End Function

    Public Async Function GeneratePipelineAsync(chatId As String, messages As IEnumerable(Of ChatMessage), cancellationToken As CancellationToken) As Task(Of ReportBuilderPipelineResult)
        ' The scope is disposed on return or on an exception, and only after the awaited
        ' generation completes.
        Using ReportBuilderPipelineDependencyScope.BeginScope(_dependencies)
            ' Clear any result left over from an earlier run first, so the lookup below only finds
            ' one registered while this call's pipeline ran.
            ReportBuilderPipelineResultRegistry.ClearCurrent()
            Dim chatResponse As ChatResponse = Await GenerateResponseCoreAsync(chatId, messages, cancellationToken).ConfigureAwait(False)
            Dim pipelineResult As ReportBuilderPipelineResult = Nothing
            ' A result registered during this run wins; its Response is filled from the chat
            ' response only when the pipeline left it empty.
            If ReportBuilderPipelineResultRegistry.TryGetCurrent(pipelineResult) Then
                If pipelineResult.Response Is Nothing Then
                    pipelineResult.Response = chatResponse
                End If

                Return pipelineResult
            End If

            ' A null response is looked up under an empty id instead of passing Nothing.
            If ReportBuilderPipelineResultRegistry.TryGetByResponseId(If(chatResponse?.ResponseId, ""), pipelineResult) Then
                If pipelineResult.Response Is Nothing Then
                    pipelineResult.Response = chatResponse
                End If

                Return pipelineResult
            End If

            ' Nothing was registered, so the chat response is wrapped on its own.
            Return ReportBuilderPipelineResultRegistry.BuildFallback(chatResponse)
        End Using
    End Function

    Private Async Function GenerateResponseCoreAsync(chatId As String, messages As IEnumerable(Of ChatMessage), cancellationToken As CancellationToken) As Task(Of ChatResponse)
        Dim requestContext As ReportBuilderRequestContext = _dependencies.RequestContextBuilder.Build(chatId, messages, BuildRequestContextBuilderHooks())
        ' The evidence scope is bound to this request context and stays open until generation
        ' finishes.
        Using ReportBuilderEvidenceToolScope.BeginScope(requestContext, _dependencies)
            Return Await GenerateResponseWithEvidenceAsync(requestContext, cancellationToken).ConfigureAwait(False)
        End Using
    End Function

End Class
