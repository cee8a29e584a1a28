' Builds and sends one structured-output request for a report-builder stage, then turns the
' model's JSON reply into a typed payload. InvokeAsync assembles the stage input, sending the
' bootstrap prompt only on a fresh conversation. It then shrinks repeated context blocks, reserves
' room for and appends any evidence context, and wraps everything in a JSON request with a strict
' schema, a cache key and an optional previous response id. The reply comes either straight from
' the agent client or through the evidence tool loop, is deserialized, and its response id is
' saved in the turn state store so the next call of the same stage conversation can continue from
' it. Request and response are logged around the call, with input and schema sizes and hashes
' always and their full text only when flags allow. ReportBuilderIntentRouter, at the end, fixes
' the stage names, conversation keys and prompts for intent routing and recovery, and hands each
' call to the invoker.
Imports System.Collections.Concurrent
Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>
''' Holds an agent client and a turn state store for its lifetime. Every helper other than
''' InvokeAsync is Shared and keeps no instance state; the hash cache below is the only state shared
''' across instances.
''' </summary>
Friend NotInheritable Class ReportBuilderAgentInvoker

    ''' <summary>
    ''' Process-wide map from "chatId|stageConversationKey", or the same key with a "|profile"
    ''' suffix, to the lowercase SHA-256 hex of the last saved-knowledge or profile-guidance block
    ''' seen. Keys compare case-insensitively, and the code here only adds or overwrites entries.
    ''' </summary>
    Private Shared ReadOnly KnowledgeContextHashes As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly _agentClient As IReportBuilderAgentClient
    Private ReadOnly _turnStateStore As IReportBuilderTurnStateStore

    ''' <summary>
    ''' Null arguments fall back to default implementations, so either argument may be Nothing.
    ''' </summary>
    Friend Sub New(agentClient As IReportBuilderAgentClient,
                   turnStateStore As IReportBuilderTurnStateStore)
        _agentClient = If(agentClient, New OpenAiReportBuilderAgentClient(""))
        _turnStateStore = If(turnStateStore, New ChatTurnStateStoreAdapter())
    End Sub

    ''' <summary>
    ''' Runs one stage call end to end. usePreviousResponse controls both reading and writing the
    ''' stored response id for chatId plus stageConversationKey. storeResponse sets the request's
    ''' store flag and, when False, also asks for encrypted reasoning content. Throws
    ''' InvalidOperationException when the reply text is blank or deserializes to Nothing, and
    ''' rethrows any client or JSON error after recording a failed trace.
    ''' </summary>
    Friend Async Function InvokeAsync(Of TPayload)(chatId As String,
                                                   stageName As String,
                                                   stageConversationKey As String,
                                                   model As String,
                                                   bootstrapInput As String,
                                                   inputText As String,
                                                   schema As JsonObject,
                                                   cancellationToken As Threading.CancellationToken,
                                                   Optional usePreviousResponse As Boolean = True,
                                                   Optional storeResponse As Boolean = True) As Task(Of AgentInvocationResult(Of TPayload))
        Dim previousResponseId As String = Nothing
        Dim stageInput As String = ""
        Dim usePrevious As Boolean = False
        Dim evidenceContext As ReportBuilderEvidenceToolContext = Nothing
        Dim invocationStopwatch As Stopwatch = Nothing
        Dim invocationStartedAtUtc As Date = Nothing
        Dim responseId As String = Nothing
        Dim response As ReportBuilderAgentResponse = Nothing
        Dim rawText As String = ""
        Dim payload As TPayload = Nothing

        ' AndAlso short-circuits, so with usePreviousResponse False the store is never read and
        ' previousResponseId stays Nothing.
        usePrevious = usePreviousResponse AndAlso
                      _turnStateStore.TryGetLastAgentResponseId(chatId, stageConversationKey, previousResponseId)
        ' Evidence tools are offered only for stages the scope supports, and the context then
        ' comes from the ambient current scope.
        evidenceContext = If(ReportBuilderEvidenceToolScope.SupportsStage(stageName),
                             ReportBuilderEvidenceToolScope.Current,
                             Nothing)
        ' The bootstrap prompt is included only when no earlier response is being continued,
        ' because the continued conversation already holds the turn that carried it.
        stageInput = BuildStageInput(bootstrapInput, inputText, Not usePrevious)
        Dim intentEvidenceContext As String = If(evidenceContext Is Nothing,
                                                 "",
                                                 evidenceContext.BuildEvidenceContext())
        ' Repeated context blocks are reduced by the reuse service, which is also told whether a
        ' previous response is being continued.
        stageInput = CompactRepeatedContextBlocks(chatId, stageName, stageConversationKey, stageInput, usePrevious)
        ' Compaction and the budget preflight run before the evidence context is appended, so that
        ' block is never compacted or trimmed; instead its length plus 4 (two CRLF pairs) is
        ' reserved. For example, a 1,000-character evidence context reserves 1,004 characters, and
        ' an empty one reserves 0.
        stageInput = ApplyFinalPayloadBudgetPreflight(chatId,
                                                      stageName,
                                                      stageConversationKey,
                                                      stageInput,
                                                      usePrevious,
                                                      If(intentEvidenceContext.Length = 0,
                                                         0,
                                                         intentEvidenceContext.Length + 4))
        If intentEvidenceContext.Length > 0 Then
            stageInput &= vbCrLf & vbCrLf & intentEvidenceContext
        End If

        ' The cache key depends only on the stage conversation key, so every call of one stage
        ' shares a key across chats.
        Dim promptCacheKey As String = BuildStagePromptCacheKey(stageConversationKey)
        ' Schema text is used only for logged sizes and hashes; the JsonObject itself goes into
        ' the request.
        Dim schemaText As String = If(schema Is Nothing, "", schema.ToJsonString())
        Dim compactionThresholdTokens As Integer = BridgitCompactionSettings.GetThresholdTokens()
        Dim featureFlags = ResolveFeatureFlags()
        ' Requests a strict json_schema text format named after the stage, which is the single
        ' JSON document that the deserialization below expects.
        Dim payloadRoot As New JsonObject() From {
            {"model", JsonValue.Create(model)},
            {"store", JsonValue.Create(storeResponse)},
            {"instructions", JsonValue.Create(BuildStageInstructions(stageName))},
            {"input", JsonValue.Create(stageInput)},
            {"prompt_cache_key", JsonValue.Create(promptCacheKey)},
            {"text", New JsonObject() From {
                {"format", New JsonObject() From {
                    {"type", JsonValue.Create("json_schema")},
                    {"name", JsonValue.Create(NormalizeSchemaName(stageName))},
                    {"strict", JsonValue.Create(True)},
                    {"schema", schema}
                }}
            }}
        }

        ' The previous_response_id field is added only when an id was found, so a fresh
        ' conversation sends no such field at all.
        If Not String.IsNullOrWhiteSpace(previousResponseId) Then
            payloadRoot("previous_response_id") = JsonValue.Create(previousResponseId)
        End If

        ' With evidence tools, their definitions are attached with automatic tool choice, and the
        ' evidence-tools prompt is appended to the stage instructions already set.
        If evidenceContext IsNot Nothing Then
            payloadRoot("tools") = evidenceContext.Session.GetDefinitions()
            payloadRoot("tool_choice") = JsonValue.Create("auto")
            payloadRoot("instructions") = JsonValue.Create(CStr(payloadRoot("instructions")) &
                                                           vbCrLf & vbCrLf &
                                                           ReportBuilderPromptCatalog.EvidenceToolsAgent())
        End If

        ' Reasoning and compaction settings are merged in after the payload is otherwise complete,
        ' and the two values read next come from that final payload. reasoningEffort is Nothing
        ' when no reasoning object or effort is present.
        BridgitReasoningSettings.ApplyToJsonObject(payloadRoot, BridgitChatType.ReportBuilder)
        BridgitCompactionSettings.ApplyToJsonObject(payloadRoot)
        If Not storeResponse Then
            payloadRoot("include") = New JsonArray(JsonValue.Create("reasoning.encrypted_content"))
        End If
        Dim contextManagementApplied As Boolean = BridgitCompactionSettings.HasContextManagement(payloadRoot)
        Dim reasoningEffort As String = TryCast(payloadRoot("reasoning"), JsonObject)?("effort")?.ToString()

        ' Logged before the call, so a failed or cancelled call still leaves its request record.
        BridgitChatLogger.LogEvent(chatId,
                                   "reportbuilder.agent_request",
                                   BuildAgentRequestLogPayload(stageName,
                                                               stageConversationKey,
                                                               model,
                                                               previousResponseId,
                                                               storeResponse,
                                                               promptCacheKey,
                                                               compactionThresholdTokens,
                                                               contextManagementApplied,
                                                               stageInput,
                                                               schemaText,
                                                               featureFlags),
                                   "",
                                   "")

        ' Timing starts after payload building and logging, so the elapsed milliseconds cover the
        ' client call, text checks and deserialization.
        invocationStartedAtUtc = Date.UtcNow
        invocationStopwatch = Stopwatch.StartNew()
        response = Nothing
        rawText = ""
        payload = Nothing

        Try
            ' Uploaded file ids are read from the ambient upload context at call time.
            Dim invocationRequest As New ReportBuilderAgentRequest() With {
                .ChatId = chatId,
                .StageName = stageName,
                .StageConversationKey = stageConversationKey,
                .ModelName = model,
                .PreviousResponseId = previousResponseId,
                .Payload = payloadRoot,
                .UploadedFileIds = ReportBuilderUploadedFileContext.GetCurrentFileIds()
            }
            ' Direct calls go to the client once; with evidence context, the tool loop drives the
            ' client and returns the final response.
            If evidenceContext Is Nothing Then
                response = Await _agentClient.InvokeAsync(invocationRequest, cancellationToken).ConfigureAwait(False)
            Else
                response = Await ReportBuilderEvidenceToolLoop.InvokeAsync(_agentClient,
                                                                           invocationRequest,
                                                                           evidenceContext,
                                                                           cancellationToken).ConfigureAwait(False)
            End If
            ' A missing response and blank output text are treated alike as no structured content.
            rawText = If(response?.OutputText, "")
            If String.IsNullOrWhiteSpace(rawText) Then
                Throw New InvalidOperationException($"{stageName} did not return any structured content.")
            End If

            ' Case-insensitive matching lets schema property names bind regardless of casing.
            ' Malformed JSON throws a JsonException, which reaches the catch below. A JSON null
            ' literal yields Nothing, which the next check rejects.
            payload = JsonSerializer.Deserialize(Of TPayload)(rawText, New JsonSerializerOptions With {
                .PropertyNameCaseInsensitive = True
            })
            If payload Is Nothing Then
                Throw New InvalidOperationException($"{stageName} returned invalid structured content.")
            End If

            invocationStopwatch.Stop()
            ' Traces are recorded here only for direct calls; when the evidence loop ran, this
            ' method records none.
            If evidenceContext Is Nothing Then
                ReportBuilderTraceCollector.RecordAgentInvocation(chatId,
                                                                  stageName,
                                                                  stageConversationKey,
                                                                  model,
                                                                  invocationStartedAtUtc,
                                                                  invocationStopwatch.ElapsedMilliseconds,
                                                                  Not String.IsNullOrWhiteSpace(previousResponseId),
                                                                  storeResponse,
                                                                  True,
                                                                  "",
                                                                  response?.Usage,
                                                                  reasoningEffort)
            End If
        Catch ex As Exception
            ' The failure trace carries the exception's type name and any usage already received,
            ' for example when text arrived but did not deserialize.
            invocationStopwatch.Stop()
            If evidenceContext Is Nothing Then
                ReportBuilderTraceCollector.RecordAgentInvocation(chatId,
                                                                  stageName,
                                                                  stageConversationKey,
                                                                  model,
                                                                  invocationStartedAtUtc,
                                                                  invocationStopwatch.ElapsedMilliseconds,
                                                                  Not String.IsNullOrWhiteSpace(previousResponseId),
                                                                  storeResponse,
                                                                  False,
                                                                  ex.GetType().FullName,
                                                                  response?.Usage,
                                                                  reasoningEffort)
            End If
            ' Rethrowing keeps the original exception and stack, and skips both the response-id
            ' save and the response logging below.
            Throw
        End Try

        responseId = If(response?.ResponseId, "")
        ' The new id is saved only when the caller opted into continuation, so calls with
        ' usePreviousResponse False leave the stored id for that key untouched.
        If usePreviousResponse AndAlso Not String.IsNullOrWhiteSpace(responseId) Then
            _turnStateStore.SetLastAgentResponseId(chatId, stageConversationKey, responseId)
        End If

        ' Cache and compaction figures are taken from the raw response JSON and usage, measured
        ' against the same threshold that was logged with the request.
        Dim metadata As ReportBuilderResponsesMetadata = ReportBuilderResponsesMetadataExtractor.ExtractResponsesMetadata(response?.RawJson,
                                                                                                                           response?.Usage,
                                                                                                                           compactionThresholdTokens)
        ' Unlike the request log, the response log always includes the full reply text, whatever
        ' the feature flags say.
        BridgitChatLogger.LogEvent(chatId,
                                   "reportbuilder.agent_response",
                                   New With {
                                       .model = model,
                                       .stageName = stageName,
                                       .stageConversationKey = stageConversationKey,
                                       .responseId = responseId,
                                       .usage = BridgitTokenUsageExtractor.Describe(response?.Usage),
                                       .cachedInputTokens = metadata.CachedInputTokens,
                                       .cacheHitRatio = metadata.CacheHitRatio,
                                       .uncachedInputTokens = metadata.UncachedInputTokens,
                                       .inputTokensOverCompactionThreshold = metadata.InputTokensOverCompactionThreshold,
                                       .outputItemTypeCounts = metadata.OutputItemTypeCounts,
                                       .compactionItemCount = metadata.CompactionItemCount,
                                       .responseText = rawText
                                   },
                                   "",
                                   "")
        BridgitTextLog.LogAgentCompleted(chatId, stageName, model, responseId, invocationStartedAtUtc, response?.Usage)

        Return New AgentInvocationResult(Of TPayload)() With {
            .ResponseId = responseId,
            .Payload = payload
        }
    End Function

    ''' <summary>
    ''' Passes everything unchanged to the shared context-block reuse service.
    ''' </summary>
    Private Shared Function CompactRepeatedContextBlocks(chatId As String,
                                                         stageName As String,
                                                         stageConversationKey As String,
                                                         inputText As String,
                                                         havePreviousResponseId As Boolean) As String
        Return ReportBuilderContextBlockReuseService.Apply(chatId,
                                                           stageName,
                                                           stageConversationKey,
                                                           inputText,
                                                           havePreviousResponseId)
    End Function

    ''' <summary>
    ''' Passes the size preflight to the reuse service; reservedCharacters is the room kept free for
    ''' text appended after this step.
    ''' </summary>
    Private Shared Function ApplyFinalPayloadBudgetPreflight(chatId As String,
                                                             stageName As String,
                                                             stageConversationKey As String,
                                                             inputText As String,
                                                             havePreviousResponseId As Boolean,
                                                             Optional reservedCharacters As Integer = 0) As String
        Return ReportBuilderContextBlockReuseService.ApplyFinalBudgetPreflight(chatId,
                                                                               stageName,
                                                                               stageConversationKey,
                                                                               inputText,
                                                                               havePreviousResponseId,
                                                                               reservedCharacters)
    End Function

    ''' <summary>
    ''' Swaps the saved-knowledge block for a two-line reference when the same block went out on the
    ''' previous call for this chat and stage conversation and that call is being continued;
    ''' otherwise returns the input unchanged.
    ''' </summary>
    Private Shared Function CompactRepeatedSavedKnowledgeContext(chatId As String,
                                                                  stageName As String,
                                                                  stageConversationKey As String,
                                                                  inputText As String,
                                                                  havePreviousResponseId As Boolean) As String
        ' Without a chat id, a conversation key or any text there is no cache key or block to work
        ' with, so the text passes through.
        If String.IsNullOrWhiteSpace(chatId) OrElse
           String.IsNullOrWhiteSpace(stageConversationKey) OrElse
           String.IsNullOrWhiteSpace(inputText) Then
            Return inputText
        End If

        Dim knowledgeBlock As String = ""
        Dim startIndex As Integer = -1
        Dim endIndex As Integer = -1
        If Not TryExtractSavedKnowledgeBlock(inputText, knowledgeBlock, startIndex, endIndex) Then
            Return inputText
        End If

        ' The new hash is stored before the reuse decision, so every call, reused or not, becomes
        ' the baseline for the next. Example: the first call stores H1 and sends the text in full
        ' because there is no prior hash. A second continued call with the same block finds H1 and
        ' is shortened. A third call with a changed block stores H2 and is sent in full.
        Dim knowledgeHash As String = ComputeSha256Hex(knowledgeBlock)
        Dim cacheKey As String = $"{chatId}|{stageConversationKey}"
        Dim priorHash As String = Nothing
        Dim hadPriorHash As Boolean = KnowledgeContextHashes.TryGetValue(cacheKey, priorHash)
        KnowledgeContextHashes(cacheKey) = knowledgeHash
        If Not havePreviousResponseId OrElse Not hadPriorHash OrElse
           Not String.Equals(priorHash, knowledgeHash, StringComparison.OrdinalIgnoreCase) Then
            Return inputText
        End If

        ' The reference begins with the original heading, so the input keeps the same section
        ' layout.
        Dim reference As String = String.Join(vbCrLf, {
            "Most relevant saved knowledge for this request:",
            $"Same saved knowledge context as the previous {stageName} call in this conversation; reuse that context. Current request, report state, validation feedback, and live schema below remain authoritative."
        })
        ' startIndex and endIndex span the untrimmed range, so text before the heading and
        ' everything from the line break before the next heading onward is kept as is.
        Dim reducedText As String = inputText.Substring(0, startIndex) &
                                    reference &
                                    inputText.Substring(endIndex)
        BridgitChatLogger.LogEvent(chatId,
                                   "reportbuilder.knowledge_context_reused",
                                   New With {
                                       .stageName = stageName,
                                       .stageConversationKey = stageConversationKey,
                                       .knowledgeHash = knowledgeHash,
                                       .originalCharacters = knowledgeBlock.Length,
                                       .referenceCharacters = reference.Length
                                   },
                                   Nothing,
                                   BridgitChatType.ReportBuilder.ToString())
        Return reducedText
    End Function

    ''' <summary>
    ''' Applies the same scheme as the saved-knowledge variant to the profile-guidance block. Its
    ''' cache key carries a "|profile" suffix so the two hashes for one conversation do not
    ''' overwrite each other.
    ''' </summary>
    Private Shared Function CompactRepeatedProfileGuidanceContext(chatId As String,
                                                                  stageName As String,
                                                                  stageConversationKey As String,
                                                                  inputText As String,
                                                                  havePreviousResponseId As Boolean) As String
        If String.IsNullOrWhiteSpace(chatId) OrElse
           String.IsNullOrWhiteSpace(stageConversationKey) OrElse
           String.IsNullOrWhiteSpace(inputText) Then
            Return inputText
        End If

        Dim profileBlock As String = ""
        Dim startIndex As Integer = -1
        Dim endIndex As Integer = -1
        If Not TryExtractProfileGuidanceBlock(inputText, profileBlock, startIndex, endIndex) Then
            Return inputText
        End If

        Dim profileHash As String = ComputeSha256Hex(profileBlock)
        Dim cacheKey As String = $"{chatId}|{stageConversationKey}|profile"
        Dim priorHash As String = Nothing
        Dim hadPriorHash As Boolean = KnowledgeContextHashes.TryGetValue(cacheKey, priorHash)
        KnowledgeContextHashes(cacheKey) = profileHash
        If Not havePreviousResponseId OrElse Not hadPriorHash OrElse
           Not String.Equals(priorHash, profileHash, StringComparison.OrdinalIgnoreCase) Then
            Return inputText
        End If

        Dim reference As String = String.Join(vbCrLf, {
            "Shared profile guidance and runtime context:",
            $"Same shared profile guidance as the previous {stageName} call in this conversation; reuse that context. Current request, report state, validation feedback, saved knowledge, and live schema below remain authoritative."
        })
        Dim reducedText As String = inputText.Substring(0, startIndex) &
                                    reference &
                                    inputText.Substring(endIndex)
        BridgitChatLogger.LogEvent(chatId,
                                   "reportbuilder.profile_guidance_reused",
                                   New With {
                                       .stageName = stageName,
                                       .stageConversationKey = stageConversationKey,
                                       .profileHash = profileHash,
                                       .originalCharacters = profileBlock.Length,
                                       .referenceCharacters = reference.Length
                                   },
                                   Nothing,
                                   BridgitChatType.ReportBuilder.ToString())
        Return reducedText
    End Function

    ''' <summary>
    ''' Finds the saved-knowledge section by its heading, ignoring case, and ends it at the earliest
    ''' known heading that starts a new line after it, or at the end of the text. The out values are
    ''' reset first, so on False the caller sees an empty block and -1 indices. On True the block is
    ''' trimmed, but the indices still span the untrimmed range.
    ''' </summary>
    Private Shared Function TryExtractSavedKnowledgeBlock(inputText As String,
                                                         ByRef knowledgeBlock As String,
                                                         ByRef startIndex As Integer,
                                                         ByRef endIndex As Integer) As Boolean
        knowledgeBlock = ""
        startIndex = -1
        endIndex = -1
        If String.IsNullOrWhiteSpace(inputText) Then
            Return False
        End If

        Const knowledgeHeading As String = "Most relevant saved knowledge for this request:"
        startIndex = inputText.IndexOf(knowledgeHeading,
                                       StringComparison.OrdinalIgnoreCase)
        If startIndex < 0 Then
            Return False
        End If

        Dim nextHeadings As String() = {
            vbCrLf & "Current report context:",
            vbCrLf & "Conversation bridge:",
            vbCrLf & "Clarification recovery guidance:",
            vbCrLf & "Latest user request:",
            vbCrLf & "Live focused schema context:"
        }
        ' Example: with the heading at 10, "Latest user request:" at 300 and "Current report
        ' context:" at 200, endIndex becomes 200, the CRLF before the nearer heading, whatever
        ' order the list is in.
        endIndex = inputText.Length
        For Each heading In nextHeadings
            ' The search starts past the heading text, so the heading itself can never end its own
            ' block.
            Dim candidateIndex As Integer = inputText.IndexOf(heading,
                                                             startIndex + knowledgeHeading.Length,
                                                             StringComparison.OrdinalIgnoreCase)
            If candidateIndex >= 0 AndAlso candidateIndex < endIndex Then
                endIndex = candidateIndex
            End If
        Next

        knowledgeBlock = inputText.Substring(startIndex, endIndex - startIndex).Trim()
        Return Not String.IsNullOrWhiteSpace(knowledgeBlock)
    End Function

    ''' <summary>
    ''' Works like the saved-knowledge extractor, except that the saved-knowledge heading also ends
    ''' this block. When both sections are present, the profile block stops where saved knowledge
    ''' starts.
    ''' </summary>
    Private Shared Function TryExtractProfileGuidanceBlock(inputText As String,
                                                           ByRef profileBlock As String,
                                                           ByRef startIndex As Integer,
                                                           ByRef endIndex As Integer) As Boolean
        profileBlock = ""
        startIndex = -1
        endIndex = -1
        If String.IsNullOrWhiteSpace(inputText) Then
            Return False
        End If

        Const profileHeading As String = "Shared profile guidance and runtime context:"
        startIndex = inputText.IndexOf(profileHeading, StringComparison.OrdinalIgnoreCase)
        If startIndex < 0 Then
            Return False
        End If

        Dim nextHeadings As String() = {
            vbCrLf & "Most relevant saved knowledge for this request:",
            vbCrLf & "Current report context:",
            vbCrLf & "Conversation bridge:",
            vbCrLf & "Clarification recovery guidance:",
            vbCrLf & "Latest user request:",
            vbCrLf & "Live focused schema context:"
        }
        endIndex = inputText.Length
        For Each heading In nextHeadings
            Dim candidateIndex As Integer = inputText.IndexOf(heading,
                                                              startIndex + profileHeading.Length,
                                                              StringComparison.OrdinalIgnoreCase)
            If candidateIndex >= 0 AndAlso candidateIndex < endIndex Then
                endIndex = candidateIndex
            End If
        Next

        profileBlock = inputText.Substring(startIndex, endIndex - startIndex).Trim()
        Return Not String.IsNullOrWhiteSpace(profileBlock)
    End Function

    ''' <summary>
    ''' Flags from the pipeline scope take priority; environment flags are the fallback when there
    ''' is no scope or the scope has no flags.
    ''' </summary>
    Private Shared Function ResolveFeatureFlags() As ReportBuilderFeatureFlags
        Dim dependencies As ReportBuilderPipelineDependencies = ReportBuilderPipelineDependencyScope.Current
        If dependencies IsNot Nothing AndAlso dependencies.FeatureFlags IsNot Nothing Then
            Return dependencies.FeatureFlags
        End If

        Return ReportBuilderFeatureFlags.FromEnvironment()
    End Function

    ''' <summary>
    ''' Sizes and SHA-256 hashes of input and schema are always logged, so requests can be compared
    ''' without storing their text. Full payload logging takes precedence over excerpts, and with
    ''' neither flag set no text is logged. A null flags argument falls back to the environment.
    ''' </summary>
    Friend Shared Function BuildAgentRequestLogPayload(stageName As String,
                                                       stageConversationKey As String,
                                                       model As String,
                                                       previousResponseId As String,
                                                       storeResponse As Boolean,
                                                       promptCacheKey As String,
                                                       compactionThresholdTokens As Integer,
                                                       contextManagementApplied As Boolean,
                                                       inputText As String,
                                                       schemaText As String,
                                                       featureFlags As ReportBuilderFeatureFlags) As JsonObject
        Dim resolvedFlags As ReportBuilderFeatureFlags = If(featureFlags, ReportBuilderFeatureFlags.FromEnvironment())
        Dim safeInputText As String = If(inputText, "")
        Dim safeSchemaText As String = If(schemaText, "")
        Dim payloadRoot As New JsonObject() From {
            {"stageName", If(stageName, "")},
            {"stageConversationKey", If(stageConversationKey, "")},
            {"model", If(model, "")},
            {"previousResponseId", If(previousResponseId, "")},
            {"previousResponseIdPresent", Not String.IsNullOrWhiteSpace(previousResponseId)},
            {"store", storeResponse},
            {"promptCacheKey", If(promptCacheKey, "")},
            {"compactionThresholdTokens", compactionThresholdTokens},
            {"contextManagementApplied", contextManagementApplied},
            {"inputCharacterCount", safeInputText.Length},
            {"schemaCharacterCount", safeSchemaText.Length},
            {"inputSha256", ComputeSha256Hex(safeInputText)},
            {"schemaSha256", ComputeSha256Hex(safeSchemaText)},
            {"fullPayloadLogging", resolvedFlags.ChatLogFullPayloads},
            {"excerptLogging", resolvedFlags.PayloadOptimizerLogExcerpts}
        }

        If resolvedFlags.ChatLogFullPayloads Then
            payloadRoot("input") = safeInputText
            payloadRoot("schema") = safeSchemaText
        ElseIf resolvedFlags.PayloadOptimizerLogExcerpts Then
            payloadRoot("inputExcerpt") = TruncateForLog(safeInputText, 2000)
            payloadRoot("schemaExcerpt") = TruncateForLog(safeSchemaText, 2000)
        End If

        Return payloadRoot
    End Function

    ''' <summary>
    ''' Example: a 2,500-character value with a limit of 2,000 returns its first 2,000 characters
    ''' followed by "... [truncated 500 chars]". A limit of zero or less returns the whole value,
    ''' and null becomes the empty string.
    ''' </summary>
    Friend Shared Function TruncateForLog(value As String,
                                          maxCharacters As Integer) As String
        Dim safeValue As String = If(value, "")
        If maxCharacters <= 0 OrElse safeValue.Length <= maxCharacters Then
            Return safeValue
        End If

        Return safeValue.Substring(0, maxCharacters) & $"... [truncated {safeValue.Length - maxCharacters} chars]"
    End Function

    ''' <summary>
    ''' Null hashes the same as the empty string. BitConverter gives dash-separated uppercase pairs,
    ''' so the dashes are removed and the text lowercased, giving 64 hex digits.
    ''' </summary>
    Friend Shared Function ComputeSha256Hex(value As String) As String
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(If(value, ""))
        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Builds the fixed stage instructions, in which only the stage name varies. InvokeAsync may
    ''' append the evidence-tools prompt after them.
    ''' </summary>
    Private Shared Function BuildStageInstructions(stageName As String) As String
        Return String.Join(vbCrLf, {
            $"You are the {stageName} in the Ask Bridgit report-builder pipeline.",
            "Continue the existing stage conversation when previous_response_id is supplied.",
            "Return only structured data that matches the provided schema.",
            "The model owns query meaning. Local schema/output/type/join diagnostics are advisory, not instructions to change the SQL. Preserve user-requested outputs and model-selected Example Report or Successful Query mappings. Cached metadata absence is not proof an object is invalid; real database errors may support a repair. Missing filters or limits do not require approval.",
            "Do not include markdown fences or any extra narration outside the schema. Markdown is allowed inside schema string fields only when the stage instructions ask for it."
        })
    End Function

    ''' <summary>
    ''' Example: bootstrap "a" and input "b" with includeBootstrap True give "## Stage Bootstrap",
    ''' "- a", a blank line, "## Current Turn Data" and "b", joined by CRLF. The turn data is
    ''' trimmed but not reformatted, and with both parts blank the result is empty.
    ''' </summary>
    Private Shared Function BuildStageInput(bootstrapInput As String,
                                            inputText As String,
                                            includeBootstrap As Boolean) As String
        Dim sections As New List(Of String)()
        If includeBootstrap AndAlso Not String.IsNullOrWhiteSpace(bootstrapInput) Then
            sections.Add("## Stage Bootstrap")
            sections.Add(FormatPromptMarkdown(bootstrapInput.Trim()))
        End If

        If Not String.IsNullOrWhiteSpace(inputText) Then
            If sections.Count > 0 Then
                sections.Add("")
            End If
            sections.Add("## Current Turn Data")
            sections.Add(inputText.Trim())
        End If

        Return String.Join(vbCrLf, sections).Trim()
    End Function

    ''' <summary>
    ''' Normalizes a prompt into markdown lines. Blank lines stay blank, and lines starting with
    ''' "#", "- ", "* " or a code fence stay as they are. Every other line becomes a "- " bullet, so
    ''' "Title" followed by "# H" gives "- Title" then "# H".
    ''' </summary>
    Friend Shared Function FormatPromptMarkdown(promptText As String) As String
        Dim lines As List(Of String) = If(promptText, "").
            Split({vbCrLf, vbLf}, StringSplitOptions.None).
            Select(Function(line) line.Trim()).
            ToList()
        ' All-blank input returns an empty string rather than a run of blank lines.
        If lines.Count = 0 OrElse lines.All(Function(line) String.IsNullOrWhiteSpace(line)) Then
            Return ""
        End If

        Dim builder As New Text.StringBuilder()
        For Each line In lines
            ' Lines were trimmed when split, so indentation is lost and a whitespace-only line
            ' counts as blank here.
            If String.IsNullOrWhiteSpace(line) Then
                builder.AppendLine()
            ElseIf line.StartsWith("#", StringComparison.Ordinal) OrElse
                   line.StartsWith("- ", StringComparison.Ordinal) OrElse
                   line.StartsWith("* ", StringComparison.Ordinal) OrElse
                   line.StartsWith("```", StringComparison.Ordinal) Then
                builder.AppendLine(line)
            Else
                builder.AppendLine($"- {line}")
            End If
        Next

        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Builds the prompt_cache_key sent with each stage request, with one key per stage
    ''' conversation key.
    ''' </summary>
    Friend Shared Function BuildStagePromptCacheKey(stageConversationKey As String) As String
        ' Runs of characters outside letters, digits, colon, underscore and hyphen collapse to one
        ' hyphen, and edge hyphens are trimmed. For example, "intent recovery/1" gives
        ' "pellania:reportbuilder:v2:intent-recovery-1". Null or fully stripped input uses "stage".
        Dim normalized As String = Text.RegularExpressions.Regex.Replace(If(stageConversationKey, "stage"),
                                                                         "[^a-zA-Z0-9:_-]+",
                                                                         "-").Trim("-"c)
        If String.IsNullOrWhiteSpace(normalized) Then
            normalized = "stage"
        End If

        Return $"pellania:reportbuilder:v2:{normalized}"
    End Function

    ''' <summary>
    ''' Builds the schema format name: runs of anything but letters and digits become one
    ''' underscore, edge underscores are trimmed and the result is lowercased. For example, "Intent
    ''' Recovery Agent" gives "intent_recovery_agent", and input that strips to nothing gives
    ''' "report_builder_stage".
    ''' </summary>
    Private Shared Function NormalizeSchemaName(stageName As String) As String
        Dim normalized As String = Text.RegularExpressions.Regex.Replace(If(stageName, "stage"),
                                                                         "[^a-zA-Z0-9]+",
                                                                         "_").Trim("_"c).ToLowerInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return "report_builder_stage"
        End If

        Return normalized
    End Function

End Class

''' <summary>
''' Fixes the stage name, conversation key, bootstrap prompt and continuation settings for the two
''' intent stages, and hands each call to its own invoker.
''' </summary>
Friend NotInheritable Class ReportBuilderIntentRouter

    Private ReadOnly _invoker As ReportBuilderAgentInvoker

    ''' <summary>
    ''' Both arguments go straight to the invoker, which substitutes defaults for Nothing.
    ''' </summary>
    Friend Sub New(agentClient As IReportBuilderAgentClient,
                   turnStateStore As IReportBuilderTurnStateStore)
        _invoker = New ReportBuilderAgentInvoker(agentClient, turnStateStore)
    End Sub

    ''' <summary>
    ''' Intent routing continues the "intent" conversation and stores the reply. With
    ''' repairPendingUnboundedIntent, the repair prompt replaces the intent prompt, but because
    ''' bootstrap text is sent only on a fresh conversation, the swap takes effect only when no
    ''' previous intent response id is stored.
    ''' </summary>
    Friend Function RouteAsync(chatId As String,
                               model As String,
                               inputText As String,
                               schema As JsonObject,
                               cancellationToken As Threading.CancellationToken,
                               Optional repairPendingUnboundedIntent As Boolean = False) As Task(Of AgentInvocationResult(Of IntentAgentPayload))
        Return _invoker.InvokeAsync(Of IntentAgentPayload)(chatId,
                                                            "Intent Agent",
                                                            "intent",
                                                            model,
                                                            If(repairPendingUnboundedIntent,
                                                               ReportBuilderPromptCatalog.PendingUnboundedIntentRepairAgent(),
                                                               ReportBuilderPromptCatalog.IntentAgent()),
                                                            inputText,
                                                            schema,
                                                            cancellationToken,
                                                            True,
                                                            True)
    End Function

    ''' <summary>
    ''' Recovery neither reads nor writes a stored response id and asks for an unstored response.
    ''' Each recovery call therefore starts fresh with the full bootstrap prompt and leaves the
    ''' "intent" conversation state untouched.
    ''' </summary>
    Friend Function RecoverAsync(chatId As String,
                                 model As String,
                                 inputText As String,
                                 schema As JsonObject,
                                 cancellationToken As Threading.CancellationToken) As Task(Of AgentInvocationResult(Of IntentRecoveryAgentPayload))
        Return _invoker.InvokeAsync(Of IntentRecoveryAgentPayload)(chatId,
                                                                    "Intent Recovery Agent",
                                                                    "intent-recovery",
                                                                    model,
                                                                    ReportBuilderPromptCatalog.IntentRecoveryAgent(),
                                                                    inputText,
                                                                    schema,
                                                                    cancellationToken,
                                                                    False,
                                                                    False)
    End Function

End Class
