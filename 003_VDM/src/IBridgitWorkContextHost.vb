' Captures a work-context snapshot for a source chat and queues a selection from it with the
' original request, reporting success as Boolean; pending work can be cancelled.
Imports System.Threading
Imports System.Threading.Tasks

Friend Interface IBridgitWorkContextHost

    Function CaptureAsync(sourceChatId As String, cancellationToken As CancellationToken) As Task(Of BridgitWorkContextSnapshot)

    Function QueueSelectionAsync(
        snapshot As BridgitWorkContextSnapshot,
        contextId As String,
        originalRequest As String,
        cancellationToken As CancellationToken) As Task(Of Boolean)

    Sub CancelPending()

End Interface
