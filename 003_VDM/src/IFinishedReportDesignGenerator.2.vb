' Sends messages and options through a given chat client and asynchronously returns a cancellable
' ChatResponse.
Imports Microsoft.Extensions.AI

Friend Interface IFinishedReportDesignGenerator
    Function GenerateAsync(client As IChatClient, messages As IEnumerable(Of ChatMessage), options As ChatOptions, cancellationToken As System.Threading.CancellationToken) As Task(Of ChatResponse)
End Interface
