' Chooses a work context for one user request by running a short tool-calling conversation with a
' model, all within the source chat. Each round sends the whole transcript again, since nothing is
' stored between requests. The round's function calls are then answered with tool results or
' errors, and those calls and results are appended to the transcript for the next round. The loop
' ends when a selection, an open, a parameter-tool choice or a clarification is returned, or when
' a limit is hit. Shared state across rounds includes the growing input array, the total call
' count and whether contexts have been read. The snapshot's IsCurrent check runs before and after
' every request and every call.
Option Compare Binary

Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading

''' <summary>
''' Selects the work context for a user request with a bounded model tool loop
''' in the source chat. The intent agent first reads the structural live
''' contexts and then chooses one exact identity, opens one, chooses the view
''' parameter tools, or asks for a clarification.
''' </summary>
Friend NotInheritable Class BridgitWorkContextIntent

    ''' <summary>
    ''' The round limit for model requests. If the model still only makes tool calls in the fourth
    ''' round, the method throws instead of returning a decision.
    ''' </summary>
    Private Const MaximumRounds As Integer = 4
    ''' <summary>
    ''' The call limit counts calls across all rounds. It is checked before a round's batch runs, so
    ''' with 6 earlier calls, a round with 3 calls (6 + 3 = 9) throws without running any of them.
    ''' </summary>
    Private Const MaximumCalls As Integer = 8

    Private ReadOnly _agentClient As IReportBuilderAgentClient

    ''' <summary>
    ''' The client is required because every round depends on it.
    ''' </summary>
    Friend Sub New(agentClient As IReportBuilderAgentClient)
        If agentClient Is Nothing Then Throw New ArgumentNullException(NameOf(agentClient))
        _agentClient = agentClient
    End Sub

    ''' <summary>Runs the context-aware selection within the source chat.</summary>
    Friend Async Function DecideAsync(chatId As String, model As String, userRequest As String, snapshot As BridgitWorkContextSnapshot, cancellationToken As CancellationToken, Optional priorUserRequests As IEnumerable(Of String) = Nothing) As Task(Of BridgitWorkContextDecision)
        If String.IsNullOrWhiteSpace(chatId) Then Throw New ArgumentException("A source chat identity is required.", NameOf(chatId))
        If String.IsNullOrWhiteSpace(model) Then Throw New ArgumentException("A configured model is required.", NameOf(model))
        If String.IsNullOrWhiteSpace(userRequest) Then Throw New ArgumentException("A user request is required.", NameOf(userRequest))
        If snapshot Is Nothing OrElse snapshot.Contexts Is Nothing OrElse snapshot.IsCurrent Is Nothing Then Throw New ArgumentException("A captured live context snapshot is required.", NameOf(snapshot))
        ' An ordinal comparison, so two chat ids that differ only in case count as different
        ' chats.
        If Not String.Equals(snapshot.SourceChatId, chatId, StringComparison.Ordinal) Then Throw New ArgumentException("The context snapshot belongs to another source chat.", NameOf(snapshot))
        EnsureCurrent(snapshot, cancellationToken)

        ' Null entries and entries with a blank Id are dropped, so the model can never select
        ' them.
        Dim exactContexts = snapshot.Contexts.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Id)).ToList()
        Dim exactIds = New HashSet(Of String)(exactContexts.Select(Function(item) item.Id), StringComparer.Ordinal)
        ' Duplicates are checked only among the filtered contexts. Ids "A" and "A" give a set of 1
        ' against a list of 2, which throws.
        If exactIds.Count <> exactContexts.Count Then Throw New InvalidOperationException("The live context snapshot contains duplicate identities.")
        ' The description is captured once, so every get_work_contexts answer in this call shows
        ' the same data.
        Dim capturedDescription = snapshot.Describe().DeepClone()
        ' The first current context's kind, or Bridgit when none is current, decides the reasoning
        ' settings applied below.
        Dim activeKind = If(exactContexts.FirstOrDefault(Function(item) item.IsCurrent) Is Nothing, BridgitChatType.Bridgit, exactContexts.FirstOrDefault(Function(item) item.IsCurrent).Kind)

        Dim input As New JsonArray()
        Dim priorRequestValues As New JsonArray()
        ' Only the last three non-blank prior requests are kept. Each is cut to 1600 characters,
        ' so with five priors only the final three are sent.
        For Each prior In If(priorUserRequests, Enumerable.Empty(Of String)()).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).TakeLast(3)
            priorRequestValues.Add(If(prior.Length > 1600, prior.Substring(0, 1600), prior))
        Next
        ' Prior requests go in as a separate user message holding a JSON string, placed before the
        ' current request.
        If priorRequestValues.Count > 0 Then
            input.Add(New JsonObject() From {
                {"role", "user"},
                {"content", (New JsonObject() From {{"prior_user_requests", priorRequestValues}}).ToJsonString()}
            })
        End If
        input.Add(New JsonObject() From {{"role", "user"}, {"content", userRequest}})

        ' With store off and no previous response id, the model keeps no state between rounds.
        ' Encrypted reasoning content is requested so the reasoning items copied back into the
        ' input still carry it.
        Dim body As New JsonObject() From {
            {"model", model},
            {"store", False},
            {"parallel_tool_calls", False},
            {"include", New JsonArray("reasoning.encrypted_content")},
            {"instructions", ReportBuilderPromptCatalog.WorkContextIntentAgent()},
            {"tools", BuildTools(snapshot)},
            {"tool_choice", "auto"}
        }
        ' This may add a reasoning object to the body. The trace calls below read its effort
        ' value.
        BridgitReasoningSettings.ApplyToJsonObject(body, activeKind)

        Dim contextsWereRead = False
        Dim toolCalls = 0
        For round = 0 To MaximumRounds - 1
            ' The check runs at the start of each round, so a change in the context stops the loop
            ' before another request is sent.
            EnsureCurrent(snapshot, cancellationToken)
            ' A fresh copy is made each round, because a System.Text.Json node can belong to only
            ' one parent and the input keeps growing.
            Dim payload = DirectCast(body.DeepClone(), JsonObject)
            payload("input") = CType(input.DeepClone(), JsonArray)
            Dim request = New ReportBuilderAgentRequest() With {
                .ChatId = chatId,
                .StageName = "Work Context Intent Agent",
                .StageConversationKey = "work-context-intent",
                .ModelName = model,
                .Payload = payload,
                .PreviousResponseId = "",
                .UploadedFileIds = Array.Empty(Of String)()
            }
            Dim startedAtUtc = DateTime.UtcNow
            Dim timer = Stopwatch.StartNew()
            Dim response As ReportBuilderAgentResponse
            ' Both success and failure are recorded in the trace with the elapsed time. On failure
            ' the exception type name is recorded and the exception is rethrown unchanged.
            Try
                BridgitChatLogger.LogEvent(chatId, "work_context.intent_request", New With {.Round = round + 1, .CanBeCanceled = cancellationToken.CanBeCanceled}, "", "")
                response = Await _agentClient.InvokeAsync(request, cancellationToken).ConfigureAwait(False)
                BridgitChatLogger.LogEvent(chatId, "work_context.intent_response", New With {.Round = round + 1, .ElapsedMs = timer.ElapsedMilliseconds}, "", "")
                ReportBuilderTraceCollector.RecordAgentInvocation(
                    chatId,
                    request.StageName,
                    request.StageConversationKey,
                    model,
                    startedAtUtc,
                    timer.ElapsedMilliseconds,
                    False,
                    False,
                    True,
                    "",
                    response?.Usage,
                    CStr(payload("reasoning")?("effort")))
            Catch ex As Exception
                ' The failure record carries no usage data. Its success flag is false and it
                ' includes the exception's full type name.
                ReportBuilderTraceCollector.RecordAgentInvocation(
                    chatId,
                    request.StageName,
                    request.StageConversationKey,
                    model,
                    startedAtUtc,
                    timer.ElapsedMilliseconds,
                    False,
                    False,
                    False,
                    ex.GetType().FullName,
                    Nothing,
                    CStr(payload("reasoning")?("effort")))
                Throw
            Finally
                ' The timer stops in Finally, but the elapsed time was already read inside Try and
                ' Catch.
                timer.Stop()
            End Try
            ' The check repeats after the await, because the context may have changed while the
            ' model was responding.
            EnsureCurrent(snapshot, cancellationToken)
            If response Is Nothing Then Throw New InvalidOperationException("Work context selection did not return a result.")

            ' A missing status is accepted. Only an explicit status other than "completed" fails.
            Dim status = response.RawJson?("status")?.GetValue(Of String)()
            If Not String.IsNullOrWhiteSpace(status) AndAlso Not String.Equals(status, "completed", StringComparison.Ordinal) Then Throw New InvalidOperationException("Work context selection did not complete.")

            Dim output = TryCast(response.RawJson?("output"), JsonArray)
            ' Only function_call items are handled here. Other output items, such as reasoning or
            ' messages, are still copied into the transcript at the end of the round.
            Dim calls = If(output, New JsonArray()).OfType(Of JsonObject)().Where(Function(item) String.Equals(item("type")?.GetValue(Of String)(), "function_call", StringComparison.Ordinal)).ToList()
            ' With no calls, the model's text becomes the clarification. Text that is empty after
            ' trimming is an error.
            If calls.Count = 0 Then
                Dim clarification = If(response.OutputText, "").Trim()
                If clarification.Length = 0 Then Throw New InvalidOperationException("Work context selection returned neither a destination nor a clarification.")
                Return New BridgitWorkContextDecision() With {.Clarification = clarification}
            End If

            If toolCalls + calls.Count > MaximumCalls Then Throw New InvalidOperationException("Work context selection exceeded its tool-call limit.")

            Dim outputs As New JsonArray()
            Dim sawContexts = False
            ' Calls run in order. The first valid selection returns at once, so any later calls in
            ' the same batch are never answered.
            For Each [call] In calls
                EnsureCurrent(snapshot, cancellationToken)
                toolCalls += 1
                Dim callId = [call]("call_id")?.GetValue(Of String)()
                ' Without a call_id, the tool output could not be paired with its call, so this
                ' aborts instead of replying.
                If String.IsNullOrWhiteSpace(callId) Then Throw New InvalidOperationException("The context tool call has no identity.")
                Dim name = [call]("name")?.GetValue(Of String)()
                Dim arguments As JsonObject = Nothing
                Dim invalidArguments = False
                Try
                    Dim encoded = [call]("arguments")?.GetValue(Of String)()
                    ' Arguments that are blank or longer than 4096 characters are treated like
                    ' unparsable JSON. Both lead to an invalid_arguments tool error, not an
                    ' exception.
                    If String.IsNullOrWhiteSpace(encoded) OrElse encoded.Length > 4096 Then Throw New ArgumentException()
                    arguments = TryCast(JsonNode.Parse(encoded), JsonObject)
                    If arguments Is Nothing Then Throw New ArgumentException()
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidOperationException
                    ' Bad arguments are reported back to the model for correction, and the loop
                    ' continues.
                    invalidArguments = True
                End Try

                Dim result As JsonObject
                If invalidArguments Then
                    result = ToolError("invalid_arguments", "Send a JSON object matching the declared tool schema.")
                ElseIf String.Equals(name, "get_work_contexts", StringComparison.Ordinal) Then
                    ' get_work_contexts must get an empty object. Any property gives an
                    ' unexpected_argument error.
                    If arguments.Count <> 0 Then
                        result = ToolError("unexpected_argument", "get_work_contexts accepts an empty object only.")
                    Else
                        ' Each answer is cloned again from the captured description, because one
                        ' node cannot be added to two outputs.
                        result = DirectCast(capturedDescription.DeepClone(), JsonObject)
                        ' This takes effect only at the end of the round. Reading contexts and
                        ' selecting in the same batch still yields contexts_not_read.
                        sawContexts = True
                    End If
                ElseIf String.Equals(name, "use_view_parameter_tools", StringComparison.Ordinal) Then
                    Dim selected As String = Nothing
                    Dim identity As JsonNode = Nothing
                    ' Exactly one property, context_id, is required, and it must be a JSON string.
                    ' A number or object fails TryGetValue and gets an invalid_context_id error.
                    If arguments.Count <> 1 OrElse Not arguments.TryGetPropertyValue("context_id", identity) OrElse identity Is Nothing OrElse Not TypeOf identity Is JsonValue OrElse Not DirectCast(identity, JsonValue).TryGetValue(selected) Then
                        result = ToolError("invalid_context_id", "Supply the exact context_id from get_work_contexts.")
                    ElseIf Not contextsWereRead Then
                        ' Requires that get_work_contexts was answered in an earlier round.
                        result = ToolError("contexts_not_read", "Read get_work_contexts before choosing parameter tools.")
                    ElseIf Not exactContexts.Any(Function(item) item.Id = selected AndAlso item.SupportsViewParameters) Then
                        result = ToolError("parameter_tools_unavailable", "Choose a context that declares supports_view_parameters, or clarify the unavailable view.")
                    Else
                        BridgitChatLogger.LogEvent(chatId, "work_context.parameter_tools_selected", New With {.Round = round + 1, .ContextId = selected}, "", "")
                        Return New BridgitWorkContextDecision() With {.ViewParameterContextId = selected}
                    End If
                ElseIf String.Equals(name, "select_work_context", StringComparison.Ordinal) OrElse String.Equals(name, "open_work_context", StringComparison.Ordinal) Then
                    Dim selected As String = Nothing
                    Dim opensView = String.Equals(name, "open_work_context", StringComparison.Ordinal)
                    Dim fileName As String = Nothing
                    Dim fileNameNode As JsonNode = Nothing
                    ' `view_file_name` may be present only with `open_work_context`.
                    Dim fileNameIsLegal = Not arguments.TryGetPropertyValue("view_file_name", fileNameNode) OrElse fileNameNode Is Nothing OrElse
                        TypeOf fileNameNode Is JsonValue AndAlso DirectCast(fileNameNode, JsonValue).TryGetValue(fileName)
                    ' Allowed shapes are one property, or two when using open_work_context where
                    ' the second is view_file_name. For example, select_work_context with both
                    ' context_id and view_file_name has 2 properties without opensView, so it is
                    ' rejected.
                    Dim hasLegalArguments = arguments.Count = 1 OrElse opensView AndAlso arguments.Count = 2 AndAlso arguments.ContainsKey("view_file_name")
                    Dim identity As JsonNode = Nothing
                    ' A name is legal only if view_file_name is absent, null or a string.
                    ' context_id must be present and must be a string.
                    If Not hasLegalArguments OrElse Not fileNameIsLegal OrElse Not arguments.TryGetPropertyValue("context_id", identity) OrElse Not TypeOf identity Is JsonValue OrElse Not DirectCast(identity, JsonValue).TryGetValue(selected) Then
                        result = ToolError("invalid_context_id", "Supply context_id as the exact identifier returned by get_work_contexts.")
                    ElseIf Not contextsWereRead Then
                        result = ToolError("contexts_not_read", "Call get_work_contexts and inspect its result before selecting a destination.")
                    ElseIf Not exactIds.Contains(selected) Then
                        ' Only ids from the filtered, de-duplicated snapshot are accepted.
                        result = ToolError("context_not_available", "Select only an exact context_id in the captured get_work_contexts result, or ask one focused clarification.")
                    ElseIf exactContexts.First(Function(item) item.Id = selected).RequiresOpen <> opensView Then
                        result = ToolError("context_action_mismatch", "Use open_work_context when requires_open is true; otherwise use select_work_context.")
                    Else
                        ' A final check, so no selection is returned for a snapshot that changed
                        ' while the call was being validated.
                        EnsureCurrent(snapshot, cancellationToken)
                        BridgitChatLogger.LogEvent(
                            chatId,
                            "work_context.selected",
                            New With {
                                .Round = round + 1,
                                .Tools = toolCalls,
                                .Kind = exactContexts.First(Function(item) item.Id = selected).Kind.ToString(),
                                .RequiresOpen = exactContexts.First(Function(item) item.Id = selected).RequiresOpen
                            },
                            "",
                            "")
                        ' ViewFileName stays Nothing unless a string was supplied, which only
                        ' open_work_context allows.
                        Return New BridgitWorkContextDecision() With {.SelectedContextId = selected, .ViewFileName = fileName}
                    End If
                Else
                    ' Names not handled above get an error result, and the model can retry.
                    result = ToolError("unknown_tool", "Use only the registered context or native capability tools.")
                End If

                ' Every call that did not return gets one output tied to its call_id, holding the
                ' result serialized as a string.
                outputs.Add(New JsonObject() From {
                    {"type", "function_call_output"},
                    {"call_id", callId},
                    {"output", result.ToJsonString()}
                })
            Next

            ' The model's output items are appended first and then the tool outputs, so each
            ' result follows its call in the next round's input.
            For Each item In If(output, New JsonArray())
                input.Add(item.DeepClone())
            Next
            For Each item In outputs
                input.Add(item.DeepClone())
            Next
            contextsWereRead = contextsWereRead OrElse sawContexts
        Next

        ' Reached only when all four rounds ended with tool calls and no decision.
        Throw New InvalidOperationException("Work context selection exceeded its response limit.")
    End Function

    ''' <summary>
    ''' Cancellation is checked first. A stale snapshot is reported as OperationCanceledException,
    ''' so callers treat a changed context like a cancellation.
    ''' </summary>
    Private Shared Sub EnsureCurrent(snapshot As BridgitWorkContextSnapshot, cancellationToken As CancellationToken)
        cancellationToken.ThrowIfCancellationRequested()
        If Not snapshot.IsCurrent.Invoke() Then Throw New OperationCanceledException("The work context changed during selection.", cancellationToken)
    End Sub

    ''' <summary>
    ''' Three tools are always declared. use_view_parameter_tools is added only when some snapshot
    ''' context supports view parameters.
    ''' </summary>
    Private Shared Function BuildTools(Optional snapshot As BridgitWorkContextSnapshot = Nothing) As JsonArray
        Dim emptyArguments As New JsonObject()
        Dim contextArgument As New JsonObject() From {{"context_id", New JsonObject() From {{"type", "string"}, {"description", "Exact context_id from get_work_contexts. The original request is forwarded unchanged after the destination is ready."}}}}
        ' The open tool reuses the context_id schema and adds view_file_name. The strict schema
        ' lists both as required, and the null type lets the model send null when it has no
        ' filename.
        Dim openArguments = contextArgument.DeepClone().AsObject()
        openArguments("view_file_name") = New JsonObject() From {{"type", New JsonArray("string", "null")}, {"description", "Exact filename supplied by the user for a new view, without a directory. Null when not supplied or not needed. Never invent a save filename."}}
        Dim tools As New JsonArray(
            Tool("get_work_contexts", "Read live destinations and native openers, including Query Building has_query and Designer source_query_context_id. When the source has no query, select Query Building to create it before opening a Designer. Returns structural metadata only, never SQL or result rows.", emptyArguments, New JsonArray()),
            Tool("select_work_context", "Select an already open destination (requires_open=false) for the unchanged original request. Does not execute or edit anything.", contextArgument, New JsonArray("context_id")),
            Tool("open_work_context", "Prepare a destination marked requires_open=true and continue in the same chat. If its source Query Building context has_query=false, select that context to build the query first instead. For an existing query in an unsaved view, ask for a filename in chat, save to the regular Views folder, then open the Designer. Native data and execution prompts remain. Opening alone is not report completion.", openArguments, New JsonArray("context_id", "view_file_name")))
        If snapshot IsNot Nothing AndAlso snapshot.Contexts.Any(Function(item) item.SupportsViewParameters) Then
            tools.Add(Tool("use_view_parameter_tools", "Use for adding, editing or inspecting native parameters, true named VDM variable filters or saved parameter-library entries/categories from an existing editable VDM context, including descriptions, required/enabled settings, every native kind, static lists, dynamic lookup SQL, suppression, enabled-by dependencies/expressions, data types/date formats and requested source-query wiring. The dedicated model tools inspect and patch definitions and propose SQL through native Preview Changes. No query execution or active-view saving; explicit library operations can persist only the shared parameter library. Select an exact context_id with supports_view_parameters=true.", contextArgument.DeepClone().AsObject(), New JsonArray("context_id")))
        End If
        Return tools
    End Function

    ''' <summary>
    ''' Strict mode with additionalProperties false limits the model to the declared properties.
    ''' </summary>
    Private Shared Function Tool(name As String, description As String, properties As JsonObject, required As JsonArray) As JsonObject
        Return New JsonObject() From {
            {"type", "function"},
            {"name", name},
            {"description", description},
            {"strict", True},
            {"parameters", New JsonObject() From {{"type", "object"}, {"properties", properties}, {"required", required}, {"additionalProperties", False}}}
        }
    End Function

    ''' <summary>
    ''' The shared error shape returned to the model: an error flag, a stable code and a corrective
    ''' action to take.
    ''' </summary>
    Private Shared Function ToolError(code As String, action As String) As JsonObject
        Return New JsonObject() From {{"is_error", True}, {"code", code}, {"corrective_action", action}}
    End Function

End Class
