''' <summary>
''' Turns a failed SQL run into a plain-English explanation and one follow-up request for the user,
''' carried by ReportBuilderQueryErrorAnalysisResult. AnalyzeAsync builds a prompt from the
''' connection name, user request, SQL, schema summary and database error. It posts the prompt with
''' a strict JSON schema through SendJsonAsync, takes the reply text with ExtractOutputText, and
''' deserializes it into PayloadModel. A missing key, an empty or incomplete reply, or any exception
''' inside the request-and-parse block falls back to BuildFallback, which builds both texts locally
''' from the raw error.
''' </summary>
Friend NotInheritable Class ReportBuilderQueryErrorAnalysisResult
    Public Property UserMessage As String = ""
    Public Property GuidanceRequest As String = ""
End Class

Friend NotInheritable Class ReportBuilderQueryErrorAnalysisService

    ''' <summary>
    ''' Computed once when the type is first used, so later changes to the setting are not seen.
    ''' Relative paths resolve against it by Uri rules, so the setting needs a trailing slash to
    ''' keep its last segment.
    ''' </summary>
    Private Shared ReadOnly OpenAiApiBase As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/"

    ''' <summary>
    ''' Its 3-minute timeout covers each request; a timeout throws inside AnalyzeAsync's Try and
    ''' ends in the fallback.
    ''' </summary>
    Private ReadOnly _httpClient As Net.Http.HttpClient
    Private ReadOnly _apiKey As String

    Public Sub New(apiKey As String)
        ' A null key becomes empty and whitespace is trimmed, so a blank key counts as absent in
        ' AnalyzeAsync.
        _apiKey = If(apiKey, "").Trim()
        _httpClient = New Net.Http.HttpClient() With {
            .Timeout = TimeSpan.FromMinutes(3)
        }
    End Sub

    Public Async Function AnalyzeAsync(
        connectionName As String,
        latestUserRequest As String,
        currentSql As String,
        schemaSummary As String,
        errorMessage As String,
        cancellationToken As Threading.CancellationToken
    ) As Task(Of ReportBuilderQueryErrorAnalysisResult)

        ' Without a key no request is sent; the caller gets the locally built fallback.
        If String.IsNullOrWhiteSpace(_apiKey) Then
            Return BuildFallback(errorMessage)
        End If

        Dim model = BridgitModelResolver.ResolveModel(BridgitChatType.ReportBuilder)
        ' A blank answer from the resolver is replaced by a fixed default model name.
        If String.IsNullOrWhiteSpace(model) Then
            model = "gpt-5.4"
        End If

        ' Strict schema: both string fields are required and no other properties are allowed,
        ' matching PayloadModel's two properties.
        Dim schema As New Text.Json.Nodes.JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New Text.Json.Nodes.JsonObject From {
                {"userMessage", New Text.Json.Nodes.JsonObject From {{"type", "string"}}},
                {"guidanceRequest", New Text.Json.Nodes.JsonObject From {{"type", "string"}}}
            }},
            {"required", New Text.Json.Nodes.JsonArray("userMessage", "guidanceRequest")}
        }

        ' Blank inputs become explicit placeholder lines, so every section header always has
        ' content; the connection name is inserted as given.
        Dim prompt = String.Join(vbCrLf, {
            "You analyze SQL execution failures for a local report-builder application.",
            "Explain the likely grounded cause in plain English and ask one short follow-up only if needed.",
            "Do not blame the user. Do not suggest unsafe SQL. Do not ask the user to provide schema snapshots when schema context is already present.",
            "",
            $"Connection profile: {connectionName}",
            "Latest user request:",
            If(String.IsNullOrWhiteSpace(latestUserRequest), "(not captured)", latestUserRequest.Trim()),
            "",
            "Current SQL:",
            If(String.IsNullOrWhiteSpace(currentSql), "(not available)", currentSql.Trim()),
            "",
            "Schema context:",
            If(String.IsNullOrWhiteSpace(schemaSummary), "(not available)", schemaSummary.Trim()),
            "",
            "Database error:",
            If(String.IsNullOrWhiteSpace(errorMessage), "(not available)", errorMessage.Trim())
        })

        ' Asking for json_schema output makes the reply text a JSON object shaped by the schema
        ' above.
        Dim payload As New Text.Json.Nodes.JsonObject From {
            {"model", model},
            {"input", prompt},
            {"text", New Text.Json.Nodes.JsonObject From {
                {"format", New Text.Json.Nodes.JsonObject From {
                    {"type", "json_schema"},
                    {"name", "report_builder_query_error_analysis"},
                    {"strict", True},
                    {"schema", schema}
                }}
            }}
        }

        ' Both settings are applied after the payload is complete and before it is sent, so
        ' anything they add goes out with the request.
        BridgitReasoningSettings.ApplyToJsonObject(payload, BridgitChatType.ReportBuilder)
        BridgitCompactionSettings.ApplyToJsonObject(payload)

        Try
            ' The bare Catch below also swallows cancellation, HTTP failures and JSON errors, so
            ' these return the fallback instead of propagating.
            Dim response = Await SendJsonAsync("responses", payload, cancellationToken).ConfigureAwait(False)
            Dim outputText = ExtractOutputText(response)
            If String.IsNullOrWhiteSpace(outputText) Then
                Return BuildFallback(errorMessage)
            End If

            ' Case-insensitive matching lets keys such as "UserMessage" bind to the lowercase
            ' properties.
            Dim parsed = Text.Json.JsonSerializer.Deserialize(Of PayloadModel)(
                outputText,
                New Text.Json.JsonSerializerOptions With {
                    .PropertyNameCaseInsensitive = True
                }
            )

            ' Both fields must be non-blank; if either is missing, the whole reply is dropped in
            ' favour of the fallback rather than mixed with it.
            If parsed Is Nothing OrElse
               String.IsNullOrWhiteSpace(parsed.userMessage) OrElse
               String.IsNullOrWhiteSpace(parsed.guidanceRequest) Then
                Return BuildFallback(errorMessage)
            End If

            Return New ReportBuilderQueryErrorAnalysisResult With {
                .UserMessage = parsed.userMessage.Trim(),
                .GuidanceRequest = parsed.guidanceRequest.Trim()
            }
        Catch
            Return BuildFallback(errorMessage)
        End Try
    End Function

    Private Async Function SendJsonAsync(
        relativePath As String,
        payload As Text.Json.Nodes.JsonObject,
        cancellationToken As Threading.CancellationToken
    ) As Task(Of Text.Json.Nodes.JsonObject)

        ' With a base ending in "v1/", the path "responses" resolves to ".../v1/responses".
        Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, New Uri(New Uri(OpenAiApiBase), relativePath))
            request.Headers.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", _apiKey)
            request.Content = New Net.Http.StringContent(payload.ToJsonString(),
                                                         Text.Encoding.UTF8,
                                                         "application/json")

            Using response = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)
                ' The body is read before the status check, so the failure message carries the
                ' server's error text.
                Dim responseText = Await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"OpenAI request failed: {CInt(response.StatusCode)} {response.ReasonPhrase}. {responseText}")
                End If

                ' Invalid JSON makes Parse throw; valid JSON that is not an object, such as an
                ' array, becomes Nothing and is rejected below.
                Dim json = TryCast(Text.Json.Nodes.JsonNode.Parse(responseText), Text.Json.Nodes.JsonObject)
                If json Is Nothing Then
                    Throw New InvalidOperationException("OpenAI returned an empty response.")
                End If

                Return json
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Prefers a top-level output_text string; otherwise it walks output[].content[] and returns
    ''' the first non-blank text, trimmed. For output [{content:[{text:" "}, {text:"{...}"}]}] the
    ''' blank entry is skipped and "{...}" is returned.
    ''' </summary>
    Private Shared Function ExtractOutputText(json As Text.Json.Nodes.JsonObject) As String
        If json Is Nothing Then Return ""
        If json("output_text") IsNot Nothing Then
            Try
                ' GetValue throws when the node is not a string; that is ignored and the output
                ' array is searched instead.
                Return json("output_text").GetValue(Of String)().Trim()
            Catch
            End Try
        End If

        Dim output = TryCast(json("output"), Text.Json.Nodes.JsonArray)
        If output Is Nothing Then Return ""

        For Each item In output
            Dim itemObject = TryCast(item, Text.Json.Nodes.JsonObject)
            If itemObject Is Nothing Then Continue For

            Dim content = TryCast(itemObject("content"), Text.Json.Nodes.JsonArray)
            If content Is Nothing Then Continue For

            For Each contentItem In content
                Dim contentObject = TryCast(contentItem, Text.Json.Nodes.JsonObject)
                If contentObject Is Nothing OrElse contentObject("text") Is Nothing Then Continue For
                Try
                    Dim text = contentObject("text").GetValue(Of String)()
                    If Not String.IsNullOrWhiteSpace(text) Then
                        Return text.Trim()
                    End If
                Catch
                End Try
            Next
        Next

        Return ""
    End Function

    ''' <summary>
    ''' For errorMessage "Invalid column name 'X'." the message is the generic sentence followed by
    ''' that error. For a blank or null error, only the generic sentence is used, so it is not
    ''' repeated.
    ''' </summary>
    Private Shared Function BuildFallback(errorMessage As String) As ReportBuilderQueryErrorAnalysisResult
        Dim friendlyError = If(errorMessage, "").Trim()
        If String.IsNullOrWhiteSpace(friendlyError) Then
            friendlyError = "The generated query could not run against the current connection."
        End If

        Return New ReportBuilderQueryErrorAnalysisResult With {
            .UserMessage = If(String.IsNullOrWhiteSpace(errorMessage), friendlyError, $"The generated query could not run against the current connection. {friendlyError}"),
            .GuidanceRequest = "Tell me which table, field, join, or filter should be used instead and I will revise the query."
        }
    End Function

    ''' <summary>
    ''' Lowercase names mirror the schema keys. The empty defaults apply only when a key is absent
    ''' from the reply.
    ''' </summary>
    Private NotInheritable Class PayloadModel
        Public Property userMessage As String = ""
        Public Property guidanceRequest As String = ""
    End Class

End Class
