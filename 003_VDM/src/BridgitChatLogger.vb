' Writes chat activity for the chat features as JSON Lines files, one JSON object per line, and
' only while chat logging is switched on in the settings. LogEvent and the Record*Usage methods
' first resolve a connection name and a chat type: an explicit argument wins, then the context
' registries, then a default. They then map the chat id to a cached file path and append through a
' per-path lock. Token-usage records are deduplicated by scope and response id in a bounded
' dictionary, and a FIFO queue decides which keys are evicted first. The Describe* helpers build
' anonymous snapshots that callers pass in as payloads. Option Compare Text makes every `=` and
' Select Case string test below case-insensitive.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports Microsoft.Extensions.AI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OpenAI.Responses

Friend Module BridgitChatLogger
    ''' <summary>
    ''' Maps chat id to its log file path, ignoring case, so "ABC" and "abc" write to the same file.
    ''' An entry stays until ResetSession removes it.
    ''' </summary>
    Private ReadOnly SessionFiles As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds one lock object per file path, and entries are never removed. Paths that differ only
    ''' in case share a lock.
    ''' </summary>
    Private ReadOnly FileLocks As New ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Maps the key "scope:responseId" to the id of the usage record already written, so a
    ''' response's usage is logged once. Keys are compared by ordinal, so case matters here.
    ''' </summary>
    Private ReadOnly UsageLogIds As New ConcurrentDictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Records the order in which keys were added to UsageLogIds, so the oldest keys are evicted
    ''' first once the cap is passed.
    ''' </summary>
    Private ReadOnly UsageLogOrder As New ConcurrentQueue(Of String)()
    Private Const MaxUsageLogEntries As Integer = 16384

    ''' <summary>
    ''' Any exception while reading the settings counts as disabled, so a broken settings object
    ''' never lets logging escape into the caller.
    ''' </summary>
    Friend Function IsEnabled() As Boolean
        Try
            Return GlobalVars.VDMSettings IsNot Nothing AndAlso GlobalVars.VDMSettings.Bridgit_EnableChatLogging
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drops only the cached path and leaves the existing file on disk. The next entry for this
    ''' chat resolves a new timestamped file name. A blank id is ignored.
    ''' </summary>
    Friend Sub ResetSession(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        Dim currentPath As String = Nothing
        SessionFiles.TryRemove(chatId, currentPath)
    End Sub

    ''' <summary>
    ''' Writes one event line, then lets RecordEventResponseUsage add ai.message_usage lines for
    ''' known response-bearing events. All failures are swallowed, so logging never throws into the
    ''' chat flow.
    ''' </summary>
    Friend Sub LogEvent(chatId As String, eventType As String, payload As Object, Optional connectionName As String = "", Optional chatType As String = "")
        If Not IsEnabled() Then
            Return
        End If

        ' A blank event type is dropped before any registry lookup or file work happens.
        If String.IsNullOrWhiteSpace(eventType) Then
            Return
        End If

        Try
            Dim resolvedConnectionName = ResolveConnectionName(chatId, connectionName)
            Dim resolvedChatType = ResolveChatType(chatId, chatType)
            Dim filePath = ResolveSessionFilePath(chatId, resolvedConnectionName, resolvedChatType)
            ' The "N" format gives 32 hex digits without dashes. This id also becomes the
            ' sourceLogId of any usage lines derived from the event.
            Dim eventId = Guid.NewGuid().ToString("N")
            ' Converts System.Text.Json nodes into Newtonsoft tokens, so they serialize as JSON
            ' rather than as object graphs, and so RecordEventResponseUsage can inspect them as
            ' JObject.
            Dim normalizedPayload = NormalizeLogPayload(payload)
            ' The timestamp uses the round-trip "O" format, an ISO 8601 UTC string. A null chat id
            ' is written as an empty string.
            Dim entry = New With {
                .id = eventId,
                .timestampUtc = DateTime.UtcNow.ToString("O"),
                .eventType = eventType,
                .chatId = If(chatId, ""),
                .connectionName = resolvedConnectionName,
                .chatType = resolvedChatType,
                .payload = normalizedPayload
            }
            AppendJsonLine(filePath, entry)
            ' Runs after the append, so derived usage lines always follow their event line in the
            ' same file. Their sourceLogId is the event's id.
            RecordEventResponseUsage(chatId, eventType, normalizedPayload, eventId, resolvedConnectionName, resolvedChatType)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes one ai.message_usage line per distinct usageScope and responseId, reading token
    ''' counts under camelCase, snake_case and legacy prompt/completion names. A blank response id
    ''' writes nothing.
    ''' </summary>
    Friend Sub RecordMessageUsage(chatId As String, responseId As String, messageIds As IEnumerable(Of String), model As String, usage As Object, source As String, Optional stage As String = "", Optional status As String = "", Optional sourceLogId As String = "", Optional voiceSessionId As String = "", Optional connectionName As String = "", Optional chatType As String = "", Optional providerSessionId As String = "", Optional usageScope As String = "response")
        If Not IsEnabled() OrElse String.IsNullOrWhiteSpace(responseId) Then
            Return
        End If

        Try
            Dim usageId = Guid.NewGuid().ToString("N")
            ' With usageScope "response" and responseId "resp_1", the key is "response:resp_1".
            ' The same response under another scope is counted as a separate record.
            Dim usageKey = String.Concat(usageScope, ":", responseId)
            ' TryAdd is atomic, so when two threads log the same response, only the one that
            ' inserts the key writes a line. The other returns silently.
            If Not UsageLogIds.TryAdd(usageKey, usageId) Then
                Return
            End If

            UsageLogOrder.Enqueue(usageKey)
            ' Once the count passes 16384, the oldest keys are dequeued and removed, and an
            ' evicted response could then be logged again. Exit While stops the loop if the queue
            ' runs dry.
            While UsageLogIds.Count > MaxUsageLogEntries
                Dim expiredKey As String = Nothing
                If Not UsageLogOrder.TryDequeue(expiredKey) Then
                    Exit While
                End If
                Dim expiredValue As String = Nothing
                UsageLogIds.TryRemove(expiredKey, expiredValue)
            End While

            ' Blank ids are dropped and duplicates removed, keeping the first occurrence. A null
            ' sequence becomes empty.
            Dim uniqueMessageIds = If(messageIds, Enumerable.Empty(Of String)()) _
                .Where(Function(id) Not String.IsNullOrWhiteSpace(id)) _
                .Distinct(StringComparer.Ordinal) _
                .ToArray()
            ' A JToken that is not a JObject (a JArray or JValue) yields Nothing, so no counts are
            ' read. Any other object is converted through JObject.FromObject. A value that does
            ' not serialize to a JSON object makes FromObject throw, and the Catch below handles
            ' it.
            Dim usageObject = If(TypeOf usage Is JToken,
                TryCast(usage, JObject),
                If(usage Is Nothing, Nothing, JObject.FromObject(usage)))
            ' The names are tried in order and the first one that parses wins. For example,
            ' "input_tokens": 1200 is found when "inputTokens" is missing.
            Dim inputTokens = ReadUsageCount(usageObject, "inputTokens", "input_tokens", "prompt_tokens")
            Dim outputTokens = ReadUsageCount(usageObject, "outputTokens", "output_tokens", "completion_tokens")
            Dim totalTokens = ReadUsageCount(usageObject, "totalTokens", "total_tokens")
            ' The total is derived only when no total field exists. With input 1200 and output 300
            ' it becomes 1500. A total that is present is kept even if it differs from the sum.
            If Not totalTokens.HasValue AndAlso inputTokens.HasValue AndAlso outputTokens.HasValue Then
                totalTokens = inputTokens.Value + outputTokens.Value
            End If
            ' Both spellings of the details object are accepted, "token" and "tokens", with the
            ' singular form checked first.
            Dim inputDetails = TryCast(usageObject?("input_token_details"), JObject)
            If inputDetails Is Nothing Then
                inputDetails = TryCast(usageObject?("input_tokens_details"), JObject)
            End If
            Dim outputDetails = TryCast(usageObject?("output_token_details"), JObject)
            If outputDetails Is Nothing Then
                outputDetails = TryCast(usageObject?("output_tokens_details"), JObject)
            End If
            ' A flat camelCase field takes precedence over the nested snake_case detail, and the
            ' same holds for the reasoning and cache-write counts below.
            Dim cachedInputTokens = ReadUsageCount(usageObject, "cachedInputTokens")
            If Not cachedInputTokens.HasValue Then
                cachedInputTokens = ReadUsageCount(inputDetails, "cached_tokens")
            End If
            Dim reasoningTokens = ReadUsageCount(usageObject, "reasoningTokens")
            If Not reasoningTokens.HasValue Then
                reasoningTokens = ReadUsageCount(outputDetails, "reasoning_tokens")
            End If
            Dim cacheWriteTokens = ReadUsageCount(usageObject, "cacheWriteTokens")
            If Not cacheWriteTokens.HasValue Then
                cacheWriteTokens = ReadUsageCount(inputDetails, "cache_write_tokens")
            End If
            ' Resolution happens only after the dedupe check, so duplicate calls never touch the
            ' registries or the file system.
            Dim resolvedConnectionName = ResolveConnectionName(chatId, connectionName)
            Dim resolvedChatType = ResolveChatType(chatId, chatType)
            Dim filePath = ResolveSessionFilePath(chatId, resolvedConnectionName, resolvedChatType)
            ' The context supplies only conversationInstanceId. When TryGet finds nothing, it
            ' stays Nothing and the field is written as "".
            Dim context As BuilderChatContext = Nothing
            BuilderChatContextRegistry.TryGet(chatId, context)
            ' responseId is written only for the "response" scope. messageId falls back to the
            ' response id when there are no item ids, and messageSource records which case
            ' applied. usageType takes the usage's own "type" string if there is one, else
            ' "tokens" or "unavailable".
            AppendJsonLine(filePath, New With {
                .id = usageId,
                .timestampUtc = DateTime.UtcNow.ToString("O"),
                .eventType = "ai.message_usage",
                .chatId = If(chatId, ""),
                .connectionName = resolvedConnectionName,
                .chatType = resolvedChatType,
                .payload = New With {
                    .responseId = If(usageScope = "response", responseId, Nothing),
                    .messageId = If(uniqueMessageIds.FirstOrDefault(), responseId),
                    .messageIds = uniqueMessageIds,
                    .messageSource = If(uniqueMessageIds.Length > 0, "provider_item", "provider_response"),
                    .conversationInstanceId = If(context?.ConversationInstanceId, ""),
                    .voiceSessionId = voiceSessionId,
                    .providerSessionId = providerSessionId,
                    .model = If(model, ""),
                    .stage = stage,
                    .source = source,
                    .sourceLogId = sourceLogId,
                    .status = status,
                    .usageScope = usageScope,
                    .tokenUsageAvailable = inputTokens.HasValue OrElse outputTokens.HasValue OrElse totalTokens.HasValue,
                    .usageType = If(CType(usageObject?("type"), String), If(inputTokens.HasValue OrElse outputTokens.HasValue OrElse totalTokens.HasValue, "tokens", "unavailable")),
                    .usageSeconds = usageObject?("seconds"),
                    .inputTokens = inputTokens,
                    .outputTokens = outputTokens,
                    .totalTokens = totalTokens,
                    .cachedInputTokens = cachedInputTokens,
                    .reasoningTokens = reasoningTokens,
                    .cacheWriteTokens = cacheWriteTokens,
                    .inputTextTokens = ReadUsageCount(inputDetails, "text_tokens"),
                    .inputAudioTokens = ReadUsageCount(inputDetails, "audio_tokens"),
                    .inputImageTokens = ReadUsageCount(inputDetails, "image_tokens"),
                    .outputTextTokens = ReadUsageCount(outputDetails, "text_tokens"),
                    .outputAudioTokens = ReadUsageCount(outputDetails, "audio_tokens")
                }
            })
        Catch
            ' Releases the dedupe key after a failure, so a later call for the same response can
            ' try again. The key's queue entry is left in place.
            Dim usageKey = String.Concat(usageScope, ":", responseId)
            Dim usageValue As String = Nothing
            UsageLogIds.TryRemove(usageKey, usageValue)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first named value whose text parses as a non-negative Long. A JSON number 12 and
    ''' a string "12" both pass. A negative or non-integer value such as 3.5 falls through to the
    ''' next name. A null usage object, or no match at all, gives Nothing.
    ''' </summary>
    Private Function ReadUsageCount(usage As JObject, ParamArray names As String()) As Long?
        If usage Is Nothing Then
            Return Nothing
        End If

        For Each name In names
            Dim value = usage(name)
            Dim number As Long
            If value IsNot Nothing AndAlso Long.TryParse(value.ToString(), number) AndAlso number >= 0 Then
                Return number
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Re-parses the System.Text.Json object as a JObject. The message ids come from the "id" of
    ''' each output item, and the response's own model is preferred over the model argument.
    ''' </summary>
    Friend Sub RecordResponsesApiUsage(chatId As String, response As System.Text.Json.Nodes.JsonObject, model As String, stage As String, Optional source As String = "responses_api")
        If Not IsEnabled() OrElse response Is Nothing Then
            Return
        End If

        Try
            Dim responseObject = JObject.Parse(response.ToJsonString(Nothing))
            ' A queued or in-progress response writes nothing. Otherwise its response id would
            ' take the dedupe key and block the usage of the finished response.
            If CStr(responseObject("status")) = "queued" OrElse
               CStr(responseObject("status")) = "in_progress" Then
                Return
            End If
            ' A missing or non-array "output" gives an empty array, so the record falls back to
            ' messageSource "provider_response".
            Dim outputItems = If(TryCast(responseObject("output"), JArray), New JArray())
            Dim messageIds = outputItems.OfType(Of JObject)().
                Select(Function(item) CStr(item("id"))).
                Where(Function(id) Not String.IsNullOrWhiteSpace(id))
            RecordMessageUsage(chatId, CStr(responseObject("id")), messageIds, If(CStr(responseObject("model")), model), responseObject("usage"), source, stage, CStr(responseObject("status")))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the OpenAI ResponseResult behind a ChatResponse when there is one, to get its status.
    ''' The usage comes from BridgitTokenUsageExtractor.Describe.
    ''' </summary>
    Friend Sub RecordChatResponseUsage(chatId As String, response As ChatResponse, source As String, Optional stage As String = "chat")
        If Not IsEnabled() OrElse response Is Nothing Then
            Return
        End If
        Try
            Dim resultObject = TryCast(response.RawRepresentation, ResponseResult)
            ' When the raw representation is not a ResponseResult, statusValue is Nothing. Both
            ' comparisons then give Nothing, which If treats as False, so logging goes on.
            Dim statusValue As Integer? = resultObject?.Status
            If statusValue = CType(ResponseStatus.Queued, Integer) OrElse
               statusValue = CType(ResponseStatus.InProgress, Integer) Then
                Return
            End If
            ' The status is the ResponseResult status name if one exists, else the finish reason,
            ' else "".
            RecordMessageUsage(chatId, response.ResponseId, response.Messages.Select(Function(message) message.MessageId),
                               response.ModelId, BridgitTokenUsageExtractor.Describe(BridgitTokenUsageExtractor.FromChatResponse(response)),
                               source, stage, If(resultObject IsNot Nothing, resultObject.Status.ToString(), If(response.FinishReason.HasValue, response.FinishReason.Value.ToString(), "")))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Looks for response descriptions inside the payloads of known event types and logs their
    ''' usage, linked back to the event through sourceLogId. Payloads without a responseId produce
    ''' nothing, because RecordMessageUsage returns early.
    ''' </summary>
    Private Sub RecordEventResponseUsage(chatId As String, eventType As String, payload As Object, sourceLogId As String, connectionName As String, chatType As String)
        If payload Is Nothing Then
            Return
        End If

        Dim responsePropertyNames As String()
        ' Event types not listed here return at once, so most events add no usage lines.
        Select Case eventType
            Case "designer.chain_response", "designer.provider_terminal_error",
                 "finished_report_designer.contract", "finished_report_designer.render_review",
                 "visualize_designer.render_review", "chat.streaming_response_incomplete",
                 "chat.streaming_response_cancelled", "chat.streaming_response_faulted"
                responsePropertyNames = {"response"}
            Case "chat.response_completed"
                ' Each of the four properties that holds an object produces its own call. When
                ' several of them carry the same response id, the dedupe key keeps it to one line.
                responsePropertyNames = {"rawResponse", "response", "workflowResponse", "normalizedResponse"}
            Case "visualize_designer.capabilities_selected"
                responsePropertyNames = {"routerResponse"}
            Case "reportbuilder.agent_response"
                responsePropertyNames = {""}
            Case Else
                Return
        End Select

        ' An anonymous payload is converted to a JObject, and a payload that is already a JObject
        ' is used as is.
        Dim eventObject = TryCast(payload, JObject)
        If eventObject Is Nothing Then
            eventObject = JObject.FromObject(payload)
        End If

        For Each propertyName In responsePropertyNames
            ' A missing property, or one that is not an object, is skipped.
            Dim responseObject = If(propertyName = "", eventObject, TryCast(eventObject(propertyName), JObject))
            If responseObject Is Nothing Then
                Continue For
            End If
            Dim messageIds = If(TryCast(responseObject("messageIds"), JArray), New JArray()).Values(Of String)()
            ' The model comes from modelId, else from model. The stage comes from the event's
            ' branch, then stageName, else "chat". The status comes from the event's status, then
            ' outcome, then the response's finishReason. An exception here reaches LogEvent's
            ' Catch after the event line is already written.
            RecordMessageUsage(chatId, CStr(responseObject("responseId")), messageIds, If(CStr(responseObject("modelId")), CStr(responseObject("model"))),
                               responseObject("usage"), eventType, If(CStr(eventObject("branch")), If(CStr(eventObject("stageName")), "chat")),
                               If(CStr(eventObject("status")), If(CStr(eventObject("outcome")), CStr(responseObject("finishReason")))), sourceLogId, "", connectionName, chatType)
        Next
    End Sub

    ''' <summary>
    ''' Snapshots the request settings. The reasoning effort and compaction threshold are read from
    ''' their own settings classes, not from the settings object.
    ''' </summary>
    Friend Function DescribeSettings(settings As BridgeitSettings) As Object
        If settings Is Nothing Then
            Return Nothing
        End If

        Return New With {
            .chatType = settings.ChatType.ToString(),
            .webTools = settings.WebTools,
            .codeInterpreter = settings.CodeInterpreter,
            .includeLayout = settings.IncludeLayout,
            .timeout = settings.Timeout,
            .apiLogging = settings.APILogging,
            .reasoningEffort = BridgitReasoningSettings.GetRequestedEffort(settings.ChatType),
            .compactionThresholdTokens = BridgitCompactionSettings.GetThresholdTokens()
        }
    End Function

    ''' <summary>
    ''' Null messages are skipped. Only the text and the number of content parts are kept, not the
    ''' content objects themselves.
    ''' </summary>
    Friend Function DescribeMessages(messages As IEnumerable(Of ChatMessage)) As List(Of Object)
        If messages Is Nothing Then
            Return New List(Of Object)()
        End If

        Return messages.
            Where(Function(message) message IsNot Nothing).
            Select(Function(message) CType(New With {
                .role = message.Role.ToString(),
                .text = If(message.Text, ""),
                .contentCount = If(message.Contents Is Nothing, 0, message.Contents.Count)
            }, Object)).
            ToList()
    End Function

    ''' <summary>
    ''' Only non-blank message ids are kept. createdAt is an ISO UTC string, or null when the
    ''' response has no creation time.
    ''' </summary>
    Friend Function DescribeResponse(response As ChatResponse) As Object
        If response Is Nothing Then
            Return Nothing
        End If

        Return New With {
            .responseId = response.ResponseId,
            .messageIds = response.Messages.
                Where(Function(message) Not String.IsNullOrWhiteSpace(message.MessageId)).
                Select(Function(message) message.MessageId).
                ToArray(),
            .conversationId = response.ConversationId,
            .modelId = response.ModelId,
            .createdAt = response.CreatedAt?.UtcDateTime.ToString("O"),
            .finishReason = If(response.FinishReason.HasValue, response.FinishReason.Value.ToString(), ""),
            .tokenUsage = BridgitTokenUsageExtractor.Describe(BridgitTokenUsageExtractor.FromChatResponse(response)),
            .text = If(response.Text, "")
        }
    End Function

    ''' <summary>
    ''' Combines retrieval timing and cache metadata with five ranked lists. Each list keeps item
    ''' identity fields plus the full score breakdown.
    ''' </summary>
    Friend Function DescribeKnowledgeSelection(selection As KnowledgeRetrievalSelection) As Object
        If selection Is Nothing Then
            Return Nothing
        End If

        Return New With {
            .metadata = New With {
                .loadedIndexEntryCount = selection.LoadedIndexEntryCount,
                .indexLoadScope = selection.IndexLoadScope,
                .indexCacheHit = selection.IndexCacheHit,
                .requestEmbeddingUsed = selection.RequestEmbeddingUsed,
                .requestEmbeddingModel = selection.RequestEmbeddingModel,
                .requestEmbeddingCacheHit = selection.RequestEmbeddingCacheHit,
                .requestEmbeddingStatus = selection.RequestEmbeddingStatus,
                .indexLoadElapsedMilliseconds = selection.IndexLoadElapsedMilliseconds,
                .requestEmbeddingElapsedMilliseconds = selection.RequestEmbeddingElapsedMilliseconds,
                .rankingElapsedMilliseconds = selection.RankingElapsedMilliseconds
            },
            .joinRules = DescribeRankedJoinRules(selection.JoinRules),
            .examples = DescribeRankedExamples(selection.ExampleReports),
            .successfulQueries = DescribeRankedSuccessfulQueries(selection.SuccessfulQueries),
            .repairLessons = DescribeRankedRepairLessons(selection.RepairLessons),
            .memories = DescribeRankedMemories(selection.Memories)
        }
    End Function

    ''' <summary>
    ''' Ranked entries whose wrapper or inner item is null are skipped. The overall score and each
    ''' component score are copied unchanged, a pattern the four helpers below repeat.
    ''' </summary>
    Private Function DescribeRankedJoinRules(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))) As List(Of Object)
        If items Is Nothing Then
            Return New List(Of Object)()
        End If

        Return items.
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Select(Function(item) CType(New With {
                .id = item.Item.Id,
                .fromTable = item.Item.FromTable,
                .fromColumn = item.Item.FromColumn,
                .toTable = item.Item.ToTable,
                .toColumn = item.Item.ToColumn,
                .score = item.Score,
                .recallScore = item.RecallScore,
                .semanticScore = item.SemanticScore,
                .structuredScore = item.StructuredScore,
                .exactScore = item.ExactScore,
                .lexicalScore = item.LexicalScore,
                .synonymScore = item.SynonymScore,
                .learnedScore = item.LearnedScore,
                .identifierScore = item.IdentifierScore,
                .outcomeScore = item.OutcomeScore
            }, Object)).
            ToList()
    End Function

    ''' <summary>
    ''' Same filtering and score fields as the join rules, with the example report's name and source
    ''' fields.
    ''' </summary>
    Private Function DescribeRankedExamples(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))) As List(Of Object)
        If items Is Nothing Then
            Return New List(Of Object)()
        End If

        Return items.
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Select(Function(item) CType(New With {
                .id = item.Item.Id,
                .name = item.Item.Name,
                .sourceKind = item.Item.SourceKind,
                .sourceViewName = item.Item.SourceViewName,
                .score = item.Score,
                .recallScore = item.RecallScore,
                .semanticScore = item.SemanticScore,
                .structuredScore = item.StructuredScore,
                .exactScore = item.ExactScore,
                .lexicalScore = item.LexicalScore,
                .synonymScore = item.SynonymScore,
                .learnedScore = item.LearnedScore,
                .identifierScore = item.IdentifierScore,
                .outcomeScore = item.OutcomeScore
            }, Object)).
            ToList()
    End Function

    ''' <summary>
    ''' lastUsedAtUtc goes through ToUniversalTime, so a DateTime whose Kind is Unspecified is
    ''' treated as local time before being written in "O" format.
    ''' </summary>
    Private Function DescribeRankedSuccessfulQueries(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As List(Of Object)
        If items Is Nothing Then
            Return New List(Of Object)()
        End If

        Return items.
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Select(Function(item) CType(New With {
                .id = item.Item.Id,
                .title = item.Item.Title,
                .description = item.Item.Description,
                .patternSignature = item.Item.PatternSignature,
                .useCount = item.Item.UseCount,
                .lastUsedAtUtc = item.Item.LastUsedAtUtc.ToUniversalTime().ToString("O"),
                .score = item.Score,
                .recallScore = item.RecallScore,
                .semanticScore = item.SemanticScore,
                .structuredScore = item.StructuredScore,
                .exactScore = item.ExactScore,
                .lexicalScore = item.LexicalScore,
                .synonymScore = item.SynonymScore,
                .learnedScore = item.LearnedScore,
                .identifierScore = item.IdentifierScore,
                .outcomeScore = item.OutcomeScore
            }, Object)).
            ToList()
    End Function

    ''' <summary>
    ''' Same pattern, adding the lesson's kind, affected column, evidence count and confidence, and
    ''' a UTC last-used time.
    ''' </summary>
    Private Function DescribeRankedRepairLessons(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))) As List(Of Object)
        If items Is Nothing Then
            Return New List(Of Object)()
        End If

        Return items.
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Select(Function(item) CType(New With {
                .id = item.Item.Id,
                .lessonKind = item.Item.LessonKind,
                .affectedTable = item.Item.AffectedTable,
                .affectedColumn = item.Item.AffectedColumn,
                .evidenceCount = item.Item.EvidenceCount,
                .confidenceScore = item.Item.ConfidenceScore,
                .lastUsedAtUtc = item.Item.LastUsedAtUtc.ToUniversalTime().ToString("O"),
                .score = item.Score,
                .recallScore = item.RecallScore,
                .semanticScore = item.SemanticScore,
                .structuredScore = item.StructuredScore,
                .exactScore = item.ExactScore,
                .lexicalScore = item.LexicalScore,
                .synonymScore = item.SynonymScore,
                .learnedScore = item.LearnedScore,
                .identifierScore = item.IdentifierScore,
                .outcomeScore = item.OutcomeScore
            }, Object)).
            ToList()
    End Function

    ''' <summary>
    ''' Same pattern for user memories, and the memory's content text is written in full.
    ''' </summary>
    Private Function DescribeRankedMemories(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))) As List(Of Object)
        If items Is Nothing Then
            Return New List(Of Object)()
        End If

        Return items.
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
            Select(Function(item) CType(New With {
                .id = item.Item.Id,
                .kind = item.Item.Kind,
                .importance = item.Item.Importance,
                .scope = item.Item.Scope,
                .content = item.Item.Content,
                .score = item.Score,
                .recallScore = item.RecallScore,
                .semanticScore = item.SemanticScore,
                .structuredScore = item.StructuredScore,
                .exactScore = item.ExactScore,
                .lexicalScore = item.LexicalScore,
                .synonymScore = item.SynonymScore,
                .learnedScore = item.LearnedScore,
                .identifierScore = item.IdentifierScore,
                .outcomeScore = item.OutcomeScore
            }, Object)).
            ToList()
    End Function

    ''' <summary>
    ''' Trimmed sources are tried in order: the explicit name, the builder chat context, the report
    ''' viewer voice context, then the visualize designer registry. If all are blank the result is
    ''' "Global". For example, an argument of "  " trims to "" and falls through to the lookups.
    ''' </summary>
    Private Function ResolveConnectionName(chatId As String, connectionName As String) As String
        Dim resolved = If(connectionName, "").Trim()
        If Not String.IsNullOrWhiteSpace(resolved) Then
            Return resolved
        End If

        Dim context As BuilderChatContext = Nothing
        If Not String.IsNullOrWhiteSpace(chatId) AndAlso BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            resolved = If(context.ConnectionName, "").Trim()
        End If

        If String.IsNullOrWhiteSpace(resolved) Then
            Dim reportViewerVoiceContext As ReportViewerVoiceContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso ReportViewerVoiceContextRegistry.TryGet(chatId, reportViewerVoiceContext) AndAlso reportViewerVoiceContext IsNot Nothing Then
                resolved = If(reportViewerVoiceContext.ConnectionName, "").Trim()
            End If
        End If

        If String.IsNullOrWhiteSpace(resolved) Then
            ' The registry writes its result back into resolved by reference. This call has no
            ' blank-chat-id guard, unlike the two lookups above.
            VisualizeDesignerBridgitRegistry.TryGetConnectionName(chatId, resolved)
        End If

        Return If(String.IsNullOrWhiteSpace(resolved), "Global", resolved)
    End Function

    ''' <summary>
    ''' Tries the explicit type, then the chat settings registry, then the report viewer voice
    ''' context, and falls back to "Bridgit".
    ''' </summary>
    Private Function ResolveChatType(chatId As String, chatType As String) As String
        Dim resolved = If(chatType, "").Trim()
        If Not String.IsNullOrWhiteSpace(resolved) Then
            Return resolved
        End If

        Dim settings As BridgeitSettings = Nothing
        If Not String.IsNullOrWhiteSpace(chatId) AndAlso ChatSettingsRegistry.TryGet(chatId, settings) AndAlso settings IsNot Nothing Then
            resolved = settings.ChatType.ToString()
        End If

        If String.IsNullOrWhiteSpace(resolved) Then
            Dim reportViewerVoiceContext As ReportViewerVoiceContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso ReportViewerVoiceContextRegistry.TryGet(chatId, reportViewerVoiceContext) AndAlso reportViewerVoiceContext IsNot Nothing Then
                resolved = reportViewerVoiceContext.ChatType.ToString()
            End If
        End If

        Return If(String.IsNullOrWhiteSpace(resolved), "Bridgit", resolved)
    End Function

    ''' <summary>
    ''' The directory comes from the connection name and is created on every call, which does
    ''' nothing if it already exists. Only the first resolution for a chat id is cached, so a later
    ''' change of connection or type keeps writing to the same file.
    ''' </summary>
    Private Function ResolveSessionFilePath(chatId As String, connectionName As String, chatType As String) As String
        Dim logDirectory = ConnectionKnowledgeStore.ResolveChatLogsDirectory(connectionName)
        Directory.CreateDirectory(logDirectory)
        ' Events with no chat id share one file per day per process, named
        ' "yyyyMMdd.adhoc.<ProcessID>.jsonl".
        If String.IsNullOrWhiteSpace(chatId) Then
            Return Path.Combine(logDirectory,
                             $"{DateTime.UtcNow:yyyyMMdd}.adhoc.{GlobalVars.ProcessID}.jsonl")
        End If

        Return SessionFiles.GetOrAdd(chatId,
                                     Function(sessionKey)
                                         Dim safeType = TrimPathSegment(chatType, 40)
                                         Dim safeChatId = TrimPathSegment(chatId, 80)
                                         ' Avoids repeating the type prefix. With type "Bridgit",
                                         ' chat id "Bridgit_42" stays "Bridgit_42" and chat id
                                         ' "42" becomes "Bridgit_42".
                                         Dim uniqueSessionKey = If(safeChatId.StartsWith(safeType & "_", StringComparison.OrdinalIgnoreCase) OrElse
                                                          safeChatId.Equals(safeType, StringComparison.OrdinalIgnoreCase),
                                                          safeChatId,
                                                          $"{safeType}_{safeChatId}")
                                         ' The millisecond timestamp gives a chat a new file after
                                         ' ResetSession, instead of appending to its earlier one.
                                         Return Path.Combine(logDirectory,
                                             $"{DateTime.UtcNow:yyyyMMdd_HHmmssfff}_{uniqueSessionKey}.jsonl")
                                     End Function)
    End Function

    ''' <summary>
    ''' Only System.Text.Json nodes are converted, by re-serializing them into a Newtonsoft token.
    ''' If parsing fails the original node is returned, and every other payload passes through
    ''' unchanged.
    ''' </summary>
    Friend Function NormalizeLogPayload(payload As Object) As Object
        If payload Is Nothing Then
            Return Nothing
        End If
        If TypeOf payload Is System.Text.Json.Nodes.JsonNode Then
            Try
                Return JToken.Parse(CType(payload, System.Text.Json.Nodes.JsonNode).ToJsonString(Nothing))
            Catch
                Return payload
            End Try
        End If
        Return payload
    End Function

    ''' <summary>
    ''' Serialization runs outside the lock, and only the file append is serialized per path.
    ''' Formatting.None escapes newlines inside strings, so each entry stays on one line. Null
    ''' fields are kept, and reference loops are skipped instead of throwing.
    ''' </summary>
    Private Sub AppendJsonLine(filePath As String, entry As Object)
        Dim fileLock = FileLocks.GetOrAdd(filePath, Function(pathKey) New Object())
        Dim line = JsonConvert.SerializeObject(entry, Formatting.None, New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Include,
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore
        })

        SyncLock fileLock
            File.AppendAllText(filePath, line & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sanitizes through ConnectionKnowledgeStore, then keeps only the leading characters. With
    ''' maxLength 80, a 100-character id keeps its first 80 characters.
    ''' </summary>
    Private Function TrimPathSegment(value As String, maxLength As Integer) As String
        Dim sanitized = ConnectionKnowledgeStore.SanitizePathSegment(value)
        If sanitized.Length <= maxLength Then
            Return sanitized
        End If

        Return sanitized.Substring(0, maxLength)
    End Function
End Module
