''' <summary>
''' Keeps the last agent response id per chat id and stage key, and reads it back in Try style.
''' </summary>
Friend Interface IReportBuilderTurnStateStore

    Function TryGetLastAgentResponseId(chatId As String, stageKey As String, ByRef lastResponseId As String) As Boolean
    Sub SetLastAgentResponseId(chatId As String, stageKey As String, responseId As String)

End Interface
