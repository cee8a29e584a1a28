' Runs a tool-calling loop that sets up scheduler jobs through an IReportBuilderAgentClient.
' BridgitSchedulerToolSession holds the callback that executes each tool and the summary of the
' last successful change. RunAsync sends up to three earlier user requests plus the current one.
' For each function_call in the response, it executes the tool through the session and appends a
' function_call_output to a growing input list, which is resent in full on the next round. The
' loop ends when a response has no calls or after 32 rounds, and the reply falls back to the last
' change summary.
Option Compare Text

Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>
''' Carries the scheduler tool callback and the last successful mutation
''' summary for one scheduler conversation.
''' </summary>
Friend NotInheritable Class BridgitSchedulerToolSession

	''' <summary>
	''' Must be assigned before ExecuteAsync is called, because it is invoked without a null check.
	''' </summary>
	Friend Property ExecuteToolAsync As Func(Of String, JsonObject, Threading.CancellationToken, Threading.Tasks.Task(Of JsonObject))
	''' <summary>
	''' RunAsync updates this only from results that carry a summary and no is_error.
	''' </summary>
	Friend Property LastMutationSummary As String
	Friend Property NeedsUserAction As Boolean

	Friend Function GetDefinitions() As JsonArray
		Return BridgitSchedulerTools.Definitions()
	End Function

	Friend Function ExecuteAsync(name As String, arguments As JsonObject, token As Threading.CancellationToken) As Threading.Tasks.Task(Of JsonObject)
		' Cancellation is checked before the tool callback starts.
		token.ThrowIfCancellationRequested()
		Return ExecuteToolAsync.Invoke(name, arguments, token)
	End Function

	''' <summary>
	''' Delegates to the view-parameter session, so both kinds of session produce the same failure
	''' object shape.
	''' </summary>
	Friend Shared Function Failure(code As String, action As String) As JsonObject
		Return BridgitViewParameterToolSession.Failure(code, action)
	End Function
End Class

Friend NotInheritable Class BridgitSchedulerAgent

	Private ReadOnly client As IReportBuilderAgentClient

	Friend Sub New(value As IReportBuilderAgentClient)
		client = value
	End Sub

	Friend Async Function RunAsync(chatId As String, model As String, request As String, session As BridgitSchedulerToolSession, token As Threading.CancellationToken, Optional priorUserRequests As IReadOnlyList(Of String) = Nothing) As Threading.Tasks.Task(Of String)
		Dim input As New JsonArray()
		Dim contextItems As New JsonArray()
		' Only the three most recent prior requests are kept, each cut to 1600 characters; with
		' five priors, the last three are sent.
		For Each prior In If(priorUserRequests, Array.Empty(Of String)()).TakeLast(3)
			contextItems.Add(If(prior.Length > 1600, prior.Substring(0, 1600), prior))
		Next
		' Earlier requests go in a separate user message, as a JSON string placed before the
		' current request.
		If contextItems.Count > 0 Then
			input.Add(New JsonObject From {
				{"role", "user"},
				{"content", (New JsonObject From {{"prior_user_requests", contextItems}}).ToJsonString()}})
		End If
		input.Add(New JsonObject From {{"role", "user"}, {"content", request}})

		' Each round is one model call. The cap of 32 bounds runaway tool loops.
		For [step] As Integer = 1 To 32
			token.ThrowIfCancellationRequested()
			' Store is off and no previous response id is sent, so the whole history is replayed
			' each round. A deep clone is needed because a JsonNode can have only one parent, and
			' input keeps growing.
			Dim payload As New JsonObject From {
				{"model", model},
				{"store", False},
				{"parallel_tool_calls", False},
				{"include", New JsonArray From {"reasoning.encrypted_content"}},
				{"instructions", ReportBuilderPromptCatalog.BridgitSchedulerAgent()},
				{"tools", session.GetDefinitions()},
				{"tool_choice", "auto"},
				{"input", input.DeepClone()}}
			' This must run after "model" is in the payload, and it uses the ReportBuilder effort
			' setting.
			BridgitReasoningSettings.ApplyToJsonObject(payload, BridgitChatType.ReportBuilder)
			Dim invokedAt As DateTime = DateTime.UtcNow
			Dim watch = Stopwatch.StartNew()
			Dim response As ReportBuilderAgentResponse
			Try
				response = Await client.InvokeAsync(New ReportBuilderAgentRequest With {
					.ChatId = chatId,
					.StageName = "Scheduler Job Tools",
					.StageConversationKey = "scheduler-jobs",
					.ModelName = model,
					.Payload = payload,
					.PreviousResponseId = "",
					.UploadedFileIds = Array.Empty(Of String)()}, token).ConfigureAwait(False)
				' The effort recorded in the trace is read back from the payload, and is Nothing
				' when no reasoning was added.
				ReportBuilderTraceCollector.RecordAgentInvocation(chatId, "Scheduler Job Tools", "scheduler-jobs", model, invokedAt, watch.ElapsedMilliseconds, False, False, True, "",
				  response?.Usage,
				  CStr(payload("reasoning")?("effort")))
			Catch ex As Exception
				ReportBuilderTraceCollector.RecordAgentInvocation(chatId, "Scheduler Job Tools", "scheduler-jobs", model, invokedAt, watch.ElapsedMilliseconds, False, False, False, ex.GetType().FullName,
				  Nothing,
				  CStr(payload("reasoning")?("effort")))
				' A failed call is traced first and then rethrown unchanged.
				Throw
			End Try

			Dim output = TryCast(response?.RawJson?("output"), JsonArray)
			' A missing status is accepted, but any status other than "completed" aborts the run.
			If response Is Nothing OrElse
			  (response.RawJson?("status") IsNot Nothing AndAlso Not CStr(response.RawJson("status")) = "completed") Then _
			  Throw New InvalidOperationException("Scheduler tool response did not complete.")

			Dim calls = If(output, New JsonArray()).OfType(Of JsonObject)().Where(Function(item) CStr(item("type")) = "function_call").ToList()
			' With no tool calls, the model's text is final. An empty text falls back to the last
			' change summary, then to a clarification request.
			If calls.Count = 0 Then
				Dim text = (If(response.OutputText, "")).Trim()
				Return If(String.IsNullOrEmpty(text),
				  If(session.LastMutationSummary, "No job changes were applied. Please clarify the requested job."), text)
			End If

			' All output items, including encrypted reasoning and the calls themselves, are
			' appended so that each function_call_output that follows matches an earlier call.
			For Each item In If(output, New JsonArray())
				input.Add(item.DeepClone())
			Next

			For Each [call] In calls
				token.ThrowIfCancellationRequested()
				Dim callId = CStr([call]("call_id"))
				If String.IsNullOrWhiteSpace(callId) Then
					Throw New InvalidOperationException("Scheduler tool call has no identity.")
				End If
				Dim result As JsonObject
				Try
					' Malformed JSON raises JsonException and valid non-object JSON such as an
					' array gives Nothing; both cases become an invalid_arguments result the model
					' can correct. Other exceptions from the tool propagate.
					Dim arguments = TryCast(JsonNode.Parse(CStr([call]("arguments"))), JsonObject)
					result = If(arguments Is Nothing,
					  BridgitSchedulerToolSession.Failure("invalid_arguments", "Supply a JSON object."),
					  Await session.ExecuteAsync(CStr([call]("name")), arguments, token).ConfigureAwait(False))
				Catch ex As JsonException
					result = BridgitSchedulerToolSession.Failure("invalid_arguments", "Supply valid JSON matching the tool schema.")
				End Try
				' Error results never overwrite a previous successful summary.
				If result("summary") IsNot Nothing AndAlso result("is_error") Is Nothing Then
					session.LastMutationSummary = CStr(result("summary"))
				End If
				BridgitChatLogger.LogEvent(chatId, "scheduler.tool_result", New With {
				  .tool = CStr([call]("name")),
				  .status = CStr(result("status")),
				  .errorCode = CStr(result("code")),
				  .queryUpdate = CStr(result("query_update"))}, "", "")
				' The result is sent back as a JSON string under the same call_id.
				input.Add(New JsonObject From {{"type", "function_call_output"}, {"call_id", callId}, {"output", result.ToJsonString()}})
			Next
		Next

		' Reached only after 32 rounds that all requested tools.
		Return If(session.LastMutationSummary, "Job setup needs another request to continue. No completion is confirmed.")
	End Function
End Class
