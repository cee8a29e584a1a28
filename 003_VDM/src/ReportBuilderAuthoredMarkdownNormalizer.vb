Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.AI

''' <summary>
''' Tidies the markdown the agents author before a reply leaves the Report Builder: line ends are
''' made uniform, trailing spaces and runs of blank lines are dropped, and a code fence left open
''' is closed so the rest of the chat does not render as code. A reply that carries the JSON
''' contract has its answer and explanation tidied and keeps every other field as it was.
''' </summary>
Friend NotInheritable Class ReportBuilderAuthoredMarkdownNormalizer
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeChatResponse(response As ChatResponse) As ChatResponse
        If response Is Nothing Then Return Nothing
        For Each message As ChatMessage In response.Messages
            For Each content As TextContent In message.Contents.OfType(Of TextContent)()
                content.Text = NormalizeReplyText(content.Text)
            Next
        Next
        Return response
    End Function

    Private Shared Function NormalizeReplyText(value As String) As String
        Dim text = If(value, "").Trim()
        If text.StartsWith("{") Then
            Dim contract As JsonObject = Nothing
            Try
                contract = TryCast(JsonNode.Parse(text), JsonObject)
            Catch ex As Text.Json.JsonException
                contract = Nothing
            End Try
            If contract IsNot Nothing Then
                For Each name In {"answer", "explanation"}
                    Dim field = TryCast(contract(name), JsonValue)
                    Dim fieldText As String = Nothing
                    If field IsNot Nothing AndAlso field.TryGetValue(fieldText) Then contract(name) = NormalizeMarkdown(fieldText)
                Next
                Return contract.ToJsonString()
            End If
        End If
        Return NormalizeMarkdown(value)
    End Function

    Friend Shared Function NormalizeMarkdown(value As String) As String
        If String.IsNullOrEmpty(value) Then Return If(value, "")
        Dim text = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        text = Regex.Replace(text, "[ \t]+(?=\n)", "")
        text = Regex.Replace(text, "\n{3,}", vbLf & vbLf).Trim()
        If Regex.Matches(text, "^\s*```", RegexOptions.Multiline).Count Mod 2 = 1 Then text &= vbLf & "```"
        Return text.Replace(vbLf, vbCrLf)
    End Function
End Class
