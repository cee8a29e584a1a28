' Pipeline policy that tags and logs each outgoing asynchronous request while a chat id is set in
' the ambient async context. Callers set Current and OperationId before issuing requests, and
' since AsyncLocal values flow into awaited calls, each request is tied to its chat and turn.
' Option Compare Text makes the "POST" comparison below case-insensitive.
Option Compare Text

Imports System.ClientModel.Primitives
Imports System.Diagnostics
Imports System.Threading
Imports System.Threading.Tasks

' EXPRESS transport telemetry is observation-only. It records bounded
' request/response metadata and never captures request content or credentials.
Friend NotInheritable Class DesignerTransportDiagnostics
    Inherits PipelinePolicy

    Friend Shared ReadOnly Current As New AsyncLocal(Of String)()
    Friend Shared ReadOnly OperationId As New AsyncLocal(Of String)()

    Public Overrides Sub Process(message As PipelineMessage, pipeline As IReadOnlyList(Of PipelinePolicy), index As Integer)
        ' The synchronous path passes straight through with no header or logging.
        ProcessNext(message, pipeline, index)
    End Sub

    Public Overrides Function ProcessAsync(message As PipelineMessage, pipeline As IReadOnlyList(Of PipelinePolicy), index As Integer) As ValueTask
        Return New ValueTask(SendAsync(message, pipeline, index))
    End Function

    Private Async Function SendAsync(message As PipelineMessage, pipeline As IReadOnlyList(Of PipelinePolicy), index As Integer) As Task
        Dim chatId As String = Current.Value
        ' With no chat id the request is forwarded unchanged.
        If String.IsNullOrWhiteSpace(chatId) Then
            Await ProcessNextAsync(message, pipeline, index).ConfigureAwait(False)
            Return
        End If

        Dim operation As String = OperationId.Value
        ' POSTs to a path ending in /responses carry the turn's operation id, so all such calls in
        ' one turn share it; other requests get a fresh 32-character hex GUID.
        Dim request As String = If(message.Request.Method = "POST" AndAlso message.Request.Uri.AbsolutePath.EndsWith("/responses", StringComparison.Ordinal), operation, Guid.NewGuid().ToString("N"))
        message.Request.Headers.Set("X-Client-Request-Id", request)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        BridgitChatLogger.LogEvent(chatId, "designer.transport_started", New With {.TurnOperationID = operation, .ClientRequestID = request, .Method = message.Request.Method,
            .PathTemplate = message.Request.Uri.AbsolutePath}, "", "")
        Try
            Await ProcessNextAsync(message, pipeline, index).ConfigureAwait(False)
            Dim serverRequest As String = Nothing
            ' The server id header may be absent, leaving serverRequest as Nothing in the log.
            message.Response.Headers.TryGetValue("x-request-id", serverRequest)
            BridgitChatLogger.LogEvent(chatId, "designer.transport_completed", New With {.TurnOperationID = operation, .ClientRequestID = request, .ServerRequestID = serverRequest,
                .HttpStatus = message.Response.Status, .ElapsedMs = watch.ElapsedMilliseconds}, "", "")
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "designer.transport_error", New With {.TurnOperationID = operation, .ClientRequestID = request, .ErrorType = ex.GetType().Name,
                .ElapsedMs = watch.ElapsedMilliseconds}, "", "")
            ' Rethrowing keeps the original failure for the caller; this policy only observes.
            Throw
        End Try
    End Function

End Class
