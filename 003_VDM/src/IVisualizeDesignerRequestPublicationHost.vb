''' <summary>
''' Publishes a request's answer, contract and apply result together in one cancellable call that
''' also takes a host-ownership delegate.
''' </summary>
Friend Interface IVisualizeDesignerRequestPublicationHost
    Function PublishAsync(
        answer As String,
        contract As VisualizeDesignerAssistantContract,
        result As VisualizeDesignerApplyResult,
        cancellationToken As Threading.CancellationToken,
        ownsHost As Func(Of Boolean)) As Threading.Tasks.Task
End Interface
