' Runs a cancellable asynchronous workflow from a work-context snapshot, context id, current and
' prior user requests and model credentials, returning text.
Imports System.Threading
Imports System.Threading.Tasks

Friend Interface IBridgitViewParameterWorkflowHost
    Function RunViewParameterWorkflowAsync(
        snapshot As BridgitWorkContextSnapshot,
        contextId As String,
        userRequest As String,
        model As String,
        apiKey As String,
        priorUserRequests As IReadOnlyList(Of String),
        cancellationToken As CancellationToken) As Task(Of String)
End Interface
