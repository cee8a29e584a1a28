' Sends a one-off text query to the configured AI provider and returns the answer as a
' BackendAIInMemoryTextResult. Each provider path puts the input items into that provider's
' request field of the body, sends the request and parses the text and code-interpreter details.
' The OpenAI-style and Claude paths also attach a copy of the code-interpreter tool when
' Functions.IsInitialized() is true. All paths share the current conversation's history storage.
' If that history starts empty, the prompt is seeded into it and cleared again afterwards. Each
' path also compares the container id in the response with the id it read before the call.
' ReadRestErrorBody turns a JSON error body into an exception message.
Imports System.Text.Json
Imports System.Text.Json.Nodes

Namespace VDM.Classes.Backend

Module BackendAIInMemoryQueryService
    ''' <summary>
    ''' Returns Nothing for non-JSON text or for JSON without a usable error.message string. It
    ''' throws ApplicationException for blank input, and throws one carrying the trimmed message
    ''' otherwise. For example, {"error":{"message":" quota "}} throws "quota".
    ''' </summary>
    Private Function ReadRestErrorBody(ByVal rawResponse As String) As String
        If String.IsNullOrWhiteSpace(rawResponse) Then
            Throw New ApplicationException("No answer received.")
        End If

        Dim trimmedResponse As String = rawResponse.Trim()
        ' Only text that starts with { or [ is parsed, so a plain-text or HTML error page returns
        ' Nothing without a parse attempt.
        If Not trimmedResponse.StartsWith("{", StringComparison.Ordinal) AndAlso Not trimmedResponse.StartsWith("[", StringComparison.Ordinal) Then
            Return Nothing
        End If

        Try
            Using document = JsonDocument.Parse(rawResponse)
                Dim root As JsonElement = document.RootElement
                ' A top-level array passes the prefix check but is not inspected, so it falls
                ' through to Nothing.
                If root.ValueKind = JsonValueKind.Object Then
                    Dim errorElement As JsonElement = Nothing
                    If root.TryGetProperty("error", errorElement) Then
                        Dim messageElement As JsonElement = Nothing
                        If errorElement.ValueKind = JsonValueKind.Object AndAlso errorElement.TryGetProperty("message", messageElement) AndAlso messageElement.ValueKind = JsonValueKind.String Then
                            Dim message As String = messageElement.GetString()
                            If Not String.IsNullOrWhiteSpace(message) Then
                                Throw New ApplicationException(message.Trim())
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As ApplicationException
            ' Rethrows the message exception raised above so that the bare Catch below does not
            ' swallow it. That Catch only absorbs parse failures on malformed JSON, which then
            ' return Nothing.
            Throw
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the path from objInitialization.AI_Provider: Foundry and OpenAI share one path, and
    ''' any other value throws. apiKey defaults to "", and each path uses that default to decide how
    ''' it handles the container id.
    ''' </summary>
    Public Async Function RunTextQueryAsync(ByVal body As JsonNode, ByVal inputItems As List(Of JsonNode), ByVal codeInterpreterItem As JsonNode, Optional ByVal apiKey As String = "") As Task(Of BackendAIInMemoryTextResult)
        If objInitialization.AI_Provider = objInitialization.AIProviders.Foundry OrElse objInitialization.AI_Provider = objInitialization.AIProviders.OpenAI Then
            Return Await RunOpenAITextQueryAsync(body, inputItems, codeInterpreterItem, apiKey)
        End If
        If objInitialization.AI_Provider = objInitialization.AIProviders.Claude Then
            Return Await RunClaudeTextQueryAsync(body, inputItems, codeInterpreterItem, apiKey)
        End If
        If objInitialization.AI_Provider = objInitialization.AIProviders.Gemini Then
            Return Await RunGeminiTextQueryAsync(body, inputItems, codeInterpreterItem, apiKey)
        End If

        Throw New ApplicationException("No AI provider configured.")
    End Function

    Private Async Function RunOpenAITextQueryAsync(ByVal body As JsonNode, ByVal inputItems As List(Of JsonNode), ByVal codeInterpreterItem As JsonNode, ByVal apiKey As String) As Task(Of BackendAIInMemoryTextResult)
        Dim addedTemporaryHistory As Boolean = False
        ' Read before the request so that HasNewCodeInterpreterContainerId can later tell whether
        ' the response brought a different container id.
        Dim baselineContainerId As String = BackendAIHistoryService.GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId
        Dim result As New BackendAIInMemoryTextResult()

        Try
            ' The flag makes the Finally block clear the history again, so a conversation that
            ' started empty ends empty even if the request throws.
            If BackendAIHistoryService.GetHistoryStorageForCurrentConversation().History.Count = 0 Then
                BackendAIHistoryService.AddOpenAITextMessagesToHistory(inputItems)
                addedTemporaryHistory = True
            End If

            ' Indexer assignment replaces any "input" value already in the body.
            body.AsObject()("input") = BackendAIHistoryService.BuildOpenAIInputArray(inputItems)

            If Functions.IsInitialized() Then
                Dim codeInterpreterContainer As JsonNode = BackendAIHistoryService.GetOpenAICodeInterpreterContainer(objInitialization.AI_Model)
                ' Cloned by a JSON round trip so that the caller's codeInterpreterItem is not
                ' changed. A JsonNode can have only one parent, so adding the original to body
                ' would also tie it to this request.
                Dim codeInterpreterClone As JsonNode = JsonNode.Parse(codeInterpreterItem.ToJsonString())

                BackendAIHistoryService.AddOpenAICodeInterpreterContainer(codeInterpreterClone, objInitialization.AI_Model)
                ' JsonObject.Add throws if body already has a "tools" key.
                body.AsObject().Add("tools", codeInterpreterClone)
            End If

            Dim json As String = Await BackendAIRequestService.SendOpenAIRequest(body, apiKey)
            ' The two result properties are passed as arguments. If the parser declares them
            ' ByRef, VB copies the written values back into the properties after the call.
            Dim extractedText As String = _
                BackendAIResponseParser.ExtractAsssistantResponse(json, result.CodeInterpreterUsed, result.CodeInterpreterStatus)

            result.Text = extractedText

            ' And does not short-circuit, so the container check runs even when a key is given.
            ' With the default key and no new id, the stored id is cleared and the result's id
            ' stays empty. Otherwise the result copies the stored id, which may still be the
            ' baseline.
            If apiKey = "" And Not BackendAIResponseParser.HasNewCodeInterpreterContainerId(json, baselineContainerId) Then
                BackendAIHistoryService.ClearCodeInterpreterContainerIdForCurrentConversation()
            Else
                result.CodeInterpreterContainerId = BackendAIHistoryService.GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId
            End If

            Return result
        Finally
            ' Runs on both success and exception, undoing only history that this call added.
            If addedTemporaryHistory Then
                BackendAIHistoryService.ClearCurrentConversationHistory()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Follows the OpenAI path, but writes "messages", wraps the tool in an array and adds a beta
    ''' header to the shared HTTP client.
    ''' </summary>
    Private Async Function RunClaudeTextQueryAsync(ByVal body As JsonNode, ByVal inputItems As List(Of JsonNode), ByVal codeInterpreterItem As JsonNode, ByVal apiKey As String) As Task(Of BackendAIInMemoryTextResult)
        Dim addedTemporaryHistory As Boolean = False
        Dim baselineContainerId As String = BackendAIHistoryService.GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId
        Dim result As New BackendAIInMemoryTextResult()

        Try
            If BackendAIHistoryService.GetHistoryStorageForCurrentConversation().History.Count = 0 Then
                BackendAIHistoryService.AddClaudePromptToHistory(inputItems)
                addedTemporaryHistory = True
            End If

            body.AsObject()("messages") = BackendAIHistoryService.BuildClaudeInputArray(inputItems)

            If Functions.IsInitialized() Then
                Dim codeInterpreterContainer As JsonNode = BackendAIHistoryService.GetClaudeCodeInterpreterContainer()
                Dim tool As JsonNode = JsonNode.Parse(codeInterpreterItem.ToJsonString())
                Dim betaResult As String
                Dim apiHeader As String

                BackendAIHistoryService.AddClaudeCodeInterpreterContainer(tool)

                ' body must carry a "betas" string; if the key is missing, body("betas") is
                ' Nothing and this line throws.
                betaResult = body("betas").GetValue(Of String)()
                ' Unlike the OpenAI path, the cloned tool is wrapped in a one-element JsonArray.
                body.AsObject().Add("tools", New JsonArray(tool))

                ' The existing values are joined, so the check below is a substring test: with
                ' "a,b" already present, "b" is not added again. The value is set on the shared
                ' client's default headers, so it stays on every later request made through that
                ' client.
                apiHeader = String.Join(",", ApiClient_VDM.API_Client_VDM.DefaultRequestHeaders.GetValues("anthropic-beta"))
                ' The value is added only when the existing header values do not already
                ' contain it, so repeated calls do not stack duplicates.
                If Not apiHeader.Contains(betaResult) Then
                    ApiClient_VDM.API_Client_VDM.DefaultRequestHeaders.Add("anthropic-beta", betaResult)
                End If
            End If

            Dim json As String = Await BackendAIRequestService.SendClaudeRequest(body, apiKey)
            ' Same ByRef copy-back behaviour as in the OpenAI path for the usage flag and status.
            result.Text = BackendAIResponseParser.ExtractCLaudeAsssistantResponse(json, result.CodeInterpreterUsed, result.CodeInterpreterStatus)

            ' Same container-id decision as the OpenAI path, based on the baseline read at entry.
            If apiKey = "" And Not BackendAIResponseParser.HasNewCodeInterpreterContainerId(json, baselineContainerId) Then
                BackendAIHistoryService.ClearCodeInterpreterContainerIdForCurrentConversation()
            Else
                result.CodeInterpreterContainerId = BackendAIHistoryService.GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId
            End If

            Return result
        Finally
            If addedTemporaryHistory Then
                BackendAIHistoryService.ClearCurrentConversationHistory()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes "contents" and never attaches a tool or header, yet still runs the same container-id
    ''' check on the response.
    ''' </summary>
    Private Async Function RunGeminiTextQueryAsync(ByVal body As JsonNode, ByVal inputItems As List(Of JsonNode), ByVal codeInterpreterItem As JsonNode, ByVal apiKey As String) As Task(Of BackendAIInMemoryTextResult)
        Dim addedTemporaryHistory As Boolean = False
        Dim baselineContainerId As String = BackendAIHistoryService.GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId
        Dim result As New BackendAIInMemoryTextResult()

        Try
            If BackendAIHistoryService.GetHistoryStorageForCurrentConversation().History.Count = 0 Then
                BackendAIHistoryService.AddGeminiPromptToHistory(inputItems)
                addedTemporaryHistory = True
            End If

            body.AsObject()("contents") = BackendAIHistoryService.BuildGeminiInputArray(inputItems)

            Dim json As String = Await BackendAIRequestService.SendGeminiRequest(body, apiKey)
            result.Text = BackendAIResponseParser.ExtractGeminiTextResponse(json, result.CodeInterpreterUsed, result.CodeInterpreterStatus)

            ' Clears the stored id when the default key is used and the response brings no new id;
            ' otherwise it reports the stored id.
            If apiKey = "" And Not BackendAIResponseParser.HasNewCodeInterpreterContainerId(json, baselineContainerId) Then
                BackendAIHistoryService.ClearCodeInterpreterContainerIdForCurrentConversation()
            Else
                result.CodeInterpreterContainerId = BackendAIHistoryService.GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId
            End If

            Return result
        Finally
            ' Removes the prompt seeded at entry, so an empty conversation stays empty after a
            ' Gemini call.
            If addedTemporaryHistory Then
                BackendAIHistoryService.ClearCurrentConversationHistory()
            End If
        End Try
    End Function
End Module

End Namespace
