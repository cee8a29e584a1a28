' Runs a short, bounded tool-calling conversation with a model agent to decide where a user's
' request should go: an existing or openable work context, a parameter or scheduler capability, or
' a clarification question. DecideAsync validates the captured snapshot and builds one request
' whose tools come from BuildTools. It then loops for a limited number of rounds, sending the
' whole accumulated input each time and answering the model's function calls. Each answer is
' either an error the model can correct or a final decision that ends the loop. EnsureCurrent is
' checked around every await and tool call, so the selection aborts as soon as the live contexts
' no longer match the snapshot.
Option Compare Text

Imports System.Text.Json.Nodes

''' <summary>Chooses the destination context from the user's intent in a fresh, read-only conversation.</summary>
Friend NotInheritable Class BridgitWorkContextIntent
    ''' <summary>
    ''' Caps model responses. If four rounds pass without a decision or a clarification, DecideAsync
    ''' throws the response-limit error at the end.
    ''' </summary>
    Private Const MaximumRounds As Integer = 4
    ''' <summary>
    ''' Counts function calls across all rounds. The check runs before a round's calls are handled,
    ''' so the whole round is rejected if it would pass the cap. For example, five calls already
    ''' used plus four new calls makes nine, which throws.
    ''' </summary>
    Private Const MaximumCalls As Integer = 8
    Private ReadOnly _agentClient As IReportBuilderAgentClient

    Friend Sub New(agentClient As IReportBuilderAgentClient)
        If agentClient Is Nothing Then Throw New ArgumentNullException(NameOf(agentClient))
        _agentClient = agentClient
    End Sub

    ''' <summary>
    ''' A snapshot that is no longer current surfaces as an OperationCanceledException carrying the
    ''' token, so callers can treat a stale context list like cancellation. It is called before and
    ''' after each agent call and before each tool call, so no decision is ever returned from a
    ''' snapshot that changed in between.
    ''' </summary>
    Private Shared Sub EnsureCurrent(snapshot As BridgitWorkContextSnapshot,
                                     cancellationToken As Threading.CancellationToken)
        cancellationToken.ThrowIfCancellationRequested()
        If Not snapshot.IsCurrent.Invoke() Then Throw New OperationCanceledException("The work context changed during selection.", cancellationToken)
    End Sub

    ''' <summary>
    ''' The three base tools are always present. The two capability tools are added only when a
    ''' snapshot is passed and at least one of its contexts declares the matching support, so a call
    ''' without a snapshot yields three tools.
    ''' </summary>
    Private Shared Function BuildTools(Optional snapshot As BridgitWorkContextSnapshot = Nothing) As JsonArray
        Dim contextProperty As New JsonObject From {
            {"context_id", New JsonObject From {
                {"type", "string"},
                {"description", "Exact context_id from get_work_contexts. The original request is forwarded unchanged after the destination is ready."}}}}
        ' A JsonNode can belong to only one parent, and contextProperty is already attached to
        ' select_work_context's parameters. The open tool therefore gets a clone extended with
        ' view_file_name, and the capability tools below each take their own clone for the same
        ' reason.
        Dim openProperties = contextProperty.DeepClone().AsObject()
        ' The type allows null so the key can be listed as required while still letting the model
        ' say no filename was given.
        openProperties("view_file_name") = New JsonObject From {
            {"type", New JsonArray("string", "null")},
            {"description", "Exact filename supplied by the user for a new view, without a directory. Null when not supplied or not needed. Never invent a save filename."}}
        Dim tools As New JsonArray(
            Tool("get_work_contexts",
                 "Read live destinations and native openers, including Query Building has_query and Designer source_query_context_id. When the source has no query, select Query Building to create it before opening a Designer. Returns structural metadata only, never SQL or result rows.",
                 New JsonObject(),
                 New JsonArray()),
            Tool("select_work_context",
                 "Select an already open destination (requires_open=false) for the unchanged original request. Does not execute or edit anything.",
                 contextProperty,
                 New JsonArray("context_id")),
            Tool("open_work_context",
                 "Prepare a destination marked requires_open=true and continue in the same chat. If its source Query Building context has_query=false, select that context to build the query first instead. For an existing query in an unsaved view, ask for a filename in chat, save to the regular Views folder, then open the Designer. Native data and execution prompts remain. Opening alone is not report completion.",
                 openProperties,
                 New JsonArray("context_id", "view_file_name")))
        If snapshot IsNot Nothing AndAlso snapshot.Contexts.Any(Function(item) item.SupportsViewParameters) Then
            tools.Add(Tool("use_view_parameter_tools",
                           "Use for adding, editing or inspecting native parameters, true named VDM variable filters or saved parameter-library entries/categories from an existing editable VDM context, including descriptions, required/enabled settings, every native kind, static lists, dynamic lookup SQL, suppression, enabled-by dependencies/expressions, data types/date formats and requested source-query wiring. The dedicated model tools inspect and patch definitions and propose SQL through native Preview Changes. No query execution or active-view saving; explicit library operations can persist only the shared parameter library. Select an exact context_id with supports_view_parameters=true.",
                           contextProperty.DeepClone().AsObject(),
                           New JsonArray("context_id")))
        End If
        If snapshot IsNot Nothing AndAlso snapshot.Contexts.Any(Function(item) item.SupportsSchedulerJobs) Then
            tools.Add(Tool("use_scheduler_job_tools",
                           "Create, configure, inspect, validate and save native scheduled-job definitions, including saved source views, executions, parameter sets/runtime date rules, exports/options, configured email delivery and other native job settings. This authors jobs only; no calendar activation, run-now, query execution or email sending. Select an exact context_id with supports_scheduler_jobs=true. A job can use saved views even when the current editor is empty.",
                           contextProperty.DeepClone().AsObject(),
                           New JsonArray("context_id")))
        End If
        Return tools
    End Function

    ''' <summary>
    ''' Wraps a parameter schema in a function-tool object. Setting additionalProperties to false,
    ''' together with strict, keeps the model to the declared keys.
    ''' </summary>
    Private Shared Function Tool(name As String, description As String, properties As JsonObject, required As JsonArray) As JsonObject
        Return New JsonObject From {
            {"type", "function"}, {"name", name}, {"description", description}, {"strict", True},
            {"parameters", New JsonObject From {{"type", "object"}, {"properties", properties}, {"required", required}, {"additionalProperties", False}}}}
    End Function

    ''' <summary>
    ''' Errors are sent back to the model as function output rather than thrown, so the model can
    ''' correct itself within the remaining rounds and calls.
    ''' </summary>
    Private Shared Function ToolError(code As String, action As String) As JsonObject
        Return New JsonObject From {{"is_error", True}, {"code", code}, {"corrective_action", action}}
    End Function

    ''' <summary>
    ''' Returns a decision with exactly one of these set: Clarification, ViewParameterContextId,
    ''' SchedulerContextId, or SelectedContextId with an optional ViewFileName. It throws on bad
    ''' arguments, a stale snapshot, a failed or incomplete response, or an exceeded limit.
    ''' </summary>
    Friend Async Function DecideAsync(chatId As String,
                                      model As String,
                                      userRequest As String,
                                      snapshot As BridgitWorkContextSnapshot,
                                      cancellationToken As Threading.CancellationToken,
                                      Optional priorUserRequests As IEnumerable(Of String) = Nothing) As Task(Of BridgitWorkContextDecision)
        If String.IsNullOrWhiteSpace(chatId) Then Throw New ArgumentException("A source chat identity is required.", NameOf(chatId))
        If String.IsNullOrWhiteSpace(model) Then Throw New ArgumentException("A configured model is required.", NameOf(model))
        If String.IsNullOrWhiteSpace(userRequest) Then Throw New ArgumentException("A user request is required.", NameOf(userRequest))
        If snapshot Is Nothing OrElse snapshot.Contexts Is Nothing OrElse snapshot.IsCurrent Is Nothing Then Throw New ArgumentException("A captured live context snapshot is required.", NameOf(snapshot))
        ' The ordinal match rejects a snapshot captured for a different chat, even one differing
        ' only in letter case.
        If Not String.Equals(snapshot.SourceChatId, chatId, StringComparison.Ordinal) Then Throw New ArgumentException("The context snapshot belongs to another source chat.", NameOf(snapshot))
        EnsureCurrent(snapshot, cancellationToken)
        ' Null entries and contexts with blank ids are dropped here, so they can never be selected
        ' or counted as duplicates.
        Dim contexts = snapshot.Contexts.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Id)).ToList()
        Dim validIds = New HashSet(Of String)(contexts.Select(Function(item) item.Id), StringComparer.Ordinal)
        ' Duplicates collapse in the set, so the counts differ. For example, ids "a", "b", "a"
        ' give two set entries against three contexts, and the method throws.
        If validIds.Count <> contexts.Count Then Throw New InvalidOperationException("The live context snapshot contains duplicate identities.")
        ' Cloned once so every get_work_contexts call below can hand out its own copy without
        ' touching what Describe returned.
        Dim envelope As JsonNode = snapshot.Describe().DeepClone()
        ' Uses the kind of the context flagged current, or Bridgit when none is flagged. It only
        ' selects the reasoning settings applied below.
        Dim currentKind = If(contexts.FirstOrDefault(Function(item) item.IsCurrent)?.Kind, BridgitChatType.Bridgit)
        Dim input As New JsonArray()
        Dim priorTurns As New JsonArray()
        ' Keeps only the last three non-blank earlier requests, each cut to 1600 characters. With
        ' five earlier requests, the third, fourth and fifth are sent together as one JSON-encoded
        ' user message ahead of the current request.
        For Each request In If(priorUserRequests, Enumerable.Empty(Of String)()).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).TakeLast(3)
            priorTurns.Add(If(request.Length > 1600, request.Substring(0, 1600), request))
        Next
        If priorTurns.Count > 0 Then input.Add(New JsonObject From {{"role", "user"}, {"content", (New JsonObject From {{"prior_user_requests", priorTurns}}).ToJsonString()}})
        input.Add(New JsonObject From {{"role", "user"}, {"content", userRequest}})
        ' With store false and an empty PreviousResponseId, nothing continues on the server side,
        ' so every round resends the full input. Encrypted reasoning content is requested so the
        ' model's reasoning items can be replayed in that input.
        Dim baseRequest As New JsonObject From {
            {"model", model}, {"store", False}, {"parallel_tool_calls", False},
            {"include", New JsonArray("reasoning.encrypted_content")},
            {"instructions", ReportBuilderPromptCatalog.WorkContextIntentAgent()},
            {"tools", BuildTools(snapshot)}, {"tool_choice", "auto"}}
        ' Applied to the base request so that every round's clone carries the same reasoning
        ' effort, which is also read back for tracing.
        BridgitReasoningSettings.ApplyToJsonObject(baseRequest, currentKind)
        ' contextsRead turns true only after a round in which get_work_contexts succeeded. A
        ' destination call in the same round as the read therefore still gets contexts_not_read,
        ' and the model must choose in a later round.
        Dim contextsRead = False, toolsUsed = 0
        For round = 0 To MaximumRounds - 1
            EnsureCurrent(snapshot, cancellationToken)
            ' Both the base request and the growing input are cloned per round, because the input
            ' keeps receiving new nodes and a node cannot have two parents.
            Dim requestJson = baseRequest.DeepClone().AsObject()
            requestJson("input") = input.DeepClone()
            Dim agentRequest As New ReportBuilderAgentRequest() With {
                .ChatId = chatId, .StageName = "Work Context Intent Agent", .StageConversationKey = "work-context-intent",
                .ModelName = model, .Payload = requestJson, .PreviousResponseId = "", .UploadedFileIds = Array.Empty(Of String)()}
            Dim agentStartedAt = DateTime.UtcNow
            Dim agentStopwatch = Stopwatch.StartNew()
            Dim response As ReportBuilderAgentResponse
            ' Tracing records either success with usage or the exception type, and the exception
            ' is rethrown unchanged. The stopwatch stops in either case.
            Try
                BridgitChatLogger.LogEvent(chatId, "work_context.intent_request", New With {.round = round + 1, .cancellationAvailable = cancellationToken.CanBeCanceled}, "", "")
                response = Await _agentClient.InvokeAsync(agentRequest, cancellationToken).ConfigureAwait(False)
                BridgitChatLogger.LogEvent(chatId, "work_context.intent_response", New With {.round = round + 1, .elapsedMilliseconds = agentStopwatch.ElapsedMilliseconds}, "", "")
                ReportBuilderTraceCollector.RecordAgentInvocation(chatId, agentRequest.StageName, agentRequest.StageConversationKey, model, agentStartedAt, agentStopwatch.ElapsedMilliseconds, False, False, True, "", response?.Usage, CStr(requestJson("reasoning")?("effort")))
            Catch ex As Exception
                ReportBuilderTraceCollector.RecordAgentInvocation(chatId, agentRequest.StageName, agentRequest.StageConversationKey, model, agentStartedAt, agentStopwatch.ElapsedMilliseconds, False, False, False, ex.GetType().FullName, Nothing, CStr(requestJson("reasoning")?("effort")))
                Throw
            Finally
                agentStopwatch.Stop()
            End Try
            ' Rechecked after the await because the live contexts may have changed while waiting
            ' for the model.
            EnsureCurrent(snapshot, cancellationToken)
            If response Is Nothing Then Throw New InvalidOperationException("Work context selection did not return a result.")
            Dim status = response.RawJson?("status")?.GetValue(Of String)()
            ' A missing or blank status is tolerated. Any other value than "completed", such as
            ' "incomplete", aborts the selection.
            If Not String.IsNullOrWhiteSpace(status) AndAlso Not String.Equals(status, "completed", StringComparison.Ordinal) Then Throw New InvalidOperationException("Work context selection did not complete.")
            Dim output = TryCast(response.RawJson?("output"), JsonArray)
            ' Only function_call items drive tool handling. Messages and reasoning items are
            ' ignored here but are still replayed into the input after the round.
            Dim calls = If(output, New JsonArray()).OfType(Of JsonObject)().Where(Function(item) String.Equals(item("type")?.GetValue(Of String)(), "function_call", StringComparison.Ordinal)).ToList()
            ' A response with no calls is taken as the model asking the user something. Its text
            ' becomes the clarification, and blank text is an error.
            If calls.Count = 0 Then
                Dim clarification = If(response.OutputText, "").Trim()
                If clarification.Length = 0 Then Throw New InvalidOperationException("Work context selection returned neither a destination nor a clarification.")
                Return New BridgitWorkContextDecision() With {.Clarification = clarification}
            End If
            If toolsUsed + calls.Count > MaximumCalls Then Throw New InvalidOperationException("Work context selection exceeded its tool-call limit.")
            Dim outputs As New JsonArray()
            Dim readContextsInRound = False
            For Each [call] In calls
                EnsureCurrent(snapshot, cancellationToken)
                ' Counted before validation, so malformed or rejected calls still use up the
                ' budget.
                toolsUsed += 1
                Dim callId = [call]("call_id")?.GetValue(Of String)()
                ' The call id is required because each function output is paired with its call
                ' through it.
                If String.IsNullOrWhiteSpace(callId) Then Throw New InvalidOperationException("The context tool call has no identity.")
                Dim name = [call]("name")?.GetValue(Of String)()
                Dim args As JsonObject = Nothing, invalidArguments = False
                Try
                    Dim rawArgs = [call]("arguments")?.GetValue(Of String)()
                    ' Blank or over-long argument strings are treated like unparsable JSON. The
                    ' catch turns all three exception kinds, including GetValue failing on a
                    ' non-string node, into an invalid_arguments reply instead of a failure.
                    If String.IsNullOrWhiteSpace(rawArgs) OrElse rawArgs.Length > 4096 Then Throw New ArgumentException()
                    args = TryCast(JsonNode.Parse(rawArgs), JsonObject)
                    If args Is Nothing Then Throw New ArgumentException()
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is Text.Json.JsonException OrElse TypeOf ex Is InvalidOperationException
                    invalidArguments = True
                End Try
                Dim result As JsonObject
                If invalidArguments Then
                    result = ToolError("invalid_arguments", "Send a JSON object matching the declared tool schema.")
                ElseIf String.Equals(name, "get_work_contexts", StringComparison.Ordinal) Then
                    If args.Count <> 0 Then
                        result = ToolError("unexpected_argument", "get_work_contexts accepts an empty object only.")
                    Else
                        ' Only the round flag is set here; contextsRead itself is updated after
                        ' the round ends.
                        result = envelope.DeepClone().AsObject()
                        readContextsInRound = True
                    End If
                ElseIf String.Equals(name, "use_view_parameter_tools", StringComparison.Ordinal) Then
                    Dim rawContextId As JsonNode = Nothing, contextId As String = Nothing
                    ' Requires exactly one property, and it must be a string. For example,
                    ' {"context_id": 5} fails TryGetValue and gets invalid_context_id.
                    If args.Count <> 1 OrElse Not args.TryGetPropertyValue("context_id", rawContextId) OrElse Not TypeOf rawContextId Is JsonValue OrElse Not CType(rawContextId, JsonValue).TryGetValue(contextId) Then
                        result = ToolError("invalid_context_id", "Supply the exact context_id from get_work_contexts.")
                    ElseIf Not contextsRead Then
                        result = ToolError("contexts_not_read", "Read get_work_contexts before choosing parameter tools.")
                    ElseIf Not contexts.Any(Function(item) String.Equals(item.Id, contextId, StringComparison.Ordinal) AndAlso item.SupportsViewParameters) Then
                        result = ToolError("parameter_tools_unavailable", "Choose a context that declares supports_view_parameters, or clarify the unavailable view.")
                    Else
                        BridgitChatLogger.LogEvent(chatId, "work_context.parameter_tools_selected", New With {.round = round + 1, .contextId = contextId}, "", "")
                        ' Returning here ends the method at once; any later calls in the same
                        ' response are neither handled nor answered.
                        Return New BridgitWorkContextDecision() With {.ViewParameterContextId = contextId}
                    End If
                ElseIf String.Equals(name, "use_scheduler_job_tools", StringComparison.Ordinal) Then
                    Dim rawContextId As JsonNode = Nothing, contextId As String = Nothing
                    If args.Count <> 1 OrElse Not args.TryGetPropertyValue("context_id", rawContextId) OrElse Not TypeOf rawContextId Is JsonValue OrElse Not CType(rawContextId, JsonValue).TryGetValue(contextId) Then
                        result = ToolError("invalid_context_id", "Supply the exact context_id from get_work_contexts.")
                    ElseIf Not contextsRead Then
                        result = ToolError("contexts_not_read", "Read get_work_contexts before choosing scheduler job tools.")
                    ElseIf Not contexts.Any(Function(item) String.Equals(item.Id, contextId, StringComparison.Ordinal) AndAlso item.SupportsSchedulerJobs) Then
                        result = ToolError("scheduler_tools_unavailable", "Choose a context that declares supports_scheduler_jobs, or clarify the unavailable job context.")
                    Else
                        BridgitChatLogger.LogEvent(chatId, "work_context.scheduler_tools_selected", New With {.round = round + 1, .contextId = contextId}, "", "")
                        Return New BridgitWorkContextDecision() With {.SchedulerContextId = contextId}
                    End If
                ElseIf String.Equals(name, "select_work_context", StringComparison.Ordinal) OrElse String.Equals(name, "open_work_context", StringComparison.Ordinal) Then
                    Dim rawContextId As JsonNode = Nothing, contextId As String = Nothing, viewFileName As String = Nothing
                    Dim isOpen = String.Equals(name, "open_work_context", StringComparison.Ordinal)
                    ' The filename is valid when the key is absent, JSON null (which arrives as
                    ' Nothing), or a string. A number or object makes it invalid.
                    Dim rawFileName As JsonNode = Nothing, validFileName = Not args.TryGetPropertyValue("view_file_name", rawFileName) OrElse rawFileName Is Nothing OrElse (TypeOf rawFileName Is JsonValue AndAlso CType(rawFileName, JsonValue).TryGetValue(viewFileName))
                    ' AndAlso binds tighter than OrElse here. select_work_context must send only
                    ' context_id. open_work_context may send context_id alone or with
                    ' view_file_name. For example, select with
                    ' {"context_id":"x","view_file_name":null} has two keys and is rejected.
                    If args.Count <> 1 AndAlso (Not isOpen OrElse args.Count <> 2 OrElse Not args.ContainsKey("view_file_name")) OrElse
                       Not validFileName OrElse
                       Not args.TryGetPropertyValue("context_id", rawContextId) OrElse Not TypeOf rawContextId Is JsonValue OrElse
                       Not CType(rawContextId, JsonValue).TryGetValue(contextId) Then
                        result = ToolError("invalid_context_id", "Supply context_id as the exact identifier returned by get_work_contexts.")
                    ElseIf Not contextsRead Then
                        result = ToolError("contexts_not_read", "Call get_work_contexts and inspect its result before selecting a destination.")
                    ElseIf Not validIds.Contains(contextId) Then
                        result = ToolError("context_not_available", "Select only an exact context_id in the captured get_work_contexts result, or ask one focused clarification.")
                    ElseIf contexts.First(Function(item) String.Equals(item.Id, contextId, StringComparison.Ordinal)).RequiresOpen <> isOpen Then
                        result = ToolError("context_action_mismatch", "Use open_work_context when requires_open is true; otherwise use select_work_context.")
                    Else
                        ' A final freshness check runs right before the decision leaves the
                        ' method.
                        EnsureCurrent(snapshot, cancellationToken)
                        BridgitChatLogger.LogEvent(chatId, "work_context.selected", New With {.round = round + 1, .toolCalls = toolsUsed, .capability = contexts.First(Function(item) String.Equals(item.Id, contextId, StringComparison.Ordinal)).Kind.ToString(), .requiresOpen = contexts.First(Function(item) String.Equals(item.Id, contextId, StringComparison.Ordinal)).RequiresOpen}, "", "")
                        ' ViewFileName stays Nothing for select and for an open call that omitted
                        ' the name or sent null.
                        Return New BridgitWorkContextDecision() With {.SelectedContextId = contextId, .ViewFileName = viewFileName}
                    End If
                Else
                    ' Names outside the handled set are answered with an error rather than
                    ' failing, leaving the model a chance to retry.
                    result = ToolError("unknown_tool", "Use only the registered context or native capability tools.")
                End If
                ' The result is serialized to a string and paired with its call id, which is the
                ' form the next round's input carries.
                outputs.Add(New JsonObject From {{"type", "function_call_output"}, {"call_id", callId}, {"output", result.ToJsonString()}})
            Next
            ' The model's own output items go in before the function outputs, so each
            ' function_call precedes its output in the next round's input.
            For Each item In If(output, New JsonArray())
                input.Add(item.DeepClone())
            Next
            For Each item In outputs
                input.Add(item.DeepClone())
            Next
            ' Merged only after every call in the round has been answered, which is what makes a
            ' read count only for later rounds.
            contextsRead = contextsRead OrElse readContextsInRound
        Next
        ' Reached only after every round ended with function calls that produced no decision.
        Throw New InvalidOperationException("Work context selection exceeded its response limit.")
    End Function

End Class
