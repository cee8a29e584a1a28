Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Namespace VDM.Classes.Backend

''' <summary>
''' Sends a built request body to the configured provider through the shared client and returns
''' the response text. A failed call throws with the service's error message when the body has
''' one, otherwise with the status code.
''' </summary>
Module BackendAIRequestService

    ''' <summary>An explicit key wins; otherwise the Bridgit API key setting, then OPENAI_API_KEY.</summary>
    Friend Function ResolveApiKey(apiKey As String) As String
        If Not String.IsNullOrWhiteSpace(apiKey) Then Return apiKey.Trim()
        Dim configured = GlobalVars.VDMSettings?.Bridgit_APIKey
        If Not String.IsNullOrWhiteSpace(configured) Then Return configured.Trim()
        Return If(Environment.GetEnvironmentVariable("OPENAI_API_KEY"), "")
    End Function

    Public Function SendOpenAIRequest(body As JsonNode, apiKey As String) As Task(Of String)
        Dim request As New HttpRequestMessage(HttpMethod.Post, "v1/responses")
        request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", RequireKey(apiKey))
        Return SendAsync(request, body)
    End Function

    Public Function SendClaudeRequest(body As JsonNode, apiKey As String) As Task(Of String)
        Dim request As New HttpRequestMessage(HttpMethod.Post, "v1/messages")
        request.Headers.Add("x-api-key", RequireKey(apiKey))
        ' "betas" only steers the anthropic-beta header; it is not part of the message body.
        body.AsObject().Remove("betas")
        Return SendAsync(request, body)
    End Function

    Public Function SendGeminiRequest(body As JsonNode, apiKey As String) As Task(Of String)
        Dim request As New HttpRequestMessage(HttpMethod.Post, $"v1beta/models/{Uri.EscapeDataString(objInitialization.AI_Model)}:generateContent")
        request.Headers.Add("x-goog-api-key", RequireKey(apiKey))
        Return SendAsync(request, body)
    End Function

    Private Function RequireKey(apiKey As String) As String
        Dim key = ResolveApiKey(apiKey)
        If String.IsNullOrWhiteSpace(key) Then Throw New ApplicationException("Add an API key in VDM Settings under Bridgit AI.")
        Return key
    End Function

    Private Async Function SendAsync(request As HttpRequestMessage, body As JsonNode) As Task(Of String)
        Using request
            request.Content = New StringContent(body.ToJsonString(), Encoding.UTF8, "application/json")
            Using response = Await ApiClient_VDM.API_Client_VDM.SendAsync(request).ConfigureAwait(False)
                Dim text = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                If response.IsSuccessStatusCode Then Return text
                Throw New ApplicationException(If(ReadErrorMessage(text), $"The AI service returned {CInt(response.StatusCode)} ({response.ReasonPhrase})."))
            End Using
        End Using
    End Function

    Private Function ReadErrorMessage(text As String) As String
        Try
            Dim message = JsonNode.Parse(text)?("error")?("message")?.GetValue(Of String)()
            Return If(String.IsNullOrWhiteSpace(message), Nothing, message.Trim())
        Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException
            Return Nothing
        End Try
    End Function

End Module

End Namespace
