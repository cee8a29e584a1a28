Imports System.Net.Http

Namespace VDM.Classes.Backend

''' <summary>
''' The one HttpClient the backend AI requests share, addressed at the Bridgit API base URL. For
''' Claude it carries the anthropic-version header and an anthropic-beta header that requests add
''' their betas to.
''' </summary>
Module ApiClient_VDM
    Private ReadOnly ClientLock As New Object()
    Private _client As HttpClient

    Public ReadOnly Property API_Client_VDM As HttpClient
        Get
            SyncLock ClientLock
                If _client Is Nothing Then
                    _client = New HttpClient() With {.BaseAddress = New Uri(GlobalVars.VDMSettings.Bridgit_ApiBaseUrl), .Timeout = TimeSpan.FromMinutes(5)}
                    If objInitialization.AI_Provider = objInitialization.AIProviders.Claude Then
                        _client.DefaultRequestHeaders.Add("anthropic-version", "2023-06-01")
                        _client.DefaultRequestHeaders.Add("anthropic-beta", "code-execution-2025-05-22")
                    End If
                End If
                Return _client
            End SyncLock
        End Get
    End Property

End Module

End Namespace
