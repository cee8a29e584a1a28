' Answers ReportBuilder chat turns that list, search, pick or reuse saved examples (Example
' Reports and Successful Query patterns) for one connection profile.
' TryBuildSavedExampleQueryReviewResponseAsync loads the profile and gets a review resolution. It
' then presents a catalog, asks one clarifying question, inspects several stored queries, or hands
' one candidate to BuildRetrievedSavedExampleResponseAsync, which reviews, applies, runs or seeds
' adaptation of its SQL. TryBuildRetrievedSavedExampleParameterValueResponseAsync handles a later
' turn that supplies VDM parameter values, merging them with pending values kept in the chat's
' BuilderChatContext. All outside work goes through the injected callbacks, and each wrapper
' returns a neutral default when its callback is absent.
Imports Microsoft.Extensions.AI

Friend NotInheritable Class ReportBuilderSavedExampleResponseService
    ''' <summary>
    ''' Cut-off between a short catalog and a categorized one, compared against catalog plus
    ''' advisory counts in some branches and catalog count alone in others. For example, 9 catalog
    ''' plus 3 advisory gives 12, which still counts as small, while 13 does not.
    ''' </summary>
    Private Const CategorizedSavedExamplePresentationThreshold As Integer = 12

    ''' <summary>
    ''' Holds every outside operation this service uses. The constructor guarantees it is never
    ''' Nothing, so each wrapper below only has to check its own member before invoking it.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSavedExampleResponseCallbacks

    ''' <summary>
    ''' A Nothing argument is replaced by a fresh callbacks object, so the service can be built
    ''' without dependencies and every wrapper then falls back to its default.
    ''' </summary>
    Friend Sub New(callbacks As ReportBuilderSavedExampleResponseCallbacks)
        Me._callbacks = If(callbacks, New ReportBuilderSavedExampleResponseCallbacks())
    End Sub

    ''' <summary>
    ''' Main entry for a saved-example turn; every exit returns a built response. A Nothing result
    ''' can only come from a callback or from the adaptation path in
    ''' BuildRetrievedSavedExampleResponseAsync. The order of checks matters: visible-selection
    ''' rejection, then list or search presentation, then model-driven selection, then not-found,
    ''' missing SQL, several matches, and finally the single match.
    ''' </summary>
    Friend Async Function TryBuildSavedExampleQueryReviewResponseAsync(context As ReportBuilderRequestContext, responseId As String, cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of ChatResponse)
        ' Without a connection name no profile can be loaded, so this returns an explanatory
        ' answer before the try block. That also means the catch handler never sees a null
        ' context.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) Then
            Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = "I could not retrieve saved examples because the active connection profile is unavailable.",
                .sql = "",
                .explanation = "Saved examples retrieval requires a connection-scoped knowledge profile."
            }, responseId, context)
        End If

        Try
            ' LoadProfile may return Nothing when its callback is absent. ResolveReview receives
            ' that value as it is, and the review object decides everything that follows.
            Dim profile As ConnectionKnowledgeProfile = Me.LoadProfile(context.ConnectionName)
            Dim review As SavedExampleReviewResolution = Me.ResolveReview(context, profile)
            Dim allCandidates As List(Of SavedExampleQueryCandidate) = review.Candidates
            Dim searchText As String = review.SearchText
            Dim collectiveMatches As List(Of SavedExampleQueryCandidate) = review.CollectiveMatches
            ' Logs only when a visible numbered or named reference disagrees with the model's own
            ' selection. It runs before any branch, so the disagreement is recorded even when a
            ' later step asks for clarification.
            ReportBuilderSavedExampleResponseService.LogVisibleSelectionOverride(context, review)

            ' A visible selection that needs clarification, because it is out of range or names
            ' more than one shown item, stops the turn. The rejection is logged with the display
            ' version and available count, and the user is asked to choose again.
            If review.VisibleSelection IsNot Nothing AndAlso review.VisibleSelection.RequiresClarification Then
                BridgitChatLogger.LogEvent(context.ChatId,
                                           "reportbuilder.saved_example_visible_selection_rejected",
                                           New With {
                                               .Kind = review.VisibleSelection.Kind.ToString(),
                                               .SelectionText = review.VisibleSelection.SelectionText,
                                               .SelectedNumber = review.VisibleSelection.SelectedNumber,
                                               .DisplayKind = review.VisibleSelection.DisplayKind,
                                               .DisplayVersion = review.VisibleSelection.DisplayVersion,
                                               .AvailableCount = review.VisibleSelection.AvailableCount,
                                               .MatchingLabels = review.VisibleSelection.MatchingLabels
                                           },
                                           context.ConnectionName,
                                           BridgitChatType.ReportBuilder.ToString())
                Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                    .intent = "answer",
                    .answer = ReportBuilderSavedExampleResponseService.BuildVisibleSelectionClarification(review.VisibleSelection),
                    .sql = "",
                    .explanation = "The exact selection did not identify one item in the currently displayed saved-example list."
                }, responseId, context)
            End If

            ' List or search path. The review says a catalog should be shown instead of one query,
            ' and every exit from this block returns an answer with empty SQL.
            If review.ShouldListOrSearch Then
                Dim tableUsage As SavedExampleTableUsageResolution = review.TableUsageResolution
                ' A table-usage search whose table target is ambiguous cannot be run. The
                ' candidate tables are logged and offered back to the user so they can name one.
                If tableUsage.RequiresClarification Then
                    BridgitChatLogger.LogEvent(context.ChatId,
                                               "reportbuilder.saved_examples_table_target_ambiguous",
                                               New With {
                                                   .Request = Me.BuildEffectiveTaskRequest(context),
                                                   .SearchText = searchText,
                                                   .CandidateTables = tableUsage.CandidateTables
                                               },
                                               context.ConnectionName,
                                               BridgitChatType.ReportBuilder.ToString())
                    Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                        .intent = "answer",
                        .answer = Me.BuildSavedExampleTableUsageClarificationAnswer(tableUsage.CandidateTables),
                        .sql = "",
                        .explanation = "The saved-example table-usage search needs a specific table target."
                    }, responseId, context)
                End If

                Dim tableUsageSearch As Boolean = tableUsage.IsTableUsageSearch
                Dim displaySearchText As String = review.DisplaySearchText
                Dim listedCandidates As List(Of SavedExampleQueryCandidate) = review.ListedCandidates
                Dim catalogCandidates As List(Of SavedExampleQueryCandidate) = review.CatalogCandidates
                Dim advisoryCandidates As List(Of SavedExampleQueryCandidate) = review.AdvisoryCatalogCandidates
                Dim displayCategories As New List(Of SavedExampleCatalogCategory)()
                Dim displayCandidates As List(Of SavedExampleQueryCandidate) = listedCandidates
                Dim presentationMode As String = ""
                Dim selectionReason As String = ""
                ' Decided once here because it changes several later choices. It keeps the full
                ' list visible for knowledge-catalog requests outside retrieve mode, or for
                ' collective review-only references in list or search mode.
                Dim preserveCatalogSurface As Boolean = ReportBuilderSavedExampleResponseService.ShouldPreserveCatalogSurface(context, review)

                ' A category drilldown shows the already-narrowed listed candidates. They are
                ' saved as the new reference list so that a following number picks from exactly
                ' what was shown.
                If review.IsCategoryDrilldown Then
                    presentationMode = "category_drilldown"
                    selectionReason = "saved_example_category_selection"
                    displayCandidates = listedCandidates
                    Me.SaveLastSavedExampleReferences(context, displayCandidates)
                ElseIf preserveCatalogSurface AndAlso catalogCandidates.Count + advisoryCandidates.Count <= CategorizedSavedExamplePresentationThreshold Then
                    presentationMode = "direct_choices"
                    selectionReason = "small_catalog_direct_list"
                    displayCandidates = listedCandidates
                    Me.SaveLastSavedExampleReferences(context, displayCandidates)
                ElseIf ReportBuilderSavedExampleResponseService.IsSavedReportSemanticSelection(context) OrElse
                       ReportBuilderSavedExampleResponseService.ShouldCategorizeSavedExamplesForPresentation(searchText, catalogCandidates.Count + advisoryCandidates.Count) Then
                    Dim presentation As SavedExampleCatalogPresentation = Await Me.ClassifySavedExampleCatalogAsync(context, catalogCandidates, advisoryCandidates, displaySearchText, cancellationToken).ConfigureAwait(False)
                    ' Mode and reason are trimmed and made non-null so the comparisons below and
                    ' the log event never see Nothing. A missing classifier yields an empty
                    ' presentation, so both values become empty.
                    presentationMode = (If(presentation?.PresentationMode, "")).Trim()
                    selectionReason = (If(presentation?.SelectionReason, "")).Trim()

                    ' A clarify mode counts only when the classifier also supplied a question. A
                    ' clarify mode with an empty question falls through to the fallback display
                    ' rules below.
                    If String.Equals(presentationMode, "clarify", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not String.IsNullOrWhiteSpace(presentation?.ClarifyingQuestion) Then
                        Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                            .intent = "answer",
                            .answer = presentation.ClarifyingQuestion,
                            .sql = "",
                            .explanation = "The saved-example catalog classifier requested clarification before presenting matches."
                        }, responseId, context)
                    End If

                    ' One confident pick is retrieved straight away, skipping the catalog. The
                    ' exception is when the catalog surface is preserved, because then the user
                    ' asked to see the list, not to open a single item.
                    If String.Equals(presentationMode, "single_best_match", StringComparison.OrdinalIgnoreCase) AndAlso
                       (If(presentation?.SelectedExamples, New List(Of SavedExampleQueryCandidate)())).Count = 1 AndAlso
                       Not preserveCatalogSurface Then
                        Return Await Me.BuildRetrievedSavedExampleResponseAsync(context, responseId, presentation.SelectedExamples(0), cancellationToken).ConfigureAwait(False)
                    End If

                    ' A preserved surface ignores a single_best_match result and keeps the full
                    ' listed candidates with no categories. Otherwise the classifier's categories
                    ' and selected examples are used, each defaulting to an empty list.
                    If preserveCatalogSurface AndAlso String.Equals(presentationMode, "single_best_match", StringComparison.OrdinalIgnoreCase) Then
                        displayCategories = New List(Of SavedExampleCatalogCategory)()
                        displayCandidates = listedCandidates
                    Else
                        displayCategories = If(presentation?.Categories, New List(Of SavedExampleCatalogCategory)())
                        displayCandidates = If(presentation?.SelectedExamples, New List(Of SavedExampleQueryCandidate)())
                    End If

                    ' A preserved search whose classifier returned no examples falls back to a
                    ' copy of the listed candidates, so a search that had matches never shows an
                    ' empty list.
                    If preserveCatalogSurface AndAlso
                       Not String.IsNullOrWhiteSpace(displaySearchText) AndAlso
                       displayCandidates.Count = 0 AndAlso
                       listedCandidates.Count > 0 Then
                        displayCandidates = listedCandidates.ToList()
                    End If

                    ' Empty classifier output is rebuilt locally. With no search text, or more
                    ' than 12 catalog items, categories are built from the catalog; otherwise the
                    ' listed candidates are shown. For example, 20 catalog items with the search
                    ' "sales" are categorized.
                    If displayCategories.Count = 0 AndAlso displayCandidates.Count = 0 AndAlso
                       (String.IsNullOrWhiteSpace(displaySearchText) OrElse catalogCandidates.Count > CategorizedSavedExamplePresentationThreshold) Then
                        displayCategories = Me.BuildSavedExampleCatalogCategories(catalogCandidates)
                    ElseIf displayCategories.Count = 0 AndAlso displayCandidates.Count = 0 Then
                        displayCandidates = listedCandidates
                    End If

                    ' When categories exist, individual items are dropped unless this is a large
                    ' search. For example, 20 catalog items plus search text keeps both the
                    ' categories and the items, while 10 items, or no search text, shows only the
                    ' categories.
                    If displayCategories.Count > 0 AndAlso
                       (catalogCandidates.Count <= CategorizedSavedExamplePresentationThreshold OrElse String.IsNullOrWhiteSpace(displaySearchText)) Then
                        displayCandidates = New List(Of SavedExampleQueryCandidate)()
                    End If

                    ' The saved references must match what the user sees. Categories are saved
                    ' together with the possibly empty item list, so stale item numbers from an
                    ' earlier turn are replaced. When both lists are empty, the listed candidates
                    ' become the display.
                    If displayCategories.Count > 0 Then
                        Me.SaveLastSavedExampleCategoryReferences(context, displayCategories)
                        Me.SaveLastSavedExampleReferences(context, displayCandidates)
                    ElseIf displayCandidates.Count > 0 Then
                        Me.SaveLastSavedExampleReferences(context, displayCandidates)
                    Else
                        Me.SaveLastSavedExampleReferences(context, listedCandidates)
                        displayCandidates = listedCandidates
                    End If
                Else
                    ' Plain path with no classifier. Only a browse without search text is grouped
                    ' into locally built categories; a search shows its listed matches directly.
                    If String.IsNullOrWhiteSpace(displaySearchText) Then
                        displayCategories = Me.BuildSavedExampleCatalogCategories(catalogCandidates)
                    End If

                    If displayCategories.Count > 0 Then
                        displayCandidates = New List(Of SavedExampleQueryCandidate)()
                        Me.SaveLastSavedExampleCategoryReferences(context, displayCategories)
                        Me.SaveLastSavedExampleReferences(context, displayCandidates)
                    Else
                        Me.SaveLastSavedExampleReferences(context, listedCandidates)
                        displayCandidates = listedCandidates
                    End If
                End If

                ' Builds the full set of candidates the answer may refer to: catalog items first,
                ' then displayed items, then items inside categories. Duplicates are removed, and
                ' this set feeds both the answer builder and the polishing facts.
                Dim presentationCandidates As List(Of SavedExampleQueryCandidate) = ReportBuilderSavedExampleResponseService.MergePresentationCandidates(catalogCandidates, displayCandidates, displayCategories)
                ' The event name depends on the raw search text, not the display text. The counts
                ' let a log reader see how many candidates were found, displayed and categorized
                ' in this turn.
                BridgitChatLogger.LogEvent(context.ChatId,
                                           If(String.IsNullOrWhiteSpace(searchText), "reportbuilder.saved_examples_listed", "reportbuilder.saved_examples_searched"),
                                           New With {
                                               .Request = Me.BuildEffectiveTaskRequest(context),
                                               .SearchText = searchText,
                                               .CandidateSourceKind = review.CandidateSourceKind,
                                               .TableUsageSearch = tableUsageSearch,
                                               .DisplaySearchText = displaySearchText,
                                               .TableTargetSource = tableUsage.TargetSource,
                                               .TableTargets = tableUsage.Targets.ToList(),
                                               .CandidateCount = allCandidates.Count,
                                               .CatalogCandidateCount = catalogCandidates.Count,
                                               .AdvisoryCandidateCount = advisoryCandidates.Count,
                                               .PresentationCandidateCount = presentationCandidates.Count,
                                               .ListedCandidateCount = listedCandidates.Count,
                                               .DisplayedCandidateCount = displayCandidates.Count,
                                               .PresentationMode = presentationMode,
                                               .SelectionReason = selectionReason,
                                               .CategoryCount = displayCategories.Count,
                                               .DisplayedNames = Me.BuildAvailableSavedExampleCandidateNames(displayCandidates)
                                           },
                                           context.ConnectionName,
                                           BridgitChatType.ReportBuilder.ToString())

                ' The answer is built deterministically first. It serves as the final text when
                ' polishing is skipped and as the fallback the polishing callback returns on
                ' failure or when it is absent.
                Dim fallbackAnswer As String = Me.BuildAvailableSavedExamplesAnswer(presentationCandidates, displayCandidates, displaySearchText, tableUsageSearch, displayCategories)
                ' Drilldowns, categorized displays and direct_choices keep the exact deterministic
                ' text. Their numbering is what later selections refer to, and rewording could
                ' break that match.
                Dim skipPolishing As Boolean = review.IsCategoryDrilldown OrElse
                                               displayCategories.Count > 0 OrElse
                                               String.Equals(presentationMode, "direct_choices", StringComparison.OrdinalIgnoreCase)
                Dim answer As String = fallbackAnswer
                If Not skipPolishing Then
                    ' Only flat catalog or search answers are reworded, using the purpose sentence
                    ' and a facts text derived from the same inputs as the fallback answer.
                    answer = Await Me.TryPolishSavedExamplesAnswerAsync(context,
                                                                        "Present the saved-example catalog as concise report purposes and use cases. Keep SQL-derived structure internal unless the user explicitly requested technical details.",
                                                                        Me.BuildSavedExamplesCatalogFactsForPolishing(presentationCandidates, displayCandidates, displaySearchText, tableUsageSearch, displayCategories),
                                                                        fallbackAnswer,
                                                                        cancellationToken).ConfigureAwait(False)
                End If

                Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                    .intent = "answer",
                    .answer = answer,
                    .sql = "",
                    .explanation = If(String.IsNullOrWhiteSpace(searchText),
                        "Listed saved Example Reports and Successful Query patterns available for this profile.",
                        "Searched saved Example Reports and Successful Query patterns available for this profile.")
                }, responseId, context)
            End If

            ' The non-list path starts from the review's matches. These may be replaced by a model
            ' selection over the visible list when the review found none but requires one.
            Dim matchedCandidates As List(Of SavedExampleQueryCandidate) = review.MatchedCandidates
            Dim candidatesWithSql As List(Of SavedExampleQueryCandidate) = review.CandidatesWithSql
            If matchedCandidates.Count = 0 AndAlso review.ModelSelectionRequired Then
                ' The model chooses from the review's AllCandidates when that list is non-empty,
                ' and from the basic candidate list otherwise.
                Dim visibleSelection As SavedExampleCatalogPresentation = Await Me.ResolveVisibleSavedExampleSelectionAsync(context, If(review.AllCandidates.Count > 0, review.AllCandidates, allCandidates), cancellationToken).ConfigureAwait(False)
                ' A superseded selection returns an empty payload marked only with sqlDisposition
                ' superseded, so this turn gives no answer text or SQL.
                If visibleSelection.IsSuperseded Then
                    Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                        .intent = "answer",
                        .answer = "",
                        .sql = "",
                        .explanation = "",
                        .sqlDisposition = "superseded"
                    }, responseId, context)
                End If

                ' The model's choices are cleaned of null entries, and the SQL-bearing subset is
                ' recomputed from them, because the review's own subset described the earlier
                ' empty match list.
                matchedCandidates = (If(visibleSelection.SelectedExamples, New List(Of SavedExampleQueryCandidate)())).
                    Where(Function(candidate) candidate IsNot Nothing).
                    ToList()
                candidatesWithSql = matchedCandidates.
                    Where(Function(candidate) Not String.IsNullOrWhiteSpace(candidate.Sql)).
                    ToList()

                If matchedCandidates.Count = 0 Then
                    ' The model's own question is preferred. When it is blank, a generic prompt
                    ' asks for a number or title from the list shown earlier.
                    Dim clarifyingQuestion As String = (If(visibleSelection.ClarifyingQuestion, "")).Trim()
                    If String.IsNullOrWhiteSpace(clarifyingQuestion) Then
                        clarifyingQuestion = "Which of the saved examples shown above did you mean? You can choose its number or title."
                    End If

                    BridgitChatLogger.LogEvent(context.ChatId,
                                               "reportbuilder.saved_example_selection_clarification_requested",
                                               New With {
                                                   .Request = Me.BuildEffectiveTaskRequest(context),
                                                   .ClarificationRequested = True
                                               },
                                               context.ConnectionName,
                                               BridgitChatType.ReportBuilder.ToString())
                    Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                        .intent = "answer",
                        .answer = clarifyingQuestion,
                        .sql = "",
                        .explanation = "The visible saved-example selection remained ambiguous after model review."
                    }, responseId, context)
                End If
            End If

            If matchedCandidates.Count = 0 Then
                ' When nothing matched, up to the first 8 named candidates are saved as
                ' references, so the user's next reply can pick from the suggestions. The
                ' not-found answer itself receives the whole candidate list.
                Me.SaveLastSavedExampleReferences(context,
                                                  allCandidates.
                                                      Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Name)).
                                                      Take(8).
                                                      ToList())
                BridgitChatLogger.LogEvent(context.ChatId,
                                           "reportbuilder.saved_example_query_not_found",
                                           New With {
                                               .Request = Me.BuildEffectiveTaskRequest(context),
                                               .CandidateSourceKind = review.CandidateSourceKind,
                                               .AvailableNames = Me.BuildAvailableSavedExampleCandidateNames(allCandidates)
                                           },
                                           context.ConnectionName,
                                           BridgitChatType.ReportBuilder.ToString())
                Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                    .intent = "answer",
                    .answer = Me.BuildSavedExampleQueryNotFoundAnswer(allCandidates),
                    .sql = "",
                    .explanation = "No saved Example Report or Successful Query pattern matched the retrieval request."
                }, responseId, context)
            End If

            ' Computed before the SQL checks but used only when several candidates carry SQL.
            ' There, an explicit numbered pick bypasses filter inspection and goes to the
            ' ambiguity answer instead.
            Dim explicitNumberedSelection As Boolean = ReportBuilderSavedExampleResponseService.IsExplicitNumberedSavedExampleSelection(context, review)
            If candidatesWithSql.Count = 0 Then
                ' The first match's name is used even though none of the matches has SQL. With no
                ' name, the generic phrase "that saved example" is used.
                Dim matchedName As String = (If(matchedCandidates.FirstOrDefault()?.Name, "that saved example")).Trim()
                Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                    .intent = "answer",
                    .answer = $"I found **{matchedName}**, but that saved example does not have stored SQL to review.",
                    .sql = "",
                    .explanation = "The matched saved example exists, but its SQL is empty."
                }, responseId, context)
            End If

            ' Several matches carry stored SQL. They are narrowed by the semantic classifier,
            ' inspected together for a filter or collective follow-up, or listed back as
            ' ambiguous, in that order.
            If candidatesWithSql.Count > 1 Then
                If ReportBuilderSavedExampleResponseService.IsSavedReportSemanticSelection(context) Then
                    ' For a saved_report_review retrieve request, the classifier judges only the
                    ' SQL-bearing matches, with an empty advisory set. The first selected example
                    ' that has SQL is retrieved.
                    Dim selection As SavedExampleCatalogPresentation = Await Me.ClassifySavedExampleCatalogAsync(context, candidatesWithSql, Enumerable.Empty(Of SavedExampleQueryCandidate)(), searchText, cancellationToken).ConfigureAwait(False)
                    Dim selected As SavedExampleQueryCandidate = (If(selection?.SelectedExamples, New List(Of SavedExampleQueryCandidate)())).
                        FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Sql))
                    If selected IsNot Nothing Then
                        BridgitChatLogger.LogEvent(context.ChatId,
                                                   "reportbuilder.saved_example_multiple_model_references_resolved",
                                                   New With {
                                                       .MatchCount = candidatesWithSql.Count,
                                                       .SelectedName = (If(selected.Name, "")).Trim(),
                                                       .SelectedSourceKind = (If(selected.SourceKind, "")).Trim(),
                                                       .PresentationMode = (If(selection?.PresentationMode, "")).Trim(),
                                                       .SelectionReason = (If(selection?.SelectionReason, "")).Trim()
                                                   },
                                                   context.ConnectionName,
                                                   BridgitChatType.ReportBuilder.ToString())
                        Return Await Me.BuildRetrievedSavedExampleResponseAsync(context, responseId, selected, cancellationToken).ConfigureAwait(False)
                    End If

                    ' The classifier's question is used only when it picked nothing usable. A
                    ' blank question lets the turn continue to filter inspection or the ambiguity
                    ' answer.
                    If Not String.IsNullOrWhiteSpace(selection?.ClarifyingQuestion) Then
                        Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                            .intent = "answer",
                            .answer = selection.ClarifyingQuestion.Trim(),
                            .sql = "",
                            .explanation = "The saved-example selection model found a material ambiguity that requires one clarification."
                        }, responseId, context)
                    End If
                End If

                ' Filter inspection answers about all matches at once. It applies when the request
                ' asks about filters or the review found collective matches, unless the user gave
                ' an explicit number.
                If Not explicitNumberedSelection AndAlso
                   (Me.IsSavedExampleFilterInspectionRequest(context) OrElse collectiveMatches.Count > 0) Then
                    Dim inspectedCandidates As List(Of SavedExampleQueryCandidate) = candidatesWithSql
                    Dim filterTargetText As String = Me.BuildSavedExampleFilterTargetDisplayText(context)
                    ' A missing table-usage resolution is replaced with an empty one, so the
                    ' follow-up checks below read defaults instead of failing.
                    Dim followUpTableUsage As SavedExampleTableUsageResolution = If(review.TableUsageResolution, New SavedExampleTableUsageResolution())
                    If followUpTableUsage.RequiresClarification Then
                        Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                            .intent = "answer",
                            .answer = Me.BuildSavedExampleTableUsageClarificationAnswer(followUpTableUsage.CandidateTables),
                            .sql = "",
                            .explanation = "The saved-example table-usage follow-up needs a specific table target."
                        }, responseId, context)
                    End If

                    ' A table-usage follow-up narrows the inspected set to the matches whose SQL
                    ' uses the target tables. Its display text replaces the filter target text
                    ' when it has one.
                    If followUpTableUsage.IsTableUsageSearch AndAlso followUpTableUsage.Targets.Count > 0 Then
                        filterTargetText = If(String.IsNullOrWhiteSpace(followUpTableUsage.DisplaySearchText), filterTargetText, followUpTableUsage.DisplaySearchText)
                        inspectedCandidates = Me.SearchTableUsageCandidates(followUpTableUsage.Targets, candidatesWithSql)
                        If inspectedCandidates.Count = 0 Then
                            ' No stored SQL uses the table, so the available-examples answer is
                            ' built from the empty list, flagged as a table-usage search, with no
                            ' categories. It states the miss for the named target.
                            Dim noMatchAnswer As String = Me.BuildAvailableSavedExamplesAnswer(inspectedCandidates, inspectedCandidates, filterTargetText, True, New List(Of SavedExampleCatalogCategory)())
                            Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                                .intent = "answer",
                                .answer = noMatchAnswer,
                                .sql = "",
                                .explanation = "Inspected the prior saved examples and found no stored SQL that uses the requested table."
                            }, responseId, context)
                        End If
                    End If

                    ' The inspected set becomes the reference list before answering, so later
                    ' numbers refer to these examples. The summary describes stored predicates
                    ' only; no SQL is executed.
                    Me.SaveLastSavedExampleReferences(context, inspectedCandidates)
                    Dim inspectionAnswer As String = Me.BuildSavedExampleFilterInspectionAnswer(context, inspectedCandidates)
                    Dim polishedAnswer As String = Await Me.TryPolishSavedExamplesAnswerAsync(context,
                                                                                              "Answer a saved-example follow-up by reporting only the requested filters and match facts.",
                                                                                              Me.BuildSavedExamplesFactsForPolishing(inspectedCandidates, filterTargetText),
                                                                                              inspectionAnswer,
                                                                                              cancellationToken).ConfigureAwait(False)
                    Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                        .intent = "answer",
                        .answer = polishedAnswer,
                        .sql = "",
                        .explanation = "Inspected the stored SQL for multiple saved examples and summarized matching filter predicates without running SQL."
                    }, responseId, context)
                End If

                ' Without any way to choose, every SQL-bearing match is saved as a reference and
                ' listed back, so the user can name or number one in the next turn.
                Me.SaveLastSavedExampleReferences(context, candidatesWithSql)
                Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                    .intent = "answer",
                    .answer = Me.BuildAmbiguousSavedExampleQueryAnswer(candidatesWithSql),
                    .sql = "",
                    .explanation = "Multiple saved examples matched the requested name, so the query was not selected automatically."
                }, responseId, context)
            End If

            ' Reaching this line means exactly one match has SQL, because the zero and
            ' more-than-one cases have already returned.
            Return Await Me.BuildRetrievedSavedExampleResponseAsync(context, responseId, candidatesWithSql(0), cancellationToken).ConfigureAwait(False)
        Catch ex As Exception When Not (TypeOf ex Is System.OperationCanceledException AndAlso cancellationToken.IsCancellationRequested)
            ' Any exception from loading, resolving or the callbacks ends here, except cancellation
            ' of this request, which propagates. It is logged by
            ' type and message, and the user gets a generic failure with no SQL.
            BridgitChatLogger.LogEvent(context.ChatId,
                                       "reportbuilder.saved_example_query_retrieval_failed",
                                       New With {
                                           .ExceptionType = ex.GetType().FullName,
                                           .Message = ex.Message
                                       },
                                       context.ConnectionName,
                                       BridgitChatType.ReportBuilder.ToString())
            Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = "I could not retrieve saved examples from local knowledge.",
                .sql = "",
                .explanation = "Saved examples retrieval failed before a query could be previewed."
            }, responseId, context)
        End Try
    End Function

    ''' <summary>
    ''' True only for a saved_report_review request in retrieve mode. Both values are trimmed and
    ''' compared case-insensitively, so " Saved_Report_Review " with "RETRIEVE" qualifies.
    ''' </summary>
    Private Shared Function IsSavedReportSemanticSelection(context As ReportBuilderRequestContext) As Boolean
        Return context IsNot Nothing AndAlso
               String.Equals((If(context.RequestKind, "")).Trim(), "saved_report_review", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals((If(context.SavedExampleMode, "")).Trim(), "retrieve", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Records the cases where a visible list reference wins over a different model choice. It
    ''' stays silent when there is no visible kind, when clarification is needed, when the model
    ''' declared nothing, or when both identity sets are equal.
    ''' </summary>
    Private Shared Sub LogVisibleSelectionOverride(context As ReportBuilderRequestContext,
                                                   review As SavedExampleReviewResolution)
        If context Is Nothing OrElse review Is Nothing OrElse
           review.VisibleSelection Is Nothing OrElse
           review.VisibleSelection.Kind = SavedExampleVisibleSelectionKind.None OrElse
           review.VisibleSelection.RequiresClarification OrElse
           Not review.ModelSelectionDeclared Then
            Return
        End If

        Dim visibleSet As HashSet(Of String) = ReportBuilderSavedExampleResponseService.BuildCandidateIdentitySet(review.VisibleSelection.Candidates)
        Dim modelSet As HashSet(Of String) = ReportBuilderSavedExampleResponseService.BuildCandidateIdentitySet(review.ModelSelectedMatches)
        ' The sets are compared by SourceKind:Id identity, so the same items in another order, or
        ' with different letter case, are not logged as an override.
        If visibleSet.SetEquals(modelSet) Then
            Return
        End If

        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.saved_example_model_selection_overridden_by_visible_reference",
            New With {
                .VisibleKind = review.VisibleSelection.Kind.ToString(),
                .SelectionText = review.VisibleSelection.SelectionText,
                .DisplayKind = review.VisibleSelection.DisplayKind,
                .DisplayVersion = review.VisibleSelection.DisplayVersion,
                .VisibleCandidates = visibleSet.OrderBy(Function(value) value).ToList(),
                .ModelCandidates = modelSet.OrderBy(Function(value) value).ToList()
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Identity is trimmed SourceKind and Id joined by a colon, compared ignoring case. For
    ''' example, "Successful_Query : 42" after trimming and "successful_query:42" collide. Null
    ''' entries are skipped, and a Nothing input gives an empty set.
    ''' </summary>
    Private Shared Function BuildCandidateIdentitySet(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As HashSet(Of String)
        Return New HashSet(Of String)(
            (If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)())).
                Where(Function(candidate) candidate IsNot Nothing).
                Select(Function(candidate) $"{(If(candidate.SourceKind, "")).Trim()}:{(If(candidate.Id, "")).Trim()}"),
            StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Builds the rejection text. The noun is "category" when the display kind is categories and
    ''' "report" otherwise. An Invalid kind is told the valid range, and any other kind is told its
    ''' name matched more than one item.
    ''' </summary>
    Private Shared Function BuildVisibleSelectionClarification(selection As SavedExampleVisibleSelectionResolution) As String
        If selection Is Nothing Then
            Return "Which saved example did you mean? Choose its displayed number or enter its exact name."
        End If

        Dim displayNoun As String = If(String.Equals(selection.DisplayKind, "categories", StringComparison.OrdinalIgnoreCase),
                                       "category",
                                       "report")
        If selection.Kind = SavedExampleVisibleSelectionKind.Invalid Then
            ' The range is formatted with N0 grouping. For example, an AvailableCount of 1234
            ' gives "1 through 1,234" under a culture that uses commas. A count of 0 falls back to
            ' "the displayed list".
            Dim availableRange As String = If(selection.AvailableCount > 0,
                                              $"1 through {selection.AvailableCount:N0}",
                                              "the displayed list")
            Return $"That selection is not in the currently displayed {displayNoun} list. Choose a number from {availableRange}, or enter the exact {displayNoun} name."
        End If

        Return $"That name matches more than one displayed {displayNoun}. Choose the displayed number so I use the exact one."
    End Function

    ''' <summary>
    ''' Turns one chosen candidate into a response. Adapt takes precedence over run, run over
    ''' review-only, and apply goes through the safe query path last. The SQL is normalized and its
    ''' run context saved before any of these branches.
    ''' </summary>
    Private Async Function BuildRetrievedSavedExampleResponseAsync(context As ReportBuilderRequestContext,
                                                                   responseId As String,
                                                                   selected As SavedExampleQueryCandidate,
                                                                   cancellationToken As System.Threading.CancellationToken) As Task(Of ChatResponse)
        ' A candidate without SQL gets an explanatory answer instead of reaching the branches,
        ' which all need the SQL text.
        If selected Is Nothing OrElse String.IsNullOrWhiteSpace(selected.Sql) Then
            Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = "I found the saved example, but it does not have stored SQL to review.",
                .sql = "",
                .explanation = "The selected saved example exists, but its SQL is empty."
            }, responseId, context)
        End If

        Dim originalSql As String = selected.Sql.Trim()
        ' Later steps use the normalized text. The log records whether normalization changed the
        ' trimmed original by an ordinal comparison.
        Dim sql As String = Me.NormalizeRetrievedSavedExampleSqlForReview(originalSql)
        ' The run context is saved before branching, so even review-only retrievals leave a record
        ' that a later parameter-value turn can use.
        Me.SaveRetrievedSavedExampleRunContext(context, selected, sql)
        ' Placeholders come from the normalized SQL. An empty list means the run branch never logs
        ' preserved parameters.
        Dim placeholders As List(Of String) = Me.ExtractVdmParameterPlaceholders(sql)
        Dim shouldApplySavedExample As Boolean = Me.ShouldApplyRetrievedSavedExampleSql(context)
        Dim shouldRunSavedExample As Boolean = ReportBuilderSavedExampleResponseService.ShouldRunRetrievedSavedExampleSql(context)
        Dim shouldAdaptSavedExample As Boolean = Me.ShouldAdaptRetrievedSavedExampleQuery(context)

        ' The retrieval log includes the full SQL and flags for which descriptions and XML the
        ' candidate holds, but not their contents.
        BridgitChatLogger.LogEvent(context.ChatId,
                                   "reportbuilder.saved_example_query_retrieved",
                                   New With {
                                       .SourceKind = selected.SourceKind,
                                       .Id = selected.Id,
                                       .Name = selected.Name,
                                       .SourceViewName = selected.SourceViewName,
                                       .SavedExampleDisposition = (If(context.SavedExampleDisposition, "")).Trim(),
                                       .CurrentSqlEditKind = (If(context.CurrentSqlEditKind, "")).Trim(),
                                       .SqlNormalized = Not String.Equals(originalSql, sql, StringComparison.Ordinal),
                                       .EmbeddedExpressionCount = (If(selected.EmbeddedExpressions, New List(Of KnowledgeEmbeddedExpression)())).Count,
                                       .HasFinishedReportDescription = Not String.IsNullOrWhiteSpace(selected.FinishedReportDescription),
                                       .HasFinishedReportXml = Not String.IsNullOrWhiteSpace(selected.FinishedReportXml),
                                       .HasVisualizeDescription = Not String.IsNullOrWhiteSpace(selected.VisualizeDescription),
                                       .HasVisualizeXml = Not String.IsNullOrWhiteSpace(selected.VisualizeXml),
                                       .Sql = sql
                                   },
                                   context.ConnectionName,
                                   BridgitChatType.ReportBuilder.ToString())

        ' Stored report parameters are applied before any branch; the wrapper returns False at
        ' once when the candidate has none. A False here, together with placeholders, triggers the
        ' preserved-for-runtime log in the run branch.
        Dim parameterValuesApplied As Boolean = Me.ApplyStoredReportParameters(context, selected, placeholders)
        If shouldAdaptSavedExample Then
            ' Adaptation only seeds state with the selected SQL and logs the request. Returning
            ' Nothing produces no response from this service for the turn.
            Me.SeedRetrievedSavedExampleForAdaptation(context, selected, sql)
            BridgitChatLogger.LogEvent(context.ChatId,
                                       "reportbuilder.saved_example_query_adapt_requested",
                                       New With {
                                           .SourceKind = selected.SourceKind,
                                           .Id = selected.Id,
                                           .Name = selected.Name,
                                           .SourceViewName = selected.SourceViewName,
                                           .ParameterValuesApplied = parameterValuesApplied,
                                           .Request = Me.BuildEffectiveTaskRequest(context)
                                       },
                                       context.ConnectionName,
                                       BridgitChatType.ReportBuilder.ToString())
            Return Nothing
        End If

        ' Running queues the normal VDM run with the SQL, so the payload carries empty SQL. If
        ' queueing fails, or its callback is absent, the user is pointed to the manual run
        ' command.
        If shouldRunSavedExample Then
            If placeholders.Count > 0 AndAlso Not parameterValuesApplied Then
                BridgitChatLogger.LogEvent(context.ChatId,
                                           "reportbuilder.saved_example_parameters_preserved_for_vdm_runtime",
                                           New With {
                                               .SourceKind = selected.SourceKind,
                                               .Id = selected.Id,
                                               .Name = selected.Name,
                                               .Placeholders = placeholders
                                           },
                                           context.ConnectionName,
                                           BridgitChatType.ReportBuilder.ToString())
            End If
            ' The active artifact is marked run_requested with its flag True before queueing, so
            ' it reflects the intent even when the queue call returns False.
            ReportBuilderRetrievedSavedExampleService.UpdateActiveQueryArtifactSql(context, sql, "run_requested", True, Nothing)
            Dim runQueued As Boolean = Me.QueueOpenedReportRun(context.ChatId, sql)
            Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = If(runQueued,
                    $"Running the saved **{If(String.IsNullOrWhiteSpace(selected.Name), "query", selected.Name.Trim())}** query through VDM.",
                    "I retrieved the saved query, but could not start the run from chat. Please use Home > Run View."),
                .sql = "",
                .explanation = If(runQueued,
                    "Queued the normal VDM run action for the retrieved saved query.",
                    "The saved example run could not be queued.")
            }, responseId, context)
        End If

        ' Review-only hands back the SQL with intent query and sqlDisposition review_only,
        ' together with a sentence saying it was not run.
        If Not shouldApplySavedExample Then
            Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .answer = $"I pulled the saved **{(If(selected.Name, "example")).Trim()}** {Me.BuildSavedExampleCandidateSourceLabel(selected)} for review only. It was not run.",
                .sql = sql,
                .explanation = Me.BuildSavedExampleQueryReviewExplanation(selected),
                .sqlDisposition = "review_only"
            }, responseId, context)
        End If

        ' Applying routes the SQL through the safe query response builder, with the candidate's
        ' review explanation attached.
        Return Await Me.BuildSafeQueryResponseAsync(context, sql, Me.BuildSavedExampleQueryReviewExplanation(selected), responseId, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' A candidate count of zero or less never categorizes. Otherwise any search text, or a count
    ''' above 12, does. For example, 3 with the search "orders" gives True, and 3 with no search
    ''' gives False.
    ''' </summary>
    Private Shared Function ShouldCategorizeSavedExamplesForPresentation(searchText As String,
                                                                         candidateCount As Integer) As Boolean
        If candidateCount <= 0 Then
            Return False
        End If

        Return Not String.IsNullOrWhiteSpace(searchText) OrElse
               candidateCount > CategorizedSavedExamplePresentationThreshold
    End Function

    ''' <summary>
    ''' True in two cases: a knowledge_catalog request that is not in retrieve mode, or a
    ''' collective_reference in review_only disposition while the review is listing or searching.
    ''' Otherwise False.
    ''' </summary>
    Private Shared Function ShouldPreserveCatalogSurface(context As ReportBuilderRequestContext,
                                                         review As SavedExampleReviewResolution) As Boolean
        If context Is Nothing Then
            Return False
        End If

        If Not review.IsRetrieveMode AndAlso
           String.Equals((If(context.RequestKind, "")).Trim(), "knowledge_catalog", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals((If(context.SavedExampleReferenceKind, "")).Trim(), "collective_reference", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals((If(context.SavedExampleDisposition, "")).Trim(), "review_only", StringComparison.OrdinalIgnoreCase) AndAlso
               review IsNot Nothing AndAlso (review.IsListMode OrElse review.IsSearchMode)
    End Function

    ''' <summary>
    ''' Merges in the order given, keeping the first occurrence of each trimmed SourceKind|Id|Name
    ''' identity, ignoring case. For example, the same report in the catalog and in a category is
    ''' added once, at its catalog position.
    ''' </summary>
    Private Shared Function MergePresentationCandidates(primaryCandidates As IEnumerable(Of SavedExampleQueryCandidate),
                                                        displayCandidates As IEnumerable(Of SavedExampleQueryCandidate),
                                                        displayCategories As IEnumerable(Of SavedExampleCatalogCategory)) As List(Of SavedExampleQueryCandidate)
        Dim merged As New List(Of SavedExampleQueryCandidate)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim addItems As Action(Of IEnumerable(Of SavedExampleQueryCandidate)) =
            Sub(items)
                For Each item In If(items, Enumerable.Empty(Of SavedExampleQueryCandidate)())
                    If item Is Nothing Then
                        Continue For
                    End If

                    ' Name is part of this identity, unlike the colon identity used for override
                    ' logging, so two items sharing a kind and Id but with different names both
                    ' stay.
                    Dim identity As String = $"{(If(item.SourceKind, "")).Trim()}|{(If(item.Id, "")).Trim()}|{(If(item.Name, "")).Trim()}"
                    If seen.Add(identity) Then
                        merged.Add(item)
                    End If
                Next
            End Sub

        addItems(primaryCandidates)
        addItems(displayCandidates)
        For Each category In If(displayCategories, Enumerable.Empty(Of SavedExampleCatalogCategory)())
            If category Is Nothing Then
                Continue For
            End If
            addItems(category.Candidates)
        Next

        Return merged
    End Function

    ''' <summary>
    ''' Requires the routing trace to mark a numbered_selection. That counts when the action is
    ''' retrieve_saved_example or the review found numbered matches. A missing trace or routing
    ''' reads as an empty kind and gives False.
    ''' </summary>
    Private Shared Function IsExplicitNumberedSavedExampleSelection(context As ReportBuilderRequestContext,
                                                                    review As SavedExampleReviewResolution) As Boolean
        If context Is Nothing Then
            Return False
        End If
        Dim referenceKind As String = (If(context.Trace?.Routing?.SavedExampleReferenceKind, "")).Trim()
        If Not String.Equals(referenceKind, "numbered_selection", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        Return String.Equals((If(context.QueryAction, "")).Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) OrElse
               (review IsNot Nothing AndAlso review.NumberedMatches IsNot Nothing AndAlso review.NumberedMatches.Count > 0)
    End Function

    ''' <summary>
    ''' Handles a turn that supplies values for placeholders left in a previously retrieved saved
    ''' query. It returns Nothing when this does not apply: no values, a current SQL edit should
    ''' handle them, no tracked retrieval, or SQL without placeholders.
    ''' </summary>
    Friend Async Function TryBuildRetrievedSavedExampleParameterValueResponseAsync(context As ReportBuilderRequestContext, responseId As String, cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of ChatResponse)
        If context Is Nothing OrElse (If(context.SuppliedVdmParameterValues, New List(Of VdmParameterValuePayload)).Count = 0 OrElse ReportBuilderSavedExampleResponseService.ShouldLetCurrentSqlEditHandleParameterValues(context)) Then
            Return Nothing
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return Nothing
        End If
        ' Only example_report and successful_query retrievals are tracked for parameter
        ' follow-ups, ignoring case.
        If Not ReportBuilderSavedExampleResponseService.IsParameterValueTrackedSourceKind(builderContext.LastRetrievedSavedExampleSourceKind) Then
            Return Nothing
        End If

        Dim sqlToValidate As String = If(builderContext.LastRetrievedSavedExampleSql, "").Trim()
        ' Without the placeholder callback, the extracted list is always empty, so this path
        ' returns Nothing before any state changes.
        If String.IsNullOrWhiteSpace(sqlToValidate) OrElse Me.ExtractVdmParameterPlaceholders(sqlToValidate).Count = 0 Then
            Return Nothing
        End If

        ' The merged values are written both to the request context, so the apply callback sees
        ' them, and to the chat context with an upsert before applying, so partial answers
        ' accumulate across turns.
        Dim mergedValues As List(Of VdmParameterValuePayload) = ReportBuilderSavedExampleResponseService.MergePendingRetrievedSavedExampleParameterValues(builderContext, context.SuppliedVdmParameterValues)
        context.SuppliedVdmParameterValues = mergedValues
        builderContext.PendingRetrievedSavedExampleParameterValues = ReportBuilderSavedExampleResponseService.ToPendingRetrievedSavedExampleParameterDictionary(mergedValues)
        BuilderChatContextRegistry.Upsert(builderContext)

        ' Without the apply callback the SQL comes back unchanged, so the placeholders found
        ' earlier remain and the partial path below is taken.
        Dim sqlWithValues As String = Me.ApplySuppliedVdmParameterValues(context, sqlToValidate)
        Dim runtimeParameters As List(Of String) = Me.ExtractVdmParameterPlaceholders(sqlWithValues)
        ' Placeholders remain. The artifact records whether a run was pending, and the pending
        ' values stay stored for the next turn unless a run is queued now.
        If runtimeParameters.Count > 0 Then
            Dim shouldRunPendingSavedQuery As Boolean = builderContext.PendingRetrievedSavedExampleRunRequested
            ReportBuilderRetrievedSavedExampleService.UpdateActiveQueryArtifactSql(context, sqlWithValues, If(shouldRunPendingSavedQuery, "run_requested", "parameters_preserved"), shouldRunPendingSavedQuery, builderContext.PendingRetrievedSavedExampleParameterValues)
            BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.saved_example_parameter_values_partially_applied", New With {.RuntimeParameters = runtimeParameters, .RunRequested = shouldRunPendingSavedQuery, .UserMessage = context.LatestUserMessage}, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())

            ' A pending run is queued even with placeholders left. The retrieval state is then
            ' cleared, so a later turn no longer treats values as belonging to this query.
            If shouldRunPendingSavedQuery Then
                Dim runQueued As Boolean = Me.QueueOpenedReportRun(context.ChatId, sqlWithValues)
                builderContext.PendingRetrievedSavedExampleRunRequested = False
                builderContext.LastRetrievedSavedExampleSourceKind = ""
                builderContext.LastRetrievedSavedExampleName = ""
                builderContext.LastRetrievedSavedExampleSql = ""
                builderContext.PendingRetrievedSavedExampleParameterValues = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
                BuilderChatContextRegistry.Upsert(builderContext)
                Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                    .intent = "answer",
                    .answer = If(runQueued,
                        "Running the saved query through VDM with the supplied parameter values.",
                        "I applied the supplied parameter values, but could not start the saved example run from chat. Please use Home > Run View."),
                    .sql = "",
                    .explanation = If(runQueued,
                        "Queued the normal VDM run action with remaining VDM placeholders preserved for runtime handling.",
                        "The saved example run could not be queued.")
                }, responseId, context)
            End If

            ' Without a pending run, the partly filled SQL is returned with sqlDisposition apply,
            ' leaving the remaining VDM placeholders for the runtime.
            Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .answer = "I applied the supplied parameter values and preserved the remaining VDM placeholders.",
                .sql = sqlWithValues,
                .explanation = "Remaining VDM placeholders were left in the SQL for the normal VDM runtime path.",
                .sqlDisposition = "apply"
            }, responseId, context)
        End If

        ' Every placeholder is filled. The name and run flag are read before the tracked state is
        ' cleared, because the clearing below empties them.
        Dim reportName As String = If(builderContext.LastRetrievedSavedExampleName, "").Trim()
        Dim shouldRunSavedQuery As Boolean = builderContext.PendingRetrievedSavedExampleRunRequested
        ReportBuilderRetrievedSavedExampleService.UpdateActiveQueryArtifactSql(context, sqlWithValues, If(shouldRunSavedQuery, "run_requested", "parameters_resolved"), shouldRunSavedQuery, builderContext.PendingRetrievedSavedExampleParameterValues)
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.saved_example_parameter_values_applied", New With {.ReportName = reportName, .UserMessage = context.LatestUserMessage}, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
        builderContext.PendingRetrievedSavedExampleRunRequested = False
        builderContext.LastRetrievedSavedExampleSourceKind = ""
        builderContext.LastRetrievedSavedExampleName = ""
        builderContext.LastRetrievedSavedExampleSql = ""
        builderContext.PendingRetrievedSavedExampleParameterValues = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        BuilderChatContextRegistry.Upsert(builderContext)

        ' The run is queued only after the state has been cleared and stored, so a failed queue
        ' also ends parameter tracking for this query.
        If shouldRunSavedQuery Then
            Dim runQueued As Boolean = Me.QueueOpenedReportRun(context.ChatId, sqlWithValues)
            Return Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = If(runQueued,
                    $"Running the saved **{If(String.IsNullOrWhiteSpace(reportName), "query", reportName)}** query through VDM with the supplied parameter values.",
                    "I applied the supplied parameter values, but could not start the saved example run from chat. Please use Home > Run View."),
                .sql = "",
                .explanation = If(runQueued,
                    "Queued the normal VDM run action for the retrieved saved query after applying the supplied parameter values.",
                    "The saved example run could not be queued after parameter values were applied.")
            }, responseId, context)
        End If

        ' Without a pending run, the filled SQL goes through the safe query builder with a fixed
        ' explanation.
        Return Await Me.BuildSafeQueryResponseAsync(context, sqlWithValues, "Applied the selected saved query SQL with the supplied VDM parameter values.", responseId, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Trims the value and compares it ignoring case, so " Example_Report " counts and Nothing does
    ''' not.
    ''' </summary>
    Private Shared Function IsParameterValueTrackedSourceKind(sourceKind As String) As Boolean
        Dim normalized As String = (If(sourceKind, "")).Trim()
        Return String.Equals(normalized, "example_report", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalized, "successful_query", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True only for a retrieve_saved_example action with no pending unbounded action other than
    ''' none. The disposition must be run_existing, or be blank or none while the current edit kind
    ''' is run_existing. For example, disposition "none" with edit kind "run_existing" gives True,
    ''' and "review_only" gives False.
    ''' </summary>
    Private Shared Function ShouldRunRetrievedSavedExampleSql(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        If Not String.Equals((If(context.QueryAction, "")).Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim disposition As String = (If(context.SavedExampleDisposition, "")).Trim()
        If Not String.Equals(disposition, "run_existing", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(disposition) AndAlso
           Not String.Equals(disposition, "none", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim pendingUnboundedAction As String = (If(context.PendingUnboundedAction, "")).Trim()
        If Not String.IsNullOrWhiteSpace(pendingUnboundedAction) AndAlso
           Not String.Equals(pendingUnboundedAction, "none", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return String.Equals(disposition, "run_existing", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals((If(context.CurrentSqlEditKind, "")).Trim(), "run_existing", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Chooses the wording for a retrieved item: "successful query" for successful_query
    ''' candidates, and "saved Example Report" for every other kind, including a Nothing candidate.
    ''' </summary>
    Private Shared Function BuildRetrievedQueryDisplayKind(candidate As SavedExampleQueryCandidate) As String
        If IsSuccessfulQueryCandidate(candidate) Then
            Return "successful query"
        End If

        Return "saved Example Report"
    End Function

    Private Shared Function IsSuccessfulQueryCandidate(candidate As SavedExampleQueryCandidate) As Boolean
        Return candidate IsNot Nothing AndAlso
            String.Equals((If(candidate.SourceKind, "")).Trim(), "successful_query", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Lets the current-SQL edit path own the values only for a modify_current action. That holds
    ''' when the disposition is adapt_as_guidance, or when the edit kind is anything but
    ''' run_existing.
    ''' </summary>
    Private Shared Function ShouldLetCurrentSqlEditHandleParameterValues(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse Not String.Equals((If(context.QueryAction, "")).Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If String.Equals((If(context.SavedExampleDisposition, "")).Trim(), "adapt_as_guidance", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return Not String.Equals((If(context.CurrentSqlEditKind, "")).Trim(), "run_existing", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Starts from the pending values and lets each supplied name replace them. For example,
    ''' pending Region [East] with supplied Region [west, West, blank] gives Region [west]. A
    ''' supplied name with no usable values keeps its pending list.
    ''' </summary>
    Private Shared Function MergePendingRetrievedSavedExampleParameterValues(builderContext As BuilderChatContext, suppliedValues As IEnumerable(Of VdmParameterValuePayload)) As List(Of VdmParameterValuePayload)
        Dim valuesByName As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        If builderContext?.PendingRetrievedSavedExampleParameterValues IsNot Nothing Then
            For Each pair As KeyValuePair(Of String, List(Of String)) In builderContext.PendingRetrievedSavedExampleParameterValues
                Dim parameterName As String = ReportBuilderSavedExampleResponseService.NormalizeParameterName(pair.Key)
                If String.IsNullOrWhiteSpace(parameterName) Then
                    Continue For
                End If

                Dim values As List(Of String) = ReportBuilderSavedExampleResponseService.NormalizeParameterValueList(pair.Value)
                If values.Count > 0 Then
                    valuesByName(parameterName) = values
                End If
            Next
        End If

        For Each value As VdmParameterValuePayload In If(suppliedValues, Enumerable.Empty(Of VdmParameterValuePayload)())
            Dim parameterName As String = ReportBuilderSavedExampleResponseService.NormalizeParameterName(value?.parameterName)
            If String.IsNullOrWhiteSpace(parameterName) Then
                Continue For
            End If

            Dim values As List(Of String) = ReportBuilderSavedExampleResponseService.NormalizeParameterValueList(value?.values)
            If values.Count > 0 Then
                valuesByName(parameterName) = values
            End If
        Next

        ' The output order follows the dictionary's enumeration. Names are unique ignoring case,
        ' and every entry has at least one value.
        Return valuesByName.Select(Function(pair) New VdmParameterValuePayload() With {
            .parameterName = pair.Key,
            .values = pair.Value
        }).ToList()
    End Function

    ''' <summary>
    ''' Converts values to the stored dictionary form with the same normalization. Nameless or
    ''' valueless entries are dropped, and a later duplicate name overwrites an earlier one.
    ''' </summary>
    Private Shared Function ToPendingRetrievedSavedExampleParameterDictionary(values As IEnumerable(Of VdmParameterValuePayload)) As Dictionary(Of String, List(Of String))
        Dim pending As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each value In If(values, Enumerable.Empty(Of VdmParameterValuePayload)())
            Dim parameterName = ReportBuilderSavedExampleResponseService.NormalizeParameterName(value?.parameterName)
            If String.IsNullOrWhiteSpace(parameterName) Then Continue For
            Dim normalizedValues = ReportBuilderSavedExampleResponseService.NormalizeParameterValueList(value?.values)
            If normalizedValues.Count > 0 Then pending(parameterName) = normalizedValues
        Next
        Return pending
    End Function

    Private Shared Function NormalizeParameterName(value As String) As String
        ' Whitespace is trimmed first and question marks second. For example, " ?StartDate? "
        ' becomes "StartDate", so a marked and an unmarked name map to the same key.
        Return (If(value, "")).Trim().Trim("?"c)
    End Function

    ''' <summary>
    ''' Trims each value, drops blanks, and keeps the first spelling among case-insensitive
    ''' duplicates. For example, ["a", " A ", ""] gives ["a"], and Nothing gives an empty list.
    ''' </summary>
    Private Shared Function NormalizeParameterValueList(values As IEnumerable(Of String)) As List(Of String)
        Dim normalized As New List(Of String)()
        For Each rawValue As String In If(values, Enumerable.Empty(Of String)())
            Dim value As String = (If(rawValue, "")).Trim()
            If Not String.IsNullOrWhiteSpace(value) AndAlso
               Not normalized.Contains(value, StringComparer.OrdinalIgnoreCase) Then
                normalized.Add(value)
            End If
        Next
        Return normalized
    End Function

    ''' <summary>
    ''' The callback wrappers below share one pattern: invoke the callback if it is set, otherwise
    ''' return a neutral value. Here the neutral value is the SQL unchanged, with Nothing turned
    ''' into an empty string.
    ''' </summary>
    Private Function ApplySuppliedVdmParameterValues(context As ReportBuilderRequestContext, sql As String) As String
        If Me._callbacks.ApplySuppliedVdmParameterValues Is Nothing Then
            Return If(sql, "")
        End If

        Return Me._callbacks.ApplySuppliedVdmParameterValues.Invoke(context, sql)
    End Function

    Private Function BuildAmbiguousSavedExampleQueryAnswer(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As String
        ' Without a callback the ambiguity and other text answers become empty strings, so
        ' responses still build, with blank answer text.
        If Me._callbacks.BuildAmbiguousSavedExampleQueryAnswer Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildAmbiguousSavedExampleQueryAnswer.Invoke(candidates)
    End Function

    Private Function BuildAvailableSavedExampleCandidateNames(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of Object)
        If Me._callbacks.BuildAvailableSavedExampleCandidateNames Is Nothing Then
            Return New List(Of Object)()
        End If

        Return Me._callbacks.BuildAvailableSavedExampleCandidateNames.Invoke(candidates)
    End Function

    Private Function BuildAvailableSavedExamplesAnswer(catalogCandidates As IEnumerable(Of SavedExampleQueryCandidate), listedCandidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String, tableUsageSearch As Boolean, displayCategories As IEnumerable(Of SavedExampleCatalogCategory)) As String
        If Me._callbacks.BuildAvailableSavedExamplesAnswer Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildAvailableSavedExamplesAnswer.Invoke(catalogCandidates, listedCandidates, searchText, tableUsageSearch, displayCategories)
    End Function

    Private Function BuildSavedExampleCatalogCategories(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleCatalogCategory)
        ' A Nothing result from the callback is also replaced with an empty list, so callers can
        ' read Count without a null check.
        If Me._callbacks.BuildSavedExampleCatalogCategories Is Nothing Then
            Return New List(Of SavedExampleCatalogCategory)()
        End If

        Return If(Me._callbacks.BuildSavedExampleCatalogCategories.Invoke(candidates), New List(Of SavedExampleCatalogCategory)())
    End Function

    Private Function ClassifySavedExampleCatalogAsync(context As ReportBuilderRequestContext, primaryCandidates As IEnumerable(Of SavedExampleQueryCandidate), advisoryCandidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String, cancellationToken As System.Threading.CancellationToken) As Task(Of SavedExampleCatalogPresentation)
        ' A fresh empty presentation stands in for the classifier, which sends the catalog branch
        ' to its local fallback categories or listed candidates.
        If Me._callbacks.ClassifySavedExampleCatalogAsync Is Nothing Then
            Return Task.FromResult(New SavedExampleCatalogPresentation())
        End If

        Return Me._callbacks.ClassifySavedExampleCatalogAsync.Invoke(context, primaryCandidates, advisoryCandidates, searchText, cancellationToken)
    End Function

    Private Function ResolveVisibleSavedExampleSelectionAsync(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate), cancellationToken As System.Threading.CancellationToken) As Task(Of SavedExampleCatalogPresentation)
        If Me._callbacks.ResolveVisibleSavedExampleSelectionAsync Is Nothing Then
            Return Task.FromResult(New SavedExampleCatalogPresentation())
        End If

        Return Me._callbacks.ResolveVisibleSavedExampleSelectionAsync.Invoke(context, candidates, cancellationToken)
    End Function

    Private Function BuildContractResponse(payload As ReportBuilderAssistantPayload, responseId As String, context As ReportBuilderRequestContext) As ChatResponse
        ' Without a builder the payload is discarded, and an empty ChatResponse is returned
        ' instead of Nothing.
        If Me._callbacks.BuildContractResponse Is Nothing Then
            Return New ChatResponse()
        End If

        Return Me._callbacks.BuildContractResponse.Invoke(payload, responseId, context)
    End Function

    Private Function BuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        If Me._callbacks.BuildEffectiveTaskRequest Is Nothing Then
            ' The fallback is the context's effective user request, trimmed, or an empty string
            ' when either is Nothing.
            Return (If(context?.EffectiveUserRequest, "")).Trim()
        End If

        Return Me._callbacks.BuildEffectiveTaskRequest.Invoke(context)
    End Function

    Private Function BuildSafeQueryResponseAsync(context As ReportBuilderRequestContext, candidateSql As String, candidateExplanation As String, responseId As String, cancellationToken As System.Threading.CancellationToken) As Task(Of ChatResponse)
        ' The fallback skips validation and wraps the candidate SQL directly in a query payload
        ' with no answer text.
        If Me._callbacks.BuildSafeQueryResponseAsync Is Nothing Then
            Return Task.FromResult(Me.BuildContractResponse(New ReportBuilderAssistantPayload() With {
                .intent = "query",
                .sql = If(candidateSql, ""),
                .explanation = If(candidateExplanation, "")
            }, responseId, context))
        End If

        Return Me._callbacks.BuildSafeQueryResponseAsync.Invoke(context, candidateSql, candidateExplanation, responseId, cancellationToken)
    End Function

    Private Function BuildSavedExampleCandidateSourceLabel(candidate As SavedExampleQueryCandidate) As String
        If Me._callbacks.BuildSavedExampleCandidateSourceLabel Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildSavedExampleCandidateSourceLabel.Invoke(candidate)
    End Function

    Private Function BuildSavedExampleFilterInspectionAnswer(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As String
        If Me._callbacks.BuildSavedExampleFilterInspectionAnswer Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildSavedExampleFilterInspectionAnswer.Invoke(context, candidates)
    End Function

    Private Function BuildSavedExampleFilterTargetDisplayText(context As ReportBuilderRequestContext) As String
        If Me._callbacks.BuildSavedExampleFilterTargetDisplayText Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildSavedExampleFilterTargetDisplayText.Invoke(context)
    End Function

    Private Function BuildSavedExampleQueryNotFoundAnswer(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As String
        If Me._callbacks.BuildSavedExampleQueryNotFoundAnswer Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildSavedExampleQueryNotFoundAnswer.Invoke(candidates)
    End Function

    Private Function BuildSavedExampleQueryReviewExplanation(candidate As SavedExampleQueryCandidate) As String
        If Me._callbacks.BuildSavedExampleQueryReviewExplanation Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildSavedExampleQueryReviewExplanation.Invoke(candidate)
    End Function

    Private Function BuildSavedExamplesCatalogFactsForPolishing(catalogCandidates As IEnumerable(Of SavedExampleQueryCandidate), listedCandidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String, tableUsageSearch As Boolean, displayCategories As IEnumerable(Of SavedExampleCatalogCategory)) As String
        If Me._callbacks.BuildSavedExamplesCatalogFactsForPolishing Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildSavedExamplesCatalogFactsForPolishing.Invoke(catalogCandidates, listedCandidates, searchText, tableUsageSearch, displayCategories)
    End Function

    Private Function BuildSavedExamplesFactsForPolishing(candidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String) As String
        If Me._callbacks.BuildSavedExamplesFactsForPolishing Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildSavedExamplesFactsForPolishing.Invoke(candidates, searchText)
    End Function

    Private Function BuildSavedExampleTableUsageClarificationAnswer(candidateTables As IEnumerable(Of String)) As String
        If Me._callbacks.BuildSavedExampleTableUsageClarificationAnswer Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildSavedExampleTableUsageClarificationAnswer.Invoke(candidateTables)
    End Function

    ''' <summary>
    ''' Passes the parameter names and an action phrase, "apply this query" unless the caller gives
    ''' another, to the request-text callback. It returns an empty string without one.
    ''' </summary>
    Private Function BuildVdmParameterValueRequest(parameters As IReadOnlyList(Of String), Optional actionText As String = "apply this query") As String
        If Me._callbacks.BuildVdmParameterValueRequest Is Nothing Then
            Return ""
        End If

        Return Me._callbacks.BuildVdmParameterValueRequest.Invoke(parameters, actionText)
    End Function

    Private Function ExtractVdmParameterPlaceholders(sql As String) As List(Of String)
        If Me._callbacks.ExtractVdmParameterPlaceholders Is Nothing Then
            Return New List(Of String)()
        End If

        Return Me._callbacks.ExtractVdmParameterPlaceholders.Invoke(sql)
    End Function

    Private Function IsParameterizedExampleReportCandidate(candidate As SavedExampleQueryCandidate) As Boolean
        ' Both boolean wrappers here and below return False when the callback is absent.
        Return Me._callbacks.IsParameterizedExampleReportCandidate IsNot Nothing AndAlso
               Me._callbacks.IsParameterizedExampleReportCandidate.Invoke(candidate)
    End Function

    Private Function IsSavedExampleFilterInspectionRequest(context As ReportBuilderRequestContext) As Boolean
        Return Me._callbacks.IsSavedExampleFilterInspectionRequest IsNot Nothing AndAlso
               Me._callbacks.IsSavedExampleFilterInspectionRequest.Invoke(context)
    End Function

    Private Function ApplyStoredReportParameters(context As ReportBuilderRequestContext, candidate As SavedExampleQueryCandidate, placeholders As IReadOnlyList(Of String)) As Boolean
        ' The callback is skipped, returning False, when the context or candidate is Nothing or
        ' the candidate has no stored parameters.
        If Me._callbacks.ApplyStoredReportParameters Is Nothing OrElse
           context Is Nothing OrElse
           candidate Is Nothing OrElse
           candidate.Parameters Is Nothing OrElse
           candidate.Parameters.Count = 0 Then
            Return False
        End If

        Return Me._callbacks.ApplyStoredReportParameters.Invoke(context, candidate, placeholders)
    End Function

    Private Function LoadProfile(connectionName As String) As ConnectionKnowledgeProfile
        ' Returning Nothing here does not stop the turn; ResolveReview receives the Nothing
        ' profile.
        If Me._callbacks.LoadProfile Is Nothing Then
            Return Nothing
        End If

        Return Me._callbacks.LoadProfile.Invoke(connectionName)
    End Function

    Private Function NormalizeRetrievedSavedExampleSqlForReview(sql As String) As String
        If Me._callbacks.NormalizeRetrievedSavedExampleSqlForReview Is Nothing Then
            Return If(sql, "")
        End If

        Return Me._callbacks.NormalizeRetrievedSavedExampleSqlForReview.Invoke(sql)
    End Function

    Private Sub MarkRetrievedSavedExampleRunParameterPrompt(context As ReportBuilderRequestContext)
        ' The void callbacks use null-conditional invocation, so an absent callback makes the call
        ' a no-op.
        Me._callbacks.MarkRetrievedSavedExampleRunParameterPrompt?.Invoke(context)
    End Sub

    Private Function QueueOpenedReportRun(chatId As String, sqlToApplyBeforeRun As String) As Boolean
        ' A missing callback counts as a failed queue, which produces the manual-run message in
        ' both run paths.
        Return Me._callbacks.QueueOpenedReportRun IsNot Nothing AndAlso
               Me._callbacks.QueueOpenedReportRun.Invoke(chatId, sqlToApplyBeforeRun)
    End Function

    Private Function ResolveReview(context As ReportBuilderRequestContext, profile As ConnectionKnowledgeProfile) As SavedExampleReviewResolution
        ' A fresh empty review resolution is returned when no resolver is set, so the main method
        ' still has an object to read from.
        If Me._callbacks.ResolveReview Is Nothing Then
            Return New SavedExampleReviewResolution()
        End If

        Return Me._callbacks.ResolveReview.Invoke(context, profile)
    End Function

    Private Sub SaveLastSavedExampleReferences(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate))
        ' This and the next void wrapper keep the displayed items and categories for later
        ' numbered or named selections; both are no-ops without a callback.
        Me._callbacks.SaveLastSavedExampleReferences?.Invoke(context, candidates)
    End Sub

    Private Sub SaveLastSavedExampleCategoryReferences(context As ReportBuilderRequestContext, categories As IEnumerable(Of SavedExampleCatalogCategory))
        Me._callbacks.SaveLastSavedExampleCategoryReferences?.Invoke(context, categories)
    End Sub

    Private Sub SaveRetrievedSavedExampleRunContext(context As ReportBuilderRequestContext, candidate As SavedExampleQueryCandidate, sql As String)
        Me._callbacks.SaveRetrievedSavedExampleRunContext?.Invoke(context, candidate, sql)
    End Sub

    Private Sub SeedRetrievedSavedExampleForAdaptation(context As ReportBuilderRequestContext, candidate As SavedExampleQueryCandidate, selectedSql As String)
        Me._callbacks.SeedRetrievedSavedExampleForAdaptation?.Invoke(context, candidate, selectedSql)
    End Sub

    Private Function ShouldAdaptRetrievedSavedExampleQuery(context As ReportBuilderRequestContext) As Boolean
        Return Me._callbacks.ShouldAdaptRetrievedSavedExampleQuery IsNot Nothing AndAlso
                   Me._callbacks.ShouldAdaptRetrievedSavedExampleQuery.Invoke(context)
    End Function

    Private Function ShouldApplyRetrievedSavedExampleSql(context As ReportBuilderRequestContext) As Boolean
        Return Me._callbacks.ShouldApplyRetrievedSavedExampleSql IsNot Nothing AndAlso
               Me._callbacks.ShouldApplyRetrievedSavedExampleSql.Invoke(context)
    End Function

    Private Function SearchTableUsageCandidates(targets As HashSet(Of String), candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        If Me._callbacks.SearchTableUsageCandidates Is Nothing Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        ' A Nothing result becomes an empty list, which the table-usage follow-up reports as
        ' finding no matching SQL.
        Return If(Me._callbacks.SearchTableUsageCandidates.Invoke(targets, candidates), New List(Of SavedExampleQueryCandidate)())
    End Function

    Private Function TryPolishSavedExamplesAnswerAsync(context As ReportBuilderRequestContext, purpose As String, factsText As String, fallbackAnswer As String, cancellationToken As System.Threading.CancellationToken) As Task(Of String)
        If Me._callbacks.TryPolishSavedExamplesAnswerAsync Is Nothing Then
            ' Without a polisher the deterministic fallback answer is returned unchanged, as a
            ' completed task.
            Return Task.FromResult(fallbackAnswer)
        End If

        Return Me._callbacks.TryPolishSavedExamplesAnswerAsync.Invoke(context, purpose, factsText, fallbackAnswer, cancellationToken)
    End Function

End Class
