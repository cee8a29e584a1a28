' Runs the query planning step through an agent invoker, with one flag choosing between two modes.
' When useKnowledgeOverride is True the stage key is "planner-knowledge", otherwise
' "planner-schema". The same flag goes to the prompt catalog to pick the planner prompt, and the
' result is typed as a planner payload.
Imports System.Text.Json.Nodes

Friend NotInheritable Class ReportBuilderQueryPlanner
    Private ReadOnly _invoker As ReportBuilderAgentInvoker

    Friend Sub New(agentClient As IReportBuilderAgentClient, turnStateStore As IReportBuilderTurnStateStore)
        _invoker = New ReportBuilderAgentInvoker(agentClient, turnStateStore)
    End Sub

    Friend Function PlanAsync(chatId As String,
                              model As String,
                              useKnowledgeOverride As Boolean,
                              inputText As String,
                              schema As JsonObject,
                              cancellationToken As Threading.CancellationToken) As Task(Of AgentInvocationResult(Of QueryPlannerAgentPayload))
        Return _invoker.InvokeAsync(Of QueryPlannerAgentPayload)(
            chatId,
            "Query Planner Agent",
            If(useKnowledgeOverride, "planner-knowledge", "planner-schema"),
            model,
            ReportBuilderPromptCatalog.QueryPlannerAgent(useKnowledgeOverride),
            inputText,
            schema,
            cancellationToken,
            True,
            True)
    End Function
End Class
