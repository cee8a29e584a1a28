' Reads either connection knowledge or embedding-index status and wraps the outcome in an Evidence
' that carries a serialized value or a readable blocker. Option Compare Text makes the "off",
' "unavailable" and "context" checks case-insensitive.
Option Compare Text

Imports System.Text.Json
Imports System.Threading
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpTools
    Private Async Function ReadSetupEvidenceAsync(
        operation As String,
        connectionId As String,
        access As VdmMcpHelpAccess,
        token As CancellationToken) As Task(Of VdmMcpSetupStatus.Evidence)
        ' With no application tools, or with knowledge turned off or unavailable, the result is an
        ' empty Evidence with neither value nor blocker.
        If applicationTools Is Nothing OrElse
            access.Knowledge = "off" OrElse access.Knowledge = "unavailable" Then
            Return New VdmMcpSetupStatus.Evidence()
        End If
        ' Any operation other than "context" is labelled and routed as index status.
        Dim label = If(operation = "context", "Knowledge", "MCP embedding index status")
        Dim toolName = If(operation = "context", "get_connection_knowledge", "get_external_knowledge_status")
        Try
            Dim value As Object = Await applicationTools.KnowledgeAsync(
                operation, New VdmMcpKnowledgeRequest With {.ConnectionId = connectionId}, token).ConfigureAwait(False)
            ' An error output becomes a blocker that names the tool to call, instead of being
            ' serialized.
            If TypeOf value Is VdmMcpErrorOutput Then
                Return New VdmMcpSetupStatus.Evidence With {
                    .Blocker = label & " could not be read. Call " & toolName & " for details."}
            End If
            Return New VdmMcpSetupStatus.Evidence With {
                .Value = JsonSerializer.SerializeToElement(Of Object)(value, jsonOptions)}
        Catch ex As OperationCanceledException
            Throw
        Catch ex As McpException
            Return New VdmMcpSetupStatus.Evidence With {
                .Blocker = label & " is unavailable: " & ex.Message}
        Catch ex As System.Exception
            Return New VdmMcpSetupStatus.Evidence With {
                .Blocker = label & " could not be read. Call " & toolName & " for details."}
        End Try
    End Function
End Class
