' Provides shared helpers for the connection knowledge store: copies of outcome records, learning
' candidates, validation history, user memories, vocabulary entries and context limits, plus
' folder paths and join-rule refresh bookkeeping. Each clone helper returns a new object whose
' fields are set from the source. Each one turns a null argument into a default object, and
' several also normalize values by trimming strings, clamping counts and filling missing
' timestamps. The path helpers form a chain: ResolveChatLogsDirectory builds on
' ResolveKnowledgeRootPath, which cleans the connection name through SanitizePathSegment.
Imports System.IO

Partial Public Class ConnectionKnowledgeStore

    ''' <summary>
    ''' In session-overlay mode nothing is written to disk, so the root folder is left alone.
    ''' Otherwise _rootPath is created only when it is missing. _rootPath must already hold a path,
    ''' because it is not resolved here.
    ''' </summary>
    Private Sub EnsureDirectories()
        If ConnectionKnowledgePersistenceScope.Mode = KnowledgePersistenceMode.SessionOverlay Then
            Return
        End If

        If Directory.Exists(_rootPath) = False Then
            Directory.CreateDirectory(_rootPath)
        End If
    End Sub

    ''' <summary>
    ''' Returns a normalized copy rather than a plain one. A null record yields a default record
    ''' instead of Nothing. String fields turn null into empty text and are trimmed. Kind, role and
    ''' last outcome kind go through their Normalize helpers. Evidence counts and LastResultRowCount
    ''' are clamped to zero or above. LastOutcomeCreditWeight is clamped to 0..1, so 1.4 becomes 1
    ''' and -0.2 becomes 0. The score fields and OutcomeScoreTotal are copied without clamping.
    ''' </summary>
    Public Shared Function CloneRetrievalOutcomeRecord(outcomeRecord As KnowledgeRetrievalOutcomeRecord) As KnowledgeRetrievalOutcomeRecord
        If outcomeRecord Is Nothing Then
            Return New KnowledgeRetrievalOutcomeRecord()
        End If

        ' A blank RequestSignature is rebuilt from the raw RequestText through
        ' BuildRequestSignature, while a present one is only trimmed. FirstSeenAtUtc and
        ' LastSeenAtUtc become the current UTC time unless they differ from Nothing. The positive,
        ' negative and ambiguous timestamps are copied as they are.
        Return New KnowledgeRetrievalOutcomeRecord With {
            .Id = outcomeRecord.Id,
            .CandidateKind = NormalizeRetrievalOutcomeCandidateKind(outcomeRecord.CandidateKind),
            .CandidateId = If(outcomeRecord.CandidateId, "").Trim(),
            .RequestSignature = If(String.IsNullOrWhiteSpace(outcomeRecord.RequestSignature), BuildRequestSignature(outcomeRecord.RequestText), outcomeRecord.RequestSignature.Trim()),
            .RequestText = If(outcomeRecord.RequestText, "").Trim(),
            .StageName = If(outcomeRecord.StageName, "").Trim(),
            .ProviderKind = If(outcomeRecord.ProviderKind, "").Trim(),
            .ProviderVersion = If(outcomeRecord.ProviderVersion, "").Trim(),
            .SchemaFingerprint = If(outcomeRecord.SchemaFingerprint, "").Trim(),
            .SelectionRole = NormalizeRetrievalOutcomeSelectionRole(outcomeRecord.SelectionRole),
            .SelectionSource = If(outcomeRecord.SelectionSource, "").Trim(),
            .SentSection = If(outcomeRecord.SentSection, "").Trim(),
            .SelectionReason = If(outcomeRecord.SelectionReason, "").Trim(),
            .EvidenceCount = Math.Max(0, outcomeRecord.EvidenceCount),
            .PositiveEvidenceCount = Math.Max(0, outcomeRecord.PositiveEvidenceCount),
            .NegativeEvidenceCount = Math.Max(0, outcomeRecord.NegativeEvidenceCount),
            .AmbiguousEvidenceCount = Math.Max(0, outcomeRecord.AmbiguousEvidenceCount),
            .OutcomeScoreTotal = outcomeRecord.OutcomeScoreTotal,
            .LastOutcomeScore = outcomeRecord.LastOutcomeScore,
            .FirstSeenAtUtc = If(outcomeRecord.FirstSeenAtUtc <> Nothing, outcomeRecord.FirstSeenAtUtc, DateTime.UtcNow),
            .LastSeenAtUtc = If(outcomeRecord.LastSeenAtUtc <> Nothing, outcomeRecord.LastSeenAtUtc, DateTime.UtcNow),
            .LastPositiveAtUtc = outcomeRecord.LastPositiveAtUtc,
            .LastNegativeAtUtc = outcomeRecord.LastNegativeAtUtc,
            .LastAmbiguousAtUtc = outcomeRecord.LastAmbiguousAtUtc,
            .LastOutcomeKind = NormalizeRetrievalOutcomeKind(outcomeRecord.LastOutcomeKind),
            .LastIssueSummary = If(outcomeRecord.LastIssueSummary, "").Trim(),
            .LastChatId = If(outcomeRecord.LastChatId, "").Trim(),
            .LastConversationInstanceId = If(outcomeRecord.LastConversationInstanceId, "").Trim(),
            .LastResultRowCount = Math.Max(0, outcomeRecord.LastResultRowCount),
            .LastScore = outcomeRecord.LastScore,
            .LastRecallScore = outcomeRecord.LastRecallScore,
            .LastSemanticScore = outcomeRecord.LastSemanticScore,
            .LastStructuredScore = outcomeRecord.LastStructuredScore,
            .LastExactScore = outcomeRecord.LastExactScore,
            .LastLexicalScore = outcomeRecord.LastLexicalScore,
            .LastSynonymScore = outcomeRecord.LastSynonymScore,
            .LastLearnedScore = outcomeRecord.LastLearnedScore,
            .LastIdentifierScore = outcomeRecord.LastIdentifierScore,
            .LastOutcomeScoreContribution = outcomeRecord.LastOutcomeScoreContribution,
            .LastOutcomeCreditWeight = Math.Max(0R, Math.Min(1R, outcomeRecord.LastOutcomeCreditWeight))
    }
    End Function

    ''' <summary>
    ''' Copies every candidate property one to one, with no trimming or clamping, unlike the
    ''' outcome-record clone. A null candidate gives a new default candidate.
    ''' </summary>
    Public Shared Function CloneLearningCandidate(candidate As KnowledgeLearningCandidate) As KnowledgeLearningCandidate
        If candidate Is Nothing Then
            Return New KnowledgeLearningCandidate()
        End If

        Return New KnowledgeLearningCandidate With {
            .Id = candidate.Id,
            .CreatedAtUtc = candidate.CreatedAtUtc,
            .LastObservedAtUtc = candidate.LastObservedAtUtc,
            .EvidenceCount = candidate.EvidenceCount,
            .CandidateKind = candidate.CandidateKind,
            .State = candidate.State,
            .IncidentKey = candidate.IncidentKey,
            .ArchivedReason = candidate.ArchivedReason,
            .SourceEventType = candidate.SourceEventType,
            .SourceChatId = candidate.SourceChatId,
            .ConversationInstanceId = candidate.ConversationInstanceId,
            .UserRequest = candidate.UserRequest,
            .EffectiveUserRequest = candidate.EffectiveUserRequest,
            .QueryAction = candidate.QueryAction,
            .ReasonCode = candidate.ReasonCode,
            .ValidationSource = candidate.ValidationSource,
            .IssueSummary = candidate.IssueSummary,
            .FailedSql = candidate.FailedSql,
            .CorrectedSql = candidate.CorrectedSql,
            .Sql = candidate.Sql,
            .AssistantExplanation = candidate.AssistantExplanation,
            .ProviderKind = candidate.ProviderKind,
            .ProviderVersion = candidate.ProviderVersion,
            .SchemaFingerprint = candidate.SchemaFingerprint,
            .ResultRowCount = candidate.ResultRowCount,
            .PromotionTargetKind = candidate.PromotionTargetKind,
            .PromotionTargetId = candidate.PromotionTargetId,
            .SuggestedFixtureJson = candidate.SuggestedFixtureJson,
            .Notes = candidate.Notes,
            .ConfidenceScore = candidate.ConfidenceScore
        }
    End Function

    ''' <summary>
    ''' Always returns a new list and never Nothing, so callers can add to or remove from the result
    ''' without touching the source collection. A null history gives an empty list.
    ''' </summary>
    Private Shared Function CloneSuccessfulQueryValidationHistory(history As IEnumerable(Of KnowledgeSuccessfulQueryValidationEvent)) As List(Of KnowledgeSuccessfulQueryValidationEvent)
        Dim clonedHistory As New List(Of KnowledgeSuccessfulQueryValidationEvent)()
        If history Is Nothing Then
            Return clonedHistory
        End If

        For Each validationEvent In history
            ' Null events are dropped rather than copied as empty events, so the result can be
            ' shorter than the input.
            If validationEvent Is Nothing Then
                Continue For
            End If

            clonedHistory.Add(New KnowledgeSuccessfulQueryValidationEvent() With {
            .ValidatedAtUtc = validationEvent.ValidatedAtUtc,
            .ValidationSource = validationEvent.ValidationSource,
            .ProviderKind = validationEvent.ProviderKind,
            .ProviderVersion = validationEvent.ProviderVersion,
            .SchemaFingerprint = validationEvent.SchemaFingerprint,
            .Outcome = validationEvent.Outcome,
            .IssueSummary = validationEvent.IssueSummary,
            .RepairAttemptCount = validationEvent.RepairAttemptCount,
            .ResultRowCount = validationEvent.ResultRowCount
        })
        Next

        Return clonedHistory
    End Function

    ''' <summary>
    ''' Copies the six memory fields unchanged. A null memory gives a default memory.
    ''' </summary>
    Public Shared Function CloneUserMemory(memory As KnowledgeUserMemory) As KnowledgeUserMemory
        If memory Is Nothing Then
            Return New KnowledgeUserMemory()
        End If

        Return New KnowledgeUserMemory With {
            .Id = memory.Id,
            .CreatedAtUtc = memory.CreatedAtUtc,
            .Content = memory.Content,
            .Kind = memory.Kind,
            .Importance = memory.Importance,
            .Scope = memory.Scope
        }
    End Function

    ''' <summary>
    ''' Variants and Notes pass through their normalize helpers. The descriptive text fields, from
    ''' Meaning to EvidenceSource, turn null into empty text and are trimmed. Term, Scope,
    ''' AppliesTo, Source, IsEnabled and ConfidenceScore are copied unchanged.
    ''' </summary>
    Public Shared Function CloneSchemaVocabularyEntry(entry As KnowledgeSchemaVocabularyEntry) As KnowledgeSchemaVocabularyEntry
        If entry Is Nothing Then
            Return New KnowledgeSchemaVocabularyEntry()
        End If

        Return New KnowledgeSchemaVocabularyEntry With {
            .Id = entry.Id,
            .CreatedAtUtc = entry.CreatedAtUtc,
            .LastUsedAtUtc = entry.LastUsedAtUtc,
            .Term = entry.Term,
            .Variants = NormalizeSchemaVocabularyTerms(entry.Variants),
            .Scope = entry.Scope,
            .AppliesTo = entry.AppliesTo,
            .Notes = NormalizeSchemaVocabularyNotes(entry.Notes),
            .Meaning = If(entry.Meaning, "").Trim(),
            .Units = If(entry.Units, "").Trim(),
            .RowGrain = If(entry.RowGrain, "").Trim(),
            .RelationshipMultiplicity = If(entry.RelationshipMultiplicity, "").Trim(),
            .AggregationGuidance = If(entry.AggregationGuidance, "").Trim(),
            .EvidenceSource = If(entry.EvidenceSource, "").Trim(),
            .IsEnabled = entry.IsEnabled,
            .Source = entry.Source,
            .ConfidenceScore = entry.ConfidenceScore
        }
    End Function

    ''' <summary>
    ''' The default values come from the KnowledgeContextLimits constructor. CloneContextLimits uses
    ''' this method as its fallback for a null argument.
    ''' </summary>
    Public Shared Function CreateDefaultContextLimits() As KnowledgeContextLimits
        Return New KnowledgeContextLimits()
    End Function

    Public Shared Function CloneContextLimits(limits As KnowledgeContextLimits) As KnowledgeContextLimits
        ' A null argument is replaced by defaults first, so cloning Nothing produces the default
        ' limits. All eleven limit values are then copied unchanged.
        Dim sourceLimits = If(limits, CreateDefaultContextLimits())
        Return New KnowledgeContextLimits() With {
            .MaxSchemaTables = sourceLimits.MaxSchemaTables,
            .MaxFieldsPerTable = sourceLimits.MaxFieldsPerTable,
            .MaxTotalSchemaFields = sourceLimits.MaxTotalSchemaFields,
            .MaxSchemaPromptCharacters = sourceLimits.MaxSchemaPromptCharacters,
            .MaxJoinRules = sourceLimits.MaxJoinRules,
            .MaxExampleReports = sourceLimits.MaxExampleReports,
            .MaxSuccessfulQueries = sourceLimits.MaxSuccessfulQueries,
            .MaxSuccessfulQuerySummaries = sourceLimits.MaxSuccessfulQuerySummaries,
            .MaxJoinEvidence = sourceLimits.MaxJoinEvidence,
            .MaxMemories = sourceLimits.MaxMemories,
            .MaxRepairLessons = sourceLimits.MaxRepairLessons
        }
    End Function

    Public Shared Function SanitizePathSegment(value As String) As String
        ' Concatenating with an empty string turns Nothing into empty text before Trim, so a null
        ' name cannot throw here.
        Dim sanitizedValue = (value & "").Trim()
        ' Each character that is invalid in a file name becomes an underscore, and then so does
        ' each space. For example, "Sales/EU 2" becomes "Sales_EU_2".
        For Each invalidChar In Path.GetInvalidFileNameChars()
            sanitizedValue = sanitizedValue.Replace(invalidChar, "_"c)
        Next

        sanitizedValue = sanitizedValue.Replace(" ", "_")
        ' An empty result falls back to "Connection", so the returned segment is never empty.
        If String.IsNullOrWhiteSpace(sanitizedValue) Then
            Return "Connection"
        End If

        Return sanitizedValue
    End Function

    Public Shared Function ResolveKnowledgeRootPath(connectionName As String) As String
        ' A blank or null name maps to "Global" before sanitizing, so blank input gets the
        ' "Global" folder rather than the "Connection" fallback. The folder sits directly under
        ' the configured KnowledgeDirectory. Names that sanitize to the same text, such as "a b"
        ' and "a_b", resolve to the same folder.
        Dim normalizedName = (connectionName & "").Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then
            normalizedName = "Global"
        End If

        Return Path.Combine(GlobalVars.VDMSettings.KnowledgeDirectory, SanitizePathSegment(normalizedName))
    End Function

    ''' <summary>
    ''' True means an automatic refresh is due. That requires a nonblank discovery query, and either
    ''' no refresh time on record or stored source text that differs from the current query. Both
    ''' sides are trimmed and then compared ordinally, so only edge whitespace is ignored. For
    ''' example, a stored "SELECT a" against a current "select a" returns True.
    ''' </summary>
    Public Shared Function ShouldAutoRefreshPreferredJoinRules(profile As ConnectionKnowledgeProfile) As Boolean
        If profile Is Nothing Then
            Return False
        End If

        Dim preferredJoinDiscoveryQuery = (profile.PreferredJoinDiscoveryQuery & "").Trim()
        If String.IsNullOrWhiteSpace(preferredJoinDiscoveryQuery) Then
            Return False
        End If

        ' A profile that was never refreshed needs a refresh, whatever source query is stored.
        If profile.PreferredJoinRulesLastRefreshedAtUtc Is Nothing Then
            Return True
        End If

        Dim refreshedSourceQuery = (profile.PreferredJoinRulesSourceQuery & "").Trim()
        Return Not String.Equals(refreshedSourceQuery, preferredJoinDiscoveryQuery, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Stores the trimmed current discovery query and the current UTC time, the two values that
    ''' ShouldAutoRefreshPreferredJoinRules compares. Calling this after a successful refresh
    ''' therefore stops further refreshes until the query text changes. A blank query is stored as
    ''' it stands, and this method does not check for one.
    ''' </summary>
    Public Shared Sub MarkPreferredJoinRulesRefreshed(profile As ConnectionKnowledgeProfile)
        If profile Is Nothing Then
            Return
        End If

        profile.PreferredJoinRulesSourceQuery = (profile.PreferredJoinDiscoveryQuery & "").Trim()
        profile.PreferredJoinRulesLastRefreshedAtUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Chat logs go in a "ChatLogs" subfolder of the connection's knowledge root, so they share its
    ''' name cleaning and its "Global" fallback. Only the path is built here; no folder is created.
    ''' </summary>
    Public Shared Function ResolveChatLogsDirectory(connectionName As String) As String
        Return Path.Combine(ResolveKnowledgeRootPath(connectionName), "ChatLogs")
    End Function

End Class
