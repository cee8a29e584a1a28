' Builds the chat history sent onward by a delegating chat client and runs an optional report
' discovery turn. One function rebuilds a designer conversation around a captured report snapshot,
' with a guidance system message placed first and an inventory message placed last, and returns
' the snapshot revision with it. Another clones the history and re-uploads every hosted file
' reference from the original data stored on it, so each reference gets a new upload id. The
' discovery turn returns one of three results: Nothing, messages handed back to the caller, or an
' assistant response it builds itself. It records its state under the request text.
Option Strict On

Imports Microsoft.Extensions.AI
Imports System.Threading

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' For other chat types it returns the input list unchanged with an empty revision. Otherwise a
    ''' missing snapshot is an error. A working snapshot, when one is available, replaces the
    ''' captured one, but the returned revision always comes from the first capture.
    ''' </summary>
    Private Shared Async Function PrepareFinishedReportDesignerChatHistoryAsync(
        chatMessages As List(Of ChatMessage),
        chatId As String,
        settings As BridgeitSettings) As Task(Of (Messages As List(Of ChatMessage), Revision As String))

        Dim combinedRevision As String = ""
        If Not IsFinishedReportDesignerChatType(settings) Then
            Return (chatMessages, combinedRevision)
        End If

        Dim snapshot = Await FinishedReportDesignerBridgitRegistry.CaptureForConversationAsync(chatId).ConfigureAwait(False)
        If snapshot Is Nothing Then
            Throw New InvalidOperationException("Open a Finished Report with query results in the Designer before requesting a design.")
        End If

        combinedRevision = snapshot.Revision
        snapshot = If(FinishedReportDesignerBridgitRegistry.CaptureWorkingSnapshot(chatId, combinedRevision, Nothing, False), snapshot)

        ' Messages tagged with either key are removed before new ones are added, so calling this
        ' again on its own output leaves one prefix and one inventory message rather than stacking
        ' copies.
        Dim protectedMessages = chatMessages _
            .Where(Function(message) Not IsFinishedReportContextMessage(message, FinishedReportPrefixKey) AndAlso
                                    Not IsFinishedReportContextMessage(message, FinishedReportInventoryKey)) _
            .ToList()

        ' Inserting at index 0 puts the guidance ahead of all history, while the inventory for the
        ' snapshot's connection is appended after the latest message.
        protectedMessages.Insert(0, New ChatMessage(ChatRole.System,
            FinishedReportDesignerGuidance() & vbCrLf & vbCrLf &
            FinishedReportDesignerContextService.DescribeCapabilityMessage() & vbCrLf &
            FinishedReportDesignerCapabilities.Describe()) With {
            .AdditionalProperties = New AdditionalPropertiesDictionary() From {{FinishedReportPrefixKey, True}}
        })
        protectedMessages.Add(New ChatMessage(ChatRole.System, FinishedReportDesignerKnowledge.Inventory(snapshot.ConnectionName)) With {
            .AdditionalProperties = New AdditionalPropertiesDictionary() From {{FinishedReportInventoryKey, True}}
        })
        ' The snapshot context is applied only after both framing messages are in place.
        ReplaceFinishedReportSnapshot(protectedMessages, snapshot.Context)
        Return (protectedMessages, combinedRevision)
    End Function

    ''' <summary>
    ''' Only HostedFileContent items are rewritten, and every other content item is passed through
    ''' as is. If any file lacks restorable original data, the whole call fails and returns no
    ''' partial history.
    ''' </summary>
    Private Async Function CreateReportResourceCacheSafeHistoryAsync(chatMessages As IEnumerable(Of ChatMessage), ct As CancellationToken) As Task(Of List(Of ChatMessage))
        Dim sourceMessages = If(chatMessages, Enumerable.Empty(Of ChatMessage)()).ToList()
        Dim history As New List(Of ChatMessage)()
        Dim uploadedFiles As New Dictionary(Of String, HostedFileContent)(StringComparer.Ordinal)

        For Each message In sourceMessages
            Dim sanitizedMessage = message.Clone()
            Dim sanitizedContents = New List(Of AIContent)()

            For Each content In sanitizedMessage.Contents
                Dim file = TryCast(content, HostedFileContent)
                If file Is Nothing Then
                    sanitizedContents.Add(content)
                    Continue For
                End If

                Dim uploaded As HostedFileContent = Nothing
                ' The map is keyed by the old file id, so a file referenced in several messages is
                ' uploaded once. If messages 1 and 3 both cite the same id, only one upload
                ' happens and both get the same new content object.
                If uploadedFiles.TryGetValue(file.FileId, uploaded) Then
                    sanitizedContents.Add(uploaded)
                    Continue For
                End If

                ' Only references that carry the stored original can be restored. Anything else
                ' must be attached again by the user.
                If file.AdditionalProperties Is Nothing OrElse Not file.AdditionalProperties.ContainsKey("designerOriginalUpload") Then
                    Throw New InvalidOperationException("The original uploaded reference is unavailable. Attach it again to continue.")
                End If

                Dim originalContent = DirectCast(file.AdditionalProperties("designerOriginalUpload"), AIContent)
                Dim originalDataUri As String = Nothing
                Dim originalMimeType As String = Nothing
                Dim originalBytes As Byte() = Nothing
                Dim originalName As String = Nothing
                If Not TryGetDataUriFromContent(originalContent, originalDataUri) OrElse Not TryParseDataUri(originalDataUri, originalMimeType, originalBytes) Then
                    Throw New InvalidOperationException("The original uploaded reference cannot be restored.")
                End If

                ' The last argument is a 1-based ordinal of distinct uploads: 1 for the first new
                ' file and 2 for the second.
                originalName = ResolveOpenAiUploadFileName(originalContent, originalDataUri, originalMimeType, originalBytes, uploadedFiles.Count + 1)
                Dim openAiFileId As String = Await _boundaries.UploadFileAsync(originalName, originalBytes, ct).ConfigureAwait(False)
                ct.ThrowIfCancellationRequested()
                ' The new id is cached under a key built from the name, MIME type and bytes.
                SetCachedFileId(MakeCacheKey(originalName, originalMimeType, originalBytes), openAiFileId)
                ' The original content is stored again under the same property, so the new
                ' reference can itself be re-uploaded by a later call.
                uploaded = New HostedFileContent(openAiFileId) With {.AdditionalProperties = New AdditionalPropertiesDictionary() From {
                        {"designerOriginalUpload", originalContent}
                    }
                }
                uploadedFiles(file.FileId) = uploaded
                sanitizedContents.Add(uploaded)
            Next

            sanitizedMessage.Contents = sanitizedContents
            history.Add(sanitizedMessage)
        Next

        Return history
    End Function

#Region "File Parser"

    ''' <summary>
    ''' Returning Nothing tells the caller that no discovery turn took place. This happens when the
    ''' chat is not a report builder, or when the history holds no request and discovery is not
    ''' active for this request text.
    ''' </summary>
    Private Async Function TryRunReportDiscoveryTurnAsync(
            requestText As String,
            chatMessages As IReadOnlyList(Of ChatMessage),
            settings As BridgeitSettings,
            ct As CancellationToken) As Task(Of ReportDiscoveryTurnResult)
        If settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then
            Return Nothing
        End If

        Dim hasRequest As Boolean = HasReportDiscoveryRequest(chatMessages)
        If Not hasRequest AndAlso Not IsReportDiscoveryActive(requestText) Then
            Return Nothing
        End If

        Dim sanitizedMessages As List(Of ChatMessage) = SanitizeReportBuilderMessages(chatMessages, settings).ToList()
        ' A default user message ensures the orchestrator always receives at least one message.
        If sanitizedMessages.Count = 0 Then
            sanitizedMessages.Add(New ChatMessage(ChatRole.User, "Help me shape this report request."))
        End If

        BridgitChatLogger.LogEvent(requestText, "reportbuilder.discovery_turn_started", New With {
            .hasRequest = hasRequest,
            .isFollowUp = Not hasRequest,
            .userMessages = BridgitChatLogger.DescribeMessages(sanitizedMessages)
        }, "", "")

        Dim orchestrator As New ReportBuilderOpenAiOrchestrator(ResolveEffectiveApiKey())
        Dim payload = Await orchestrator.DiscoverReportRequestAsync(requestText, sanitizedMessages, ct).ConfigureAwait(False)
        ' A null payload is replaced by an empty one, so the code below can read its fields
        ' without null checks.
        payload = If(payload, New ReportBuilderDiscoveryPayload())
        CaptureReportDiscoveryOutcome(requestText, payload)

        ' Handoff is considered only on a follow-up, meaning no request was found in the history.
        ' The discovery state is cleared before the handoff messages are returned.
        If Not hasRequest AndAlso ShouldHandOffReportDiscovery(payload) Then
            ClearReportDiscoveryState(requestText)
            Dim handoffMessages As IReadOnlyList(Of ChatMessage) = BuildReportDiscoveryHandoffMessages(sanitizedMessages, payload)
            BridgitChatLogger.LogEvent(requestText, "reportbuilder.discovery_handoff", New With {
                .effectiveUserRequest = If(payload.effectiveUserRequest, ""),
                .messageCount = handoffMessages.Count
            }, "", "")
            Return New ReportDiscoveryTurnResult() With {
                .HandoffMessages = handoffMessages
            }
        End If

        ' If there is no handoff, the state is updated and an assistant reply is produced. Each
        ' reply gets a new random id with the "report-discovery-" prefix.
        UpdateReportDiscoveryState(requestText, payload)

        Dim responseText As String = BuildReportDiscoveryResponseText(payload)

        Dim response As New ChatResponse(New ChatMessage(ChatRole.Assistant, responseText)) With {
            .ResponseId = "report-discovery-" & Guid.NewGuid().ToString("N")
        }

        BridgitChatLogger.LogEvent(requestText, "reportbuilder.discovery_turn_completed", New With {
            .responseText = responseText,
            .nextAction = If(payload.suggestedNextAction, ""),
            .confidence = payload.confidence,
            .reportRequest = If(payload.effectiveUserRequest, "")
        }, "", "")

        Return New ReportDiscoveryTurnResult() With {
            .Response = response
        }
    End Function

#End Region

End Class
