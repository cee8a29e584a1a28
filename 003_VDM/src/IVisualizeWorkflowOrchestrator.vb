''' <summary>
''' Splits Visualize design into two steps: an asynchronous, cancellable capability selection made
''' through a chat client, then a synchronous step that turns a selection into planning stages
''' within input and token limits, where the context window size may be unknown.
''' </summary>
Public Interface IVisualizeWorkflowOrchestrator

    Function SelectCapabilitiesAsync(
        client As Global.Microsoft.Extensions.AI.IChatClient,
        request As VisualizeDesignerOrchestrationRequest,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of VisualizeDesignerCapabilitySelectionResult)

    Function BuildPlanningStages(selection As VisualizeDesignerCapabilitySelection,
                                 baseInputCharacters As Long,
                                 contextWindowTokenCount As Long?,
                                 reservedOutputTokens As Long) As IReadOnlyList(Of VisualizeDesignerPlanningStage)

End Interface
