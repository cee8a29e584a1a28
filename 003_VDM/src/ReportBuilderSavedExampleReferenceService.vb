' Records the numbered saved-example and category lists last shown in a chat, then maps a user's
' follow-up back to concrete query candidates. A follow-up can be a number, a name, "both", "this
' one" or a model-declared selection. The lists live on BuilderChatContext records keyed by chat
' id in BuilderChatContextRegistry: the two Save methods write them and upsert, and the resolvers
' read them back with TryGet, so only the structured model selections can resolve before a list
' has been saved in an earlier turn. A stored reference is tied to a live candidate by
' IsSavedExampleReferenceMatch (SourceKind plus Id, else SourceKind plus Name), and free text is
' compared after NormalizeCategoryLabel tokenizes and singularizes it. Text normalization and
' number extraction come from the callbacks object, with trimming and an empty number list used
' when a callback is absent. Option Compare Text also makes VB string "=" comparisons in this file
' case-insensitive.
Option Compare Text

''' <summary>
''' Keeps no list state of its own; the only field is the callback set, and all per-chat state is
''' read from and written to BuilderChatContextRegistry, so one instance can serve any chat.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleReferenceService

    ''' <summary>
    ''' Never Nothing after construction; each delegate on it is still tested for Nothing before it
    ''' is invoked, and the fallback behaviour lives in the wrapper methods at the end of the class.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSavedExampleReferenceCallbacks

    Public Sub New(callbacks As ReportBuilderSavedExampleReferenceCallbacks)
        ' A Nothing argument is replaced with a default callbacks object, so later members can
        ' read _callbacks without their own null check.
        _callbacks = If(callbacks, New ReportBuilderSavedExampleReferenceCallbacks())
    End Sub

    ''' <summary>
    ''' Stores the ordered example list a reply just showed, so that a later turn can say "2" or
    ''' "that one" and be resolved against it.
    ''' </summary>
    Friend Sub SaveLastReferences(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate))
        ' The chat id is the registry key; without it there is nowhere to store the list, so the
        ' call silently does nothing.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        Dim builderContext As BuilderChatContext = Nothing
        ' Reuses the chat's existing context so other state on it survives; a fresh context seeded
        ' from the request is created only when the registry has none or holds Nothing for this
        ' chat.
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            builderContext = New BuilderChatContext() With {
                .ChatId = context.ChatId,
                .ConnectionName = If(context.ConnectionName, ""),
                .ViewName = If(context.ViewName, ""),
                .WorkingContext = If(context.WorkingContext, New ReportBuilderWorkingContext())
            }
        End If

        ' Numbers are assigned after filtering, so they run 1..n with no gaps in the input order:
        ' candidates [A, Nothing, B with blank Id, C] become A=1 and C=2. DisplayTitle copies
        ' Name, and every entry gets the same save time.
        Dim references = (If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)())) _
            .Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Id)) _
            .Select(Function(candidate, index) New ReportBuilderSavedExampleReference With {
                .Number = index + 1,
                .SourceKind = If(candidate.SourceKind, ""),
                .Id = If(candidate.Id, ""),
                .Name = If(candidate.Name, ""),
                .DisplayTitle = If(candidate.Name, ""),
                .CreatedAtUtc = DateTime.UtcNow
            }) _
            .ToList()
        ' Hands the list and a fixed source tag to ReportBuilderStateLifecycleService together
        ' with the context object, which is then registered below.
        ReportBuilderStateLifecycleService.SaveLastSavedExampleReferences(
            context,
            builderContext,
            references,
            "saved_examples_reference_store")

        ' Upsert is required because a newly created builderContext is not yet in the registry;
        ' without it the saved list would be lost when this method returns.
        BuilderChatContextRegistry.Upsert(builderContext)
    End Sub

    ''' <summary>
    ''' Stores the category list a reply showed, each category carrying its own numbered example
    ''' list so that "category 2" or "the sales group" can be resolved later.
    ''' </summary>
    Friend Sub SaveLastCategoryReferences(context As ReportBuilderRequestContext, categories As IEnumerable(Of SavedExampleCatalogCategory))
        ' As with the example list, no chat id means nothing is stored.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        Dim builderContext As BuilderChatContext = Nothing
        ' Same reuse-or-create rule as SaveLastReferences, so example and category lists can
        ' coexist on one context.
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            builderContext = New BuilderChatContext() With {
                .ChatId = context.ChatId,
                .ConnectionName = If(context.ConnectionName, ""),
                .ViewName = If(context.ViewName, ""),
                .WorkingContext = If(context.WorkingContext, New ReportBuilderWorkingContext())
            }
        End If

        ' Category numbers are given before empty categories are dropped, so gaps can appear: X
        ' with 2 examples, Y with none and Z with 1 become X=1 and Z=3, and Y is gone. Examples
        ' inside a category restart at 1 and need only an Id or a Name, which is looser than the
        ' Id-only rule of the top-level list.
        Dim references = (If(categories, Enumerable.Empty(Of SavedExampleCatalogCategory)())) _
            .Where(Function(category) category IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(category.Label)) _
            .Select(Function(category, index) New ReportBuilderSavedExampleCategoryReference With {
                .Number = index + 1,
                .Label = If(category.Label, "").Trim(),
                .NormalizedLabel = NormalizeCategoryLabel(category.Label),
                .CandidateReferences = If(category.Candidates, New List(Of SavedExampleQueryCandidate)()) _
                    .Where(Function(candidate) candidate IsNot Nothing AndAlso
                        (Not String.IsNullOrWhiteSpace(candidate.Id) OrElse Not String.IsNullOrWhiteSpace(candidate.Name))) _
                    .Select(Function(candidate, candidateIndex) New ReportBuilderSavedExampleReference With {
                        .Number = candidateIndex + 1,
                        .SourceKind = If(candidate.SourceKind, ""),
                        .Id = If(candidate.Id, ""),
                        .Name = If(candidate.Name, ""),
                        .DisplayTitle = If(candidate.Name, ""),
                        .CreatedAtUtc = DateTime.UtcNow
                    }) _
                    .ToList(),
                .CreatedAtUtc = DateTime.UtcNow
            }) _
            .Where(Function(reference) reference.CandidateReferences IsNot Nothing AndAlso reference.CandidateReferences.Count > 0) _
            .ToList()
        ' Passes the category list with its own source tag, in the same way as the example list.
        ReportBuilderStateLifecycleService.SaveLastSavedExampleCategoryReferences(
            context,
            builderContext,
            references,
            "saved_examples_category_reference_store")

        ' Registers the context so that a newly created one becomes visible to the resolvers.
        BuilderChatContextRegistry.Upsert(builderContext)
    End Sub

    ''' <summary>
    ''' True when either stored list has entries, whatever kind of list was displayed last;
    ''' HasActiveSelectionContext uses it as its first gate.
    ''' </summary>
    Friend Function HasLastReferences(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return False
        End If

        Dim builderContext As BuilderChatContext = Nothing
        ' TryGet's result is checked first, so a missing chat short-circuits before any list is
        ' read.
        Return BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) AndAlso
            builderContext IsNot Nothing AndAlso
            ((builderContext.LastSavedExampleReferences IsNot Nothing AndAlso builderContext.LastSavedExampleReferences.Count > 0) OrElse
             (builderContext.LastSavedExampleCategoryReferences IsNot Nothing AndAlso builderContext.LastSavedExampleCategoryReferences.Count > 0))
    End Function

    ''' <summary>
    ''' Category-only variant: ignores the example list entirely.
    ''' </summary>
    Friend Function HasLastCategoryReferences(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return False
        End If

        Dim builderContext As BuilderChatContext = Nothing
        Return BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) AndAlso
            builderContext IsNot Nothing AndAlso
            builderContext.LastSavedExampleCategoryReferences IsNot Nothing AndAlso
            builderContext.LastSavedExampleCategoryReferences.Count > 0
    End Function

    ''' <summary>
    ''' Stricter than HasLastReferences: the last display must have been an example list and that
    ''' list must be non-empty, so a stored example list hidden behind a later category display does
    ''' not count.
    ''' </summary>
    Friend Function HasVisibleExampleList(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return False
        End If

        Dim builderContext As BuilderChatContext = Nothing
        Return BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) AndAlso
            builderContext IsNot Nothing AndAlso
            IsCurrentDisplayExampleList(builderContext) AndAlso
            builderContext.LastSavedExampleReferences IsNot Nothing AndAlso
            builderContext.LastSavedExampleReferences.Count > 0
    End Function

    ''' <summary>
    ''' Returns the display version only while an example list is the current display; 0 doubles as
    ''' "nothing visible", which is why IsVisibleExampleDisplayCurrent rejects 0.
    ''' </summary>
    Friend Function GetVisibleExampleDisplayVersion(context As ReportBuilderRequestContext) As Long
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return 0
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse
            builderContext Is Nothing OrElse
            Not IsCurrentDisplayExampleList(builderContext) Then
            Return 0
        End If

        Return builderContext.LastSavedExampleDisplayVersion
    End Function

    ''' <summary>
    ''' Lets a caller that captured a version earlier confirm that the same example list is still on
    ''' screen before acting on it; any change of display version or kind makes this false.
    ''' </summary>
    Friend Function IsVisibleExampleDisplayCurrent(context As ReportBuilderRequestContext, expectedDisplayVersion As Long) As Boolean
        ' Versions of 0 or less never match, so a version captured while nothing was visible can
        ' never later count as current.
        If expectedDisplayVersion <= 0 Then
            Return False
        End If

        Return HasVisibleExampleList(context) AndAlso
            GetVisibleExampleDisplayVersion(context) = expectedDisplayVersion
    End Function

    ''' <summary>
    ''' Returns the candidates behind the currently displayed example list, in displayed number
    ''' order; an entry with no positive number, no Id or no matching candidate is skipped rather
    ''' than failing the call.
    ''' </summary>
    Friend Function ResolveVisibleExampleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return resolved
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse
            builderContext Is Nothing OrElse
            Not IsCurrentDisplayExampleList(builderContext) Then
            Return resolved
        End If

        ' Null candidates are removed once here, so the per-reference lookups below never see one.
        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            ToList()
        ' Ordering by Number keeps the output in the order the user saw, even if the stored list
        ' was reordered.
        For Each reference In If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)()).
            Where(Function(item) item IsNot Nothing AndAlso item.Number > 0 AndAlso Not String.IsNullOrWhiteSpace(item.Id)).
            OrderBy(Function(item) item.Number)

            Dim candidate = candidateList.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, reference))
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        Next

        Return resolved
    End Function

    ''' <summary>
    ''' Resolves a follow-up against whichever list, categories or examples, is on screen, returning
    ''' a resolution object whose Kind tells the caller Category, Example, Invalid or Ambiguous. An
    ''' untouched resolution means no selection was recognised.
    ''' </summary>
    Friend Function ResolveVisibleSelection(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As SavedExampleVisibleSelectionResolution
        Dim resolution As New SavedExampleVisibleSelectionResolution()
        ' Needs a retrieval signal on the request (see HasVisibleSelectionContract); plain chat
        ' text is never treated as a selection here.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse Not HasVisibleSelectionContract(context) Then
            Return resolution
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return resolution
        End If

        ' The kind is lower-cased and trimmed once so that it can be copied onto the resolution in
        ' a stable form.
        Dim displayKind = If(builderContext.LastSavedExampleDisplayKind, "").Trim().ToLowerInvariant()
        If Not String.Equals(displayKind, "categories", StringComparison.OrdinalIgnoreCase) AndAlso
            Not String.Equals(displayKind, "examples", StringComparison.OrdinalIgnoreCase) Then
            Return resolution
        End If

        ' Display kind, version and the trimmed message are filled before the blank-text check, so
        ' a caller can still see which list was showing when the message was empty.
        resolution.DisplayKind = displayKind
        resolution.DisplayVersion = builderContext.LastSavedExampleDisplayVersion
        resolution.SelectionText = If(context.LatestUserMessage, "").Trim()
        If String.IsNullOrWhiteSpace(resolution.SelectionText) Then
            Return resolution
        End If

        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            ToList()

        ' Category displays resolve to every example in the chosen category; example displays
        ' resolve to one example.
        If String.Equals(displayKind, "categories", StringComparison.OrdinalIgnoreCase) Then
            Return ResolveVisibleCategorySelection(builderContext, candidateList, resolution)
        End If

        Return ResolveVisibleExampleSelection(builderContext, candidateList, resolution)
    End Function

    ''' <summary>
    ''' Cheap yes/no check for whether the latest message is a bare number or an exact name from the
    ''' list on screen, for example "3", "#3", "category 2" or "open Monthly Totals". Unlike
    ''' ResolveVisibleSelection it does not require a retrieval contract.
    ''' </summary>
    Friend Function HasExplicitVisibleSelectionRequest(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return False
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return False
        End If

        ' A missing turn envelope gives 0, which disables the staleness check.
        Dim currentRevision = If(context.TurnEnvelope?.UserRequestRevision, 0L)
        Dim displayRevision = builderContext.LastSavedExampleDisplaySourceUserRequestRevision
        ' A selection may only follow the display that the previous or current request produced:
        ' current revision 7 with display revision 6 passes, while 7 against 5 returns False. If
        ' either revision is 0, the check is skipped.
        If currentRevision > 0 AndAlso displayRevision > 0 AndAlso currentRevision - displayRevision > 1 Then
            Return False
        End If

        Dim displayKind = If(builderContext.LastSavedExampleDisplayKind, "").Trim().ToLowerInvariant()
        Dim selectionText = If(context.LatestUserMessage, "").Trim()
        If String.IsNullOrWhiteSpace(selectionText) Then
            Return False
        End If

        If String.Equals(displayKind, "categories", StringComparison.OrdinalIgnoreCase) Then
            ' The number only needs to parse; whether that number exists in the list is left to
            ' the resolver, so "category 9" with three categories still counts as explicit.
            Dim selectedNumber = 0
            If TryExtractExactVisibleSelectionNumber(selectionText, "category", selectedNumber) Then
                Return True
            End If

            ' The selection is normalized the same way the stored labels were, so plurals and
            ' punctuation cannot stop an exact match.
            Dim normalizedSelection = NormalizeCategoryLabel(selectionText)
            Return (If(builderContext.LastSavedExampleCategoryReferences, New List(Of ReportBuilderSavedExampleCategoryReference)())).
                Any(Function(reference)
                        If reference Is Nothing OrElse String.IsNullOrWhiteSpace(reference.Label) Then
                            Return False
                        End If

                        ' Uses the NormalizedLabel stored at save time and computes it from Label
                        ' only when it is blank.
                        Dim normalizedLabel = If(reference.NormalizedLabel, "").Trim()
                        If String.IsNullOrWhiteSpace(normalizedLabel) Then
                            normalizedLabel = NormalizeCategoryLabel(reference.Label)
                        End If

                        Return IsExactVisibleNameSelection(normalizedSelection, normalizedLabel, "category")
                    End Function)
        End If

        If String.Equals(displayKind, "examples", StringComparison.OrdinalIgnoreCase) Then
            Dim selectedNumber = 0
            If TryExtractExactVisibleSelectionNumber(selectionText, "example", selectedNumber) Then
                Return True
            End If

            ' Example names have no stored normalized form, so the display name is normalized on
            ' the fly from DisplayTitle or Name.
            Dim normalizedSelection = NormalizeCategoryLabel(selectionText)
            Return (If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)())).
                Any(Function(reference)
                        Return reference IsNot Nothing AndAlso
                            IsExactVisibleNameSelection(normalizedSelection, NormalizeCategoryLabel(BuildReferenceDisplayName(reference)), "example")
                    End Function)
        End If

        ' Any other or blank display kind means no list is on screen, so nothing counts as an
        ' explicit selection.
        Return False
    End Function

    ''' <summary>
    ''' Resolves a category pick by number first and by exact normalized name second; success yields
    ''' every candidate listed in that category that still exists in the current candidates.
    ''' </summary>
    Private Function ResolveVisibleCategorySelection(builderContext As BuilderChatContext,
                                                     candidates As IList(Of SavedExampleQueryCandidate),
                                                     resolution As SavedExampleVisibleSelectionResolution) As SavedExampleVisibleSelectionResolution
        ' Only positively numbered, labelled categories count, and AvailableCount reflects this
        ' filtered list so a caller can report how many were offered.
        Dim categories = If(builderContext.LastSavedExampleCategoryReferences, New List(Of ReportBuilderSavedExampleCategoryReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso reference.Number > 0 AndAlso Not String.IsNullOrWhiteSpace(reference.Label)).
            OrderBy(Function(reference) reference.Number).
            ToList()
        resolution.AvailableCount = categories.Count
        If categories.Count = 0 Then
            Return resolution
        End If

        Dim selectedNumber = 0
        ' For example "Select category #3rd." reduces to 3. The number is recorded even when it
        ' proves out of range, so the caller can echo it back.
        If TryExtractExactVisibleSelectionNumber(resolution.SelectionText, "category", selectedNumber) Then
            resolution.SelectedNumber = selectedNumber
            Dim numberedCategory = categories.FirstOrDefault(Function(reference) reference.Number = selectedNumber)
            ' A number that no displayed category carries, such as 5 of three, is Invalid rather
            ' than falling through to name matching.
            If numberedCategory Is Nothing Then
                resolution.Kind = SavedExampleVisibleSelectionKind.Invalid
                Return resolution
            End If

            resolution.Kind = SavedExampleVisibleSelectionKind.Category
            resolution.DisplayLabel = numberedCategory.Label.Trim()
            resolution.MatchingLabels.Add(resolution.DisplayLabel)
            ' The category's stored example references are mapped onto today's candidates; if none
            ' survive, the pick is Invalid even though the number was valid.
            resolution.Candidates = ResolveReferencedCandidates(numberedCategory.CandidateReferences, candidates)
            If resolution.Candidates.Count = 0 Then
                resolution.Kind = SavedExampleVisibleSelectionKind.Invalid
            End If
            Return resolution
        End If

        ' Name path: a message that is not a bare number must equal a label exactly, allowing only
        ' the item and action prefixes that IsExactVisibleNameSelection allows.
        Dim normalizedSelection = NormalizeCategoryLabel(resolution.SelectionText)
        Dim exactMatches As List(Of ReportBuilderSavedExampleCategoryReference) =
            categories.
                Where(Function(reference)
                          Dim normalizedLabel = If(reference.NormalizedLabel, "").Trim()
                          If String.IsNullOrWhiteSpace(normalizedLabel) Then
                              normalizedLabel = NormalizeCategoryLabel(reference.Label)
                          End If

                          Return IsExactVisibleNameSelection(normalizedSelection, normalizedLabel, "category")
                      End Function).
                ToList()

        ' No name match leaves Kind as the caller received it, which means no selection was
        ' recognised.
        If exactMatches.Count = 0 Then
            Return resolution
        End If

        ' MatchingLabels is replaced with every matching label so that an ambiguous reply can list
        ' them all.
        resolution.MatchingLabels = exactMatches.Select(Function(reference) reference.Label.Trim()).ToList()
        ' Two labels can normalize alike, for example "Sales" and "Sales!" both become "sale";
        ' then no single category is chosen.
        If exactMatches.Count > 1 Then
            resolution.Kind = SavedExampleVisibleSelectionKind.Ambiguous
            Return resolution
        End If

        resolution.Kind = SavedExampleVisibleSelectionKind.Category
        resolution.DisplayLabel = exactMatches(0).Label.Trim()
        resolution.SelectedNumber = exactMatches(0).Number
        resolution.Candidates = ResolveReferencedCandidates(exactMatches(0).CandidateReferences, candidates)
        If resolution.Candidates.Count = 0 Then
            resolution.Kind = SavedExampleVisibleSelectionKind.Invalid
        End If
        Return resolution
    End Function

    ''' <summary>
    ''' Example-list counterpart of ResolveVisibleCategorySelection, resolving to at most one
    ''' candidate; labels come from BuildReferenceDisplayName.
    ''' </summary>
    Private Function ResolveVisibleExampleSelection(builderContext As BuilderChatContext,
                                                    candidates As IList(Of SavedExampleQueryCandidate),
                                                    resolution As SavedExampleVisibleSelectionResolution) As SavedExampleVisibleSelectionResolution
        ' Unlike the category path, entries with a blank Id are kept here, because
        ' IsSavedExampleReferenceMatch can still match them by name.
        Dim references = If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso reference.Number > 0).
            OrderBy(Function(reference) reference.Number).
            ToList()
        resolution.AvailableCount = references.Count
        If references.Count = 0 Then
            Return resolution
        End If

        Dim selectedNumber = 0
        ' Uses the example vocabulary, so "example 2", "report #2" and "option 2nd" are accepted,
        ' while "category 2" is not.
        If TryExtractExactVisibleSelectionNumber(resolution.SelectionText, "example", selectedNumber) Then
            resolution.SelectedNumber = selectedNumber
            Dim numberedReference = references.FirstOrDefault(Function(reference) reference.Number = selectedNumber)
            If numberedReference Is Nothing Then
                resolution.Kind = SavedExampleVisibleSelectionKind.Invalid
                Return resolution
            End If

            resolution.Kind = SavedExampleVisibleSelectionKind.Example
            resolution.DisplayLabel = BuildReferenceDisplayName(numberedReference)
            resolution.MatchingLabels.Add(resolution.DisplayLabel)
            ' The single reference is wrapped in a list to reuse ResolveReferencedCandidates,
            ' which yields zero or one candidate here.
            resolution.Candidates = ResolveReferencedCandidates(New List(Of ReportBuilderSavedExampleReference) From {numberedReference}, candidates)
            If resolution.Candidates.Count = 0 Then
                resolution.Kind = SavedExampleVisibleSelectionKind.Invalid
            End If
            Return resolution
        End If

        ' Both sides are normalized, so "open report monthly totals" matches a display name of
        ' "Monthly Total".
        Dim normalizedSelection = NormalizeCategoryLabel(resolution.SelectionText)
        Dim exactMatches As List(Of ReportBuilderSavedExampleReference) =
            references.
                Where(Function(reference)
                          Dim normalizedLabel = NormalizeCategoryLabel(BuildReferenceDisplayName(reference))
                          Return IsExactVisibleNameSelection(normalizedSelection, normalizedLabel, "example")
                      End Function).
                ToList()

        If exactMatches.Count = 0 Then
            Return resolution
        End If

        ' Keeps every matching display name for the ambiguity message before deciding whether one
        ' match stands alone.
        resolution.MatchingLabels = exactMatches.Select(Function(reference) BuildReferenceDisplayName(reference)).ToList()
        If exactMatches.Count > 1 Then
            resolution.Kind = SavedExampleVisibleSelectionKind.Ambiguous
            Return resolution
        End If

        resolution.Kind = SavedExampleVisibleSelectionKind.Example
        resolution.DisplayLabel = BuildReferenceDisplayName(exactMatches(0))
        resolution.SelectedNumber = exactMatches(0).Number
        ' A unique name match whose example is no longer among the candidates becomes Invalid
        ' below.
        resolution.Candidates = ResolveReferencedCandidates(New List(Of ReportBuilderSavedExampleReference) From {exactMatches(0)}, candidates)
        If resolution.Candidates.Count = 0 Then
            resolution.Kind = SavedExampleVisibleSelectionKind.Invalid
        End If
        Return resolution
    End Function

    ''' <summary>
    ''' Keeps reference order and the first candidate each reference matches. Duplicates collapse on
    ''' trimmed SourceKind:Id:Name, ignoring case, so candidates with a blank Id and the same
    ''' SourceKind stay apart when their names differ.
    ''' </summary>
    Private Shared Function ResolveReferencedCandidates(references As IEnumerable(Of ReportBuilderSavedExampleReference),
                                                        candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).ToList()
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        For Each reference In If(references, Enumerable.Empty(Of ReportBuilderSavedExampleReference)())
            Dim candidate = candidateList.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, reference))
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        Next

        Return resolved.
            GroupBy(Function(candidate) $"{If(candidate.SourceKind, "").Trim()}:{If(candidate.Id, "").Trim()}:{If(candidate.Name, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Accepts only a message that is, after optional action, item and "number"/"#" prefixes and an
    ''' ordinal suffix, a number of up to three characters. "Select category #3rd." becomes "select
    ''' category #3rd", then "category #3rd", "#3rd", "3rd" and finally 3. Words such as "three" are
    ''' not accepted.
    ''' </summary>
    Private Shared Function TryExtractExactVisibleSelectionNumber(value As String,
                                                                  displayItemName As String,
                                                                  ByRef selectedNumber As Integer) As Boolean
        ' The out value is reset first, so a False return always leaves 0.
        selectedNumber = 0
        ' TrimEnd removes any run of trailing dots and closing parentheses, so "2)" and "2." both
        ' become "2".
        Dim normalized = If(value, "").Trim().ToLowerInvariant().TrimEnd("."c, ")"c)
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        ' At most one prefix from each group is removed, and the groups apply in this order, so
        ' "category choose 2" keeps "choose" and fails to parse.
        normalized = RemoveFirstPrefix(normalized, {"choose ", "select ", "show ", "open "})
        normalized = RemoveFirstPrefix(normalized,
                                       If(String.Equals(displayItemName, "category", StringComparison.OrdinalIgnoreCase),
                                          {"category ", "group ", "section "},
                                          {"example ", "report ", "option "}))
        normalized = RemoveFirstPrefix(normalized, {"number ", "#"})

        ' Only the first matching suffix is removed, and only when something is left before it, so
        ' "10th" becomes "10" while a bare "th" is kept unchanged.
        For Each ordinalSuffix In {"st", "nd", "rd", "th"}
            If normalized.Length > ordinalSuffix.Length AndAlso
                normalized.EndsWith(ordinalSuffix, StringComparison.OrdinalIgnoreCase) Then
                normalized = normalized.Substring(0, normalized.Length - ordinalSuffix.Length)
                Exit For
            End If
        Next

        ' The length cap stops longer digit strings or sentences from parsing; anything that still
        ' holds letters fails Integer.TryParse.
        Return normalized.Length > 0 AndAlso normalized.Length <= 3 AndAlso
            Integer.TryParse(normalized, selectedNumber)
    End Function

    ''' <summary>
    ''' Removes the first listed prefix that the trimmed value starts with, ignoring case, and trims
    ''' the rest. Multi-word prefixes end with a space, so "choose" alone is not stripped while "#3"
    ''' becomes "3".
    ''' </summary>
    Private Shared Function RemoveFirstPrefix(value As String, prefixes As IEnumerable(Of String)) As String
        Dim normalized = If(value, "").Trim()
        For Each prefix In If(prefixes, Enumerable.Empty(Of String)())
            If normalized.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                Return normalized.Substring(prefix.Length).Trim()
            End If
        Next

        Return normalized
    End Function

    ''' <summary>
    ''' Both arguments are expected in NormalizeCategoryLabel form. A match is the label alone,
    ''' "item label", "action label" or "action item label", with the item words chosen by
    ''' displayItemName; for example "open report monthly sale" matches the example label "monthly
    ''' sale".
    ''' </summary>
    Private Shared Function IsExactVisibleNameSelection(normalizedSelection As String,
                                                        normalizedLabel As String,
                                                        displayItemName As String) As Boolean
        ' Blank on either side never matches, so an empty label cannot be selected by an empty
        ' message.
        If String.IsNullOrWhiteSpace(normalizedSelection) OrElse String.IsNullOrWhiteSpace(normalizedLabel) Then
            Return False
        End If

        If String.Equals(normalizedSelection, normalizedLabel, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' These words survive normalization unchanged, and "categories" normalizes to "category",
        ' so the plural form is accepted too.
        Dim itemWords = If(String.Equals(displayItemName, "category", StringComparison.OrdinalIgnoreCase),
                           {"category", "group", "section"},
                           {"example", "report", "option"})
        Dim actionWords = New List(Of String) From {"choose", "select", "show", "open"}
        For Each itemWord In itemWords
            If String.Equals(normalizedSelection, $"{itemWord} {normalizedLabel}", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            For Each actionWord In actionWords
                If String.Equals(normalizedSelection, $"{actionWord} {itemWord} {normalizedLabel}", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(normalizedSelection, $"{actionWord} {normalizedLabel}", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' A numbered or named selection is honoured only when the request was routed for retrieval:
    ''' retrieve mode, the retrieve_saved_example action, or a trace marking a numbered selection.
    ''' </summary>
    Private Shared Function HasVisibleSelectionContract(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        Return String.Equals(If(context.SavedExampleMode, "").Trim(), "retrieve", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(If(context.QueryAction, "").Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(If(context.Trace?.Routing?.SavedExampleReferenceKind, "").Trim(), "numbered_selection", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True only when a stored list exists and the latest message either talks about examples,
    ''' options or "#" explicitly, or reads as a request for a single referenced item.
    ''' </summary>
    Friend Function HasActiveSelectionContext(context As ReportBuilderRequestContext) As Boolean
        If Not HasLastReferences(context) Then
            Return False
        End If

        Dim latestRequest = If(context.LatestUserMessage, "").Trim()
        If ExplicitlyMentionsSelection(latestRequest) OrElse IsImplicitSingleReferenceRequest(context) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds a plain-text list of what was last shown, one line per item joined with CRLF, for use
    ''' as context on a follow-up; it returns "" unless HasActiveSelectionContext holds.
    ''' </summary>
    Friend Function BuildLastReferenceSummary(context As ReportBuilderRequestContext) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse Not HasActiveSelectionContext(context) Then
            Return ""
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return ""
        End If

        Dim displayKind = If(builderContext.LastSavedExampleDisplayKind, "").Trim()
        ' The example rows and category rows use the same filters as the resolvers, so the summary
        ' shows only entries that could be selected.
        Dim exampleRows = If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso reference.Number > 0 AndAlso Not String.IsNullOrWhiteSpace(reference.Id)).
            OrderBy(Function(reference) reference.Number).
            ToList()
        Dim categoryRows = If(builderContext.LastSavedExampleCategoryReferences, New List(Of ReportBuilderSavedExampleCategoryReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso reference.Number > 0 AndAlso Not String.IsNullOrWhiteSpace(reference.Label)).
            OrderBy(Function(reference) reference.Number).
            ToList()
        If exampleRows.Count = 0 AndAlso categoryRows.Count = 0 Then
            Return ""
        End If

        Dim lines As New List(Of String)()
        If String.Equals(displayKind, "categories", StringComparison.OrdinalIgnoreCase) Then
            ' Category lines read "- Category 2: Sales (1,234 examples)", where the count is
            ' formatted with N0 thousands separators.
            lines.AddRange(categoryRows.Select(Function(reference) $"- Category {reference.Number}: {reference.Label} ({reference.CandidateReferences.Count:N0} examples)"))
        ElseIf String.Equals(displayKind, "examples", StringComparison.OrdinalIgnoreCase) Then
            ' Example lines read "- 3: Monthly Totals (SourceKind)", with the name taken from
            ' DisplayTitle or else Name.
            lines.AddRange(exampleRows.Select(Function(reference) $"- {reference.Number}: {BuildReferenceDisplayName(reference)} ({If(reference.SourceKind, "").Trim()})"))
        Else
            ' With no recognised display kind both lists are included, categories first, so the
            ' reader still sees whatever was stored.
            If categoryRows.Count > 0 Then
                lines.AddRange(categoryRows.Select(Function(reference) $"- Category {reference.Number}: {reference.Label} ({reference.CandidateReferences.Count:N0} examples)"))
            End If
            If exampleRows.Count > 0 Then
                lines.AddRange(exampleRows.Select(Function(reference) $"- {reference.Number}: {BuildReferenceDisplayName(reference)} ({If(reference.SourceKind, "").Trim()})"))
            End If
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Finds the one stored category that the search text or the request names and returns its
    ''' examples found among candidates; zero or several matching categories give an empty list.
    ''' </summary>
    Friend Function ResolveCategoryCandidates(context As ReportBuilderRequestContext,
                                              candidates As IEnumerable(Of SavedExampleQueryCandidate),
                                              searchText As String) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return resolved
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return resolved
        End If

        Dim categories = If(builderContext.LastSavedExampleCategoryReferences, New List(Of ReportBuilderSavedExampleCategoryReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reference.Label)).
            ToList()
        If categories.Count = 0 Then
            Return resolved
        End If

        ' searchLabel comes from searchText alone for the exact comparison, while scopeText joins
        ' the search text, latest message and effective request for phrase matching.
        Dim searchLabel As String = NormalizeCategoryLabel(searchText)
        Dim scopeText As String = NormalizeCategoryLabel(String.Join(" ", {If(searchText, ""), If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, "")}))
        If String.IsNullOrWhiteSpace(scopeText) Then
            Return resolved
        End If

        Dim matches = categories.
            Where(Function(reference)
                      Dim normalizedLabel As String = If(reference.NormalizedLabel, "").Trim()
                      If String.IsNullOrWhiteSpace(normalizedLabel) Then
                          normalizedLabel = NormalizeCategoryLabel(reference.Label)
                      End If

                      ' Matching works in both directions: label "sale" matches scope "show sale
                      ' report", and scope "sale" matches label "sale region". Phrases must sit on
                      ' whitespace boundaries.
                      Return Not String.IsNullOrWhiteSpace(normalizedLabel) AndAlso
                          (String.Equals(searchLabel, normalizedLabel, StringComparison.OrdinalIgnoreCase) OrElse
                           ContainsCategoryPhrase(scopeText, normalizedLabel) OrElse
                           ContainsCategoryPhrase(normalizedLabel, scopeText))
                  End Function).
            ToList()
        ' Requiring exactly one match avoids merging the examples of two categories a vague
        ' request happens to touch.
        If matches.Count <> 1 Then
            Return resolved
        End If

        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).ToList()
        For Each reference In matches(0).CandidateReferences
            Dim candidate = candidateList.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, reference))
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        Next

        ' Duplicates collapse on trimmed SourceKind:Id:Name, ignoring case, keeping first-seen
        ' order.
        Return resolved.
            GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}:{If(item.Name, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Ties a stored reference to a live candidate. If the reference has an Id, SourceKind and Id
    ''' must both match, ignoring case and without trimming; otherwise SourceKind must match and the
    ''' candidate's Name must equal the reference's Name or DisplayTitle.
    ''' </summary>
    Private Shared Function IsSavedExampleReferenceMatch(candidate As SavedExampleQueryCandidate,
                                                         reference As ReportBuilderSavedExampleReference) As Boolean
        If candidate Is Nothing OrElse reference Is Nothing Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(reference.Id) Then
            Return String.Equals(candidate.SourceKind, reference.SourceKind, StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(candidate.Id, reference.Id, StringComparison.OrdinalIgnoreCase)
        End If

        ' A reference with neither Id nor Name never matches, so a blank record cannot pick up an
        ' arbitrary candidate.
        Return Not String.IsNullOrWhiteSpace(reference.Name) AndAlso
            String.Equals(candidate.SourceKind, reference.SourceKind, StringComparison.OrdinalIgnoreCase) AndAlso
            (String.Equals(candidate.Name, reference.Name, StringComparison.OrdinalIgnoreCase) OrElse
             String.Equals(candidate.Name, reference.DisplayTitle, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The label a user sees: DisplayTitle when present, else Name, trimmed, and "" for Nothing;
    ''' name matching and summaries use it, so they stay consistent with what was displayed.
    ''' </summary>
    Private Shared Function BuildReferenceDisplayName(reference As ReportBuilderSavedExampleReference) As String
        If reference Is Nothing Then
            Return ""
        End If

        If Not String.IsNullOrWhiteSpace(reference.DisplayTitle) Then
            Return reference.DisplayTitle.Trim()
        End If

        Return If(reference.Name, "").Trim()
    End Function

    ''' <summary>
    ''' Resolves "2" or "2 and 4" style references by trying interpretations in a fixed order:
    ''' numbered categories when categories are on screen or the text says "category N"; numbered
    ''' examples when examples are on screen; "N" inside a category named in the text; categories by
    ''' heuristic; and finally the example list when no display kind is recorded. The first step
    ''' that yields anything wins.
    ''' </summary>
    Friend Function ResolveNumberedCandidates(context As ReportBuilderRequestContext,
                                               candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        ' Numbers come only from the ExtractReferenceNumbers callback; without one the list is
        ' empty and nothing resolves.
        Dim numbers = ExtractReferenceNumbers(context)
        If numbers.Count = 0 OrElse context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return resolved
        End If

        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).ToList()
        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return resolved
        End If

        ' Request and latest message are joined so that "category 2" in either one counts as an
        ' explicit category request.
        Dim normalizedScope As String = NormalizeSearchText(String.Join(" ", {If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, "")}))
        Dim explicitlyRequestsCategory As Boolean = ExplicitlyRequestsNumberedCategory(normalizedScope)
        ' An explicit "category N" overrides an example list on screen, which is why the example
        ' step below also checks explicitlyRequestsCategory.
        If IsCurrentDisplayCategoryList(builderContext) OrElse explicitlyRequestsCategory Then
            Dim visibleCategoryMatches = ResolveNumberedCategoryCandidates(builderContext, candidateList, numbers)
            If visibleCategoryMatches.Count > 0 Then
                Return visibleCategoryMatches
            End If
        End If

        If IsCurrentDisplayExampleList(builderContext) AndAlso Not explicitlyRequestsCategory Then
            Dim visibleExampleMatches = ResolveNumberedDisplayedExampleCandidates(builderContext, candidateList, numbers)
            If visibleExampleMatches.Count > 0 Then
                Return visibleExampleMatches
            End If
        End If

        ' Here a number is read inside a named category: with "sales 2" and a stored category
        ' "sale", it picks that category's second example.
        If Not explicitlyRequestsCategory Then
            Dim namedCategoryMatches = ResolveNumberedCandidatesFromNamedCategory(builderContext, candidateList, numbers, normalizedScope)
            If namedCategoryMatches.Count > 0 Then
                Return namedCategoryMatches
            End If
        End If

        ' Heuristic category-first is skipped while an example list is on screen, so a bare number
        ' there keeps meaning an example.
        Dim shouldResolveCategoryFirst As Boolean = ShouldResolveNumberedCategoryFirst(context, builderContext)
        If shouldResolveCategoryFirst AndAlso Not IsCurrentDisplayExampleList(builderContext) Then
            Dim categoryMatches = ResolveNumberedCategoryCandidates(builderContext, candidateList, numbers)
            If categoryMatches.Count > 0 Then
                Return categoryMatches
            End If
        End If

        ' Used only when no display kind was ever recorded; numbers are looked up in the example
        ' list in the order the user gave them.
        If String.IsNullOrWhiteSpace(If(builderContext.LastSavedExampleDisplayKind, "")) Then
            For Each number In numbers
                Dim reference = (If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)())).
                    FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.Number = number)
                If reference IsNot Nothing Then
                    Dim candidate = candidateList.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, reference))
                    If candidate IsNot Nothing Then
                        resolved.Add(candidate)
                    End If
                End If
            Next
        End If

        If resolved.Count = 0 AndAlso shouldResolveCategoryFirst AndAlso Not IsCurrentDisplayExampleList(builderContext) Then
            resolved.AddRange(ResolveNumberedCategoryCandidates(builderContext, candidateList, numbers))
        End If

        ' Final dedupe on SourceKind:Id:Name, so repeating a number does not return the same
        ' candidate twice.
        Return resolved.
            GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}:{If(item.Name, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Turns the model's declared SelectedExamples into candidates. A "knowledge:kind:id" entry is
    ''' resolved directly; when an example list is on screen, display names or "n: name" entries are
    ''' also matched against it. Results are deduped on SourceKind:Id.
    ''' </summary>
    Friend Function ResolveModelSelectedCandidates(context As ReportBuilderRequestContext,
                                                   candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return resolved
        End If

        ' Values are trimmed and deduplicated case-insensitively, so " Sales " and "sales" count
        ' once.
        Dim selectionValues = If(context.DeclaredEvidenceNeeds?.SelectedExamples, New List(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Select(Function(value) value.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        If selectionValues.Count = 0 Then
            Return resolved
        End If

        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).ToList()
        ' The structured pass needs no stored display and runs before the chat context is
        ' consulted.
        For Each selection In selectionValues
            Dim candidate = ResolveStructuredModelSelectedCandidate(selection, candidateList)
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        Next

        Dim builderContext As BuilderChatContext = Nothing
        ' Without an example list on screen only structured matches can be returned, and they
        ' return without logging.
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse
            builderContext Is Nothing OrElse
            Not IsCurrentDisplayExampleList(builderContext) Then
            Dim knowledgeResults = resolved.
                GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}", StringComparer.OrdinalIgnoreCase).
                Select(Function(group) group.First()).
                ToList()
            Return knowledgeResults
        End If

        ' Only displayed references with a positive number and an Id are eligible, the same set
        ' the log reports as validReferenceCount.
        Dim references = If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso reference.Number > 0 AndAlso Not String.IsNullOrWhiteSpace(reference.Id)).
            ToList()
        For Each selection In selectionValues
            Dim reference = ResolveExactModelSelectedReference(selection, references)
            If reference IsNot Nothing Then
                Dim candidate = candidateList.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, reference))
                If candidate IsNot Nothing Then
                    resolved.Add(candidate)
                End If
            End If
        Next

        ' Structured and label matches are merged here; the first occurrence of each SourceKind:Id
        ' wins, so structured matches come first.
        Dim exampleResults = resolved.
            GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
        ' Logs the raw selections, the number of eligible references and the resolved names for
        ' this chat.
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.saved_example_model_selection_resolved",
            New With {
                .selection = selectionValues,
                .validReferenceCount = references.Count,
                .resultCount = exampleResults.Count,
                .results = exampleResults.Select(Function(item) If(item.Name, "").Trim()).ToList()
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
        Return exampleResults
    End Function

    ''' <summary>
    ''' Parses "knowledge:&lt;kind&gt;:&lt;id&gt;", ignoring anything after the first "|". Exactly
    ''' three colon-separated parts are required, so "knowledge:K:7|label" resolves kind K with id
    ''' 7, while an id containing ":" fails.
    ''' </summary>
    Private Shared Function ResolveStructuredModelSelectedCandidate(selection As String,
                                                                    candidates As IEnumerable(Of SavedExampleQueryCandidate)) As SavedExampleQueryCandidate
        Dim normalized = If(selection, "").Split("|"c)(0).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return Nothing
        End If

        Dim parts = normalized.Split(":"c)
        ' The literal "knowledge" prefix is compared ignoring case; any other prefix returns
        ' Nothing.
        If parts.Length = 3 AndAlso String.Equals(parts(0), "knowledge", StringComparison.OrdinalIgnoreCase) Then
            Dim sourceKind = parts(1).Trim()
            Dim sourceId = parts(2).Trim()
            If Not String.IsNullOrWhiteSpace(sourceKind) AndAlso Not String.IsNullOrWhiteSpace(sourceId) Then
                Return If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
                    FirstOrDefault(Function(candidate)
                                       ' Candidate SourceKind and Id are trimmed before comparing,
                                       ' so stray spaces in stored data do not block a match.
                                       Return candidate IsNot Nothing AndAlso
                                           String.Equals(If(candidate.SourceKind, "").Trim(), sourceKind, StringComparison.OrdinalIgnoreCase) AndAlso
                                           String.Equals(If(candidate.Id, "").Trim(), sourceId, StringComparison.OrdinalIgnoreCase)
                                   End Function)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches a model selection to a displayed reference: first by exact display name, then as "n:
    ''' name" or "n. name", where the name must equal that reference's display name or be empty.
    ''' "2:" alone returns reference 2.
    ''' </summary>
    Private Shared Function ResolveExactModelSelectedReference(selection As String,
                                                               references As IEnumerable(Of ReportBuilderSavedExampleReference)) As ReportBuilderSavedExampleReference
        Dim normalizedSelection = If(selection, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSelection) Then
            Return Nothing
        End If

        Dim referenceList = If(references, Enumerable.Empty(Of ReportBuilderSavedExampleReference)()).ToList()
        Dim byExactLabel = referenceList.
            FirstOrDefault(Function(reference) String.Equals(normalizedSelection, BuildReferenceDisplayName(reference), StringComparison.OrdinalIgnoreCase))
        If byExactLabel IsNot Nothing Then
            Return byExactLabel
        End If

        ' A colon is searched first and a dot only when there is no usable colon; with "2. a:b"
        ' the colon wins, "2. a" fails to parse and Nothing is returned.
        Dim separatorIndex = normalizedSelection.IndexOf(":"c)
        If separatorIndex <= 0 Then
            separatorIndex = normalizedSelection.IndexOf("."c)
        End If
        ' An index of 0 means the text starts with the separator, which leaves no number to read.
        If separatorIndex <= 0 Then
            Return Nothing
        End If

        Dim selectedNumber = 0
        If Not Integer.TryParse(normalizedSelection.Substring(0, separatorIndex).Trim(), selectedNumber) Then
            Return Nothing
        End If

        Dim selectedReference = referenceList.
            FirstOrDefault(Function(reference) reference.Number = selectedNumber)
        If selectedReference Is Nothing Then
            Return Nothing
        End If

        Dim selectedLabel = normalizedSelection.Substring(separatorIndex + 1).Trim()
        If String.IsNullOrWhiteSpace(selectedLabel) Then
            Return selectedReference
        End If

        ' A number paired with a different name is rejected rather than trusted, so a mislabelled
        ' pick cannot select the wrong row.
        Return If(String.Equals(selectedLabel, BuildReferenceDisplayName(selectedReference), StringComparison.OrdinalIgnoreCase),
                  selectedReference,
                  Nothing)
    End Function

    ''' <summary>
    ''' Resolves a retrieval request for one stored item by its name, a partial name or "that one".
    ''' It returns nothing when the request names several items at once or several items match.
    ''' </summary>
    Friend Function ResolveActiveSelectionCandidates(context As ReportBuilderRequestContext,
                                                      candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        ' Retrieve mode bypasses both the active-selection gate and the verb check below.
        Dim hasRetrievalContract = String.Equals(If(context.SavedExampleMode, "").Trim(), "retrieve", StringComparison.OrdinalIgnoreCase)
        If Not hasRetrievalContract AndAlso Not HasActiveSelectionContext(context) Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            ToList()
        If candidateList.Count = 0 Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        ' The request is normalized like category labels, so candidate names compare token for
        ' token.
        Dim requestText = NormalizeActiveSelectionText(String.Join(" ", {If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, "")}))
        If String.IsNullOrWhiteSpace(requestText) OrElse (Not hasRetrievalContract AndAlso Not IsSelectionRetrievalRequest(requestText)) Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        ' The displayed example list, or the last retrieved example, comes first; a category
        ' holding exactly one example is the fallback.
        Dim storedCandidates = ResolveStoredActiveSelectionCandidates(context, candidateList)
        If storedCandidates.Count = 0 Then
            storedCandidates = ResolveStoredCategorySelectionCandidates(context, candidateList, requestText)
        End If
        If storedCandidates.Count = 0 Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        ' A candidate's whole normalized name must appear as a phrase in the request, so "run
        ' monthly total" matches the name "Monthly Totals".
        Dim namedMatches = storedCandidates.
            Where(Function(candidate)
                      Dim candidateName = NormalizeActiveSelectionText(If(candidate?.Name, ""))
                      Return Not String.IsNullOrWhiteSpace(candidateName) AndAlso
                          ContainsCategoryPhrase(requestText, candidateName)
                  End Function).
            ToList()
        ' Exactly one full-name hit wins; several hits fall through to partial matching instead of
        ' returning all of them.
        If namedMatches.Count = 1 Then
            Return namedMatches
        End If

        Dim partialNameMatches = ResolvePartialNameSelectionMatches(requestText, storedCandidates)
        If partialNameMatches.Count = 1 Then
            Return partialNameMatches
        End If

        ' "Show all of them" style requests do not narrow to a single item here, and
        ' ResolveCollectiveCandidates handles them separately.
        If IsBroadCollectiveSelectionRequest(requestText) Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        ' With one stored item, "use that" is enough to select it.
        If storedCandidates.Count = 1 AndAlso IsImplicitSingleReferenceRequest(context) Then
            Return storedCandidates
        End If

        Return New List(Of SavedExampleQueryCandidate)()
    End Function

    ''' <summary>
    ''' Scores each candidate by shared name tokens. The request needs at least two non-filler
    ''' tokens, a candidate needs at least two in common, and only a unique top scorer is returned.
    ''' For example, "pull monthly revenue summary" gives {monthly, revenue, summary}, and "Monthly
    ''' Revenue by Region" shares 2.
    ''' </summary>
    Private Function ResolvePartialNameSelectionMatches(requestText As String,
                                                        candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim requestTokens = ExtractSelectionNameTokens(requestText)
        If requestTokens.Count < 2 Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        Dim scoredMatches = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            Select(Function(candidate)
                       Dim candidateTokens = ExtractCandidateNameTokens(If(candidate.Name, ""))
                       Dim matchingTokenCount = candidateTokens.Where(Function(token) requestTokens.Contains(token)).Count()
                       Return New With {.Candidate = candidate, .MatchingTokenCount = matchingTokenCount}
                   End Function).
            Where(Function(item) item.MatchingTokenCount >= 2).
            OrderByDescending(Function(item) item.MatchingTokenCount).
            ToList()

        If scoredMatches.Count = 0 Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        ' The list is sorted descending, so the first item holds the best score; ties at that
        ' score return nothing.
        Dim topScore = scoredMatches(0).MatchingTokenCount
        Dim topMatches = scoredMatches.
            Where(Function(item) item.MatchingTokenCount = topScore).
            Select(Function(item) item.Candidate).
            GroupBy(Function(candidate) $"{If(candidate.SourceKind, "").Trim()}:{If(candidate.Id, "").Trim()}:{If(candidate.Name, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
        Return If(topMatches.Count = 1, topMatches, New List(Of SavedExampleQueryCandidate)())
    End Function

    ''' <summary>
    ''' Filler words are removed after each token is singularized, so only name-bearing words are
    ''' left to score.
    ''' </summary>
    Private Function ExtractSelectionNameTokens(value As String) As HashSet(Of String)
        Dim ignoredWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "category", "choose", "example", "examples", "get", "grab", "load", "look", "one",
            "open", "option", "pattern", "pull", "query", "report", "retrieve", "review",
            "select", "show", "take", "that", "the", "this", "use", "ref", "reference", "referencing"
        }

        ' Tokens are runs of two or more ASCII letters, digits or underscores; single letters and
        ' other characters only separate them.
        Return New HashSet(Of String)(
            System.Text.RegularExpressions.Regex.Matches(NormalizeCategoryLabel(value), "\b[A-Za-z0-9_]{2,}\b").
                Cast(Of System.Text.RegularExpressions.Match)().
                Select(Function(match) NormalizeCategoryToken(match.Value)).
                Where(Function(token) Not String.IsNullOrWhiteSpace(token) AndAlso Not ignoredWords.Contains(token)),
            StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Same tokenizing as the request side but with no filler list, so every word of the candidate
    ''' name can score.
    ''' </summary>
    Private Function ExtractCandidateNameTokens(value As String) As HashSet(Of String)
        Return New HashSet(Of String)(
            System.Text.RegularExpressions.Regex.Matches(NormalizeCategoryLabel(value), "\b[A-Za-z0-9_]{2,}\b").
                Cast(Of System.Text.RegularExpressions.Match)().
                Select(Function(match) NormalizeCategoryToken(match.Value)).
                Where(Function(token) Not String.IsNullOrWhiteSpace(token)),
            StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the candidates behind every positively numbered stored example in number order,
    ''' regardless of which display is current; when none match, it falls back to the last retrieved
    ''' example by SourceKind and Name.
    ''' </summary>
    Private Function ResolveStoredActiveSelectionCandidates(context As ReportBuilderRequestContext,
                                                            candidates As IList(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If context Is Nothing OrElse candidates Is Nothing Then
            Return resolved
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return resolved
        End If

        For Each reference In (If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)())).
            Where(Function(item) item IsNot Nothing AndAlso item.Number > 0).
            OrderBy(Function(item) item.Number)

            Dim candidate = candidates.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, reference))
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        Next

        ' The fallback is tried only when the list produced nothing and both last-retrieved fields
        ' are set.
        If resolved.Count = 0 AndAlso
            Not String.IsNullOrWhiteSpace(builderContext.LastRetrievedSavedExampleSourceKind) AndAlso
            Not String.IsNullOrWhiteSpace(builderContext.LastRetrievedSavedExampleName) Then
            Dim candidate = candidates.FirstOrDefault(Function(item)
                                                          Return item IsNot Nothing AndAlso
                                                              String.Equals(If(item.SourceKind, "").Trim(), builderContext.LastRetrievedSavedExampleSourceKind.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                                                              String.Equals(If(item.Name, "").Trim(), builderContext.LastRetrievedSavedExampleName.Trim(), StringComparison.OrdinalIgnoreCase)
                                                      End Function)
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        End If

        ' Dedupe on SourceKind:Id keeps the first, lowest-numbered candidate of each pair.
        Return resolved.
            GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Picks one stored category that the request names, in either direction, or the only stored
    ''' category when the request reads as "that one". It succeeds only if that category holds
    ''' exactly one example with an Id, and then returns that example's candidate.
    ''' </summary>
    Private Function ResolveStoredCategorySelectionCandidates(context As ReportBuilderRequestContext,
                                                              candidates As IList(Of SavedExampleQueryCandidate),
                                                              requestText As String) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If context Is Nothing OrElse candidates Is Nothing Then
            Return resolved
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return resolved
        End If

        Dim categories = If(builderContext.LastSavedExampleCategoryReferences, New List(Of ReportBuilderSavedExampleCategoryReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso reference.CandidateReferences IsNot Nothing AndAlso reference.CandidateReferences.Count > 0).
            ToList()
        If categories.Count = 0 Then
            Return resolved
        End If

        Dim matches = categories.
            Where(Function(reference)
                      Dim normalizedLabel = If(reference.NormalizedLabel, "").Trim()
                      If String.IsNullOrWhiteSpace(normalizedLabel) Then
                          normalizedLabel = NormalizeCategoryLabel(reference.Label)
                      End If

                      Return Not String.IsNullOrWhiteSpace(normalizedLabel) AndAlso
                          (ContainsCategoryPhrase(requestText, normalizedLabel) OrElse
                           ContainsCategoryPhrase(normalizedLabel, requestText))
                  End Function).
            ToList()
        ' The single-category shortcut applies only when no label matched, so an explicit name
        ' always takes priority.
        If matches.Count = 0 AndAlso categories.Count = 1 AndAlso IsImplicitSingleReferenceRequest(context) Then
            matches.Add(categories(0))
        End If
        If matches.Count <> 1 Then
            Return resolved
        End If

        Dim references = If(matches(0).CandidateReferences, New List(Of ReportBuilderSavedExampleReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reference.Id)).
            ToList()
        ' A category with several examples cannot stand for a single selection, so it yields
        ' nothing here.
        If references.Count <> 1 Then
            Return resolved
        End If

        Dim candidate = candidates.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, references(0)))
        If candidate IsNot Nothing Then
            resolved.Add(candidate)
        End If

        Return resolved
    End Function

    ''' <summary>
    ''' Decides whether a bare number should be read as a category number. A category list on screen
    ''' says yes; a stored numbered example list says no unless the text says "category N";
    ''' otherwise any grouping word such as "group" or "sections" says yes. Without stored
    ''' categories the answer is always no.
    ''' </summary>
    Private Function ShouldResolveNumberedCategoryFirst(context As ReportBuilderRequestContext, builderContext As BuilderChatContext) As Boolean
        If context Is Nothing OrElse builderContext Is Nothing OrElse
            builderContext.LastSavedExampleCategoryReferences Is Nothing OrElse
            builderContext.LastSavedExampleCategoryReferences.Count = 0 Then
            Return False
        End If

        Dim normalizedScope = NormalizeSearchText(String.Join(" ", {If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, "")}))
        If IsCurrentDisplayCategoryList(builderContext) Then
            Return True
        End If

        ' A numbered example list outweighs a vague grouping word, so "2 in that section" stays an
        ' example number.
        If builderContext.LastSavedExampleReferences IsNot Nothing AndAlso
            builderContext.LastSavedExampleReferences.Any(Function(reference) reference IsNot Nothing AndAlso reference.Number > 0) AndAlso
            Not ExplicitlyRequestsNumberedCategory(normalizedScope) Then
            Return False
        End If

        If ExplicitlyRequestsNumberedCategory(normalizedScope) Then
            Return True
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
            normalizedScope,
            "\b(?:area|areas|category|categories|group|groups|section|sections|bucket|buckets)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Recognises "category 2", "group #3", "sections number four" and "number category 5"; digits
    ''' run 1 to 99 and words one to ten.
    ''' </summary>
    Private Shared Function ExplicitlyRequestsNumberedCategory(requestText As String) As Boolean
        Dim normalized = If(requestText, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        Const namedNumberPattern As String =
            "(?:\d{1,2}|one|two|three|four|five|six|seven|eight|nine|ten)"
        Const categoryNamePattern As String =
            "(?:area|areas|category|categories|group|groups|section|sections|bucket|buckets)"
        Return System.Text.RegularExpressions.Regex.IsMatch(
            normalized,
            $"\b{categoryNamePattern}\b\s*(?:number|#)?\s*{namedNumberPattern}\b|\bnumber\s+{categoryNamePattern}\b\s*{namedNumberPattern}\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Checks that the last display was an example list, with "examples" compared trimmed and
    ''' ignoring case.
    ''' </summary>
    Private Shared Function IsCurrentDisplayExampleList(builderContext As BuilderChatContext) As Boolean
        Return builderContext IsNot Nothing AndAlso
            String.Equals(If(builderContext.LastSavedExampleDisplayKind, "").Trim(), "examples", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Category counterpart of IsCurrentDisplayExampleList, keyed on "categories".
    ''' </summary>
    Private Shared Function IsCurrentDisplayCategoryList(builderContext As BuilderChatContext) As Boolean
        Return builderContext IsNot Nothing AndAlso
            String.Equals(If(builderContext.LastSavedExampleDisplayKind, "").Trim(), "categories", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Maps each distinct number to the displayed example carrying it, in the order the numbers
    ''' were given; numbers with no row are skipped.
    ''' </summary>
    Private Function ResolveNumberedDisplayedExampleCandidates(builderContext As BuilderChatContext,
                                                               candidates As IList(Of SavedExampleQueryCandidate),
                                                               numbers As IEnumerable(Of Integer)) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If builderContext Is Nothing OrElse candidates Is Nothing OrElse numbers Is Nothing Then
            Return resolved
        End If

        Dim visibleReferences = If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso reference.Number > 0).
            ToList()
        If visibleReferences.Count = 0 Then
            Return resolved
        End If

        For Each number In numbers.Distinct()
            Dim visibleReference = visibleReferences.FirstOrDefault(Function(reference) reference.Number = number)
            If visibleReference Is Nothing Then
                Continue For
            End If

            Dim candidate = candidates.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, visibleReference))
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        Next

        Return resolved.
            GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Reads numbers inside the one category whose label appears in the request; the numbers index
    ''' that category's own 1..n example list, not the top-level list. requestText is
    ''' NormalizeSearchText output, so the label's singularized form must appear in it as a phrase.
    ''' </summary>
    Private Function ResolveNumberedCandidatesFromNamedCategory(builderContext As BuilderChatContext,
                                                                candidates As IList(Of SavedExampleQueryCandidate),
                                                                numbers As IEnumerable(Of Integer),
                                                                requestText As String) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If builderContext Is Nothing OrElse candidates Is Nothing OrElse numbers Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) Then
            Return resolved
        End If

        Dim categories = If(builderContext.LastSavedExampleCategoryReferences, New List(Of ReportBuilderSavedExampleCategoryReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso
                Not String.IsNullOrWhiteSpace(reference.Label) AndAlso
                reference.CandidateReferences IsNot Nothing AndAlso reference.CandidateReferences.Count > 0).
            ToList()
        If categories.Count = 0 Then
            Return resolved
        End If

        Dim matches = categories.
            Where(Function(reference)
                      Dim normalizedLabel = If(reference.NormalizedLabel, "").Trim()
                      If String.IsNullOrWhiteSpace(normalizedLabel) Then
                          normalizedLabel = NormalizeCategoryLabel(reference.Label)
                      End If

                      Return Not String.IsNullOrWhiteSpace(normalizedLabel) AndAlso
                          ContainsCategoryPhrase(requestText, normalizedLabel)
                  End Function).
            ToList()
        ' Zero or several named categories leave nothing to index into.
        If matches.Count <> 1 Then
            Return resolved
        End If

        For Each number In numbers.Distinct()
            Dim categoryReference = matches(0).CandidateReferences.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.Number = number)
            If categoryReference Is Nothing Then
                Continue For
            End If

            Dim candidate = candidates.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, categoryReference))
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        Next

        Return resolved.
            GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Each distinct number picks a whole category, and all of that category's examples found among
    ''' candidates are appended, so "2 and 3" unions two categories.
    ''' </summary>
    Private Function ResolveNumberedCategoryCandidates(builderContext As BuilderChatContext,
                                                       candidates As IList(Of SavedExampleQueryCandidate),
                                                       numbers As IEnumerable(Of Integer)) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If builderContext Is Nothing OrElse candidates Is Nothing OrElse numbers Is Nothing Then
            Return resolved
        End If

        Dim categories = If(builderContext.LastSavedExampleCategoryReferences, New List(Of ReportBuilderSavedExampleCategoryReference)()).
            Where(Function(reference) reference IsNot Nothing AndAlso reference.Number > 0).
            ToList()
        If categories.Count = 0 Then
            Return resolved
        End If

        For Each number In numbers.Distinct()
            Dim categoryReference = categories.FirstOrDefault(Function(reference) reference.Number = number)
            If categoryReference Is Nothing Then
                Continue For
            End If

            For Each reference In If(categoryReference.CandidateReferences, New List(Of ReportBuilderSavedExampleReference)())
                Dim candidate = candidates.FirstOrDefault(Function(item) IsSavedExampleReferenceMatch(item, reference))
                If candidate IsNot Nothing Then
                    resolved.Add(candidate)
                End If
            Next
        Next

        Return resolved.
            GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}:{If(item.Name, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Handles "both", "all", "those", "these" or "them" by returning the displayed examples: the
    ''' first two for "both", the first three for "three matches", otherwise all of them, in number
    ''' order.
    ''' </summary>
    Friend Function ResolveCollectiveCandidates(context As ReportBuilderRequestContext,
                                                candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return resolved
        End If

        Dim requestText = NormalizeSearchText(String.Join(" ", {If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, "")}))
        ' Without one of these collective phrases, nothing is returned, so a plain request never
        ' resolves to the whole list.
        If Not System.Text.RegularExpressions.Regex.IsMatch(
            requestText,
            "\b(?:both|all|those|these|them)\b|\b(?:three|3)\s+(?:ambiguous\s+)?matches\b|\bcurrent\s+response\s+only\s+shows\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            Return resolved
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return resolved
        End If

        Dim references = If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)()).
            Where(Function(item) item IsNot Nothing AndAlso item.Number > 0 AndAlso Not String.IsNullOrWhiteSpace(item.Id)).
            OrderBy(Function(item) item.Number).
            ToList()
        If references.Count = 0 Then
            Return resolved
        End If

        ' "both" is checked first, so "both of the three matches" takes two.
        If System.Text.RegularExpressions.Regex.IsMatch(requestText, "\bboth\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            references = references.Take(2).ToList()
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(requestText, "\b(?:three|3)\s+(?:ambiguous\s+)?matches\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            references = references.Take(3).ToList()
        End If

        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).ToList()
        ' Matching here is SourceKind plus Id only, since the references were already filtered to
        ' those with an Id.
        For Each reference In references
            Dim candidate = candidateList.FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                                                   String.Equals(item.SourceKind, reference.SourceKind, StringComparison.OrdinalIgnoreCase) AndAlso
                                                   String.Equals(item.Id, reference.Id, StringComparison.OrdinalIgnoreCase))
            If candidate IsNot Nothing Then
                resolved.Add(candidate)
            End If
        Next

        Return resolved.
            GroupBy(Function(item) $"{If(item.SourceKind, "").Trim()}:{If(item.Id, "").Trim()}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' When the request reads as "that one" and exactly one stored example has an Id, returns its
    ''' candidate; two or more stored examples resolve to nothing.
    ''' </summary>
    Friend Function ResolveImplicitSingleCandidates(context As ReportBuilderRequestContext,
                                                    candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim resolved As New List(Of SavedExampleQueryCandidate)()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse Not IsImplicitSingleReferenceRequest(context) Then
            Return resolved
        End If

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then
            Return resolved
        End If

        Dim references = If(builderContext.LastSavedExampleReferences, New List(Of ReportBuilderSavedExampleReference)()).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Id)).
            ToList()
        If references.Count <> 1 Then
            Return resolved
        End If

        Dim reference = references(0)
        Dim candidate = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                              String.Equals(item.SourceKind, reference.SourceKind, StringComparison.OrdinalIgnoreCase) AndAlso
                              String.Equals(item.Id, reference.Id, StringComparison.OrdinalIgnoreCase))
        If candidate IsNot Nothing Then
            resolved.Add(candidate)
        End If

        Return resolved
    End Function

    ''' <summary>
    ''' Treats the latest message as pointing at a single item when the disposition is run_existing,
    ''' or when it pairs a verb with an object word, as in "use that" or "show it"; "use" alone is
    ''' not enough.
    ''' </summary>
    Private Function IsImplicitSingleReferenceRequest(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If

        ' Only the latest message is read, so an older effective request cannot make "that one"
        ' true.
        Dim normalizedScope = NormalizeSearchText(If(context.LatestUserMessage, ""))
        If String.IsNullOrWhiteSpace(normalizedScope) Then
            Return False
        End If

        If String.Equals(If(context.SavedExampleDisposition, "").Trim(), "run_existing", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
            normalizedScope,
            "\b(?:grab|pull|take|use|show|select|review|open|load|get|run|execute)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase) AndAlso System.Text.RegularExpressions.Regex.IsMatch(
            normalizedScope,
            "\b(?:this|that|it|one|query|example|report)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Any "#" counts as an explicit selection, as do mentions of examples, saved or stored
    ''' queries, or "option".
    ''' </summary>
    Private Shared Function ExplicitlyMentionsSelection(value As String) As Boolean
        Dim normalized = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
            normalized,
            "\b(?:saved\s+)?(?:example|examples|saved\s+quer(?:y|ies)|stored\s+quer(?:y|ies)|option)\b|#",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Request text and candidate names share NormalizeCategoryLabel so that their phrases compare
    ''' on the same tokens.
    ''' </summary>
    Private Function NormalizeActiveSelectionText(value As String) As String
        Return NormalizeCategoryLabel(value)
    End Function

    ''' <summary>
    ''' A request counts as retrieval if it has an action verb or a naming word such as "named" or
    ''' "number".
    ''' </summary>
    Private Shared Function IsSelectionRetrievalRequest(value As String) As Boolean
        Dim normalized = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
            normalized,
            "\b(?:choose|do|execute|get|grab|load|open|pick|pull|retrieve|review|run|select|show|take|use)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse
            System.Text.RegularExpressions.Regex.IsMatch(
                normalized,
                "\b(?:name|named|called|title|option|number)\b",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' True for "show all", "run both of them" and the like, but false once a naming word appears,
    ''' as in "show all the one called Sales".
    ''' </summary>
    Private Shared Function IsBroadCollectiveSelectionRequest(value As String) As Boolean
        Dim normalized = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
            normalized,
            "\b(?:all|both|every|everything|them|these|those)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase) AndAlso
            Not System.Text.RegularExpressions.Regex.IsMatch(
                normalized,
                "\b(?:called|name|named|number|one|option|specific|title)\b",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Without a callback the text is only trimmed, with Nothing becoming "", so label
    ''' normalization then relies solely on the tokenizing in NormalizeCategoryLabel.
    ''' </summary>
    Private Function NormalizeSearchText(value As String) As String
        Return If(_callbacks.NormalizeSearchText Is Nothing, If(value, "").Trim(), _callbacks.NormalizeSearchText.Invoke(value))
    End Function

    ''' <summary>
    ''' Whole-phrase containment: the text is padded with spaces, the phrase is escaped, and
    ''' whitespace or the string ends must surround it. "sale" is found in "show sale report" but
    ''' not in "wholesale".
    ''' </summary>
    Private Shared Function ContainsCategoryPhrase(text As String, phrase As String) As Boolean
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(phrase) Then
            Return False
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
            $" {text.Trim()} ",
            $"(?:^|\s){System.Text.RegularExpressions.Regex.Escape(phrase.Trim())}(?:\s|$)",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Reduces text to space-joined singularized tokens of two or more ASCII word characters.
    ''' "Sales &amp; Inventories!" becomes "sale inventory", and "A-Z" becomes "".
    ''' </summary>
    Private Function NormalizeCategoryLabel(value As String) As String
        Dim tokens = System.Text.RegularExpressions.Regex.Matches(If(NormalizeSearchText(value), ""), "\b[A-Za-z0-9_]{2,}\b").
            Cast(Of System.Text.RegularExpressions.Match)().
            Select(Function(match) NormalizeCategoryToken(match.Value)).
            Where(Function(token) Not String.IsNullOrWhiteSpace(token))
        Return String.Join(" ", tokens)
    End Function

    ''' <summary>
    ''' Lower-cases a token, then singularizes words longer than four letters: "categories" gives
    ''' "category", "sales" gives "sale", while "class", "status" and "bus" are kept. "others" is
    ''' mapped to "other" first.
    ''' </summary>
    Private Shared Function NormalizeCategoryToken(value As String) As String
        Dim normalized = If(value, "").Trim().ToLowerInvariant()
        If normalized = "others" Then
            normalized = "other"
        End If

        If normalized.Length > 4 AndAlso normalized.EndsWith("ies", StringComparison.OrdinalIgnoreCase) Then
            normalized = normalized.Substring(0, normalized.Length - 3) & "y"
        ElseIf normalized.Length > 4 AndAlso
            normalized.EndsWith("s", StringComparison.OrdinalIgnoreCase) AndAlso
            Not normalized.EndsWith("ss", StringComparison.OrdinalIgnoreCase) AndAlso
            Not normalized.EndsWith("status", StringComparison.OrdinalIgnoreCase) Then
            normalized = normalized.Substring(0, normalized.Length - 1)
        End If

        Return normalized
    End Function

    Private Function ContainsNormalizedPhrase(text As String, phrase As String) As Boolean
        Return If(_callbacks.ContainsNormalizedPhrase Is Nothing, NormalizeSearchText(text).Contains(NormalizeSearchText(phrase)), _callbacks.ContainsNormalizedPhrase.Invoke(text, phrase))
    End Function

    ''' <summary>
    ''' Without the callback the list is empty, so ResolveNumberedCandidates returns nothing.
    ''' </summary>
    Private Function ExtractReferenceNumbers(context As ReportBuilderRequestContext) As List(Of Integer)
        Return If(_callbacks.ExtractReferenceNumbers Is Nothing, New List(Of Integer)(), _callbacks.ExtractReferenceNumbers.Invoke(context))
    End Function
End Class
