''' <summary>
''' Captures and applies Bridgit Finished Report Designer contracts.
''' </summary>
Friend Interface IFinishedReportDesignerBridgitHost

    ''' <summary>
    ''' Save steps around writing the report: drop stale subreports first, clear the change flags
    ''' after.
    ''' </summary>
    Sub PrepareFinishedReportSave(CurrentReport As ViewInfo)

    ''' <summary>
    ''' Counterpart of PrepareFinishedReportSave, but it takes no report argument.
    ''' </summary>
    Sub CompleteFinishedReportSave()

    ''' <summary>
    ''' Returns a snapshot asynchronously for the named capabilities; includeData chooses whether
    ''' data comes with it.
    ''' </summary>
    Function PrepareFinishedReportDesignerContextAsync(
        capabilities As IEnumerable(Of String),
        includeData As Boolean) As Threading.Tasks.Task(Of FinishedReportDesignerSnapshot)

    ''' <summary>
    ''' shouldDeliverResult is a delegate, so its answer can change between this call and the moment
    ''' the implementation reads it.
    ''' </summary>
    Function GenerateFinishedReportDesignCandidateAsync(
        contract As FinishedReportDesignerAssistantContract,
        cancellationToken As Threading.CancellationToken,
        shouldDeliverResult As Func(Of Boolean)) As Threading.Tasks.Task(Of FinishedReportDesignerApplyResult)

    ''' <summary>
    ''' Synchronous counterpart of IFinishedReportDesignerAsyncContextHost.CaptureContextAsync, with
    ''' the same two arguments.
    ''' </summary>
    Function CaptureContext(
        componentNames As IEnumerable(Of String),
        allComponents As Boolean) As FinishedReportDesignerSnapshot

    ''' <summary>
    ''' Takes the same selection as CaptureContext, plus the candidate id that the snapshot is
    ''' associated with.
    ''' </summary>
    Function CaptureCheckpoint(
        candidateId As String,
        componentNames As IEnumerable(Of String),
        allComponents As Boolean) As FinishedReportDesignerSnapshot

    ''' <summary>
    ''' Only PrepareAsync receives the contract; CommitAsync and Discard refer to the same work by
    ''' candidateId alone.
    ''' </summary>
    Function PrepareAsync(
        contract As FinishedReportDesignerAssistantContract,
        cancellationToken As Threading.CancellationToken,
        ownsHost As Func(Of Boolean)) As Threading.Tasks.Task(Of FinishedReportDesignerApplyResult)

    Function CommitAsync(
        candidateId As String,
        cancellationToken As Threading.CancellationToken,
        ownsHost As Func(Of Boolean)) As Threading.Tasks.Task(Of FinishedReportDesignerApplyResult)

    Sub Discard(candidateId As String)

    Function PublishProgressAsync(
        statusText As String,
        ownsHost As Func(Of Boolean)) As Threading.Tasks.Task

    Function PublishResultAsync(
        contract As FinishedReportDesignerAssistantContract,
        result As FinishedReportDesignerApplyResult) As Threading.Tasks.Task

End Interface
