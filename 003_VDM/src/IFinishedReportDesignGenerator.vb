Imports Microsoft.Extensions.AI

''' <summary>
''' Owns model execution for governed Finished Report full builds.
''' </summary>
Friend Interface IFinishedReportDesignGenerator
    ''' <summary>
    ''' The chat client and options come with each call, so one generator can serve whichever client
    ''' the caller picked.
    ''' </summary>
    Function GenerateAsync(
        client As IChatClient,
        messages As IEnumerable(Of ChatMessage),
        options As ChatOptions,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of ChatResponse)

End Interface
