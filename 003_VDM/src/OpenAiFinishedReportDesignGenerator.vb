' Hands design-generation requests straight to the supplied chat client and returns its response
' unchanged, adding no prompts or retries.
Imports Microsoft.Extensions.AI
Imports System.Threading

Friend NotInheritable Class OpenAiFinishedReportDesignGenerator
    Implements IFinishedReportDesignGenerator

    Public Async Function GenerateAsync(client As IChatClient, messages As IEnumerable(Of ChatMessage), options As ChatOptions, cancellationToken As CancellationToken) As Task(Of ChatResponse) Implements IFinishedReportDesignGenerator.GenerateAsync
        ' ConfigureAwait(False) resumes off the caller's context, and the token passes through so
        ' cancelling stops the client call itself.
        Return Await client.GetResponseAsync(messages, options, cancellationToken).ConfigureAwait(False)
    End Function

End Class
