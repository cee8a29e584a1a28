''' <summary>
''' Exposes Visualize designer state, confined mutations, and publication hooks to Bridgit.
''' </summary>
Friend Interface IVisualizeDesignerBridgitHost

    Function BuildVisualizeDesignerBridgitContext() As String

    ''' <summary>
    ''' Overload of the parameterless form that takes a VisualizeDesignerContextRequest to shape the
    ''' returned context string.
    ''' </summary>
    Function BuildVisualizeDesignerBridgitContext(request As VisualizeDesignerContextRequest) As String

    Function GetVisualizeDesignerConnectionName() As String

    Function GetVisualizeDesignerStateRevision() As DashboardStateRevision

    ''' <summary>
    ''' Takes no cancellation token and no ownership check; IVisualizeDesignerCancellableHost
    ''' declares the same-named method that does.
    ''' </summary>
    Function ApplyVisualizeDesignerContractAsync(
        contract As VisualizeDesignerAssistantContract) As Threading.Tasks.Task(Of VisualizeDesignerApplyResult)

    Function PublishVisualizeDesignerAnswerAsync(answer As String) As Threading.Tasks.Task

    ''' <summary>
    ''' Publishes the contract with its apply result, whereas PublishVisualizeDesignerAnswerAsync
    ''' publishes answer text alone.
    ''' </summary>
    Function PublishVisualizeDesignerResultAsync(
        contract As VisualizeDesignerAssistantContract,
        result As VisualizeDesignerApplyResult) As Threading.Tasks.Task

End Interface
