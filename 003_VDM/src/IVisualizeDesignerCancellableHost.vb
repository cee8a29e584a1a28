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

End Interface
