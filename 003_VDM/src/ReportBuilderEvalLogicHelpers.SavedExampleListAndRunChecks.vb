' Builds pipe-delimited summary strings by running the saved-example search, follow-up routing and
' review services with mostly stubbed callbacks, so a caller can compare the services' own logic
' against expected text. The first function feeds several request contexts to one search service
' and one raw criterion to its normalizer. The second function works in a fixed order. It seeds an
' EvalState with two candidates and registers a chat context whose numbered references mirror
' them. It routes a numbered follow-up, copies the routed mode and search text into the request,
' and resolves the selection. It then removes the chat context.
Partial Friend Module ReportBuilderEvalLogicHelpers
    ''' <summary>
    ''' Each entry in the returned summary is labelled with its variable name, so a mismatch points
    ''' straight to the context that produced it.
    ''' </summary>
    Private Function BuildSavedExampleFullProfileListSearchTextSummary() As String
        ' Token, projection, query-description and table-sequence callbacks return empty results,
        ' so the search text can come only from the request fields and the service's own handling
        ' of them. In the containment callback, a null phrase becomes "" and IndexOf("") returns
        ' 0, so an empty phrase always counts as contained.
        Dim searchService As New ReportBuilderSavedExampleSearchService(New ReportBuilderSavedExampleSearchCallbacks With {
            .NormalizeSearchText = Function(value) (If(value, "")).Trim().ToLowerInvariant(),
            .ContainsNormalizedPhrase = Function(text, phrase) (If(text, "")).IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0,
            .ExtractIdentifierTokens = Function(value) New HashSet(Of String)(StringComparer.OrdinalIgnoreCase),
            .ExtractSqlProjections = Function(sql) New List(Of SqlProjectionInfo)(),
            .BuildSuccessfulQueryDescription = Function(query) "",
            .BuildSuccessfulQueryShapeSignature = Function(query) "",
            .ExtractSqlTableSequence = Function(sql) New List(Of String)()
        })

        ' The message contains a rewritten request, a blank line, and then the spoken original
        ' under a fixed marker line.
        Dim handoffSearchText As String = searchService.BuildSearchText(New ReportBuilderRequestContext With {
            .ConnectionName = "ArtivaHC",
            .LatestUserMessage = "Show the saved example reports and Successful Queries available for the current ArtivaHC connection profile so they are visible in the chat for review." & Environment.NewLine & Environment.NewLine & "Original spoken user request for exact parameter values:" & Environment.NewLine & "Can you pull all the examples for this profile, please."
        })
        ' Differs from the previous context in that the spoken original self-corrects partway
        ' through, replacing "profiles" with "example reports".
        Dim correctedHandoffSearchText As String = searchService.BuildSearchText(New ReportBuilderRequestContext With {
            .ConnectionName = "ArtivaHC",
            .LatestUserMessage = "Show the available Example Reports and Successful Queries for the current ArtivaHC connection profile in the visible chat so I can review the saved options." & Environment.NewLine & Environment.NewLine & "Original spoken user request for exact parameter values:" & Environment.NewLine & "Can you show me all the available profiles, or excuse me, can you show me all the available example reports in this profile?"
        })
        ' This is the only context here that sets SavedExampleMode to "list" and an explicit empty
        ' SavedExampleSearchText. It shows how the service treats an already-classified full-list
        ' request.
        Dim loggedListSearchText As String = searchService.BuildSearchText(New ReportBuilderRequestContext With {
            .ConnectionName = "ABCLocal",
            .SavedExampleMode = "list",
            .SavedExampleSearchText = "",
            .LatestUserMessage = "Show the full list of all available saved Example Reports and Successful Queries for the current ABCLocal profile in the visible chat, without applying a search filter." & Environment.NewLine & Environment.NewLine & "Original spoken user request for exact parameter values:" & Environment.NewLine & "Well, I'd like to get a list of the available examples in this profile. Um... Yeah, I just want a list of all the examples on this."
        })
        ' A single-sentence message with no marker line and no spoken original.
        Dim agentSearchText As String = searchService.BuildSearchText(New ReportBuilderRequestContext With {
            .ConnectionName = "ArtivaHC",
            .LatestUserMessage = "Show user examples for this profile."
        })
        ' Calls the criterion normalizer directly on a fragmentary phrase, bypassing
        ' BuildSearchText.
        Dim categorySearchText As String = searchService.NormalizeSearchCriterion("Successful options. me profiles, or excuse me, me")

        Return $"handoffSearchText={handoffSearchText}|correctedHandoffSearchText={correctedHandoffSearchText}|loggedListSearchText={loggedListSearchText}|agentSearchText={agentSearchText}|categorySearchText={categorySearchText}"
    End Function

    ''' <summary>
    ''' Returns the routing flag, the routed mode and search text, the match count and the first
    ''' match's name, joined with "|".
    ''' </summary>
    Private Function BuildSavedExampleRunConfirmedNumberedTargetSummary() As String
        ' The review callbacks below are bound with AddressOf to this instance, so they share
        ' whatever it holds, including the candidates assigned next.
        Dim state As New EvalState()
        ' Both candidates carry SQL, so either one can appear in CandidatesWithSql.
        state.LastSavedExampleCandidates = New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate() With {.SourceKind = "example_report", .Id = "agent-call-stats", .Name = "Agent Call Stats", .Sql = "select 1"},
            New SavedExampleQueryCandidate() With {.SourceKind = "example_report", .Id = "inbound-call-hourly", .Name = "Inbound Call Hourly", .Sql = "select 2"}
        }

        ' The "N" format yields 32 hex digits without hyphens, giving every run its own registry
        ' key so concurrent or repeated runs do not share a context.
        Dim chatId As String = "logic-saved-example-run-confirmed-" & Guid.NewGuid().ToString("N")
        ' Numbers are index + 1, so "Agent Call Stats" becomes 1 and "Inbound Call Hourly" becomes
        ' 2. This matches the numbered list in the prior assistant message.
        BuilderChatContextRegistry.Upsert(New BuilderChatContext() With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default",
            .LastSavedExampleReferences = state.LastSavedExampleCandidates.Select(Function(candidate, index) New ReportBuilderSavedExampleReference() With {
                .Number = index + 1,
                .SourceKind = candidate.SourceKind,
                .Id = candidate.Id,
                .Name = candidate.Name
            }).ToList()
        })

        ' The target appears both by quoted name and as "the second item". The prior message lists
        ' it as item 2, so the name and the number agree.
        Dim request As New ReportBuilderRequestContext() With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default",
            .LatestUserMessage = "Run the saved example report named ""Inbound Call Hourly"" (the second item in the filtered call activity examples list) and show the results in the visible chat. If parameters are required, prompt for them through the normal run flow.",
            .PriorAssistantMessage = "**Saved examples matching Call activity (2)**" & Environment.NewLine &
                "1. **Agent Call Stats**" & Environment.NewLine &
                "2. **Inbound Call Hourly**"
        }
        ' The selection-context check always returns True, so routing does not depend on detecting
        ' a real active selection.
        state.SavedExampleFollowupRoutingService = New ReportBuilderSavedExampleFollowupRoutingService(New ReportBuilderSavedExampleFollowupRoutingCallbacks() With {
            .HasActiveSavedExampleSelectionContext = Function(requestContext) True,
            .ResolveCurrentSqlForModification = Function(requestContext) "",
            .NormalizeSearchText = Function(value) (If(value, "")).Trim().ToLowerInvariant()
        })
        ' savedExampleMode and savedExampleSearchText are not set here. Any values they hold when
        ' read back later come from the routing call.
        Dim intentPayload As New IntentAgentPayload() With {
            .queryAction = "retrieve_saved_example",
            .pendingStateTarget = "saved_example_selection",
            .isReplyToPendingQuestion = True,
            .savedExampleReferenceKind = "numbered_selection",
            .savedExampleDisposition = "run_existing",
            .currentSqlEditKind = "run_existing",
            .latestTurnActionEvidence = "Run the saved example report named ""Inbound Call Hourly"" (the second item in the filtered call activity examples list)",
            .effectiveUserRequest = request.LatestUserMessage
        }

        ' Routing may update the payload in place; the returned flag is reported as "routed".
        Dim routed As Boolean = state.SavedExampleFollowupRoutingService.NormalizeNumberReference(request, intentPayload)
        ' Created after routing, and it is not passed to any call in this function.
        state.SavedExampleReferenceService = New ReportBuilderSavedExampleReferenceService(New ReportBuilderSavedExampleReferenceCallbacks() With {
            .NormalizeSearchText = Function(value) (If(value, "")).Trim().ToLowerInvariant(),
            .ContainsNormalizedPhrase = Function(text, phrase) (If(text, "")).IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0,
            .ExtractReferenceNumbers = AddressOf state.ExtractSavedExampleReferenceNumbers
        })
        ' BuildSearchText, IsListRequest, IsSearchRequest and both search callbacks are stubbed to
        ' empty or False, so list and search resolution are inert. Only the resolvers bound to
        ' state can produce candidates. NormalizeMode maps null or whitespace to "none" and
        ' otherwise trims and lowercases, so " Run " becomes "run".
        Dim reviewService As New ReportBuilderSavedExampleReviewService(New ReportBuilderSavedExampleReviewCallbacks() With {
            .BuildCandidates = AddressOf state.BuildSavedExampleCandidates,
            .NormalizeMode = Function(value) If(String.IsNullOrWhiteSpace(value), "none", value.Trim().ToLowerInvariant()),
            .ResolveNumberedCandidates = AddressOf state.ResolveNumberedSavedExampleCandidates,
            .ResolveActiveSelectionCandidates = AddressOf state.ResolveActiveSavedExampleSelectionCandidates,
            .ResolveCollectiveCandidates = AddressOf state.ResolveCollectiveSavedExampleCandidates,
            .ResolveImplicitSingleCandidates = AddressOf state.ResolveImplicitSingleSavedExampleCandidate,
            .ResolveCatalogCategoryCandidates = AddressOf state.ResolveSavedExampleCatalogCategoryCandidates,
            .HasLastCategoryReferences = AddressOf state.HasLastSavedExampleCategoryReferences,
            .HasVisibleExampleList = AddressOf state.HasVisibleExampleList,
            .BuildSearchText = Function(requestContext) "",
            .NormalizeSearchCriterion = Function(value) (If(value, "")).Trim(),
            .IsListRequest = Function(requestContext) False,
            .IsSearchRequest = Function(requestContext, searchText) False,
            .ResolveTableUsageSearch = Function(requestContext, searchText) New SavedExampleTableUsageResolution(),
            .SearchTableUsageCandidates = Function(targets, items) New List(Of SavedExampleQueryCandidate)(),
            .SearchCandidates = Function(searchText, items) New List(Of SavedExampleQueryCandidate)()
        })

        ' Copies the routed mode and search text into the request, because Resolve reads the
        ' request rather than the payload.
        request.SavedExampleMode = intentPayload.savedExampleMode
        request.SavedExampleSearchText = intentPayload.savedExampleSearchText
        ' An empty ConnectionKnowledgeProfile is passed, so the knowledge profile supplies no data
        ' to the resolution.
        Dim selection As SavedExampleReviewResolution = reviewService.Resolve(
            request,
            New ConnectionKnowledgeProfile())

        ' Removal happens only after Resolve returns. If anything above throws, the context stays
        ' registered under its unique id.
        BuilderChatContextRegistry.Remove(chatId)

        ' If there are no matches, FirstOrDefault returns Nothing, and the If operator turns the
        ' name into "".
        Return String.Join("|", {
            $"routed={routed}",
            $"mode={intentPayload.savedExampleMode}",
            $"search={intentPayload.savedExampleSearchText}",
            $"matches={selection.CandidatesWithSql.Count}",
            $"match={If(selection.CandidatesWithSql.FirstOrDefault()?.Name, "")}"
        })
    End Function

End Module
