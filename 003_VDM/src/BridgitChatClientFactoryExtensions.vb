Friend Module BridgitChatClientFactoryExtensions

    ''' <summary>
    ''' The client a chat uses for its whole life: designer chats get the designer client with the
    ''' chat's connection timeout when the factory offers one; every client carries the chat's
    ''' reasoning settings.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Friend Function CreateSealedClient(factory As IBridgitChatClientFactory, apiKey As String, model As String, settings As BridgeitSettings) As Microsoft.Extensions.AI.IChatClient
        Dim chatType = If(settings Is Nothing, BridgitChatType.Bridgit, settings.ChatType)
        Dim openAi = TryCast(factory, OpenAiBridgitChatClientFactory)
        Dim designer = chatType = BridgitChatType.FRDesigner OrElse chatType = BridgitChatType.VizDesigner
        Dim client = If(designer AndAlso openAi IsNot Nothing, openAi.CreateDesignerClient(model, apiKey, settings.Timeout), factory.CreateClient(model, apiKey))
        Return New BridgitReasoningChatClient(client, model, chatType)
    End Function

End Module
