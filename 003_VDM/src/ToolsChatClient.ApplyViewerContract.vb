' Turns a viewer-chat model reply into a checked, user-facing answer. The reply text is parsed as
' a JSON contract. The contract can publish a Query Builder handoff, run an artifact inspection
' through the injected boundary, or do neither. The result is one assistant message with
' verification metadata. A single request snapshot is shared by the handoff, the thinking-status
' update and the inspection, and it is checked for supersession both before and after the awaited
' work.
#If NetAppVersion >= 23.2 Then
Imports Microsoft.Extensions.AI
Imports System.Threading
Imports System.Text.Json

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' Разбирает JSON-контракт ответа Viewer, при необходимости проверяет отчет и возвращает чистый текст с метаданными проверки.
    ''' </summary>
    Private Async Function ApplyReportViewerAssistantContractAsync(sessionId As String, response As ChatResponse, userText As String, cancellationToken As CancellationToken, snapshot As ReportViewerRequestSnapshot, thinkingStatusId As String, thinkingStartedAt As DateTime) As Task(Of ChatResponse)
        ' A blank session id or a missing response passes through unchanged, with no parsing or
        ' logging.
        If String.IsNullOrWhiteSpace(sessionId) OrElse response Is Nothing Then
            Return response
        End If

        Dim settings As BridgeitSettings = ResolveScopedSettings(sessionId)
        ' Only viewer chat types use the contract; any other chat type gets the original response
        ' back as is.
        If Not IsViewerChatType(settings) Then
            Return response
        End If

        ' The caller's snapshot is reused when one is given; otherwise one is captured for the
        ' session. The same supersession check runs again after all awaits below.
        snapshot = If(snapshot, ReportViewerVoiceContextRegistry.Capture(sessionId))
        snapshot?.ThrowIfSuperseded()

        Dim contract As ReportViewerAssistantContract = Nothing
        Try
            ' A Nothing text becomes "", which the serializer rejects with JsonException, so the
            ' reply falls back to the unverified response. A literal JSON null instead yields
            ' Nothing, which is handled just below.
            contract = JsonSerializer.Deserialize(Of ReportViewerAssistantContract)(If(response.Text, ""), ReportBuilderJsonOptions)
        Catch ex As JsonException
            Return CreateUnverifiedViewerResponse(response)
        End Try

        If contract Is Nothing Then
            Return CreateUnverifiedViewerResponse(response)
        End If

        Dim handoffPublished As Boolean = False
        Dim trimmedUserText As String = If(userText, "").Trim()
        ' The handoff needs both the contract flag and non-blank user text. It counts as published
        ' only when the registry returns a handoff that holds no artifact data.
        If contract.queryBuilderHandoffRequested AndAlso Not String.IsNullOrWhiteSpace(trimmedUserText) Then
            Dim handoff As BridgitWorkspaceHandoff = ReportViewerVoiceContextRegistry.PublishQueryBuilderHandoff(sessionId, contract.handoffRequestKind, trimmedUserText, snapshot)
            handoffPublished = handoff IsNot Nothing AndAlso Not handoff.ContainsArtifactData
            BridgitChatLogger.LogEvent(
                sessionId,
                "reportviewer.query_builder_handoff",
                New With {
                    .published = handoffPublished,
                    .requestKind = If(contract.handoffRequestKind, ""),
                    .requestLength = trimmedUserText.Length,
                    .containsArtifactData = If(handoff?.ContainsArtifactData, False),
                    .source = "typed"
                },
                "",
                If(settings.ChatType = BridgitChatType.VizViewer, BridgitChatType.VizViewer.ToString(), BridgitChatType.FRViewer.ToString())
            )
        End If

        Dim answerText As String = If(contract.answer, "").Trim()
        Dim inspection As ReportViewerArtifactInspectionResult = Nothing
        ' A requested handoff suppresses inspection. The model's own answer is discarded up front,
        ' so any path that does not produce an inspection result ends with the fallback sentence.
        If contract.artifactInspectionRequired AndAlso Not contract.queryBuilderHandoffRequested Then
            answerText = "I could not verify that detail from the current report context."
            Dim inspectionQuestion As String = If(contract.artifactInspectionQuestion, "").Trim()
            ' If the contract gives no question, the trimmed user text is used. If both are blank,
            ' no inspection runs and inspection stays Nothing.
            If String.IsNullOrWhiteSpace(inspectionQuestion) Then
                inspectionQuestion = trimmedUserText
            End If

            If Not String.IsNullOrWhiteSpace(inspectionQuestion) Then
                Try
                    ' The thinking status is updated before the inspection so the viewer shows
                    ' progress while the boundary call is awaited.
                    Await AiChatWebViewEnhancements.SetReportViewerThinkingStatusAsync(snapshot, thinkingStatusId, "Bridgit is checking details in the report...", thinkingStartedAt, False).ConfigureAwait(False)
                    inspection = Await _boundaries.InspectArtifactAsync.Invoke(snapshot, inspectionQuestion, cancellationToken).ConfigureAwait(False)
                    Dim subjectName As String = If(settings.ChatType = BridgitChatType.VizViewer, "visualization", "report")
                    ' The voice text names the subject: "visualization" for VizViewer, "report"
                    ' for every other viewer type.
                    answerText = inspection.BuildVoiceText(subjectName)
                    BridgitChatLogger.LogEvent(
                        sessionId,
                        "reportviewer.typed_artifact_inspection",
                        New With {
                            .verificationStatus = If(inspection.VerificationStatus, ""),
                            .evidenceSources = If(inspection.EvidenceSources, New List(Of String)()),
                            .missingEvidence = If(inspection.MissingEvidence, ""),
                            .attemptCount = If(inspection.Attempts, New List(Of ReportViewerArtifactInspectionAttempt)()).Count,
                            .retryReason = If(inspection.RetryReason, "")
                        },
                        "",
                        If(settings.ChatType = BridgitChatType.VizViewer, BridgitChatType.VizViewer.ToString(), BridgitChatType.FRViewer.ToString())
                    )
                Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested OrElse (snapshot IsNot Nothing AndAlso snapshot.CancellationToken.IsCancellationRequested)
                    ' Only cancellation from the caller token or the snapshot token propagates.
                    ' Any other OperationCanceledException goes to the general handler as a failed
                    ' inspection.
                    Throw
                Catch ex As Exception
                    BridgitChatLogger.LogEvent(
                        sessionId,
                        "reportviewer.typed_artifact_inspection_failed",
                        New With {.message = ex.Message},
                        "",
                        If(settings.ChatType = BridgitChatType.VizViewer, BridgitChatType.VizViewer.ToString(), BridgitChatType.FRViewer.ToString())
                    )
                    answerText = "I could not verify that detail from the current report context."
                    ' A synthetic result ensures the metadata below reports "not_verified" with a
                    ' reason instead of falling back to the contract's values.
                    inspection = New ReportViewerArtifactInspectionResult With {
                        .VerificationStatus = "not_verified",
                        .MissingEvidence = "The report inspection did not complete."
                    }
                End Try
            End If
        End If

        ' This runs after every await, so a request cancelled or superseded during inspection
        ' never returns a stale answer.
        cancellationToken.ThrowIfCancellationRequested()
        snapshot?.ThrowIfSuperseded()

        ' Example: the model answer is blank, no inspection ran, and the handoff was published, so
        ' the user sees "Your request is ready in Query Builder." Without a published handoff, the
        ' next check applies the fallback sentence.
        If String.IsNullOrWhiteSpace(answerText) AndAlso handoffPublished Then
            answerText = "Your request is ready in Query Builder."
        End If
        If String.IsNullOrWhiteSpace(answerText) Then
            answerText = "I could not verify that detail from the current report context."
        End If

        ' The properties are copied into a fresh dictionary so the incoming response's properties
        ' are not modified.
        Dim properties As New AdditionalPropertiesDictionary()
        If response.AdditionalProperties IsNot Nothing Then
            For Each entry As KeyValuePair(Of String, Object) In response.AdditionalProperties
                properties(entry.Key) = entry.Value
            Next
        End If

        ' Precedence: the inspection status wins when present. Otherwise a required but skipped
        ' inspection reports "not_verified". Only then is the contract's own status used.
        properties("verificationStatus") = If(inspection?.VerificationStatus, If(contract.artifactInspectionRequired, "not_verified", contract.verificationStatus))
        properties("reportViewerInspectionRequired") = contract.artifactInspectionRequired
        properties("evidenceSources") = If(inspection?.EvidenceSources, contract.evidenceSources)
        properties("missingEvidence") = If(inspection?.MissingEvidence, contract.missingEvidence)

        ' The original messages are replaced by a single assistant message, while the response
        ' identity, model, timing, finish reason and usage are carried over.
        Return New ChatResponse(New ChatMessage(ChatRole.Assistant, answerText)) With {
            .ResponseId = response.ResponseId,
            .ConversationId = response.ConversationId,
            .ModelId = response.ModelId,
            .CreatedAt = response.CreatedAt,
            .FinishReason = response.FinishReason,
            .Usage = response.Usage,
            .RawRepresentation = response.RawRepresentation,
            .AdditionalProperties = properties
        }
    End Function

End Class
#End If
