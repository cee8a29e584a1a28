' Runs a bounded tool-calling loop that applies view parameter changes through a report-builder
' agent client. A growing input conversation is started from optional prior requests and the
' current request. Each step sends a fresh payload carrying the whole conversation and hands any
' function calls to the session. Each tool result is fed back as a function_call_output. The loop
' ends with the model's text reply or, as a fallback, the session's LastMutationSummary, which
' successful tool results keep up to date across steps.
Option Compare Text

Imports System.Text.Json
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitViewParameterAgent

    ''' <summary>
    ''' The only transport: each loop step makes exactly one InvokeAsync call through it.
    ''' </summary>
    Private ReadOnly client As IReportBuilderAgentClient

    Friend Sub New(ByVal value As IReportBuilderAgentClient)
        client = value
    End Sub

    Friend Async Function RunAsync(ByVal chatId As String, ByVal model As String,
                                   ByVal request As String,
                                   ByVal session As BridgitViewParameterToolSession,
                                   ByVal token As Threading.CancellationToken,
                                   Optional ByVal priorUserRequests As IReadOnlyList(Of String) = Nothing) As Task(Of String)
        Dim input As New JsonArray()

        ' Prior user requests are read-only context. They are capped at the
        ' last 3, each truncated to 1600 chars, and wrapped under
        ' prior_user_requests so they stay apart from the current request.
        Dim priorUserTurns As New JsonArray()
        ' A null list becomes empty; with five prior requests only the last three are kept, and a
        ' 2000-character one is cut to its first 1600.
        For Each prior As String In If(priorUserRequests, Array.Empty(Of String)()).TakeLast(3)
            priorUserTurns.Add(If(prior.Length > 1600, prior.Substring(0, 1600), prior))
        Next
        If priorUserTurns.Count > 0 Then
            ' The prior requests travel as one JSON string in a single user message placed before
            ' the current request.
            input.Add(New JsonObject() From {
                {"role", "user"},
                {"content", (New JsonObject() _
                    From {{"prior_user_requests", priorUserTurns}}).ToJsonString()}})
        End If

        input.Add(New JsonObject() From {{"role", "user"}, {"content", request}})
        ' At most 16 model rounds; if every round still returns calls, control falls through to
        ' the final return.
        For [step] As Integer = 1 To 16
            token.ThrowIfCancellationRequested()
            ' With store False and an empty PreviousResponseId, no server-side history is used, so
            ' every step resends the full input. It is deep-cloned because a System.Text.Json node
            ' can have only one parent, and input is reused next step.
            Dim payload As New JsonObject() From {
                {"model", model},
                {"store", False},
                {"parallel_tool_calls", False},
                {"include", New JsonArray("reasoning.encrypted_content")},
                {"instructions", ReportBuilderPromptCatalog.ViewParameterAgent()},
                {"tools", session.GetDefinitions()},
                {"tool_choice", "auto"},
                {"input", input.DeepClone()}
            }
            ' Reasoning settings go into the payload here, which is why both trace calls read
            ' payload("reasoning")("effort") null-safely.
            BridgitReasoningSettings.ApplyToJsonObject(payload, BridgitChatType.ReportBuilder)
            Dim started = DateTime.UtcNow
            Dim watch = Stopwatch.StartNew()
            Dim response As ReportBuilderAgentResponse
            Try
                response = Await client.InvokeAsync(New ReportBuilderAgentRequest() With {
                    .ChatId = chatId,
                    .StageName = "View Parameter Tools",
                    .StageConversationKey = "view-parameters",
                    .ModelName = model,
                    .Payload = payload,
                    .PreviousResponseId = "",
                    .UploadedFileIds = Array.Empty(Of String)()}, token).ConfigureAwait(False)
                ' Success and failure are both traced with elapsed time; the failure path records
                ' the exception type and rethrows.
                ReportBuilderTraceCollector.RecordAgentInvocation(chatId, "View Parameter Tools", "view-parameters", model, started, watch.ElapsedMilliseconds, False, False, True, "", response?.Usage, CStr(payload("reasoning")?("effort")))
            Catch ex As Exception
                ReportBuilderTraceCollector.RecordAgentInvocation(chatId, "View Parameter Tools", "view-parameters", model, started, watch.ElapsedMilliseconds, False, False, False, ex.GetType().FullName, Nothing, CStr(payload("reasoning")?("effort")))
                Throw
            End Try
            Dim output = TryCast(response?.RawJson?("output"), JsonArray)
            ' A missing status is accepted. Under Option Compare Text, "Completed" in any casing
            ' also passes, and the "function_call" test below is case-insensitive too.
            If response Is Nothing OrElse (response.RawJson?("status") IsNot Nothing AndAlso CStr(response.RawJson("status")) <> "completed") Then Throw New InvalidOperationException("Parameter tool response did not complete.")
            Dim calls = If(output, New JsonArray()).OfType(Of JsonObject)().Where(Function(item) CStr(item("type")) = "function_call").ToList()
            ' No calls means the model has finished. Blank text falls back to the last summary,
            ' then to a fixed clarification message.
            If calls.Count = 0 Then
                Dim text = If(response.OutputText, "").Trim()
                If String.IsNullOrEmpty(text) Then Return If(session.LastMutationSummary, "No parameter changes were applied. Please clarify the requested parameter.")
                Return text
            End If
            ' Every output item, not only the calls, is appended so the next request carries the
            ' model's whole turn.
            For Each item In If(output, New JsonArray())
                input.Add(item.DeepClone())
            Next
            ' Calls run one at a time in output order, matching parallel_tool_calls False.
            For Each [call] In calls
                token.ThrowIfCancellationRequested()
                Dim callId = CStr([call]("call_id"))
                ' The output must quote call_id, so a call without one cannot be answered and
                ' aborts the run.
                If String.IsNullOrWhiteSpace(callId) Then Throw New InvalidOperationException("Parameter tool call has no identity.")
                Dim result As JsonObject
                Try
                    ' Arguments that parse to a non-object, such as an array, and unparsable JSON
                    ' both become failure results sent back to the model rather than exceptions.
                    result = TryCast(JsonNode.Parse(CStr([call]("arguments"))), JsonObject)
                    If result Is Nothing Then result = BridgitViewParameterToolSession.Failure("invalid_arguments", "Supply a JSON object.") Else result = Await session.ExecuteAsync(CStr([call]("name")), result, token).ConfigureAwait(False)
                Catch ex As JsonException
                    result = BridgitViewParameterToolSession.Failure("invalid_arguments", "Supply valid JSON matching the tool schema.")
                End Try
                ' Only results with a summary and no is_error key count as a mutation for the
                ' fallback reply.
                If result("summary") IsNot Nothing AndAlso result("is_error") Is Nothing Then session.LastMutationSummary = CStr(result("summary"))
                Call BridgitChatLogger.LogEvent(chatId, "view_parameters.tool_result", New With {.tool = CStr([call]("name")), .status = CStr(result("status")), .code = CStr(result("code")), .query_update = CStr(result("query_update"))}, "", "")
                input.Add(New JsonObject() From {{"type", "function_call_output"}, {"call_id", callId}, {"output", result.ToJsonString()}})
            Next
        Next
        ' Reached only after 16 steps that all produced calls.
        Return If(session.LastMutationSummary, "Parameter work needs another request to continue. No completion is confirmed.")
    End Function
End Class
