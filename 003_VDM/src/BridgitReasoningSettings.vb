' Turns the stored reasoning-effort settings into one lowercase effort string, decides per model
' whether any effort is sent, and writes it into outgoing requests. GetEffort is the central call:
' it filters the model name, then calls GetRequestedEffort, which picks a settings property by
' chat type and passes it through Normalize. ApplyToJsonObject and ApplyToJObject place that value
' under reasoning.effort in raw JSON payloads. BridgitReasoningChatClient wraps an IChatClient and
' injects the same value into every call, plus an output-token limit for designer chats.
' BridgitReasoningEfforts limits the settings editor to the three values Normalize recognizes.
Option Compare Text

Imports System.ComponentModel
Imports System.Text.Json.Nodes
Imports Microsoft.Extensions.AI
Imports Newtonsoft.Json.Linq
Imports OpenAI.Responses

''' <summary>
''' Supplies the fixed reasoning-effort choices offered for the settings properties.
''' </summary>
Public NotInheritable Class BridgitReasoningEfforts
	Inherits StringConverter

	Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
		Return True
	End Function

	''' <summary>
	''' The list is marked as the complete set of allowed values, and its casing matches what
	''' Normalize returns.
	''' </summary>
	Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
		Return True
	End Function

	Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
		Return New StandardValuesCollection(New String() {"Low", "Medium", "High"})
	End Function
End Class

''' <summary>
''' Resolves one canonical reasoning choice for the configured model route.
''' Model capability decides whether the channel receives a parameter.
''' </summary>
Friend Module BridgitReasoningSettings

	''' <summary>
	''' Matching ignores case and surrounding spaces, and anything unrecognized falls back to
	''' "Medium": " HIGH " gives "High", while Nothing, "" or "extreme" give "Medium".
	''' </summary>
	Friend Function Normalize(value As String) As String
		Select Case (If(value, String.Empty)).Trim().ToLowerInvariant()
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
	''' Report Builder and the designers have their own settings while Bridgit has one
	''' normal-chat setting. Viewers share the analysis setting.
	''' </summary>
	Friend Function GetRequestedEffort(Optional chatType As BridgitChatType = BridgitChatType.Bridgit) As String
		' When VDMSettings is Nothing, selected stays Nothing and the method returns "medium".
		Dim selected As String
		Select Case chatType
			Case BridgitChatType.ReportBuilder
				selected = GlobalVars.VDMSettings?.Bridgit_QueryReasoningEffort
			Case BridgitChatType.FRDesigner
				selected = GlobalVars.VDMSettings?.Bridgit_FinishedReportsDesignerReasoningEffort
			Case BridgitChatType.VizDesigner
				selected = GlobalVars.VDMSettings?.Bridgit_VisualizeDesignerReasoningEffort
			Case BridgitChatType.FRViewer, BridgitChatType.VizViewer, BridgitChatType.Analysis
				selected = GlobalVars.VDMSettings?.Bridgit_AnalysisReasoningEffort
			Case Else
				selected = GlobalVars.VDMSettings?.Bridgit_ChatReasoningEffort
		End Select

		' The value is lowercased because it is sent as the request value, and GetEffort compares
		' it against "high".
		Return Normalize(selected).ToLowerInvariant()
	End Function

	''' <summary>
	''' Returning Nothing means the request carries no reasoning parameter at all.
	''' </summary>
	Friend Function GetEffort(model As String, Optional chatType As BridgitChatType = BridgitChatType.Bridgit) As String
		Dim normalizedModel As String = (If(model, String.Empty)).Trim().ToLowerInvariant()
		' These exclusions run before the prefix test, so "gpt-5-chat-latest" returns Nothing even
		' though it starts with "gpt-5".
		If normalizedModel.EndsWith("-chat-latest", StringComparison.Ordinal) OrElse normalizedModel.Contains("realtime") Then
			Return Nothing
		End If
		' Only listed families pass, with exact or dash-suffixed matches: "o1" and "o1-mini" pass,
		' but "o10" and "gpt-4o" return Nothing.
		If Not (normalizedModel.StartsWith("gpt-5", StringComparison.Ordinal) OrElse
		  normalizedModel.StartsWith("gpt-6", StringComparison.Ordinal) OrElse
		  normalizedModel = "o1" OrElse normalizedModel.StartsWith("o1-", StringComparison.Ordinal) OrElse
		  normalizedModel = "o3" OrElse normalizedModel.StartsWith("o3-", StringComparison.Ordinal) OrElse
		  normalizedModel = "o4-mini" OrElse normalizedModel.StartsWith("o4-mini-", StringComparison.Ordinal)) Then
			Return Nothing
		End If

		Dim selectedEffort As String = GetRequestedEffort(chatType)
		' Pro models get an effort only when "high" is requested. For example, "gpt-5-pro" with a
		' Medium setting returns Nothing, so the default effort applies.
		If (normalizedModel = "gpt-5-pro" OrElse normalizedModel.StartsWith("gpt-5-pro-", StringComparison.Ordinal)) AndAlso selectedEffort <> "high" Then
			Return Nothing
		End If

		Return selectedEffort
	End Function

	''' <summary>
	''' The model is read from the payload itself, so "model" must already be set. An existing
	''' reasoning object keeps its other keys and only "effort" is overwritten; a non-object
	''' "reasoning" value is replaced.
	''' </summary>
	Friend Sub ApplyToJsonObject(payload As JsonObject, Optional chatType As BridgitChatType = BridgitChatType.Bridgit)
		If payload Is Nothing Then Return
		Dim effort As String = GetEffort(payload("model")?.ToString(), chatType)
		If effort Is Nothing Then Return
		Dim reasoning As JsonObject = TryCast(payload("reasoning"), JsonObject)
		If reasoning Is Nothing Then
			reasoning = New JsonObject()
			payload("reasoning") = reasoning
		End If
		reasoning("effort") = JsonValue.Create(effort)
	End Sub

	''' <summary>
	''' Same rules as ApplyToJsonObject, for Newtonsoft payloads.
	''' </summary>
	Friend Sub ApplyToJObject(payload As JObject, Optional chatType As BridgitChatType = BridgitChatType.Bridgit)
		If payload Is Nothing Then Return
		Dim effort As String = GetEffort(payload("model")?.ToString(), chatType)
		If effort Is Nothing Then Return
		Dim reasoning As JObject = TryCast(payload("reasoning"), JObject)
		If reasoning Is Nothing Then
			reasoning = New JObject()
			payload("reasoning") = reasoning
		End If
		reasoning("effort") = effort
	End Sub
End Module

''' <summary>
''' Applies the canonical effort to every Bridgit chat, including FR and Viz
''' designers. Designer requests also receive the configured output token limit.
''' </summary>
Friend NotInheritable Class BridgitReasoningChatClient
	Inherits DelegatingChatClient

	''' <summary>
	''' The effort is resolved from this constructor value, not from the model id in per-call
	''' ChatOptions.
	''' </summary>
	Private ReadOnly _model As String
	Private ReadOnly _chatType As BridgitChatType

	Friend Sub New(innerClient As IChatClient, model As String, Optional chatType As BridgitChatType = BridgitChatType.Bridgit)
		MyBase.New(innerClient)
		_model = model
		_chatType = chatType
	End Sub

	' The effort and the designer token limit reach the OpenAI request
	' through the raw response options built for each call.
	Private Function Configure(options As ChatOptions) As ChatOptions
		Dim rawEffort As String = BridgitReasoningSettings.GetEffort(_model, _chatType)
		Dim designer As Boolean = (_chatType = BridgitChatType.FRDesigner OrElse _chatType = BridgitChatType.VizDesigner)
		' With no effort and no designer limit, the caller's options pass through untouched, even
		' when they are Nothing.
		If rawEffort Is Nothing AndAlso Not designer Then Return options

		' Changes go to a clone, or to fresh options, so the caller's ChatOptions instance keeps
		' its own property values.
		Dim configured As ChatOptions = If(options?.Clone(), New ChatOptions())
		Dim designerTokens As Integer = If(designer, GlobalVars.VDMSettings.Bridgit_max_tokens, 0)
		If designer Then configured.MaxOutputTokens = designerTokens
		' Any existing factory is chained so its CreateResponseOptions are extended rather than
		' replaced. If it returns some other type, fresh options are used instead.
		Dim previousRawRepresentationFactory As Func(Of IChatClient, Object) = configured.RawRepresentationFactory
		configured.RawRepresentationFactory = Function(client As IChatClient) As Object
			Dim responseOptions As CreateResponseOptions = If(TryCast(previousRawRepresentationFactory?.Invoke(client), CreateResponseOptions), New CreateResponseOptions())
			' The limit is set on both the abstraction options and the raw response options.
			If designer Then responseOptions.MaxOutputTokenCount = designerTokens
			If rawEffort IsNot Nothing Then
				' Existing reasoning options are kept, and only the effort level is set.
				If responseOptions.ReasoningOptions Is Nothing Then
					responseOptions.ReasoningOptions = New ResponseReasoningOptions()
				End If
				responseOptions.ReasoningOptions.ReasoningEffortLevel = New ResponseReasoningEffortLevel(rawEffort)
			End If
			Return responseOptions
		End Function
		Return configured
	End Function

	''' <summary>
	''' Configure runs on every call, so setting changes take effect on the next request.
	''' </summary>
	Public Overrides Function GetResponseAsync(messages As IEnumerable(Of ChatMessage), Optional options As ChatOptions = Nothing, Optional cancellationToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of ChatResponse)
		Return InnerClient.GetResponseAsync(messages, Configure(options), cancellationToken)
	End Function

	Public Overrides Function GetStreamingResponseAsync(messages As IEnumerable(Of ChatMessage), Optional options As ChatOptions = Nothing, Optional cancellationToken As Threading.CancellationToken = Nothing) As IAsyncEnumerable(Of ChatResponseUpdate)
		Return InnerClient.GetStreamingResponseAsync(messages, Configure(options), cancellationToken)
	End Function
End Class
