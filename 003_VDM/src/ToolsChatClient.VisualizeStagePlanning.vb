' Runs one Visualize designer request as a series of model calls, one per dependency-ordered
' planning stage, and merges the stages' apply operations into one contract. Each stage sees the
' operations planned so far in its system prompt. A stage can also end the series early with a
' context request, or with a full dashboard XML replacement if it is the last stage. Option
' Compare Text makes the `=` string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' Returns the response to show the user, plus the prepared request of the stage that produced
    ''' it. chatId is used only to resolve the designer client.
    ''' </summary>
    Private Async Function PlanVisualizeDesignerStagesAsync(conversationMessages As IEnumerable(Of ChatMessage),
                                                           options As ChatOptions,
                                                           useCodeInterpreter As Boolean,
                                                           useIncomingUploads As Boolean,
                                                           enforceFileTypeGate As Boolean,
                                                           cancellationToken As CancellationToken,
                                                           captureReusable As Boolean,
                                                           capabilitySelection As VisualizeDesignerCapabilitySelection,
                                                           planningStages As IReadOnlyList(Of VisualizeDesignerPlanningStage),
                                                           chatId As String) As Task(Of VisualizeDesignerStagedPlanResult)
        ' Accumulator for all apply stages. It starts as "apply" with empty lists, so the merge
        ' steps can call AddRange and Contains without null checks.
        Dim assistantContract As New VisualizeDesignerAssistantContract With {
            .responseKind = "apply",
            .operations = New List(Of VisualizeDesignerOperation)(),
            .postconditions = New List(Of String)()
        }
        ' Both stay Nothing when planningStages is empty, which the check after the loop turns
        ' into an exception.
        Dim userFacingResponse As ChatResponse = Nothing
        Dim prepared As PreparedChatRequest = Nothing
        For stageIndex = 0 To planningStages.Count - 1
            Dim stage = planningStages(stageIndex)
            ' Narrows the caller's selection to this stage's capability families. Native commands
            ' stay on only if the caller asked for them and the stage includes
            ' "designer.commands".
            Dim scopedSelection = New VisualizeDesignerCapabilitySelection With {
                .capabilityIds = stage.CapabilityIds.ToList(),
                .includeFullDashboardXml = capabilitySelection.includeFullDashboardXml,
                .includeNativeCommands = capabilitySelection.includeNativeCommands.GetValueOrDefault(False) AndAlso stage.CapabilityIds.Contains("designer.commands", StringComparer.OrdinalIgnoreCase),
                .includeKnowledgeExamples = capabilitySelection.includeKnowledgeExamples,
                .rationale = $"Local dependency-ordered planning stage {stageIndex + 1} of {planningStages.Count}."
            }
            ' Each stage prepares its own request from the full conversation. Its ChatId and state
            ' revision drive the logging and the client resolution below.
            Dim stagePrepared = Await PrepareRequestAsync(conversationMessages, options, cancellationToken, True, scopedSelection, Nothing, False).ConfigureAwait(False)
            Dim requestMessages = stagePrepared.EffectiveMessages.ToList()
            Dim pendingDesign As New Text.StringBuilder()
            pendingDesign.AppendLine($"# Local Visualize Planning Stage {stageIndex + 1} of {planningStages.Count}")
            pendingDesign.AppendLine($"Plan only the still-unresolved portions of the user's request that require these complete capability families: {String.Join(", ", stage.CapabilityIds)}.")
            pendingDesign.AppendLine("Objects created by prior stages are projected objects in the same pending transaction. You may reference their stable itemName/page identities, but do not repeat prior operations.")
            pendingDesign.AppendLine("Return apply operations for this stage. If this is the advanced.xml stage and typed prior operations exist, any complete replacement XML must incorporate those projected operations and every original requirement.")
            ' Only stages after one that produced operations get the serialized list, so the model
            ' can reference those objects instead of re-planning them.
            If assistantContract.operations.Count > 0 Then
                pendingDesign.AppendLine()
                pendingDesign.AppendLine("## Canonical operations planned by completed stages")
                pendingDesign.AppendLine(JsonSerializer.Serialize(assistantContract.operations, ReportBuilderJsonOptions))
            End If
            ' Index 0 puts the stage instructions ahead of every prepared message.
            requestMessages.Insert(0, New ChatMessage(ChatRole.System, pendingDesign.ToString()))
            ' Per-message estimates are summed, divided by 4 and rounded up. For example, a sum of
            ' 10,001 gives 2,501.
            Dim stageContextTokens As Long = CLng(Math.Ceiling(requestMessages.Sum(Function(message) EstimateProviderContextTokens(message)) / 4.0R))
            ' Checked only when the stage knows its context window, with reserved output counted.
            ' For example, 2,501 estimated plus 1,000 reserved against a 3,000 window throws
            ' before any call is made.
            If stage.ContextWindowTokenCount.HasValue AndAlso stageContextTokens + stage.ReservedOutputTokens > stage.ContextWindowTokenCount.Value Then
                Throw New InvalidOperationException($"Visualize planning stage {stageIndex + 1} cannot carry the complete capability context and canonical prior operations inside provider model context {stage.ContextWindowTokenCount.Value:N0}. No prior decisions or properties were discarded.")
            End If
            BridgitChatLogger.LogEvent(
                stagePrepared.ChatId,
                "visualize_designer.planning_stage_requested",
                New With {
                    .stage = stageIndex + 1,
                    .stageCount = planningStages.Count,
                    .capabilityIds = stage.CapabilityIds,
                    .estimatedPromptTokens = stageContextTokens,
                    .priorOperationCount = assistantContract.operations.Count
                },
                "",
                BridgitChatType.VizDesigner.ToString())
            Dim stageResponse = Await ResolveDesignerClient(stagePrepared.ChatId, chatId, stagePrepared.VisualizeDesignerStateRevision).GetResponseAsync(requestMessages, stagePrepared.Options, cancellationToken).ConfigureAwait(False)
            Dim stageContract As VisualizeDesignerAssistantContract = Nothing
            Try
                ' A null response text becomes "", which fails deserialization and is rethrown
                ' with the stage number.
                stageContract = JsonSerializer.Deserialize(Of VisualizeDesignerAssistantContract)(If(stageResponse?.Text, ""), ReportBuilderJsonOptions)
            Catch ex As Exception
                Throw New InvalidOperationException($"Visualize planning stage {stageIndex + 1} returned an invalid mutation contract: {ex.Message}", ex)
            End Try
            If stageContract Is Nothing Then
                Throw New InvalidOperationException($"Visualize planning stage {stageIndex + 1} returned an empty mutation contract.")
            End If
            ' A missing responseKind normalizes to "", which matches no branch and ends in the
            ' exception below.
            Dim stageKind As String = If(stageContract.responseKind, "").Trim().ToLowerInvariant()
            If stageKind = "apply" Then
                ' Operations are appended in stage order, so later stages' operations follow those
                ' they depend on.
                assistantContract.operations.AddRange(If(stageContract.operations, New List(Of VisualizeDesignerOperation)()))
                For Each postcondition In If(stageContract.postconditions, New List(Of String)())
                    ' Postconditions are kept once each, compared ignoring case, in first-seen
                    ' order.
                    If Not assistantContract.postconditions.Contains(postcondition, StringComparer.OrdinalIgnoreCase) Then
                        assistantContract.postconditions.Add(postcondition)
                    End If
                Next
                ' The answer and voice completion from later stages overwrite earlier ones, while
                ' expectedRevision keeps the first non-blank value.
                If Not String.IsNullOrWhiteSpace(stageContract.answer) Then assistantContract.answer = stageContract.answer
                If Not String.IsNullOrWhiteSpace(stageContract.voiceCompletion) Then assistantContract.voiceCompletion = stageContract.voiceCompletion
                If String.IsNullOrWhiteSpace(assistantContract.expectedRevision) Then assistantContract.expectedRevision = stageContract.expectedRevision
            ElseIf stageKind = "replace_dashboard_xml" AndAlso stageIndex = planningStages.Count - 1 Then
                ' A full XML replacement is accepted only from the final stage; on an earlier
                ' stage it falls through to the exception. The raw stage response is returned as
                ' is, so operations merged from earlier stages are not part of it.
                userFacingResponse = stageResponse
                prepared = stagePrepared
                Exit For
            ElseIf stageKind = "request_context" Then
                ' A context request is accepted at any stage and skips every remaining stage.
                userFacingResponse = stageResponse
                prepared = stagePrepared
                Exit For
            Else
                ' Any other kind, including an XML replacement before the last stage, aborts the
                ' whole plan.
                Throw New InvalidOperationException($"Visualize planning stage {stageIndex + 1} returned `{stageKind}` instead of a composable apply plan.")
            End If
            ' Logged only for apply stages, because the other accepted kinds leave the loop first.
            BridgitChatLogger.LogEvent(
                stagePrepared.ChatId,
                "visualize_designer.planning_stage_completed",
                New With {
                    .stage = stageIndex + 1,
                    .stageCount = planningStages.Count,
                    .capabilityIds = stage.CapabilityIds,
                    .stageOperationCount = If(stageContract.operations, New List(Of VisualizeDesignerOperation)()).Count,
                    .totalOperationCount = assistantContract.operations.Count,
                    .tokenUsage = BridgitTokenUsageExtractor.FromChatResponse(stageResponse)
                },
                "",
                BridgitChatType.VizDesigner.ToString())
            ' Tracks the latest apply stage, so a completed loop has a response and prepared
            ' request to build on.
            userFacingResponse = stageResponse
            prepared = stagePrepared
        Next
        ' Reached only when there are no stages.
        If prepared Is Nothing OrElse userFacingResponse Is Nothing Then
            Throw New InvalidOperationException("Visualize staged planning did not produce a mutation plan.")
        End If
        ' Re-reads the kind from the chosen response's raw text to tell an early exit apart from a
        ' finished apply series.
        Dim responseKind As String = If(JsonSerializer.Deserialize(Of VisualizeDesignerAssistantContract)(userFacingResponse.Text, ReportBuilderJsonOptions)?.responseKind, "")
        If Not String.Equals(responseKind, "replace_dashboard_xml", StringComparison.OrdinalIgnoreCase) AndAlso
                Not String.Equals(responseKind, "request_context", StringComparison.OrdinalIgnoreCase) Then
            ' For an apply series, the last stage's text is replaced with the merged contract of
            ' every stage.
            assistantContract.responseKind = "apply"
            userFacingResponse = CreateChatResponseWithText(userFacingResponse, JsonSerializer.Serialize(assistantContract, ReportBuilderJsonOptions))
        End If
        ' Restores the caller's full capability selection in place of the last stage's scoped one.
        prepared.VisualizeDesignerSelection = capabilitySelection
        Return New VisualizeDesignerStagedPlanResult With {
            .Response = userFacingResponse,
            .Prepared = prepared
        }
    End Function
End Class
