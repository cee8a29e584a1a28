' Turns a connection's saved knowledge profile and its schema catalog into searchable retrieval
' entries, then rebuilds a learned vocabulary of token-to-token links and reports whether the
' result differs from the previous index. Build drives the pipeline in a fixed order. BuildEntries
' makes entries for guidance text, eligible join rules, example reports, saved queries, repair
' lessons, memories, schema tables and schema columns. NormalizeIndexEntries merges entries that
' share a category and source id, BuildLearnedVocabulary accumulates weighted links from schema
' descriptions, entry text and earlier validated matches, and ApplyLearnedTokensToEntries stores
' expanded weighted tokens on each entry. Old embedding vectors are carried over only where an
' entry's SHA-256 source signature and the embedding model still match. When a progress sink is
' given, each stage reports on steps 7 to 14 of an 18-step worklist.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

' Shared local retrieval-index builder that converts saved knowledge and rebuildable schema metadata into embedding-ready semantic documents.
Friend NotInheritable Class KnowledgeRetrievalIndexBuilder

    ''' <summary>
    ''' Collapses every run of characters other than letters, digits and underscore into one space;
    ''' NormalizeText relies on it, so "Orders.Total-Amount" becomes "orders total amount" after
    ''' lowercasing.
    ''' </summary>
    Private Shared ReadOnly NonWordPattern As New Regex("[^A-Za-z0-9_]+", RegexOptions.Compiled)
    ''' <summary>
    ''' Matches identifier-like words of at least three characters that start with a letter, such as
    ''' "CustomerId" or "order_total"; a two-letter word such as "id" on its own never matches.
    ''' </summary>
    Private Shared ReadOnly IdentifierPattern As New Regex("\b[A-Za-z][A-Za-z0-9_]{2,}\b", RegexOptions.Compiled)
    ''' <summary>
    ''' Captures the object name after FROM or JOIN with its dots and brackets, so "FROM
    ''' [dbo].[Orders] o" yields "[dbo].[Orders]", which NormalizeToken later turns into "dbo
    ''' orders".
    ''' </summary>
    Private Shared ReadOnly SqlTablePattern As New Regex("\b(?:FROM|JOIN)\s+([A-Za-z0-9_\.\[\]]+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' The calendar, grouping, output and measure patterns match whole words only and ignore case;
    ''' their lowercased matches fill an entry's DateTokens, GroupingTokens and MeasureTokens, while
    ''' OutputTokenPattern only serves as the fallback test in ExtractOutputKinds.
    ''' </summary>
    Private Shared ReadOnly CalendarTokenPattern As New Regex("\b(?:date|day|week|month|quarter|year|period|daily|weekly|monthly|quarterly|annually|annual|between|before|after)\b", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly GroupingTokenPattern As New Regex("\b(?:group|grouping|grouped|summary|summarize|summarized|aggregate|aggregated|detail|detailed|rollup|totals?)\b", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly OutputTokenPattern As New Regex("\b(?:visual|visualize|visualization|chart|graph|dashboard|finished report|designer|expression|formula|layout|summary|detail)\b", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Besides filling MeasureTokens, this pattern decides which words ExtractDimensionTokens
    ''' removes, so a word added here stops counting as a dimension.
    ''' </summary>
    Private Shared ReadOnly MeasureTokenPattern As New Regex("\b(?:count|sum|avg|average|min|max|total|totals|amount|balance|fee|fees|commission|commissions|payout|payment|payments|hours|hourly)\b", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Zero-width split point between a lowercase letter or digit and a following uppercase letter,
    ''' so "CustomerOrderId" splits into Customer, Order and Id, while an all-caps run such as
    ''' "XMLData" stays whole.
    ''' </summary>
    Private Shared ReadOnly CamelCaseBoundaryPattern As New Regex("(?<=[a-z0-9])(?=[A-Z])", RegexOptions.Compiled)
    ''' <summary>
    ''' Set only by the catalog constructor; when True, BuildEntries and LoadSchemaSignals both read
    ''' capturedCatalog, even when it is Nothing, instead of loading a catalog themselves.
    ''' </summary>
    Private ReadOnly useCapturedCatalog As Boolean
    Private ReadOnly capturedCatalog As ReportBuilderSchemaCatalog

    ''' <summary>
    ''' In this mode BuildEntries creates a ConnectionKnowledgeStore to load the catalog, and
    ''' LoadSchemaSignals asks ReportBuilderSchemaContextService for its own catalog.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Pins one schema catalog for the lifetime of this instance, so entries and learned links come
    ''' from the same snapshot and no store or schema context service is created.
    ''' </summary>
    Friend Sub New(ByVal catalog As ReportBuilderSchemaCatalog)
        useCapturedCatalog = True
        capturedCatalog = catalog
    End Sub

    ' Build a refreshed rebuildable retrieval index while preserving vectors for unchanged entries and preserving validated learned vocabulary links.
    Public Function Build(ByVal connectionName As String, ByVal embeddingModel As String, ByVal profile As ConnectionKnowledgeProfile, ByVal existingIndex As KnowledgeRetrievalIndex, Optional ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As KnowledgeRetrievalIndexBuildResult
        ' The trimmed name and model are used for the refreshed index header, for comparing
        ' against the existing index, and for the per-entry embedding model check below.
        Dim normalizedConnectionName = (If(connectionName, "")).Trim()
        Dim normalizedEmbeddingModel = (If(embeddingModel, "")).Trim()
        ReportRetrievalIndexBuildProgress(progress, 0, 0, "Loading existing retrieval index.", "retrieval entries", 7, "Loading retrieval index")
        Dim existingEntries As New Dictionary(Of String, KnowledgeRetrievalIndexEntry)(StringComparer.OrdinalIgnoreCase)
        ' The index counts as changed from the start when there is no previous index, its version
        ' is not 7 (the version written below), or its connection name or embedding model differ
        ' ignoring case. Later checks only ever set this flag to True and never clear it.
        Dim structuralChangeDetected = existingIndex Is Nothing OrElse existingIndex.Version <> 7 OrElse Not String.Equals(If(existingIndex?.ConnectionName, ""), normalizedConnectionName, StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(If(existingIndex?.EmbeddingModel, ""), normalizedEmbeddingModel, StringComparison.OrdinalIgnoreCase)
        If existingIndex IsNot Nothing AndAlso existingIndex.Entries IsNot Nothing Then
            Dim existingCount As Integer = 0
            ReportRetrievalIndexBuildProgress(progress, existingCount, existingIndex.Entries.Count, "Reading existing retrieval index entries.", "retrieval entries", 7, "Loading retrieval index")
            ' Old entries are keyed by BuildEntryKey, so if two old entries share a category and
            ' source id ignoring case, only the last one read is kept for matching.
            For Each existingEntry In existingIndex.Entries.Where(Function(item) item IsNot Nothing)
                existingCount += 1
                existingEntries(BuildEntryKey(existingEntry.Category, existingEntry.SourceId)) = existingEntry
                ' Progress is reported every 500 entries and on the last entry, so large indexes
                ' do not flood the progress sink.
                If existingCount = existingIndex.Entries.Count OrElse existingCount Mod 500 = 0 Then
                    ReportRetrievalIndexBuildProgress(progress, existingCount, existingIndex.Entries.Count, "Reading existing retrieval index entries.", "retrieval entries", 7, "Loading retrieval index")
                End If
            Next
        End If
        ' The refreshed index is stamped with version 7 and the current time; its Entries receive
        ' only what the loop below adds.
        Dim refreshedIndex As New KnowledgeRetrievalIndex() With {
            .Version = 7,
            .ConnectionName = normalizedConnectionName,
            .EmbeddingModel = normalizedEmbeddingModel,
            .UpdatedAtUtc = DateTime.UtcNow
        }
        ' Order matters: entries are built, then de-duplicated, then the learned vocabulary is
        ' derived from the de-duplicated set, then learned tokens are applied, and only then are
        ' embeddings carried over. BuildLearnedVocabulary needs unique keys because it indexes
        ' entries with ToDictionary, which throws on a repeated key.
        Dim builtEntries = Me.BuildEntries(normalizedConnectionName, profile, progress)
        ReportRetrievalIndexBuildProgress(progress, builtEntries.Count, builtEntries.Count, $"Normalizing {builtEntries.Count:N0} retrieval entr{If(builtEntries.Count = 1, "y", "ies")}.", "retrieval entries", 9, "Normalizing retrieval entries")
        Dim normalizedBuiltEntries = KnowledgeRetrievalIndexBuilder.NormalizeIndexEntries(builtEntries)
        ReportRetrievalIndexBuildProgress(progress, normalizedBuiltEntries.Count, normalizedBuiltEntries.Count, $"Normalized retrieval index contains {normalizedBuiltEntries.Count:N0} entr{If(normalizedBuiltEntries.Count = 1, "y", "ies")}.", "retrieval entries", 9, "Normalizing retrieval entries")
        ' A lower count after normalization means two or more built entries shared a category and
        ' source id and were merged, which is treated as a structural change.
        If builtEntries.Count <> normalizedBuiltEntries.Count Then
            structuralChangeDetected = True
        End If
        ReportRetrievalIndexBuildProgress(progress, normalizedBuiltEntries.Count, normalizedBuiltEntries.Count, $"Building learned vocabulary for {normalizedBuiltEntries.Count:N0} retrieval entr{If(normalizedBuiltEntries.Count = 1, "y", "ies")}.", "retrieval entries", 10, "Building learned vocabulary")
        ' Passing the existing index lets previously validated matches carry into the new
        ' vocabulary, limited to those whose entry still exists after this build.
        Dim learnedVocabulary As KnowledgeRetrievalLearnedVocabulary = Me.BuildLearnedVocabulary(normalizedConnectionName, profile, normalizedBuiltEntries, existingIndex, progress)
        refreshedIndex.LearnedVocabulary = learnedVocabulary
        ' Learned tokens are written after each entry's SourceSignature was computed, and
        ' ComputeSignature leaves them out, so a vocabulary change alone does not block embedding
        ' reuse; it is caught by the vocabulary signature comparison further down.
        KnowledgeRetrievalIndexBuilder.ApplyLearnedTokensToEntries(normalizedBuiltEntries, learnedVocabulary, progress)
        Dim preparedCount As Integer = 0
        ' Every normalized entry is added to the refreshed index whether or not its old embedding
        ' could be reused.
        For Each normalizedEntry In normalizedBuiltEntries
            preparedCount += 1
            Dim key = KnowledgeRetrievalIndexBuilder.BuildEntryKey(normalizedEntry.Category, normalizedEntry.SourceId)
            Dim existingEntry As KnowledgeRetrievalIndexEntry = Nothing
            If existingEntries.TryGetValue(key, existingEntry) Then
                ' An old vector is reused only when three things hold: the stored SourceSignature
                ' equals the new one, the stored model equals the requested model ignoring case,
                ' and the signature the vector was computed from also equals the new one. Any
                ' mismatch skips the copy and marks the index dirty so the caller can re-embed.
                If String.Equals(existingEntry.SourceSignature, normalizedEntry.SourceSignature, StringComparison.Ordinal) AndAlso String.Equals(existingEntry.EmbeddingModel, normalizedEmbeddingModel, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(existingEntry.EmbeddingSourceSignature, normalizedEntry.SourceSignature, StringComparison.Ordinal) Then
                    ' The vector is copied into a new list so the refreshed entry does not share a
                    ' list object with the old index; a missing old vector becomes an empty list.
                    normalizedEntry.Embedding = New List(Of Single)(If(existingEntry.Embedding, New List(Of Single)()))
                    normalizedEntry.EmbeddingModel = existingEntry.EmbeddingModel
                    normalizedEntry.EmbeddingUpdatedAtUtc = existingEntry.EmbeddingUpdatedAtUtc
                    normalizedEntry.EmbeddingSourceSignature = existingEntry.EmbeddingSourceSignature
                Else
                    structuralChangeDetected = True
                End If
            Else
                ' An entry with no counterpart in the old index is new, for example a newly
                ' discovered schema column, and has nothing to copy.
                structuralChangeDetected = True
            End If
            refreshedIndex.Entries.Add(normalizedEntry)
            If preparedCount = normalizedBuiltEntries.Count OrElse preparedCount Mod 500 = 0 Then
                ReportRetrievalIndexBuildProgress(progress, preparedCount, normalizedBuiltEntries.Count, $"Preparing retrieval entr{If(normalizedBuiltEntries.Count = 1, "y", "ies")} for embedding.", "retrieval entries", 13, "Preparing retrieval entries for embedding")
            End If
        Next
        ' Catches removals: even when every new entry matched an old one, a larger old key count
        ' means something was deleted. Example: 120 old keys and 118 new entries that all matched
        ' still mark the index dirty.
        If existingEntries.Count <> refreshedIndex.Entries.Count Then
            structuralChangeDetected = True
        End If
        ReportRetrievalIndexBuildProgress(progress, 0, 0, "Computing existing learned vocabulary signature.", "retrieval entries", 14, "Comparing learned vocabulary signatures")
        ' The existing vocabulary may be Nothing, in which case ComputeLearnedVocabularySignature
        ' returns an empty string instead of a hash and reports no progress.
        Dim existingLearnedSignature = KnowledgeRetrievalIndexBuilder.ComputeLearnedVocabularySignature(existingIndex?.LearnedVocabulary, progress, "existing")
        ReportRetrievalIndexBuildProgress(progress, 0, 0, "Computing refreshed learned vocabulary signature.", "retrieval entries", 14, "Comparing learned vocabulary signatures")
        Dim refreshedLearnedSignature = KnowledgeRetrievalIndexBuilder.ComputeLearnedVocabularySignature(learnedVocabulary, progress, "refreshed")
        ReportRetrievalIndexBuildProgress(progress, 0, 0, "Comparing learned vocabulary signatures.", "retrieval entries", 14, "Comparing learned vocabulary signatures")
        ' Links and validated matches are compared only through their hashes, so any change in
        ' link weights, confidence, evidence, sources or validated matches marks the index dirty.
        If Not String.Equals(existingLearnedSignature, refreshedLearnedSignature, StringComparison.Ordinal) Then
            structuralChangeDetected = True
        End If
        ' The full index is returned either way; IsDirty is True when any check above found a
        ' difference, and only entries that passed the reuse check carry copied embeddings.
        Return New KnowledgeRetrievalIndexBuildResult() With {
            .Index = refreshedIndex,
            .IsDirty = structuralChangeDetected
        }
    End Function

    ' Build all semantic retrieval entries for scalar knowledge and schema metadata.
    Private Function BuildEntries(ByVal connectionName As String, ByVal profile As ConnectionKnowledgeProfile, Optional ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As List(Of KnowledgeRetrievalIndexEntry)
        Dim entries As New List(Of KnowledgeRetrievalIndexEntry)()
        ' Without a profile nothing is indexed, not even schema entries, because LoadSchemaSignals
        ' also requires the profile's discovery query.
        If profile Is Nothing Then
            Return entries
        End If
        ' A store is created only in the live path; with a captured catalog it stays Nothing and
        ' is not used, because the next line takes the captured catalog instead.
        Dim store As ConnectionKnowledgeStore = If(Me.useCapturedCatalog, Nothing, New ConnectionKnowledgeStore(connectionName))
        Dim schemaCatalog As ReportBuilderSchemaCatalog = If(Me.useCapturedCatalog, Me.capturedCatalog, store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery))
        ' The current catalog's fingerprint decides which saved queries and repair lessons are
        ' still eligible; with no catalog the fingerprint passed on is an empty string.
        Dim schemaFingerprint As String = If(schemaCatalog?.SchemaFingerprint, "")
        ' Scalar entries use fixed source ids, so a profile has at most one entry per guidance
        ' kind; AddScalarEntry skips any whose text is blank, while the schema source summary
        ' always has text.
        Me.AddScalarEntry(entries, "profile_guidance", "profile:agent", "Shared pipeline instructions", profile.AgentInstructions)
        Me.AddScalarEntry(entries, "schema_guidance", "profile:schema", "Schema discovery guidance", profile.SchemaDiscoveryInstructions)
        Me.AddScalarEntry(entries, "schema_source", "profile:schema_source", "Schema metadata source", KnowledgeRetrievalIndexBuilder.BuildSchemaSourceSummary(profile))
        ' Join rules are kept only when
        ' ConnectionKnowledgeMaintenanceService.IsJoinRuleRuntimeEligible accepts them for the
        ' loaded catalog; saved queries and repair lessons are filtered by the same service
        ' against the fingerprint below.
        If profile.JoinRules IsNot Nothing Then
            entries.AddRange(profile.JoinRules.Where(Function(item) ConnectionKnowledgeMaintenanceService.IsJoinRuleRuntimeEligible(item, schemaCatalog)).Select(AddressOf Me.BuildJoinRuleEntry))
        End If
        If profile.ExampleReports IsNot Nothing Then
            ' Example reports, and user memories further down, are only filtered for Nothing, so
            ' every non-null item gets an entry.
            entries.AddRange(profile.ExampleReports.Where(Function(item) item IsNot Nothing).Select(AddressOf Me.BuildExampleEntry))
        End If
        If profile.SuccessfulQueries IsNot Nothing Then
            entries.AddRange(profile.SuccessfulQueries.Where(Function(item) ConnectionKnowledgeMaintenanceService.IsSuccessfulQueryRuntimeEligible(item, schemaFingerprint)).Select(AddressOf Me.BuildSuccessfulQueryEntry))
        End If
        If profile.RepairLessons IsNot Nothing Then
            entries.AddRange(profile.RepairLessons.Where(Function(item) ConnectionKnowledgeMaintenanceService.IsRepairLessonRuntimeEligible(item, schemaFingerprint)).Select(AddressOf Me.BuildRepairLessonEntry))
        End If
        If profile.UserMemories IsNot Nothing Then
            entries.AddRange(profile.UserMemories.Where(Function(item) item IsNot Nothing).Select(AddressOf Me.BuildMemoryEntry))
        End If
        ReportRetrievalIndexBuildProgress(progress, entries.Count, 0, "Loading saved schema catalog for retrieval entries.", "retrieval entries", 8, "Building retrieval entries")
        ' Schema signals come from LoadSchemaSignals, not from schemaCatalog above, and are
        ' grouped by fingerprint and table key ignoring case so each table gets one table entry
        ' listing its columns.
        Dim schemaSignals = Me.LoadSchemaSignals(connectionName, profile)
        Dim schemaTableGroups = schemaSignals.GroupBy(Function(signal) $"{If(signal.SchemaFingerprint, "")}|{If(signal.TableKey, "")}", StringComparer.OrdinalIgnoreCase).ToList()
        ' The total is the entries already built plus one table entry per group and one column
        ' entry per signal. Because entries.Count grows by one per loop pass, it doubles as the
        ' progress counter and reaches the total on the final column. Example: 5 knowledge
        ' entries, 2 tables and 30 columns give a total of 37.
        Dim totalBuildStepCount As Integer = entries.Count + schemaTableGroups.Count + schemaSignals.Count
        ReportRetrievalIndexBuildProgress(progress, entries.Count, totalBuildStepCount, $"Building retrieval entries from {schemaSignals.Count:N0} schema field{If(schemaSignals.Count = 1, "", "s")}.", "retrieval entries", 8, "Building retrieval entries")

        For Each schemaTableGroup In schemaTableGroups
            ' First() supplies the table key and fingerprint, which match across the group
            ' ignoring case; the column names are passed as a lazy selection over the group and
            ' are enumerated by each token extractor in turn.
            entries.Add(Me.BuildSchemaTableEntry(schemaTableGroup.First(), schemaTableGroup.Select(Function(signal) signal.ColumnName)))
            If entries.Count = totalBuildStepCount OrElse entries.Count Mod 500 = 0 Then
                ReportRetrievalIndexBuildProgress(progress, entries.Count, totalBuildStepCount, "Building schema table retrieval entries.", "retrieval entries", 8, "Building retrieval entries")
            End If
        Next

        ' Column entries follow table entries; their categories differ, so normalization never
        ' merges a table entry with a column entry.
        For Each schemaSignal In schemaSignals
            entries.Add(Me.BuildSchemaColumnEntry(schemaSignal))
            If entries.Count = totalBuildStepCount OrElse entries.Count Mod 500 = 0 Then
                ReportRetrievalIndexBuildProgress(progress, entries.Count, totalBuildStepCount, "Building schema column retrieval entries.", "retrieval entries", 8, "Building retrieval entries")
            End If
        Next

        Return entries
    End Function

    ' Report retrieval-index build progress using the same worklist numbering as schema refresh.
    Private Shared Sub ReportRetrievalIndexBuildProgress(ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress), ByVal completedCount As Integer, ByVal totalCount As Integer, ByVal detailText As String, Optional ByVal unitText As String = "retrieval entries", Optional ByVal stepNumber As Integer = 8, Optional ByVal statusText As String = "Building retrieval entries")
        ' All progress helpers funnel through here, so a Nothing progress sink turns every report
        ' into a no-op and the build runs silently.
        If progress Is Nothing Then
            Return
        End If
        Dim normalizedDetailText = (If(detailText, "")).Trim()
        ' A count prefix is added only when the total is positive; stage-start messages pass 0 and
        ' send the detail text alone. Example: 500, 1200 and "Reading entries." give "500 of 1,200
        ' retrieval entries. Reading entries." under an English culture.
        If totalCount > 0 Then
            normalizedDetailText = $"{completedCount:N0} of {totalCount:N0} {If(String.IsNullOrWhiteSpace(unitText), "items", unitText.Trim())}. {normalizedDetailText}".Trim()
        End If
        ' StepCount is fixed at 18, while this class reports only steps 7 through 14.
        progress.Report(New KnowledgeSchemaRefreshProgress() With {
            .StepNumber = stepNumber,
            .StepCount = 18,
            .StatusText = statusText,
            .DetailText = normalizedDetailText
        })
    End Sub

    ' Report a semantic progress update while learned vocabulary is being built.
    Private Shared Sub ReportLearnedVocabularyProgress(ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress), ByVal completedCount As Integer, ByVal totalCount As Integer, ByVal detailText As String, Optional ByVal unitText As String = "retrieval entries")
        ' Each of these wrappers only pins the step number and status text: step 10 for building
        ' the vocabulary, 11 for indexing links, 12 for applying learned tokens and 14 for
        ' comparing signatures.
        KnowledgeRetrievalIndexBuilder.ReportRetrievalIndexBuildProgress(progress, completedCount, totalCount, detailText, unitText, 10, "Building learned vocabulary")
    End Sub

    ' Report a semantic progress update while learned vocabulary links are indexed.
    Private Shared Sub ReportIndexingLearnedVocabularyLinksProgress(ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress), ByVal completedCount As Integer, ByVal totalCount As Integer, ByVal detailText As String, Optional ByVal unitText As String = "learned vocabulary links")
        KnowledgeRetrievalIndexBuilder.ReportRetrievalIndexBuildProgress(progress, completedCount, totalCount, detailText, unitText, 11, "Indexing learned vocabulary links")
    End Sub

    ' Report a semantic progress update while learned-token arrays are applied to retrieval entries.
    Private Shared Sub ReportApplyingLearnedVocabularyProgress(ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress), ByVal completedCount As Integer, ByVal totalCount As Integer, ByVal detailText As String, Optional ByVal unitText As String = "retrieval entries")
        KnowledgeRetrievalIndexBuilder.ReportRetrievalIndexBuildProgress(progress, completedCount, totalCount, detailText, unitText, 12, "Applying learned vocabulary links")
    End Sub

    ' Report a semantic progress update while comparing learned vocabulary signatures.
    Private Shared Sub ReportLearnedSignatureProgress(ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress), ByVal completedCount As Integer, ByVal totalCount As Integer, ByVal detailText As String, Optional ByVal unitText As String = "learned vocabulary links")
        KnowledgeRetrievalIndexBuilder.ReportRetrievalIndexBuildProgress(progress, completedCount, totalCount, detailText, unitText, 14, "Comparing learned vocabulary signatures")
    End Sub

    ' Normalize a freshly-built retrieval index so duplicate semantic entries are collapsed before embeddings and persistence.
    Private Shared Function NormalizeIndexEntries(ByVal entries As IEnumerable(Of KnowledgeRetrievalIndexEntry)) As List(Of KnowledgeRetrievalIndexEntry)
        If entries Is Nothing Then
            Return New List(Of KnowledgeRetrievalIndexEntry)()
        End If
        ' Groups by BuildEntryKey ignoring case, merges each group, and sorts by category then
        ' source id, so the stored order stays the same between builds whatever order the sources
        ' were read in. A group of one passes through unchanged and keeps its original
        ' SourceSignature.
        Return entries.Where(Function(entry) entry IsNot Nothing).GroupBy(Function(entry) KnowledgeRetrievalIndexBuilder.BuildEntryKey(entry.Category, entry.SourceId), StringComparer.OrdinalIgnoreCase).Select(Function(group) KnowledgeRetrievalIndexBuilder.MergeDuplicateEntries(group.ToList())).OrderBy(Function(entry) entry.Category, StringComparer.OrdinalIgnoreCase).ThenBy(Function(entry) entry.SourceId, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' Merge duplicate retrieval entries by semantic category and source identity.
    Private Shared Function MergeDuplicateEntries(ByVal duplicateEntries As List(Of KnowledgeRetrievalIndexEntry)) As KnowledgeRetrievalIndexEntry
        ' An empty input returns Nothing; NormalizeIndexEntries only passes groups produced by
        ' GroupBy, which always have at least one member.
        If duplicateEntries Is Nothing OrElse duplicateEntries.Count = 0 Then
            Return Nothing
        End If
        ' A single entry is returned as is, so its signature and token lists are not recomputed.
        If duplicateEntries.Count = 1 Then
            Return duplicateEntries(0)
        End If
        ' The primary entry, whose category and source id the merge keeps, is the one with the
        ' longest RetrievalText, ties going to the display name that sorts first ignoring case;
        ' all members share the key, so the choice only affects the letter case of those two
        ' fields.
        Dim primaryEntry = duplicateEntries.OrderByDescending(Function(entry) (If(entry.RetrievalText, "")).Length).ThenBy(Function(entry) entry.DisplayName, StringComparer.OrdinalIgnoreCase).First()
        ' Distinct texts are joined rather than one picked, and the joined text is normalized
        ' again so the token lists below reflect every duplicate's wording.
        Dim mergedRetrievalText = KnowledgeRetrievalIndexBuilder.CombineIndexText(duplicateEntries.Select(Function(entry) entry.RetrievalText))
        Dim mergedNormalizedText = KnowledgeRetrievalIndexBuilder.NormalizeText(mergedRetrievalText)
        ' Recency is the latest timestamp across duplicates, and the use count below is the
        ' largest single count rather than a sum, so merging does not inflate behavior figures.
        ' Example: use counts 3 and 5 merge to 5.
        Dim behaviorRecencyValues = duplicateEntries.Where(Function(entry) entry.BehaviorRecencyUtc.HasValue).Select(Function(entry) entry.BehaviorRecencyUtc.Value).ToList()
        Dim mergedRecencyUtc As DateTime? = Nothing
        If behaviorRecencyValues.Count > 0 Then
            mergedRecencyUtc = behaviorRecencyValues.Max()
        End If
        ' List fields become unions through MergeTokenLists, IsEnabled and IsPreferred are True if
        ' any duplicate has them, and Importance and Scope take the longest text. Tokens also gain
        ' tokens extracted afresh from the merged text with the same minimum length of 3 that
        ' BuildEntry uses.
        Dim mergedEntry As New KnowledgeRetrievalIndexEntry() With {
            .Category = primaryEntry.Category,
            .SourceId = primaryEntry.SourceId,
            .DisplayName = KnowledgeRetrievalIndexBuilder.PreferLongerIndexText(duplicateEntries.Select(Function(entry) entry.DisplayName)),
            .NormalizedText = mergedNormalizedText,
            .RetrievalText = TrimForIndex(mergedRetrievalText),
            .Tokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.Tokens, New List(Of String)())).Concat(KnowledgeRetrievalIndexBuilder.ExtractTokens(mergedNormalizedText, 3))),
            .IdentifierTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.IdentifierTokens, New List(Of String)()))),
            .TableTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.TableTokens, New List(Of String)()))),
            .ColumnTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.ColumnTokens, New List(Of String)()))),
            .DescriptionTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.DescriptionTokens, New List(Of String)()))),
            .DimensionTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.DimensionTokens, New List(Of String)()))),
            .MeasureTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.MeasureTokens, New List(Of String)()))),
            .DateTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.DateTokens, New List(Of String)()))),
            .GroupingTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.GroupingTokens, New List(Of String)()))),
            .OutputKinds = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.OutputKinds, New List(Of String)()))),
            .SourceAffinityTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.SourceAffinityTokens, New List(Of String)()))),
            .BehaviorUseCount = duplicateEntries.Max(Function(entry) Math.Max(0, entry.BehaviorUseCount)),
            .BehaviorRecencyUtc = mergedRecencyUtc,
            .Importance = KnowledgeRetrievalIndexBuilder.PreferLongerIndexText(duplicateEntries.Select(Function(entry) entry.Importance)),
            .Scope = KnowledgeRetrievalIndexBuilder.PreferLongerIndexText(duplicateEntries.Select(Function(entry) entry.Scope)),
            .IsEnabled = duplicateEntries.Any(Function(entry) entry.IsEnabled),
            .IsPreferred = duplicateEntries.Any(Function(entry) entry.IsPreferred),
            .LearnedTokens = KnowledgeRetrievalIndexBuilder.MergeWeightedTokens(duplicateEntries.SelectMany(Function(entry) If(entry.LearnedTokens, New List(Of KnowledgeRetrievalWeightedToken)())))
        }
        ' Synonyms are set after the initializer because they are expanded from the merged Tokens,
        ' then unioned with each duplicate's own synonyms.
        mergedEntry.SynonymTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(duplicateEntries.SelectMany(Function(entry) If(entry.SynonymTokens, New List(Of String)())).Concat(KnowledgeRetrievalVocabulary.ExpandGenericConceptTokens(mergedEntry.Tokens)))
        ' The signature is recomputed over the merged fields, so a merged entry matches an old
        ' embedding only when its merged content hashes the same as the stored entry's.
        mergedEntry.SourceSignature = KnowledgeRetrievalIndexBuilder.ComputeSignature(mergedEntry)
        Return mergedEntry
    End Function

    ' Merge repeated display or retrieval text values while preserving the most useful searchable detail.
    Private Shared Function CombineIndexText(ByVal values As IEnumerable(Of String)) As String
        If values Is Nothing Then
            Return ""
        End If
        ' Blank values are dropped, inner whitespace collapsed and repeats removed ignoring case,
        ' keeping first-seen order. Example: "Sales  by month" and "sales by month" collapse to
        ' the single value "Sales by month".
        Return TrimForIndex(String.Join(" ", values.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Select(Function(value) Regex.Replace(value.Trim(), "\s+", " ")).Distinct(StringComparer.OrdinalIgnoreCase)))
    End Function

    ' Prefer the longest meaningful text value when collapsing duplicate retrieval entries.
    Private Shared Function PreferLongerIndexText(ByVal values As IEnumerable(Of String)) As String
        If values Is Nothing Then
            Return ""
        End If
        ' Ties in length go to the value that sorts first ignoring case, so the result does not
        ' depend on input order; input with only blank values gives an empty string. Example:
        ' "Region" and "Sales Region" give "Sales Region".
        Return If(values.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Select(Function(value) value.Trim()).OrderByDescending(Function(value) value.Length).ThenBy(Function(value) value, StringComparer.OrdinalIgnoreCase).FirstOrDefault(), "")
    End Function

    ' Merge token arrays while preserving one stable normalized display token.
    Private Shared Function MergeTokenLists(ByVal values As IEnumerable(Of String)) As List(Of String)
        If values Is Nothing Then
            Return New List(Of String)()
        End If
        ' Trims, drops blanks, removes duplicates ignoring case keeping the first spelling seen,
        ' then sorts ignoring case, so the list content is the same whatever order the inputs
        ' arrive in.
        Return values.Select(Function(value) (If(value, "")).Trim()).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' Merge learned token lists by token and retain the strongest duplicate weight.
    Private Shared Function MergeWeightedTokens(ByVal values As IEnumerable(Of KnowledgeRetrievalWeightedToken)) As List(Of KnowledgeRetrievalWeightedToken)
        If values Is Nothing Then
            Return New List(Of KnowledgeRetrievalWeightedToken)()
        End If
        ' Groups by trimmed token ignoring case, keeps the highest weight and orders the strongest
        ' first. Example: ("sale", 1.0) and ("Sale ", 2.2) become one token spelled "sale", the
        ' first key seen, with weight 2.2.
        Return values.Where(Function(value) value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value.Token)).GroupBy(Function(value) value.Token.Trim(), StringComparer.OrdinalIgnoreCase).Select(Function(group) New KnowledgeRetrievalWeightedToken() With {
            .Token = group.Key,
            .Weight = group.Max(Function(value) value.Weight)
        }).OrderByDescending(Function(value) value.Weight).ThenBy(Function(value) value.Token, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' Build one scalar semantic entry for guidance, source, or other plain text.
    Private Sub AddScalarEntry(ByVal entries As ICollection(Of KnowledgeRetrievalIndexEntry), ByVal category As String, ByVal sourceId As String, ByVal displayName As String, ByVal content As String)
        Dim normalizedContent = (If(content, "")).Trim()
        ' Blank content produces no entry at all, so a profile without agent instructions simply
        ' has no profile_guidance entry.
        If String.IsNullOrWhiteSpace(normalizedContent) Then
            Return
        End If
        ' The display name is prefixed to the text so its words are tokenized too, and its
        ' normalized form is the only source-affinity token; scalar entries have no SQL, result
        ' columns, use count or recency.
        Dim retrievalText = $"{displayName} {normalizedContent}".Trim()
        entries.Add(Me.BuildEntry(category, sourceId, displayName, retrievalText, "", Nothing, 0, Nothing, "", "", True, False, New List(Of String) From {KnowledgeRetrievalIndexBuilder.NormalizeToken(displayName)}))
    End Sub

    ' Build one retrieval entry for a join rule.
    Private Function BuildJoinRuleEntry(ByVal rule As KnowledgeJoinRule) As KnowledgeRetrievalIndexEntry
        Dim displayName = $"{rule.FromTable}.{rule.FromColumn} -> {rule.ToTable}.{rule.ToColumn}".Trim()
        ' The retrieval text uses the statement rebuilt by
        ' ConnectionKnowledgeStore.BuildJoinStatement, while the stored rule.JoinStatement is
        ' passed as the SQL, so its FROM and JOIN clauses feed the table tokens.
        Dim retrievalText = String.Join(" ", {ConnectionKnowledgeStore.BuildJoinStatement(rule), rule.AppliesWhen, rule.Notes, rule.FromTable, rule.FromColumn, rule.ToTable, rule.ToColumn}).Trim()
        ' Recency comes from the discovery time, and the enabled and preferred flags come from the
        ' rule; both flags are in the signature, so toggling either one prevents embedding reuse.
        Return Me.BuildEntry("join_rule", rule.Id, displayName, retrievalText, rule.JoinStatement, Nothing, 0, rule.DiscoveredAtUtc, "", "", rule.IsEnabled, rule.IsPreferred, New List(Of String) From {KnowledgeRetrievalIndexBuilder.NormalizeToken(rule.FromTable), KnowledgeRetrievalIndexBuilder.NormalizeToken(rule.FromColumn), KnowledgeRetrievalIndexBuilder.NormalizeToken(rule.ToTable), KnowledgeRetrievalIndexBuilder.NormalizeToken(rule.ToColumn)})
    End Function

    ' Build one retrieval entry for an example report or embedded calculation library item.
    Private Function BuildExampleEntry(ByVal exampleReport As KnowledgeExampleReport) As KnowledgeRetrievalIndexEntry
        Dim expressionText = ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(exampleReport.EmbeddedExpressions)
        ' Only element and attribute names of the saved layout XML are indexed, not their values,
        ' so the layout's structure is searchable without its content.
        Dim visualizeXmlStructure = BuildVisualizeXmlStructureRetrievalText(exampleReport.VisualizeXml)
        Dim retrievalText = String.Join(" ", {exampleReport.Name, exampleReport.Description, exampleReport.UserRequest, exampleReport.SqlTemplate, exampleReport.FinishedReportDescription, exampleReport.VisualizeDescription, visualizeXmlStructure, expressionText}).Trim()
        Dim entry = Me.BuildEntry("example_report", exampleReport.Id, exampleReport.Name, retrievalText, exampleReport.SqlTemplate, Nothing, 0, Nothing, "", "", True, False, New List(Of String) From {KnowledgeRetrievalIndexBuilder.NormalizeToken(exampleReport.SourceViewName), KnowledgeRetrievalIndexBuilder.NormalizeToken(exampleReport.SourceKind)})
        ' Output kinds are recomputed from the finished-report and visualize descriptions plus the
        ' name, replacing the kinds BuildEntry derived from the whole retrieval text.
        entry.OutputKinds = KnowledgeRetrievalIndexBuilder.ExtractOutputKinds($"{exampleReport.FinishedReportDescription} {exampleReport.VisualizeDescription} {exampleReport.Name}")
        Return entry
    End Function

    ' Build a compact, structural retrieval-only description from saved XtraReports VisualizeXml.
    ' The local parser recognizes visible XML element and attribute names, including dynamically-built layout nodes with no child elements.
    Friend Shared Function BuildVisualizeXmlStructureRetrievalText(ByVal visualizeXml As String) As String
        If String.IsNullOrWhiteSpace(visualizeXml) Then
            Return ""
        End If
        Try
            ' Any parse failure, such as malformed or non-XML text, ends in the Catch below and
            ' yields an empty string, so a broken layout does not stop the build.
            Dim xmlDocument = XDocument.Parse(visualizeXml)
            If xmlDocument.Root Is Nothing Then
                Return ""
            End If
            Dim visibleIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim addIdentifier As Action(Of String) =
                Sub(identifier)
                    Dim normalizedIdentifier = (If(identifier, "")).Trim()
                    If String.IsNullOrWhiteSpace(normalizedIdentifier) Then
                        Return
                    End If
                    visibleIdentifiers.Add(normalizedIdentifier)
                    ' Each name is stored as written and also in spaced form; the first pattern
                    ' splits lower-to-upper boundaries and the second separates an acronym from
                    ' the next word. Example: "HTMLTextBox" adds "HTMLTextBox" and "HTML Text
                    ' Box"; a name with no boundaries gives the same text twice and the set keeps
                    ' one copy.
                    Dim splitIdentifier = Regex.Replace(normalizedIdentifier, "(?<=[a-z0-9])(?=[A-Z])", " ")
                    splitIdentifier = Regex.Replace(splitIdentifier, "(?<=[A-Z])(?=[A-Z][a-z])", " ")
                    If Not String.IsNullOrWhiteSpace(splitIdentifier) Then
                        visibleIdentifiers.Add(splitIdentifier)
                    End If
                End Sub
            ' Walks the root and every descendant, so nested and childless nodes all contribute
            ' names; only LocalName is used, so namespaces are left out.
            For Each element In xmlDocument.Root.DescendantsAndSelf()
                addIdentifier(element.Name.LocalName)
                For Each attribute In element.Attributes()
                    addIdentifier(attribute.Name.LocalName)
                Next
            Next
            ' Sorting ignoring case makes the text independent of node order, so reordering layout
            ' nodes without renaming them leaves the entry signature unchanged.
            Return String.Join(" ", visibleIdentifiers.OrderBy(Function(term) term, StringComparer.OrdinalIgnoreCase))
        Catch
            Return ""
        End Try
    End Function

    ' Build one retrieval entry for a successful query record.
    Private Function BuildSuccessfulQueryEntry(ByVal query As KnowledgeSuccessfulQuery) As KnowledgeRetrievalIndexEntry
        Dim resultColumnsText = String.Join(" ", ConnectionKnowledgeStore.NormalizeResultColumns(query.ResultColumns))
        ' The text covers every descriptive field of the saved query, including its search
        ' phrases, SQL and result columns, so it can be found by wording, filters or column names.
        Dim retrievalText = String.Join(" ", {query.Title, query.Description, query.OutputSummary, query.FilterSummary, String.Join(" ", ConnectionKnowledgeStore.NormalizeKnowledgeSearchPhrases(query.SearchPhrases)), query.UserRequest, query.Explanation, query.PromotedExampleReportName, query.Sql, resultColumnsText, query.PatternSignature, query.LastSeenFilterSummary}).Trim()
        Dim normalizedResultColumns = ConnectionKnowledgeStore.NormalizeResultColumns(query.ResultColumns)
        Dim resultColumnNames = normalizedResultColumns.Select(Function(column) NormalizeToken(column)).ToList()
        ' The title is the display name; the description is used only when the title is blank.
        Dim displayName = If(Not String.IsNullOrWhiteSpace(query.Title), query.Title, query.Description)
        ' Use count and last-used time feed the behavior fields and the signature, and the query
        ' counts as enabled only while DisabledAtUtc has no value; the normalized result column
        ' names become source-affinity tokens.
        Return Me.BuildEntry("successful_query", query.Id, displayName, retrievalText, query.Sql, ConnectionKnowledgeStore.NormalizeResultColumns(query.ResultColumns), query.UseCount, query.LastUsedAtUtc, "", "", Not query.DisabledAtUtc.HasValue, False, resultColumnNames)
    End Function

    ' Build one retrieval entry for a saved repair lesson.
    Private Function BuildRepairLessonEntry(ByVal lesson As KnowledgeRepairLesson) As KnowledgeRetrievalIndexEntry
        ' The display name joins kind, table and column while skipping blanks, and falls back to a
        ' fixed label when all three are blank.
        Dim displayName = String.Join(" ", {lesson.LessonKind, lesson.AffectedTable, lesson.AffectedColumn}.Where(Function(item) Not String.IsNullOrWhiteSpace(item))).Trim()
        If String.IsNullOrWhiteSpace(displayName) Then
            displayName = "Repair Lesson"
        End If
        Dim retrievalText = String.Join(" ", {lesson.LessonKind, lesson.Guidance, lesson.ValidatorIssueSummary, lesson.AffectedTable, lesson.AffectedColumn, lesson.FailedSqlFragment, lesson.CorrectedSqlFragment, lesson.SourceRequestSignature, lesson.ProviderKind, lesson.SchemaFingerprint}).Trim()
        ' Failed and corrected SQL, whole and as fragments, all go in as the SQL text, so table
        ' tokens come from either version of the query.
        Dim repairSqlText = $"{lesson.FailedSql} {lesson.FailedSqlFragment} {lesson.CorrectedSql} {lesson.CorrectedSqlFragment}".Trim()
        ' The lesson's EvidenceCount serves as the use count, LessonKind as the scope, and the
        ' affected column as the only result column.
        Dim entry = Me.BuildEntry("repair_lesson", lesson.Id, displayName, retrievalText, repairSqlText, New List(Of String) From {lesson.AffectedColumn}, lesson.EvidenceCount, lesson.LastUsedAtUtc, "", lesson.LessonKind, Not lesson.DisabledAtUtc.HasValue, False, New List(Of String) From {NormalizeToken(lesson.AffectedTable), NormalizeToken(lesson.AffectedColumn), NormalizeToken(lesson.LessonKind), NormalizeToken(lesson.ProviderKind)})
        Return entry
    End Function

    ' Build one retrieval entry for a promoted user memory item.
    Private Function BuildMemoryEntry(ByVal memory As KnowledgeUserMemory) As KnowledgeRetrievalIndexEntry
        Dim retrievalText = $"{memory.Kind} {memory.Importance} {memory.Scope} {memory.Content}".Trim()
        ' The memory kind is the display name and the creation time is the recency; Importance and
        ' Scope pass through and are part of the signature.
        Return Me.BuildEntry("memory", memory.Id, memory.Kind, retrievalText, "", Nothing, 0, memory.CreatedAtUtc, memory.Importance, memory.Scope, True, False, New List(Of String) From {KnowledgeRetrievalIndexBuilder.NormalizeToken(memory.Kind), KnowledgeRetrievalIndexBuilder.NormalizeToken(memory.Scope)})
    End Function

    ' Build one semantic retrieval entry for a single schema field.
    Private Function BuildSchemaColumnEntry(ByVal schemaSignal As SchemaSignal) As KnowledgeRetrievalIndexEntry
        ' The source id is fingerprint|table|column, so the same column under a new schema
        ' fingerprint is a different entry with no embedding to reuse. Example:
        ' "fp1|dbo.Orders|CustomerId".
        Dim sourceId = String.Join("|", (If(schemaSignal?.SchemaFingerprint, "")).Trim(), (If(schemaSignal?.TableKey, "")).Trim(), (If(schemaSignal?.ColumnName, "")).Trim())
        ' Outer dots are trimmed, so a missing table or column leaves just the other name;
        ' ".CustomerId" becomes "CustomerId".
        Dim displayName = $"{(If(schemaSignal?.TableKey, "")).Trim()}.{(If(schemaSignal?.ColumnName, "")).Trim()}".Trim("."c)
        ' Adds normalized whole names and their identifier parts to the text, so the separate
        ' words of compound table and column names become searchable.
        Dim descriptionTokenText = String.Join(" ", NormalizeSet({If(schemaSignal?.TableKey, ""), If(schemaSignal?.ColumnName, ""), If(schemaSignal?.Description, "")}))
        Dim retrievalText = String.Join(" ", {"schema column", (If(schemaSignal?.TableKey, "")).Trim(), (If(schemaSignal?.ColumnName, "")).Trim(), (If(schemaSignal?.DataType, "")).Trim(), (If(schemaSignal?.Description, "")).Trim(), descriptionTokenText}).Trim()
        ' Column entries store the fingerprint in Importance and "schema" in Scope, and the column
        ' name is the only result column.
        Dim columnEntry = Me.BuildEntry("schema_column", sourceId, displayName, retrievalText, "", New List(Of String) From {If(schemaSignal?.ColumnName, "")}, 0, Nothing, If(schemaSignal?.SchemaFingerprint, ""), "schema", True, False, New List(Of String) From {If(schemaSignal?.TableKey, ""), If(schemaSignal?.ColumnName, ""), If(schemaSignal?.DataType, "")})
        ' Table, column and description tokens replace what BuildEntry produced, using tokens of
        ' at least 2 characters plus identifier parts; the signature is recomputed afterwards
        ' because these three lists are part of it.
        columnEntry.TableTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(KnowledgeRetrievalIndexBuilder.ExtractTokens(NormalizeText(If(schemaSignal?.TableKey, "")), 2).Concat(KnowledgeRetrievalIndexBuilder.ExtractIdentifierComponentTokens(If(schemaSignal?.TableKey, ""))))
        columnEntry.ColumnTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(KnowledgeRetrievalIndexBuilder.ExtractTokens(NormalizeText(If(schemaSignal?.ColumnName, "")), 2).Concat(KnowledgeRetrievalIndexBuilder.ExtractIdentifierComponentTokens(If(schemaSignal?.ColumnName, ""))))
        columnEntry.DescriptionTokens = KnowledgeRetrievalIndexBuilder.MergeTokenLists(KnowledgeRetrievalIndexBuilder.ExtractTokens(NormalizeText(If(schemaSignal?.Description, "")), 2).Concat(KnowledgeRetrievalIndexBuilder.ExtractIdentifierComponentTokens(If(schemaSignal?.Description, ""))))
        columnEntry.SourceSignature = KnowledgeRetrievalIndexBuilder.ComputeSignature(columnEntry)
        Return columnEntry
    End Function

    ' Build one semantic retrieval entry for a qualified schema table that groups nearby column entries.
    Private Function BuildSchemaTableEntry(ByVal schemaSignal As SchemaSignal, ByVal columnNames As IEnumerable(Of String)) As KnowledgeRetrievalIndexEntry
        ' The table's source id is fingerprint|table without a column part, so it differs from
        ' every column entry's id.
        Dim sourceId = String.Join("|", (If(schemaSignal?.SchemaFingerprint, "")).Trim(), (If(schemaSignal?.TableKey, "")).Trim())
        Dim columnText = String.Join(" ", If(columnNames, Enumerable.Empty(Of String)()).Where(Function(item) Not String.IsNullOrWhiteSpace(item)))
        Dim retrievalText = String.Join(" ", {"schema table", (If(schemaSignal?.TableKey, "")).Trim(), columnText}).Trim()
        ' All column names are passed as result columns, which gives the table entry column tokens
        ' for every field in its group.
        Return Me.BuildEntry("schema_table", sourceId, (If(schemaSignal?.TableKey, "")).Trim(), retrievalText, "", columnNames, 0, Nothing, If(schemaSignal?.SchemaFingerprint, ""), "schema", True, False, New List(Of String) From {If(schemaSignal?.TableKey, "")})
    End Function

    ' Create one stable source signature and normalize the token payload for immediate use or cosine retrieval.
    Private Function BuildEntry(ByVal category As String, ByVal sourceId As String, ByVal displayName As String, ByVal retrievalText As String, ByVal sqlText As String, ByVal resultColumns As IEnumerable(Of String), ByVal useCount As Integer, ByVal recencyUtc As DateTime?, ByVal importance As String, ByVal scope As String, ByVal isEnabled As Boolean, ByVal isPreferred As Boolean, ByVal sourceAffinity As IEnumerable(Of String)) As KnowledgeRetrievalIndexEntry
        ' The text is normalized once and tokenized with a minimum length of 3; identifier tokens
        ' instead come from the raw text, SQL and result columns, where camel-case boundaries
        ' still exist for component splitting.
        Dim normalizedText = NormalizeText(retrievalText)
        Dim tokens = ExtractTokens(normalizedText, 3)
        Dim identifierTokens = ExtractIdentifierTokens($"{retrievalText} {sqlText} {String.Join(" ", If(resultColumns, Enumerable.Empty(Of String)()))}")
        ' Each token list is sorted ignoring case so stored lists are stable; DescriptionTokens
        ' and LearnedTokens are not set here, the first being filled for schema columns and by
        ' merging, the second by ApplyLearnedTokensToEntries.
        Dim entry As New KnowledgeRetrievalIndexEntry() With {
            .Category = category,
            .SourceId = (If(sourceId, "")).Trim(),
            .DisplayName = (If(displayName, "")).Trim(),
            .NormalizedText = normalizedText,
            .RetrievalText = TrimForIndex(retrievalText),
            .Tokens = tokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .SynonymTokens = KnowledgeRetrievalVocabulary.ExpandGenericConceptTokens(tokens).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .IdentifierTokens = identifierTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .TableTokens = ExtractSqlTableTokens(sqlText).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .ColumnTokens = ExtractColumnTokens(resultColumns, sqlText).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .DimensionTokens = ExtractDimensionTokens(retrievalText, resultColumns, sqlText).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .MeasureTokens = ExtractVocabularyMatches(retrievalText, MeasureTokenPattern).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .DateTokens = ExtractVocabularyMatches(retrievalText, CalendarTokenPattern).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .GroupingTokens = ExtractVocabularyMatches(retrievalText, GroupingTokenPattern).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .OutputKinds = ExtractOutputKinds(retrievalText),
            .SourceAffinityTokens = NormalizeSet(sourceAffinity),
            .BehaviorUseCount = Math.Max(0, useCount),
            .BehaviorRecencyUtc = recencyUtc,
            .Importance = (If(importance, "")).Trim(),
            .Scope = (If(scope, "")).Trim(),
            .IsEnabled = isEnabled,
            .IsPreferred = isPreferred
        }
        ' The signature is computed after every field it covers has been assigned in the
        ' initializer.
        entry.SourceSignature = ComputeSignature(entry)
        Return entry
    End Function

    ' Summarize the schema metadata source in guidance text used for retrieval.
    Private Shared Function BuildSchemaSourceSummary(ByVal profile As ConnectionKnowledgeProfile) As String
        ' Only whether a discovery query exists matters; its text is not included, so editing the
        ' query does not change this entry.
        If profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
            Return "No saved Discovery SQL is configured for this profile. Use supplied live schema context only."
        End If
        Return "A saved Discovery SQL query is configured for this profile and is executed locally by the application to build or refresh live schema context."
    End Function

    ' Normalize one block of free text into a stable lowercase search representation.
    Private Shared Function NormalizeText(ByVal text As String) As String
        ' Lowercasing comes after the replace and trim; NormalizeToken calls this same function,
        ' so tokens and text share one representation.
        Return NonWordPattern.Replace(If(text, ""), " ").Trim().ToLowerInvariant()
    End Function

    ' Extract useful tokens from normalized text.
    Private Shared Function ExtractTokens(ByVal text As String, ByVal minimumLength As Integer) As HashSet(Of String)
        ' Normalizes again even when the caller already did, which changes nothing because the
        ' result contains only lowercase word characters and single spaces; the length check
        ' applies after NormalizeScoringToken, so its output decides whether a word is kept.
        Return New HashSet(Of String)(NormalizeText(text).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(token) KnowledgeRetrievalVocabulary.NormalizeScoringToken(token)).Where(Function(token) token.Length >= minimumLength), StringComparer.OrdinalIgnoreCase)
    End Function

    ' Extract identifier style tokens that best preserve schema names and example report fields.
    Private Shared Function ExtractIdentifierTokens(ByVal text As String) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Each identifier match is kept whole when IsLearnableToken accepts its normalized form,
        ' and its compound parts are added as well. Example: "CustomerOrderId" contributes the
        ' whole identifier plus parts such as Customer, Order and Id, each subject to the same
        ' check.
        For Each match As Match In IdentifierPattern.Matches(If(text, ""))
            Dim normalizedToken = KnowledgeRetrievalVocabulary.NormalizeScoringToken(match.Value)
            If KnowledgeRetrievalVocabulary.IsLearnableToken(normalizedToken) Then
                tokens.Add(normalizedToken)
            End If
            For Each componentToken In KnowledgeRetrievalIndexBuilder.ExtractIdentifierComponentTokens(match.Value)
                tokens.Add(componentToken)
            Next
        Next
        Return tokens
    End Function

    ' Extract table names referenced by FROM and JOIN clauses.
    Private Shared Function ExtractSqlTableTokens(ByVal sqlText As String) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each match As Match In SqlTablePattern.Matches(If(sqlText, ""))
            ' Both the normalized full name, such as "dbo orders" for "[dbo].[Orders]", and its
            ' separate parts are added, so a search can hit either the qualified name or one of
            ' its pieces.
            If match.Groups.Count >= 2 Then
                Dim token = NormalizeToken(match.Groups(1).Value)
                If Not String.IsNullOrWhiteSpace(token) Then
                    tokens.Add(token)
                End If
                For Each componentToken In KnowledgeRetrievalIndexBuilder.ExtractIdentifierComponentTokens(match.Groups(1).Value)
                    tokens.Add(componentToken)
                Next
            End If
        Next
        Return tokens
    End Function

    ' Extract column-oriented identifiers from saved result columns and SQL text.
    Private Shared Function ExtractColumnTokens(ByVal resultColumns As IEnumerable(Of String), ByVal sqlText As String) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Result column names are added whole and split into parts, and then every identifier
        ' found anywhere in the SQL is added too, so column tokens are not limited to selected
        ' columns.
        If resultColumns IsNot Nothing Then
            For Each resultColumn In resultColumns.Where(Function(item) Not String.IsNullOrWhiteSpace(item))
                tokens.Add(NormalizeToken(resultColumn))
                For Each componentToken In KnowledgeRetrievalIndexBuilder.ExtractIdentifierComponentTokens(resultColumn)
                    tokens.Add(componentToken)
                Next
            Next
        End If
        For Each identifierToken In ExtractIdentifierTokens(sqlText)
            tokens.Add(identifierToken)
        Next
        Return tokens
    End Function

    ' Extract likely grouping and slicing identifiers while avoiding vocabulary already represented as measures.
    Private Shared Function ExtractDimensionTokens(ByVal retrievalText As String, ByVal resultColumns As IEnumerable(Of String), ByVal sqlText As String) As HashSet(Of String)
        Dim tokens = ExtractIdentifierTokens($"{retrievalText} {String.Join(" ", If(resultColumns, Enumerable.Empty(Of String)()))} {sqlText}")
        ' Measure words found in the retrieval text are removed from the identifier set by exact
        ' lowercase form. Example: for "Total amount by region", total and amount are removed and
        ' region is kept.
        For Each measure In ExtractVocabularyMatches(retrievalText, MeasureTokenPattern)
            tokens.Remove(measure)
        Next
        Return tokens
    End Function

    ' Extract broad matched vocabulary concepts for measures or calendar focus.
    Private Shared Function ExtractVocabularyMatches(ByVal text As String, ByVal pattern As Regex) As HashSet(Of String)
        ' Returns the distinct lowercased words the pattern matched; "Monthly Totals" yields
        ' monthly against the calendar pattern and totals against the grouping pattern.
        Return New HashSet(Of String)(pattern.Matches(If(text, "")).Cast(Of Match)().Select(Function(match) match.Value.Trim().ToLowerInvariant()), StringComparer.OrdinalIgnoreCase)
    End Function

    ' Determine requested or supported output kinds from entry text.
    Private Shared Function ExtractOutputKinds(ByVal text As String) As List(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Checks are plain substring tests on the lowercased text and several kinds can apply at
        ' once. Example: "Monthly sales chart with group totals" gives summary and visualize,
        ' returned sorted.
        Dim normalizedText = (If(text, "")).ToLowerInvariant()
        If normalizedText.Contains("visual") OrElse normalizedText.Contains("chart") OrElse normalizedText.Contains("graph") OrElse normalizedText.Contains("dashboard") Then
            result.Add("visualize")
        End If
        If normalizedText.Contains("finished report") OrElse normalizedText.Contains("designer") Then
            result.Add("finished_report")
        End If
        If normalizedText.Contains("expression") OrElse normalizedText.Contains("formula") Then
            result.Add("expression")
        End If
        If normalizedText.Contains("summary") OrElse normalizedText.Contains("aggregate") OrElse normalizedText.Contains("group") Then
            result.Add("summary")
        End If
        If normalizedText.Contains("detail") OrElse normalizedText.Contains("row") Then
            result.Add("detail")
        End If
        ' "general" is added only when no specific kind matched but the whole-word output pattern
        ' did, for example text whose only output word is "layout".
        If result.Count = 0 AndAlso OutputTokenPattern.IsMatch(normalizedText) Then
            result.Add("general")
        End If
        Return result.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' Compute a stable hash of normalized retrieval content.
    Private Shared Function ComputeSignature(ByVal entry As KnowledgeRetrievalIndexEntry) As String
        ' The payload joins identity, texts, table, column and description tokens, output kinds,
        ' behavior fields and flags; recency uses the round-trip "O" format, so any change of use
        ' count or timestamp alters the hash. The plain, identifier, dimension, measure, date,
        ' grouping, synonym, source-affinity and learned token lists are left out.
        Dim payload = String.Join("|", {entry.Category, entry.SourceId, entry.DisplayName, entry.RetrievalText, String.Join(",", entry.TableTokens), String.Join(",", entry.ColumnTokens), String.Join(",", entry.DescriptionTokens), String.Join(",", entry.OutputKinds), entry.BehaviorUseCount.ToString(), If(entry.BehaviorRecencyUtc.HasValue, entry.BehaviorRecencyUtc.Value.ToString("O"), Nothing), entry.Importance, entry.Scope, entry.IsEnabled.ToString(), entry.IsPreferred.ToString()})
        ' SHA-256 over the UTF-8 payload, passed through Net48.ToHexString; equal content gives an
        ' equal signature across runs, which is what Build relies on to reuse old embeddings.
        Using hashProvider = SHA256.Create()
            Return Net48.ToHexString(hashProvider.ComputeHash(Encoding.UTF8.GetBytes(payload)))
        End Using
    End Function

    ' Normalize identifier values into distinct normalized tokens plus their compound-identifier parts.
    Private Shared Function NormalizeSet(ByVal values As IEnumerable(Of String)) As List(Of String)
        If values Is Nothing Then
            Return New List(Of String)()
        End If
        ' Each value contributes its normalized whole form and the parts from
        ' ExtractIdentifierComponentTokens; blanks are dropped, duplicates removed ignoring case,
        ' and the result sorted. Example: "dbo.Orders" contributes "dbo orders" plus its separate
        ' parts.
        Return values.SelectMany(Function(value) Enumerable.Concat(New String() {NormalizeToken(value)}, ExtractIdentifierComponentTokens(value))).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' Build a compact hash across validated learned links and validated match signals.
    Private Shared Function ComputeLearnedVocabularySignature(ByVal learnedVocabulary As KnowledgeRetrievalLearnedVocabulary, Optional ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing, Optional ByVal signatureName As String = "learned") As String
        ' Nothing returns an empty string without hashing and without reporting any progress.
        If learnedVocabulary Is Nothing Then
            Return ""
        End If
        Dim learnedLinks = If(learnedVocabulary.Links, New List(Of KnowledgeRetrievalLearnedLink)())
        Dim validatedMatches = If(learnedVocabulary.ValidatedMatches, New List(Of KnowledgeRetrievalValidatedMatch)())
        Dim normalizedSignatureName = (If(signatureName, "learned")).Trim()
        Dim linkPayloads As New List(Of String)()
        Dim linkCount As Integer = 0
        ReportLearnedSignatureProgress(progress, linkCount, learnedLinks.Count, $"Preparing {normalizedSignatureName} learned vocabulary link signature text.", "learned vocabulary links")
        For Each learnedLink In learnedLinks.Where(Function(link) link IsNot Nothing)
            linkCount += 1
            ' Weight and confidence are rounded to three decimals and sources are sorted, so tiny
            ' float differences and source order do not change the signature. Example: weights
            ' 3.4999 and 3.5001 both contribute 3.5.
            linkPayloads.Add($"{learnedLink.Token}>{learnedLink.RelatedToken}:{Math.Round(learnedLink.Weight, 3)}:{Math.Round(learnedLink.Confidence, 3)}:{learnedLink.EvidenceCount}:{String.Join(",", learnedLink.Sources.OrderBy(Function(source) source, StringComparer.OrdinalIgnoreCase))}")
            If linkCount = learnedLinks.Count OrElse linkCount Mod 5000 = 0 Then
                ReportLearnedSignatureProgress(progress, linkCount, learnedLinks.Count, $"Preparing {normalizedSignatureName} learned vocabulary link signature text.", "learned vocabulary links")
            End If
        Next
        ReportLearnedSignatureProgress(progress, linkPayloads.Count, linkPayloads.Count, $"Ordering {normalizedSignatureName} learned vocabulary link signature text.", "learned vocabulary links")
        ' Sorting both payload lists ignoring case makes the signature independent of the order
        ' links and matches were stored in.
        linkPayloads.Sort(StringComparer.OrdinalIgnoreCase)
        Dim validatedMatchPayloads As New List(Of String)()
        Dim validatedMatchCount As Integer = 0
        ReportLearnedSignatureProgress(progress, validatedMatchCount, validatedMatches.Count, $"Preparing {normalizedSignatureName} validated match signature text.", "validated matches")
        For Each validatedMatch In validatedMatches.Where(Function(match) match IsNot Nothing)
            validatedMatchCount += 1
            validatedMatchPayloads.Add($"{validatedMatch.Category}:{validatedMatch.SourceId}:{validatedMatch.RequestSignature}:{validatedMatch.EvidenceCount}:{validatedMatch.ValidationSource}")
            If validatedMatchCount = validatedMatches.Count OrElse validatedMatchCount Mod 500 = 0 Then
                ReportLearnedSignatureProgress(progress, validatedMatchCount, validatedMatches.Count, $"Preparing {normalizedSignatureName} validated match signature text.", "validated matches")
            End If
        Next
        ReportLearnedSignatureProgress(progress, validatedMatchPayloads.Count, validatedMatchPayloads.Count, $"Ordering {normalizedSignatureName} validated match signature text.", "validated matches")
        validatedMatchPayloads.Sort(StringComparer.OrdinalIgnoreCase)
        ReportLearnedSignatureProgress(progress, 0, 0, $"Hashing {normalizedSignatureName} learned vocabulary signature.", "learned vocabulary links")
        ' The double separator keeps the link section and the validated match section apart in the
        ' hashed text.
        Dim payload = $"{String.Join("|", linkPayloads).Trim()}||{String.Join("|", validatedMatchPayloads)}"
        Using hashProvider = SHA256.Create()
            Return Net48.ToHexString(hashProvider.ComputeHash(Encoding.UTF8.GetBytes(payload)))
        End Using
    End Function

    ' Normalize one token into stable lowercase search form.
    Private Shared Function NormalizeToken(ByVal value As String) As String
        Return NormalizeText(value)
    End Function

    ' Collapse whitespace in index text values.
    Private Shared Function TrimForIndex(ByVal text As String) As String
        Dim normalizedText = Regex.Replace(If(text, ""), "\s+", " ").Trim()
        Return normalizedText
    End Function

    ' Return the stable dictionary key for one index entry identity.
    Private Shared Function BuildEntryKey(ByVal category As String, ByVal sourceId As String) As String
        ' Both parts are trimmed and lowercased, so " Join_Rule " and "ABC" give "join_rule::abc";
        ' the dictionaries built on this key also compare ignoring case.
        Return $"{(If(category, "")).Trim().ToLowerInvariant()}::{(If(sourceId, "")).Trim().ToLowerInvariant()}"
    End Function

    ' Return a stable entry identity key for outer retrieval-index callers.
    Friend Shared Function BuildKeyForLookup(ByVal entry As KnowledgeRetrievalIndexEntry) As String
        ' Gives code outside this class the same identity that Build uses to pair old and new
        ' entries.
        Return KnowledgeRetrievalIndexBuilder.BuildEntryKey(entry.Category, entry.SourceId)
    End Function

    ' Rebuild the in-memory learned vocabulary from schema semantics, current retrieval entries, and validated matches.
    Private Function BuildLearnedVocabulary(ByVal connectionName As String, ByVal profile As ConnectionKnowledgeProfile, ByVal entries As IEnumerable(Of KnowledgeRetrievalIndexEntry), ByVal existingIndex As KnowledgeRetrievalIndex, Optional ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As KnowledgeRetrievalLearnedVocabulary
        Dim vocabulary As New KnowledgeRetrievalLearnedVocabulary() With {
            .Version = 1,
            .UpdatedAtUtc = DateTime.UtcNow
        }
        ' ToDictionary throws on a repeated key, so entries must already be unique by
        ' BuildEntryKey; Build meets this by passing the output of NormalizeIndexEntries.
        Dim normalizedEntries = If(entries, Enumerable.Empty(Of KnowledgeRetrievalIndexEntry)()).Where(Function(entry) entry IsNot Nothing).ToList()
        Dim normalizedEntryLookup As Dictionary(Of String, KnowledgeRetrievalIndexEntry) = normalizedEntries.ToDictionary(Function(entry) KnowledgeRetrievalIndexBuilder.BuildEntryKey(entry.Category, entry.SourceId), StringComparer.OrdinalIgnoreCase)
        Dim previousValidatedMatches = existingIndex?.LearnedVocabulary?.ValidatedMatches
        Dim validatedMatchCount As Integer = If(previousValidatedMatches Is Nothing, 0, previousValidatedMatches.Count)
        KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, 0, validatedMatchCount, "Normalizing previously validated Bridgit matches for learned vocabulary.", "validated matches")
        ' Old validated matches are kept only for entries that still exist, and records for the
        ' same entry and request signature are folded into one first.
        vocabulary.ValidatedMatches = KnowledgeRetrievalIndexBuilder.NormalizeValidatedMatches(previousValidatedMatches, normalizedEntryLookup)
        ' Accumulators are keyed "token=>related", one per direction of a pair, and each following
        ' stage adds weight and evidence into this shared dictionary before any filtering.
        Dim learnedLinkAccumulators As New Dictionary(Of String, LearnedLinkAccumulator)(StringComparer.OrdinalIgnoreCase)

        KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, 0, 0, "Loading schema signals for learned vocabulary.", "retrieval entries")
        ' LoadSchemaSignals runs again here, independently of its call in BuildEntries.
        Dim schemaSignals = Me.LoadSchemaSignals(connectionName, profile)
        Dim schemaSignalCount As Integer = 0
        KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, schemaSignalCount, schemaSignals.Count, "Linking schema descriptions to table and field tokens.", "schema signals")
        For Each schemaSignal In schemaSignals
            schemaSignalCount += 1
            ' Each column links its description words at weight 2.0 and its name parts at weight
            ' 1.5 to the normalized table and column names and their parts, all with source
            ' "schema". Example: a column described "customer order number" links customer, order
            ' and number to its table and column tokens, except pairs where one token contains the
            ' other.
            Dim schemaSources = NormalizeSet({schemaSignal.TableKey, schemaSignal.ColumnName})
            Dim descriptionTokens = SelectLearnableTokens(ExtractTokens(schemaSignal.Description, 3))
            AddBidirectionalLinks(learnedLinkAccumulators, descriptionTokens, schemaSources, "schema", 2.0, 1, DateTime.UtcNow)
            AddBidirectionalLinks(learnedLinkAccumulators, ExtractIdentifierComponentTokens(schemaSignal.ColumnName), schemaSources, "schema", 1.5, 1, DateTime.UtcNow)
            If schemaSignalCount = schemaSignals.Count OrElse schemaSignalCount Mod 500 = 0 Then
                KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, schemaSignalCount, schemaSignals.Count, "Linking schema descriptions to table and field tokens.", "schema signals")
            End If
        Next

        Dim entryCount As Integer = 0
        KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, entryCount, normalizedEntries.Count, "Linking knowledge text to schema tokens.", "retrieval entries")
        For Each entry In normalizedEntries
            entryCount += 1
            ' Generic tokens are the entry's words that are not identifiers; they are linked at
            ' weight 1.0 to its identifier, table, column and source-affinity tokens, with the
            ' entry's recency as validation time, which ties the wording of saved knowledge to
            ' schema names.
            Dim entryGenericTokens = SelectLearnableTokens(entry.Tokens.Except(entry.IdentifierTokens, StringComparer.OrdinalIgnoreCase))
            Dim schemaTokens = SelectLearnableTokens(entry.IdentifierTokens.Concat(entry.TableTokens).Concat(entry.ColumnTokens).Concat(entry.SourceAffinityTokens))
            AddBidirectionalLinks(learnedLinkAccumulators, entryGenericTokens, schemaTokens, "knowledge", 1.0, 1, entry.BehaviorRecencyUtc)
            If entryCount = normalizedEntries.Count OrElse entryCount Mod 500 = 0 Then
                KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, entryCount, normalizedEntries.Count, "Linking knowledge text to schema tokens.", "retrieval entries")
            End If
        Next

        Dim validatedMatchProcessedCount As Integer = 0
        KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, validatedMatchProcessedCount, vocabulary.ValidatedMatches.Count, "Applying validated Bridgit matches to learned vocabulary.", "validated matches")
        For Each validatedMatch In vocabulary.ValidatedMatches
            validatedMatchProcessedCount += 1
            ' Matches with no request tokens, whose entry is missing, or with fewer than 2 pieces
            ' of evidence add no links, though each still advances the progress count.
            If validatedMatch Is Nothing OrElse validatedMatch.RequestTokens Is Nothing OrElse validatedMatch.RequestTokens.Count = 0 Then
                If validatedMatchProcessedCount = vocabulary.ValidatedMatches.Count OrElse validatedMatchProcessedCount Mod 500 = 0 Then
                    KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, validatedMatchProcessedCount, vocabulary.ValidatedMatches.Count, "Applying validated Bridgit matches to learned vocabulary.", "validated matches")
                End If
                Continue For
            End If
            Dim matchedEntry As KnowledgeRetrievalIndexEntry = Nothing
            If Not normalizedEntryLookup.TryGetValue(KnowledgeRetrievalIndexBuilder.BuildEntryKey(validatedMatch.Category, validatedMatch.SourceId), matchedEntry) OrElse matchedEntry Is Nothing Then
                If validatedMatchProcessedCount = vocabulary.ValidatedMatches.Count OrElse validatedMatchProcessedCount Mod 500 = 0 Then
                    KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, validatedMatchProcessedCount, vocabulary.ValidatedMatches.Count, "Applying validated Bridgit matches to learned vocabulary.", "validated matches")
                End If
                Continue For
            End If
            If validatedMatch.EvidenceCount < 2 Then
                If validatedMatchProcessedCount = vocabulary.ValidatedMatches.Count OrElse validatedMatchProcessedCount Mod 500 = 0 Then
                    KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, validatedMatchProcessedCount, vocabulary.ValidatedMatches.Count, "Applying validated Bridgit matches to learned vocabulary.", "validated matches")
                End If
                Continue For
            End If
            Dim requestTokenSet = SelectLearnableTokens(validatedMatch.RequestTokens)
            ' Request words are linked to every token of the matched entry, including its plain
            ' text tokens.
            Dim sourceTokenSet = SelectLearnableTokens(matchedEntry.Tokens.Concat(matchedEntry.IdentifierTokens).Concat(matchedEntry.TableTokens).Concat(matchedEntry.ColumnTokens).Concat(matchedEntry.SourceAffinityTokens))
            ' Weight grows with evidence but stops growing at 6: evidence 2 gives 2.5 + 1.0 = 3.5,
            ' and evidence 10 gives 2.5 + 3.0 = 5.5; the evidence count and last validation time
            ' are carried into the links.
            Dim behaviorWeight = 2.5 + Math.Min(validatedMatch.EvidenceCount, 6) * 0.5
            AddBidirectionalLinks(learnedLinkAccumulators, requestTokenSet, sourceTokenSet, "behavior", behaviorWeight, validatedMatch.EvidenceCount, validatedMatch.LastValidatedAtUtc)
            If validatedMatchProcessedCount = vocabulary.ValidatedMatches.Count OrElse validatedMatchProcessedCount Mod 500 = 0 Then
                KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, validatedMatchProcessedCount, vocabulary.ValidatedMatches.Count, "Applying validated Bridgit matches to learned vocabulary.", "validated matches")
            End If
        Next

        Dim learnedLinksByToken As New Dictionary(Of String, List(Of LearnedLinkAccumulator))(StringComparer.OrdinalIgnoreCase)
        Dim retainedLearnedLinkCount As Integer = 0
        Dim processedLearnedLinkAccumulatorCount As Integer = 0
        Dim totalLearnedLinkAccumulatorCount As Integer = learnedLinkAccumulators.Count
        ReportLearnedVocabularyProgress(progress, processedLearnedLinkAccumulatorCount, totalLearnedLinkAccumulatorCount, "Filtering learned vocabulary link candidates.", "link candidates")
        ' Only accumulators passing IsRetainedLearnedLink are kept, bucketed by their source token
        ' so each token's links can be ranked together.
        For Each accumulator In learnedLinkAccumulators.Values
            processedLearnedLinkAccumulatorCount += 1
            If KnowledgeRetrievalIndexBuilder.IsRetainedLearnedLink(accumulator) Then
                retainedLearnedLinkCount += 1
                Dim linksForToken As List(Of LearnedLinkAccumulator) = Nothing
                If Not learnedLinksByToken.TryGetValue(accumulator.Token, linksForToken) Then
                    linksForToken = New List(Of LearnedLinkAccumulator)()
                    learnedLinksByToken(accumulator.Token) = linksForToken
                End If
                linksForToken.Add(accumulator)
            End If
            If processedLearnedLinkAccumulatorCount = totalLearnedLinkAccumulatorCount OrElse processedLearnedLinkAccumulatorCount Mod 5000 = 0 Then
                ReportLearnedVocabularyProgress(progress, processedLearnedLinkAccumulatorCount, totalLearnedLinkAccumulatorCount, $"Filtering learned vocabulary link candidates ({retainedLearnedLinkCount:N0} retained).", "link candidates")
            End If
        Next

        Dim selectedLearnedLinks As New List(Of LearnedLinkAccumulator)()
        Dim linksByToken = learnedLinksByToken.Values.ToList()
        Dim processedLearnedToken As Integer = 0
        ReportLearnedVocabularyProgress(progress, processedLearnedToken, linksByToken.Count, $"Selecting strongest learned vocabulary links from {retainedLearnedLinkCount:N0} retained candidate{If(retainedLearnedLinkCount = 1, "", "s")}.", "token groups")
        For Each tokenLinks In linksByToken
            processedLearnedToken += 1
            ' Each token keeps at most its 12 strongest links, ranked by weight, then evidence,
            ' then related token alphabetically, so the cut is the same for the same input.
            ' Example: a token with 20 retained links contributes 12.
            selectedLearnedLinks.AddRange(tokenLinks.OrderByDescending(Function(item) item.Weight).ThenByDescending(Function(item) item.EvidenceCount).ThenBy(Function(item) item.RelatedToken, StringComparer.OrdinalIgnoreCase).Take(12))
            If processedLearnedToken = linksByToken.Count OrElse processedLearnedToken Mod 1000 = 0 Then
                KnowledgeRetrievalIndexBuilder.ReportLearnedVocabularyProgress(progress, processedLearnedToken, linksByToken.Count, "Selecting strongest learned vocabulary links.", "token groups")
            End If
        Next

        Dim learnedLinksToPersist As New List(Of KnowledgeRetrievalLearnedLink)()
        Dim processedLearnedLinkCount As Integer = 0
        Dim totalVocabularyLinkCount As Integer = selectedLearnedLinks.Count
        ReportLearnedVocabularyProgress(progress, processedLearnedLinkCount, totalVocabularyLinkCount, "Finalizing learned vocabulary links.", "learned vocabulary links")
        ' Links are written strongest first with alphabetical tie-breaks, so the saved order is
        ' repeatable.
        For Each accumulator In selectedLearnedLinks.OrderByDescending(Function(item) item.Weight).ThenBy(Function(item) item.Token, StringComparer.OrdinalIgnoreCase).ThenBy(Function(item) item.RelatedToken, StringComparer.OrdinalIgnoreCase)
            processedLearnedLinkCount += 1
            ' Confidence rises with evidence and with the number of sources and is capped at 1.0:
            ' evidence 3 from one source gives 0.25 + 0.36 + 0.08 = 0.69, and evidence 4 from two
            ' sources gives 0.25 + 0.48 + 0.16 = 0.89; weight and confidence are rounded to three
            ' decimals.
            learnedLinksToPersist.Add(New KnowledgeRetrievalLearnedLink() With {
                .Token = accumulator.Token,
                .RelatedToken = accumulator.RelatedToken,
                .Sources = accumulator.Sources.OrderBy(Function(source) source, StringComparer.OrdinalIgnoreCase).ToList(),
                .Weight = Math.Round(accumulator.Weight, 3),
                .Confidence = Math.Round(Math.Min(1.0, 0.25 + accumulator.EvidenceCount * 0.12 + accumulator.Sources.Count * 0.08), 3),
                .EvidenceCount = accumulator.EvidenceCount,
                .LastValidatedAtUtc = accumulator.LastValidatedAtUtc
            })
            If processedLearnedLinkCount = totalVocabularyLinkCount OrElse processedLearnedLinkCount Mod 5000 = 0 Then
                ReportLearnedVocabularyProgress(progress, processedLearnedLinkCount, totalVocabularyLinkCount, "Finalizing learned vocabulary links.", "learned vocabulary links")
            End If
        Next
        vocabulary.Links = learnedLinksToPersist
        ReportLearnedVocabularyProgress(progress, vocabulary.Links.Count, vocabulary.Links.Count, $"Learned vocabulary contains {vocabulary.Links.Count:N0} learned link{If(vocabulary.Links.Count = 1, "", "s")}.", "learned vocabulary links")
        Return vocabulary
    End Function

    ' Keep the best normalized validation record for each repeated Bridgit shape.
    Private Shared Function NormalizeValidatedMatches(ByVal matches As IEnumerable(Of KnowledgeRetrievalValidatedMatch), ByVal entryLookup As IDictionary(Of String, KnowledgeRetrievalIndexEntry)) As List(Of KnowledgeRetrievalValidatedMatch)
        If matches Is Nothing Then
            Return New List(Of KnowledgeRetrievalValidatedMatch)()
        End If
        ' A record is dropped when it is Nothing, lacks a category, source id or request
        ' signature, or points at an entry not in the lookup; the rest are grouped by entry key
        ' plus request signature ignoring case, and the result is ordered by evidence, then by
        ' latest validation.
        Return matches.Where(Function(match) match IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(match.Category) AndAlso Not String.IsNullOrWhiteSpace(match.SourceId) AndAlso Not String.IsNullOrWhiteSpace(match.RequestSignature) AndAlso entryLookup.ContainsKey(KnowledgeRetrievalIndexBuilder.BuildEntryKey(match.Category, match.SourceId))).GroupBy(Function(match) $"{KnowledgeRetrievalIndexBuilder.BuildEntryKey(match.Category, match.SourceId)}::{match.RequestSignature}", StringComparer.OrdinalIgnoreCase).Select(
            Function(group)
                ' The most recently validated record supplies the identity, text and validation
                ' source, while the request tokens are the normalized union over the group and
                ' evidence is summed, each record counting as at least 1. Example: records with
                ' evidence 0 and 3 merge to evidence 4.
                Dim bestMatch = group.OrderByDescending(Function(item) item.LastValidatedAtUtc).First()
                Return New KnowledgeRetrievalValidatedMatch() With {
                    .Category = bestMatch.Category,
                    .SourceId = bestMatch.SourceId,
                    .ShapeSignature = (If(bestMatch.ShapeSignature, "")).Trim(),
                    .RequestSignature = bestMatch.RequestSignature,
                    .RequestText = KnowledgeRetrievalIndexBuilder.TrimForIndex(bestMatch.RequestText),
                    .RequestTokens = group.SelectMany(Function(item) If(item.RequestTokens, New List(Of String)())).Select(Function(token) KnowledgeRetrievalVocabulary.NormalizeScoringToken(token)).Where(Function(token) KnowledgeRetrievalVocabulary.IsLearnableToken(token)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
                    .ValidationSource = bestMatch.ValidationSource,
                    .EvidenceCount = group.Sum(Function(item) Math.Max(1, item.EvidenceCount)),
                    .LastValidatedAtUtc = bestMatch.LastValidatedAtUtc
                }
            End Function).OrderByDescending(Function(match) match.EvidenceCount).ThenByDescending(Function(match) match.LastValidatedAtUtc).ToList()
    End Function

    ' Load dataset-wide schema descriptions for field/table learned vocabulary links.
    Private Function LoadSchemaSignals(ByVal connectionName As String, ByVal profile As ConnectionKnowledgeProfile) As List(Of SchemaSignal)
        Dim result As New List(Of SchemaSignal)()
        ' These guards also apply with a captured catalog: without a profile, a discovery query or
        ' a connection name no signals are produced, so no schema entries and no schema links are
        ' built.
        If profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) OrElse String.IsNullOrWhiteSpace(connectionName) Then
            Return result
        End If
        ' Any failure while building or reading the catalog is passed on to the caller, so no
        ' partial signal list is returned. BuildCatalogAsync is waited on synchronously, so
        ' the calling thread blocks until it finishes.
        Try
            ' A captured catalog is the same object BuildEntries used; otherwise a catalog is
            ' built for the connection with no cancellation token.
            Dim catalog = If(Me.useCapturedCatalog, Me.capturedCatalog, (New ReportBuilderSchemaContextService()).BuildCatalogAsync(connectionName, CancellationToken.None, False, Nothing).GetAwaiter().GetResult())
            If catalog Is Nothing OrElse catalog.Tables Is Nothing Then
                Return result
            End If
            For Each table In catalog.Tables
                If table Is Nothing OrElse table.Columns Is Nothing Then
                    Continue For
                End If
                For Each column In table.Columns
                    ' A column is skipped when it is Nothing or when its table key or name is
                    ' blank, since those two form the signal's identity.
                    If column Is Nothing OrElse String.IsNullOrWhiteSpace(table.Key) OrElse String.IsNullOrWhiteSpace(column.Name) Then
                        Continue For
                    End If
                    ' Every signal carries the catalog's fingerprint, which later becomes the
                    ' first part of the schema entries' source ids; data type and description
                    ' default to empty strings.
                    result.Add(New SchemaSignal() With {
                        .TableKey = table.Key.Trim(),
                        .ColumnName = column.Name.Trim(),
                        .DataType = (If(column.DataType, "")).Trim(),
                        .Description = (If(column.Description, "")).Trim(),
                        .SchemaFingerprint = (If(catalog.SchemaFingerprint, "")).Trim()
                    })
                Next
            Next
        Catch
            Throw
        End Try
        Return result
    End Function

    ' Read a schema row value from the first matching column name without assuming every deployment exposes the same catalog shape.
    Private Shared Function ReadSchemaRowValue(ByVal row As DataRow, ByVal candidateNames As IEnumerable(Of String)) As String
        If row Is Nothing OrElse candidateNames Is Nothing Then
            Return ""
        End If
        ' Candidates are tried in order, first by direct column lookup and then by a
        ' case-insensitive scan; a DBNull value moves on to the next candidate, and no match gives
        ' an empty string.
        For Each candidateName In candidateNames
            If row.Table.Columns.Contains(candidateName) AndAlso row(candidateName) IsNot DBNull.Value Then
                Return Convert.ToString(row(candidateName)).Trim()
            End If
        Next
        For Each candidateName In candidateNames
            Dim matchedColumn = row.Table.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(column) String.Equals(column.ColumnName, candidateName, StringComparison.OrdinalIgnoreCase))
            If matchedColumn IsNot Nothing AndAlso row(matchedColumn) IsNot DBNull.Value Then
                Return Convert.ToString(row(matchedColumn)).Trim()
            End If
        Next
        Return ""
    End Function

    ' Apply validated vocabulary links as transient token boosts for vectors and lexical fallback.
    Private Shared Sub ApplyLearnedTokensToEntries(ByVal entries As IEnumerable(Of KnowledgeRetrievalIndexEntry), ByVal learnedVocabulary As KnowledgeRetrievalLearnedVocabulary, Optional ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing)
        If entries Is Nothing Then
            Return
        End If
        Dim entryList = entries.Where(Function(item) item IsNot Nothing).ToList()
        ' The link lookup is built once and shared by all entries, whereas the Friend
        ' ExpandLearnedTokens overload builds one on every call.
        Dim learnedLinkLookup = KnowledgeRetrievalIndexBuilder.BuildLearnedLinkLookup(learnedVocabulary, progress)
        Dim processedEntryCount As Integer = 0
        ReportApplyingLearnedVocabularyProgress(progress, processedEntryCount, entryList.Count, "Applying learned vocabulary links to retrieval entries.", "retrieval entries")
        For Each entry In entryList
            processedEntryCount += 1
            ' Base tokens combine the plain, identifier, table, column, source-affinity, measure,
            ' date and grouping lists, while synonym, dimension and description tokens are not
            ' expanded; the result replaces any earlier LearnedTokens.
            Dim baseTokens = entry.Tokens.Concat(entry.IdentifierTokens).Concat(entry.TableTokens).Concat(entry.ColumnTokens).Concat(entry.SourceAffinityTokens).Concat(entry.MeasureTokens).Concat(entry.DateTokens).Concat(entry.GroupingTokens)
            entry.LearnedTokens = KnowledgeRetrievalIndexBuilder.ExpandLearnedTokens(baseTokens, learnedLinkLookup)
            If processedEntryCount = entryList.Count OrElse processedEntryCount Mod 500 = 0 Then
                ReportApplyingLearnedVocabularyProgress(progress, processedEntryCount, entryList.Count, "Applying learned vocabulary links to retrieval entries.", "retrieval entries")
            End If
        Next
    End Sub

    ' Build an in-memory lookup from token to related learned tokens without mutating the saved vocabulary graph.
    Private Shared Function BuildLearnedLinkLookup(ByVal learnedVocabulary As KnowledgeRetrievalLearnedVocabulary, Optional ByVal progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As Dictionary(Of String, List(Of KnowledgeRetrievalLearnedLink))
        Dim lookup As New Dictionary(Of String, List(Of KnowledgeRetrievalLearnedLink))(StringComparer.OrdinalIgnoreCase)
        Dim learnedLinks = If(learnedVocabulary?.Links, New List(Of KnowledgeRetrievalLearnedLink)())
        Dim indexedLinkCount As Integer = 0
        ReportIndexingLearnedVocabularyLinksProgress(progress, indexedLinkCount, learnedLinks.Count, "Indexing learned vocabulary links for retrieval entries.", "learned vocabulary links")
        For Each learnedLink In learnedLinks.Where(Function(item) item IsNot Nothing)
            indexedLinkCount += 1
            ' Links are keyed by the normalized source token and kept only when both ends pass
            ' IsLearnableToken; a token can hold several links, kept in their saved order.
            Dim token = KnowledgeRetrievalVocabulary.NormalizeScoringToken(learnedLink.Token)
            If KnowledgeRetrievalVocabulary.IsLearnableToken(token) AndAlso KnowledgeRetrievalVocabulary.IsLearnableToken(learnedLink.RelatedToken) Then
                Dim links As List(Of KnowledgeRetrievalLearnedLink) = Nothing
                If Not lookup.TryGetValue(token, links) Then
                    links = New List(Of KnowledgeRetrievalLearnedLink)()
                    lookup(token) = links
                End If
                links.Add(learnedLink)
            End If
            If indexedLinkCount = learnedLinks.Count OrElse indexedLinkCount Mod 5000 = 0 Then
                ReportIndexingLearnedVocabularyLinksProgress(progress, indexedLinkCount, learnedLinks.Count, $"Indexing learned vocabulary links for retrieval entries ({lookup.Count:N0} learned tokens indexed).", "learned vocabulary links")
            End If
        Next
        Return lookup
    End Function

    ' Expand vocabulary links from a base token list into transient weighted learned tokens.
    Friend Shared Function ExpandLearnedTokens(ByVal baseTokens As IEnumerable(Of String), ByVal learnedVocabulary As KnowledgeRetrievalLearnedVocabulary) As List(Of KnowledgeRetrievalWeightedToken)
        ' Builds a fresh lookup on every call with no progress reporting, so each call pays for
        ' indexing the whole vocabulary.
        Return KnowledgeRetrievalIndexBuilder.ExpandLearnedTokens(baseTokens, KnowledgeRetrievalIndexBuilder.BuildLearnedLinkLookup(learnedVocabulary, Nothing))
    End Function

    ' Expand one token list with vocabulary links, carrying each target token's strongest learned link strength.
    Private Shared Function ExpandLearnedTokens(ByVal baseTokens As IEnumerable(Of String), ByVal learnedLinkLookup As IDictionary(Of String, List(Of KnowledgeRetrievalLearnedLink))) As List(Of KnowledgeRetrievalWeightedToken)
        Dim accepted As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        ' Every distinct learnable base token starts at weight 1.0.
        For Each token In If(baseTokens, Enumerable.Empty(Of String)()).Select(Function(item) KnowledgeRetrievalVocabulary.NormalizeScoringToken(item)).Where(Function(item) KnowledgeRetrievalVocabulary.IsLearnableToken(item)).Distinct(StringComparer.OrdinalIgnoreCase)
            accepted(token) = Math.Max(If(accepted.ContainsKey(token), accepted(token), 0.0), 1.0)
        Next

        If learnedLinkLookup IsNot Nothing Then
            ' Iterates a snapshot of the base tokens, so expansion goes one hop only: related
            ' tokens added below are not expanded themselves.
            For Each token In accepted.Keys.ToList()
                Dim links As List(Of KnowledgeRetrievalLearnedLink) = Nothing
                If learnedLinkLookup.TryGetValue(token, links) Then
                    For Each learnedLink In links.Where(Function(item) item IsNot Nothing AndAlso KnowledgeRetrievalVocabulary.IsLearnableToken(item.RelatedToken))
                        Dim relatedToken = KnowledgeRetrievalVocabulary.NormalizeScoringToken(learnedLink.RelatedToken)
                        ' The boost is weight times confidence, with confidence floored at 0.2 and
                        ' the product clamped to 0.1 to 3.0; a token reached by several links
                        ' keeps its largest value. Example: weight 3.5 and confidence 0.77 give
                        ' 2.695, while 5.5 and 0.89 give 4.895, capped at 3.0; a base token can be
                        ' raised above 1.0 this way but never lowered.
                        Dim boost = Math.Max(0.1, Math.Min(3.0, learnedLink.Weight * Math.Max(0.2, learnedLink.Confidence)))
                        accepted(relatedToken) = Math.Max(If(accepted.ContainsKey(relatedToken), accepted(relatedToken), 0.0), boost)
                    Next
                End If
            Next
        End If

        ' Output is ordered by weight descending, then by token, with weights rounded to three
        ' decimals.
        Return accepted.OrderByDescending(Function(item) item.Value).ThenBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase).Select(Function(item) New KnowledgeRetrievalWeightedToken() With {
            .Token = item.Key,
            .Weight = Math.Round(item.Value, 3)
        }).ToList()
    End Function

    ' Add one bidirectional token link group to the accumulator dictionary.
    Private Shared Sub AddBidirectionalLinks(ByVal accumulators As IDictionary(Of String, LearnedLinkAccumulator), ByVal leftTokens As IEnumerable(Of String), ByVal rightTokens As IEnumerable(Of String), ByVal source As String, ByVal weight As Double, ByVal evidenceCount As Integer, ByVal validatedAtUtc As DateTime?)
        Dim leftList = KnowledgeRetrievalIndexBuilder.SelectLearnableTokens(leftTokens)
        Dim rightList = KnowledgeRetrievalIndexBuilder.SelectLearnableTokens(rightTokens)
        ' Both sides are normalized and de-duplicated first; if either side is empty there are no
        ' pairs, so nothing is added.
        If leftList.Count = 0 OrElse rightList.Count = 0 Then
            Return
        End If
        For Each leftToken In leftList
            For Each rightToken In rightList
                ' Pairs where one token equals or contains the other are skipped, so "customer" is
                ' not linked to "customerid"; every other pair is added in both directions with
                ' the same weight.
                If String.Equals(leftToken, rightToken, StringComparison.OrdinalIgnoreCase) OrElse leftToken.Contains(rightToken, StringComparison.OrdinalIgnoreCase) OrElse rightToken.Contains(leftToken, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                KnowledgeRetrievalIndexBuilder.AddLink(accumulators, leftToken, rightToken, source, weight, evidenceCount, validatedAtUtc)
                KnowledgeRetrievalIndexBuilder.AddLink(accumulators, rightToken, leftToken, source, weight, evidenceCount, validatedAtUtc)
            Next
        Next
    End Sub

    ' Add or merge one directional token link accumulation.
    Private Shared Sub AddLink(ByVal accumulators As IDictionary(Of String, LearnedLinkAccumulator), ByVal token As String, ByVal relatedToken As String, ByVal source As String, ByVal weight As Double, ByVal evidenceCount As Integer, ByVal validatedAtUtc As DateTime?)
        If String.IsNullOrWhiteSpace(token) OrElse String.IsNullOrWhiteSpace(relatedToken) Then
            Return
        End If
        ' Both ends are normalized again so the key matches whatever form the caller used, and
        ' repeated calls for one pair add up. Example: a description word linked to the same
        ' column token by three schema signals at 2.0 ends with weight 6.0, evidence 3 and sources
        ' {schema}.
        Dim accumulatorKey = $"{KnowledgeRetrievalVocabulary.NormalizeScoringToken(token)}=>{KnowledgeRetrievalVocabulary.NormalizeScoringToken(relatedToken)}"
        Dim accumulator As LearnedLinkAccumulator = Nothing
        If Not accumulators.TryGetValue(accumulatorKey, accumulator) Then
            accumulator = New LearnedLinkAccumulator() With {
                .Token = KnowledgeRetrievalVocabulary.NormalizeScoringToken(token),
                .RelatedToken = KnowledgeRetrievalVocabulary.NormalizeScoringToken(relatedToken)
            }
            accumulators(accumulatorKey) = accumulator
        End If
        accumulator.Sources.Add((If(source, "")).Trim())
        ' Weight contributions are floored at 0.1 and evidence at 1, so a zero or negative input
        ' still counts as one observation.
        accumulator.Weight += Math.Max(0.1, weight)
        accumulator.EvidenceCount += Math.Max(1, evidenceCount)
        ' The validation time only moves forward; a Nothing time leaves the stored value
        ' unchanged.
        If validatedAtUtc.HasValue AndAlso (Not accumulator.LastValidatedAtUtc.HasValue OrElse validatedAtUtc.Value > accumulator.LastValidatedAtUtc.Value) Then
            accumulator.LastValidatedAtUtc = validatedAtUtc.Value
        End If
    End Sub

    ' Determine whether an accumulated token link is strong or repeated enough to retain.
    Private Shared Function IsRetainedLearnedLink(ByVal item As LearnedLinkAccumulator) As Boolean
        If item Is Nothing OrElse Not KnowledgeRetrievalVocabulary.IsLearnableToken(item.Token) OrElse Not KnowledgeRetrievalVocabulary.IsLearnableToken(item.RelatedToken) Then
            Return False
        End If
        ' A link seen only from behavior needs at least 2 pieces of evidence; a link that also
        ' came from schema or knowledge text is not held to this rule.
        If item.Sources.Contains("behavior") AndAlso item.EvidenceCount < 2 AndAlso item.Sources.Count = 1 Then
            Return False
        End If
        ' Otherwise the summed weight must reach 1.0, which a single schema contribution of 2.0 or
        ' 1.5, or a single knowledge contribution of 1.0, already meets.
        Return item.Weight >= 1.0
    End Function

    ' Normalize and filter one token set down to learnable semantic tokens.
    Private Shared Function SelectLearnableTokens(ByVal tokens As IEnumerable(Of String)) As List(Of String)
        If tokens Is Nothing Then
            Return New List(Of String)()
        End If
        ' The same normalize, filter, de-duplicate and sort steps used throughout, so token sets
        ' passed to AddBidirectionalLinks are stable and free of case variants.
        Return tokens.Select(Function(token) KnowledgeRetrievalVocabulary.NormalizeScoringToken(token)).Where(Function(token) KnowledgeRetrievalVocabulary.IsLearnableToken(token)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' Extract compound-identifier parts so schema descriptions can link customerId to customer, id, and other component terms.
    Private Shared Function ExtractIdentifierComponentTokens(ByVal value As String) As IEnumerable(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Brackets, dots, hyphens, spaces and underscores all act as separators before the
        ' camel-case split. Example: "[dbo].[order_total]" gives candidates dbo, order and total,
        ' and "CustomerOrderId" gives Customer, Order and Id, each kept only if IsLearnableToken
        ' accepts its NormalizeScoringToken form.
        Dim rawParts = (If(value, "")).Replace("[", " ").Replace("]", " ").Replace(".", " ").Replace("-", " ").Split({" "c, "_"c}, StringSplitOptions.RemoveEmptyEntries)
        For Each rawPart In rawParts
            Dim camelSplitParts = CamelCaseBoundaryPattern.Split(rawPart)
            For Each camelSplitPart In camelSplitParts
                Dim normalizedToken = KnowledgeRetrievalVocabulary.NormalizeScoringToken(camelSplitPart)
                If KnowledgeRetrievalVocabulary.IsLearnableToken(normalizedToken) Then
                    tokens.Add(normalizedToken)
                End If
            Next
        Next
        Return tokens
    End Function

    ' Accumulate one directional learned token link before it is filtered and persisted.
    Private NotInheritable Class LearnedLinkAccumulator
        ''' <summary>
        ''' One instance per direction of a token pair; Sources collects the distinct stages that
        ''' contributed, such as schema, knowledge or behavior, and Weight and EvidenceCount are
        ''' running sums.
        ''' </summary>
        Public Property Token As String = ""
        Public Property RelatedToken As String = ""
        Public Property Sources As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property Weight As Double
        Public Property EvidenceCount As Integer
        Public Property LastValidatedAtUtc As DateTime?
    End Class

    ' Temporary record for schema catalog descriptions used in learned vocabulary links.
    Private NotInheritable Class SchemaSignal
        ''' <summary>
        ''' When created by LoadSchemaSignals, TableKey and ColumnName are trimmed and never blank,
        ''' and they form the identity of the signal.
        ''' </summary>
        Public Property TableKey As String = ""
        Public Property ColumnName As String = ""
        Public Property DataType As String = ""
        Public Property Description As String = ""
        Public Property SchemaFingerprint As String = ""
    End Class

End Class
