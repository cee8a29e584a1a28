' Supplies evaluation checks and test doubles for the report builder's knowledge and agent
' pipeline. One check records a retrieval context holding a model-selected query and an advisory
' example, applies a validated outcome, then saves and reloads the connection profile to confirm
' only the selected candidate was credited. Another confirms that learned-join evidence needs
' distinct source queries. The client classes stand in for the agent, capturing each request or
' payload and returning fixed responses, while the turn-state store keeps last response ids in
' memory per chat and stage.
Partial Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Returns True only when a validated success credits exactly one retrieval outcome, for the
    ''' candidate marked model_selected_candidate, and that record survives a save and reload; the
    ''' advisory example, though scored equally at 1.0, must earn no record.
    ''' </summary>
    Private Function RetrievalOutcomeCreditModelSelectedOnly() As Boolean
        ' Fresh GUID suffixes keep each run's chat and connection keys distinct from any earlier
        ' run's.
        Dim chatId As String = "eval-outcome-attribution-" & Guid.NewGuid().ToString("N")
        Dim connectionName As String = "AskBridgitEval_outcome_" & Guid.NewGuid().ToString("N")
        Dim originalKnowledgeDirectory As String = GlobalVars.VDMSettings.KnowledgeDirectory
        Dim originalKnowledgeDirectoryRaw As String = GlobalVars.VDMSettings.KnowledgeDirectoryRaw
        ' A temporary knowledge directory is swapped in only when none is configured; a configured
        ' directory is used as is and left alone by the Finally block.
        Dim shouldRestoreKnowledgeDirectory As Boolean = String.IsNullOrWhiteSpace(originalKnowledgeDirectory)

        Try
            If shouldRestoreKnowledgeDirectory Then
                Dim tempKnowledgeDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "AskBridgitEval", "Knowledge")
                IO.Directory.CreateDirectory(tempKnowledgeDirectory)
                ' Only the raw setting is assigned, with a trailing separator; the Finally block
                ' restores both the raw and the resolved values captured above.
                GlobalVars.VDMSettings.KnowledgeDirectoryRaw = tempKnowledgeDirectory & IO.Path.DirectorySeparatorChar
            End If

            Dim unanchoredSuccess As New KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)() With {
                .Item = New KnowledgeSuccessfulQuery() With {
                    .Id = "model-selected-query",
                    .UserRequest = "Selected pattern",
                    .Sql = "SELECT 1"
                },
                .Score = 1R
            }

            Dim advisoryExample As New KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)() With {
                .Item = New KnowledgeExampleReport() With {
                    .Id = "advisory-example",
                    .Name = "Advisory example",
                    .SqlTemplate = "SELECT 2"
                },
                .Score = 1.0R
            }

            ' Keyed by knowledge category, case-insensitively; the check expects the
            ' successful-query label, not the fallback label, to end up on the stored record.
            Dim selectionSources As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"successful_queries", "model_selected_candidate"},
                {"example_reports", "ranked_advisory_fallback"}
            }
            ReportBuilderKnowledgeOutcomeTracker.CaptureContext(
                New ReportBuilderRequestContext() With {
                    .ChatId = chatId,
                    .ConnectionName = connectionName
                },
                "SQL Builder Agent",
                "Build a small report.",
                Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))(),
                Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))(),
                New KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)() {unanchoredSuccess},
                Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))(),
                Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))(),
                New KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)() {advisoryExample},
                Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))(),
                Enumerable.Empty(Of Object)(),
                selectionSources)

            Dim profile As New ConnectionKnowledgeProfile() With {.ConnectionName = connectionName}
            ' Expected to return 1, since of the two captured candidates only the model-selected
            ' query should be credited.
            Dim updatedCount As Integer = ReportBuilderKnowledgeOutcomeTracker.ApplyOutcomeToProfile(
                profile,
                chatId,
                "",
                "generic-sql",
                "",
                "eval-schema",
                "validated_success",
                1R,
                "",
                1,
                connectionName,
                0L)

            ' Saving and reloading through the store checks that the record and its selection
            ' source persist, not just that the in-memory profile holds them.
            Dim store As New ConnectionKnowledgeStore(connectionName)
            store.SaveProfile(profile, False)
            Dim reloadedProfile As ConnectionKnowledgeProfile = store.LoadProfile()

            Return updatedCount = 1 AndAlso
                   reloadedProfile.RetrievalOutcomeRecords.Count = 1 AndAlso
                   String.Equals(reloadedProfile.RetrievalOutcomeRecords(0).CandidateId, "model-selected-query", StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(reloadedProfile.RetrievalOutcomeRecords(0).SelectionSource, "model_selected_candidate", StringComparison.OrdinalIgnoreCase)
        Finally
            If shouldRestoreKnowledgeDirectory Then
                GlobalVars.VDMSettings.KnowledgeDirectoryRaw = originalKnowledgeDirectoryRaw
                GlobalVars.VDMSettings.KnowledgeDirectory = originalKnowledgeDirectory
            End If
        End Try
    End Function

    ''' <summary>
    ''' Both evidence objects claim a SuccessfulQueryEvidenceCount of 2; the check passes only when
    ''' the one listing a single source id is rejected and the one listing two distinct ids is
    ''' accepted, so the count alone must not qualify.
    ''' </summary>
    Private Function LearnedJoinPreferenceRequiresIndependentEvidence() As Boolean
        Dim singlePresentationQuery As New KnowledgeLearnedJoinEvidence() With {
            .SuccessfulQueryEvidenceCount = 2
        }
        singlePresentationQuery.Sources = New List(Of KnowledgeLearnedJoinSource)() From {
            New KnowledgeLearnedJoinSource() With {
                .SourceKind = "successful_query",
                .SourceId = "query-a"
            }
        }

        Dim independentQueries As New KnowledgeLearnedJoinEvidence() With {
            .SuccessfulQueryEvidenceCount = 2
        }
        independentQueries.Sources = New List(Of KnowledgeLearnedJoinSource)() From {
            New KnowledgeLearnedJoinSource() With {
                .SourceKind = "successful_query",
                .SourceId = "query-a"
            },
            New KnowledgeLearnedJoinSource() With {
                .SourceKind = "successful_query",
                .SourceId = "query-b"
            }
        }

        Return Not ConnectionKnowledgeStore.HasIndependentSuccessfulQueryEvidence(singlePresentationQuery) AndAlso
               ConnectionKnowledgeStore.HasIndependentSuccessfulQueryEvidence(independentQueries)
    End Function

    ''' <summary>
    ''' Null becomes empty; CRLF is replaced before lone CR so a Windows break yields one LF, not
    ''' two. For example a, CRLF, b, CR becomes a, LF, b, LF and trims to a, LF, b.
    ''' </summary>
    Private Function NormalizeLogicLineEndings(value As String) As String
        Return (If(value, "")).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
    End Function

    Private NotInheritable Class EvalPayloadProbePayload
        ''' <summary>
        ''' The lower-case property name makes default System.Text.Json serialization write
        ''' {"value":"ok"}.
        ''' </summary>
        Public Property value As String = ""
    End Class

    Private NotInheritable Class CapturingReportBuilderAgentClient
        Implements IReportBuilderAgentClient

        Private ReadOnly _captureRequest As Action(Of ReportBuilderAgentRequest)

        Friend Sub New(captureRequest As Action(Of ReportBuilderAgentRequest))
            ' A null callback becomes a no-op so InvokeAsync can call it unconditionally.
            _captureRequest = If(captureRequest, Sub(request) Return)
        End Sub

        Public Function InvokeAsync(request As ReportBuilderAgentRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of ReportBuilderAgentResponse) Implements IReportBuilderAgentClient.InvokeAsync
            ' The request is captured before the response is built; the cancellation token is
            ' ignored and the returned task is already complete.
            _captureRequest(request)
            ' Raw JSON carries the same id as ResponseId and an output array with one message
            ' item.
            Dim rawResponseJson As New Text.Json.Nodes.JsonObject From {
                {"id", "resp_eval_payload_cache"},
                {"output", New Text.Json.Nodes.JsonArray From {
                    New Text.Json.Nodes.JsonObject From {
                        {"type", "message"}
                    }
                }}
            }
            Return Threading.Tasks.Task.FromResult(New ReportBuilderAgentResponse() With {
                .ResponseId = "resp_eval_payload_cache",
                .OutputText = Text.Json.JsonSerializer.Serialize(New EvalPayloadProbePayload() With {.value = "ok"}),
                .Usage = New BridgitTokenUsage() With {
                    .InputTokens = 100,
                    .CachedInputTokens = 50
                },
                .RawJson = rawResponseJson
            })
        End Function
    End Class

    Private NotInheritable Class CapturingReportDiscoveryAgentClient
        Implements IReportBuilderAgentClient

        Private ReadOnly _capturePayload As Action(Of Text.Json.Nodes.JsonObject)

        Friend Sub New(capturePayload As Action(Of Text.Json.Nodes.JsonObject))
            _capturePayload = If(capturePayload, Sub(value) Return)
        End Sub

        ''' <summary>
        ''' Incremented on every call, so a check can confirm whether and how often the agent was
        ''' reached.
        ''' </summary>
        Friend Property InvocationCount As Integer
        Friend Property LastStageName As String = ""

        Public Function InvokeAsync(request As ReportBuilderAgentRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of ReportBuilderAgentResponse) Implements IReportBuilderAgentClient.InvokeAsync
            InvocationCount += 1
            ' A null request or stage name is recorded as an empty string, and a null request
            ' passes Nothing to the payload callback.
            LastStageName = If(request?.StageName, "")
            _capturePayload(If(request?.Payload, Nothing))

            ' One unresolved question with suggestedNextAction ask_clarification and confidence
            ' 72; unlike the other client, no usage or raw JSON is set.
            Dim payloadText As String = Text.Json.JsonSerializer.Serialize(New ReportBuilderDiscoveryPayload() With {
                .userFacingReply = "Should I group this by owner only, or also by status?",
                .effectiveUserRequest = "Create a summary report of open items for this month, grouped by owner.",
                .reportObjective = "Summarize open items for the current month.",
                .reportGrain = "grouped_results",
                .outputFields = New List(Of String) From {"owner", "open item count"},
                .filters = New List(Of String) From {"current month", "open items"},
                .groupings = New List(Of String) From {"owner"},
                .sorting = New List(Of String)(),
                .assumptions = New List(Of String)(),
                .unresolvedQuestions = New List(Of String) From {"Should the report also group by status?"},
                .schemaInterests = New List(Of String) From {"owner", "status", "open date"},
                .suggestedNextAction = "ask_clarification",
                .confidence = 72
            })

            Return Threading.Tasks.Task.FromResult(New ReportBuilderAgentResponse() With {
                .ResponseId = "eval-report-discovery-response",
                .OutputText = payloadText
            })
        End Function
    End Class

    ''' <summary>
    ''' In-memory turn-state store keyed by chat id and stage key joined with a pipe, compared
    ''' case-insensitively.
    ''' </summary>
    Private NotInheritable Class EvalReportBuilderTurnStateStore
        Implements IReportBuilderTurnStateStore

        Private ReadOnly _responses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function TryGetLastAgentResponseId(chatId As String, stageKey As String, ByRef lastResponseId As String) As Boolean Implements IReportBuilderTurnStateStore.TryGetLastAgentResponseId
            ' Null parts become empty, so a null chat id shares a key with an empty one; a missing
            ' key returns False and leaves lastResponseId Nothing.
            Return _responses.TryGetValue($"{If(chatId, "")}|{If(stageKey, "")}", lastResponseId)
        End Function

        Public Sub SetLastAgentResponseId(chatId As String, stageKey As String, responseId As String) Implements IReportBuilderTurnStateStore.SetLastAgentResponseId
            ' Overwrites any earlier id for the same key, and a null id is stored as an empty
            ' string.
            _responses($"{If(chatId, "")}|{If(stageKey, "")}") = If(responseId, "")
        End Sub
    End Class

End Module
