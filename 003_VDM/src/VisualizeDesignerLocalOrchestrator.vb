' Routes one designer chat turn to capability families through a structured model call, then
' splits the chosen families into planning stages that fit a token budget. SelectCapabilitiesAsync
' builds a system prompt that ends with the catalog's navigation index, plus a user prompt made
' from the dashboard summary, the visible conversation and the request. It parses the JSON reply,
' falls back to the catalog's complete selection, and normalizes the result. BuildPlanningStages
' normalizes the selection again and sizes capability cards at four characters per token. The
' injected catalog is the only state shared by both methods.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Text.Json
Imports Microsoft.Extensions.AI

Public NotInheritable Class VisualizeDesignerLocalOrchestrator
    Implements IVisualizeWorkflowOrchestrator

    Private ReadOnly _catalog As IVisualizeCapabilityCatalog

    ''' <summary>
    ''' A Nothing catalog falls back to the shared Default catalog, so every later call goes through
    ''' one catalog instance.
    ''' </summary>
    Public Sub New(Optional ByVal catalog As IVisualizeCapabilityCatalog = Nothing)
        _catalog = If(catalog, VisualizeDesignerCapabilityCatalog.Default)
    End Sub

    Public Async Function SelectCapabilitiesAsync(ByVal client As IChatClient,
                                                  ByVal request As VisualizeDesignerOrchestrationRequest,
                                                  ByVal cancellationToken As Threading.CancellationToken) As Task(Of VisualizeDesignerCapabilitySelectionResult) Implements IVisualizeWorkflowOrchestrator.SelectCapabilitiesAsync
        If client Is Nothing Then Throw New ArgumentNullException(NameOf(client))
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

        Dim systemPrompt =
                        String.Join(vbCrLf, {
                                "# Visualize Designer Capability Router",
                                "Select every capability family required to fulfill this turn completely, including real dependencies in the current dashboard state.",
                                "This is model-first routing. Do not design the dashboard and do not omit required context merely to reduce payload size.",
                                "Do not select unrelated families for possible future turns. Local orchestration will route each later request against the canonical updated state.",
                                "Select advanced.xml and full dashboard XML only when the requested detail is not covered by the typed operations, reviewed declarative properties, or an exact native command, or when exact current serialization is necessary to preserve the requested outcome.",
                                "Select designer.commands only for an explicitly requested native command/dialog or a standard item family without a typed creation adapter. Select knowledge examples only when structural examples may materially resolve an otherwise complex or uncertain operation.",
                                "Return only the structured capability selection.",
                                "",
                                _catalog.BuildNavigationIndex()
                            })
        Dim userPrompt As New StringBuilder()
        userPrompt.AppendLine("## Current dashboard summary")
        userPrompt.AppendLine(If(request.ActiveDashboardSummary, ""))
        userPrompt.AppendLine()
        userPrompt.AppendLine("## Visible conversation")
        ' A Nothing message list counts as empty. Nothing entries and any role other than User or
        ' Assistant (such as system or tool messages) are skipped, so the router sees only the
        ' visible exchange.
        For Each message In If(request.ConversationMessages, New List(Of ChatMessage)())
            If message Is Nothing OrElse (message.Role <> ChatRole.User AndAlso message.Role <> ChatRole.Assistant) Then Continue For
            userPrompt.AppendLine($"### {If(message.Role = ChatRole.User, "User", "Assistant")}")
            userPrompt.AppendLine(If(message.Text, ""))
        Next
        userPrompt.AppendLine()
        userPrompt.AppendLine("## Request to route")
        userPrompt.AppendLine(If(request.UserRequest, ""))

        ' The response format asks the model for JSON that matches the
        ' VisualizeDesignerCapabilitySelection schema under the given name and description, which
        ' is the shape deserialized below.
        Dim options As New ChatOptions() With {
            .ResponseFormat = ChatResponseFormat.ForJsonSchema(GetType(VisualizeDesignerCapabilitySelection),
                                                               Nothing,
                                                               "visualize_designer_capability_selection",
                                                               "Complete Visualize Designer capability selection")
        }
        Dim response = Await client.GetResponseAsync(New ChatMessage() {
                                                                                 New ChatMessage(ChatRole.System, systemPrompt),
                                                                                 New ChatMessage(ChatRole.User, userPrompt.ToString())
                                                                             },
                                                                        options,
                                                                        cancellationToken).ConfigureAwait(False)
        Dim selection As VisualizeDesignerCapabilitySelection = Nothing
        ' A Nothing response becomes an empty string, which fails to deserialize. Any parse
        ' exception leaves selection as Nothing instead of propagating, so a bad reply always
        ' reaches the fallback.
        Try
            selection = JsonSerializer.Deserialize(Of VisualizeDesignerCapabilitySelection)(If(response?.Text, ""), VisualizeDesignerJson.Options)
        Catch
            selection = Nothing
        End Try

        ' No parse result, a Nothing id list or an empty id list all substitute the catalog's
        ' complete selection. The returned flag tells callers that the model's choice was not
        ' used, and both paths are normalized.
        Dim usedCompleteFallback = selection Is Nothing OrElse selection.capabilityIds Is Nothing OrElse selection.capabilityIds.Count = 0
        If usedCompleteFallback Then selection = _catalog.CreateCompleteSelection()
        selection = _catalog.NormalizeSelection(selection)

        Return New VisualizeDesignerCapabilitySelectionResult With {
            .Selection = selection,
            .RouterResponse = response,
            .UsedCompleteFallback = usedCompleteFallback
        }
    End Function

    Public Function BuildPlanningStages(ByVal selection As VisualizeDesignerCapabilitySelection,
                                        ByVal baseInputCharacters As Long,
                                        ByVal contextWindowTokenCount As Long?,
                                        ByVal reservedOutputTokens As Long) As IReadOnlyList(Of VisualizeDesignerPlanningStage) Implements IVisualizeWorkflowOrchestrator.BuildPlanningStages
        ' Normalizing here lets callers pass a selection that did not come from
        ' SelectCapabilitiesAsync. ToList takes a snapshot of the ids used for every estimate
        ' below.
        Dim normalizedSelection = _catalog.NormalizeSelection(selection)
        Dim capabilityIds = normalizedSelection.capabilityIds.ToList()
        ' Negative inputs clamp to zero, as does the reserve on the next line.
        Dim baseTokens = EstimateProviderNeutralTokens(Math.Max(0L, baseInputCharacters))
        Dim reserved = Math.Max(0L, reservedOutputTokens)

        ' With no known window, or a window of zero or less, all ids go into one stage with a
        ' Nothing window, so that stage is never flagged as needing a larger window.
        If Not contextWindowTokenCount.HasValue OrElse contextWindowTokenCount.Value <= 0 Then
            Return {CreatePlanningStage(capabilityIds,
                                        baseTokens + EstimateCapabilityTokens(capabilityIds),
                                        Nothing,
                                        reserved)}
        End If

        Dim windowTokens = contextWindowTokenCount.Value
        ' The input budget is the window minus the output reserve. For example, a window of 8000
        ' with 2000 reserved leaves 6000, and if base plus all cards is 6000 or less, a single
        ' stage is returned.
        Dim availableInputTokens = windowTokens - reserved
        Dim totalInputTokens = baseTokens + EstimateCapabilityTokens(capabilityIds)
        If availableInputTokens > 0 AndAlso totalInputTokens <= availableInputTokens Then
            Return {CreatePlanningStage(capabilityIds, totalInputTokens, windowTokens, reserved)}
        End If

        ' This is the priority order for splitting. Selected ids from this list come first in this
        ' order, then other selected ids in their original order. Duplicates are removed
        ' case-insensitively, keeping the first spelling.
        Dim baseCapabilityIds =
                {
                    "dashboard.core", "data.binding", "containers.tabs",
                    "visualization.image", "visualization.chart", "visualization.table",
                    "visualization.kpi", "visualization.map", "filters", "interactivity",
                    "formatting", "dashboard.layout", "designer.commands", "advanced.xml"
                }
        Dim orderedCapabilityIds = baseCapabilityIds.
                Where(Function(id) capabilityIds.Contains(id, StringComparer.OrdinalIgnoreCase)).
                Concat(capabilityIds.Where(Function(id) Not baseCapabilityIds.Contains(id, StringComparer.OrdinalIgnoreCase))).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()

        ' Greedy packing: every stage starts at baseTokens because each stage carries the full
        ' base input plus only its own cards.
        Dim stages As New List(Of VisualizeDesignerPlanningStage)()
        Dim current As New List(Of String)()
        Dim currentTokens = baseTokens
        For Each capabilityId In orderedCapabilityIds
            ' Each card is estimated alone, so per-card rounding up can make stage totals differ
            ' slightly from the combined estimate used in the single-stage check.
            Dim capabilityTokens = EstimateCapabilityTokens({capabilityId})
            ' The open stage closes before a card that would push it past the budget, but a stage
            ' is never closed while empty. When the budget is zero or less, this check is skipped
            ' and the single-card check below applies.
            If current.Count > 0 AndAlso availableInputTokens > 0 AndAlso
               currentTokens + capabilityTokens > availableInputTokens Then
                stages.Add(CreatePlanningStage(current, currentTokens, windowTokens, reserved))
                current = New List(Of String)()
                currentTokens = baseTokens
            End If

            current.Add(capabilityId)
            currentTokens += capabilityTokens
            ' A card that overflows the budget on its own, or any card when the budget is zero or
            ' less, becomes a one-card stage immediately. Example with base 1000, budget 3000 and
            ' cards A=1500, B=1200, C=800: A reaches 2500; B would reach 3700, so [A] closes at
            ' 2500; B restarts at 2200; C reaches exactly 3000, which is allowed; the result is
            ' [A] and [B,C].
            If current.Count = 1 Then
                If availableInputTokens <= 0 OrElse currentTokens > availableInputTokens Then
                    stages.Add(CreatePlanningStage(current, currentTokens, windowTokens, reserved))
                    current = New List(Of String)()
                    currentTokens = baseTokens
                End If
            End If
        Next
        ' This flushes the last open stage. If no ids were selected and the base alone exceeds the
        ' budget, the result is an empty list rather than one empty stage.
        If current.Count > 0 Then stages.Add(CreatePlanningStage(current, currentTokens, windowTokens, reserved))

        Return stages
    End Function

    Private Function EstimateCapabilityTokens(ByVal capabilityIds As IEnumerable(Of String)) As Long
        Return EstimateProviderNeutralTokens(_catalog.BuildCapabilityCards(capabilityIds).Length)
    End Function

    Private Shared Function EstimateProviderNeutralTokens(ByVal characterCount As Long) As Long
        ' Example: 0 characters gives 0 tokens, 1 gives 1, and 4001 gives 1001.
        Return CLng(Math.Ceiling(Math.Max(0L, characterCount) / 4.0R))
    End Function

    Private Shared Function CreatePlanningStage(ByVal capabilityIds As IEnumerable(Of String),
                                                ByVal estimatedInputTokens As Long,
                                                ByVal contextWindowTokenCount As Long?,
                                                ByVal reservedOutputTokens As Long) As VisualizeDesignerPlanningStage
        ' Nothing ids become an empty list. The flag is set only when a window is known and input
        ' plus reserve exceeds it; for example, 2500 + 2000 against a window of 4000 is flagged.
        Return New VisualizeDesignerPlanningStage With {
            .CapabilityIds = If(capabilityIds, Enumerable.Empty(Of String)()).ToList(),
            .EstimatedInputTokens = estimatedInputTokens,
            .ContextWindowTokenCount = contextWindowTokenCount,
            .ReservedOutputTokens = reservedOutputTokens,
            .RequiresLargerContextWindow = contextWindowTokenCount.HasValue AndAlso estimatedInputTokens + reservedOutputTokens > contextWindowTokenCount.Value
        }
    End Function

End Class
