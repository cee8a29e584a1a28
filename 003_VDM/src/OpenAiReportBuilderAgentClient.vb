' Sends a ReportBuilder agent request as JSON to the Responses endpoint under a configured base
' URL, and turns the reply into a ReportBuilderAgentResponse. InvokeAsync first lets
' ApplyUploadedFileTools rewrite the payload in place when file ids are attached. SendJsonAsync
' then posts it with bearer authentication for up to three attempts, using ResolveRetryDelay for
' the waits and LogTransportAttempt for each outcome. The parsed reply object goes to usage
' logging and to ExtractOutputText, which joins the text parts of the output items. GetStringValue
' is the shared reader and returns an empty string for a missing or null property.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading

Friend NotInheritable Class OpenAiReportBuilderAgentClient
	Implements IReportBuilderAgentClient

	''' <summary>
	''' Read once for the class. The trailing slash after "v1" lets relative paths such as
	''' "responses" resolve beneath v1 rather than replacing it.
	''' </summary>
	Private Shared ReadOnly OpenAiApiBase As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/"
	''' <summary>
	''' This count includes the first attempt, so there are at most two retries.
	''' </summary>
	Private Const MaxTransportAttempts As Integer = 3
	''' <summary>
	''' Caps both a server-supplied Retry-After and the computed backoff.
	''' </summary>
	Private Const MaxRetryDelayMilliseconds As Integer = 15000
	Private ReadOnly _apiKey As String
	Private ReadOnly _httpClient As HttpClient

	Friend Sub New(apiKey As String)
		' A null key becomes empty here. It is not rejected until SendJsonAsync checks it on each
		' send.
		_apiKey = If(apiKey, "").Trim()
		' When this 5-minute timeout elapses, HttpClient throws an OperationCanceledException
		' while the caller's token is not cancelled; SendJsonAsync treats that case as a retryable
		' timeout.
		_httpClient = New HttpClient() With {
			.BaseAddress = New Uri(OpenAiApiBase),
			.Timeout = TimeSpan.FromMinutes(5)
		}
	End Sub

	Public Async Function InvokeAsync(request As ReportBuilderAgentRequest, cancellationToken As CancellationToken) As Task(Of ReportBuilderAgentResponse) Implements IReportBuilderAgentClient.InvokeAsync
		If request Is Nothing OrElse request.Payload Is Nothing Then Throw New ArgumentNullException(NameOf(request))
		' The payload object is changed in place, so sending the same payload again adds the tool
		' and the instructions a second time.
		ApplyUploadedFileTools(request.Payload, request.UploadedFileIds)
		Dim responseJson = Await SendJsonAsync("responses", request.Payload, request, cancellationToken).ConfigureAwait(False)
		BridgitChatLogger.RecordResponsesApiUsage(request.ChatId, responseJson, request.ModelName, request.StageName, "responses_api")
		Return New ReportBuilderAgentResponse With {
			.ResponseId = GetStringValue(responseJson, "id"),
			.OutputText = ExtractOutputText(responseJson),
			.Usage = BridgitTokenUsageExtractor.FromResponsesApiJson(responseJson),
			.RawJson = responseJson
		}
	End Function

	Private Shared Sub ApplyUploadedFileTools(payload As JsonObject, uploadedFileIds As IReadOnlyList(Of String))
		' Cleans the ids before use. For example, " f1 ", "f1", "" and "F1" become ["f1", "F1"],
		' because the comparison is ordinal and case-sensitive.
		If payload Is Nothing OrElse uploadedFileIds Is Nothing Then Return
		Dim fileIds = uploadedFileIds.
			Where(Function(fileId) Not String.IsNullOrWhiteSpace(fileId)).
			Select(Function(fileId) fileId.Trim()).
			Distinct(StringComparer.Ordinal).
			ToList()
		If fileIds.Count = 0 Then Return

		Dim fileIdArray As New JsonArray()
		For Each fileId In fileIds
			fileIdArray.Add(fileId)
		Next

		' Any existing "tools" value that is not an array is replaced by a new array holding only
		' this tool.
		Dim tools = TryCast(payload("tools"), JsonArray)
		If tools Is Nothing Then
			tools = New JsonArray()
			payload("tools") = tools
		End If

		tools.Add(New JsonObject() From {
			{"type", "code_interpreter"},
			{"container", New JsonObject() From {
				{"type", "auto"},
				{"memory_limit", "4g"},
				{"file_ids", fileIdArray}
			}}
		})

		' Forces the model to call a tool, and limits a single response to four tool calls.
		payload("tool_choice") = "required"
		payload("max_tool_calls") = 4

		Dim fileUsageInstructions = String.Join(System.Environment.NewLine, New String() {
			"Uploaded file rule: the latest user message includes uploaded files attached to this request.",
			"Use the code_interpreter tool to inspect those attached files before returning structured ReportBuilder output.",
			"Treat the uploaded files and the latest user message as one request; do not respond with a promise to inspect the files later."
		})

		Dim existingInstructions = GetStringValue(payload, "instructions")
		' Existing instructions are kept, and the file rule follows after a blank line.
		payload("instructions") = If(
			String.IsNullOrWhiteSpace(existingInstructions),
			fileUsageInstructions,
			existingInstructions.Trim() & System.Environment.NewLine & System.Environment.NewLine & fileUsageInstructions)

		Dim HasInputText = Not String.IsNullOrWhiteSpace(GetStringValue(payload, "input"))
		' The rule is also appended to plain-text input, so it reaches the model in the latest
		' user text as well as in the instructions.
		If HasInputText Then
			payload("input") = GetStringValue(payload, "input").Trim() & System.Environment.NewLine & System.Environment.NewLine & fileUsageInstructions
		End If
	End Sub

	Private Async Function SendJsonAsync(relativePath As String, payload As JsonObject, requestContext As ReportBuilderAgentRequest, cancellationToken As CancellationToken) As Task(Of JsonObject)
		If String.IsNullOrWhiteSpace(_apiKey) Then Throw New InvalidOperationException("OpenAI API key is not configured.")

		' Serialized once. Every attempt posts the same string.
		Dim payloadJson = payload.ToJsonString()
		Dim operationStopwatch = Stopwatch.StartNew()
		For attempt = 1 To MaxTransportAttempts
			Dim attemptStopwatch = Stopwatch.StartNew()
			Dim retryDelay As TimeSpan? = Nothing
			Try
				' A new request message is built on each attempt because an HttpRequestMessage
				' cannot be sent twice.
				Using request As New HttpRequestMessage(HttpMethod.Post, relativePath)
					request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _apiKey)
					' Sends the body right away instead of waiting for a 100-Continue reply.
					request.Headers.ExpectContinue = False
					request.Content = New StringContent(payloadJson, Encoding.UTF8, "application/json")
					Using response = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)
						' The body is read before the status is checked, so a failure message can
						' include the server's error text.
						Dim responseText = Await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)
						If response.IsSuccessStatusCode Then
							LogTransportAttempt(requestContext, "succeeded", attempt, CInt(response.StatusCode), "none", 0, attemptStopwatch.ElapsedMilliseconds, operationStopwatch.ElapsedMilliseconds)
							Dim responseNode = TryCast(JsonNode.Parse(responseText), JsonObject)
							If responseNode Is Nothing Then Throw New InvalidOperationException("OpenAI response was not a JSON object.")
							Return responseNode
						End If
						' Only 408, 429 and 5xx responses are retried. Any other failure, or a
						' retryable one on the last attempt, throws with the status and body.
						Dim retryableHttp = IsRetryableStatusCode(response.StatusCode)
						If Not retryableHttp OrElse attempt >= MaxTransportAttempts Then
							LogTransportAttempt(requestContext, "failed", attempt, CInt(response.StatusCode), If(retryableHttp, "retryable_http_exhausted", "non_retryable_http"), 0, attemptStopwatch.ElapsedMilliseconds, operationStopwatch.ElapsedMilliseconds)
							Throw New InvalidOperationException($"OpenAI request failed ({CInt(response.StatusCode)}): {responseText}")
						End If
						' The delay is computed here, while the response and its Retry-After
						' header are still available.
						Dim deterministicDelay = ResolveRetryDelay(response, attempt)
						LogTransportAttempt(requestContext, "retry_scheduled", attempt, CInt(response.StatusCode), "retryable_http", CInt(deterministicDelay.TotalMilliseconds), attemptStopwatch.ElapsedMilliseconds, operationStopwatch.ElapsedMilliseconds)
						Await Task.Delay(deterministicDelay, cancellationToken).ConfigureAwait(False)
					End Using
				End Using
			Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested
				' The filter on this Catch lets a caller's cancellation propagate at once. Only an
				' HttpClient timeout reaches this branch.
				If attempt >= MaxTransportAttempts Then
					LogTransportAttempt(requestContext, "failed", attempt, 0, "timeout_exhausted", 0, attemptStopwatch.ElapsedMilliseconds, operationStopwatch.ElapsedMilliseconds)
					Throw
				End If
				' With no response there is no Retry-After header, so plain exponential backoff is
				' used.
				retryDelay = ResolveRetryDelay(Nothing, attempt)
				LogTransportAttempt(requestContext, "retry_scheduled", attempt, 0, "timeout", CInt(retryDelay.Value.TotalMilliseconds), attemptStopwatch.ElapsedMilliseconds, operationStopwatch.ElapsedMilliseconds)
			Catch ex As HttpRequestException
				' Connection-level failures are retried on the same schedule as timeouts; a status
				' code is logged only if the exception carries one.
				If attempt >= MaxTransportAttempts Then
					LogTransportAttempt(requestContext, "failed", attempt, If(ex.StatusCode.HasValue, CInt(ex.StatusCode.Value), 0), "network_exhausted", 0, attemptStopwatch.ElapsedMilliseconds, operationStopwatch.ElapsedMilliseconds)
					Throw
				End If
				retryDelay = ResolveRetryDelay(Nothing, attempt)
				LogTransportAttempt(requestContext, "retry_scheduled", attempt, If(ex.StatusCode.HasValue, CInt(ex.StatusCode.Value), 0), "network", CInt(retryDelay.Value.TotalMilliseconds), attemptStopwatch.ElapsedMilliseconds, operationStopwatch.ElapsedMilliseconds)
			End Try
			' Visual Basic does not allow Await inside a Catch block, so the delay for an
			' exception is stored and awaited here.
			If retryDelay.HasValue Then Await Task.Delay(retryDelay.Value, cancellationToken).ConfigureAwait(False)
		Next
		' Reached only if the loop ends without returning or throwing, which the branches of the
		' last attempt prevent.
		Throw New InvalidOperationException("OpenAI request failed after retry exhaustion.")
	End Function

	Private Shared Function IsRetryableStatusCode(statusCode As HttpStatusCode) As Boolean
		Dim statusValue = CInt(statusCode)
		' Retryable means 408, 429 or any status of 500 or above.
		Return statusCode = HttpStatusCode.RequestTimeout OrElse statusValue = 429 OrElse statusValue >= 500
	End Function

	Private Shared Function ResolveRetryDelay(response As HttpResponseMessage, attempt As Integer) As TimeSpan
		' A Retry-After date is turned into a delay from now. A date in the past gives a
		' non-positive span, which falls through to backoff.
		Dim retryAfter As TimeSpan?
		If response?.Headers?.RetryAfter IsNot Nothing Then
			If response.Headers.RetryAfter.Delta.HasValue Then
				retryAfter = response.Headers.RetryAfter.Delta.Value
			ElseIf response.Headers.RetryAfter.Date.HasValue Then
				retryAfter = response.Headers.RetryAfter.Date.Value - DateTimeOffset.UtcNow
			End If
		End If
		Dim delayMs As Integer
		If retryAfter.HasValue AndAlso retryAfter.Value > TimeSpan.Zero Then
			' For example, a Retry-After of 30 seconds is capped to 15000 ms.
			delayMs = CInt(Math.Min(MaxRetryDelayMilliseconds, retryAfter.Value.TotalMilliseconds))
		Else
			' Attempt 1 gives 500 ms plus 100–400 ms of jitter, so 600–900 ms. Attempt 2 gives
			' 1000 ms plus jitter, so 1100–1400 ms.
			Dim exponentialDelay = 500 * CInt(Math.Pow(2, Math.Max(0, attempt - 1)))
			Dim jitter = New Random().Next(100, 401)
			delayMs = Math.Min(MaxRetryDelayMilliseconds, exponentialDelay + jitter)
		End If
		' Never returns less than 100 ms.
		Return TimeSpan.FromMilliseconds(Math.Max(100, delayMs))
	End Function

	Private Shared Sub LogTransportAttempt(requestContext As ReportBuilderAgentRequest, outcome As String, attempt As Integer, statusCode As Integer, failureCategory As String, retryDelayMilliseconds As Integer, attemptElapsedMilliseconds As Long, operationElapsedMilliseconds As Long)
		' Logging errors are swallowed, so a logging failure cannot fail or stop a retry of the
		' request.
		Try
			BridgitChatLogger.LogEvent(If(requestContext?.ChatId, ""), "reportbuilder.openai_transport_attempt", New With {
				.StageName = If(requestContext?.StageName, ""),
				.StageConversationKey = If(requestContext?.StageConversationKey, ""),
				.ModelName = If(requestContext?.ModelName, ""),
				.Outcome = If(outcome, ""),
				.Attempt = attempt,
				.MaxAttempts = MaxTransportAttempts,
				.StatusCode = statusCode,
				.FailureCategory = If(failureCategory, ""),
				.RetryDelayMilliseconds = retryDelayMilliseconds,
				.AttemptElapsedMilliseconds = attemptElapsedMilliseconds,
				.OperationElapsedMilliseconds = operationElapsedMilliseconds,
				.IsRetry = attempt > 1
			}, "Building report.", BridgitChatType.ReportBuilder.ToString())
		Catch
		End Try
	End Sub

	''' <summary>
	''' Output items with no "content" are skipped. Text parts from the remaining items are joined
	''' with newlines in reply order, and blank parts are left out.
	''' </summary>
	Private Shared Function ExtractOutputText(json As JsonObject) As String
		If json Is Nothing Then Return ""
		Dim outputItems = json("output")?.AsArray()
		If outputItems Is Nothing Then Return ""

		Dim textParts As New List(Of String)
		For Each outputItem In outputItems
			Dim contentItems = outputItem?("content")?.AsArray()
			If contentItems Is Nothing Then Continue For
			For Each contentItem In contentItems
				Dim contentText = GetStringValue(contentItem, "text")
				If Not String.IsNullOrWhiteSpace(contentText) Then textParts.Add(contentText)
			Next
		Next
		Return String.Join(System.Environment.NewLine, textParts).Trim()
	End Function

	''' <summary>
	''' Returns an empty string when the node is not an object, or when the property is absent or
	''' JSON null, so callers never have to check for Nothing.
	''' </summary>
	Private Shared Function GetStringValue(node As JsonNode, propertyName As String) As String
		If node Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return ""
		Dim objectNode = TryCast(node, JsonObject)
		If objectNode Is Nothing Then Return ""
		Dim value As JsonNode = Nothing
		If Not objectNode.TryGetPropertyValue(propertyName, value) OrElse value Is Nothing Then Return ""
		Return If(value.GetValue(Of String)(), "")
	End Function
End Class
