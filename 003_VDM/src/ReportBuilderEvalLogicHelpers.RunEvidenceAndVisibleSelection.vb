' Evaluation checks for report-builder and report-viewer logic: each builds fixed inputs, drives
' one service, registry or guard, and, except for the visible-selection summary, returns True only
' when the observed result matches what it expects. Several checks reach non-public members
' through reflection and return False when the lookup finds nothing, so renaming such a member
' makes the check fail at run time rather than at compile time. Checks that write to shared
' registries use Guid-based chat ids so repeated runs do not collide. The summary check runs five
' scenarios through ResolveVisibleSelectionScenario and flattens each resolution with
' BuildVisibleSelectionResolutionResult into one pipe-joined string.
Partial Friend Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Checks that run evidence for a chat and conversation pair can be taken once. The first take
    ''' must carry a SQL signature. A take with a different conversation id must fail, and after
    ''' that attempt the original pair must have nothing left to take.
    ''' </summary>
    Private Function ReportBuilderRunEvidenceIsOneShot() As Boolean
        ' A fresh Guid keeps this chat's registry entries apart from any other run of the check.
        Dim chatId = "eval-run-evidence-" & Guid.NewGuid().ToString("N")
        Dim conversationInstanceId = Guid.NewGuid().ToString("N")
        Try
            ReportBuilderRunEvidenceRegistry.Upsert(New ReportBuilderRunEvidence With {
                .ChatId = chatId,
                .ConversationInstanceId = conversationInstanceId,
                .RunId = "run-1",
                .DispatchedSql = "SELECT RequiredId FROM dbo.RequiredSource",
                .Source = "manual"
            })

            Dim evidence As ReportBuilderRunEvidence = Nothing
            ' Both a failed take and a successful take that yields Nothing fail the check.
            If Not ReportBuilderRunEvidenceRegistry.TryTake(chatId, conversationInstanceId, evidence) OrElse evidence Is Nothing Then
                Return False
            End If
            ' DispatchedSqlSignature is never set in the upserted object, so a non-blank value
            ' here means the registry path filled it in.
            If Not String.Equals(evidence.RunId, "run-1", StringComparison.Ordinal) OrElse
               Not evidence.DispatchedSql.Contains("RequiredSource", StringComparison.OrdinalIgnoreCase) OrElse
               String.IsNullOrWhiteSpace(evidence.DispatchedSqlSignature) Then
                Return False
            End If

            Dim duplicateConsumption As ReportBuilderRunEvidence = Nothing
            ' The first take consumed the evidence, so a second take of the same pair must fail.
            If ReportBuilderRunEvidenceRegistry.TryTake(chatId, conversationInstanceId, duplicateConsumption) Then
                Return False
            End If

            ' The pair is registered again so the mismatched-conversation case starts from live
            ' evidence rather than an empty slot.
            ReportBuilderRunEvidenceRegistry.Upsert(New ReportBuilderRunEvidence With {
                .ChatId = chatId,
                .ConversationInstanceId = conversationInstanceId,
                .RunId = "run-stale",
                .DispatchedSql = "SELECT 1",
                .Source = "programmatic"
            })
            Dim staleConsumption As ReportBuilderRunEvidence = Nothing
            ' Taking with a conversation id other than the one the evidence was stored under must
            ' fail.
            If ReportBuilderRunEvidenceRegistry.TryTake(chatId, "replacement-conversation", staleConsumption) Then
                Return False
            End If
            ' The check passes only if this take also fails, so the mismatched attempt above is
            ' expected to leave nothing behind for the original conversation.
            Return Not ReportBuilderRunEvidenceRegistry.TryTake(chatId, conversationInstanceId, staleConsumption)
        Finally
            ' Clearing in Finally removes the chat's entries on every early Return False path as
            ' well as on success.
            ReportBuilderRunEvidenceRegistry.Clear(chatId)
        End Try
    End Function

    ''' <summary>
    ''' All four guard calls must behave as listed: a dispatched run with equal run ids and equal
    ''' SQL matches; differing run ids fail; a completed status fails even with equal ids; a queued
    ''' run whose SQL differs from the required SQL fails.
    ''' </summary>
    Private Function ReportBuilderRunCompletionRequiresMatchingActiveEvidence() As Boolean
        Dim requiredSql = "SELECT RequiredId FROM dbo.RequiredSource"
        Return ReportBuilderRunCompletionGuards.HasMatchingActiveWorkflowRun("run_dispatched", "run-1", "run-1", requiredSql, requiredSql) AndAlso
               Not ReportBuilderRunCompletionGuards.HasMatchingActiveWorkflowRun("run_dispatched", "run-1", "run-2", requiredSql, requiredSql) AndAlso
               Not ReportBuilderRunCompletionGuards.HasMatchingActiveWorkflowRun("run_completed", "run-1", "run-1", requiredSql, requiredSql) AndAlso
               Not ReportBuilderRunCompletionGuards.HasMatchingActiveWorkflowRun("run_queued", "run-1", "run-1", requiredSql, "SELECT OtherId FROM dbo.OtherSource")
    End Function

    ''' <summary>
    ''' Builds a voice workflow handoff message and parses it back with the request context
    ''' builder's non-public parser. The check passes only if the action and the current-output
    ''' reference survive the round trip.
    ''' </summary>
    Private Function VoiceHandoffStructuredCurrentOutputParsing() As Boolean
        Dim handoff = AiChatWebViewEnhancements.BuildReportBuilderVoiceWorkflowMessage(
            "Group the current result by the same output and sum the requested measures.",
            "Group by the same disposition field.",
            "eval-chat", "modify_current_query", New List(Of String) From {"Disposition"},
            "report_request", "generated_workflow_sql", "use_latest_workflow_result")
        ' The parser is private and shared, so it is found by name; a Nothing result means the
        ' name or binding flags no longer match.
        Dim parser = GetType(ReportBuilderRequestContextBuilder).GetMethod(
            "TryParseVoiceWorkflowHandoff", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        If parser Is Nothing Then Return False
        ' The second array slot stands in for the parser's ByRef output. Reflection writes the
        ' parsed envelope back into arguments(1), which is why it is read from the array after
        ' Invoke.
        Dim arguments As Object() = {handoff, Nothing}
        If Not CBool(parser.Invoke(Nothing, arguments)) OrElse arguments(1) Is Nothing Then Return False

        Dim envelope = arguments(1)
        ' The envelope is handled as Object, so its properties are read by name through
        ' reflection.
        Dim action = Convert.ToString(envelope.GetType().GetProperty("WorkflowAction").GetValue(envelope))
        Dim currentOutputReferences = TryCast(envelope.GetType().GetProperty("CurrentOutputReferences").GetValue(envelope), List(Of String))
        ' The action is compared without regard to case, but SequenceEqual uses the default string
        ' comparer, so the references must match exactly and in order.
        Return String.Equals(action, "modify_current_query", StringComparison.OrdinalIgnoreCase) AndAlso
            currentOutputReferences IsNot Nothing AndAlso
            currentOutputReferences.SequenceEqual({"Disposition"})
    End Function

    ''' <summary>
    ''' Runs five selection scenarios and joins their outcomes as
    ''' "name=kind:…,drilldown:…,listed:…,retrieved:…,selected:…" segments separated by "|". Two
    ''' scenarios use a shown category list and three use a shown report list.
    ''' </summary>
    Private Function BuildSavedExampleVisibleSelectionStateMachineSummary() As String
        Dim allCandidates As New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "call-summary", .Name = "Call Activity Summary", .Sql = "select 1"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "commission-summary", .Name = "Commission Summary", .Sql = "select 2"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "debtors-overview", .Name = "Debtors Overview", .Sql = "select 3"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "account-inventory", .Name = "Account Inventory", .Sql = "select 4"}
        }
        ' The three categories hold one, one and two candidates, so "Debtor account overviews" is
        ' category 3 and contains both debtors-overview and account-inventory.
        Dim categories As New List(Of SavedExampleCatalogCategory) From {
            New SavedExampleCatalogCategory With {.Label = "Call activity reports", .Candidates = allCandidates.Take(1).ToList()},
            New SavedExampleCatalogCategory With {.Label = "Commission and payout reporting", .Candidates = allCandidates.Skip(1).Take(1).ToList()},
            New SavedExampleCatalogCategory With {.Label = "Debtor account overviews", .Candidates = allCandidates.Skip(2).Take(2).ToList()}
        }
        ' In this shown list, item 1 is Debtors Overview and item 2 is Account Inventory.
        Dim visibleDebtorExamples = categories(2).Candidates

        ' Every scenario passes debtors-overview as the model's pick. Replies that point
        ' elsewhere, such as "2" or "Account Inventory" against the report list, show in the
        ' summary whether the user's visible selection or the model's pick wins.
        Dim numberCategory = ResolveVisibleSelectionScenario(allCandidates, categories, Nothing, "3", "debtors-overview")
        Dim nameCategory = ResolveVisibleSelectionScenario(allCandidates, categories, Nothing, "Debtor account overviews", "debtors-overview")
        Dim numberReport = ResolveVisibleSelectionScenario(allCandidates, Nothing, visibleDebtorExamples, "2", "debtors-overview")
        Dim nameReport = ResolveVisibleSelectionScenario(allCandidates, Nothing, visibleDebtorExamples, "Account Inventory", "debtors-overview")
        ' "9" lies beyond the two shown reports.
        Dim invalidReport = ResolveVisibleSelectionScenario(allCandidates, Nothing, visibleDebtorExamples, "9", "debtors-overview")

        Return String.Join("|", {
            $"numberCategory={BuildVisibleSelectionResolutionResult(numberCategory)}",
            $"nameCategory={BuildVisibleSelectionResolutionResult(nameCategory)}",
            $"numberReport={BuildVisibleSelectionResolutionResult(numberReport)}",
            $"nameReport={BuildVisibleSelectionResolutionResult(nameReport)}",
            $"invalidReport={BuildVisibleSelectionResolutionResult(invalidReport)}"
        })
    End Function

    ''' <summary>
    ''' Simulates a review-only retrieve_saved_example turn. It saves either a category list or a
    ''' report list as the chat's last shown references, then resolves the turn through the review
    ''' service. That service's selection callbacks forward to the same reference service, so they
    ''' read back what was saved.
    ''' </summary>
    Private Function ResolveVisibleSelectionScenario(
            allCandidates As List(Of SavedExampleQueryCandidate),
            categories As List(Of SavedExampleCatalogCategory),
            displayedExamples As List(Of SavedExampleQueryCandidate),
            latestUserMessage As String,
            modelSelectedId As String) As SavedExampleReviewResolution

        ' A unique chat id per scenario keeps the saved references of one scenario out of the next
        ' one.
        Dim chatId = "logic-saved-example-visible-state-" & Guid.NewGuid().ToString("N")
        Dim trace As New ReportBuilderTurnTrace With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default"
        }
        ' Routing is marked as a numbered selection even for the by-name scenarios, so the only
        ' difference between scenarios is the reply text and which list was shown.
        trace.Routing.SavedExampleReferenceKind = "numbered_selection"

        ' The declared selection uses the "knowledge:example_report:<id>" form, built from the
        ' same SourceKind and Id values the candidates carry.
        Dim context As New ReportBuilderRequestContext With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default",
            .QueryAction = "retrieve_saved_example",
            .SavedExampleMode = "retrieve",
            .SavedExampleDisposition = "review_only",
            .LatestUserMessage = latestUserMessage,
            .EffectiveUserRequest = "Retrieve the saved example selected from the visible list.",
            .Trace = trace,
            .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds With {
                .SelectedExamples = New List(Of String) From {$"knowledge:example_report:{modelSelectedId}"}
            }
        }

        ' The reference service gets minimal callbacks. Search text is trimmed and lower-cased,
        ' phrase containment ignores case, and reference numbers come from a follow-up routing
        ' service built with default callbacks.
        Dim callbackService As New ReportBuilderSavedExampleReferenceService(New ReportBuilderSavedExampleReferenceCallbacks With {
            .NormalizeSearchText = Function(value)
                                       Return If(value, "").Trim().ToLowerInvariant()
                                   End Function,
            .ContainsNormalizedPhrase = Function(text, phrase)
                                            Return If(text, "").IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0
                                        End Function,
            .ExtractReferenceNumbers = Function(requestContext)
                                           Return New ReportBuilderSavedExampleFollowupRoutingService(
                                               New ReportBuilderSavedExampleFollowupRoutingCallbacks()) _
                                               .ExtractReferenceNumbers(requestContext)
                                       End Function
        })

        ' Each scenario saves exactly one kind of shown list, chosen by whether categories is
        ' Nothing. Passing Nothing for both would save a Nothing report list.
        If categories IsNot Nothing Then
            callbackService.SaveLastCategoryReferences(context, categories)
        Else
            callbackService.SaveLastReferences(context, displayedExamples)
        End If

        ' BuildCandidates ignores the profile and returns the full four-item list. Every selection
        ' and category resolver forwards to callbackService, so resolution depends only on the
        ' references saved above.
        Dim callbacks As New ReportBuilderSavedExampleReviewCallbacks With {
            .BuildCandidates = Function(profile)
                                   Return allCandidates
                               End Function,
            .NormalizeMode = Function(value)
                                 ' A blank mode normalizes to "none"; anything else is trimmed and
                                 ' lower-cased.
                                 Return If(String.IsNullOrWhiteSpace(value), "none", value.Trim().ToLowerInvariant())
                             End Function,
            .ResolveModelSelectedCandidates = Function(requestContext, items)
                                                  Return callbackService.ResolveModelSelectedCandidates(requestContext, items)
                                              End Function,
            .ResolveVisibleSelection = Function(requestContext, items)
                                           Return callbackService.ResolveVisibleSelection(requestContext, items)
                                       End Function,
            .ResolveNumberedCandidates = Function(requestContext, items)
                                             Return callbackService.ResolveNumberedCandidates(requestContext, items)
                                         End Function,
            .ResolveActiveSelectionCandidates = Function(requestContext, items)
                                                    Return callbackService.ResolveActiveSelectionCandidates(requestContext, items)
                                                End Function,
            .ResolveCollectiveCandidates = Function(requestContext, items)
                                               Return callbackService.ResolveCollectiveCandidates(requestContext, items)
                                           End Function,
            .ResolveImplicitSingleCandidates = Function(requestContext, items)
                                                   Return callbackService.ResolveImplicitSingleCandidates(requestContext, items)
                                               End Function,
            .ResolveCatalogCategoryCandidates = Function(requestContext, items, criterion)
                                                    Return callbackService.ResolveCategoryCandidates(requestContext, items, criterion)
                                                End Function,
            .HasLastCategoryReferences = Function(requestContext)
                                             Return callbackService.HasLastCategoryReferences(requestContext)
                                         End Function,
            .HasVisibleExampleList = Function(requestContext)
                                         Return callbackService.HasVisibleExampleList(requestContext)
                                     End Function,
            .BuildSearchText = Function(requestContext)
                                   Return ""
                               End Function,
            .NormalizeSearchCriterion = Function(value)
                                            Return If(value, "").Trim()
                                        End Function,
            .IsListRequest = Function(requestContext)
                                 Return False
                             End Function,
            .IsSearchRequest = Function(requestContext, searchText)
                                   Return False
                               End Function,
            .ResolveTableUsageSearch = Function(requestContext, searchText)
                                           Return New SavedExampleTableUsageResolution()
                                       End Function,
            .SearchTableUsageCandidates = Function(targets, items)
                                              Return New List(Of SavedExampleQueryCandidate)()
                                          End Function,
            .SearchCandidates = Function(searchText, items)
                                    Return New List(Of SavedExampleQueryCandidate)()
                                End Function
        }

        Dim reviewService As New ReportBuilderSavedExampleReviewService(callbacks)
        ' An empty profile is enough because BuildCandidates never reads it.
        Dim resolution = reviewService.Resolve(context, New ConnectionKnowledgeProfile())
        ' The chat's builder context is removed before returning so scenario state does not build
        ' up across runs.
        BuilderChatContextRegistry.Remove(chatId)
        Return resolution
    End Function

    ''' <summary>
    ''' Flattens a resolution into one comparable segment. For instance, two listed candidates and
    ''' one retrieved Account Inventory with no drilldown would read
    ''' "kind:&lt;kind&gt;,drilldown:False,listed:2,retrieved:1,selected:Account Inventory".
    ''' </summary>
    Private Function BuildVisibleSelectionResolutionResult(resolution As SavedExampleReviewResolution) As String
        ' With no resolution or no visible-selection record, the segment is just "missing".
        If resolution Is Nothing OrElse resolution.VisibleSelection Is Nothing Then Return "missing"
        ' When no candidate with SQL was retrieved, the selected name is blank.
        Dim selectedName = If(resolution.CandidatesWithSql.FirstOrDefault()?.Name, "")
        Return $"kind:{resolution.VisibleSelection.Kind},drilldown:{resolution.IsCategoryDrilldown},listed:{resolution.ListedCandidates.Count}," &
               $"retrieved:{resolution.CandidatesWithSql.Count},selected:{selectedName}"
    End Function

    ''' <summary>
    ''' A repair-feedback turn with an opened report, whose payload answers but names current_sql as
    ''' the correction target, must trigger intent recovery. The reason code must report a
    ''' structured-contract mismatch, and the summary must mention the current-SQL modification
    ''' action.
    ''' </summary>
    Private Function RepairFeedbackCurrentSqlContradictionTriggersRecovery() As Boolean
        Dim requestContext As New ReportBuilderRequestContext With {.IsRepairFeedback = True}
        requestContext.CurrentOpenedReportSql = "SELECT EntityId FROM dbo.MainEntity"

        Dim payload As New IntentAgentPayload With {
            .intent = "answer",
            .workflowPath = "answer",
            .queryAction = "none",
            .userCorrectionTarget = "current_sql",
            .stateAction = "resume_pending"
        }
        ' The two empty strings leave the remaining text inputs blank, so only the payload fields
        ' and the opened SQL can cause the trigger.
        Dim trigger = ReportBuilderIntentRecoveryService.EvaluateTrigger(
            requestContext, payload, "answer", "", "",
            New ReportBuilderFeatureFlags With {.EnableIntentRecovery = True})
        Return trigger IsNot Nothing AndAlso
            trigger.ShouldInvoke AndAlso
            String.Equals(trigger.ReasonCode, "intent_recovery_structured_contract_mismatch", StringComparison.OrdinalIgnoreCase) AndAlso
            trigger.Summary.IndexOf("current-SQL modification action", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Registers a finished-report viewer context and a visualize-viewer context, each with saved
    ''' system and user prompts. Both built instruction sets must carry those prompts, and each must
    ''' carry its viewer-specific heading.
    ''' </summary>
    Private Function ReportViewerVoicePreservesSavedPrompts() As Boolean
        Dim finishedViewerChatId = "eval-finished-viewer-" & Guid.NewGuid().ToString("N")
        ' The token prefixes give the saved prompt text a unique marker that can be found in the
        ' built instructions.
        ReportViewerVoiceContextRegistry.Upsert(New ReportViewerVoiceContext With {
            .ChatId = finishedViewerChatId,
            .ChatType = BridgitChatType.FRViewer,
            .ViewerName = "Finished Report Viewer",
            .ReportName = "Eval Report",
            .ConnectionName = "Eval",
            .ReportSystemPrompt = "SYSTEM_RULE_TOKEN: explain the report using its saved reporting rules.",
            .ReportUserPrompt = "USER_OBJECTIVE_TOKEN: focus the analysis on the saved report objective.",
            .ProcessingState = "ready"
        })
        Dim finishedViewerInstructions = ReportViewerRealtimeVoiceSessionService.BuildRuntimeInstructions(finishedViewerChatId)

        Dim visualizationViewerChatId = "eval-visualize-viewer-" & Guid.NewGuid().ToString("N")
        ReportViewerVoiceContextRegistry.Upsert(New ReportViewerVoiceContext With {
            .ChatId = visualizationViewerChatId,
            .ChatType = BridgitChatType.VizViewer,
            .ViewerName = "Visualize Viewer",
            .ReportName = "Eval Visualization",
            .ConnectionName = "Eval",
            .ReportSystemPrompt = "SYSTEM_RULE_TOKEN: explain the visualization using its saved reporting rules.",
            .ReportUserPrompt = "USER_OBJECTIVE_TOKEN: focus the visualization analysis on the saved objective.",
            .ProcessingState = "ready"
        })
        Dim visualizationViewerInstructions = ReportViewerRealtimeVoiceSessionService.BuildRuntimeInstructions(visualizationViewerChatId)

        ' The finished-viewer heading is matched without regard to case. The visualize heading and
        ' all four token checks are matched with exact case.
        Return finishedViewerInstructions.IndexOf("Saved Report System Prompt", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            finishedViewerInstructions.IndexOf("SYSTEM_RULE_TOKEN", StringComparison.Ordinal) >= 0 AndAlso
            finishedViewerInstructions.IndexOf("USER_OBJECTIVE_TOKEN", StringComparison.Ordinal) >= 0 AndAlso
            visualizationViewerInstructions.IndexOf("# Visualize Viewer Voice Agent", StringComparison.Ordinal) >= 0 AndAlso
            visualizationViewerInstructions.IndexOf("SYSTEM_RULE_TOKEN", StringComparison.Ordinal) >= 0 AndAlso
            visualizationViewerInstructions.IndexOf("USER_OBJECTIVE_TOKEN", StringComparison.Ordinal) >= 0
    End Function

    ''' <summary>
    ''' On a voice handoff whose envelope asks to modify the current query's Disposition output, a
    ''' build_new payload with no current-SQL dependencies must yield at least two contract issues.
    ''' A modify_current payload that cites Disposition must yield none.
    ''' </summary>
    Private Function VoiceIntentModifyCurrentContradictionDetected() As Boolean
        Dim requestContext As New ReportBuilderRequestContext With {
            .IsVoiceWorkflowHandoff = True,
            .CurrentOpenedReportSql = "SELECT s.Disposition AS Disposition FROM dbo.StatusHistory s",
            .TurnEnvelope = New ReportBuilderWorkflowTurnEnvelope With {
                .WorkflowAction = "modify_current_query",
                .CurrentOutputReferences = New List(Of String) From {"Disposition"}
            }
        }

        ' The mismatch builder is private and shared, so it is found by name; if nothing is found,
        ' the check fails.
        Dim method = GetType(ReportBuilderOpenAiOrchestrator).GetMethod(
            "BuildVoiceIntentContractMismatch", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        If method Is Nothing Then Return False

        Dim buildNew As New IntentAgentPayload With {
            .intent = "query",
            .queryAction = "build_new",
            .evidenceCurrentSqlDependencies = New List(Of String)
        }
        Dim modifyCurrent As New IntentAgentPayload With {
            .intent = "query",
            .queryAction = "modify_current",
            .evidenceCurrentSqlDependencies = New List(Of String) From {"Disposition"}
        }

        ' Arguments are the request context, the payload and the intent text. TryCast yields
        ' Nothing when the return is not a List(Of String), which fails the check.
        Dim contradictionIssues = TryCast(method.Invoke(Nothing, New Object() {requestContext, buildNew, "query"}), List(Of String))
        Dim supportedIssues = TryCast(method.Invoke(Nothing, New Object() {requestContext, modifyCurrent, "query"}), List(Of String))
        Return contradictionIssues IsNot Nothing AndAlso
               contradictionIssues.Count >= 2 AndAlso
               supportedIssues IsNot Nothing AndAlso
               supportedIssues.Count = 0
    End Function

    ''' <summary>
    ''' Resolves the pending-state id for a query turn and a schema-lookup turn while a complete
    ''' prior schema result exists. The query turn must yield a blank id, and the schema turn must
    ''' yield "prior_schema_results".
    ''' </summary>
    Private Function StatePriorSchemaClearsInQueryMode() As Boolean
        ' The callbacks report a complete last schema result and no pending unbounded run SQL, so
        ' the two calls differ only in the payload.
        Dim callbacks As New ReportBuilderConversationTaskFrameCallbacks With {
            .HasCompleteLastSchemaResultSet = Function(ctx) True,
            .ResolvePendingUnboundedRunSql = Function(ctx) ""
        }
        Dim service As New ReportBuilderConversationTaskFrameService(callbacks)

        Dim method = GetType(ReportBuilderConversationTaskFrameService).GetMethod(
            "ResolveConversationPendingStateId", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If method Is Nothing Then Return False

        ' The working context also holds a complete schema result set, matching what
        ' HasCompleteLastSchemaResultSet reports.
        Dim requestContext As New ReportBuilderRequestContext With {
            .WorkingContext = New ReportBuilderWorkingContext With {
                .LastSchemaResultSet = New ReportBuilderSchemaResultSet With {.IsComplete = True}
            }
        }
        Dim queryPayload As New IntentAgentPayload With {
            .intent = "query",
            .queryAction = "modify_current",
            .pendingStateTarget = "none"
        }
        Dim schemaPayload As New IntentAgentPayload With {
            .intent = "schema",
            .queryAction = "none",
            .pendingStateTarget = "none",
            .requiresSchemaLookup = True
        }

        ' Convert.ToString turns a Nothing return into an empty string, so Nothing counts as a
        ' blank id here.
        Dim queryResult = Convert.ToString(method.Invoke(service, New Object() {requestContext, queryPayload}))
        Dim schemaResult = Convert.ToString(method.Invoke(service, New Object() {requestContext, schemaPayload}))

        Return String.IsNullOrWhiteSpace(queryResult) AndAlso
               String.Equals(schemaResult, "prior_schema_results", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A modify_current turn with an active decision to group Disposition from dbo.StatusHistory
    ''' must fail continuity validation when the generated SQL changes that output's source. At
    ''' least one issue must name Disposition.
    ''' </summary>
    Private Function CurrentOutputUnauthorizedReplacementBlocked() As Boolean
        Dim requestContext As New ReportBuilderRequestContext With {.QueryAction = "modify_current"}
        requestContext.ActiveCurrentOutputDecisions = New List(Of CurrentOutputDecisionPayload) From {
            New CurrentOutputDecisionPayload With {
                .outputName = "Disposition",
                .action = "group",
                .sourceTableKey = "dbo.StatusHistory",
                .sourceColumnName = "Disposition",
                .latestTurnEvidence = "Group the same current output."
            }
        }
        Dim currentSql = "SELECT s.Disposition AS Disposition FROM dbo.StatusHistory s"
        ' The generated SQL keeps the Disposition alias but reads it from Converted_Disp, so
        ' comparing output names alone would not detect the change.
        Dim generatedSql = "SELECT s.Converted_Disp AS Disposition, COUNT(*) AS Total FROM dbo.StatusHistory s GROUP BY s.Converted_Disp"
        ' Projections are extracted through the module's ExtractEvalSqlProjections, passed as a
        ' delegate.
        Dim result = ReportBuilderCurrentOutputContinuityContractService.Validate(
            requestContext, generatedSql, currentSql, AddressOf ExtractEvalSqlProjections)
        Return result IsNot Nothing AndAlso
               String.Equals(result.Outcome, "failed", StringComparison.OrdinalIgnoreCase) AndAlso
               result.Issues.Any(Function(issue) issue.IndexOf("Disposition", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

End Module
