' Defines the two dependencies the report builder agents use: a client that sends one chat's
' prompt, input text and JSON schema and returns a structured result, and a store that records the
' last agent response id for each chat and stage key.
Imports System.Collections.Concurrent
Imports System.Text.Json.Nodes

Friend Interface IReportBuilderAgentClient
    Function InvokeTextAsync(
        chatId As String,
        prompt As String,
        inputText As String,
        schema As JsonObject,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of AgentStructuredOutputResult)
End Interface

Friend Interface IReportBuilderTurnStateStore
    Function TryGetLastAgentResponseId(chatId As String, stageKey As String, ByRef lastResponseId As String) As Boolean
    Sub SetLastAgentResponseId(chatId As String, stageKey As String, responseId As String)
End Interface
