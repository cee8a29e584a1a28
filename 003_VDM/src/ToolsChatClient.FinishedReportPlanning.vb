' Runs a loop that turns the model's JSON design contract into host actions, until one of them
' returns a final chat reply. Each pass parses the current response and dispatches on its
' responseKind. A failure becomes validation feedback. The pass then asks the finished-report
' generator for the next contract. Across passes the loop keeps the growing message list, the
' retained checkpoint or recovery draft, the unfinished candidate id, the requested component
' scope and the chart strategies that already failed. Option Compare Text makes every string =, <>
' and Select Case comparison here case-insensitive; the HashSets still compare ordinally.
Option Compare Text

Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' The loop has no exit condition of its own. It ends only through a Return (answer, clarify,
    ''' stale state, commit, checkpoint application, a paused documentation step or a failed
    ''' retention) or through an exception such as cancellation.
    ''' </summary>
    Private Async Function RunFinishedReportPlanningStateMachine(rts As PreparedChatRequest,
                                                                 response As ChatResponse,
                                                                 executionClient As IChatClient,
                                                                 cancellationToken As CancellationToken) As Task(Of ChatResponse)
        ' Copied into a mutable list so each pass can append assistant echoes and host system
        ' messages without changing rts. Every later generation sees the whole accumulated
        ' exchange.
        Dim messages = rts.EffectiveMessages.ToList()
        Dim candidateId = ""
        ' Resumes any checkpoint kept earlier for this chat at this report revision. Later checks
        ' test it with IsNullOrEmpty, so "no checkpoint" means null or empty.
        Dim checkpointCandidateId = FinishedReportDesignerBridgitRegistry.ResumeCheckpoint(rts.ChatId, rts.FinishedReportDesignerRevision)
        ' Nothing when no recovery draft is held. When one is held, its Id takes precedence over
        ' the checkpoint as the base for new edits.
        Dim recoveryDraft = FinishedReportDesignerBridgitRegistry.ResumeRecoveryDraft(rts.ChatId, rts.FinishedReportDesignerRevision)
        ' repairCount only numbers the repair activity text and is reset each time a stage is kept
        ' as a checkpoint. generationCount counts the regenerations made in this call.
        Dim repairCount = 0L
        Dim generationCount = 0L
        ' Scope of report components the model has asked to inspect. It only grows within this
        ' call. The ordinal comparer means "report" must match exactly, unlike the Text-compared
        ' strings elsewhere.
        Dim requestedComponents As New HashSet(Of String)(StringComparer.Ordinal)
        Dim requestAllComponents = False
        ' These warnings go with any later application of the approved checkpoint. A fully
        ' approved review clears them, and a review with missing evidence replaces them.
        Dim checkpointWarnings = If(recoveryDraft Is Nothing, "", String.Concat("Verification remains incomplete. ", recoveryDraft.Observations))
        Dim contract As FinishedReportDesignerAssistantContract = Nothing
        ' Holds JSON fingerprints of set_chart_series operations whose candidates failed to
        ' render. A second identical fingerprint marks the strategy as repeated.
        Dim failedChartStrategies As New HashSet(Of String)(StringComparer.Ordinal)

        ' The Finally below discards any prepared candidate still named in candidateId, whatever
        ' the exit: return, exception or cancellation. Each branch that keeps, commits or discards
        ' a candidate blanks candidateId first.
        Try
            While True
                cancellationToken.ThrowIfCancellationRequested()
                ' Recomputed every pass because branches replace recoveryDraft and
                ' checkpointCandidateId. With both present the recovery draft's Id wins; with
                ' neither the base is the empty checkpoint value.
                Dim baseCandidateId = If(recoveryDraft Is Nothing, checkpointCandidateId, recoveryDraft.Id)
                Dim errorMessage = ""
                ' Default text for progress and the execution client's activity description.
                ' Branches overwrite it before the regeneration at the end of the pass.
                Dim activity = "Preparing the next report design step"

                Try
                    ' A length-truncated response is treated as a parse failure. That sends it
                    ' down the repair path instead of deserializing partial JSON.
                    If response.FinishReason = ChatFinishReason.Length Then
                        Throw New InvalidOperationException("The design plan reached its output limit.")
                    End If
                    ' Malformed JSON throws here and is turned into errorMessage by the catch
                    ' below, so the model is asked to repair its contract.
                    contract = JsonSerializer.Deserialize(Of FinishedReportDesignerAssistantContract)(response.Text, FinishedReportDesignerBridgitRegistry.JsonOptions)
                    If contract Is Nothing Then
                        Throw New InvalidOperationException("The model returned no design contract.")
                    End If
                    ' Generation is the 1-based number of the contract being parsed: the initial
                    ' response logs 1, and the first regenerated one logs 2.
                    BridgitChatLogger.LogEvent(rts.ChatId, "finished_report_designer.contract", New With {
                        .Generation = generationCount + 1,
                        contract.responseKind,
                        contract.answer,
                        contract.requestAllComponents,
                        contract.requestedComponentNames,
                        contract.requestedExampleIds,
                        contract.requestedReferenceRanges,
                        .OperationCount = If(contract.operations?.Count, 0),
                        .Response = BridgitChatLogger.DescribeResponse(response)
                    }, "", BridgitChatType.FRDesigner.ToString())
                Catch ex As Exception
                    ' contract is reset to Nothing on any parse failure. That is why the checks
                    ' after the dispatch use contract?. to read it.
                    errorMessage = ex.Message
                    contract = Nothing
                End Try

                ' Dispatch runs only for a successfully parsed contract. A parse error skips
                ' straight to the repair feedback.
                If String.IsNullOrWhiteSpace(errorMessage) Then
                    Try
                        ' Under Option Compare Text, a kind such as "Answer" selects the "answer"
                        ' branch too.
                        Select Case contract.responseKind
                            ' The documentation search result is added as a system message and the
                            ' loop continues. A FinishedReportDocumentationException thrown here
                            ' is caught below and then pauses the workflow.
                            Case "documentation"
                                Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(rts.ChatId, "Bridgit is checking the software documentation...", rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                Dim documentation = Await FinishedReportDesignerDocumentation.SearchAsync(contract.documentationQuery, rts.ChatId, cancellationToken,
                                    Function(progress) FinishedReportDesignerBridgitRegistry.ReportProgressAsync(rts.ChatId, progress, rts.FinishedReportDesignerRequestId)).ConfigureAwait(False)
                                ' Each branch that continues the loop first echoes the model's own
                                ' contract as an assistant message, then adds the host's response
                                ' as a system or user message.
                                messages.Add(New ChatMessage(ChatRole.Assistant, response.Text))
                                messages.Add(New ChatMessage(ChatRole.System, FinishedReportDesignerDocumentation.Describe(documentation)))

                            Case "answer"
                                ' Publishes with no apply result: an answer changes nothing in the
                                ' report and ends the request.
                                Await FinishedReportDesignerBridgitRegistry.PublishAsync(rts.ChatId, contract, Nothing, rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                Return CreateChatResponseWithText(response, contract.answer)

                            Case "clarify"
                                ' A clarification never claims completion. Without
                                ' applyApprovedCheckpoint it is published and returned as the
                                ' reply.
                                contract.workflowComplete = False
                                If Not contract.applyApprovedCheckpoint Then
                                    Await FinishedReportDesignerBridgitRegistry.PublishAsync(rts.ChatId, contract, Nothing, rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                    Return CreateChatResponseWithText(response, contract.answer)
                                End If
                                ' Asking to apply the checkpoint before any stage was retained
                                ' becomes repair feedback instead of a reply.
                                If String.IsNullOrEmpty(checkpointCandidateId) Then
                                    errorMessage = "applyApprovedCheckpoint requires a retained stage that passed validation and review. Build the independent known-correct portion with create/apply and workflowComplete=false first, or clarify with applyApprovedCheckpoint=false when no independent edit is appropriate."
                                    Exit Select
                                End If
                                Return Await ApplyFinishedReportCheckpointAsync(rts, response, contract, checkpointCandidateId, checkpointWarnings, cancellationToken).ConfigureAwait(False)

                            Case "context"
                                ' Builds the progress label from at most four component names. For
                                ' example, six requested names show only the first four,
                                ' comma-joined. A missing list yields an empty label, which the
                                ' next line replaces.
                                Dim requestedContext = If(contract.requestAllComponents,
                                    "the complete report",
                                    String.Join(", ", If(contract.requestedComponentNames, New List(Of String)).Take(4)))
                                If String.IsNullOrWhiteSpace(requestedContext) Then requestedContext = "additional report details and references"
                                activity = If(String.IsNullOrWhiteSpace(contract.stage), "Reviewing the requested report details", contract.stage)
                                Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(rts.ChatId, "Bridgit is gathering details for " & DesignerChainedChatClient.ProgressDetail(requestedContext) & "...", rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                ' The scope is merged, not replaced, so components requested in
                                ' earlier context passes stay in every later snapshot. A single
                                ' requestAllComponents=true sticks for the rest of the call.
                                requestedComponents.UnionWith(If(contract.requestedComponentNames, New List(Of String)))
                                requestAllComponents = requestAllComponents OrElse contract.requestAllComponents
                                Dim snapshot As FinishedReportDesignerSnapshot = Nothing
                                ' With no retained draft the live report is captured. Otherwise
                                ' the working snapshot for this revision is captured, so the model
                                ' inspects the draft it is editing.
                                If String.IsNullOrEmpty(baseCandidateId) Then
                                    FinishedReportDesignerBridgitRegistry.TryCapture(rts.ChatId, snapshot, requestedComponents, requestAllComponents)
                                Else
                                    snapshot = FinishedReportDesignerBridgitRegistry.CaptureWorkingSnapshot(rts.ChatId, rts.FinishedReportDesignerRevision, requestedComponents, requestAllComponents)
                                End If
                                ' A missing snapshot or a revision different from the request's
                                ' ends the whole request as stale; it is not retried.
                                If snapshot Is Nothing OrElse snapshot.Revision <> rts.FinishedReportDesignerRevision Then
                                    Dim staleResult As New FinishedReportDesignerApplyResult With {
                                        .StaleState = True,
                                        .ErrorMessage = "The active report changed while I was preparing the design. Send the request again from the current report."
                                    }
                                    Await FinishedReportDesignerBridgitRegistry.PublishAsync(rts.ChatId, contract, staleResult, rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                    Return CreateChatResponseWithText(response, staleResult.ErrorMessage)
                                End If
                                messages.Add(New ChatMessage(ChatRole.Assistant, response.Text))
                                ' The inspection scope is remembered only when inspecting the live
                                ' report, not a retained draft.
                                If String.IsNullOrEmpty(baseCandidateId) Then
                                    FinishedReportDesignerBridgitRegistry.RememberInspectionScope(rts.ChatId, snapshot.Revision, requestedComponents, requestAllComponents)
                                End If
                                ' The freshly captured context goes through
                                ' ReplaceFinishedReportSnapshot, which receives the whole message
                                ' list.
                                ReplaceFinishedReportSnapshot(messages, snapshot.Context)
                                ' Requested examples are expanded against the snapshot's
                                ' connection name and added as a system message.
                                If contract.requestedExampleIds IsNot Nothing AndAlso contract.requestedExampleIds.Count > 0 Then
                                    messages.Add(New ChatMessage(ChatRole.System, FinishedReportDesignerKnowledge.Expand(snapshot.ConnectionName, contract.requestedExampleIds)))
                                End If
                                If contract.requestedReferenceRanges IsNot Nothing AndAlso contract.requestedReferenceRanges.Count > 0 Then
                                    ' Reference ranges are expanded into a content list and sent
                                    ' as a user message, not as a system message.
                                    messages.Add(New ChatMessage(ChatRole.User, ExpandFinishedReportReferences(rts.ChatId, contract.requestedReferenceRanges).ToList()))
                                End If

                            Case "plan"
                                ' A plan with no stages is rejected as repair feedback. Otherwise
                                ' its first stage becomes the current activity.
                                If contract.workflowStages Is Nothing OrElse contract.workflowStages.Count = 0 Then
                                    errorMessage = "Provide a plan with the stages needed to complete the request."
                                    Exit Select
                                End If
                                activity = contract.workflowStages(0)
                                Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(rts.ChatId, $"Bridgit planned {contract.workflowStages.Count} stages; next: " & DesignerChainedChatClient.ProgressDetail(activity), rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                messages.Add(New ChatMessage(ChatRole.Assistant, response.Text))
                                ' This instruction tells the model to continue through the stages
                                ' without the user. The loop then regenerates immediately.
                                messages.Add(New ChatMessage(ChatRole.System, "Execute the plan now without asking the user to advance stages. Produce a small create/apply contract, set stage to its objective and workflowComplete=false until all requested work is present. Return the complete retained designBrief in each stage."))

                            ' The four mutating kinds share the revision check, the checkpoint
                            ' rules and preparation of a detached candidate.
                            Case "create", "apply", "verify", "undo_last"
                                ' Called again after a successful preparation with the apply
                                ' result. An exception from either call reaches the general catch
                                ' and becomes repair feedback.
                                ValidateFinishedReportRuntimeCompatibility(contract, Nothing)
                                ' The revision must match exactly. For example, a contract built
                                ' against revision 7 while the live report is at 8 is sent back
                                ' for repair.
                                If contract.expectedRevision <> rts.FinishedReportDesignerRevision Then
                                    errorMessage = "expectedRevision must exactly match the live revision supplied in the report context."
                                    Exit Select
                                End If
                                If contract.applyApprovedCheckpoint Then
                                    ' All five conditions must hold before the checkpoint is
                                    ' applied as is: apply kind, not complete, a non-null empty
                                    ' operations list and an existing checkpoint.
                                    If contract.responseKind <> "apply" OrElse contract.workflowComplete OrElse contract.operations Is Nothing OrElse contract.operations.Count <> 0 OrElse String.IsNullOrEmpty(checkpointCandidateId) Then
                                        errorMessage = "Applying an approved partial checkpoint requires responseKind=apply, applyApprovedCheckpoint=true, workflowComplete=false, an empty operations array, and a current retained approved checkpoint. It cannot include unreviewed edits or claim full completion."
                                        Exit Select
                                    End If
                                    Return Await ApplyFinishedReportCheckpointAsync(rts, response, contract, checkpointCandidateId, checkpointWarnings, cancellationToken).ConfigureAwait(False)
                                End If

                                If contract.responseKind = "verify" Then
                                    ' Verification re-checks a retained draft only. It needs a
                                    ' base (recovery draft or checkpoint) and no edits of its own.
                                    If String.IsNullOrEmpty(baseCandidateId) OrElse contract.operations.Count <> 0 Then
                                        errorMessage = "verify requires a retained checkpoint or recovery draft and an empty operations array. Specify exportTargets for the checks needed; do not invent report edits."
                                        Exit Select
                                    End If
                                End If
                                If contract.responseKind <> "undo_last" AndAlso contract.responseKind <> "verify" Then
                                    If contract.operations Is Nothing OrElse contract.operations.Count = 0 Then
                                        ' The only create/apply allowed without operations is a
                                        ' completing apply on a retained base. For example, apply
                                        ' with workflowComplete=true, no operations and a
                                        ' checkpoint present is prepared; create with no
                                        ' operations is rejected.
                                        If contract.responseKind <> "apply" OrElse Not contract.workflowComplete OrElse String.IsNullOrEmpty(baseCandidateId) Then
                                            errorMessage = "A create/apply request requires native report operations."
                                            Exit Select
                                        End If
                                    End If
                                End If
                                ' Script edits require the "report" component, or all components,
                                ' to have been inspected first. The exception becomes repair
                                ' feedback through the general catch.
                                If contract.operations.Any(Function(operation) operation.operation = "set_report_scripts") AndAlso Not requestAllComponents AndAlso Not requestedComponents.Contains("report") Then
                                    Throw New InvalidOperationException("Request component 'report' through a context response to inspect the complete current scripts before supplying script edits.")
                                End If

                                GroundFinishedReportImageOperations(rts.ChatId, contract)
                                ' Records the base chosen above (recovery draft, else checkpoint)
                                ' on the contract before PrepareAsync builds the detached
                                ' candidate.
                                contract.BaseCandidateId = baseCandidateId
                                Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(rts.ChatId, "Bridgit is building a draft: " & DesignerChainedChatClient.ProgressDetail(If(String.IsNullOrWhiteSpace(contract.stage), "Your requested report changes", contract.stage)), rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                Dim apply = Await FinishedReportDesignerBridgitRegistry.PrepareAsync(rts.ChatId, contract, cancellationToken, rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                ' A stale preparation ends the request the same way as a stale
                                ' snapshot: it is published and its message returned.
                                If apply.StaleState Then
                                    Await FinishedReportDesignerBridgitRegistry.PublishAsync(rts.ChatId, contract, apply, rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                    Return CreateChatResponseWithText(response, apply.ErrorMessage)
                                End If

                                If apply.Success Then
                                    ' The id is recorded immediately so the catch or the Finally
                                    ' can discard the candidate if any later step throws.
                                    candidateId = apply.CandidateId
                                    ValidateFinishedReportRuntimeCompatibility(contract, apply)
                                    Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(rts.ChatId, $"Bridgit is reviewing the {apply.PageCount}-page draft and checking its layout and calculations...", rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                    ' The execution client reviews the prepared draft against the
                                    ' accumulated messages and the contract.
                                    Dim review = Await ReviewFinishedReportCandidateAsync(executionClient, messages, contract, apply, cancellationToken).ConfigureAwait(False)

                                    ' Full approval needs all three: approved, no issues and no
                                    ' missing evidence. Any other outcome falls through to the
                                    ' recovery-draft or rejection paths.
                                    If review.approved AndAlso review.issues.Count = 0 AndAlso review.missingEvidence.Count = 0 Then
                                        checkpointWarnings = ""
                                        ' An approved intermediate stage is kept as a checkpoint
                                        ' instead of being committed. undo_last is never kept as a
                                        ' checkpoint; when approved it is always committed.
                                        If Not contract.workflowComplete AndAlso contract.responseKind <> "undo_last" Then
                                            ' If retention fails, the return leaves candidateId
                                            ' set, so the Finally discards the candidate.
                                            If Not FinishedReportDesignerBridgitRegistry.KeepCheckpoint(rts.ChatId, candidateId, rts.FinishedReportDesignerRevision, rts.FinishedReportDesignerRequestId) Then
                                                Return CreateChatResponseWithText(response, "The conversation changed before this stage could be retained. The active report was kept unchanged.")
                                            End If
                                            checkpointCandidateId = candidateId
                                            recoveryDraft = Nothing
                                            candidateId = ""
                                            repairCount = 0L
                                            activity = "Preparing the next stage after validating: " & If(String.IsNullOrWhiteSpace(contract.stage), "The completed draft stage", contract.stage)
                                            messages.Add(New ChatMessage(ChatRole.Assistant, response.Text))
                                            messages.Add(New ChatMessage(ChatRole.System, "# Stage Completed" & vbCrLf &
                                                "Continue with the next independent stage using apply. Completed work is validated and retained. If a remaining design detail needs user input, return clarify with applyApprovedCheckpoint=true and the focused question; the host applies this approved checkpoint before returning the question. Use false for read-only/explanation questions or when the user has not authorized applying the retained work. Do not block checked work on an unrelated ambiguity. Set workflowComplete=true only when the entire design is complete."))
                                            ' The next stage is planned against a snapshot
                                            ' captured from the new checkpoint, within the same
                                            ' requested scope.
                                            ReplaceFinishedReportSnapshot(messages, FinishedReportDesignerBridgitRegistry.CaptureCheckpoint(rts.ChatId, checkpointCandidateId, requestedComponents, requestAllComponents).Context)
                                            Exit Select
                                        End If

                                        Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(rts.ChatId, "Bridgit's draft passed validation and review; applying the checked changes to your report...", rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                        ' Final stage: the approved candidate is committed to the
                                        ' active report.
                                        Dim commitResult = Await FinishedReportDesignerBridgitRegistry.CommitAsync(rts.ChatId, candidateId, cancellationToken, rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                        ' Cleared straight after the commit, whatever its outcome,
                                        ' so the Finally never discards a committed candidate.
                                        candidateId = ""
                                        ' The retained checkpoint and recovery draft are cleared
                                        ' even when the commit failed, so a failed commit cannot
                                        ' be resumed from them.
                                        FinishedReportDesignerBridgitRegistry.ClearCheckpoint(rts.ChatId, rts.FinishedReportDesignerRequestId)
                                        FinishedReportDesignerBridgitRegistry.ClearRecoveryDraft(rts.ChatId, rts.FinishedReportDesignerRequestId, "")
                                        Await FinishedReportDesignerBridgitRegistry.PublishAsync(rts.ChatId, contract, commitResult, rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                                        BridgitChatLogger.LogEvent(rts.ChatId, "finished_report_designer.host_result", New With {
                                            commitResult.Success,
                                            commitResult.StaleState,
                                            commitResult.PageCount,
                                            commitResult.AppliedOperationCount,
                                            commitResult.ErrorMessage
                                        }, "", BridgitChatType.FRDesigner.ToString())
                                        If Not commitResult.Success Then
                                            Return CreateChatResponseWithText(response, commitResult.ErrorMessage)
                                        End If
                                        ' Joins the answer and the commit status with a blank line
                                        ' and skips blank parts. For example, an empty answer
                                        ' returns only the status markdown.
                                        Return CreateChatResponseWithText(response, String.Join(vbCrLf & vbCrLf, New String() {contract.answer, commitResult.StatusMarkdown}.Where(Function(part) Not String.IsNullOrWhiteSpace(part))))
                                    End If

                                    ' A draft whose only gap is missing evidence is kept as a
                                    ' recovery draft for further checks, not rejected. undo_last
                                    ' never takes this path.
                                    If review.missingEvidence.Count > 0 AndAlso review.issues.Count = 0 AndAlso contract.responseKind <> "undo_last" Then
                                        If Not FinishedReportDesignerBridgitRegistry.KeepRecoveryDraft(rts.ChatId, candidateId, rts.FinishedReportDesignerRevision, rts.FinishedReportDesignerRequestId, review.missingEvidence, review.observations) Then
                                            Return CreateChatResponseWithText(response, "The conversation changed before the draft could be retained. The active report was kept unchanged.")
                                        End If
                                        ' Re-read from the registry so the next pass uses the
                                        ' stored draft's Id as its base.
                                        recoveryDraft = FinishedReportDesignerBridgitRegistry.ResumeRecoveryDraft(rts.ChatId, rts.FinishedReportDesignerRevision)
                                        candidateId = ""
                                        ' The observations are carried into the warnings that
                                        ' accompany any later application of the checkpoint.
                                        checkpointWarnings = "Verification remains incomplete. " & review.observations
                                        activity = "Resolving the missing verification while preserving the report draft"
                                        BridgitChatLogger.LogEvent(rts.ChatId, "designer.evidence_unavailable", New With {
                                            review.missingEvidence,
                                            .RecoveryDraftRetained = True,
                                            .CheckpointRetained = Not String.IsNullOrEmpty(checkpointCandidateId)
                                        }, "", "")
                                        messages.Add(New ChatMessage(ChatRole.Assistant, response.Text))
                                        ' The evidence-recovery instructions are followed by the
                                        ' missing evidence, the observations and whether a
                                        ' checkpoint still exists.
                                        messages.Add(New ChatMessage(ChatRole.System, ReportBuilderPromptCatalog.FinishedReportDesignerEvidenceRecoveryAgent() & vbCrLf & JsonSerializer.Serialize(New With {
                                            review.missingEvidence,
                                            review.observations,
                                            .keepCheckpoint = Not String.IsNullOrEmpty(checkpointCandidateId)
                                        }, FinishedReportDesignerBridgitRegistry.JsonOptions)))
                                        ReplaceFinishedReportSnapshot(messages, FinishedReportDesignerBridgitRegistry.CaptureWorkingSnapshot(rts.ChatId, rts.FinishedReportDesignerRevision, requestedComponents, requestAllComponents).Context)
                                        Exit Select
                                    End If

                                    ' Reached when review issues exist, when the reviewer withheld
                                    ' approval without listing issues, or for undo_last with
                                    ' missing evidence. The candidate is discarded and the
                                    ' findings become repair feedback.
                                    errorMessage = "Rendered report review: " & String.Join(vbCrLf, review.issues) & vbCrLf & review.observations
                                    FinishedReportDesignerBridgitRegistry.Discard(rts.ChatId, candidateId)
                                    candidateId = ""
                                Else
                                    errorMessage = apply.ErrorMessage
                                    ' A plain preparation failure goes back as its error message.
                                    ' Only a render failure adds execution evidence and
                                    ' chart-strategy tracking.
                                    If apply.RenderFailure Is Nothing Then Exit Select
                                    BridgitChatLogger.LogEvent(rts.ChatId, "finished_report_designer.render_failure", New With {
                                        apply.RenderFailure,
                                        apply.LocalExceptionStack,
                                        apply.RenderDiagnostics
                                    }, "", BridgitChatType.FRDesigner.ToString())
                                    ' The fingerprint covers the data-related parts of each
                                    ' set_chart_series operation: name, data member, rendering,
                                    ' parameters and series fields. Two attempts that differ only
                                    ' in other properties produce the same JSON.
                                    Dim chartStrategy = JsonSerializer.Serialize(contract.operations.
                                        Where(Function(operation) operation.operation = "set_chart_series").
                                        Select(Function(operation) New With {
                                            operation.name,
                                            operation.dataMember,
                                            operation.chartRendering,
                                            operation.chartParameters,
                                            .series = operation.series.Select(Function(series) New With {
                                                series.argumentField,
                                                series.valueFields,
                                                series.summaryFunction,
                                                series.filterExpression,
                                                series.dateTimeMeasureUnit,
                                                series.dateTimeMeasureUnitMultiplier
                                            }).ToArray()
                                        }).ToArray())
                                    ' HashSet.Add returns False when this exact fingerprint was
                                    ' stored by an earlier failure in this call, which marks the
                                    ' strategy as repeated.
                                    Dim repeatedStrategy = Not failedChartStrategies.Add(chartStrategy)
                                    errorMessage = errorMessage &
                                        vbCrLf & "# Candidate Execution Evidence" & vbCrLf &
                                        JsonSerializer.Serialize(apply.RenderFailure) &
                                        vbCrLf &
                                        If(repeatedStrategy, "This chart execution strategy already failed. Do not retry appearance-only changes unless the evidence identifies a presentation cause. ", "") &
                                        "Identify the failed component and preserve every metric/filter/grain. For unsupported or repeated native grouped summary rendering, choose scripted_points when its declared aggregate, grain and existing script language are compatible. Do not change data binding, replace the dataset or change a denominator to make it pass."
                                End If

                            Case Else
                                ' An unrecognized kind is sent back for repair instead of ending
                                ' the request.
                                errorMessage = "Return a supported responseKind from the supplied schema."
                        End Select
                    Catch documentationFailure As FinishedReportDocumentationException
                        ' The failure text is written into the contract's answer and voice fields
                        ' so the publish in the pause step below carries it to the user.
                        errorMessage = FinishedReportDesignerDocumentation.FailureMessage(documentationFailure, contract.stage, Not String.IsNullOrEmpty(checkpointCandidateId))
                        contract.answer = errorMessage
                        contract.voiceCompletion = errorMessage
                        contract.workflowComplete = False
                    Catch ex As OperationCanceledException
                        ' Cancellation is rethrown instead of being turned into feedback. The
                        ' Finally still discards any pending candidate.
                        Throw
                    Catch ex As Exception
                        ' Any other failure, including the script-scope and compatibility checks,
                        ' becomes repair feedback. Its candidate is discarded at once.
                        errorMessage = ex.Message
                        If Not String.IsNullOrWhiteSpace(candidateId) Then
                            FinishedReportDesignerBridgitRegistry.Discard(rts.ChatId, candidateId)
                        End If
                        candidateId = ""
                    End Try
                End If

                ' A documentation failure pauses the workflow instead of repairing it. It is
                ' published, logged and returned, and any retained checkpoint is left in place.
                If contract?.responseKind = "documentation" AndAlso Not String.IsNullOrWhiteSpace(errorMessage) Then
                    Await FinishedReportDesignerBridgitRegistry.PublishAsync(rts.ChatId, contract, New FinishedReportDesignerApplyResult With {.ErrorMessage = errorMessage}, rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                    BridgitChatLogger.LogEvent(rts.ChatId, "designer.documentation_workflow_paused", New With {
                        .Stage = contract.stage,
                        .CheckpointRetained = Not String.IsNullOrEmpty(checkpointCandidateId)
                    }, "", "")
                    Return CreateChatResponseWithText(response, errorMessage)
                End If

                ' Counts each failed pass. For example, a third consecutive failure shows "repair
                ' 3" until a kept checkpoint resets the count.
                If Not String.IsNullOrWhiteSpace(errorMessage) Then repairCount += 1
                If Not String.IsNullOrWhiteSpace(errorMessage) Then
                    activity = $"Correcting a draft that did not pass validation (repair {repairCount})"
                    If Not String.IsNullOrWhiteSpace(contract?.stage) Then
                        activity = activity & ": " & contract.stage
                    End If
                    ' Falls back to an empty string when the response has no text.
                    messages.Add(New ChatMessage(ChatRole.Assistant, If(response.Text, "")))
                    ' The feedback names the base the correction must build on: the recovery draft
                    ' if held, else the last checkpoint, else a fresh candidate.
                    messages.Add(New ChatMessage(ChatRole.System,
                        "# Finished Report Host Validation Feedback" & vbCrLf &
                        "The detached candidate was rejected. The Designer draft is unchanged. Return a corrected contract for the failed stage, retaining every requirement. " &
                        If(recoveryDraft IsNot Nothing,
                           "The retained recovery draft is the repair base and is not approved. Preserve its useful work; the rejected attempt's new operations are absent from that draft. Correct the failed edits and resolve its pending evidence before application.",
                           If(String.IsNullOrEmpty(checkpointCandidateId),
                              "No checkpoint exists; recreate the candidate.",
                              "Apply the complete corrected failed stage to the last validated checkpoint; none of the rejected stage's operations exist in that checkpoint. Include their corrected replacements, but do not replay approved stages.")) &
                        vbCrLf & errorMessage))
                    BridgitChatLogger.LogEvent(rts.ChatId, "finished_report_designer.repair_requested", New With {
                        .Generation = generationCount + 1,
                        .ErrorMessage = errorMessage
                    }, "", BridgitChatType.FRDesigner.ToString())
                End If

                ' Every pass that did not return reaches this point and regenerates, whether it
                ' succeeded or failed.
                Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(rts.ChatId, "Bridgit is continuing your request: " & DesignerChainedChatClient.ProgressDetail(activity), rts.FinishedReportDesignerRequestId).ConfigureAwait(False)
                Dim designerClient = TryCast(executionClient, DesignerChainedChatClient)
                ' Only a DesignerChainedChatClient receives the activity description; other
                ' clients skip it.
                designerClient?.SetActivityDescription(activity, False)
                generationCount += 1
                ' The new response replaces the old one and is parsed at the top of the next pass.
                response = Await _finishedReportGenerator.GenerateAsync(executionClient, messages, rts.Options, cancellationToken).ConfigureAwait(False)
            End While
        Finally
            ' Discards a candidate that was prepared but neither kept, committed nor already
            ' discarded when the method exits.
            If Not String.IsNullOrWhiteSpace(candidateId) Then
                FinishedReportDesignerBridgitRegistry.Discard(rts.ChatId, candidateId)
            End If
        End Try
    End Function

End Class
