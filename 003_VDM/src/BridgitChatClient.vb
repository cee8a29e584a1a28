''' <summary>Sizes of Bridgit chat messages as the provider counts them, roughly.</summary>
Friend Module BridgitChatClient

    ''' <summary>About four characters per token, rounded up, over the message text and any data it carries.</summary>
    Friend Function EstimateMessageTokens(message As Microsoft.Extensions.AI.ChatMessage) As Integer
        If message Is Nothing Then Return 0
        Dim characters As Long = 0
        For Each content In If(message.Contents, New List(Of Microsoft.Extensions.AI.AIContent)())
            Dim text = TryCast(content, Microsoft.Extensions.AI.TextContent)
            If text IsNot Nothing Then
                characters += If(text.Text, "").Length
            Else
                Dim data = TryCast(content, Microsoft.Extensions.AI.DataContent)
                If data IsNot Nothing Then characters += CLng(Math.Ceiling(data.Data.Length / 3.0R)) * 4
            End If
        Next
        Return CInt(Math.Min(Integer.MaxValue, Math.Ceiling(characters / 4.0R)))
    End Function

End Module
