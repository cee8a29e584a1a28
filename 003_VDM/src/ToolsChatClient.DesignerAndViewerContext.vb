' Builds the extra per-turn context that the tools chat client adds for Visualize Designer and for
' report or visualization viewer chats, and reshapes message lists before they reach the inner
' client. For designer chats, a capability selection is needed first, because
' BuildVisualizeDesignerPlanningStages sizes that selection against the model's context window and
' GenerateStagedVisualizeDesignerPlanAsync hands the resulting stages to the planner.
' BuildVisualizeDesignerContextSystemMessage separately assembles the live dashboard context, the
' guidance texts and any retrieved knowledge examples. For viewer chats, a registry snapshot
' becomes a host-context block of rules and labelled sections. The remaining helpers strip
' data-URI attachments, attach hosted file ids to the latest user message, add instructions
' without duplicating them, and merge a report builder follow-up with the prior request. Option
' Compare Text makes plain = and <> string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Net.Http
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports Microsoft.Extensions.AI
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Identity.Client
Imports VDM.Runtime
Imports DevExpress.AIIntegration

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' Sent as a leading system message by PrependUploadedFileImmediateAnswerInstruction, so it
    ''' comes before every other message, including existing system messages.
    ''' </summary>
    Private Const UploadedFileImmediateAnswerInstruction As String = "Uploaded file rule: when the latest user message includes one or more uploaded files and asks about them, inspect the uploaded files in this same response using the available file/tool capability before answering. Do not respond with a promise, plan, or placeholder such as saying you will read, open, inspect, parse, or summarize the file later. Answer the user's request directly from the uploaded file content."

    ''' <summary>
    ''' A null settings object counts as not a viewer chat, so callers can pass settings without
    ''' checking for null first.
    ''' </summary>
    Private Shared Function IsViewerChatType(settings As BridgeitSettings) As Boolean
        Return settings IsNot Nothing AndAlso
            (settings.ChatType = BridgitChatType.FRViewer OrElse
             settings.ChatType = BridgitChatType.VizViewer)
    End Function

    ''' <summary>
    ''' Returns False for null settings. BuildVisualizeDesignerContextSystemMessage uses this to
    ''' return an empty string for every other chat type.
    ''' </summary>
    Private Shared Function IsVisualizeDesignerChatType(settings As BridgeitSettings) As Boolean
        Return settings IsNot Nothing AndAlso settings.ChatType = BridgitChatType.VizDesigner
    End Function

    ''' <summary>
    ''' Estimates the input size of one designer turn, has the orchestrator split the selected
    ''' capabilities into stages that fit the model's context window, logs the result, and throws if
    ''' any single capability cannot fit on its own. Every stage in the returned list has therefore
    ''' passed the oversize check.
    ''' </summary>
    Private Function BuildVisualizeDesignerPlanningStages(
            chatId As String,
            settings As BridgeitSettings,
            messages As IEnumerable(Of ChatMessage),
            selection As VisualizeDesignerCapabilitySelection) As IReadOnlyList(Of VisualizeDesignerPlanningStage)

        Dim model = BridgitModelResolver.ResolveModel(settings)
        Dim contextWindowTokenCount = _chatClientFactory.TryGetContextWindowTokenCount(model)
        ' A null message list counts as empty and null entries are skipped. The per-message
        ' estimates are converted with CLng and summed as Long, so a long conversation cannot
        ' overflow Integer.
        Dim inputTokenEstimate = If(messages, Enumerable.Empty(Of ChatMessage)()).
            Where(Function(message) message IsNot Nothing).
            Sum(Function(message) CLng(BridgitChatClient.EstimateMessageTokens(message)))
        Dim visualizeContextText As String = ""
        ' Only the summary form of the designer context is requested for sizing. The Boolean
        ' result is not checked, so the estimate uses whatever text comes back in
        ' visualizeContextText.
        VisualizeDesignerBridgitRegistry.TryBuildContext(chatId, New VisualizeDesignerContextRequest() With {.SummaryOnly = True}, visualizeContextText)
        ' The character lengths of the summary context and of both guidance texts are added
        ' directly to the token estimate. For example, 4,000 characters of context add 4,000 to
        ' the estimate.
        inputTokenEstimate += visualizeContextText.Length
        inputTokenEstimate += VisualizeDesignerBridgitGuidance.BuildOperationContractGuidance().Length
        inputTokenEstimate += VisualizeDesignerBridgitGuidance.BuildNativeDataRoleGuidance().Length
        ' When no VDM settings are loaded, the output allowance passed to the orchestrator is 0.
        Dim maxOutputTokens = If(GlobalVars.VDMSettings Is Nothing, 0L, GlobalVars.VDMSettings.Bridgit_max_tokens)

        Dim stages = _visualizeDesignerOrchestrator.BuildPlanningStages(
            selection,
            inputTokenEstimate,
            contextWindowTokenCount,
            maxOutputTokens)

        ' Logs each stage with its position and capability ids before the oversize check, so a
        ' turn that then throws still leaves its stage breakdown in the log.
        BridgitChatLogger.LogEvent(chatId, "visualize_designer.planning_stages_composed", New With {
            .ProviderModel = model,
            .ContextWindowTokenCount = contextWindowTokenCount,
            .MaxOutputTokens = maxOutputTokens,
            .InputTokenEstimate = inputTokenEstimate,
            .Stages = stages.Select(Function(item, index) New With {
                .Index = index,
                .CapabilityIds = item.CapabilityIds.ToList(),
                .EstimatedInputTokens = item.EstimatedInputTokens,
                .IsOversizedSingleCapability = item.IsOversizedSingleCapability}).ToList()
        }, "", BridgitChatType.VizDesigner.ToString())

        ' Only the first oversized stage is reported. The message adds its EstimatedInputTokens
        ' and ReservedOutputTokens, so 90,000 input plus 40,000 reserved is reported as about
        ' 130,000 tokens against the window.
        Dim oversizedCapability = stages.
            FirstOrDefault(Function(stage) stage.IsOversizedSingleCapability)
        If oversizedCapability IsNot Nothing Then
            Throw New InvalidOperationException($"The complete `{String.Join(", ", oversizedCapability.CapabilityIds)}` Visualize capability context plus the configured output allowance requires about {oversizedCapability.EstimatedInputTokens + oversizedCapability.ReservedOutputTokens:N0} tokens, but provider model `{model}` reports a {oversizedCapability.ContextWindowTokenCount.GetValueOrDefault():N0}-token context window. No context was discarded; select a provider/model with a larger window or lower its configured maximum output tokens.")
        End If

        Return stages
    End Function

    Private Async Function GenerateStagedVisualizeDesignerPlanAsync(
            messages As IEnumerable(Of ChatMessage),
            options As ChatOptions,
            cancellationToken As CancellationToken,
            completeSelection As VisualizeDesignerCapabilitySelection,
            stages As IReadOnlyList(Of VisualizeDesignerPlanningStage),
            requestId As String) As Task(Of VisualizeDesignerStagedPlanResult)
        ' A null or empty stage list stops the turn with an exception instead of calling the
        ' planner with nothing to run.
        If stages Is Nothing OrElse stages.Count = 0 Then
            Throw New InvalidOperationException("Visualize Designer planning produced no execution stages.")
        End If

        Return Await PlanVisualizeDesignerStagesAsync(messages, options, False, False, False, cancellationToken, False, completeSelection, stages, requestId)
    End Function

    ''' <summary>
    ''' Sends the canonical user request together with the whole conversation to the orchestrator
    ''' and keeps only the Selection part of its result.
    ''' </summary>
    Private Async Function SelectVisualizeDesignerCapabilitiesAsync(
            chatId As String,
            messages As IEnumerable(Of ChatMessage),
            cancellationToken As CancellationToken) As Task(Of VisualizeDesignerCapabilitySelection)
        Return (Await _visualizeDesignerOrchestrator.SelectCapabilitiesAsync(InnerClient, New VisualizeDesignerOrchestrationRequest With {
            .ChatId = chatId, .UserRequest = GetCanonicalVisualizeDesignerUserRequest(messages), .ConversationMessages = messages.ToList()}, cancellationToken)).Selection
    End Function

    ''' <summary>
    ''' Builds the system message for a designer turn in this order: heading, authority note,
    ''' operation contract guidance, native data-role guidance, live context, then optional
    ''' knowledge. Every other chat type gets an empty string.
    ''' </summary>
    Private Shared Function BuildVisualizeDesignerContextSystemMessage(
            chatId As String,
            settings As BridgeitSettings,
            latestUserText As String,
            capabilitySelection As VisualizeDesignerCapabilitySelection) As String

        If Not IsVisualizeDesignerChatType(settings) Then
            Return ""
        End If

        ' A null selection falls back to the catalog's complete selection, and the selection is
        ' normalized before use. Unset nullable flags then default to True, so the full dashboard
        ' XML and native commands are included unless a selection turns them off.
        Dim selection = If(capabilitySelection, VisualizeDesignerCapabilityCatalog.Default.CreateCompleteSelection())
        selection = VisualizeDesignerCapabilityCatalog.Default.NormalizeSelection(selection)
        Dim contextText As String = Nothing
        Dim request = New VisualizeDesignerContextRequest() With {
            .CapabilityIds = selection.capabilityIds,
            .IncludeFullDashboardXml = If(selection.includeFullDashboardXml, True),
            .IncludeNativeCommands = If(selection.includeNativeCommands, True)
        }
        ' If the registry cannot build context for this chat, or the text is blank, a fixed
        ' message tells the model the designer is unavailable and forbids mutation operations.
        ' Guidance and knowledge are left out in that case.
        If Not VisualizeDesignerBridgitRegistry.TryBuildContext(chatId, request, contextText) OrElse String.IsNullOrWhiteSpace(contextText) Then
            Return "# Live Visualize Designer Context" & vbCrLf &
                   "The designer is not currently available. Do not return dashboard mutation operations. Explain that the user should reopen Visualize Designer."
        End If

        ' Knowledge examples are included when the flag is unset or True. The builder itself
        ' returns an empty string when there is no connection or user text.
        Dim knowledgeText = If(If(selection.includeKnowledgeExamples, True), BuildVisualizeDesignerKnowledgeContext(chatId, latestUserText), "")
        Dim operationContractGuidance = VisualizeDesignerBridgitGuidance.BuildOperationContractGuidance()
        Dim nativeDataRoleGuidance = VisualizeDesignerBridgitGuidance.BuildNativeDataRoleGuidance()
        Dim result = "# Live Visualize Designer Context" & vbCrLf &
               "This is the authoritative current dashboard and bound-data context for this turn. Use exact data-source and field names from this block." & vbCrLf &
               operationContractGuidance & vbCrLf & vbCrLf &
               nativeDataRoleGuidance & vbCrLf & vbCrLf &
               contextText & knowledgeText

        ' Logs the character size of each part and of the whole message, so the contribution of
        ' each section to the prompt size can be seen per turn.
        BridgitChatLogger.LogEvent(chatId, "visualize_designer.context_composed", New With {
            .CapabilityIds = selection.capabilityIds,
            .IncludeFullDashboardXml = selection.includeFullDashboardXml,
            .IncludeNativeCommands = selection.includeNativeCommands,
            .IncludeKnowledgeExamples = selection.includeKnowledgeExamples,
            .OperationContractCharacters = operationContractGuidance.Length,
            .NativeDataRoleGuidanceCharacters = nativeDataRoleGuidance.Length,
            .ContextCharacters = contextText.Length,
            .KnowledgeCharacters = knowledgeText.Length,
            .TotalCharacters = result.Length
        }, "", BridgitChatType.VizDesigner.ToString())

        Return result
    End Function

    ''' <summary>
    ''' Retrieves connection-scoped Visualize examples that match the latest user text and formats
    ''' them as a guidance section. It returns an empty string when there is no connection name, no
    ''' user text, no usable example, or when retrieval throws.
    ''' </summary>
    Private Shared Function BuildVisualizeDesignerKnowledgeContext(chatId As String, latestUserText As String) As String
        Dim connectionName As String = Nothing
        If Not VisualizeDesignerBridgitRegistry.TryGetConnectionName(chatId, connectionName) OrElse
           String.IsNullOrWhiteSpace(connectionName) OrElse
           String.IsNullOrWhiteSpace(latestUserText) Then
            Return ""
        End If

        Try
            Dim store = New ConnectionKnowledgeStore(connectionName)
            Dim profile = store.LoadProfile()
            Dim context = New KnowledgeRetrievalRequestContext() With {
                .ConnectionName = connectionName,
                .LatestUserMessage = latestUserText,
                .CurrentReportContext = "Visualize Designer dashboard design"
            }
            ' A null selection or a null ExampleReports list becomes an empty list. Only examples
            ' with a non-blank description or non-blank XML are kept.
            Dim selection = KnowledgeRetrievalIndexService.SelectRelevantKnowledge(connectionName, profile, context, False)
            Dim examples = selection?.ExampleReports
            If examples Is Nothing Then examples = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))()
            Dim matchedExamples = examples.
            Where(Function(match)
                      Return match IsNot Nothing AndAlso
                             match.Item IsNot Nothing AndAlso
                             (Not String.IsNullOrWhiteSpace(match.Item.VisualizeDescription) OrElse
                              Not String.IsNullOrWhiteSpace(match.Item.VisualizeXml))
                  End Function).
            ToList()

            ' The selection is logged before the empty check, so a turn with no usable examples
            ' still records what retrieval returned.
            BridgitChatLogger.LogEvent(
                chatId,
                "visualize_designer.knowledge_selected",
                New With {
                    .LatestUserText = latestUserText,
                    .Selection = BridgitChatLogger.DescribeKnowledgeSelection(selection),
                    .Examples = matchedExamples.Select(Function(match) New With {
                        .Id = If(match.Item.Id, ""),
                        .Name = If(match.Item.Name, ""),
                        .Score = match.Score,
                        .HasVisualizeXml = Not String.IsNullOrWhiteSpace(match.Item.VisualizeXml)}).ToList()
                },
                connectionName,
                BridgitChatType.VizDesigner.ToString())

            If matchedExamples.Count = 0 Then Return ""

            Dim builder = New StringBuilder()
            builder.AppendLine()
            builder.AppendLine()
            builder.AppendLine("## Retrieved Visualize Knowledge guidance")
            builder.AppendLine("These connection-scoped examples may demonstrate valid DevExpress serialization or design patterns. They are guidance, not the live dashboard. Use the live bound schema and native command catalog above as authoritative, and never copy an example's data-source or field identifiers unless they exactly exist in the live context.")
            ' Each example gets a heading, with "Visualize example" used when it has no name. The
            ' description and the sanitized XML follow. If sanitizing leaves the XML blank, only
            ' the heading and description appear.
            For Each match In matchedExamples
                Dim example = match.Item
                builder.AppendLine()
                builder.AppendLine($"### `{If(example.Name, "Visualize example")}`")
                If Not String.IsNullOrWhiteSpace(example.VisualizeDescription) Then
                    builder.AppendLine(example.VisualizeDescription.Trim())
                End If
                If Not String.IsNullOrWhiteSpace(example.VisualizeXml) Then
                    Dim sanitizedXml = VisualizeDesignerBridgitGuidance.SanitizeDashboardXmlForModel(example.VisualizeXml)
                    If Not String.IsNullOrWhiteSpace(sanitizedXml) Then
                        builder.AppendLine("DevExpress Visualize XML example (bound data payload omitted):")
                        builder.AppendLine(sanitizedXml)
                    End If
                End If
            Next
            Return builder.ToString()
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "visualize_designer.knowledge_unavailable", New With {ex.Message}, connectionName, BridgitChatType.VizDesigner.ToString())
            Return ""
        End Try
    End Function

    Private Shared Function ShouldBlockViewerReportTurn(messages As IEnumerable(Of ChatMessage),
                                                        chatId As String,
                                                        settings As BridgeitSettings) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Builds the host-context block for a viewer chat, or returns an empty string on a
    ''' report-processing turn, for chats that are neither viewer-generated uploads nor viewer
    ''' types, or when no context can be found. A snapshotContext passed in takes precedence over
    ''' the registry lookup.
    ''' </summary>
    Private Shared Function BuildViewerReportContextSystemMessage(chatId As String,
                                                                  settings As BridgeitSettings,
                                                                  viewerReportProcessingTurn As Boolean,
                                                                  Optional snapshotContext As ReportViewerVoiceContext = Nothing) As String
        If viewerReportProcessingTurn Then Return ""
        If Not IsViewerGeneratedUploadChat(chatId) AndAlso Not IsViewerChatType(settings) Then Return ""

        Dim context = snapshotContext
        If context Is Nothing AndAlso Not ReportViewerVoiceContextRegistry.TryGet(chatId, context) Then Return ""

        ' Readiness is an exact, case-insensitive match on "ready". Any other state, including an
        ' empty one, leaves the rendered sections out.
        Dim isReady = String.Equals(context.ProcessingState, "ready", StringComparison.OrdinalIgnoreCase)
        ' Artifacts can be inspected when bytes exist and the state is not "processing". Under
        ' Option Compare Text that <> check is case-insensitive, so "Processing" also blocks
        ' inspection.
        Dim canInspectArtifact = context.ReportArtifactBytes IsNot Nothing AndAlso
                                 context.ReportArtifactBytes.Length > 0 AndAlso
                                 context.ProcessingState <> "processing"
        Dim chatLabel = If(context.ChatType = BridgitChatType.VizViewer, "visualization", "finished report")
        Dim renderedDataLabel = If(context.ChatType = BridgitChatType.VizViewer, "visualization data", "report data")
        Dim sb As New StringBuilder()
        sb.AppendLine($"[Host context: {chatLabel} viewer state]")
        sb.AppendLine($"This host context describes the currently open {chatLabel}. It was generated by VDM, not typed by the user.")
        sb.AppendLine($"Use it to answer questions about report construction, source query metadata, parameters, layout metadata, and, only after processing is ready, rendered {renderedDataLabel}.")
        sb.AppendLine()
        sb.AppendLine("Rules:")
        sb.AppendLine($"- This session's current revision is {context.Revision}. The saved prompts below are authoritative, including empty values.")
        ' A revision above 1 means the report has been refreshed, so the model is told that
        ' earlier answers describe historical states.
        If context.Revision > 1 Then
            sb.AppendLine("- The report has refreshed. Earlier conversation answers, summaries, attachments, and saved prompts describe historical report states. Preserve that conversation for historical questions, but do not use it as evidence for current values. Use this revision's context and inspection for current-value questions.")
        End If
        sb.AppendLine("- While processing_state is not ready, you may answer questions about report construction, source SQL, parameters, filters, fields, layout metadata, and how the report is built.")
        ' Exactly one of two rules is added: a request to inspect artifacts when they are
        ' available, or a refusal to answer data questions while processing is not ready.
        If canInspectArtifact Then
            sb.AppendLine("- Current report artifacts are available for inspection. If the initial summary is not ready, request artifact inspection for current-data questions before answering.")
        Else
            sb.AppendLine($"- While processing_state is not ready, do not answer questions about rendered data, totals, counts, amounts, trends, row contents, or values. Say the {renderedDataLabel} analysis is still processing.")
        End If
        sb.AppendLine($"- Once processing_state is ready, you may answer questions about the rendered {renderedDataLabel} using the rendered text, data snapshot, and initial analysis below.")
        sb.AppendLine("- Return verificationStatus on every turn as verified_from_context, inspection_required, not_verified, or ambiguous. Return evidenceSources with the context sections that support the answer and missingEvidence when verification is incomplete.")
        sb.AppendLine("- For exact values, rankings, row or group comparisons, category comparisons, totals, broad best/top/highest/lowest questions, or calculations not fully shown in one supplied context section, set artifactInspectionRequired=true and verificationStatus=inspection_required.")
        sb.AppendLine("- Set artifactInspectionQuestion to a self-contained, report-neutral verification question that preserves every scope, filter, metric, grouping, and calculation in the user's request. The host will perform the same grounded artifact inspection used by viewer voice and will replace the provisional answer with the verified result.")
        sb.AppendLine("- When artifactInspectionRequired=false, set artifactInspectionQuestion to an empty string. Do not claim an exact answer is verified when the supplied context does not prove it.")
        sb.AppendLine("- Do not build, modify, apply, preview, or run report SQL, layout, filters, or parameters in this viewer.")
        sb.AppendLine("- If the user explicitly asks to investigate, revise, build, or continue the report in Query Builder, set queryBuilderHandoffRequested=true and select investigate_query, revise_query, or open_query_builder for handoffRequestKind.")
        sb.AppendLine("- The host captures the user's original message for the handoff. Do not reproduce report rows, values, artifact excerpts, inspection output, SQL, or inferred evidence for the handoff.")
        sb.AppendLine("- If a handoff is requested, answer with a short confirmation that the request is ready in Query Builder; do not claim it has run or changed anything.")
        sb.AppendLine()

        ' Short fields go on single label lines and long fields become headed blocks. Blank values
        ' are skipped by both helpers, except the saved prompts, which get an explicit "(empty for
        ' the current report)" so the model treats an empty prompt as authoritative.
        AppendViewerContextLine(sb, "processing_state", If(context.ProcessingState, ""))
        AppendViewerContextLine(sb, "processing_message", If(context.ProcessingMessage, ""))
        AppendViewerContextLine(sb, "viewer", context.ViewerName)
        AppendViewerContextLine(sb, "report", context.ReportName)
        AppendViewerContextLine(sb, "connection_profile", context.ConnectionName)
        AppendViewerContextBlock(sb, "saved_report_system_prompt", If(String.IsNullOrWhiteSpace(context.ReportSystemPrompt), "(empty for the current report)", context.ReportSystemPrompt))
        AppendViewerContextBlock(sb, "saved_report_user_prompt", If(String.IsNullOrWhiteSpace(context.ReportUserPrompt), "(empty for the current report)", context.ReportUserPrompt))
        AppendViewerContextBlock(sb, "construction_metadata", context.Metadata)
        AppendViewerContextBlock(sb, "safe_bridgit_workspace_handoff", context.SafeWorkspaceHandoff)
        ' Rendered analysis, text and data snapshot are added only when the state is ready, which
        ' matches the rule lines written above.
        If isReady Then
            AppendViewerContextBlock(sb, "initial_llm_report_analysis", context.InitialAnalysisText)
            AppendViewerContextBlock(sb, "rendered_report_text", context.RenderedText)
            AppendViewerContextBlock(sb, "rendered_data_snapshot", context.DataSnapshot)
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes "label: value" with the value trimmed, and writes nothing for a blank value.
    ''' </summary>
    Private Shared Sub AppendViewerContextLine(sb As StringBuilder, label As String, value As String)
        If String.IsNullOrWhiteSpace(value) Then Return
        sb.Append(label)
        sb.Append(": ")
        sb.AppendLine(value.Trim())
    End Sub

    ''' <summary>
    ''' Writes a blank line, a "## label" heading, and the value passed through the registry's
    ''' BuildInstructionWindow with a 30000 argument instead of appending it raw.
    ''' </summary>
    Private Shared Sub AppendViewerContextBlock(sb As StringBuilder, label As String, value As String)
        If String.IsNullOrWhiteSpace(value) Then Return
        sb.AppendLine()
        sb.AppendLine("## " & label)
        sb.AppendLine(ReportViewerVoiceContextRegistry.BuildInstructionWindow(value, 30000))
    End Sub

    ''' <summary>
    ''' Returns a new list in the original order with null entries dropped. A message that has a
    ''' data-URI attachment is rebuilt from its role and text only, which drops all of its other
    ''' contents. A null input gives an empty array.
    ''' </summary>
    Private Shared Function StripDataUriAttachmentsFromMessages(messages As IEnumerable(Of ChatMessage)) As IEnumerable(Of ChatMessage)
        If messages Is Nothing Then Return Array.Empty(Of ChatMessage)()

        Dim processedMessages As New List(Of ChatMessage)()
        For Each message In messages
            If message Is Nothing Then Continue For

            If HasDataUriAttachment(message) Then
                processedMessages.Add(New ChatMessage(message.Role, If(message.Text, String.Empty)))
            Else
                processedMessages.Add(message)
            End If
        Next

        Return processedMessages
    End Function

    ''' <summary>
    ''' Returns a copy of the messages in which the last user message is rebuilt as its text
    ''' followed by one HostedFileContent per file id. Earlier messages are untouched, and if there
    ''' is no user message the copy comes back unchanged.
    ''' </summary>
    Private Shared Function AttachHostedFilesToLatestUserMessage(messages As IEnumerable(Of ChatMessage),
                                                                 fileIds As IEnumerable(Of String)) As IEnumerable(Of ChatMessage)
        Dim processedMessages As New List(Of ChatMessage)(If(messages, Enumerable.Empty(Of ChatMessage)()))
        ' Ids are trimmed, blank ones are dropped, and duplicates are removed case-sensitively.
        ' For example, {" f1", "f1", ""} yields a single "f1".
        Dim hostedFileIds = If(fileIds, Enumerable.Empty(Of String)()).
            Where(Function(fileId) Not String.IsNullOrWhiteSpace(fileId)).
            Select(Function(fileId) fileId.Trim()).
            Distinct(StringComparer.Ordinal).
            ToList()
        If hostedFileIds.Count = 0 Then Return processedMessages

        For index = processedMessages.Count - 1 To 0 Step -1
            Dim message = processedMessages(index)
            If message Is Nothing OrElse message.Role <> ChatRole.User Then Continue For

            ' The rebuilt message keeps only the original text. Any other contents already on that
            ' message are not carried over.
            Dim contents As New List(Of AIContent) From {
                New TextContent(If(message.Text, String.Empty))
            }
            contents.AddRange(hostedFileIds.Select(Function(fileId) CType(New HostedFileContent(fileId), AIContent)))
            processedMessages(index) = New ChatMessage(ChatRole.User, contents)
            Exit For
        Next

        Return processedMessages
    End Function

    ''' <summary>
    ''' Uses reflection to look for a "Uri" property and then a "Data" property, and returns the
    ''' first value that is a Uri or string beginning with "data:" in any case. Values of other
    ''' types, such as byte arrays, are skipped, and dataUri is set to Nothing whenever the result
    ''' is False.
    ''' </summary>
    Private Shared Function TryGetDataUriFromContent(content As Object, ByRef dataUri As String) As Boolean
        dataUri = Nothing
        If content Is Nothing Then Return False

        For Each propertyName In {"Uri", "Data"}
            Dim propertyInfo = content.GetType().GetProperty(propertyName)
            If propertyInfo Is Nothing Then Continue For

            Dim rawValue = propertyInfo.GetValue(content)
            Dim candidate = TryCast(rawValue, Uri)?.OriginalString
            If String.IsNullOrWhiteSpace(candidate) Then candidate = TryCast(rawValue, String)
            If String.IsNullOrWhiteSpace(candidate) Then Continue For
            If Not candidate.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then Continue For

            dataUri = candidate
            Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' The instruction always goes first, ahead of any existing system messages. A null message
    ''' list yields just the instruction.
    ''' </summary>
    Private Shared Function PrependUploadedFileImmediateAnswerInstruction(messages As IEnumerable(Of ChatMessage)) As IEnumerable(Of ChatMessage)
        Dim instructedMessages As New List(Of ChatMessage) From {
            New ChatMessage(ChatRole.System, UploadedFileImmediateAnswerInstruction)
        }
        instructedMessages.AddRange(If(messages, Enumerable.Empty(Of ChatMessage)()))
        Return instructedMessages
    End Function

    ''' <summary>
    ''' Adds an instruction at most once. A blank instruction returns the existing text unchanged,
    ''' even if it is Nothing, and blank existing text returns the trimmed instruction. Otherwise
    ''' the trimmed texts are joined by a blank line, so "A" plus "B" gives "A", a blank line, "B".
    ''' </summary>
    Private Shared Function AppendInstruction(existingInstructions As String, instruction As String) As String
        Dim sourceInstructions = If(existingInstructions, "").Trim()
        Dim requiredInstruction = If(instruction, "").Trim()
        If String.IsNullOrWhiteSpace(requiredInstruction) Then Return existingInstructions
        If String.IsNullOrWhiteSpace(sourceInstructions) Then Return requiredInstruction
        ' The ordinal containment check makes repeated calls idempotent: appending "B" again to
        ' that result returns it unchanged.
        If sourceInstructions.Contains(requiredInstruction, StringComparison.Ordinal) Then Return existingInstructions
        Return sourceInstructions & vbCrLf & vbCrLf & requiredInstruction
    End Function

    ''' <summary>
    ''' Walks the messages from newest to oldest, looking only at user messages that are non-blank
    ''' and carry no hidden feedback marker. It skips the first one found, which is the latest
    ''' request, and returns the next one with internal markers stripped. For example, user "A",
    ''' assistant, user "B" gives "A".
    ''' </summary>
    Private Shared Function GetPriorVisibleUserText(messages As IEnumerable(Of ChatMessage)) As String
        If messages Is Nothing Then Return ""

        Dim sawLatestUserMessage = False
        For Each message In messages.Reverse()
            If message Is Nothing OrElse message.Role <> ChatRole.User Then Continue For

            Dim text = If(message.Text, "").Trim()
            If String.IsNullOrWhiteSpace(text) OrElse text.Contains(ReportBuilderHiddenFeedbackMarker, StringComparison.Ordinal) Then
                Continue For
            End If

            text = StripReportBuilderInternalMarkers(text).Trim()
            ' The latest message is only marked as seen and skipped after stripping, so a latest
            ' message that strips down to nothing still counts as the latest.
            If Not sawLatestUserMessage Then
                sawLatestUserMessage = True
                Continue For
            End If

            Return text
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Returns the latest text alone unless there is prior text and the latest looks like a
    ''' modification. For example, prior "sales by region" with latest "also sort by total" becomes
    ''' "sales by region", a blank line, "Follow-up change: also sort by total".
    ''' </summary>
    Private Shared Function BuildEffectiveReportBuilderUserRequest(latestUserText As String, priorUserText As String) As String
        Dim latest = If(latestUserText, "").Trim()
        If String.IsNullOrWhiteSpace(latest) Then Return ""

        Dim prior = If(priorUserText, "").Trim()
        If String.IsNullOrWhiteSpace(prior) OrElse Not IsReportBuilderFollowUpModification(latest) Then
            Return latest
        End If

        Return String.Join(vbCrLf & vbCrLf,
                           prior,
                           $"Follow-up change: {latest}")
    End Function

    ''' <summary>
    ''' Matches whole words only, ignoring case. "Sort" and "order" match, but "ordering" does not,
    ''' because \b requires a word boundary straight after the keyword.
    ''' </summary>
    Private Shared Function IsReportBuilderFollowUpModification(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text,
                             "\b(add|also|change|update|revise|modify|remove|drop|omit|exclude|include|without|instead|replace|split|separate|break|combine|group|sort|order|filter|where|rename|alias|move|front|before|after)\b",
                             RegexOptions.IgnoreCase)
    End Function

End Class
