' Holds part of a delegating chat client: its injected dependencies, shared caches and the helpers
' for the Finished Report designer flow. PrepareFinishedReportReferences rewrites user attachments
' into model-ready content and records their bytes per chat id. ExpandFinishedReportReferences and
' GroundFinishedReportImageOperations later read those bytes, and they throw if the chat has no
' entry, so preparation must run first for that chat. PrepareFinishedReportDesignerMessages builds
' the system messages around the conversation. NormalizeFinishedReportDesignerResponseAsync
' validates the model's contract, attaches image bytes, applies checkpoints through
' ApplyFinishedReportCheckpointAsync and handles undo. The remaining helpers resolve chat ids and
' settings through fallback chains and cache file ids under a lock.
Option Compare Text

Imports System.Net.Http
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Chat
Imports Markdig
Imports Microsoft.Extensions.AI
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    Private ReadOnly _apiKey As String
    Private ReadOnly _chatClientFactory As IBridgitChatClientFactory
    Private ReadOnly _visualizeDesignerOrchestrator As IVisualizeWorkflowOrchestrator
    Private ReadOnly _boundaries As BridgitChatBoundaries
    Private ReadOnly _finishedReportGenerator As IFinishedReportDesignGenerator
    ''' <summary>
    ''' Maps each chat id to its uploaded files, keyed by file name with ordinal comparison.
    ''' PrepareFinishedReportReferences replaces the entry on every call instead of merging, so it
    ''' reflects only the attachments in the latest message list.
    ''' </summary>
    Private ReadOnly _finishedReportReferenceFiles As ConcurrentDictionary(Of String, Dictionary(Of String, Byte()))
    ''' <summary>
    ''' These three keys tag system messages through AdditionalProperties with the value True.
    ''' IsFinishedReportContextMessage uses them to find and drop earlier copies before fresh ones
    ''' are added.
    ''' </summary>
    Private Const FinishedReportSnapshotKey As String = "finishedReportDesignerSnapshot"
    Private Const FinishedReportPrefixKey As String = "finishedReportDesignerPrefix"
    Private Const FinishedReportInventoryKey As String = "finishedReportDesignerInventory"
    Private Const ReportBuilderHiddenFeedbackMarker As String = "[[REPORTBUILDER_INTERNAL_REVIEW]]"
    Private Const ReportBuilderDiscoveryRequestMarker As String = "[[REPORTBUILDER_DISCOVERY_REQUEST]]"
    Private Const ReportBuilderVoiceWorkflowHandoffMarker As String = "[[REPORTBUILDER_VOICE_WORKFLOW_HANDOFF]]"
    Private Const RetrievalIndexingNotice As String =
        "Knowledge indexing is running in the background to improve future answers. " &
        "You can keep working; until indexing completes, responses may rely on the previous knowledge index and may be less complete."

    ' ---------- helpers ----------
    Private Shared ReadOnly _fileIdCache As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Guards _fileIdCache. That is a plain Dictionary shared by every instance, so
    ''' TryGetCachedFileId and SetCachedFileId both take this lock.
    ''' </summary>
    Private Shared ReadOnly _fileIdCacheLock As New Object()

    Private Shared ReadOnly _chatClientCache As New ConcurrentDictionary(Of String, IChatClient)(StringComparer.Ordinal)
    Private Shared ReadOnly _reportBuilderDiscoveryActiveByChatId As New ConcurrentDictionary(Of String, Boolean)(StringComparer.Ordinal)
    ''' <summary>
    ''' Case-insensitive matching lets JSON property names bind regardless of their casing.
    ''' </summary>
    Private Shared ReadOnly ReportBuilderJsonOptions As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True
    }

    ''' <summary>
    ''' Non-user messages pass through unchanged. Each user message is cloned with a rebuilt content
    ''' list in which every part that yields bytes is turned into a form the model can use.
    ''' Workbooks and images are also remembered under their resolved file names for later lookups
    ''' in this chat.
    ''' </summary>
    Private Function PrepareFinishedReportReferences(chatId As String, messages As IEnumerable(Of ChatMessage)) As List(Of ChatMessage)
        Dim files As New Dictionary(Of String, Byte())(StringComparer.Ordinal)
        Dim preparedMessages As New List(Of ChatMessage)()
        ' Counts only the parts that produce bytes, across all user messages. For example, the
        ' third binary attachment in the conversation gets index 3, whichever message it sits in.
        Dim uploadIndex As Integer = 0

        For Each message In messages
            If message.Role <> ChatRole.User Then
                preparedMessages.Add(message)
            Else
                Dim contents As New List(Of AIContent)()
                For Each content In message.Contents
                    Dim bytes As Byte() = Nothing
                    Dim mediaType As String = ""
                    Dim dataUri As String = ""
                    Dim dataContent = TryCast(content, DataContent)
                    If dataContent IsNot Nothing Then
                        bytes = dataContent.Data.ToArray()
                        mediaType = dataContent.MediaType
                        ' For DataContent, only a data URI prefix is rebuilt, from the full media
                        ' type. The media type is then cut at the first semicolon, so "text/csv;
                        ' charset=utf-8" becomes "text/csv" for the comparisons below.
                        dataUri = "data:" & mediaType & ";base64,"
                        mediaType = mediaType.Split({";"c}, StringSplitOptions.None)(0).Trim()
                    ElseIf TryGetDataUriFromContent(content, dataUri) Then
                        TryParseDataUri(dataUri, mediaType, bytes)
                    End If

                    If bytes Is Nothing Then
                        contents.Add(content)
                    Else
                        uploadIndex += 1
                        Dim fileName = ResolveOpenAiUploadFileName(content, dataUri, mediaType, bytes, uploadIndex)
                        ' Workbooks are recognized by the extension of the resolved name, not by
                        ' media type. They are stored for ExpandFinishedReportReferences and
                        ' expanded here with no range selection.
                        If String.Equals(Path.GetExtension(fileName), ".xlsx", StringComparison.OrdinalIgnoreCase) Then
                            files(fileName) = bytes
                            contents.AddRange(FinishedReportDesignerReferenceService.WorkbookContents(fileName, bytes, Nothing))
                        ElseIf mediaType.StartsWith("image/", StringComparison.OrdinalIgnoreCase) Then
                            ' Images are stored and sent with a text label carrying the file name.
                            ' That name is what set_image operations must cite exactly in
                            ' GroundFinishedReportImageOperations.
                            files(fileName) = bytes
                            contents.Add(New TextContent("Uploaded image reference: " & fileName))
                            contents.Add(New DataContent(bytes, mediaType))
                        ElseIf String.Equals(mediaType, "text/plain", StringComparison.OrdinalIgnoreCase) OrElse
                               String.Equals(mediaType, "text/csv", StringComparison.OrdinalIgnoreCase) Then
                            ' Plain text and CSV are inlined as UTF-8 text and not stored, so
                            ' later reference lookups cannot find them.
                            contents.Add(New TextContent("Uploaded text reference: " & fileName & vbCrLf & Encoding.UTF8.GetString(bytes)))
                        ElseIf String.Equals(mediaType, "application/pdf", StringComparison.OrdinalIgnoreCase) AndAlso dataContent IsNot Nothing Then
                            contents.Add(New UriContent(New Uri("data:application/pdf;name=" & Uri.EscapeDataString(fileName) & ";base64," & Convert.ToBase64String(bytes)), mediaType))
                        Else
                            contents.Add(content)
                        End If
                    End If
                Next

                ' Working on a clone keeps the caller's message object from getting the rewritten
                ' content list.
                Dim clonedMessage = message.Clone()
                clonedMessage.Contents = contents
                preparedMessages.Add(clonedMessage)
            End If
        Next

        ' Stores an empty dictionary when there are no uploads, so later lookups find the chat but
        ' no file names.
        _finishedReportReferenceFiles(chatId) = files
        Return preparedMessages
    End Function

    ''' <summary>
    ''' Groups the requested ranges by file name and expands each workbook once with all of its
    ''' ranges. A null request list yields an empty result, but it still throws when the chat has no
    ''' stored files.
    ''' </summary>
    Private Function ExpandFinishedReportReferences(chatId As String, requests As IEnumerable(Of FinishedReportDesignerReferenceRange)) As IEnumerable(Of AIContent)
        Dim contents As New List(Of AIContent)()
        Dim files As Dictionary(Of String, Byte()) = Nothing
        If Not _finishedReportReferenceFiles.TryGetValue(chatId, files) Then
            Throw New InvalidOperationException("The reference workbook is no longer in this conversation.")
        End If

        For Each referenceGroup In If(requests, Enumerable.Empty(Of FinishedReportDesignerReferenceRange)()).GroupBy(Function(item) item.fileName)
            Dim bytes As Byte() = Nothing
            ' Names match exactly and case-sensitively, because the stored dictionary uses an
            ' ordinal comparer.
            If Not files.TryGetValue(referenceGroup.Key, bytes) Then
                Throw New InvalidOperationException(String.Format("Reference workbook '{0}' is unavailable.", referenceGroup.Key))
            End If
            contents.AddRange(FinishedReportDesignerReferenceService.WorkbookContents(referenceGroup.Key, bytes, referenceGroup))
        Next

        Return contents
    End Function

    Private Shared Function IsFinishedReportDesignerChatType(settings As BridgeitSettings) As Boolean
        Return settings IsNot Nothing AndAlso settings.ChatType = BridgitChatType.FRDesigner
    End Function

    Private Shared Function FinishedReportDesignerGuidance() As String
        Return ReportBuilderPromptCatalog.FinishedReportDesignerAgent()
    End Function

    ''' <summary>
    ''' For chats that are not designer chats, returns the same list and sets revision to an empty
    ''' string. Otherwise the result is ordered as: guidance prefix, the conversation without old
    ''' prefix and inventory messages, a fresh inventory, and finally the current snapshot. Calling
    ''' it repeatedly therefore keeps exactly one of each tagged message.
    ''' </summary>
    Private Shared Function PrepareFinishedReportDesignerMessages(
        messages As List(Of ChatMessage),
        chatId As String,
        settings As BridgeitSettings,
        ByRef revision As String) As List(Of ChatMessage)

        revision = ""
        If Not IsFinishedReportDesignerChatType(settings) Then
            Return messages
        End If

        Dim snapshot As FinishedReportDesignerSnapshot = Nothing
        ' With no captured snapshot for this chat there is no report to design against, so the
        ' request fails before any messages are built.
        If Not FinishedReportDesignerBridgitRegistry.TryCaptureForConversation(chatId, snapshot) Then
            Throw New InvalidOperationException("Open a Finished Report with query results in the Designer before requesting a design.")
        End If
        revision = snapshot.Revision
        ' A working snapshot is taken at the captured revision. When that yields Nothing, the
        ' first capture is kept, so snapshot is never Nothing afterwards.
        snapshot = If(
            FinishedReportDesignerBridgitRegistry.CaptureWorkingSnapshot(chatId, revision, Nothing, False),
            snapshot)

        ' Old snapshot messages are not filtered here; ReplaceFinishedReportSnapshot removes them
        ' after the inventory has been appended.
        Dim conversation = messages.Where(Function(message) Not IsFinishedReportContextMessage(message, FinishedReportPrefixKey) AndAlso Not IsFinishedReportContextMessage(message, FinishedReportInventoryKey)).ToList()
        conversation.Insert(0, New ChatMessage(
            ChatRole.System,
            FinishedReportDesignerGuidance() & vbCrLf & vbCrLf &
            FinishedReportDesignerContextService.DescribeCapabilityMessage() & vbCrLf &
            FinishedReportDesignerCapabilities.Describe()) With {.AdditionalProperties = New AdditionalPropertiesDictionary From {{FinishedReportPrefixKey, True}}})
        conversation.Add(New ChatMessage(ChatRole.System, FinishedReportDesignerKnowledge.Inventory(snapshot.ConnectionName)) With {.AdditionalProperties = New AdditionalPropertiesDictionary From {{FinishedReportInventoryKey, True}}})
        ReplaceFinishedReportSnapshot(conversation, snapshot.Context)
        Return conversation
    End Function

    ''' <summary>
    ''' Visual Basic Async functions cannot take ByRef parameters, so the revision comes back as
    ''' part of a tuple. The work itself runs synchronously.
    ''' </summary>
    Private Shared Async Function PrepareFinishedReportDesignerMessagesAsync(
        messages As List(Of ChatMessage),
        chatId As String,
        settings As BridgeitSettings) As Task(Of (Messages As List(Of ChatMessage), Revision As String))

        Dim revision As String = Nothing
        Await Task.CompletedTask
        Dim preparedMessages = PrepareFinishedReportDesignerMessages(messages, chatId, settings, revision)
        Return (preparedMessages, revision)
    End Function

    ''' <summary>
    ''' A message matches only if it has the System role and the tag value equals True. A user
    ''' message carrying the same key is not treated as context.
    ''' </summary>
    Private Shared Function IsFinishedReportContextMessage(message As ChatMessage, key As String) As Boolean
        Return message.Role = ChatRole.System AndAlso
               message.AdditionalProperties IsNot Nothing AndAlso
               message.AdditionalProperties.ContainsKey(key) AndAlso
               Equals(message.AdditionalProperties(key), True)
    End Function

    ''' <summary>
    ''' Throws before touching the list, so on a blank context any existing snapshot message stays
    ''' in place.
    ''' </summary>
    Private Shared Sub ReplaceFinishedReportSnapshot(messages As List(Of ChatMessage), context As String)
        If String.IsNullOrWhiteSpace(context) Then
            Throw New InvalidOperationException("The current report context is unavailable.")
        End If
        ' Removes every tagged snapshot and then appends a single new one at the end, so the
        ' latest report context is always the last message.
        messages.RemoveAll(Function(message) IsFinishedReportContextMessage(message, FinishedReportSnapshotKey))
        messages.Add(New ChatMessage(
            ChatRole.System,
            FinishedReportDesignerContextService.WithoutDuplicateCapabilities(context)) With {
            .AdditionalProperties = New AdditionalPropertiesDictionary From {
                {FinishedReportSnapshotKey, True}
            }
        })
    End Sub

    ''' <summary>
    ''' Responses from which no designer contract can be captured are returned untouched. A captured
    ''' contract is logged, checked against the response policy, has its image operations grounded,
    ''' and goes through a checkpoint attempt without a hint. After that, handling branches on
    ''' responseKind.
    ''' </summary>
    Private Async Function NormalizeFinishedReportDesignerResponseAsync(
        prepared As PreparedChatRequest,
        response As ChatResponse,
        client As IChatClient,
        cancellationToken As CancellationToken) As Task(Of ChatResponse)

        If Not CurrentFinishedReportDesigner.TryCapture(response, prepared.FinishedReportRevision, prepared.FinishedReportContract) Then
            Return response
        End If
        Dim contract = prepared.FinishedReportContract
        BridgitChatLogger.LogEvent(
            prepared.ChatId,
            "frdesigner.bridgehou.contract_ready",
            New With {
                .interaction = contract.interaction,
                .response_kind = contract.responseKind,
                .operation_count = contract.operations.Count,
                .verification_count = contract.verificationRequests.Count,
                .checkpoint_id = contract.checkpointId,
                .final_for_revision = contract.finalForRevision
            },
            "frbridgehou",
            "FRDesigner")

        Dim issues As List(Of String) = Nothing
        If Not FinishedReportDesignerVerificationService.TryValidateResponsePolicy(contract, issues) Then
            ' All policy issues are reported together, one per line, in a single exception.
            Throw New InvalidOperationException(String.Join(
                vbCrLf,
                issues))
        End If

        ' Grounding runs before any checkpoint is applied, so set_image operations already carry
        ' their bytes when TryApplyAsync sees them.
        GroundFinishedReportImageOperations(prepared.ChatId, contract)

        Dim replacement = Await ApplyFinishedReportCheckpointAsync(
            prepared,
            response,
            contract,
            Nothing,
            Nothing,
            cancellationToken)
        If replacement IsNot Nothing Then
            Return replacement
        End If

        Select Case contract.responseKind

            Case "propose_change"
                ValidateFinishedReportRuntimeCompatibility(contract)
                Return response

            Case "apply_change"
                ' FirstOrDefault on KeyValuePair gives a pair with a Nothing key when no hint
                ' matches the checkpoint id. The blank-key test below relies on that.
                Dim applyHint = prepared.FinishedReportAssistantHints.FirstOrDefault(Function(entry) String.Equals(entry.Key, contract.checkpointId, StringComparison.Ordinal))

                ' Pending verifications are those with a request id that have neither passed nor
                ' been processed.
                Dim requestedVerifications = prepared.FinishedReportVerificationMessages.Where(Function(message) Not String.IsNullOrWhiteSpace(message.requestId) AndAlso Not message.passed AndAlso Not message.processed).ToList()
                ' Retries the checkpoint with the stored hint only when there are pending
                ' verifications and a hint exists for this checkpoint.
                If requestedVerifications.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(applyHint.Key) Then
                    Return Await ApplyFinishedReportCheckpointAsync(
                        prepared,
                        response,
                        contract,
                        applyHint.Key,
                        applyHint.Value,
                        cancellationToken)
                End If

                ValidateFinishedReportRuntimeCompatibility(contract)

                ' A final-for-revision block supplies its own checkpoint id and proposal revision
                ' as the hint.
                If contract.finalForRevision IsNot Nothing Then
                    prepared.ThinkingCallback("Final merge passed. Accepting the checkpoint.")
                    Return Await ApplyFinishedReportCheckpointAsync(
                        prepared,
                        response,
                        contract,
                        contract.finalForRevision.checkpointId,
                        contract.finalForRevision.proposalRevision,
                        cancellationToken)
                End If

                ' An apply_change that has no pending-verification retry and no final-for-revision
                ' block is rejected.
                Throw New InvalidOperationException("Finished Report applying edits must include SetReportDefinition for the accepted checkpoint revision.")

            Case "undo_last"
                Dim undone = FinishedReportDesignerBridgitRegistry.UndoLastReviewed(prepared.ChatId)
                ' The wording depends on whether UndoLastReviewed returned an earlier reviewed
                ' state. Nothing means the report returns to discussion.
                Dim content = If(
                    undone Is Nothing,
                    "The last reviewed change was removed. The report is back under discussion.",
                    "The last reviewed change was removed. We are back at the earlier reviewed version.")
                Return New ChatResponse(New ChatMessage(ChatRole.Assistant, content))

            Case Else
                Return response

        End Select
    End Function

    ''' <summary>
    ''' Builds a checkpoint hint only when checkpointId is not blank; otherwise the default pair
    ''' with a Nothing key is passed. On success, the prepared request takes the applied contract,
    ''' proposal, revision, result messages and definition. Its policy, hints and verification
    ''' messages are cleared, so later steps do not reuse stale state.
    ''' </summary>
    Private Shared Async Function ApplyFinishedReportCheckpointAsync(
        prepared As PreparedChatRequest,
        response As ChatResponse,
        contract As FinishedReportDesignerAssistantContract,
        checkpointId As String,
        pendingVerification As String,
        cancellationToken As CancellationToken) As Task(Of ChatResponse)

        Dim hint As KeyValuePair(Of String, String) = Nothing
        If Not String.IsNullOrWhiteSpace(checkpointId) Then
            hint = New KeyValuePair(Of String, String)(checkpointId, pendingVerification)
        End If
        Dim application = Await FinishedReportDesignerCheckpointService.TryApplyAsync(
            prepared.ChatId,
            prepared.FinishedReportRevision,
            contract,
            prepared.FinishedReportVerificationMessages,
            hint,
            cancellationToken)
        ' Nothing from TryApplyAsync means there is no checkpoint to apply, and the model's
        ' response stands.
        If application Is Nothing Then
            Return response
        End If

        Dim verifications = application.VerificationMessages

        ' A candidate widget plan takes precedence: it is returned as assistant text before the
        ' success check, and the prepared request is left unchanged.
        If Not String.IsNullOrWhiteSpace(application.CandidateWidgetPlanJson) Then
            Return New ChatResponse(New ChatMessage(
                ChatRole.Assistant,
                application.CandidateWidgetPlanJson))
        End If

        If Not application.Succeeded Then
            Dim firstFailure = verifications.FirstOrDefault(Function(message) Not message.passed)
            ' Uses the message of the first failed verification and falls back to the result's
            ' error message when there is none.
            Throw New InvalidOperationException(If(
                firstFailure?.message,
                application.Result?.ErrorMessage))
        End If

        ' Checks again with the apply result so that any runtime-compatibility issues it reports
        ' are enforced.
        ValidateFinishedReportRuntimeCompatibility(application.Contract, application.Result)
        prepared.FinishedReportContract = application.Contract
        prepared.FinishedReportProposal = application.Contract.proposal
        prepared.FinishedReportRevision = application.Revision
        prepared.FinishedReportPolicy = Nothing
        prepared.FinishedReportAssistantHints.Clear()
        prepared.FinishedReportVerificationMessages.Clear()
        prepared.FinishedReportResultMessages = application.ResultMessages
        prepared.FinishedReportDefinition = application.Result.Definition

        Await BridgitChatLogger.LogTimedEventAsync(
            prepared.ChatId,
            "frdesigner.bridgehou.after_verification",
            New With {
                .checkpoint_id = checkpointId,
                .applied_operations = application.Contract.operations.Count,
                .verification_count = verifications.Count,
                .failures = verifications.Where(Function(message) Not message.passed).Count(),
                .final_for_revision = application.Contract.finalForRevision IsNot Nothing
            },
            "FRDesigner")

        If application.Contract.finalForRevision IsNot Nothing Then
            Await BridgitChatLogger.LogEventAsync(
                prepared.ChatId,
                "frdesigner.review.final_passed",
                New With {
                    .checkpoint_id = application.Contract.finalForRevision.checkpointId,
                    .proposal_revision = application.Contract.finalForRevision.proposalRevision,
                    .criteria_count = application.Contract.finalForRevision.criteria.Count
                },
                "frdesigner.review",
                "FRDesigner")
            ' A passed final review replaces the model's reply with an approval message built from
            ' the review criteria.
            Return New ChatResponse(New ChatMessage(
                ChatRole.Assistant,
                FinishedReportDesignerChatService.ReviewApprovedContent(application.Contract.finalForRevision.criteria)))
        End If

        Return response
    End Function

    ''' <summary>
    ''' Every set_image operation must name a file stored for this chat, with exact case, and carry
    ''' a png, jpg, jpeg or gif extension, compared without regard to case. Stored workbooks also
    ''' fail the extension test. The matching bytes are attached to the operation.
    ''' </summary>
    Private Sub GroundFinishedReportImageOperations(
        chatId As String,
        contract As FinishedReportDesignerAssistantContract)

        For Each operation In contract.operations.Where(Function(item) item.operation = "set_image")
            Dim files As Dictionary(Of String, Byte()) = Nothing
            Dim bytes As Byte() = Nothing
            If Not _finishedReportReferenceFiles.TryGetValue(chatId, files) OrElse
               Not files.TryGetValue(operation.referenceFileName, bytes) OrElse
               Not {".png", ".jpg", ".jpeg", ".gif"}.Contains(Path.GetExtension(operation.referenceFileName), StringComparer.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException(
                    "Use the exact name of an image uploaded in this conversation for set_image.")
            End If
            operation.ImageBytes = bytes
        Next
    End Sub

    ''' <summary>
    ''' A missing or empty runtimeTargets list counts as requiring QuaneVo compatibility.
    ''' </summary>
    Private Shared Function RequiresQuaneVoCompatibility(contract As FinishedReportDesignerAssistantContract) As Boolean
        ' For example, runtimeTargets of {"desktop"} gives False, while {"QuaneVo"} gives True
        ' because the comparison ignores case.
        Dim targets = contract.designBrief?.runtimeTargets
        Return targets Is Nothing OrElse
               targets.Count = 0 OrElse
               targets.Contains("quanevo", StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Undo responses are exempt. For other responses, scripted_points chart series are rejected
    ''' whenever compatibility is required.
    ''' </summary>
    Private Shared Sub ValidateFinishedReportRuntimeCompatibility(
        contract As FinishedReportDesignerAssistantContract,
        Optional result As FinishedReportDesignerApplyResult = Nothing)

        If contract.responseKind = "undo_last" Then
            Return
        End If

        If RequiresQuaneVoCompatibility(contract) Then
            If contract.operations.Any(Function(operation) operation.operation = "set_chart_series" AndAlso
                                                         operation.chartRendering = "scripted_points") Then
                Throw New InvalidOperationException(
                    "QuaneVo-compatible reports cannot use the desktop-only scripted_points bridge. Use native chart bindings, report calculated argument fields, declared native summaries and chart filters; or self-contained set_report_scripts code using the assigned rows and reporting libraries. " &
                    "Preserve the requested scope, filters and grain. Use series pointSortOrder/pointSortKey and native colors for presentation. Do not change query data or binding.")
            End If
            ' Issues reported by the apply result are enforced only when QuaneVo compatibility
            ' is required.
            If result IsNot Nothing AndAlso result.RuntimeCompatibilityIssues.Count > 0 Then
                Throw New InvalidOperationException(String.Join(vbCrLf, result.RuntimeCompatibilityIssues))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Completes synchronously. The knowledge settings are resolved for the registry's current chat
    ''' id rather than anything taken from the arguments.
    ''' </summary>
    Private Async Function ReviewFinishedReportCandidateAsync(
        client As IChatClient,
        messages As IEnumerable(Of ChatMessage),
        contract As FinishedReportDesignerAssistantContract,
        candidate As FinishedReportDesignerApplyResult,
        cancellationToken As CancellationToken) As Task(Of FinishedReportDesignerReviewContract)

        Await Task.CompletedTask
        Return FinishedReportDesignerReviewContract.Create(
            FinishedReportDesignerChatService.Current,
            client,
            messages,
            contract,
            candidate,
            HasSystemCardMetadata(ResolveReportBuilderKnowledgeSettings(FinishedReportDesignerBridgitRegistry.CurrentChatId, ResolveScopedSettings(FinishedReportDesignerBridgitRegistry.CurrentChatId))))
    End Function

    ''' <summary>
    ''' Tries the ambient tool scope first, then the registry for a non-blank chat id, and finally
    ''' builds default settings, so it never returns Nothing.
    ''' </summary>
    Private Shared Function ResolveScopedSettings(chatId As String) As BridgeitSettings
        Dim settings = ToolScope.CurrentSettings
        If settings IsNot Nothing Then Return settings

        Dim registeredSettings As BridgeitSettings = Nothing
        If Not String.IsNullOrWhiteSpace(chatId) AndAlso ChatSettingsRegistry.TryGet(chatId, registeredSettings) Then
            Return registeredSettings
        End If

        Return New BridgeitSettings(BridgitChatType.Bridgit)
    End Function

    ''' <summary>
    ''' Tries an explicit chat-id marker first, then one inferred from attachments, and finally the
    ''' active ReportBuilder context. It returns Nothing when all three fail.
    ''' </summary>
    Private Shared Function ResolveChatId(messages As IEnumerable(Of ChatMessage)) As String
        Dim chatId = ExtractChatId(messages)
        If Not String.IsNullOrWhiteSpace(chatId) Then
            Return chatId
        End If

        chatId = InferViewerChatIdFromAttachments(messages)
        If Not String.IsNullOrWhiteSpace(chatId) Then
            Return chatId
        End If

        ' Some ReportBuilder close/session paths can produce messages without a
        ' chat-id marker payload. Fall back to the currently active ReportBuilder
        ' context when that context exists to keep per-chat capability resolution.
        Return ResolveActiveReportBuilderChatId()
    End Function

    ''' <summary>
    ''' Accepts the active chat id only if its registered settings are of the ReportBuilder type and
    ''' a builder context exists for it. Any missing piece returns Nothing, and the log event is
    ''' written only when the fallback succeeds.
    ''' </summary>
    Private Shared Function ResolveActiveReportBuilderChatId() As String
        Dim activeChatId As String = Nothing
        If Not ActiveBridgitChatContextRegistry.TryGetActive(BridgitChatType.ReportBuilder, activeChatId) Then
            Return Nothing
        End If

        Dim settings As BridgeitSettings = Nothing
        If Not ChatSettingsRegistry.TryGet(activeChatId, settings) OrElse settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then
            Return Nothing
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(activeChatId, builderContext) OrElse builderContext Is Nothing Then
            Return Nothing
        End If

        BridgitChatLogger.LogEvent(
            activeChatId,
            "reportbuilder.active_context_fallback_used",
            New With {.reason = "missing_chat_id_marker"},
            "",
            "ReportBuilder")

        Return activeChatId
    End Function

    ''' <summary>
    ''' A Nothing settings value is logged under the default chat type name.
    ''' </summary>
    Private Shared Function ResolveLogMode(settings As BridgeitSettings) As String
        If settings Is Nothing Then
            Return BridgitChatType.Bridgit.ToString()
        End If
        Return settings.ChatType.ToString()
    End Function

    ''' <summary>
    ''' Starts from a disabled result with blank fields. Only ReportBuilder chats that have a
    ''' builder context get a ConnectionName, trimmed, with Nothing becoming an empty string.
    ''' Enabled stays False on every path here.
    ''' </summary>
    Private Shared Function ResolveReportBuilderKnowledgeSettings(
    chatId As String,
    settings As BridgeitSettings) As ReportBuilderKnowledgeSettings

        Dim result As New ReportBuilderKnowledgeSettings With {
            .Enabled = False,
            .ConnectionName = "",
            .VectorStoreId = "",
            .SystemCardVectorStoreFileId = "",
            .SystemCardKnowledgeFileName = ""
        }

        If settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then
            Return result
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, builderContext) OrElse builderContext Is Nothing Then
            Return result
        End If

        result.ConnectionName = If(builderContext.ConnectionName, "").Trim()
        Return result
    End Function

    ''' <summary>
    ''' Either a vector store file id or a knowledge file name counts as metadata.
    ''' </summary>
    Private Shared Function HasSystemCardMetadata(knowledge As ReportBuilderKnowledgeSettings) As Boolean
        If knowledge Is Nothing Then
            Return False
        End If

        Return Not String.IsNullOrWhiteSpace(knowledge.SystemCardVectorStoreFileId) OrElse
               Not String.IsNullOrWhiteSpace(knowledge.SystemCardKnowledgeFileName)
    End Function

    ''' <summary>
    ''' TypeOf also matches subclasses of TTool. A Nothing tool list gives False.
    ''' </summary>
    Private Shared Function HasTool(Of TTool As Class)(tools As IEnumerable(Of AITool)) As Boolean
        If tools Is Nothing Then
            Return False
        End If

        For Each tool In tools
            If TypeOf tool Is TTool Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Skips names already present, compared without regard to case, so "Foo" is not added when
    ''' "foo" exists. A Nothing list or blank name does nothing.
    ''' </summary>
    Private Shared Sub AddIncludedProperty(includedProperties As IList(Of String), propertyName As String)
        If includedProperties Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
            Return
        End If

        If includedProperties.Any(Function(entry) String.Equals(entry, propertyName, StringComparison.OrdinalIgnoreCase)) Then
            Return
        End If

        includedProperties.Add(propertyName)
    End Sub

    ''' <summary>
    ''' Tries the names in order and stops at the first writable public property that accepts the
    ''' value. For value 300 with names "A" and "B", where A is Byte and B is Integer, converting
    ''' for A throws an overflow that is caught, and B is set to 300.
    ''' </summary>
    Private Shared Sub TrySetIntegerProperty(target As Object, value As Integer, ParamArray propertyNames As String())
        If target Is Nothing OrElse propertyNames Is Nothing OrElse propertyNames.Length = 0 Then
            Return
        End If

        Dim targetType = target.GetType()
        For Each propertyName In propertyNames
            If String.IsNullOrWhiteSpace(propertyName) Then
                Continue For
            End If

            ' GetProperty with no binding flags matches a public property by exact, case-sensitive
            ' name.
            Dim prop = targetType.GetProperty(propertyName)
            If prop Is Nothing OrElse Not prop.CanWrite Then
                Continue For
            End If

            ' For a Nullable(Of T) property the value is converted to T, which can then be
            ' assigned to the nullable property.
            Dim writeType = Nullable.GetUnderlyingType(prop.PropertyType)
            If writeType Is Nothing Then
                writeType = prop.PropertyType
            End If

            Dim writeValue As Object
            Try
                writeValue = Convert.ChangeType(value, writeType)
                prop.SetValue(target, writeValue)
            Catch
                Continue For
            End Try

            Exit For
        Next
    End Sub

    ' ---------- caching & file‑id helpers ----------
    Private Function MakeCacheKey(fileName As String, mediaType As String, bytes As Byte()) As String
        ' Combines media type, file name and the lowercased hex form of the SHA-256 of the bytes.
        ' The same bytes uploaded under another name or media type get a different key.
        Using sha As SHA256 = SHA256.Create()
            Dim hash = Net48.ToHexString(sha.ComputeHash(bytes)).ToLowerInvariant()
            Return $"{mediaType}|{fileName}|{hash}"
        End Using
    End Function

    Private Function TryGetCachedFileId(cacheKey As String, ByRef fileId As String) As Boolean
        SyncLock _fileIdCacheLock
            Return _fileIdCache.TryGetValue(cacheKey, fileId)
        End SyncLock
    End Function

    ''' <summary>
    ''' Overwrites any existing id for the key.
    ''' </summary>
    Private Sub SetCachedFileId(cacheKey As String, fileId As String)
        SyncLock _fileIdCacheLock
            _fileIdCache(cacheKey) = fileId
        End SyncLock
    End Sub

    ''' <summary>
    ''' Chains to the full constructor with a new BridgitChatBoundaries. The factory and
    ''' orchestrator default to Nothing when omitted.
    ''' </summary>
    Public Sub New(inner As IChatClient, apiKey As String, Optional chatClientFactory As IBridgitChatClientFactory = Nothing, Optional visualizeDesignerOrchestrator As IVisualizeWorkflowOrchestrator = Nothing)
        Me.New(inner, apiKey, chatClientFactory, visualizeDesignerOrchestrator, New BridgitChatBoundaries())
    End Sub

End Class
