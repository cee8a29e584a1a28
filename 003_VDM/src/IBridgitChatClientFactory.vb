' Creates Microsoft.Extensions.AI chat clients for a model and key, and looks up context sizes.
Imports Microsoft.Extensions.AI

Public Interface IBridgitChatClientFactory
    Function CreateClient(model As String, apiKey As String) As IChatClient
    Function TryGetContextWindowTokenCount(model As String) As Long?
End Interface
