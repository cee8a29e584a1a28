' Runs the report discovery step by passing the chat id, model, input text and JSON schema to an
' agent invoker. The invoker also receives the discovery prompt from the prompt catalog and the
' fixed stage key "report-discovery", and its result is typed as a discovery payload.
Imports System.Text.Json.Nodes

Friend NotInheritable Class ReportBuilderDiscoveryAgent
    Private ReadOnly _invoker As ReportBuilderAgentInvoker

    Friend Sub New(agentClient As IReportBuilderAgentClient, turnStateStore As IReportBuilderTurnStateStore)
        ' Each agent instance builds its own invoker over the client and turn-state store passed
        ' in.
        _invoker = New ReportBuilderAgentInvoker(agentClient, turnStateStore)
    End Sub

    Friend Function DiscoverAsync(chatId As String,
                                  model As String,
                                  inputText As String,
                                  schema As JsonObject,
                                  cancellationToken As Threading.CancellationToken) As Task(Of AgentInvocationResult(Of ReportBuilderDiscoveryPayload))
        Return _invoker.InvokeAsync(Of ReportBuilderDiscoveryPayload)(
            chatId,
            "Report Discovery Agent",
            "report-discovery",
            model,
            ReportBuilderPromptCatalog.ReportDiscoveryAgent(),
            inputText,
            schema,
            cancellationToken,
            True,
            True)
    End Function
End Class
