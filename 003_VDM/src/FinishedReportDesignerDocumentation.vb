' Answers documentation questions for the report designer chat in two ways. SearchAsync hands the
' question to a shared web search helper and caches each result for 15 minutes. LookupAsync posts
' a Responses payload to "v1/responses", then polls that response by id until it reaches a
' terminal status, and returns the answer text with its web sources. The shared Pending map ties
' each chat and payload pair to one LookupState, so a repeated call resumes the existing response
' rather than posting again. CancelAsync asks the provider to stop a response, and Describe and
' FailureMessage turn a result or a failure into chat text. Option Compare Text makes every = and
' <> on strings, and Select Case, ignore case.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading

Friend NotInheritable Class FinishedReportDesignerDocumentation
    ''' <summary>
    ''' Process-wide cache keyed ordinally by model, effort and trimmed prompt; each value pairs a
    ''' UTC expiry time with the result it guards.
    ''' </summary>
    Private Shared ReadOnly Cache As New ConcurrentDictionary(Of String, Tuple(Of DateTime, BridgitWebSearchResult))(StringComparer.Ordinal)

    ''' <summary>
    ''' Per-key lookup bookkeeping that outlives one call: Gate lets one caller at a time work on a
    ''' key, OperationId ties all log events of a lookup together, Attempted records that a POST was
    ''' begun, and ResponseId holds the provider id once known.
    ''' </summary>
    Private NotInheritable Class LookupState
        Friend ReadOnly Gate As New SemaphoreSlim(1, 1)
        Friend ReadOnly OperationId As String = Guid.NewGuid().ToString("N")
        Friend Attempted As Boolean
        Friend ResponseId As String = ""
    End Class
    ''' <summary>
    ''' A plain Dictionary, so every read and write is wrapped in SyncLock Pending; an entry stays
    ''' until Forget removes it after a terminal status, so a later call with the same key resumes
    ''' that lookup.
    ''' </summary>
    Private Shared ReadOnly Pending As New Dictionary(Of String, LookupState)(StringComparer.Ordinal)

    Friend Shared Async Function SearchAsync(query As String, chatId As String,
                                             token As Threading.CancellationToken,
                                             Optional progress As Func(Of String, Task) = Nothing) _
        As Task(Of BridgitWebSearchResult)
        ' A Nothing query becomes empty, so null, empty and whitespace-only questions all get the
        ' same ArgumentException.
        Dim prompt = If(query, "").Trim()
        If prompt.Length = 0 Then Throw New ArgumentException("Provide a documentation question without report records.")
        token.ThrowIfCancellationRequested()
        Dim chatSettings As BridgeitSettings = Nothing
        ' Only settings that exist and have WebTools off block the lookup; a chat with no
        ' registered settings may search.
        If ChatSettingsRegistry.TryGet(chatId, chatSettings) AndAlso chatSettings IsNot Nothing AndAlso Not chatSettings.WebTools Then
            Throw New FinishedReportDocumentationException("disabled", "Documentation lookup is disabled in this chat's Web Tools settings.", "", Nothing)
        End If
        Dim model = BridgitModelResolver.ResolveModel(BridgitChatType.FRDesigner)
        ' Model and requested effort are part of the key, so changing either gives a cache miss
        ' even for the same question.
        Dim key = $"{model}|{BridgitReasoningSettings.GetRequestedEffort(BridgitChatType.FRDesigner)}|{prompt}"
        Dim cached As Tuple(Of DateTime, BridgitWebSearchResult) = Nothing
        ' Expired entries are not removed here; a miss simply overwrites them below.
        If Cache.TryGetValue(key, cached) AndAlso cached.Item1 > DateTime.UtcNow Then
            BridgitChatLogger.LogEvent(chatId, "designer.documentation_cache_hit", New With {.sources = cached.Item2.Sources.Count}, "", "")
            Return cached.Item2
        End If
        Dim result = Await BridgitRealtimeVoiceSessionService.SearchWebWithSourcesAsync(prompt, token, True, chatId, progress).ConfigureAwait(False)
        ' A cancellation that arrives after the search has finished discards the result without
        ' caching or logging it.
        token.ThrowIfCancellationRequested()
        ' A crude size cap: once 32 keys exist, the whole cache is emptied rather than evicting
        ' single entries.
        If Cache.Count >= 32 Then Cache.Clear()
        ' Example: a result stored at 10:00 UTC is served from cache until 10:15 UTC, then fetched
        ' again.
        Cache(key) = Tuple.Create(Of DateTime, BridgitWebSearchResult)(DateTime.UtcNow.AddMinutes(15), result)
        BridgitChatLogger.LogEvent(chatId, "designer.documentation_lookup", New With {.sources = result.Sources.Count, .sourceUrls = result.Sources.Select(Function(source) source.Url).ToArray()}, "", "")
        Return result
    End Function

    Friend Shared Async Function LookupAsync(payload As JsonObject, token As Threading.CancellationToken,
                                             http As HttpClient, chatId As String,
                                             progress As Func(Of String, Task),
                                             Optional budget As TimeSpan? = Nothing,
                                             Optional pollInterval As TimeSpan? = Nothing) As Task(Of BridgitWebSearchResult)
        token.ThrowIfCancellationRequested()
        Dim chatSettings As BridgeitSettings = Nothing
        ChatSettingsRegistry.TryGet(chatId, chatSettings)
        ' No registered settings means storage is on; with settings present, APILogging decides
        ' both flags.
        Dim storeEnabled As Boolean = (chatSettings Is Nothing) OrElse chatSettings.APILogging
        ' The caller's payload is changed in place, and because the hash is taken after this, the
        ' two flags are part of the lookup key.
        payload("background") = JsonValue.Create(storeEnabled)
        payload("store") = JsonValue.Create(storeEnabled)
        ' The payload must carry a "model" property; a missing one makes ToString fail on Nothing.
        Dim model = payload("model").ToString()
        ' The same serialized payload in the same chat always maps to the same key, so a retry
        ' finds the earlier state.
        Dim key = $"{chatId}|{DesignerResponseChain.Hash(payload.ToJsonString())}"
        Dim state As LookupState = Nothing
        SyncLock Pending
            ' Reusing an existing state keeps its Attempted flag and ResponseId, which decides
            ' below between posting and resuming.
            If Not Pending.TryGetValue(key, state) Then
                state = New LookupState()
                Pending.Add(key, state)
            End If
        End SyncLock
        ' Callers for the same key wait in turn; different keys run in parallel. A cancel during
        ' this wait throws before the Try, so the gate is only released after it was acquired.
        Await state.Gate.WaitAsync(token).ConfigureAwait(False)
        Try
            ' Per-request cap in minutes, at least 1: a Timeout of 0 gives 1 minute, and no
            ' settings gives 3 minutes.
            Dim requestBudget = TimeSpan.FromMinutes(Math.Max(1, If(chatSettings IsNot Nothing, chatSettings.Timeout, 3)))
            ' An explicit budget wins; otherwise a stored background lookup has no overall
            ' deadline, since it can be resumed later, and a non-stored one is capped at the
            ' per-request budget.
            Dim lookupTimeout = If(budget, If(storeEnabled, Timeout.InfiniteTimeSpan, requestBudget))
            Dim lookupPollInterval = If(pollInterval, TimeSpan.FromSeconds(2))
            Dim clock = Stopwatch.StartNew()
            Dim lookupRequestId = ""
            Dim hasUsage = False
            Using lookupBudget As New CancellationTokenSource(lookupTimeout)
                Using linked = CancellationTokenSource.CreateLinkedTokenSource(token, lookupBudget.Token)
                    ' Performs one HTTP call against a relative path, capped by requestBudget and
                    ' by the linked caller and lookup tokens, and returns the parsed JSON object
                    ' body.
                    Dim send As Func(Of HttpMethod, String, JsonObject, Task(Of JsonObject)) =
                        Async Function(method As HttpMethod, path As String, body As JsonObject) As Task(Of JsonObject)
                            Dim requestId = Guid.NewGuid().ToString("N")
                            Using request As New HttpRequestMessage(method, path)
                                Using requestCancellation = CancellationTokenSource.CreateLinkedTokenSource(linked.Token)
                                    requestCancellation.CancelAfter(requestBudget)
                                    request.Headers.Add("X-Client-Request-Id", requestId)
                                    If body IsNot Nothing Then request.Content = New StringContent(body.ToJsonString(), Encoding.UTF8, "application/json")
                                    BridgitChatLogger.LogEvent(chatId, "designer.documentation_transport_started",
                                                               New With {.operationId = state.OperationId,
                                                                         .clientRequestId = requestId,
                                                                         .responseId = state.ResponseId,
                                                                         .method = method.Method,
                                                                         .path = path,
                                                                         .requestBudgetMinutes = requestBudget.TotalMinutes}, "", "")
                                    Dim operation = http.SendAsync(request, requestCancellation.Token)
                                    ' Reading Exception on a faulted send marks the fault as
                                    ' observed, so an abandoned send, left behind when the wait
                                    ' loop below throws on cancellation, does not surface later as
                                    ' an unobserved task exception.
                                    operation.ContinueWith(Sub(observedTask As Task)
                                                               Dim ignoredException = observedTask.Exception
                                                           End Sub, Threading.CancellationToken.None,
                                                           TaskContinuationOptions.NotOnRanToCompletion Or TaskContinuationOptions.NotOnCanceled Or TaskContinuationOptions.ExecuteSynchronously,
                                                           TaskScheduler.Default)
                                    ' Wakes at least every 15 seconds to report progress; the
                                    ' delay uses the linked token, so a cancellation ends the wait
                                    ' and the next line throws.
                                    Do Until operation.IsCompleted
                                        Await Task.WhenAny(operation, Task.Delay(TimeSpan.FromSeconds(15), linked.Token)).ConfigureAwait(False)
                                        linked.Token.ThrowIfCancellationRequested()
                                        If operation.IsCompleted OrElse progress Is Nothing Then Continue Do
                                        ' Example: after 75 seconds the text reads "(1:15
                                        ' elapsed)".
                                        Await progress("Bridgit is checking the software documentation (" &
                                                       CInt(Math.Floor(clock.Elapsed.TotalMinutes)) &
                                                       ":" & clock.Elapsed.Seconds.ToString("00") & " elapsed)...").ConfigureAwait(False)
                                    Loop
                                    Using httpResponse = Await operation.ConfigureAwait(False)
                                        Dim values As IEnumerable(Of String) = Nothing
                                        ' Overwritten on each call, so the failure log carries the
                                        ' provider id of the most recent response.
                                        If httpResponse.Headers.TryGetValues("x-request-id", values) Then lookupRequestId = values.FirstOrDefault()
                                        BridgitChatLogger.LogEvent(chatId, "designer.documentation_transport_completed",
                                                                   New With {.operationId = state.OperationId,
                                                                             .clientRequestId = requestId,
                                                                             .providerRequestId = lookupRequestId,
                                                                             .responseId = state.ResponseId,
                                                                             .statusCode = CInt(httpResponse.StatusCode),
                                                                             .elapsedMs = clock.ElapsedMilliseconds}, "", "")
                                        ' Runs after the completion log, so failing status codes
                                        ' are still recorded; the resulting HttpRequestException
                                        ' is later reported as transport_error.
                                        httpResponse.EnsureSuccessStatusCode()
                                        Dim responseBody = Await httpResponse.Content.ReadAsStringAsync(requestCancellation.Token).ConfigureAwait(False)
                                        Return DirectCast(JsonNode.Parse(responseBody), JsonObject)
                                    End Using
                                End Using
                            End Using
                        End Function
                    Dim lastStatus As String = ""
                    ' Starting 15 seconds in the past makes the time test true on the first pass,
                    ' so the first status is always logged and reported.
                    Dim lastProgressElapsed As TimeSpan = TimeSpan.FromSeconds(-15)
                    Dim response As JsonObject
                    Dim lookupFailure As Exception = Nothing
                    Try
                        ' A second call for the same key never posts again: it resumes with a GET
                        ' when the id is known, and refuses when a POST was begun but its id never
                        ' came back.
                        If state.Attempted Then
                            If String.IsNullOrEmpty(state.ResponseId) Then _
                                Throw New FinishedReportDocumentationException("acceptance_unknown",
                                                                               "The documentation request's acceptance is unknown. " &
                                                                               "Bridgit has not resent it, to avoid duplicate work. " &
                                                                               "Start a new chat to explicitly retry.", "", Nothing)
                            response = Await send.Invoke(HttpMethod.Get, ResponsePath(state.ResponseId), Nothing).ConfigureAwait(False)
                        Else
                            ' Set before sending, so a POST that times out or fails in transit is
                            ' treated as possibly accepted and is never resent under this key.
                            state.Attempted = True
                            response = Await send.Invoke(HttpMethod.Post, "v1/responses", payload).ConfigureAwait(False)
                            state.ResponseId = If(response("id")?.ToString(), "")
                            If String.IsNullOrWhiteSpace(state.ResponseId) Then _
                                Throw New FinishedReportDocumentationException("acceptance_unknown",
                                                                               "Documentation lookup returned no response identifier; Bridgit has not resubmitted it.", "", Nothing)
                        End If
                        Do
                            linked.Token.ThrowIfCancellationRequested()
                            ' Every polled response must echo the stored id; the POST reply
                            ' matches trivially because the id was just taken from it.
                            If response("id")?.ToString() <> state.ResponseId Then _
                                Throw New FinishedReportDocumentationException("response_mismatch", "Documentation lookup returned a different response identifier.", state.ResponseId, Nothing)
                            Dim status = If(response("status")?.ToString(), "")
                            ' Logs and reports on each status change, and otherwise at most once
                            ' per 15 seconds of polling.
                            If status <> lastStatus OrElse clock.Elapsed - lastProgressElapsed >= TimeSpan.FromSeconds(15) Then
                                BridgitChatLogger.LogEvent(chatId, "designer.documentation_status",
                                                           New With {.operationId = state.OperationId,
                                                                     .responseId = state.ResponseId,
                                                                     .status = status,
                                                                     .elapsedMs = clock.ElapsedMilliseconds}, "", "")
                                If progress IsNot Nothing Then _
                                    Await progress("Bridgit is checking the software documentation (" &
                                                   CInt(Math.Floor(clock.Elapsed.TotalMinutes)) &
                                                   ":" & clock.Elapsed.Seconds.ToString("00") & " elapsed)...").ConfigureAwait(False)
                                lastStatus = status
                                lastProgressElapsed = clock.Elapsed
                            End If
                            Select Case status
                                ' On any terminal status, usage is recorded and the key is
                                ' forgotten before the status is checked, so a failed lookup also
                                ' frees the key and the same payload will be posted afresh next
                                ' time.
                                Case "completed", "failed", "incomplete", "cancelled"
                                    BridgitChatLogger.RecordResponsesApiUsage(chatId, response, model, "documentation_search", "responses_api")
                                    hasUsage = response("usage") IsNot Nothing
                                    Forget(key, state)
                                    If status <> "completed" Then _
                                        Throw New FinishedReportDocumentationException("provider_" & status, $"Documentation lookup ended with status '{status}'.", state.ResponseId, Nothing)
                                    Dim payloadText = response.ToJsonString()
                                    ' Even a completed response fails unless it holds finished
                                    ' search evidence.
                                    If Not BridgitRealtimeVoiceSessionService.HasCompletedSearchEvidence(payloadText) Then _
                                        Throw New FinishedReportDocumentationException("missing_sources", "Documentation lookup returned no completed supporting sources.", state.ResponseId, Nothing)
                                    Dim answer = BridgitRealtimeVoiceSessionService.ExtractResponsesOutputText(payloadText)
                                    If String.IsNullOrWhiteSpace(answer) Then _
                                        Throw New FinishedReportDocumentationException("missing_answer", "Documentation lookup returned no answer.", state.ResponseId, Nothing)
                                    Return New BridgitWebSearchResult(answer.Trim(), BridgitRealtimeVoiceSessionService.ReadWebSearchSources(payloadText))
                                Case "queued", "in_progress"
                                    ' Poll delay, 2 seconds by default; the linked token ends it
                                    ' on cancellation or an expired lookup budget.
                                    Await Task.Delay(lookupPollInterval, linked.Token).ConfigureAwait(False)
                                    response = Await send.Invoke(HttpMethod.Get, ResponsePath(state.ResponseId), Nothing).ConfigureAwait(False)
                                Case Else
                                    ' Also reached for an empty or missing status.
                                    Throw New FinishedReportDocumentationException("unknown_status", "Documentation lookup returned an unrecognized status.", state.ResponseId, Nothing)
                            End Select
                        Loop
                    Catch ex As Exception
                        ' Success returns from inside the loop, so everything after this Try runs
                        ' only on failure and lookupFailure is never Nothing there.
                        lookupFailure = ex
                    End Try
                    Dim callerCancelled = token.IsCancellationRequested
                    Dim acceptanceOwned As Boolean
                    SyncLock Pending
                        ' True while the key still maps to this state, meaning no terminal status
                        ' was seen and a later call can resume it.
                        acceptanceOwned = Pending.ContainsKey(key) AndAlso Pending(key) Is state
                    End SyncLock
                    ' Priority order: caller cancel, then expired lookup budget, then any other
                    ' cancellation, then the domain exception's ReasonCode, else transport_error.
                    ' Example: a per-request CancelAfter firing, with neither token cancelled,
                    ' gives "transport_timeout".
                    Dim failureReason = If(callerCancelled, "user_cancelled",
                                           If(lookupBudget.IsCancellationRequested, "lookup_deadline",
                                              If(TypeOf lookupFailure Is OperationCanceledException, "transport_timeout",
                                                 If(TryCast(lookupFailure, FinishedReportDocumentationException)?.ReasonCode, "transport_error"))))
                    BridgitChatLogger.LogEvent(chatId, "designer.documentation_failed",
                                               New With {.operationId = state.OperationId,
                                                         .responseId = state.ResponseId,
                                                         .providerRequestId = lookupRequestId,
                                                         .requestModel = model,
                                                         .reason = failureReason,
                                                         .exceptionType = lookupFailure.GetType().Name,
                                                         .elapsedMs = clock.ElapsedMilliseconds,
                                                         .providerUsageReported = hasUsage,
                                                         .tokenAttribution = If(hasUsage, "provider_reported",
                                                                                If(acceptanceOwned, "unavailable_until_response_retrieved", "not_reported")),
                                                         .acceptanceUnknown = state.Attempted AndAlso String.IsNullOrEmpty(state.ResponseId),
                                                         .acceptanceOwned = acceptanceOwned AndAlso Not String.IsNullOrEmpty(state.ResponseId),
                                                         .cancellationSource = If(callerCancelled, "caller", If(lookupBudget.IsCancellationRequested, "lookup_budget", "none"))}, "", "")
                    ' On caller cancel, the provider is asked to stop a response whose id is
                    ' known; CancelAsync logs its own failures, so the OperationCanceledException
                    ' is always thrown after it.
                    If callerCancelled Then
                        If Not String.IsNullOrEmpty(state.ResponseId) Then _
                            Await CancelAsync(http, chatId, key, state, model).ConfigureAwait(False)
                        Throw New OperationCanceledException("Documentation lookup stopped by the caller.", lookupFailure, token)
                    End If
                    Dim message = If(failureReason = "lookup_deadline" OrElse failureReason = "transport_timeout",
                                     "Documentation lookup timed out.",
                                     If(TypeOf lookupFailure Is FinishedReportDocumentationException,
                                        lookupFailure.Message, "Documentation lookup could not be completed."))
                    ' Tells the user whether the still-pending lookup will be resumed or was never
                    ' confirmed as accepted.
                    If acceptanceOwned Then
                        message &= If(String.IsNullOrEmpty(state.ResponseId),
                                      " The request's acceptance couldn't be confirmed; Bridgit has not resent it.",
                                      " The existing lookup can be retrieved when you continue; it has not been resubmitted.")
                    End If
                    Throw New FinishedReportDocumentationException(failureReason, message, state.ResponseId, lookupFailure)
                End Using
            End Using
        Finally
            ' Released on every path, including success and both throws above; the state itself
            ' stays in Pending unless Forget removed it.
            state.Gate.Release()
        End Try
    End Function

    Private Shared Sub Forget(key As String, state As LookupState)
        SyncLock Pending
            ' Removes the entry only when it is still this exact state object, so a newer state
            ' created later under the same key is left alone.
            If Pending.ContainsKey(key) AndAlso Pending(key) Is state Then _
                Pending.Remove(key)
        End SyncLock
    End Sub

    Private Shared Function ResponsePath(responseId As String) As String
        ' Escapes the id for the path and asks, through the include[] query parameter, for web
        ' search sources to be returned with the response.
        Return "v1/responses/" & Uri.EscapeDataString(responseId) &
               "?include%5B%5D=web_search_call.action.sources"
    End Function

    ''' <summary>
    ''' Best-effort provider cancel with its own 10-second limit, because the caller's token is
    ''' already cancelled. Any failure is only logged. The key is forgotten only when the reply
    ''' shows a terminal status, so an unconfirmed cancel leaves the lookup resumable.
    ''' </summary>
    Private Shared Async Function CancelAsync(http As HttpClient, chatId As String, key As String, state As LookupState, model As String) As Task
        Try
            Using cancellationBudget As New CancellationTokenSource(TimeSpan.FromSeconds(10))
                Using body As New StringContent("{}", Encoding.UTF8, "application/json")
                    Using response = Await http.PostAsync(
                        "v1/responses/" & Uri.EscapeDataString(state.ResponseId) & "/cancel",
                        body, cancellationBudget.Token).ConfigureAwait(False)
                        response.EnsureSuccessStatusCode()
                        Dim result = DirectCast(JsonNode.Parse(Await response.Content.ReadAsStringAsync(
                            cancellationBudget.Token).ConfigureAwait(False)), JsonObject)
                        BridgitChatLogger.RecordResponsesApiUsage(chatId, result, model, "documentation_search", "documentation_lookup_cancel")
                        If {"cancelled", "completed", "failed", "incomplete"}.Contains(result("status")?.ToString()) Then _
                            Forget(key, state)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "designer.documentation_cancel_unconfirmed",
                                       New With {.responseId = state.ResponseId, .exceptionType = ex.GetType().Name}, "", "")
        End Try
    End Function

    Friend Shared Function Describe(result As BridgitWebSearchResult) As String
        ' Builds a Markdown heading, a guidance line and a JSON object of the answer plus title
        ' and url pairs for each source.
        Return "# Retrieved software documentation" &
               vbCrLf & "Reference material only; preserve the user request and actual installed capabilities. " &
               "Cite relevant source links in the answer." & vbCrLf &
               JsonSerializer.Serialize(New With {
                   .answer = result.Answer,
                   .sources = result.Sources.Select(Function(source) New With {.title = source.Title, .url = source.Url}).ToArray()
               })
    End Function

    Friend Shared Function FailureMessage(failure As FinishedReportDocumentationException,
                                          stage As String, checkpointRetained As Boolean) As String
        Return failure.Message & " I couldn't finish " &
               If(String.IsNullOrWhiteSpace(stage), "the step that needs this documentation", stage.Trim()) &
               ". The active report is unchanged." &
               If(checkpointRetained, " The validated draft stages are retained; ask me to continue the unfinished step.", "")
    End Function
End Class
