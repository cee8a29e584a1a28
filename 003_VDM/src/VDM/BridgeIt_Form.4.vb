' Sends a chat prompt to an OpenAI-style responses endpoint and turns the reply into display text
' and citation links. GetOpenAIReplyAsync builds an authorized client and posts the request with
' web search enabled. It stores previousResponseId after each call, so later turns continue the
' same conversation chain. The send button drives SendChatMessageAsync, which runs AskChatGPT off
' the UI thread and appends the turn to the chat history. Under Option Compare Text, every string
' = test here ignores case.
Option Compare Text

Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports VDM.BridgitChat.ChatBubble

Namespace VDM
Partial Public Class BridgeIt_Form
    Private Async Function GetOpenAIReplyAsync(ByVal instructions As String) As Task(Of (String, List(Of ReferenceLink)))
        '---OpenAI ---
        Dim apiKey As String = ""

        ' The stored key is decrypted with a machine-name-based passphrase for every provider
        ' except DeepSeek, whose key is used as stored; "deepseek" in any case also matches.
        If Not Me.AISettings.Name = "DeepSeek" Then
            apiKey = efundSvc.DSCryptoService.DecryptString(Me.AISettings.APIKey, Environment.MachineName & "BRIDGEit")
        Else
            apiKey = Me.AISettings.APIKey
        End If

        ' A fresh client is built on each call, so the bearer and JSON Accept headers are added to
        ' an empty header set.
        Me.openAIClient = New HttpClient With {
                    .BaseAddress = New Uri(GlobalVars.VDMSettings.Bridgit_ApiBaseUrl)
                }
        Me.openAIClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", apiKey)
        Me.openAIClient.DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))

        Dim request = New Dictionary(Of String, Object) From {
                {"model", Me.AISettings.model},
                {"input", Me.AISettings.Content},
                {"instructions", instructions},
                {"max_output_tokens", Me.AISettings.max_tokens},
                {"tools", New Object() {New Dictionary(Of String, Object) From {{"type", "web_search_preview"}}}}
            }

        ' Sent only when an earlier call stored an id, so the first turn starts a chain and later
        ' turns extend it.
        If Not String.IsNullOrEmpty(Me.previousResponseId) Then request("previous_response_id") = Me.previousResponseId

        Dim requestJson = JsonConvert.SerializeObject(request)
        Dim requestContent = New StringContent(requestJson, Encoding.UTF8, "application/json")
        Dim response = Await Me.openAIClient.PostAsync("v1/responses", requestContent)

        Dim responseBody = Await response.Content.ReadAsStringAsync()

        Dim responseJson = JObject.Parse(responseBody)

        ' A missing id stores Nothing, so the next call starts a new chain.
        Me.previousResponseId = responseJson("id")?.ToString()
        Dim output = responseJson("output")

        ' True only when output is non-empty and every item has a "type". A second request then
        ' continues the same response chain; the answer's output is kept.
        Dim hasTypedOutput As Boolean = (output IsNot Nothing AndAlso output.HasValues AndAlso output.All(Function(token As JToken) token("type") IsNot Nothing))

        If Equals(hasTypedOutput, True) Then
            Dim titleRequest = New Dictionary(Of String, Object) From {
                {"model", Me.AISettings.model},
                {"input", "Generate a title in less than 80 characters"},
                {"previous_response_id", Me.previousResponseId}
            }

            Dim titleJson = JsonConvert.SerializeObject(titleRequest)
            Dim titleContent = New StringContent(titleJson, Encoding.UTF8, "application/json")
            Dim titleResponse = Await Me.openAIClient.PostAsync("v1/responses", titleContent)

            Dim titleBody = Await titleResponse.Content.ReadAsStringAsync()
            Dim titleResponseJson = JObject.Parse(titleBody)

            ' The title reply's text is never read; only its id replaces previousResponseId, so
            ' the next turn chains from the title exchange.
            Me.previousResponseId = titleResponseJson("id")?.ToString()
        End If

        Dim reply As String = "no reply"
        If output IsNot Nothing AndAlso output.HasValues Then
            ' Only the first "message" item counts: the loop exits after it even when its first
            ' content part has no text, which leaves "no reply".
            For Each item In output
                Dim itemType = item("type")?.ToString()
                If itemType = "message" Then
                    Dim content = item("content")

                    If content IsNot Nothing AndAlso content.HasValues Then
                        Dim text = content(0)?("text")?.ToString()
                        If Not String.IsNullOrEmpty(text) Then
                            reply = text
                        End If
                    End If

                    Exit For
                End If
            Next

            ' Empty output skips this block and returns "no reply" unchanged. Non-empty output
            ' without usable text returns the output JSON for debugging.
            If reply = "no reply" Then
                reply = String.Format("No reply.<br/><Br/>[DEBUG:]<br/>output: {0}", output)
            End If
        End If

        Dim links As New List(Of ReferenceLink)

        ' The lazy groups keep citations apart. For example, "〖Guide†source〗(a) and
        ' 〖Spec†source〗(b)" gives two links, Guide→a and Spec→b. The markers stay in the reply
        ' text.
        Dim sourceRegex As New Regex("〖(.*?)†source〗\((.*?)\)", RegexOptions.IgnoreCase)
        For Each sourceMatch As Match In sourceRegex.Matches(reply)
            Dim link As New ReferenceLink With {
                .Title = sourceMatch.Groups(1).Value,
                .Url = sourceMatch.Groups(2).Value
            }
            links.Add(link)
        Next

        Return New ValueTuple(Of String, List(Of ReferenceLink))(reply, links)
    End Function

    Private Async Sub OnSendChatRequested(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSendInput.Click
        Await Me.SendChatMessageAsync()
    End Sub

    ''' <summary>Sends the typed prompt through AskChatGPT (with the chosen disposition) and records the turn in the chat history.</summary>
    Private Async Function SendChatMessageAsync() As Task
        Dim prompt As String = TxtUserInput.Text.Trim()
        ' An empty or whitespace-only prompt returns before the button is disabled.
        If prompt = "" Then Return
        BtnSendInput.Enabled = False
        Try
            ' AskChatGPT runs on a pool thread so the form stays responsive; only Item1, the text,
            ' is kept.
            Dim reply = Await Task.Run(Function() AskChatGPT(prompt))
            ' The input is cleared only after a reply arrives, so a failed call leaves the prompt
            ' for resending.
            TxtUserInput.Text = ""
            ' The new entry's ID is one above the current GetChatID value.
            AddToMessageList(New BridgitChat With {.Prompt = prompt, .ID = GetChatID() + 1, .Response = reply.Item1})
            RefreshChatHistoryDatatable()
        Finally
            ' Re-enables the button even when the request throws.
            BtnSendInput.Enabled = True
        End Try
    End Function
End Class
End Namespace
