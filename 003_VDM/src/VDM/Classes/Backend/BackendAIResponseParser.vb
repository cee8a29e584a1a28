' Turns a raw provider response string into the assistant's text, and sets the two ByRef outputs
' to whether code execution ran and its last reported status. The OpenAI and Claude readers also
' pass FindContainerId's result to the history service for the current conversation. That service
' ignores a blank id, so a response naming no container keeps the stored one. The Gemini reader
' records no container. HasNewCodeInterpreterContainerId uses the same lookup but stores nothing.
Imports System.Text.Json.Nodes

Namespace VDM.Classes.Backend

''' <summary>
''' Reads the assistant text and code-interpreter use out of each provider's response, and records
''' the container id the response reports on the current conversation.
''' </summary>
Module BackendAIResponseParser

    ''' <summary>OpenAI Responses: output_text, else the output_text parts of the message items.</summary>
    Public Function ExtractAsssistantResponse(json As String, ByRef codeInterpreterUsed As Boolean, ByRef codeInterpreterStatus As String) As String
        ' Malformed JSON throws from here; unlike HasNewCodeInterpreterContainerId, the readers do
        ' not catch it.
        Dim root = JsonNode.Parse(json)
        Dim output = TryCast(root?("output"), JsonArray)
        Dim calls = If(output, New JsonArray()).OfType(Of JsonObject)().
            Where(Function(item) String.Equals(item("type")?.ToString(), "code_interpreter_call", StringComparison.OrdinalIgnoreCase)).ToList()
        ' The status comes from the last call item, so calls reporting "completed" then "failed"
        ' give "failed", and no calls give "".
        codeInterpreterUsed = calls.Count > 0
        codeInterpreterStatus = If(calls.LastOrDefault()?("status")?.ToString(), "")
        BackendAIHistoryService.SetCodeInterpreterContainerIdForCurrentConversation(FindContainerId(root))

        ' A non-blank top-level output_text wins, and the message parts are then not read at all.
        Dim text = root?("output_text")?.ToString()
        If Not String.IsNullOrWhiteSpace(text) Then Return text
        ' Blank parts are dropped before joining, so parts "a" and "" give just "a".
        Return String.Join(Environment.NewLine, If(output, New JsonArray()).OfType(Of JsonObject)().
            Where(Function(item) String.Equals(item("type")?.ToString(), "message", StringComparison.OrdinalIgnoreCase)).
            SelectMany(Function(item) If(TryCast(item("content"), JsonArray), New JsonArray()).OfType(Of JsonObject)()).
            Where(Function(part) String.Equals(part("type")?.ToString(), "output_text", StringComparison.OrdinalIgnoreCase)).
            Select(Function(part) part("text")?.ToString()).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    ''' <summary>Claude Messages: the text blocks of content; tool-use and tool-result blocks mark code execution.</summary>
    Public Function ExtractCLaudeAsssistantResponse(json As String, ByRef codeInterpreterUsed As Boolean, ByRef codeInterpreterStatus As String) As String
        Dim root = JsonNode.Parse(json)
        Dim blocks = If(TryCast(root?("content"), JsonArray), New JsonArray()).OfType(Of JsonObject)().ToList()
        ' Any block whose type contains "tool" counts, so a tool-use block and a tool-result block
        ' both match; the match is case-sensitive.
        codeInterpreterUsed = blocks.Any(Function(block) If(block("type")?.ToString(), "").Contains("tool"))
        ' stop_reason is reported only when a tool block was seen; otherwise the status is "".
        codeInterpreterStatus = If(codeInterpreterUsed, If(root?("stop_reason")?.ToString(), ""), "")
        BackendAIHistoryService.SetCodeInterpreterContainerIdForCurrentConversation(FindContainerId(root))
        Return String.Join(Environment.NewLine, blocks.
            Where(Function(block) String.Equals(block("type")?.ToString(), "text", StringComparison.OrdinalIgnoreCase)).
            Select(Function(block) block("text")?.ToString()).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    ''' <summary>Gemini generateContent: the text parts of the first candidate; executableCode parts mark code execution.</summary>
    Public Function ExtractGeminiTextResponse(json As String, ByRef codeInterpreterUsed As Boolean, ByRef codeInterpreterStatus As String) As String
        Dim root = JsonNode.Parse(json)
        ' Only the first candidate is read; a response with no candidates gives an empty part list
        ' and "" as text.
        Dim parts = If(TryCast(root?("candidates")?(0)?("content")?("parts"), JsonArray), New JsonArray()).OfType(Of JsonObject)().ToList()
        codeInterpreterUsed = parts.Any(Function(part) part("executableCode") IsNot Nothing)
        ' The outcome comes from the last codeExecutionResult part; it is "" when there is none.
        codeInterpreterStatus = If(parts.LastOrDefault(Function(part) part("codeExecutionResult") IsNot Nothing)?("codeExecutionResult")?("outcome")?.ToString(), "")
        ' Every part carrying text is joined, including text that follows code execution parts.
        Return String.Join(Environment.NewLine, parts.
            Select(Function(part) part("text")?.ToString()).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    ''' <summary>True when the response names a container id that differs from baselineContainerId.</summary>
    Public Function HasNewCodeInterpreterContainerId(json As String, baselineContainerId As String) As Boolean
        Dim containerId As String
        Try
            ' Only a JsonException is treated as no new id; the stored container is never touched
            ' here.
            containerId = FindContainerId(JsonNode.Parse(json))
        Catch ex As System.Text.Json.JsonException
            Return False
        End Try
        ' The comparison is ordinal, so ids differing only in case count as new; a Nothing
        ' baseline counts as "", making any non-blank id new.
        Return Not String.IsNullOrWhiteSpace(containerId) AndAlso
            Not String.Equals(containerId, If(baselineContainerId, ""), StringComparison.Ordinal)
    End Function

    ''' <summary>The last container_id of an output item, or a top-level container.id (Claude).</summary>
    Private Function FindContainerId(root As JsonNode) As String
        ' The last non-blank container_id among output items wins; for example, ids "a", "", "b"
        ' give "b".
        Dim fromOutput = If(TryCast(root?("output"), JsonArray), New JsonArray()).OfType(Of JsonObject)().
            Select(Function(item) item("container_id")?.ToString()).
            LastOrDefault(Function(id) Not String.IsNullOrWhiteSpace(id))
        If Not String.IsNullOrWhiteSpace(fromOutput) Then Return fromOutput
        ' Falls back to the top-level container.id, and to "" when neither exists.
        Return If(TryCast(root, JsonObject)?("container")?("id")?.ToString(), "")
    End Function

End Module

End Namespace
