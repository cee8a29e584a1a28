' Chooses the reasoning effort a Bridgit request should send and writes it into outgoing requests.
' BridgitReasoningSettings turns the per-chat-type setting into a lowercase effort, or Nothing
' when the model should get none, and its Apply methods stamp that effort onto raw JSON payloads.
' BridgitReasoningChatClient wraps an IChatClient and rewrites each call's options the same way,
' adding an output token cap for the two designer chat types.
Option Compare Text

Imports Microsoft.Extensions.AI
Imports Newtonsoft.Json.Linq
Imports OpenAI.Responses
Imports System.Text.Json.Nodes
Imports System.Threading

Friend Module BridgitReasoningSettings
    ''' <summary>
    ''' Any casing or padding of low, medium or high maps to its capitalized name; null, empty or
    ''' any other text falls back to Medium.
    ''' </summary>
    Friend Function Normalize(value As String) As String
        Select Case (If(value, "")).Trim().ToLowerInvariant()
            Case "low"
                Return "Low"
            Case "medium"
                Return "Medium"
            Case "high"
                Return "High"
            Case Else
                Return "Medium"
        End Select
    End Function

    ''' <summary>
    ''' Both viewer types share the analysis setting with Analysis; a missing settings object reads
    ''' as null and so ends up as medium.
    ''' </summary>
    Friend Function GetRequestedEffort(Optional chatType As BridgitChatType = BridgitChatType.Bridgit) As String
        Dim value As String

        Select Case chatType
            Case BridgitChatType.ReportBuilder
                value = GlobalVars.VDMSettings?.Bridgit_QueryReasoningEffort
            Case BridgitChatType.FRDesigner
                value = GlobalVars.VDMSettings?.Bridgit_FinishedReportsDesignerReasoningEffort
            Case BridgitChatType.VizDesigner
                value = GlobalVars.VDMSettings?.Bridgit_VisualizeDesignerReasoningEffort
            Case BridgitChatType.FRViewer,
                 BridgitChatType.VizViewer,
                 BridgitChatType.Analysis
                value = GlobalVars.VDMSettings?.Bridgit_AnalysisReasoningEffort
            Case Else
                value = GlobalVars.VDMSettings?.Bridgit_ChatReasoningEffort
        End Select

        ' Lowercased for the API value and for the "high" check in GetEffort, e.g. a stored " HIGH
        ' " becomes "High" and then "high".
        Return Normalize(value).ToLowerInvariant()
    End Function

    Friend Function GetEffort(model As String, Optional chatType As BridgitChatType = BridgitChatType.Bridgit) As String
        Dim modelName As String = (If(model, "")).Trim().ToLowerInvariant()

        ' Nothing means send no effort; chat-latest and realtime models are ruled out first, so
        ' "gpt-5-chat-latest" gets none despite starting with gpt-5.
        If modelName.EndsWith("-chat-latest", StringComparison.Ordinal) OrElse
           modelName.Contains("realtime") Then
            Return Nothing
        End If

        ' Exact names plus dash-suffixed variants are matched, so "o1-mini" passes while "o10"
        ' does not.
        If Not (modelName.StartsWith("gpt-5", StringComparison.Ordinal) OrElse
                modelName.StartsWith("gpt-6", StringComparison.Ordinal) OrElse
                modelName = "o1" OrElse
                modelName.StartsWith("o1-", StringComparison.Ordinal) OrElse
                modelName = "o3" OrElse
                modelName.StartsWith("o3-", StringComparison.Ordinal) OrElse
                modelName = "o4-mini" OrElse
                modelName.StartsWith("o4-mini-", StringComparison.Ordinal)) Then
            Return Nothing
        End If

        Dim effort As String = GetRequestedEffort(chatType)

        ' The gpt-5-pro family only gets an effort when the setting is high; with low or medium it
        ' sends none.
        If (modelName = "gpt-5-pro" OrElse modelName.StartsWith("gpt-5-pro-", StringComparison.Ordinal)) AndAlso
           effort <> "high" Then
            Return Nothing
        End If

        Return effort
    End Function

    ''' <summary>
    ''' The model is read from the payload's own "model" key, so that key must be set before this
    ''' runs; without it nothing is added.
    ''' </summary>
    Friend Sub ApplyToJsonObject(payload As JsonObject, Optional chatType As BridgitChatType = BridgitChatType.Bridgit)
        If payload Is Nothing Then
            Return
        End If

        Dim effort As String = GetEffort(payload("model")?.ToString(), chatType)
        If effort Is Nothing Then
            Return
        End If

        ' An existing reasoning object keeps its other keys; a missing one, or a "reasoning" value
        ' that is not an object, is replaced by a new object.
        Dim reasoning As JsonObject = TryCast(payload("reasoning"), JsonObject)
        If reasoning Is Nothing Then
            reasoning = New JsonObject()
            payload("reasoning") = reasoning
        End If

        reasoning("effort") = JsonValue.Create(effort)
    End Sub

    Friend Sub ApplyToJObject(payload As JObject, Optional chatType As BridgitChatType = BridgitChatType.Bridgit)
        If payload Is Nothing Then
            Return
        End If

        Dim effort As String = GetEffort(payload("model")?.ToString(), chatType)
        If effort Is Nothing Then
            Return
        End If

        Dim reasoning As JObject = TryCast(payload("reasoning"), JObject)
        If reasoning Is Nothing Then
            reasoning = New JObject()
            payload("reasoning") = reasoning
        End If

        reasoning("effort") = effort
    End Sub
End Module

Friend NotInheritable Class BridgitReasoningChatClient
    Inherits DelegatingChatClient

    Private ReadOnly _model As String
    Private ReadOnly _chatType As BridgitChatType

    Friend Sub New(innerClient As IChatClient, model As String, Optional chatType As BridgitChatType = BridgitChatType.Bridgit)
        MyBase.New(innerClient)
        _model = model
        _chatType = chatType
    End Sub

    Private Function Configure(options As ChatOptions) As ChatOptions
        Dim effort As String = BridgitReasoningSettings.GetEffort(_model, _chatType)
        Dim enforceDesignerToken As Boolean = _chatType = BridgitChatType.FRDesigner OrElse _chatType = BridgitChatType.VizDesigner
        ' With no effort and no designer cap, the caller's options pass through untouched, even
        ' when they are Nothing.
        If effort Is Nothing AndAlso Not enforceDesignerToken Then
            Return options
        End If

        ' Cloned so the caller's ChatOptions object is not modified.
        Dim output = If(options?.Clone(), New ChatOptions())
        Dim maxTokens As Integer = If(enforceDesignerToken, GlobalVars.VDMSettings.Bridgit_max_tokens, 0)
        If enforceDesignerToken Then
            output.MaxOutputTokens = maxTokens
        End If
        ' The earlier factory runs first inside the new one, so raw options it built are extended;
        ' a result that is not CreateResponseOptions is swapped for a new one, and only the effort
        ' level is overwritten.
        Dim originalFactory = output.RawRepresentationFactory

        output.RawRepresentationFactory =
            Function(client As IChatClient) As Object
                Dim responseOptions = If(TryCast(originalFactory?.Invoke(client), CreateResponseOptions), New CreateResponseOptions())
                If enforceDesignerToken Then
                    responseOptions.MaxOutputTokenCount = maxTokens
                End If
                If effort IsNot Nothing Then
                    If responseOptions.ReasoningOptions Is Nothing Then
                        responseOptions.ReasoningOptions = New ResponseReasoningOptions()
                    End If
                    responseOptions.ReasoningOptions.ReasoningEffortLevel = New ResponseReasoningEffortLevel(effort)
                End If
                Return responseOptions
            End Function
        Return output
    End Function

    Public Overrides Function GetResponseAsync(
        messages As IEnumerable(Of ChatMessage),
        Optional options As ChatOptions = Nothing,
        Optional cancellationToken As CancellationToken = Nothing
    ) As Task(Of ChatResponse)
        ' Both entry points call Configure per request, so streaming gets the same changes.
        Return MyBase.InnerClient.GetResponseAsync(messages, Configure(options), cancellationToken)
    End Function

    Public Overrides Function GetStreamingResponseAsync(
        messages As IEnumerable(Of ChatMessage),
        Optional options As ChatOptions = Nothing,
        Optional cancellationToken As CancellationToken = Nothing
    ) As IAsyncEnumerable(Of ChatResponseUpdate)
        Return MyBase.InnerClient.GetStreamingResponseAsync(messages, Configure(options), cancellationToken)
    End Function
End Class
