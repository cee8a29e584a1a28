' Runs a model conversation in which the model may call evidence tools, feeding each tool result
' back until the model answers without calling any. Each round sends the current request through
' the agent client, records a trace entry for the call, and collects the function_call items from
' the response output. Each call is answered by the evidence context or with an error object, and
' the answers become the next request's input. Evidence is closed after eight rounds or after the
' 24th tool call, and the next request then forbids tools. Text comparison mode makes the `=`
' tool-name match in the log step case-insensitive; the ordinal match for "function_call" is
' unaffected.
Option Compare Text

Imports System.Text.Json
Imports System.Text.Json.Nodes

Friend NotInheritable Class ReportBuilderEvidenceToolLoop
    ''' <summary>
    ''' Rounds that may run tools; round index MaxToolRounds is left for one final answer with tools
    ''' disabled.
    ''' </summary>
    Private Const MaxToolRounds As Integer = 8
    ''' <summary>
    ''' Total across all rounds; the 25th call gets a tool_limit_reached error instead of evidence.
    ''' </summary>
    Private Const MaxToolCalls As Integer = 24

    ''' <summary>
    ''' Returns the first response with no function_call output items; client failures are traced
    ''' and then rethrown unchanged.
    ''' </summary>
    Friend Shared Async Function InvokeAsync(client As IReportBuilderAgentClient, request As ReportBuilderAgentRequest, evidence As ReportBuilderEvidenceToolContext, cancellationToken As Threading.CancellationToken) As Task(Of ReportBuilderAgentResponse)
        Dim currentRequest = request
        Dim initialPayload = currentRequest.Payload.DeepClone().AsObject()
        ' The full transcript, starting with the original user text, is replayed as input when
        ' responses are not chained through a stored previous response ID.
        Dim conversation = New JsonArray From {
            New JsonObject() From {
                {"role", "user"},
                {"content", initialPayload("input").GetValue(Of String)()}
            }
        }
        Dim totalToolCalls = 0
        ' Once set, any further tool call from the model is an error, because the model was told
        ' retrieval is finished.
        Dim closedForEvidence = False

        For round = 0 To MaxToolRounds
            ' Checked before and after each model call and before each tool call, so a superseded
            ' run stops between steps.
            evidence.ThrowIfSuperseded(cancellationToken)
            Dim invocationStarted = DateTime.UtcNow
            Dim invocationStopwatch = Stopwatch.StartNew()
            Dim response As ReportBuilderAgentResponse
            Try
                response = Await client.InvokeAsync(currentRequest, cancellationToken).ConfigureAwait(False)
                ' A null response is allowed here; its usage is passed as Nothing.
                ReportBuilderTraceCollector.RecordAgentInvocation(currentRequest.ChatId, currentRequest.StageName, currentRequest.StageConversationKey, currentRequest.ModelName, invocationStarted, invocationStopwatch.ElapsedMilliseconds, Not String.IsNullOrWhiteSpace(currentRequest.PreviousResponseId), currentRequest.Payload("store").GetValue(Of Boolean)(), True, "", response?.Usage, CType(currentRequest.Payload("reasoning")?("effort"), String))
            Catch ex As Exception
                ReportBuilderTraceCollector.RecordAgentInvocation(currentRequest.ChatId, currentRequest.StageName, currentRequest.StageConversationKey, currentRequest.ModelName, invocationStarted, invocationStopwatch.ElapsedMilliseconds, Not String.IsNullOrWhiteSpace(currentRequest.PreviousResponseId), currentRequest.Payload("store").GetValue(Of Boolean)(), False, ex.GetType().FullName, Nothing, Nothing)
                Throw
            End Try
            evidence.ThrowIfSuperseded(cancellationToken)
            ' Later requests are built from a copy of the first payload with tool_choice reset to
            ' auto, so whatever choice the first request set applies only once.
            If round = 0 Then
                initialPayload = currentRequest.Payload.DeepClone().AsObject()
                conversation(0)("content") = CType(initialPayload("input"), String)
                initialPayload("tool_choice") = "auto"
            End If
            Dim outputItems = TryCast(response?.RawJson?("output"), JsonArray)
            ' Items whose type is not exactly "function_call" (ordinal comparison) are ignored
            ' when deciding whether tools ran.
            Dim toolCalls = If(outputItems, New JsonArray()).OfType(Of JsonObject)().Where(Function(item) String.Equals(CType(item("type"), String), "function_call", StringComparison.Ordinal)).ToList()
            If toolCalls.Count = 0 Then Return response
            If closedForEvidence Then Throw New InvalidOperationException("The model returned a tool call after evidence retrieval was closed.")

            Dim outputs = New JsonArray()
            For Each toolCall In toolCalls
                evidence.ThrowIfSuperseded(cancellationToken)
                Dim callId = CType(toolCall("call_id"), String)
                ' Call IDs pair each output with its call, so a missing one cannot be answered and
                ' aborts the run.
                If String.IsNullOrWhiteSpace(callId) Then Throw New InvalidOperationException("An evidence tool call has no call ID.")
                totalToolCalls += 1
                Dim name = CType(toolCall("name"), String)
                Dim arguments As JsonObject
                Dim malformedArguments = False
                Dim parsedArguments As JsonObject = Nothing
                Try
                    Dim text = CType(toolCall("arguments"), String)
                    ' Text longer than 16000 characters, invalid JSON, or a non-object value all
                    ' count as malformed arguments, not failures.
                    If If(text, "").Length > 16000 Then Throw New ArgumentException("Tool arguments exceeded the limit.")
                    parsedArguments = TryCast(JsonNode.Parse(text), JsonObject)
                    If parsedArguments Is Nothing Then Throw New ArgumentException("Tool arguments must be an object.")
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is JsonException
                    malformedArguments = True
                End Try
                ' The limit check takes precedence over malformed arguments, so an over-limit call
                ' never reaches the evidence reader.
                If totalToolCalls > MaxToolCalls OrElse round = MaxToolRounds Then
                    arguments = New JsonObject() From {{"is_error", True}, {"code", "tool_limit_reached"}, {"corrective_action", "Finish using available evidence, or return the precise unresolved question. Do not invent missing definitions."}}
                    closedForEvidence = True
                ElseIf malformedArguments Then
                    arguments = New JsonObject() From {{"is_error", True}, {"code", "invalid_arguments"}, {"corrective_action", "Send a JSON object matching the tool's parameter schema."}}
                Else
                    arguments = Await evidence.ReadAsync(name, parsedArguments, cancellationToken).ConfigureAwait(False)
                End If
                ' Every call gets an output, including error ones, so each call ID is answered.
                outputs.Add(New JsonObject() From {
                    {"type", "function_call_output"},
                    {"call_id", callId},
                    {"output", arguments.ToJsonString()}
                })
                BridgitChatLogger.LogEvent(currentRequest.ChatId, "reportbuilder.evidence_tool_completed", New With {
                    .Stage = currentRequest.StageName,
                    .Tool = If(evidence.Session.GetDefinitions().OfType(Of JsonObject)().Any(Function(item) CType(item("name"), String) = name), name, "unregistered"),
                    .Round = round + 1,
                    .ToolCalls = totalToolCalls,
                    .IsError = (arguments("is_error") IsNot Nothing AndAlso arguments("is_error").GetValue(Of Boolean)()) OrElse (arguments("ok") IsNot Nothing AndAlso Not arguments("ok").GetValue(Of Boolean)()),
                    .OutputLength = arguments.ToJsonString().Length,
                    .Truncated = False
                }, "", "")
            Next

            Dim [next] = initialPayload.DeepClone().AsObject()
            For Each item In If(outputItems, New JsonArray())
                conversation.Add(item.DeepClone())
            Next
            For Each item In outputs
                conversation.Add(item.DeepClone())
            Next
            ' With storage on, only the new tool outputs are sent and the server supplies earlier
            ' context; otherwise the whole conversation, including this response's output items,
            ' is resent.
            If initialPayload("store").GetValue(Of Boolean)() AndAlso Not String.IsNullOrWhiteSpace(response.ResponseId) Then
                [next]("previous_response_id") = response.ResponseId
                [next]("input") = outputs.DeepClone()
            Else
                [next]("input") = conversation.DeepClone()
            End If
            ' After round index 7 (the eighth response) the next request is always closed, so
            ' round 8 can only return or fail.
            If closedForEvidence OrElse round = MaxToolRounds - 1 Then
                closedForEvidence = True
                [next]("tool_choice") = "none"
                [next]("instructions") = CType(initialPayload("instructions"), String) & vbCrLf & "Evidence retrieval is complete for this stage. Return your final structured result using retrieved evidence. If a material fact is unresolved, state that precise gap instead of inventing it."
            End If
            currentRequest = New ReportBuilderAgentRequest() With {
               .ChatId = currentRequest.ChatId,
               .StageName = currentRequest.StageName,
               .StageConversationKey = currentRequest.StageConversationKey,
               .ModelName = currentRequest.ModelName,
               .PreviousResponseId = CType([next]("previous_response_id"), String),
               .Payload = [next],
               .UploadedFileIds = Array.Empty(Of String)()
            }
        Next

        ' Reached only if the loop finishes without returning a response or throwing.
        Throw New InvalidOperationException("The evidence retrieval round limit was exceeded.")
    End Function
End Class
