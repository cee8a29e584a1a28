' Chooses OpenAI model names from the global settings, either by chat type or by fixed fallback
' orders, and builds and registers the application's default chat client. Every lookup goes
' through FirstNonBlank, so configured names are trimmed and blank settings fall through to the
' next candidate.
Imports Microsoft.Extensions.AI

Public Module BridgitModelResolver

    ''' <summary>
    ''' GlobalVars.VDMSettings is dereferenced without a check and must be set first. A blank
    ''' setting falls back to the literal default. Unlisted chat types use the chat model.
    ''' </summary>
    Public Function ResolveModel(chatType As BridgitChatType) As String
        Select Case chatType
            Case BridgitChatType.Bridgit
                Return FirstNonBlank(GlobalVars.VDMSettings.Bridgit_ChatModel, "gpt-6.1-sol")
            Case BridgitChatType.ReportBuilder
                Return FirstNonBlank(GlobalVars.VDMSettings.Bridgit_QueryModel, "gpt-6.1-sol")
            Case BridgitChatType.FRDesigner
                Return FirstNonBlank(GlobalVars.VDMSettings.Bridgit_FinishedReportsDesignerModel, "gpt-6.1-sol")
            Case BridgitChatType.VizDesigner
                Return FirstNonBlank(GlobalVars.VDMSettings.Bridgit_VisualizeDesignerModel, "gpt-6.1-sol")
            Case BridgitChatType.FRViewer, BridgitChatType.VizViewer, BridgitChatType.Analysis
                Return FirstNonBlank(GlobalVars.VDMSettings.Bridgit_AnalysisModel, "gpt-6.1-sol")
            Case Else
                Return FirstNonBlank(GlobalVars.VDMSettings.Bridgit_ChatModel, "gpt-6.1-sol")
        End Select
    End Function

    Public Function ResolveModel(settings As BridgeitSettings) As String
        ' A Nothing settings object resolves as the Bridgit chat type.
        Return ResolveModel(If(settings Is Nothing, BridgitChatType.Bridgit, settings.ChatType))
    End Function

    ''' <summary>
    ''' Prefers the chat model, then analysis, query and the general model setting.
    ''' </summary>
    Public Function ResolveAnyConfiguredModel() As String
        Return FirstNonBlank(
            GlobalVars.VDMSettings.Bridgit_ChatModel,
            GlobalVars.VDMSettings.Bridgit_AnalysisModel,
            GlobalVars.VDMSettings.Bridgit_QueryModel,
            GlobalVars.VDMSettings.Bridgit_model,
            "gpt-6.1-sol")
    End Function

    ''' <summary>
    ''' Same candidates as ResolveAnyConfiguredModel, but the analysis model comes first.
    ''' </summary>
    Public Function ResolveHighCapabilityModel() As String
        Return FirstNonBlank(
            GlobalVars.VDMSettings.Bridgit_AnalysisModel,
            GlobalVars.VDMSettings.Bridgit_ChatModel,
            GlobalVars.VDMSettings.Bridgit_QueryModel,
            GlobalVars.VDMSettings.Bridgit_model,
            "gpt-6.1-sol")
    End Function

    Public Sub RegisterDefaultChatClient()
        Dim apiKey = GlobalVars.VDMSettings.Bridgit_APIKey
        Dim model = ResolveAnyConfiguredModel()
        If String.IsNullOrWhiteSpace(model) Then model = "gpt-6.1-sol"

        ' A blank API key is replaced by a placeholder string before the client is built.
        Dim key = If(String.IsNullOrWhiteSpace(apiKey), "missing-api-key", apiKey)
        ' The factory-made OpenAI client is wrapped by the reasoning client for the Bridgit chat
        ' type, and that in turn is wrapped by the tools client.
        Dim client As IChatClient =
            New ToolsChatClient(
                New BridgitReasoningChatClient(
                    New OpenAiBridgitChatClientFactory().CreateClient(model, key),
                    model,
                    BridgitChatType.Bridgit),
                key,
                Nothing,
                Nothing)

        ' Unregistering first makes the new client replace any default client from an earlier
        ' call.
        DevExpress.AIIntegration.AIExtensionsContainerDesktop.UnregisterChatClient(DevExpress.AIIntegration.AIExtensionsContainerDesktop.Default)
        DevExpress.AIIntegration.AIExtensionsContainerDesktop.RegisterChatClient(DevExpress.AIIntegration.AIExtensionsContainerDesktop.Default, client)
    End Sub

    ''' <summary>
    ''' Returns the first value that is not blank, trimmed. For example, ("  ", " m1 ", "m2") gives
    ''' "m1", and all-blank input gives "".
    ''' </summary>
    Private Function FirstNonBlank(ParamArray values() As String) As String
        If values Is Nothing Then Return ""

        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
        Next

        Return ""
    End Function

End Module
