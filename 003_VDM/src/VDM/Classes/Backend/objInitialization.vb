Namespace VDM.Classes.Backend

''' <summary>
''' The AI provider and model the backend queries use, read from the Bridgit settings: the provider
''' follows the API base URL's host (anthropic -> Claude, googleapis -> Gemini, azure/foundry ->
''' Foundry, anything else OpenAI).
''' </summary>
Module objInitialization
    Public Enum AIProviders
        OpenAI
        Foundry
        Claude
        Gemini
    End Enum

    Public ReadOnly Property AI_Provider As AIProviders
        Get
            Dim baseUrl = If(GlobalVars.VDMSettings?.Bridgit_ApiBaseUrl, "").ToLowerInvariant()
            If baseUrl.Contains("anthropic") Then Return AIProviders.Claude
            If baseUrl.Contains("googleapis") OrElse baseUrl.Contains("generativelanguage") Then Return AIProviders.Gemini
            If baseUrl.Contains("azure") OrElse baseUrl.Contains("foundry") Then Return AIProviders.Foundry
            Return AIProviders.OpenAI
        End Get
    End Property

    Public ReadOnly Property AI_Model As String
        Get
            Return GlobalVars.VDMSettings.Bridgit_AnalysisModel
        End Get
    End Property
End Module

End Namespace
