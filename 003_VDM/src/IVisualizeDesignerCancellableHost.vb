''' <summary>
''' Applies Visualize designer contracts with cancellation and host ownership checks.
''' </summary>
Friend Interface IVisualizeDesignerCancellableHost

    ''' <summary>
    ''' Overload of the Bridgit host method that adds a cancellation token and a live ownership
    ''' callback.
    ''' </summary>
    Function ApplyVisualizeDesignerContractAsync(
        contract As VisualizeDesignerAssistantContract,
        cancellationToken As Threading.CancellationToken,
        ownsHost As Func(Of Boolean)) As Threading.Tasks.Task(Of VisualizeDesignerApplyResult)

    ''' <summary>
    ''' Tells the voice workflow the result text of a designer request.
    ''' </summary>
    Function NotifyVisualizeDesignerVoiceTextAsync(resultText As String, success As Boolean, statusKind As String) As Threading.Tasks.Task

End Interface
