' Turns saved-example search results into a presentation plan by asking a language model to
' classify them, then checks its reply against the candidates that were supplied. Candidates are
' written as numbered prompt lines, primary first and advisory after. The model's 1-based numbers
' therefore map back to list positions in NormalizeSavedExampleCatalogClassification, which drops
' bad or repeated numbers, adds a fallback category and makes the mode agree with the selection. A
' second flow re-resolves the user's pick among examples already on screen, and discards the
' answer if the chat's request revision moved on during the call. Other members forward to
' SavedExampleSearch or SavedExampleRendering, and one switches to a larger model when the
' existing SQL is long; Option Compare Text makes = on strings in this file ignore case.
Option Compare Text

Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports DevExpress.AIIntegration

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Forwards to SavedExampleSearch. This and the other single-line forwarding members in the
    ''' file add no logic of their own, so search or rendering behaviour has to be changed in those
    ''' helper classes, not here.
    ''' </summary>
    Private Shared Function BuildSavedExamplesSearchText(context As ReportBuilderRequestContext) As String
        Return SavedExampleSearch.BuildSearchText(context)
    End Function

    Private Shared Function NormalizeSavedExamplesSearchCriterion(value As String) As String
        Return SavedExampleSearch.NormalizeSearchCriterion(value)
    End Function

    Private Shared Function SearchSavedExampleCandidates(searchText As String, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return SavedExampleSearch.SearchCandidates(searchText, candidates)
    End Function

    ''' <summary>
    ''' Hands both the request context and the raw search text to SavedExampleSearch. The
    ''' table-usage candidate search below takes a set of target names instead of free text.
    ''' </summary>
    Private Shared Function ResolveSavedExampleTableUsageSearch(
        context As ReportBuilderRequestContext,
        searchText As String
    ) As SavedExampleTableUsageResolution
        Return SavedExampleSearch.ResolveTableUsageSearch(context, searchText)
    End Function

    Private Shared Function SearchSavedExampleTableUsageCandidates(
        targets As HashSet(Of String),
        candidates As IEnumerable(Of SavedExampleQueryCandidate)
    ) As List(Of SavedExampleQueryCandidate)
        Return SavedExampleSearch.SearchTableUsageCandidates(targets, candidates)
    End Function

    Private Shared Function BuildSavedExampleTableUsageClarificationAnswer(candidateTables As IEnumerable(Of String)) As String
        Return SavedExampleRendering.BuildTableUsageClarificationAnswer(candidateTables)
    End Function

    Private Shared Function BuildAvailableSavedExampleCandidateNames(
        candidates As IEnumerable(Of SavedExampleQueryCandidate)
    ) As List(Of Object)
        Return SavedExampleRendering.BuildAvailableCandidateNames(candidates)
    End Function

    ''' <summary>
    ''' The optional arguments default to no search text, a non-table-usage search and no preset
    ''' categories. A plain catalog listing can therefore pass just the two candidate lists.
    ''' </summary>
    Private Shared Function BuildAvailableSavedExamplesAnswer(
        catalogCandidates As IEnumerable(Of SavedExampleQueryCandidate),
        listedCandidates As IEnumerable(Of SavedExampleQueryCandidate),
        Optional searchText As String = "",
        Optional tableUsageSearch As Boolean = False,
        Optional displayCategories As IEnumerable(Of SavedExampleCatalogCategory) = Nothing
    ) As String
        Return SavedExampleRendering.BuildAvailableAnswer(catalogCandidates, listedCandidates, searchText, tableUsageSearch, displayCategories)
    End Function

    Private Shared Function BuildSavedExampleCatalogCategories(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleCatalogCategory)
        Return SavedExampleRendering.BuildDisplayedCatalogCategories(candidates)
    End Function

    ''' <summary>
    ''' Asks the classification model how to present primary and advisory candidates and returns the
    ''' checked plan. Primary candidates come first in the combined list, so model numbers 1..P
    ''' point at them and P+1 onward at advisory ones. The primary count is passed to normalization
    ''' so that only primary candidates can land in the "Other areas" fallback.
    ''' </summary>
    Private Async Function ClassifySavedExampleCatalogAsync(
        context As ReportBuilderRequestContext,
        primaryCandidates As IEnumerable(Of SavedExampleQueryCandidate),
        advisoryCandidates As IEnumerable(Of SavedExampleQueryCandidate),
        searchText As String,
        cancellationToken As Threading.CancellationToken
    ) As Task(Of SavedExampleCatalogPresentation)
        ' Nothing entries are removed before numbering. A Nothing left in the list would still
        ' take a number in the prompt and a slot in rawCatalog.
        Dim wrappedPrimaryCandidates As New List(Of SavedExampleQueryCandidate)()
        If Not (primaryCandidates Is Nothing) Then
            wrappedPrimaryCandidates.AddRange(primaryCandidates.Where(Function(candidate) Not (candidate Is Nothing)))
        End If
        Dim wrappedAdvisoryCandidates As New List(Of SavedExampleQueryCandidate)()
        If Not (advisoryCandidates Is Nothing) Then
            wrappedAdvisoryCandidates.AddRange(advisoryCandidates.Where(Function(candidate) Not (candidate Is Nothing)))
        End If
        Dim rawCatalog = wrappedPrimaryCandidates.Concat(wrappedAdvisoryCandidates).ToList()
        ' With nothing to classify, the model is not called and the caller gets a clarify
        ' presentation; no selections, question or categories are set here.
        If rawCatalog.Count = 0 Then
            Return New SavedExampleCatalogPresentation() With {.PresentationMode = "clarify"}
        End If


        ' The prompt is logged before the awaited call, so the log holds it even when the call
        ' throws or is cancelled.
        Dim bootstrap = BuildSavedExampleCatalogClassifierBootstrap()
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.result_catalog.llm_prompt",
            New With {
                .stage = "result_catalog_classification",
                .instructionsMarkdown = bootstrap,
                .inputPromptMarkdown = BuildSavedExampleCatalogClassifierInput(context, wrappedPrimaryCandidates, wrappedAdvisoryCandidates, searchText)
            },
            ResolveLogConnectionName(context?.ConnectionName),
            BridgitChatType.ReportBuilder.ToString()
        )

        ' The ?.Payload turns a Nothing agent result into a Nothing payload, which normalization
        ' maps to a bare presentation instead of an exception. The input text is rebuilt from the
        ' same lists as the logged copy.
        Dim payload = (Await InvokeAgentAsync(Of SavedExampleCatalogClassificationPayload)(
            context?.ChatId,
            "result_catalog_classification",
            "result_catalog_classification",
            ResolveStageModel("result_catalog_classification"),
            bootstrap,
            BuildSavedExampleCatalogClassifierInput(context, wrappedPrimaryCandidates, wrappedAdvisoryCandidates, searchText),
            BuildSavedExampleCatalogClassificationSchema(),
            cancellationToken,
            False,
            False).ConfigureAwait(False))?.Payload

        ' Passing the primary count keeps advisory candidates out of the "Other areas" group.
        ' Model numbers index rawCatalog, which is primary followed by advisory.
        Dim presentation = NormalizeSavedExampleCatalogClassification(payload, rawCatalog, wrappedPrimaryCandidates.Count)
        If Not presentation Is Nothing Then
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.result_catalog.classification_selected",
                New With {
                    .stage = "result_catalog_classification",
                    .presentationMode = presentation.PresentationMode,
                    .selectionReason = presentation.SelectionReason,
                    .categoryCount = presentation.Categories.Count,
                    .selectedCount = presentation.SelectedExamples.Count
                },
                ResolveLogConnectionName(context?.ConnectionName),
                BridgitChatType.ReportBuilder.ToString()
            )
        End If
        Return presentation
    End Function

    ''' <summary>
    ''' Returns the stage's configured model, or another one chosen by
    ''' ReportBuilderSqlGenerationFlowService.ResolveCapacityModel from the high-capability model
    ''' and the SQL size. The size is the longest non-blank text among the opened report's SQL, the
    ''' SQL from the conversation and the repair feedback; lengths 0, 1,200 and 30,000 give 30,000.
    ''' </summary>
    Private Shared Function ResolveSqlCapacityStageModel(stageName As String, context As ReportBuilderRequestContext) As String
        Dim baseModel = ResolveStageModel(stageName)
        Dim existingSqlTexts = {
            If(context?.CurrentOpenedReportSql, ""), ResolveExistingConversationSql(context), If(context?.RepairFeedback, "")
        }
        ' DefaultIfEmpty(0) keeps Max from throwing when all three texts are blank, so 0 is passed
        ' on in that case.
        Dim maxSqlLength = existingSqlTexts.
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Select(Function(value) value.Length).
            DefaultIfEmpty(0).
            Max()
        Dim capacityModel = ReportBuilderSqlGenerationFlowService.ResolveCapacityModel(
            baseModel,
            BridgitModelResolver.ResolveHighCapabilityModel(),
            maxSqlLength
        )
        ' A case-insensitive match with the base model means no switch, so nothing is logged. The
        ' log entry below is written only when the selection changed.
        If String.Equals(capacityModel, baseModel, StringComparison.OrdinalIgnoreCase) Then
            Return baseModel
        End If

        BridgitChatLogger.LogEvent(
            If(context?.ChatId, ""),
            "reportbuilder.stage_model_capacity_selected",
            New With {
                .stage = stageName,
                .reason = "large_sql_repair_context",
                .sqlPayloadCharacters = maxSqlLength,
                .baseModel = baseModel,
                .selectedModel = capacityModel
            },
            If(context?.ConnectionName, ""),
            BridgitChatType.ReportBuilder.ToString()
        )
        Return capacityModel
    End Function

    ''' <summary>
    ''' Re-resolves which already displayed saved example the user meant, for example by ordinal or
    ''' title. Returns Nothing when there are no candidates or when the user has sent a newer
    ''' request since the display. Prompt numbers are 1-based positions in the filtered list, the
    ''' same list normalization indexes into.
    ''' </summary>
    Private Async Function ResolveVisibleSavedExampleSelectionAsync(
        context As ReportBuilderRequestContext,
        candidates As IEnumerable(Of SavedExampleQueryCandidate),
        cancellationToken As Threading.CancellationToken
    ) As Task(Of SavedExampleCatalogPresentation)
        Dim wrappedCandidates As New List(Of SavedExampleQueryCandidate)()
        If Not (candidates Is Nothing) Then
            wrappedCandidates.AddRange(candidates.Where(Function(candidate) Not (candidate Is Nothing)))
        End If
        If wrappedCandidates.Count = 0 Then
            Return Nothing
        End If


        ' The revision is captured before the awaited call so the answer can be checked against it
        ' afterwards. Without a turn envelope it is 0, which makes the revision part of that later
        ' check pass.
        Dim sourceUserRequestRevision = If(context?.TurnEnvelope Is Nothing, 0L, context.TurnEnvelope.UserRequestRevision)
        Dim bootstrap = BuildVisibleSavedExampleSelectionRecoveryBootstrap()
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.saved_examples.numeric_selection_recovery_llm_prompt",
            New With {
                .stage = "saved_example_numeric_selection_recovery",
                .sourceDisplayVersion = sourceUserRequestRevision,
                .instructionsMarkdown = bootstrap,
                .inputPromptMarkdown = BuildVisibleSavedExampleSelectionRecoveryInput(context, wrappedCandidates, sourceUserRequestRevision)
            },
            ResolveLogConnectionName(context?.ConnectionName),
            BridgitChatType.ReportBuilder.ToString()
        )

        ' Uses the same classification schema as the catalog classifier, so the reply goes through
        ' the same payload type and normalization.
        Dim payload = (Await InvokeAgentAsync(Of SavedExampleCatalogClassificationPayload)(
            context?.ChatId,
            "saved_example_numeric_selection_recovery",
            "saved_example_numeric_selection_recovery",
            ResolveStageModel("saved_example_numeric_selection_recovery"),
            bootstrap,
            BuildVisibleSavedExampleSelectionRecoveryInput(context, wrappedCandidates, sourceUserRequestRevision),
            BuildSavedExampleCatalogClassificationSchema(),
            cancellationToken,
            False,
            False).ConfigureAwait(False))?.Payload

        ' No primary count is passed, so every visible candidate counts as primary for the "Other
        ' areas" fallback.
        Dim presentation = NormalizeSavedExampleCatalogClassification(payload, wrappedCandidates)
        ' Discarding a stale answer keeps a selection made for an older display from being applied
        ' after the user moved on. The check also fails when the chat has no registry entry or its
        ' connection name differs.
        If presentation Is Nothing OrElse Not IsSavedExampleSelectionRequestCurrent(context, sourceUserRequestRevision) Then
            Return Nothing
        End If

        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.saved_examples.numeric_selection_recovery_selected",
            New With {
                .stage = "saved_example_numeric_selection_recovery",
                .sourceDisplayVersion = sourceUserRequestRevision,
                .presentationMode = presentation.PresentationMode,
                .selectionReason = presentation.SelectionReason,
                .selectedCount = presentation.SelectedExamples.Count,
                .categoryCount = presentation.Categories.Count
            },
            ResolveLogConnectionName(context?.ConnectionName),
            BridgitChatType.ReportBuilder.ToString()
        )
        Return presentation
    End Function

    ''' <summary>
    ''' Instruction text for the recovery model. The modes and reasons named here must stay within
    ''' the sets accepted by NormalizeSavedExamplePresentationMode and
    ''' NormalizeSavedExampleSelectionReason. Any other value from the model is replaced by mixed or
    ''' topical_search.
    ''' </summary>
    Private Shared Function BuildVisibleSavedExampleSelectionRecoveryBootstrap() As String
        Return String.Join(
            vbCrLf,
            "# Saved Examples Selection Recovery Agent",
            "",
            "## Task",
            "- Resolve the latest user request against the exact visible saved-example references supplied by the host.",
            "- Return single_best_match with exactly one selectedCandidateNumbers item when one visible example is clearly intended.",
            "- Return direct_choices with only the plausible selectedCandidateNumbers when more than one visible example remains plausible.",
            "- Return clarify with a concise clarifyingQuestion when the visible evidence is insufficient or genuinely ambiguous.",
            "- When an ordinal and a specific title or descriptive phrase conflict, prioritize the specific semantic title evidence; a generic word such as one or second must not override a clearly named visible title.",
            "- Use only supplied visible candidate numbers. Do not search for, invent, or select any example outside this display.",
            "- Keep categories empty. Set selectionReason to exact_title_match, near_title_match, topical_search, or ambiguous."
        )
    End Function

    ''' <summary>
    ''' Lists the visible candidates with 1-based numbers in list order, along with the display
    ''' version. The model's selectedCandidateNumbers thus map straight back to positions in
    ''' visibleCandidates.
    ''' </summary>
    Private Shared Function BuildVisibleSavedExampleSelectionRecoveryInput(
        context As ReportBuilderRequestContext,
        visibleCandidates As IReadOnlyList(Of SavedExampleQueryCandidate),
        sourceDisplayVersion As Long
    ) As String
        ' Both the raw latest message and the effective workflow request are sent, each trimmed. A
        ' missing value becomes a blank line rather than failing.
        Dim lines As New List(Of String) From {
            "Latest user request:",
            If(context?.LatestUserMessage, "").Trim(),
            "",
            "Effective workflow request:",
            If(context?.EffectiveUserRequest, "").Trim(),
            "",
            $"Visible display version: {sourceDisplayVersion}",
            "Visible saved examples:"
        }
        For index = 0 To visibleCandidates.Count - 1
            lines.Add(BuildSavedExampleCatalogClassifierCandidateLine(index + 1, visibleCandidates(index), "visible_reference"))
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' True only when the chat still exists in BuilderChatContextRegistry, its connection matches
    ''' ignoring case when both sides name one, and no newer user request has been recorded. A
    ''' source revision of 4 passes while the registry holds 4 but fails once it holds 5. A source
    ''' revision of 0 or less always passes the revision test.
    ''' </summary>
    Private Shared Function IsSavedExampleSelectionRequestCurrent(
        context As ReportBuilderRequestContext,
        sourceUserRequestRevision As Long
    ) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return False
        End If
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return False
        End If

        ' A blank connection name on either side skips the connection comparison instead of
        ' failing it.
        If Not String.IsNullOrWhiteSpace(context.ConnectionName) AndAlso
           Not String.IsNullOrWhiteSpace(builderContext.ConnectionName) AndAlso
           Not String.Equals(context.ConnectionName, builderContext.ConnectionName, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return sourceUserRequestRevision <= 0 OrElse builderContext.LatestUserRequestRevision <= sourceUserRequestRevision
    End Function

    ''' <summary>
    ''' Reads the registry's latest user request revision for a chat. Gives 0 when the id is blank
    ''' or no context is registered, which is the value IsSavedExampleSelectionRequestCurrent treats
    ''' as passing the revision test.
    ''' </summary>
    Private Shared Function GetCurrentUserRequestRevision(chatId As String) As Long
        Dim context As BuilderChatContext = Nothing
        If String.IsNullOrWhiteSpace(chatId) OrElse
           Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse
           context Is Nothing Then
            Return 0
        End If
        Return context.LatestUserRequestRevision
    End Function

    Private Shared Function BuildSavedExampleQueryNotFoundAnswer(
        candidates As IEnumerable(Of SavedExampleQueryCandidate)
    ) As String
        Return SavedExampleRendering.BuildNotFoundAnswer(candidates)
    End Function

    Private Shared Function BuildSavedExampleCandidateSourceLabel(candidate As SavedExampleQueryCandidate) As String
        Return SavedExampleRendering.BuildSourceLabel(candidate)
    End Function

    Private Shared Function BuildSavedExampleFilterInspectionAnswer(
        context As ReportBuilderRequestContext,
        candidates As IEnumerable(Of SavedExampleQueryCandidate)
    ) As String
        Return SavedExampleRendering.BuildFilterInspectionAnswer(context, candidates)
    End Function

    Private Shared Function BuildSavedExampleFilterTargetDisplayText(context As ReportBuilderRequestContext) As String
        Return SavedExampleRendering.BuildFilterTargetDisplayText(context)
    End Function

    ''' <summary>
    ''' Overload that takes a raw search string instead of a request context.
    ''' </summary>
    Private Shared Function BuildSavedExampleFilterTargetDisplayText(searchText As String) As String
        Return SavedExampleRendering.BuildFilterTargetDisplayText(searchText)
    End Function

    Private Shared Function IsSavedExampleFilterInspectionRequest(context As ReportBuilderRequestContext) As Boolean
        Return SavedExampleRendering.IsFilterInspectionRequest(context)
    End Function

    Private Shared Function BuildSavedExamplesCatalogFactsForPolishing(
        catalogCandidates As IEnumerable(Of SavedExampleQueryCandidate),
        listedCandidates As IEnumerable(Of SavedExampleQueryCandidate),
        searchText As String,
        tableUsageSearch As Boolean,
        displayCategories As IEnumerable(Of SavedExampleCatalogCategory)
    ) As String
        Return SavedExampleRendering.BuildCatalogFactsForPolishing(
            catalogCandidates,
            listedCandidates,
            searchText,
            tableUsageSearch,
            displayCategories
        )
    End Function

    ''' <summary>
    ''' Instruction text for the catalog classifier. It names the evidence roles primary_match and
    ''' advisory_expansion that BuildSavedExampleCatalogClassifierInput writes, plus the five modes
    ''' and five reasons that normalization accepts. Renaming any of them here alone would make
    ''' replies fall back to mixed or topical_search, or break the role rules the text refers to.
    ''' </summary>
    Private Shared Function BuildSavedExampleCatalogClassifierBootstrap() As String
        Return String.Join(
            vbCrLf,
            "# Saved Examples Catalog Classifier",
            "",
            "## Task",
            "- Decide how saved-example results should be presented. Return presentationMode as one of: single_best_match, direct_choices, category_browse, mixed, or clarify.",
            "- Use single_best_match when the user asked to pull, open, retrieve, or review a specific named example/report and one candidate is clearly best. In this mode return exactly one selectedCandidateNumbers item and leave categories empty.",
            "- When the routing contract says requestKind=saved_report_review and savedExampleMode=retrieve, the user has delegated selection of one best saved item. Use single_best_match whenever one candidate is the strongest purpose-and-output match; use direct_choices only for a genuine material tie, not merely because several topical matches exist.",
            "- For saved_report_review plus retrieve, if any candidate covers all requested concepts, return single_best_match. A genuine material tie requires multiple candidates of the requested artifact kind with indistinguishable purpose and output coverage; several merely topical matches are not a tie and must not produce a catalog.",
            "- Use direct_choices when the user asked for a specific example/report but several plausible matches remain. Return only the best direct choices and leave categories empty.",
            "- Use category_browse when the user asked broadly what examples exist, asked for categories, or did not provide a specific enough target. Return categories and leave selectedCandidateNumbers empty.",
            "- Use mixed only when the user asked a topical search where direct examples are useful but broader category browsing is also likely useful.",
            "- A topical catalog search with non-empty search text must expose selectable reports: use direct_choices or mixed and return the best matching selectedCandidateNumbers. Do not use category_browse alone for a topical search.",
            "- Use clarify only when the request cannot be resolved into useful choices; include a concise clarifyingQuestion.",
            "- Return selectionReason as exact_title_match, near_title_match, topical_search, broad_catalog, or ambiguous.",
            "- Group the supplied saved-example catalog into useful semantic categories for a ReportBuilder user.",
            "- For a topical saved-example search, return every primary_match candidate that satisfies the search so the presentation does not silently truncate the matched set.",
            "- For a named report or example with several plausible matches, return only the plausible direct choices needed to resolve that ambiguity.",
            "- Leave selectedCandidateNumbers empty for a broad catalog request with no specific search or named-report target.",
            "- Candidate evidence roles are authoritative retrieval provenance: primary_match candidates directly satisfied the initial retrieval need; advisory_expansion candidates are a broader rescue pool.",
            "- For a topical or named search, reason over both roles, but do not use advisory_expansion candidates merely to enlarge counts, choices, or categories. Promote an advisory candidate only when its supplied facts make it a stronger semantic answer than the primary set or when the primary set is insufficient.",
            "- For a broad catalog with no search text, all supplied candidates are primary and may be categorized normally.",
            "- For selectedCandidateNumbers, prefer the candidates that best satisfy the user's actual request, not the supplied order. Prioritize exact or near-exact title/name matches after normalizing case, spacing, and punctuation; then use strong semantic matches from titles and summaries.",
            "- Compare each candidate's original request and constraints, not just keyword overlap in its title or summary. A query produced by a later narrow edit is not automatically the best reusable base pattern merely because its description repeats more request terms.",
            "- Prefer the candidate whose purpose, outputs, grain, and behavior cover the request with the fewest material unstated constraints. Do not prefer or penalize a candidate merely because it is an Example Report or Successful Query.",
            "- If presentationMode is single_best_match or direct_choices, do not also return category groups.",
            "- Reason over every supplied candidate before selecting or assigning categories.",
            "- Use titles, summaries, source views, and output fields from the supplied catalog only.",
            "- When returning category groups, assign every primary_match candidate exactly once. Include an advisory_expansion candidate only when you deliberately promote it because its supplied facts materially improve the answer.",
            "- Prefer 4 to 8 categories when the catalog is large; use fewer only when the catalog is naturally small.",
            "- Use concise, business-friendly category labels that reflect the grouped examples.",
            "- Include a one-sentence summary for each category.",
            "- Do not invent reports, candidate numbers, schema facts, filters, or business meanings not supplied in the catalog.",
            "- Do not use raw table/view names as labels unless they are the clearest user-facing grouping."
        )
    End Function

    ''' <summary>
    ''' Builds the classifier's input: latest request, routing contract fields, search text
    ''' ("(none)" when blank), connection, counts, then numbered candidate lines. Primary candidates
    ''' take numbers 1..P and advisory ones continue from P+1, matching their order in the
    ''' concatenated catalog that normalization indexes. With 3 primary and 2 advisory candidates,
    ''' the advisory ones are numbered 4 and 5.
    ''' </summary>
    Private Shared Function BuildSavedExampleCatalogClassifierInput(
        context As ReportBuilderRequestContext,
        primaryCatalog As IReadOnlyList(Of SavedExampleQueryCandidate),
        advisoryCatalog As IReadOnlyList(Of SavedExampleQueryCandidate),
        searchText As String
    ) As String
        ' Nothing lists are treated as empty, so the counts print as 0 and the loops do nothing.
        Dim resolvedPrimaryCatalog = If(primaryCatalog, New List(Of SavedExampleQueryCandidate)())
        Dim resolvedAdvisoryCatalog = If(advisoryCatalog, New List(Of SavedExampleQueryCandidate)())
        Dim lines As New List(Of String) From {
            "Latest user request:",
            If(context?.LatestUserMessage, "").Trim(),
            "",
            "Structured saved-example routing contract:",
            $"requestKind={If(context?.RequestKind, "").Trim()}; savedExampleMode={If(context?.SavedExampleMode, "").Trim()}; savedExampleDisposition={If(context?.SavedExampleDisposition, "").Trim()}",
            "",
            "Saved-example search text:",
            If(String.IsNullOrWhiteSpace(searchText), "(none)", searchText.Trim()),
            "",
            "Connection profile:",
            If(context?.ConnectionName, "").Trim(),
            "",
            $"Primary candidate count: {resolvedPrimaryCatalog.Count:N0}",
            $"Advisory expansion candidate count: {resolvedAdvisoryCatalog.Count:N0}",
            "",
            "Primary candidates (evidence role=primary_match):"
        }
        For index = 0 To resolvedPrimaryCatalog.Count - 1
            lines.Add(BuildSavedExampleCatalogClassifierCandidateLine(index + 1, resolvedPrimaryCatalog(index), "primary_match"))
        Next
        ' The advisory heading is written only when advisory candidates exist, so a broad catalog
        ' prompt shows just the primary section.
        If resolvedAdvisoryCatalog.Count > 0 Then
            lines.Add("")
            lines.Add("Advisory candidates (evidence role=advisory_expansion):")
            For index = 0 To resolvedAdvisoryCatalog.Count - 1
                lines.Add(BuildSavedExampleCatalogClassifierCandidateLine(
                    resolvedPrimaryCatalog.Count + index + 1,
                    resolvedAdvisoryCatalog(index),
                    "advisory_expansion"
                ))
            Next
        End If
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Flattens one candidate into a single "; "-joined line such as "3. Title=…; Evidence
    ''' role=primary_match; Source=…". Summary, original request, view, output fields, referenced
    ''' tables, parameters, variable filters and top-level WHERE text are appended only when
    ''' present. Every field is read with null-safe access, so a Nothing candidate still yields a
    ''' line with number, title, role and source.
    ''' </summary>
    Private Shared Function BuildSavedExampleCatalogClassifierCandidateLine(
        number As Integer,
        candidate As SavedExampleQueryCandidate,
        evidenceRole As String
    ) As String
        Dim title = FirstNonEmpty(If(candidate?.Name, ""), If(candidate?.PromotedExampleReportName, ""), "Saved example")
        Dim summary = FirstNonEmpty(If(candidate?.Description, ""), If(candidate?.UserRequest, ""))
        Dim parts As New List(Of String) From {
            $"{number}. Title={title.Trim()}",
            $"Evidence role={If(evidenceRole, "").Trim()}",
            $"Source={If(candidate?.SourceKind, "").Trim()}"
        }
        If Not String.IsNullOrWhiteSpace(summary) Then
            parts.Add($"Summary={summary.Trim()}")
        End If
        ' The original request is added only when it differs from the summary ignoring case, and
        ' it goes through TrimForPrompt with a limit of 320.
        Dim originalRequest = If(candidate?.UserRequest, "").Trim()
        If Not String.IsNullOrWhiteSpace(originalRequest) AndAlso
           Not String.Equals(originalRequest, summary, StringComparison.OrdinalIgnoreCase) Then
            parts.Add($"Original request={TrimForPrompt(originalRequest, 320)}")
        End If
        If Not String.IsNullOrWhiteSpace(candidate?.SourceViewName) Then
            parts.Add($"View={candidate.SourceViewName.Trim()}")
        End If
        If Not (candidate Is Nothing) AndAlso Not candidate.ResultColumns Is Nothing AndAlso candidate.ResultColumns.Count > 0 Then
            parts.Add($"Output fields={BuildResultColumnsSummary(candidate.ResultColumns)}")
        End If
        If Not (candidate Is Nothing) AndAlso Not (candidate.ReferencedTables Is Nothing) AndAlso candidate.ReferencedTables.Count > 0 Then
            parts.Add($"Referenced tables={String.Join(", ", candidate.ReferencedTables)}")
        End If
        ' Parameter names are trimmed and deduplicated ignoring case, so "Region" and " region "
        ' appear once, in the spelling met first. Variable filters below follow the same rule.
        Dim resolvedParameters = If(candidate?.Parameters, New List(Of ViewParameter)()).Where(Function(parameter) Not parameter Is Nothing AndAlso Not String.IsNullOrWhiteSpace(parameter.Name)).Select(Function(parameter) parameter.Name.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If resolvedParameters.Count > 0 Then
            parts.Add($"Parameters={String.Join(", ", resolvedParameters)}")
        End If
        Dim resolvedVariableFilters = If(candidate?.VariableFilters, New List(Of VDMVariableFilter)()).Where(Function(filter) Not filter Is Nothing AndAlso Not String.IsNullOrWhiteSpace(filter.Name)).Select(Function(filter) filter.Name.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If resolvedVariableFilters.Count > 0 Then
            parts.Add($"Variable filters={String.Join(", ", resolvedVariableFilters)}")
        End If
        ' Only the top-level WHERE text taken from the candidate's SQL is shown, giving the model
        ' the saved filters without the whole query.
        Dim topLevelWhere = ExtractTopLevelWhereClause(If(candidate?.Sql, ""))
        If Not String.IsNullOrWhiteSpace(topLevelWhere) Then
            parts.Add($"Top-level filters={topLevelWhere.Trim()}")
        End If
        Return String.Join("; ", parts)
    End Function

    ''' <summary>
    ''' Identity key "SourceKind|Id|Name" with each part trimmed. A Nothing candidate gives an empty
    ''' string, and two candidates agreeing on all three parts give the same key.
    ''' </summary>
    Private Shared Function BuildSavedExampleCandidateIdentity(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then
            Return ""
        End If
        Return $"{If(candidate.SourceKind, "").Trim()}|{If(candidate.Id, "").Trim()}|{If(candidate.Name, "").Trim()}"
    End Function

    ''' <summary>
    ''' Turns the model's reply into a presentation that references only supplied candidates;
    ''' numbers are 1-based positions in catalog. A Nothing payload or empty catalog returns a new
    ''' presentation with nothing set here. primaryCandidateCount limits the "Other areas" fallback
    ''' to the first N entries: the default -1 treats the whole catalog as primary, and larger
    ''' values are clamped to the catalog size.
    ''' </summary>
    Private Shared Function NormalizeSavedExampleCatalogClassification(
        payload As SavedExampleCatalogClassificationPayload,
        catalog As IReadOnlyList(Of SavedExampleQueryCandidate),
        Optional primaryCandidateCount As Integer = -1
    ) As SavedExampleCatalogPresentation
        If payload Is Nothing OrElse catalog Is Nothing OrElse catalog.Count = 0 Then
            Return New SavedExampleCatalogPresentation()
        End If

        Dim presentation As New SavedExampleCatalogPresentation() With {
            .PresentationMode = NormalizeSavedExamplePresentationMode(payload.presentationMode),
            .SelectionReason = NormalizeSavedExampleSelectionReason(payload.selectionReason),
            .ClarifyingQuestion = (If(payload.clarifyingQuestion, "")).Trim()
        }
        ' With 3 candidates and selectedCandidateNumbers [2, 2, 0, 5], number 2 becomes index 1
        ' and is added once. The 0 and 5 fall outside 0..2 and are dropped, so one example is
        ' selected, in the order the model gave.
        Dim selectedIndexes As New HashSet(Of Integer)()
        For Each index In If(payload.selectedCandidateNumbers, New List(Of Integer))
            Dim zeroBasedIndex = index - 1
            If zeroBasedIndex < 0 OrElse zeroBasedIndex >= catalog.Count OrElse selectedIndexes.Contains(zeroBasedIndex) Then
                Continue For
            End If
            selectedIndexes.Add(zeroBasedIndex)
            presentation.SelectedExamples.Add(catalog(zeroBasedIndex))
        Next

        ' Categories are processed for category_browse and mixed even when the model sent none.
        ' For any other mode they are processed only when the payload carries at least one
        ' category.
        Dim hasCategoryGroups = If(
            String.Equals(presentation.PresentationMode, "category_browse", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(presentation.PresentationMode, "mixed", StringComparison.OrdinalIgnoreCase),
            True,
            If(payload.categories, New List(Of SavedExampleCatalogClassificationCategoryPayload)()).Count > 0
        )
        Dim normalizedCategories As New List(Of SavedExampleCatalogCategory)()
        If hasCategoryGroups Then
            ' Each candidate may sit in only one category; a later category naming an already
            ' placed number skips it. A category left with no valid candidates is dropped. The
            ' "Group N" fallback label counts only groups kept so far.
            Dim categorizedIndexes As New HashSet(Of Integer)()
            For Each categoryPayload In If(payload.categories, New List(Of SavedExampleCatalogClassificationCategoryPayload)())
                If categoryPayload Is Nothing Then
                    Continue For
                End If
                Dim category As New SavedExampleCatalogCategory() With {
                    .Label = FirstNonEmpty(categoryPayload.label, $"Group {normalizedCategories.Count + 1}"),
                    .Summary = (If(categoryPayload.summary, "")).Trim()
                }
                For Each candidateNumber In If(categoryPayload.candidateNumbers, New List(Of Integer)())
                    Dim index = candidateNumber - 1
                    If index < 0 OrElse index >= catalog.Count OrElse categorizedIndexes.Contains(index) Then
                        Continue For
                    End If
                    categorizedIndexes.Add(index)
                    category.Candidates.Add(catalog(index))
                Next
                If category.Candidates.Count > 0 Then
                    normalizedCategories.Add(category)
                End If
            Next

            ' With a catalog of 5, primaryCandidateCount 3 and categories covering numbers 1 and
            ' 3, index 1 (number 2) is uncategorized. Advisory indexes 3 and 4 are never collected
            ' here, even if the model left them out.
            Dim resolvedPrimaryCandidateCount = If(
                primaryCandidateCount < 0,
                catalog.Count,
                Math.Min(primaryCandidateCount, catalog.Count)
            )
            Dim uncategorizedCandidates = Enumerable.Range(0, resolvedPrimaryCandidateCount) _
                .Where(Function(index) Not categorizedIndexes.Contains(index)) _
                .Select(Function(index) catalog(index)) _
                .Where(Function(candidate) Not (candidate Is Nothing)) _
                .ToList()
            If uncategorizedCandidates.Count > 0 Then
                ' The "Other areas" group is added only in category_browse or mixed. In other
                ' modes, uncategorized primary candidates simply stay out of the categories.
                If String.Equals(presentation.PresentationMode, "category_browse", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(presentation.PresentationMode, "mixed", StringComparison.OrdinalIgnoreCase) Then
                    normalizedCategories.Add(New SavedExampleCatalogCategory() With {
                        .Label = "Other areas",
                        .Summary = "Additional saved examples that did not fit cleanly into the main groups.",
                        .Candidates = uncategorizedCandidates
                    })
                End If
            End If
        End If
        ' Category shaping is handed to SavedExampleRendering.NormalizeDisplayCategories before
        ' the mode checks below, which may then clear the result.
        presentation.Categories = SavedExampleRendering.NormalizeDisplayCategories(normalizedCategories)

        ' A single_best_match reply must carry exactly one selection. Two or more downgrade it to
        ' direct_choices, none to clarify, and a clarify without a question from the model gets a
        ' default one.
        If String.Equals(presentation.PresentationMode, "single_best_match", StringComparison.OrdinalIgnoreCase) AndAlso
           presentation.SelectedExamples.Count <> 1 Then
            presentation.PresentationMode = If(presentation.SelectedExamples.Count > 1, "direct_choices", "clarify")
            If String.IsNullOrWhiteSpace(presentation.ClarifyingQuestion) AndAlso
               presentation.SelectedExamples.Count = 0 Then
                presentation.ClarifyingQuestion = "Which saved example should I pull?"
            End If
        End If
        ' Mode and content are reconciled last, so a single_best_match downgraded to
        ' direct_choices above also loses its categories, and category_browse drops any
        ' selections.
        If String.Equals(presentation.PresentationMode, "category_browse", StringComparison.OrdinalIgnoreCase) Then
            presentation.SelectedExamples.Clear()
        ElseIf String.Equals(presentation.PresentationMode, "direct_choices", StringComparison.OrdinalIgnoreCase) Then
            presentation.Categories.Clear()
        End If

        Return presentation
    End Function

    ''' <summary>
    ''' Case and surrounding spaces are ignored, so " Direct_Choices " becomes "direct_choices". A
    ''' Nothing or unknown value becomes "mixed"; the If operator does not evaluate value.Trim() in
    ''' that case, so Nothing does not throw.
    ''' </summary>
    Private Shared Function NormalizeSavedExamplePresentationMode(value As String) As String
        Dim presentationMode = If(value, "").Trim().ToLowerInvariant()
        Return If(
            presentationMode = "single_best_match" OrElse
            presentationMode = "direct_choices" OrElse
            presentationMode = "category_browse" OrElse
            presentationMode = "mixed" OrElse
            presentationMode = "clarify",
            value.Trim().ToLowerInvariant(),
            "mixed"
        )
    End Function

    ''' <summary>
    ''' Same rule for reasons: known values are trimmed and lower-cased, and anything else,
    ''' including Nothing, becomes "topical_search".
    ''' </summary>
    Private Shared Function NormalizeSavedExampleSelectionReason(value As String) As String
        Dim reason = If(value, "").Trim().ToLowerInvariant()
        Return If(
            reason = "exact_title_match" OrElse
            reason = "near_title_match" OrElse
            reason = "topical_search" OrElse
            reason = "broad_catalog" OrElse
            reason = "ambiguous",
            value.Trim().ToLowerInvariant(),
            "topical_search"
        )
    End Function

End Class
