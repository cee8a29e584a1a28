' Routes the memory action requested by the intent agent to one of four outcomes: a confirmation
' prompt for a proposed memory, an applied save, update or delete, a direct recall, or an answer
' written by a separate answer agent from retrieved memory. Every outside step comes from a
' callbacks object, such as response building, prompt text, the agent call, the schema and the
' model lookup. The service wraps each callback in a private method that falls back to an empty or
' default value when the callback is unset. TryHandleAsync returns Nothing when no memory action
' applies, so the caller can go on with other handling. Every other path ends in
' BuildContractResponse with intent "answer" and empty SQL.
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Microsoft.Extensions.AI

''' <summary>
''' Provides the callbacks used by the intent-requested memory answer path.
''' </summary>
Friend NotInheritable Class ReportBuilderMemoryIntentResponseCallbacks

    Public Property BuildAnswerSchema As Func(Of JsonObject)

    ''' <summary>
    ''' Receives the payload, the response id and the request context, and its result is the
    ''' ChatResponse returned by every handled path.
    ''' </summary>
    Public Property BuildContractResponse As Func(Of ReportBuilderAssistantPayload, String, ReportBuilderRequestContext, ChatResponse)

    Public Property BuildMemoryAnswerBootstrap As Func(Of String)

    Public Property BuildMemoryAnswerInput As Func(Of ReportBuilderRequestContext, String, String)

    Public Property ClearSavedQueryFeedbackContext As Action(Of String)

    ''' <summary>
    ''' Receives the answer agent's payload, which may be Nothing, and must return the payload whose
    ''' answer and explanation are read afterward.
    ''' </summary>
    Public Property EnsureAnswerPayload As Func(Of AnswerAgentPayload, AnswerAgentPayload)

    ''' <summary>
    ''' Arguments in order: chat id, stage name, stage conversation key, model, bootstrap input,
    ''' input text, schema and cancellation token.
    ''' </summary>
    Public Property InvokeAnswerAgentAsync As Func(Of String, String, String, String, String, String, JsonObject, CancellationToken, Task(Of AgentInvocationResult(Of AnswerAgentPayload)))

    ''' <summary>
    ''' Takes the primary text and a fallback used for the response explanation.
    ''' </summary>
    Public Property NormalizeSummary As Func(Of String, String, String)

    Public Property ResolveStageModel As Func(Of String, String)

End Class

''' <summary>
''' Owns direct Intent-requested memory answers and confirmed memory mutations.
''' </summary>
Friend NotInheritable Class ReportBuilderMemoryIntentResponseService

    ''' <summary>
    ''' Never Nothing once constructed, so the wrappers below only need to check the individual
    ''' callback properties.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderMemoryIntentResponseCallbacks

    Friend Sub New(callbacks As ReportBuilderMemoryIntentResponseCallbacks)
        ' A Nothing argument gives an empty callbacks object, so every wrapper takes its default
        ' branch instead of failing.
        _callbacks = If(callbacks, New ReportBuilderMemoryIntentResponseCallbacks())
    End Sub

    ''' <summary>
    ''' Returns Nothing when this service does not handle the request, and a finished ChatResponse
    ''' otherwise; only the agent path awaits.
    ''' </summary>
    Friend Async Function TryHandleAsync(context As ReportBuilderRequestContext, intentPayload As IntentAgentPayload, responseId As String, cancellationToken As CancellationToken) As Task(Of ChatResponse)
        ' A Nothing payload or action becomes "", and " Recall " becomes "recall".
        Dim requestedAction = If(intentPayload?.memoryAction, "").Trim().ToLowerInvariant()
        ' Blank or "none" means no memory work was requested, so the caller keeps control.
        If String.IsNullOrWhiteSpace(requestedAction) OrElse String.Equals(requestedAction, "none", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        ' A proposal never stores anything; it only echoes the candidate text back and asks the
        ' user to confirm.
        If String.Equals(requestedAction, "propose", StringComparison.OrdinalIgnoreCase) Then
            Dim candidateContent = If(intentPayload?.memoryContent, "").Trim()
            ' With no candidate text there is nothing to confirm, so the request falls through to
            ' the caller as unhandled.
            If String.IsNullOrWhiteSpace(candidateContent) Then
                Return Nothing
            End If

            Return BuildContractResponse(New ReportBuilderAssistantPayload With {
                .intent = "answer",
                .answer = $"I can remember this across VDM: {candidateContent} Should I save it to your user memory?",
                .sql = "",
                .explanation = "Requested confirmation for a model-proposed global user memory; nothing was stored."
            }, responseId, context)
        End If

        ' Any action other than none, propose, recall or list is treated as a mutation, for
        ' example "save" or "delete". BuildIntentGuidedMemoryMutation decides whether it can be
        ' turned into a concrete change.
        If Not String.Equals(requestedAction, "recall", StringComparison.OrdinalIgnoreCase) AndAlso
                Not String.Equals(requestedAction, "list", StringComparison.OrdinalIgnoreCase) Then
            Dim memoryMutation = ReportBuilderMemoryWorkflowService.BuildIntentGuidedMemoryMutation(context, intentPayload, requestedAction)
            If memoryMutation Is Nothing Then
                Return BuildContractResponse(New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = "I understood this as a saved-memory request, but I could not apply it safely. Please state exactly what memory to save, update, or delete.",
                    .sql = "",
                    .explanation = "The Intent Agent requested a memory mutation, but the memory executor did not produce a safe mutation."
                }, responseId, context)
            End If

            ' A blank result means the mutation matched nothing, so it is reported as no change
            ' rather than success.
            Dim stAnswer = ReportBuilderMemoryWorkflowService.ApplyMemoryMutation(
            context,
            memoryMutation,
            Nothing)
            If String.IsNullOrWhiteSpace(stAnswer) Then
                Return BuildContractResponse(New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = "I understood this as a saved-memory request, but there was no matching saved memory change to apply.",
                    .sql = "",
                    .explanation = "The memory mutation did not save or remove any memory."
                }, responseId, context)
            End If

            ' Runs only after a mutation that produced an answer, and happens before the event is
            ' logged.
            ClearSavedQueryFeedbackContext(If(context?.ChatId, ""))
            BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.memory_saved",
            New With {.action = requestedAction, .result = stAnswer},
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
            Return BuildContractResponse(New ReportBuilderAssistantPayload With {
            .intent = "answer",
            .answer = stAnswer,
            .sql = "",
            .explanation = "Applied the Intent Agent structured saved-memory action to the selected scope."
        }, responseId, context)
        End If

        ' Only recall and list reach this point, so exactly one of forceCatalog and forceRecall is
        ' true. The scope is passed as "" when the intent gave none.
        Dim memoryRequest = ReportBuilderMemoryWorkflowService.TryBuildMemoryRecallRequest(
            context,
            forceCatalog:=String.Equals(requestedAction, "list", StringComparison.OrdinalIgnoreCase),
            forceRecall:=String.Equals(requestedAction, "recall", StringComparison.OrdinalIgnoreCase),
            requestedScope:=If(intentPayload?.memoryScope, ""))
        ' When no recall request can be built, the user gets a fixed not-found answer instead of
        ' an agent run.
        If memoryRequest Is Nothing Then
            Return BuildContractResponse(New ReportBuilderAssistantPayload With {
                .intent = "answer",
                .answer = "I could not find any matching saved user or connection memory.",
                .sql = "",
                .explanation = "The Intent Agent requested saved-memory recall, but no matching memory context was available."
            }, responseId, context)
        End If

        ' A ready answer skips the answer agent entirely and is logged as a recall event.
        If Not String.IsNullOrWhiteSpace(memoryRequest.DirectAnswer) Then
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.memory_recalled",
                New With {.action = requestedAction, .answer = memoryRequest.DirectAnswer},
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
            Return BuildContractResponse(New ReportBuilderAssistantPayload With {
                .intent = "answer",
                .answer = memoryRequest.DirectAnswer,
                .sql = "",
                .explanation = "Answered directly from saved ReportBuilder memory."
            }, responseId, context)
        End If

        ' Status is set before the slow agent call so progress can be shown while it runs.
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Running Memory Answer Agent...")
        ' The retrieved memory context goes into the input text, under the "memory-answer"
        ' conversation key and the model resolved for "Answer Agent".
        Dim answerRun = Await InvokeAnswerAgentAsync(
            context.ChatId,
            "Memory Answer Agent",
            "memory-answer",
            ResolveStageModel("Answer Agent"),
            BuildMemoryAnswerBootstrap(),
            BuildMemoryAnswerInput(context, memoryRequest.RetrievedMemoryContext),
            BuildAnswerSchema(),
            cancellationToken).ConfigureAwait(False)
        ' The default branch turns a Nothing payload into an empty one, so the property reads
        ' below do not need a null check.
        Dim answerPayload = EnsureAnswerPayload(answerRun.Payload)

        ' Uses the agent run's response id, not the responseId parameter used by the other paths.
        ' A Nothing answer becomes "", and a blank explanation becomes the fallback text.
        Return BuildContractResponse(New ReportBuilderAssistantPayload With {
            .intent = "answer",
            .answer = If(answerPayload.answer, "").Trim(),
            .sql = "",
            .explanation = NormalizeSummary(answerPayload.explanation, "Answered from retrieved saved memory.")
        }, answerRun.ResponseId, context)
    End Function

    Private Function BuildAnswerSchema() As JsonObject
        If _callbacks.BuildAnswerSchema Is Nothing Then
            ' An empty schema is sent when no schema callback is set.
            Return New JsonObject()
        Else
            Return _callbacks.BuildAnswerSchema.Invoke()
        End If
    End Function

    Private Function BuildContractResponse(payload As ReportBuilderAssistantPayload, responseId As String, context As ReportBuilderRequestContext) As ChatResponse
        If _callbacks.BuildContractResponse Is Nothing Then
            ' The default is an empty ChatResponse, which is not Nothing, so callers still see the
            ' request as handled.
            Return New ChatResponse()
        Else
            Return _callbacks.BuildContractResponse.Invoke(payload, responseId, context)
        End If
    End Function

    Private Function BuildMemoryAnswerBootstrap() As String
        If _callbacks.BuildMemoryAnswerBootstrap Is Nothing Then
            Return ""
        Else
            Return _callbacks.BuildMemoryAnswerBootstrap.Invoke()
        End If
    End Function

    Private Function BuildMemoryAnswerInput(context As ReportBuilderRequestContext, memoryContext As String) As String
        If _callbacks.BuildMemoryAnswerInput Is Nothing Then
            Return ""
        Else
            Return _callbacks.BuildMemoryAnswerInput.Invoke(context, memoryContext)
        End If
    End Function

    Private Sub ClearSavedQueryFeedbackContext(chatId As String)
        ' Does nothing when the callback is unset.
        _callbacks.ClearSavedQueryFeedbackContext?.Invoke(chatId)
    End Sub

    Private Function EnsureAnswerPayload(payload As AnswerAgentPayload) As AnswerAgentPayload
        If _callbacks.EnsureAnswerPayload Is Nothing Then
            Return If(payload, New AnswerAgentPayload())
        Else
            Return _callbacks.EnsureAnswerPayload.Invoke(payload)
        End If
    End Function

    Private Function InvokeAnswerAgentAsync(chatId As String, stageName As String, stageConversationKey As String, model As String, bootstrapInput As String, inputText As String, schema As JsonObject, cancellationToken As CancellationToken) As Task(Of AgentInvocationResult(Of AnswerAgentPayload))
        If _callbacks.InvokeAnswerAgentAsync Is Nothing Then
            ' The default is an already finished task with an empty payload and a "" response id,
            ' so the final answer is "" and the explanation is the fallback.
            Return Task.FromResult(New AgentInvocationResult(Of AnswerAgentPayload) With {
                .Payload = New AnswerAgentPayload(),
                .ResponseId = ""
            })
        Else
            Return _callbacks.InvokeAnswerAgentAsync.Invoke(chatId, stageName, stageConversationKey, model, bootstrapInput, inputText, schema, cancellationToken)
        End If
    End Function

    Private Function NormalizeSummary(primary As String, fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            ' A Nothing or blank primary gives the trimmed fallback, and " Done " gives "Done".
            If String.IsNullOrWhiteSpace(primary) Then Return (If(fallback, "")).Trim()
            Return primary.Trim()
        Else
            ' When set, the callback fully replaces the trimming rule above.
            Return _callbacks.NormalizeSummary.Invoke(primary, fallback)
        End If
    End Function

    Private Function ResolveStageModel(stageName As String) As String
        If _callbacks.ResolveStageModel Is Nothing Then
            ' A "" model is passed on to the agent callback when no resolver is set.
            Return ""
        Else
            Return _callbacks.ResolveStageModel.Invoke(stageName)
        End If
    End Function

End Class
