''' <summary>Builds the live designer context a Visualize Designer turn is sent with.</summary>
Friend Module VisualizeDesignerContextAssembler

    ''' <summary>How many times one turn may ask for broader context before it is stopped.</summary>
    Friend Const VisualizeDesignerContextExpansionLimit As Integer = 2

    ''' <summary>
    ''' The messages with their live-context message replaced by one built for the selection,
    ''' placed after the other system messages; the selection and its blocks are stored for the
    ''' chat. Without a registered designer the messages come back with no context message.
    ''' </summary>
    Public Function ApplySelection(messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage), chatId As String, selection As VisualizeDesignerCapabilitySelection, userRequest As String) As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage)
        Dim normalized = VisualizeDesignerCapabilityCatalog.Default.NormalizeSelection(If(selection, VisualizeDesignerCapabilityCatalog.Default.CreateCompleteSelection()))
        Dim kept = If(messages, Enumerable.Empty(Of Microsoft.Extensions.AI.ChatMessage)()).Where(
            Function(message) message Is Nothing OrElse message.Role <> Microsoft.Extensions.AI.ChatRole.System OrElse
                Not If(message.Text, "").StartsWith(VisualizeDesignerPromptEnvelope.ContextHeader, StringComparison.Ordinal)).ToList()
        Dim request As New VisualizeDesignerContextRequest() With {
            .CapabilityIds = normalized.capabilityIds,
            .IncludeFullDashboardXml = If(normalized.includeFullDashboardXml, True),
            .IncludeNativeCommands = If(normalized.includeNativeCommands, True)}
        Dim liveContext As String = Nothing
        If Not VisualizeDesignerBridgitRegistry.TryBuildContext(chatId, request, liveContext) OrElse String.IsNullOrWhiteSpace(liveContext) Then Return kept
        Dim cards = VisualizeDesignerCapabilityCatalog.Default.BuildCapabilityCards(normalized.capabilityIds)
        Dim blocks As New List(Of VisualizeDesignerContextBlock) From {
            New VisualizeDesignerContextBlock("operation_contract", VisualizeDesignerBridgitGuidance.BuildOperationContractGuidance()),
            New VisualizeDesignerContextBlock("capabilities", cards),
            New VisualizeDesignerContextBlock("live_dashboard", liveContext)}
        Dim text = VisualizeDesignerPromptEnvelope.ContextHeader & vbCrLf &
            "This is the authoritative current dashboard and bound-data context for this turn. Use exact data-source and field names from this block." & vbCrLf &
            $"Request: {Left(If(userRequest, ""), 500)}" & vbCrLf & vbCrLf &
            String.Join(vbCrLf & vbCrLf, blocks.Select(Function(block) block.Content))
        VisualizeDesignerContextStore.Set(chatId, normalized, blocks)
        Dim at = kept.FindLastIndex(Function(message) message IsNot Nothing AndAlso message.Role = Microsoft.Extensions.AI.ChatRole.System) + 1
        kept.Insert(at, New Microsoft.Extensions.AI.ChatMessage(Microsoft.Extensions.AI.ChatRole.System, text))
        Return kept
    End Function

End Module
