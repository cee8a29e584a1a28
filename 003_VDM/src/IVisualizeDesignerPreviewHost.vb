''' <summary>
''' Persists, promotes, and discards native Visualize preview candidates.
''' </summary>
Friend Interface IVisualizeDesignerPreviewHost

    ''' <summary>
    ''' Only PrepareAsync receives the contract; CommitAsync and Discard name the prepared candidate
    ''' by its id string.
    ''' </summary>
    Function PrepareAsync(contract As VisualizeDesignerAssistantContract, cancellationToken As Threading.CancellationToken, ownsHost As Func(Of Boolean)) As Threading.Tasks.Task(Of VisualizeDesignerApplyResult)

    Function CommitAsync(candidateId As String, cancellationToken As Threading.CancellationToken, ownsHost As Func(Of Boolean)) As Threading.Tasks.Task(Of VisualizeDesignerApplyResult)

    ''' <summary>
    ''' Discard is synchronous and takes no token, unlike the two async steps.
    ''' </summary>
    Sub Discard(candidateId As String)

End Interface
