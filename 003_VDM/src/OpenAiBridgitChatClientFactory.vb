' Builds chat clients that call the OpenAI Responses API at the configured Bridgit base URL with
' "v1" appended, passing the given key and the trimmed model name. CreateClient uses a fixed
' two-hour network timeout and the library's default retry behaviour. CreateDesignerClient takes a
' caller-supplied timeout, turns retries off and adds a diagnostics policy to the pipeline. The
' context-window lookup knows no sizes.
Imports System
Imports System.ClientModel
Imports System.ClientModel.Primitives
Imports Microsoft.Extensions.AI
Imports OpenAI

''' <summary>
''' Creates OpenAI Responses clients for Bridgit's designer planning path.
''' </summary>
Public NotInheritable Class OpenAiBridgitChatClientFactory
    Implements IBridgitChatClientFactory

    Private Const DefaultNetworkTimeoutMinutes As Integer = 120

    Public Function CreateClient(model As String, apiKey As String) As IChatClient Implements IBridgitChatClientFactory.CreateClient
        ' "v1" is concatenated straight onto the base URL, so the configured value must already
        ' end in a path separator for the endpoint to form.
        Dim options As New OpenAIClientOptions() With {
            .Endpoint = New Uri(GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1"),
            .NetworkTimeout = TimeSpan.FromMinutes(DefaultNetworkTimeoutMinutes)
        }
        Return New OpenAIClient(New ApiKeyCredential(apiKey), options _
            ).GetResponsesClient(
        ).AsIChatClient(model.Trim())
    End Function

    Public Function TryGetContextWindowTokenCount(model As String) As Long? Implements IBridgitChatClientFactory.TryGetContextWindowTokenCount
        ' No model has a known window here, so callers always get Nothing.
        Return Nothing
    End Function

    Friend Function CreateDesignerClient(model As String, apiKey As String, connectionTimeoutMinutes As Integer) As IChatClient
        ' The timeout is clamped to at least one minute, so 0 or -5 becomes one minute.
        Dim options As New OpenAIClientOptions() With {
            .Endpoint = New Uri(GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1"),
            .NetworkTimeout = TimeSpan.FromMinutes(Math.Max(1, connectionTimeoutMinutes)),
            .RetryPolicy = New ClientRetryPolicy(maxRetries:=0)
        }
        ' PerTry runs the policy on each transport attempt; with zero retries that is once per
        ' request.
        options.AddPolicy(New DesignerTransportDiagnostics(), PipelinePosition.PerTry)
        Return New OpenAIClient(New ApiKeyCredential(apiKey), options _
            ).GetResponsesClient(
        ).AsIChatClient(model.Trim())
    End Function

End Class
