' Eval helpers that build saved-example selection and presentation scenarios and reduce each
' outcome to a short string or a resolution. The two selection helpers give a request context a
' unique chat id and wire a reference service and a review service together with lambdas. The
' review service's resolver callbacks forward to the reference service, and its list and search
' hooks are stubbed to false or empty. The candidate list, and for the mixed case the categories,
' are saved against the context before Resolve runs, and the chat's registry entry is removed
' afterwards. The presentation helper renders answers for thirteen synthetic examples split into
' two categories and checks the text for expected sections.
Partial Module ReportBuilderEvalLogicHelpers
    ''' <summary>
    ''' Only isVoice varies between calls, through IsVoiceWorkflowHandoff. The message "pull the
    ''' February one" contains no digit, while the declared evidence carries the selection, so the
    ''' scenario compares model-declared selection with numbered lookup on otherwise identical
    ''' input.
    ''' </summary>
    Private Function ResolveModelFirstSavedExampleSelection(isVoice As Boolean) As String
        ' There are two fixed candidates. The declared selection below writes the second one as
        ' position 2 followed by its exact Name.
        Dim candidates = New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Id = "account-payment",
                .Name = "Account payment history summary",
                .Sql = "select 1"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Id = "february-payment",
                .Name = "February payment history by type",
                .Sql = "select 2"
            }
        }
        ' The "N" format gives 32 hex digits with no hyphens, so each call gets a fresh chat id
        ' and cannot reuse registry state left by an earlier run.
        Dim chatId = "logic-saved-example-model-selection-" & Guid.NewGuid().ToString("N")
        Dim trace = New ReportBuilderTurnTrace() With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default"
        }
        ' Routing is read without a Nothing check, so the ReportBuilderTurnTrace constructor must
        ' supply it. The kind set here travels to the services through context.Trace.
        trace.Routing.SavedExampleReferenceKind = "numbered_selection"
        ' The context does not set SavedExampleMode to blank. NormalizeMode below turns "retrieve"
        ' into "retrieve" and would turn null or whitespace into "none".
        Dim context = New ReportBuilderRequestContext With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default",
            .SavedExampleMode = "retrieve",
            .SavedExampleDisposition = "review_only",
            .LatestUserMessage = "pull the February one",
            .EffectiveUserRequest = "pull the February one",
            .IsVoiceWorkflowHandoff = isVoice,
            .Trace = trace,
            .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds() With {
                .SelectedExamples = New List(Of String) From {"2: February payment history by type"}
            }
        }
        ' The callbacks map null text to "" before comparing. ContainsNormalizedPhrase is an
        ' ordinal case-insensitive substring test, so a null or empty phrase gives IndexOf 0 and
        ' counts as contained. Each ExtractReferenceNumbers call builds a new follow-up routing
        ' service with default callbacks.
        Dim referenceService = New ReportBuilderSavedExampleReferenceService(New ReportBuilderSavedExampleReferenceCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "")).Trim().ToLowerInvariant(),
            .ContainsNormalizedPhrase = Function(text As String, phrase As String) (If(text, "")).IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0,
            .ExtractReferenceNumbers = Function(requestContext As ReportBuilderRequestContext) New ReportBuilderSavedExampleFollowupRoutingService(New ReportBuilderSavedExampleFollowupRoutingCallbacks()).ExtractReferenceNumbers(requestContext)
        })
        ' The save comes before Resolve, so anything the reference service records for this chat
        ' id is in place when the review service's resolver callbacks consult it.
        referenceService.SaveLastReferences(context, candidates)
        ' Every resolver callback forwards to the same referenceService instance. IsListRequest
        ' and IsSearchRequest always return False and the search callbacks return empty lists.
        ' BuildCandidates ignores the profile and returns the fixed candidates, so the outcome
        ' depends only on the context and the saved references.
        Dim reviewService = New ReportBuilderSavedExampleReviewService(New ReportBuilderSavedExampleReviewCallbacks With {
            .NormalizeMode = Function(value As String) If(String.IsNullOrWhiteSpace(value), "none", value.Trim().ToLowerInvariant()),
            .ResolveModelSelectedCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveModelSelectedCandidates(requestContext, selectionCandidates),
            .ResolveNumberedCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveNumberedCandidates(requestContext, selectionCandidates),
            .ResolveActiveSelectionCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveActiveSelectionCandidates(requestContext, selectionCandidates),
            .ResolveCollectiveCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveCollectiveCandidates(requestContext, selectionCandidates),
            .ResolveImplicitSingleCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveImplicitSingleCandidates(requestContext, selectionCandidates),
            .ResolveCatalogCategoryCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate), categoryText As String) referenceService.ResolveCategoryCandidates(requestContext, selectionCandidates, categoryText),
            .HasLastCategoryReferences = Function(requestContext As ReportBuilderRequestContext) referenceService.HasLastCategoryReferences(requestContext),
            .HasVisibleExampleList = Function(requestContext As ReportBuilderRequestContext) referenceService.HasVisibleExampleList(requestContext),
            .BuildSearchText = Function(requestContext As ReportBuilderRequestContext) "",
            .NormalizeSearchCriterion = Function(value As String) (If(value, "")).Trim(),
            .IsListRequest = Function(requestContext As ReportBuilderRequestContext) False,
            .IsSearchRequest = Function(requestContext As ReportBuilderRequestContext, searchText As String) False,
            .ResolveTableUsageSearch = Function(requestContext As ReportBuilderRequestContext, searchText As String) New SavedExampleTableUsageResolution(),
            .SearchTableUsageCandidates = Function(targets As HashSet(Of String), items As IEnumerable(Of SavedExampleQueryCandidate)) New List(Of SavedExampleQueryCandidate)(),
            .SearchCandidates = Function(searchText As String, items As IEnumerable(Of SavedExampleQueryCandidate)) New List(Of SavedExampleQueryCandidate)(),
            .BuildCandidates = Function(profile As ConnectionKnowledgeProfile) candidates
        })
        ' An empty ConnectionKnowledgeProfile is enough because BuildCandidates never reads it.
        Dim resolution = reviewService.Resolve(context, New ConnectionKnowledgeProfile())
        ' This cleanup runs only when Resolve returns normally. If Resolve throws, the entry for
        ' chatId stays in the registry.
        BuilderChatContextRegistry.Remove(chatId)

        ' The result has the form
        ' "required:<bool>,declared:<bool>,model:<count>,numbered:<count>,selected:<name>". The
        ' selected part is empty when CandidatesWithSql has no items or its first item has a null
        ' Name.
        Return $"required:{resolution.ModelSelectionRequired},declared:{resolution.ModelSelectionDeclared},model:{resolution.ModelSelectedMatches.Count},numbered:{resolution.NumberedMatches.Count},selected:{If(resolution.CandidatesWithSql.FirstOrDefault()?.Name, "")}"
    End Function

    ''' <summary>
    ''' This mirrors the model-first setup, with two differences. The context declares no evidence
    ''' needs. The review callbacks omit ResolveModelSelectedCandidates and HasVisibleExampleList,
    ''' leaving those members at their defaults. It returns the raw resolution so callers can format
    ''' it with BuildMixedCategoryResolutionResult or inspect it directly.
    ''' </summary>
    Private Function ResolveMixedCategorySelection(candidates As List(Of SavedExampleQueryCandidate), categories As List(Of SavedExampleCatalogCategory), latestUserMessage As String, effectiveUserRequest As String, isVoice As Boolean) As SavedExampleReviewResolution
        ' A distinct id prefix and a fresh GUID keep this scenario's registry entry apart from the
        ' model-first one.
        Dim chatId = "logic-saved-example-mixed-category-" & Guid.NewGuid().ToString("N")
        Dim trace = New ReportBuilderTurnTrace() With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default"
        }
        ' The routing kind is the same as in the model-first scenario, so only the messages,
        ' candidates and categories differ between mixed-category cases.
        trace.Routing.SavedExampleReferenceKind = "numbered_selection"
        Dim context = New ReportBuilderRequestContext With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default",
            .SavedExampleMode = "retrieve",
            .SavedExampleDisposition = "review_only",
            .LatestUserMessage = latestUserMessage,
            .EffectiveUserRequest = effectiveUserRequest,
            .IsVoiceWorkflowHandoff = isVoice,
            .Trace = trace
        }
        ' The reference callbacks are identical to the model-first helper: null-safe trimmed
        ' lowercase normalization, case-insensitive substring tests and numbers taken from a
        ' default follow-up routing service.
        Dim referenceService = New ReportBuilderSavedExampleReferenceService(New ReportBuilderSavedExampleReferenceCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "")).Trim().ToLowerInvariant(),
            .ContainsNormalizedPhrase = Function(text As String, phrase As String) (If(text, "")).IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0,
            .ExtractReferenceNumbers = Function(requestContext As ReportBuilderRequestContext) New ReportBuilderSavedExampleFollowupRoutingService(New ReportBuilderSavedExampleFollowupRoutingCallbacks()).ExtractReferenceNumbers(requestContext)
        })
        ' Categories are saved first and candidates second, both before Resolve, so
        ' HasLastCategoryReferences and ResolveCategoryCandidates can see the category list during
        ' resolution.
        referenceService.SaveLastCategoryReferences(context, categories)
        referenceService.SaveLastReferences(context, candidates)
        ' ResolveCatalogCategoryCandidates passes categoryText straight through to
        ' ResolveCategoryCandidates. The stubbed list and search hooks mean ShouldListOrSearch can
        ' only come from logic inside the review service.
        Dim reviewService = New ReportBuilderSavedExampleReviewService(New ReportBuilderSavedExampleReviewCallbacks With {
            .NormalizeMode = Function(value As String) If(String.IsNullOrWhiteSpace(value), "none", value.Trim().ToLowerInvariant()),
            .ResolveNumberedCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveNumberedCandidates(requestContext, selectionCandidates),
            .ResolveActiveSelectionCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveActiveSelectionCandidates(requestContext, selectionCandidates),
            .ResolveCollectiveCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveCollectiveCandidates(requestContext, selectionCandidates),
            .ResolveImplicitSingleCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate)) referenceService.ResolveImplicitSingleCandidates(requestContext, selectionCandidates),
            .ResolveCatalogCategoryCandidates = Function(requestContext As ReportBuilderRequestContext, selectionCandidates As IEnumerable(Of SavedExampleQueryCandidate), categoryText As String) referenceService.ResolveCategoryCandidates(requestContext, selectionCandidates, categoryText),
            .HasLastCategoryReferences = Function(requestContext As ReportBuilderRequestContext) referenceService.HasLastCategoryReferences(requestContext),
            .BuildSearchText = Function(requestContext As ReportBuilderRequestContext) "",
            .NormalizeSearchCriterion = Function(value As String) (If(value, "")).Trim(),
            .IsListRequest = Function(requestContext As ReportBuilderRequestContext) False,
            .IsSearchRequest = Function(requestContext As ReportBuilderRequestContext, searchText As String) False,
            .ResolveTableUsageSearch = Function(requestContext As ReportBuilderRequestContext, searchText As String) New SavedExampleTableUsageResolution(),
            .SearchTableUsageCandidates = Function(targets As HashSet(Of String), items As IEnumerable(Of SavedExampleQueryCandidate)) New List(Of SavedExampleQueryCandidate)(),
            .SearchCandidates = Function(searchText As String, items As IEnumerable(Of SavedExampleQueryCandidate)) New List(Of SavedExampleQueryCandidate)(),
            .BuildCandidates = Function(profile As ConnectionKnowledgeProfile) candidates
        })
        ' The caller's candidates come back from BuildCandidates no matter what profile is passed.
        Dim resolution = reviewService.Resolve(context, New ConnectionKnowledgeProfile())
        ' Removal happens before return, so the resolution object outlives the registry entry for
        ' its chat.
        BuilderChatContextRegistry.Remove(chatId)
        Return resolution
    End Function

    ''' <summary>
    ''' This turns a resolution into one comparable line. A Nothing resolution yields "missing"
    ''' instead of throwing.
    ''' </summary>
    Private Function BuildMixedCategoryResolutionResult(resolution As SavedExampleReviewResolution) As String
        If resolution Is Nothing Then Return "missing"

        ' Candidate names are trimmed, a null candidate or Name becomes "", and the names are
        ' sorted with a case-insensitive ordinal comparer, so catalog order does not affect the
        ' output. For example, names " beta" and "Alpha" render as "Alpha,beta".
        Return $"numbered:{resolution.NumberedMatches.Count},category:{resolution.IsCategoryDrilldown},list:{resolution.ShouldListOrSearch},catalog:{resolution.CatalogCandidates.Count},names:{String.Join(",", resolution.CatalogCandidates.Select(Function(candidate) If(candidate?.Name, "").Trim()).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase))}"
    End Function

    ''' <summary>
    ''' Two answers are rendered from the same thirteen candidates. One uses a small match set
    ''' inside a categorized catalog and one uses every candidate as a match. The result reports
    ''' which sections and next-step prompts appear.
    ''' </summary>
    Private Function BuildSavedExampleLargeSearchCategorizedPresentationSummary() As String
        Dim candidates = New List(Of SavedExampleQueryCandidate)()
        ' The range is inclusive, giving thirteen candidates with ids example-1 through example-13
        ' and matching names, descriptions and SQL aliases.
        For index = 1 To 13
            candidates.Add(New SavedExampleQueryCandidate With {
                .SourceKind = "example_report",
                .Id = $"example-{index}",
                .Name = $"User Activity Example {index}",
                .Description = $"Review user activity pattern {index}.",
                .Sql = $"select {index} as UserActivity{index}"
            })
        Next

        ' Take(7) and Skip(7) split the list into examples 1–7 and examples 8–13, so every
        ' candidate belongs to exactly one category.
        Dim categories = New List(Of SavedExampleCatalogCategory) From {
            New SavedExampleCatalogCategory With {
                .Label = "User Activity Logs",
                .Summary = "Reports centered on user activity timelines.",
                .Candidates = candidates.Take(7).ToList()
            },
            New SavedExampleCatalogCategory With {
                .Label = "User Productivity",
                .Summary = "Reports centered on productivity by user.",
                .Candidates = candidates.Skip(7).ToList()
            }
        }
        ' TrimForPrompt ignores maxLength and returns the value unchanged, so no truncation can
        ' hide a name or id that the checks below look for.
        Dim renderingService = New ReportBuilderSavedExampleRenderingService(New ReportBuilderSavedExampleRenderingCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "")).Trim().ToLowerInvariant(),
            .TrimForPrompt = Function(value As String, maxLength As Integer) If(value, "")
        })
        ' Skip(3).Take(2) picks examples 4 and 5, which both sit in the first category. This gives
        ' two matches inside a larger categorized catalog.
        Dim mixedCategoryAnswer = renderingService.BuildAvailableAnswer(candidates, candidates.Skip(3).Take(2).ToList(), "user activity", False, categories)
        ' Passing all thirteen candidates as matches tests whether a large result set is listed in
        ' full.
        Dim largeItemAnswer = renderingService.BuildAvailableAnswer(candidates, candidates, "user activity", False, categories)
        ' The header check expects "Closest matches (13)", since N0 adds no grouping under 1,000.
        ' Each per-item check includes the bracketed id, so "User Activity Example 1 ([Object
        ' Explorer].[example-1])" cannot be satisfied by the line for example 10.
        Dim showsAllCandidateMatches = largeItemAnswer.Contains($"Closest matches ({candidates.Count:N0})", StringComparison.OrdinalIgnoreCase) AndAlso
            candidates.All(Function(candidate) largeItemAnswer.Contains($"{candidate.Name} ([Object Explorer].[{candidate.Id}])", StringComparison.OrdinalIgnoreCase))

        ' The summary is six "key=value" flags joined by "|", with booleans rendered as True or
        ' False. The first five read only the mixed-category answer, and the last reflects the
        ' full-match answer.
        Return String.Join("|", {
            $"hasClosestMatches={mixedCategoryAnswer.Contains("Closest matches", StringComparison.OrdinalIgnoreCase)}",
            $"hasMainAreas={mixedCategoryAnswer.Contains("Main areas", StringComparison.OrdinalIgnoreCase)}",
            $"hasMatchingExamples={mixedCategoryAnswer.Contains("Matching examples", StringComparison.OrdinalIgnoreCase)}",
            $"hasCategoryNextStep={mixedCategoryAnswer.Contains("Choose a category number", StringComparison.OrdinalIgnoreCase)}",
            $"hasExampleNextStep={mixedCategoryAnswer.Contains("Choose an example number", StringComparison.OrdinalIgnoreCase)}",
            $"showsAllRelevantMatches={showsAllCandidateMatches}"
        })
    End Function

End Module
