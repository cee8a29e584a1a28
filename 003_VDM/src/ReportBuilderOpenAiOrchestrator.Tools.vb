' Runs the model-backed helper stages the report builder uses around saved examples and connection
' knowledge: it classifies candidate saved queries into a catalog, recovers which on-screen
' example the user picked, polishes a drafted answer, and refreshes a connection's preferred join
' rules. Each agent stage first sets a status message keyed by chat id. It then calls
' InvokeAgentAsync with a bootstrap, an input text and a schema, and normalizes and logs what
' comes back. Errors inside each stage's Try block are absorbed: the caller gets an empty
' presentation or the unchanged answer, and the join refresh only logs the error. The
' saved-example stages need a chat id on the request context, and the join refresh needs a
' connection name.
Imports System.Threading

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Merges SQL-backed and semantic candidates into one list and asks the classifier agent to
    ''' arrange them. It returns the normalized catalog, or an empty presentation when there is no
    ''' chat id, no candidates remain, or the agent call or normalization throws.
    ''' </summary>
    Private Async Function RunSavedExampleCatalogClassificationAsync(ByVal requestContext As ReportBuilderRequestContext,
            ByVal sqlCandidates As IEnumerable(Of SavedExampleQueryCandidate),
            ByVal semanticCandidates As IEnumerable(Of SavedExampleQueryCandidate),
            ByVal effectiveUserRequest As String,
            ByVal externalCancellationToken As CancellationToken) As Task(Of SavedExampleCatalogPresentation)
        ' A null sequence counts as empty, and SQL-side candidates without SQL text are dropped
        ' before anything else sees them.
        Dim normalizedSqlCandidates = If(sqlCandidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Sql)).
            ToList()
        ' The identities are compared case-insensitively and are used to drop semantic candidates
        ' that duplicate a SQL candidate. For example, if both lists hold a candidate with the
        ' same identity, only the SQL-side copy survives. Semantic candidates are not filtered for
        ' missing SQL here.
        Dim classifierIdentities = New HashSet(Of String)(normalizedSqlCandidates.Select(AddressOf BuildSavedExampleCandidateIdentity), StringComparer.OrdinalIgnoreCase)
        Dim normalizedSemanticCandidates = If(semanticCandidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not classifierIdentities.Contains(BuildSavedExampleCandidateIdentity(candidate))).
            ToList()
        ' SQL candidates come first in this list, so the SQL count later passed to the normalizer
        ' covers exactly the leading part of it.
        Dim authorizedCandidates = normalizedSqlCandidates.Concat(normalizedSemanticCandidates).ToList()
        ' The check runs after filtering, so input made only of nulls or SQL-less entries also
        ' yields an empty presentation without calling the agent.
        If requestContext Is Nothing OrElse String.IsNullOrWhiteSpace(requestContext.ChatId) OrElse authorizedCandidates.Count = 0 Then
            Return New SavedExampleCatalogPresentation()
        End If

        Try
            ReportBuilderStatusRegistry.TrySet(requestContext.ChatId, "Classifying saved example catalog...")
            ' The model is resolved from the "Answer Agent" stage, and the input is built from the
            ' two filtered groups separately rather than from the combined list.
            Dim result = Await InvokeAgentAsync(Of SavedExampleCatalogClassificationPayload)(
                requestContext.ChatId,
                "Saved Examples Catalog Classifier",
                "saved-examples-catalog-classifier",
                ResolveStageModel("Answer Agent"),
                BuildSavedExampleCatalogClassifierBootstrap(),
                BuildSavedExampleCatalogClassifierInput(requestContext, normalizedSqlCandidates, normalizedSemanticCandidates, effectiveUserRequest),
                BuildSavedExampleCatalogClassificationSchema(),
                externalCancellationToken,
                False,
                False).ConfigureAwait(False)
            ' Normalization is limited to the combined authorized list, together with the SQL
            ' group's size.
            Dim catalog = NormalizeSavedExampleCatalogClassification(result.Payload, authorizedCandidates, normalizedSqlCandidates.Count)
            ' The event is logged only when the classification produced categories, selections or
            ' a presentation mode, so empty results leave no log entry.
            If catalog.Categories.Count > 0 OrElse
               catalog.SelectedExamples.Count > 0 OrElse
               Not String.IsNullOrWhiteSpace(catalog.PresentationMode) Then
                ' Each logged selection name falls back from Name to PromotedExampleReportName and
                ' then to a fixed label through FirstNonEmpty.
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.saved_examples_catalog_classified",
                    New With {
                        .candidate_count = authorizedCandidates.Count,
                        .sql_candidate_count = normalizedSqlCandidates.Count,
                        .semantic_candidate_count = normalizedSemanticCandidates.Count,
                        .presentation_mode = catalog.PresentationMode,
                        .selection_reason = catalog.SelectionReason,
                        .category_count = catalog.Categories.Count,
                        .selected_example_count = catalog.SelectedExamples.Count,
                        .selected_examples = catalog.SelectedExamples.
                            Select(Function(candidate) New With {
                                .name = FirstNonEmpty(New String() {If(candidate?.Name, ""), If(candidate?.PromotedExampleReportName, ""), "Saved example"}),
                                .source_kind = candidate.SourceKind
                            }).
                            ToList(),
                        .categories = catalog.Categories.
                            Select(Function(category) New With {
                                .label = category.Label,
                                .candidate_count = category.Candidates.Count
                            }).
                            ToList()
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            End If
            Return catalog
        Catch
            ' The bare Catch also swallows cancellation, which surfaces to the caller as an empty
            ' presentation.
            Return New SavedExampleCatalogPresentation()
        End Try
    End Function

    ''' <summary>
    ''' Asks an agent which of the currently displayed saved examples the user meant. It captures
    ''' the display version and request revision before the call and discards the selection if
    ''' either has moved on by the time the agent answers.
    ''' </summary>
    Private Async Function RunVisibleSavedExampleSelectionRecoveryAsync(
            ByVal requestContext As ReportBuilderRequestContext,
            ByVal semanticCandidates As IEnumerable(Of SavedExampleQueryCandidate),
            ByVal externalCancellationToken As CancellationToken) As Task(Of SavedExampleCatalogPresentation)
        If requestContext Is Nothing OrElse String.IsNullOrWhiteSpace(requestContext.ChatId) Then
            Return New SavedExampleCatalogPresentation()
        End If

        ' A version of zero or less is treated as nothing being displayed, and the method returns
        ' an empty presentation below.
        Dim renderVersion = SavedExampleReferences.GetVisibleExampleDisplayVersion(requestContext)
        ' A missing turn envelope gives revision 0, which is the value later compared for
        ' staleness.
        Dim requestRevision = If(requestContext.TurnEnvelope Is Nothing, 0L, requestContext.TurnEnvelope.UserRequestRevision)
        Dim candidates = SavedExampleReferences.ResolveVisibleExampleCandidates(requestContext, semanticCandidates).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Sql)).
            ToList()
        ' The lookups and this log call sit outside the Try, so exceptions thrown here reach the
        ' caller.
        If renderVersion <= 0L OrElse candidates.Count = 0 Then Return New SavedExampleCatalogPresentation()

        BridgitChatLogger.LogEvent(
            requestContext.ChatId,
            "reportbuilder.saved_example_selection_recovery_requested",
            New With {.render_version = renderVersion, .request_revision = requestRevision, .candidate_count = candidates.Count},
            requestContext.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())

        Try
            ReportBuilderStatusRegistry.TrySet(requestContext.ChatId, "Resolving the saved example selection...")
            Dim result = Await InvokeAgentAsync(Of SavedExampleCatalogClassificationPayload)(
                requestContext.ChatId,
                "Saved Examples Selection Recovery Agent",
                "saved-examples-selection-recovery",
                ResolveStageModel("Answer Agent"),
                BuildVisibleSavedExampleSelectionRecoveryBootstrap(),
                BuildVisibleSavedExampleSelectionRecoveryInput(requestContext, candidates, renderVersion),
                BuildSavedExampleCatalogClassificationSchema(),
                externalCancellationToken,
                False,
                False).ConfigureAwait(False)

            ' The whole candidate list is passed as the count, so every candidate is normalized as
            ' part of the first group.
            Dim catalog = NormalizeSavedExampleCatalogClassification(result.Payload, candidates, candidates.Count)
            ' Recovery only reports a selection, so any categories the agent returned are
            ' discarded.
            catalog.Categories.Clear()
            ' For example, if version 3 was captured and the display is at version 4 when the
            ' agent returns, the selection and question are cleared and IsSuperseded is set, so
            ' the caller can tell a stale result from an empty one.
            If Not IsSavedExampleSelectionRequestCurrent(requestContext, requestRevision) OrElse
               Not SavedExampleReferences.IsVisibleExampleDisplayCurrent(requestContext, renderVersion) Then
                catalog.SelectedExamples.Clear()
                catalog.ClarifyingQuestion = ""
                catalog.IsSuperseded = True
                BridgitChatLogger.LogEvent(
                    requestContext.ChatId,
                    "reportbuilder.saved_example_selection_result_superseded",
                    New With {
                        .render_version = renderVersion,
                        .current_render_version = SavedExampleReferences.GetVisibleExampleDisplayVersion(requestContext),
                        .request_revision = requestRevision,
                        .current_request_revision = GetCurrentUserRequestRevision(requestContext.ChatId)
                    },
                    requestContext.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
                Return catalog
            End If

            ' The visible candidates are resolved again after the agent call. A selected example
            ' is kept only if it has SQL and is still visible now, which drops anything the agent
            ' named outside the current display.
            Dim visibleIdentities = New HashSet(Of String)(
                SavedExampleReferences.ResolveVisibleExampleCandidates(requestContext, semanticCandidates).
                    Select(AddressOf BuildSavedExampleCandidateIdentity),
                StringComparer.OrdinalIgnoreCase)
            catalog.SelectedExamples = catalog.SelectedExamples.Where(
                Function(candidate) Not String.IsNullOrWhiteSpace(candidate?.Sql) AndAlso visibleIdentities.Contains(BuildSavedExampleCandidateIdentity(candidate))).
                ToList()
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.saved_example_selection_recovery_resolved",
                New With {
                    .render_version = renderVersion,
                    .presentation_mode = catalog.PresentationMode,
                    .selection_reason = catalog.SelectionReason,
                    .selected_example_count = catalog.SelectedExamples.Count,
                    .selected_examples = catalog.SelectedExamples.Select(Function(candidate) If(candidate.Name, "").Trim()).ToList(),
                    .has_clarifying_question = Not String.IsNullOrWhiteSpace(catalog.ClarifyingQuestion)
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
            Return catalog
        Catch ex As Exception
            ' Failures are logged with exception type and message and then become an empty
            ' presentation.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.saved_example_selection_recovery_failed",
                New With {.render_version = renderVersion, .exception_type = ex.GetType().FullName, .message = ex.Message},
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
            Return New SavedExampleCatalogPresentation()
        End Try
    End Function

    ''' <summary>
    ''' Sends the draft answer through an answer agent and returns the polished text only when it is
    ''' non-empty and passes the result-count contract check against userRequest. In every other
    ''' case, including exceptions and a missing chat id, the original answer is returned unchanged.
    ''' </summary>
    Private Async Function PolishSavedExamplesAnswerAsync(ByVal requestContext As ReportBuilderRequestContext, ByVal taskPrompt As String, ByVal userRequest As String, ByVal answer As String, ByVal externalCancellationToken As CancellationToken) As Task(Of String)
        Try
            If requestContext Is Nothing OrElse String.IsNullOrWhiteSpace(requestContext.ChatId) Then Return answer
            ReportBuilderStatusRegistry.TrySet(requestContext.ChatId, "Polishing saved examples answer...")
            ' Sections are joined with CRLF in a fixed order. The userRequest text goes in without
            ' a heading of its own, between the task and the draft.
            Dim polishedRequest = String.Join(vbCrLf,
               "Latest user request:",
               If(requestContext.LatestUserMessage, "").Trim(),
               "",
               "Task:",
               If(taskPrompt, "").Trim(),
               "",
               userRequest,
               "",
               "Draft answer:",
               answer)
            Dim result = Await InvokeAgentAsync(Of AnswerAgentPayload)(
               requestContext.ChatId,
               "Saved Examples Answer Agent",
               "saved-examples-answer",
               ResolveStageModel("Answer Agent"),
               BuildSavedExamplesAnswerBootstrap(),
               polishedRequest,
               BuildAnswerSchema(),
               externalCancellationToken,
               False,
               False).ConfigureAwait(False)
            ' EnsurePayload is applied to the result payload before its answer field is read.
            Dim payload = EnsurePayload(result.Payload)
            Dim polishedAnswer = If(payload.answer, "").Trim()
            If Not String.IsNullOrWhiteSpace(polishedAnswer) Then
                ' A rejected polish is logged with both text lengths, and the draft is kept
                ' instead.
                If Not IsPolishedSavedExamplesAnswerContractCompliant(userRequest, polishedAnswer) Then
                    BridgitChatLogger.LogEvent(
                        requestContext.ChatId,
                        "reportbuilder.saved_examples_polish_rejected",
                        New With {
                            .reason = "narrowed_result_count_mismatch",
                            .original_length = (If(answer, "")).Length,
                            .polished_length = polishedAnswer.Length
                        },
                        requestContext.ConnectionName,
                        BridgitChatType.ReportBuilder.ToString())
                    Return answer
                End If
                Return polishedAnswer
            End If
        Catch
        End Try
        ' Reached when the agent returns a blank answer or when anything in the Try throws.
        Return answer
    End Function

    ''' <summary>
    ''' Runs join-rule discovery for the connection when its stored profile has a discovery query
    ''' and the store says an automatic refresh is due. The discovered rules are merged into the
    ''' profile, the profile is saved, and the request's cached knowledge selection is cleared.
    ''' </summary>
    Private Async Function RefreshPreferredJoinRulesAsync(ByVal requestContext As ReportBuilderRequestContext, ByVal externalCancellationToken As CancellationToken) As Task
        ' Without a connection name there is no profile to load, so the method returns silently.
        If requestContext Is Nothing OrElse String.IsNullOrWhiteSpace(requestContext.ConnectionName) Then Return

        Try
            Dim store = New ConnectionKnowledgeStore(requestContext.ConnectionName)
            Dim profile = store.LoadProfile()
            If profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.PreferredJoinDiscoveryQuery) Then Return

            If Not ConnectionKnowledgeStore.ShouldAutoRefreshPreferredJoinRules(profile) Then Return

            ReportBuilderStatusRegistry.TrySet(requestContext.ChatId, "Running Knowledge Discovery Agent...")

            Dim knowledgeAutomation = New KnowledgeAutomationService()
            Dim discoveredRules = Await knowledgeAutomation.DiscoverJoinRulesAsync(requestContext.ConnectionName, profile.PreferredJoinDiscoveryQuery, externalCancellationToken).ConfigureAwait(False)
            ' A profile with no rule list gets an empty one, so the merge and the before count
            ' have a list to work on.
            If profile.JoinRules Is Nothing Then profile.JoinRules = New List(Of KnowledgeJoinRule)()
            ' The merge changes profile.JoinRules in place, so the count is taken first. The
            ' logged before and after counts then show the growth next to the added count returned
            ' by the merge.
            Dim beforeCount = profile.JoinRules.Count
            Dim addedCount = knowledgeAutomation.MergeDiscoveredJoinRules(profile.JoinRules, discoveredRules)
            ' Marking the refresh before saving writes the marker together with the merged rules.
            ConnectionKnowledgeStore.MarkPreferredJoinRulesRefreshed(profile)
            store.SaveProfile(profile, True)
            ' The cached knowledge selection was built from the old rules, so it is cleared to
            ' keep it from being reused for this request.
            requestContext.CachedKnowledgeSelection = Nothing
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.preferred_join_rules_refreshed",
                New With {
                    .connection_name = requestContext.ConnectionName,
                    .reason = "preferred_join_discovery_not_synced",
                    .before_count = beforeCount,
                    .discovered_count = If(discoveredRules, New List(Of KnowledgeJoinRule)()).Count,
                    .added_count = addedCount,
                    .after_count = profile.JoinRules.Count
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        Catch ex As Exception
            ' Failures are only logged, and the method completes normally, so the caller carries
            ' on with whatever rules were already stored.
            BridgitChatLogger.LogEvent(
                requestContext.ChatId,
                "reportbuilder.preferred_join_rules_refresh_failed",
                New With {
                    .connection_name = requestContext.ConnectionName,
                    .Error = ex.Message
                },
                requestContext.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End Try
    End Function

End Class
