' Generates a system card by sending one prompt to the OpenAI Responses endpoint and returning the
' text it produces. GenerateSystemCardAsync picks the model, trims an oversized prompt from the
' middle, and builds the payload. SendJsonAsync and CreateRequest perform the authenticated POST,
' turning any non-success status into an InvalidOperationException. A context-window failure
' becomes an explanatory string instead of an error, and the reply text is taken from output_text
' or else gathered from the output content items.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json.Nodes

Public Class OpenAISystemCardService
    ''' <summary>
    ''' Built by plain concatenation, so the base URL setting needs a trailing slash for "v1/" to
    ''' become its own path segment.
    ''' </summary>
    Private Shared ReadOnly OpenAiApiBase As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/"
    Private Const MaxSystemCardPromptCharacters As Integer = 120000
    ''' <summary>
    ''' One client per service instance; the five-minute timeout allows for long generations.
    ''' </summary>
    Private ReadOnly _httpClient As HttpClient = New HttpClient With {.Timeout = TimeSpan.FromMinutes(5)}

    Public Async Function GenerateSystemCardAsync(prompt As String, cancellationToken As Threading.CancellationToken) As Task(Of String)
        If String.IsNullOrWhiteSpace(prompt) Then Throw New InvalidOperationException("A system card prompt is required.")

        Dim model As String = BridgitModelResolver.ResolveModel(BridgitChatType.ReportBuilder)
        ' Falls back to a fixed model name when the resolver returns nothing for the report
        ' builder chat type.
        If String.IsNullOrWhiteSpace(model) Then model = "gpt-5.4"
        Dim promptText As String = TrimPromptSection(prompt, MaxSystemCardPromptCharacters, "System card source prompt")

        Dim requestPayload As New JsonObject From {
            {"model", model},
            {"input", promptText}
        }
        ' Lets the shared compaction settings add their fields to the payload before it is sent.
        BridgitCompactionSettings.ApplyToJsonObject(requestPayload)
        Dim response As JsonObject = Nothing
        Try
            response = Await SendJsonAsync(HttpMethod.Post, "responses", requestPayload, cancellationToken).ConfigureAwait(False)
        Catch ex As InvalidOperationException When IsContextWindowError(ex)
            Return "System card generation was skipped because the source content exceeded the selected model context window. Reduce the source content or use a larger-context model before regenerating this card."
        End Try

        ' The flat output_text field is preferred, and the output array is walked only when it is
        ' missing or blank.
        Dim outputText As String = GetStringValue(response, "output_text")
        If Not String.IsNullOrWhiteSpace(outputText) Then Return outputText.Trim()

        Dim output As JsonArray = TryCast(response("output"), JsonArray)
        If output IsNot Nothing Then
            Dim textBuilder As New StringBuilder()
            ' Non-object entries and items without a content array are skipped, and each non-blank
            ' text part is trimmed and separated from the previous one by a line break.
            For Each item As JsonObject In output.OfType(Of JsonObject)()
                Dim contentArray As JsonArray = TryCast(item("content"), JsonArray)
                If contentArray Is Nothing Then Continue For
                For Each content As JsonObject In contentArray.OfType(Of JsonObject)()
                    Dim text As String = GetStringValue(content, "text")
                    If Not String.IsNullOrWhiteSpace(text) Then
                        If textBuilder.Length > 0 Then textBuilder.AppendLine()
                        textBuilder.Append(text.Trim())
                    End If
                Next
            Next
            If textBuilder.Length > 0 Then Return textBuilder.ToString().Trim()
        End If

        ' Also reached when the reply body was not a JSON object, since SendJsonAsync returns an
        ' empty object then.
        Throw New InvalidOperationException("OpenAI did not return any system card text.")
    End Function

    Private Async Function SendJsonAsync(method As HttpMethod, relativePath As String, payload As JsonNode, cancellationToken As Threading.CancellationToken) As Task(Of JsonObject)
        Using request As HttpRequestMessage = CreateRequest(method, relativePath)
            If payload IsNot Nothing Then
                request.Content = New StringContent(payload.ToJsonString(), Encoding.UTF8, "application/json")
            End If
            Using response As HttpResponseMessage = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)
                Dim content As String = Await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)
                If Not response.IsSuccessStatusCode Then
                    ' The status code, reason and response body go into the message, which is what
                    ' IsContextWindowError later searches.
                    Throw New InvalidOperationException($"OpenAI request failed: {CInt(response.StatusCode)} {response.ReasonPhrase}. {content}")
                End If
                Dim parsed As JsonNode = JsonNode.Parse(content)
                Return If(TryCast(parsed, JsonObject), New JsonObject())
            End Using
        End Using
    End Function

    Private Function CreateRequest(method As HttpMethod, relativePath As String) As HttpRequestMessage
        Dim apiKey As String = ResolveApiKey()
        If String.IsNullOrWhiteSpace(apiKey) Then Throw New InvalidOperationException("Add an OpenAI API key in VDM Settings under Bridgit AI before generating a system card.")
        ' Because the base ends in "v1/", the relative path is appended, e.g. "responses" gives
        ' .../v1/responses.
        Dim request As New HttpRequestMessage(method, New Uri(New Uri(OpenAiApiBase), relativePath))
        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", apiKey)
        Return request
    End Function

    Private Shared Function ResolveApiKey() As String
        ' A key stored in settings wins over the OPENAI_API_KEY environment variable; the result
        ' may be Nothing, which CreateRequest rejects.
        If Not String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.Bridgit_APIKey) Then Return GlobalVars.VDMSettings.Bridgit_APIKey
        Return Environment.GetEnvironmentVariable("OPENAI_API_KEY")
    End Function

    Private Shared Function GetStringValue(json As JsonObject, propertyName As String) As String
        ' Returns "" for a missing or null property, and the Catch also returns "" when the value
        ' is not a string.
        If json Is Nothing OrElse json(propertyName) Is Nothing Then Return ""
        Try
            Return json(propertyName).GetValue(Of String)()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Keeps the first and last halves and replaces the middle with a marker, e.g. 150000
    ''' characters with a 120000 limit keeps 60000 at each end and reports 30000 omitted; the marker
    ''' makes the result slightly longer than the limit.
    ''' </summary>
    Private Shared Function TrimPromptSection(value As String, maxCharacters As Integer, label As String) As String
        Dim text As String = If(value, "").Trim()
        ' A limit of zero or less turns trimming off.
        If maxCharacters <= 0 OrElse text.Length <= maxCharacters Then Return text
        Dim headLength As Integer = Math.Max(0, maxCharacters \ 2)
        Dim tailLength As Integer = Math.Max(0, maxCharacters - headLength)
        Dim omitted As Integer = text.Length - headLength - tailLength
        Return text.Substring(0, headLength) &
               vbCrLf & $"<!-- {label} truncated for OpenAI prompt size; omitted {omitted} characters from the middle. -->" & vbCrLf &
               text.Substring(text.Length - tailLength)
    End Function

    Private Shared Function IsContextWindowError(ex As Exception) As Boolean
        Dim message As String = If(ex?.Message, "")
        ' Matches either the readable error wording or the error code, ignoring case.
        Return message.IndexOf("exceeds the context window", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf("context_length_exceeded", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

End Class
