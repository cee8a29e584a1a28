' Records which knowledge candidates were sent for a report-builder request and later turns the
' run's outcome into weighted retrieval outcome records on a connection's knowledge profile.
' CaptureContext flattens the ranked selections and the omitted candidates into a snapshot and
' keeps the latest one per chat in the shared in-memory Snapshots map. PersistLatestOutcome opens
' the connection's store and runs ApplyOutcomeToProfile inside UpdateProfile.
' ApplyOutcomeToProfile finds the matching snapshot, checks that its connection and request
' revision still fit, and upserts one record per credited candidate. CaptureContext must run for a
' chat before its outcome is reported; otherwise no snapshot is found and nothing is applied.
Option Compare Text

Imports System.Collections.Concurrent

Friend Module ReportBuilderKnowledgeOutcomeTracker

    ''' <summary>
    ''' Keys are "chatId|conversationInstanceId" and the chat-wide "chatId|", compared
    ''' case-insensitively. Each capture overwrites both keys, and nothing in this module removes
    ''' entries, so each key keeps only the most recent capture. The concurrent dictionary lets
    ''' captures and outcome lookups run on different threads.
    ''' </summary>
    Private ReadOnly Snapshots As New ConcurrentDictionary(Of String, ReportBuilderKnowledgeOutcomeSnapshot)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Builds a snapshot of everything offered to the model for one stage of a request. It returns
    ''' without storing anything when the context or chat ID is missing, or when no list yields a
    ''' usable item.
    ''' </summary>
    Friend Sub CaptureContext(context As ReportBuilderRequestContext,
                              stageName As String,
                              requestText As String,
                              selectedJoinRules As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule)),
                              selectedRepairLessons As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)),
                              selectedSuccessfulQueries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                              selectedJoinSkeletonSupport As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                              selectedSuccessfulQuerySummaries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                              selectedExampleReports As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)),
                              selectedMemories As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)),
                              omittedKnowledge As IEnumerable(Of Object),
                              selectionSources As IDictionary(Of String, String))

        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        ' Both values come from BuilderChatContextRegistry. If the chat is not registered, the
        ' instance ID is empty and the revision is 0, and a revision of 0 later turns off the
        ' revision check in ShouldSkipSnapshotForOutcome.
        Dim conversationInstanceId = ResolveConversationInstanceId(context.ChatId)
        Dim snapshot = New ReportBuilderKnowledgeOutcomeSnapshot() With {
            .ChatId = If(context.ChatId, "").Trim(),
            .ConversationInstanceId = conversationInstanceId,
            .ConnectionName = If(context.ConnectionName, "").Trim(),
            .StageName = If(stageName, "").Trim(),
            .RequestText = If(requestText, "").Trim(),
            .RequestSignature = ConnectionKnowledgeStore.BuildRequestSignature(requestText),
            .UserRequestRevision = ResolveUserRequestRevision(context.ChatId),
            .CapturedAtUtc = Date.UtcNow
        }

        ' Each list is tagged with a candidate kind, a selection role and the section it was sent
        ' in. The selection source is looked up by that section name. Only items whose source is
        ' "model_selected_candidate" earn credit later, so a section absent from selectionSources
        ' is captured but never credited.
        AddRankedItems(snapshot.Items, "join_rule", "selected", "join_rules", ResolveSelectionSource(selectionSources, "join_rules"), selectedJoinRules)
        AddRankedItems(snapshot.Items, "repair_lesson", "selected", "repair_lessons", ResolveSelectionSource(selectionSources, "repair_lessons"), selectedRepairLessons)
        AddRankedItems(snapshot.Items, "successful_query", "selected", "successful_queries", ResolveSelectionSource(selectionSources, "successful_queries"), selectedSuccessfulQueries)
        ' The three successful-query lists share one candidate kind and differ only in role
        ' ("selected", "support", "summary"). After normalization, ComputeOutcomeCreditWeight
        ' reads that role to pick the base weight.
        AddRankedItems(snapshot.Items, "successful_query", "support", "join_skeleton_support", ResolveSelectionSource(selectionSources, "join_skeleton_support"), selectedJoinSkeletonSupport)
        AddRankedItems(snapshot.Items, "successful_query", "summary", "successful_query_summaries", ResolveSelectionSource(selectionSources, "successful_query_summaries"), selectedSuccessfulQuerySummaries)
        AddRankedItems(snapshot.Items, "example_report", "selected", "example_reports", ResolveSelectionSource(selectionSources, "example_reports"), selectedExampleReports)
        AddRankedItems(snapshot.Items, "memory", "selected", "memories", ResolveSelectionSource(selectionSources, "memories"), selectedMemories)
        ' Omitted candidates are captured for the record only. Their role and source are both
        ' "omitted", which gives them zero credit weight.
        AddOmittedItems(snapshot.Items, omittedKnowledge)

        ' An empty capture is not stored, so an earlier snapshot for the same chat stays in place
        ' and can still receive the outcome.
        If snapshot.Items.Count = 0 Then
            Return
        End If

        ' Storing under both keys lets a caller without an instance ID still find the snapshot.
        ' For example, chat "c1" with instance "i7" is stored under "c1|i7" and "c1|". With an
        ' empty instance ID both keys are "c1|".
        Snapshots(BuildSnapshotKey(snapshot.ChatId, snapshot.ConversationInstanceId)) = snapshot
        Snapshots(BuildSnapshotKey(snapshot.ChatId, "")) = snapshot
    End Sub

    ''' <summary>
    ''' Returns how many records UpsertRetrievalOutcomeRecord accepted, and changes
    ''' profile.RetrievalOutcomeRecords in place. It returns 0 when there is no profile or chat ID,
    ''' no usable snapshot, a mismatch that causes a skip, or no candidate with a positive weight.
    ''' </summary>
    Friend Function ApplyOutcomeToProfile(profile As ConnectionKnowledgeProfile,
                                          chatId As String,
                                          conversationInstanceId As String,
                                          providerKind As String,
                                          providerVersion As String,
                                          schemaFingerprint As String,
                                          outcomeKind As String,
                                          outcomeScore As Double,
                                          issueSummary As String,
                                          resultRowCount As Integer,
                                          Optional expectedConnectionName As String = "",
                                          Optional expectedUserRequestRevision As Long = 0) As Integer
        If profile Is Nothing OrElse String.IsNullOrWhiteSpace(chatId) Then
            Return 0
        End If

        ' Prefers the snapshot for the exact conversation instance and falls back to the chat-wide
        ' entry only when the instance IDs do not conflict.
        Dim snapshot = ResolveSnapshot(chatId, conversationInstanceId)
        If snapshot Is Nothing OrElse snapshot.Items Is Nothing OrElse snapshot.Items.Count = 0 Then
            Return 0
        End If

        If ShouldSkipSnapshotForOutcome(snapshot, chatId, expectedConnectionName, expectedUserRequestRevision) Then
            Return 0
        End If

        ' Created lazily so the upsert below always has a list to write into.
        If profile.RetrievalOutcomeRecords Is Nothing Then
            profile.RetrievalOutcomeRecords = New List(Of KnowledgeRetrievalOutcomeRecord)()
        End If

        Dim normalizedOutcomeKind = ConnectionKnowledgeStore.NormalizeRetrievalOutcomeKind(outcomeKind)
        Dim nowUtc = Date.UtcNow
        Dim applied As Integer = 0
        Dim normalizedProviderKind = If(providerKind, "").Trim()
        Dim normalizedProviderVersion = If(providerVersion, "").Trim()
        Dim normalizedSchemaFingerprint = If(schemaFingerprint, "").Trim()
        ' The credited set uses the same two filters as ComputeOutcomeCreditWeight: not omitted,
        ' and chosen by the model. Only these set the score scale, so a high-scoring omitted
        ' candidate cannot shrink the weights of the selected ones.
        Dim positiveItems = snapshot.Items.Where(
            Function(candidate)
                Return candidate IsNot Nothing _
                       AndAlso Not String.Equals(candidate.SelectionRole, "omitted", StringComparison.OrdinalIgnoreCase) _
                       AndAlso String.Equals(candidate.SelectionSource, "model_selected_candidate", StringComparison.OrdinalIgnoreCase)
            End Function).ToList()
        ' Negative scores count as 0. For example, selected scores 0.8, 0.4 and -0.2 give a
        ' maximum of 0.8. If every credited score is 0 or below, the maximum is 0 and every item
        ' falls back to the fixed relative weight of 0.75.
        Dim maximumSelectedScore = If(positiveItems.Count = 0,
                                      0.0,
                                      positiveItems.Max(Function(candidate) Math.Max(0.0, candidate.Score)))

        ' Every item with an ID is visited, including omitted ones. Items that should not be
        ' credited drop out through a weight of 0, not through this filter.
        For Each item In snapshot.Items.Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.CandidateId))
            Dim outcomeCreditWeight = ComputeOutcomeCreditWeight(item, maximumSelectedScore)
            If outcomeCreditWeight <= 0 Then
                Continue For
            End If

            ' The raw outcome is scaled by the candidate's share of credit. For example, an
            ' outcome of 1.0 with weight 0.525 records 0.525. Since the weight is always positive
            ' here, the sign of the raw outcome is kept.
            Dim weightedOutcomeScore = outcomeScore * outcomeCreditWeight
            Dim record = BuildOutcomeRecord(snapshot, item, normalizedProviderKind, normalizedProviderVersion, normalizedSchemaFingerprint, normalizedOutcomeKind, weightedOutcomeScore, outcomeCreditWeight, issueSummary, resultRowCount, nowUtc)
            ' Only upserts that return a record are counted, so the total reflects what actually
            ' reached the profile.
            If ConnectionKnowledgeStore.UpsertRetrievalOutcomeRecord(profile.RetrievalOutcomeRecords, record) IsNot Nothing Then
                applied += 1
            End If
        Next

        Return applied
    End Function

    ''' <summary>
    ''' Persists the outcome of the latest captured request for a chat into the named connection's
    ''' knowledge store and returns the number of records applied. Any exception is logged and
    ''' reported as 0, so callers never see a failure.
    ''' </summary>
    Friend Function PersistLatestOutcome(connectionName As String,
                                         chatId As String,
                                         conversationInstanceId As String,
                                         providerKind As String,
                                         providerVersion As String,
                                         schemaFingerprint As String,
                                         outcomeKind As String,
                                         outcomeScore As Double,
                                         issueSummary As String,
                                         resultRowCount As Integer,
                                         Optional expectedUserRequestRevision As Long = 0) As Integer
        Dim normalizedConnectionName = If(connectionName, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedConnectionName) OrElse String.IsNullOrWhiteSpace(chatId) Then
            Return 0
        End If

        Try
            Dim appliedCount As Integer = 0
            Dim store = New ConnectionKnowledgeStore(normalizedConnectionName)
            ' The lambda returns True only when something was applied, so UpdateProfile is told
            ' the profile changed only in that case.
            store.UpdateProfile(Function(profile)
                                    ' The connection name is passed as the expected connection, so
                                    ' a snapshot captured for a different connection is skipped.
                                    ' appliedCount is set through the closure and read once
                                    ' UpdateProfile returns. If the lambda is never invoked, it
                                    ' stays 0.
                                    appliedCount = ApplyOutcomeToProfile(profile, chatId, conversationInstanceId, providerKind, providerVersion, schemaFingerprint, outcomeKind, outcomeScore, issueSummary, resultRowCount, normalizedConnectionName, expectedUserRequestRevision)
                                    Return appliedCount > 0
                                End Function, False)

            If appliedCount > 0 Then
                ' Logged only when at least one record was applied. The creditPolicy value states
                ' the rule ComputeOutcomeCreditWeight enforces.
                BridgitChatLogger.LogEvent(chatId, "reportbuilder.retrieval_outcome_recorded", New With {.outcomeKind = outcomeKind, .outcomeScore = outcomeScore, .appliedCount = appliedCount, .creditPolicy = "model_selected_only", .schemaFingerprint = If(schemaFingerprint, ""), .providerKind = If(providerKind, "")}, normalizedConnectionName, BridgitChatType.ReportBuilder.ToString())
            End If

            Return appliedCount
        Catch ex As Exception
            ' Only the error type and message are logged, and the method then reports 0 like any
            ' other no-op.
            BridgitChatLogger.LogEvent(chatId, "reportbuilder.retrieval_outcome_record_failed", New With {.outcomeKind = outcomeKind, .errorType = ex.GetType().FullName, .errorMessage = ex.Message}, normalizedConnectionName, BridgitChatType.ReportBuilder.ToString())
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds a record that describes one observation of one candidate. The evidence count is 1,
    ''' the score total equals this score, and first and last seen share one timestamp. It copies
    ''' the request details from the snapshot and the score breakdown from the item.
    ''' </summary>
    Private Function BuildOutcomeRecord(snapshot As ReportBuilderKnowledgeOutcomeSnapshot,
                                        item As ReportBuilderKnowledgeOutcomeSnapshotItem,
                                        providerKind As String,
                                        providerVersion As String,
                                        schemaFingerprint As String,
                                        outcomeKind As String,
                                        outcomeScore As Double,
                                        outcomeCreditWeight As Double,
                                        issueSummary As String,
                                        resultRowCount As Integer,
                                        nowUtc As Date) As KnowledgeRetrievalOutcomeRecord
        Dim record = New KnowledgeRetrievalOutcomeRecord() With {
            .CandidateKind = item.CandidateKind,
            .CandidateId = item.CandidateId,
            .RequestSignature = snapshot.RequestSignature,
            .RequestText = snapshot.RequestText,
            .StageName = snapshot.StageName,
            .ProviderKind = providerKind,
            .ProviderVersion = providerVersion,
            .SchemaFingerprint = schemaFingerprint,
            .SelectionRole = item.SelectionRole,
            .SelectionSource = item.SelectionSource,
            .SentSection = item.SentSection,
            .SelectionReason = item.SelectionReason,
            .EvidenceCount = 1,
            .OutcomeScoreTotal = outcomeScore,
            .LastOutcomeScore = outcomeScore,
            .FirstSeenAtUtc = nowUtc,
            .LastSeenAtUtc = nowUtc,
            .LastOutcomeKind = outcomeKind,
            .LastIssueSummary = If(issueSummary, "").Trim(),
            .LastChatId = snapshot.ChatId,
            .LastConversationInstanceId = snapshot.ConversationInstanceId,
            .LastResultRowCount = Math.Max(0, resultRowCount),
            .LastScore = item.Score,
            .LastRecallScore = item.RecallScore,
            .LastSemanticScore = item.SemanticScore,
            .LastStructuredScore = item.StructuredScore,
            .LastExactScore = item.ExactScore,
            .LastLexicalScore = item.LexicalScore,
            .LastSynonymScore = item.SynonymScore,
            .LastLearnedScore = item.LearnedScore,
            .LastIdentifierScore = item.IdentifierScore,
            .LastOutcomeScoreContribution = item.OutcomeScore,
            .LastOutcomeCreditWeight = Math.Max(0.0, Math.Min(1.0, outcomeCreditWeight))
        }

        ' Exactly one evidence bucket is set from the sign of the weighted score. Because
        ' zero-weight items never reach this point, a raw outcome of 0 is the only way to land in
        ' the ambiguous bucket.
        If outcomeScore > 0 Then
            record.PositiveEvidenceCount = 1
            record.LastPositiveAtUtc = nowUtc
        ElseIf outcomeScore < 0 Then
            record.NegativeEvidenceCount = 1
            record.LastNegativeAtUtc = nowUtc
        Else
            record.AmbiguousEvidenceCount = 1
            record.LastAmbiguousAtUtc = nowUtc
        End If

        Return record
    End Function

    ''' <summary>
    ''' Credit weight is a base weight for the role times a relative-score weight in the range 0.5
    ''' to 1.0. The result is clamped to the range 0 to 1 and rounded to four decimals.
    ''' </summary>
    Private Function ComputeOutcomeCreditWeight(item As ReportBuilderKnowledgeOutcomeSnapshotItem,
                                                maximumSelectedScore As Double) As Double
        ' Omitted candidates and candidates the model did not choose get no credit. This mirrors
        ' the filter used for the maximum score.
        If item Is Nothing OrElse String.Equals(item.SelectionRole, "omitted", StringComparison.OrdinalIgnoreCase) Then
            Return 0
        End If

        If Not String.Equals(item.SelectionSource, "model_selected_candidate", StringComparison.OrdinalIgnoreCase) Then
            Return 0
        End If

        Dim baseRoleWeight As Double
        ' The role is trimmed and lower-cased before matching. Option Compare Text would also make
        ' this Select Case case-insensitive.
        Select Case If(item.SelectionRole, "").Trim().ToLowerInvariant()
            Case "selected"
                baseRoleWeight = 1.0
            Case "support"
                baseRoleWeight = 0.7
            Case "summary"
                baseRoleWeight = 0.45
            ' Any other non-empty or unexpected role still gets partial credit.
            Case Else
                baseRoleWeight = 0.6
        End Select

        ' This is the fallback used when there is no positive maximum to measure against.
        Dim relativeScoreWeight As Double = 0.75
        If maximumSelectedScore > 0 Then
            ' The score is taken relative to the best credited score and clamped to the range 0 to
            ' 1, then mapped onto the range 0.5 to 1.0. For example, a "support" item scoring 0.4
            ' against a maximum of 0.8 gives 0.5, then 0.75, for a weight of 0.7 × 0.75 = 0.525.
            Dim normalizedScore = Math.Max(0.0, Math.Min(1.0, Math.Max(0.0, item.Score) / maximumSelectedScore))
            relativeScoreWeight = 0.5 + (normalizedScore * 0.5)
        End If

        Return Math.Round(Math.Max(0.0, Math.Min(1.0, baseRoleWeight * relativeScoreWeight)), 4)
    End Function

    ''' <summary>
    ''' Converts ranked retrieval results of any knowledge type into snapshot items. It skips null
    ''' entries, entries with no payload, and entries for which the trace service yields no ID,
    ''' since records are keyed by candidate ID.
    ''' </summary>
    Private Sub AddRankedItems(Of T)(target As IList(Of ReportBuilderKnowledgeOutcomeSnapshotItem),
                                     candidateKind As String,
                                     selectionRole As String,
                                     sentSection As String,
                                     selectionSource As String,
                                     items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)))
        If target Is Nothing OrElse items Is Nothing Then
            Return
        End If

        For Each item In items
            If item Is Nothing OrElse item.Item Is Nothing Then
                Continue For
            End If

            Dim candidateId = ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(Of T)(item)
            If String.IsNullOrWhiteSpace(candidateId) Then
                Continue For
            End If

            ' The full score breakdown is copied so the outcome record can later show why the
            ' candidate ranked where it did.
            target.Add(New ReportBuilderKnowledgeOutcomeSnapshotItem() With {
                .CandidateKind = ConnectionKnowledgeStore.NormalizeRetrievalOutcomeCandidateKind(candidateKind),
                .CandidateId = candidateId,
                .Summary = ReportBuilderKnowledgeTraceService.GetKnowledgeTraceSummary(Of T)(item),
                .SelectionRole = ConnectionKnowledgeStore.NormalizeRetrievalOutcomeSelectionRole(selectionRole),
                .SelectionSource = If(selectionSource, "").Trim(),
                .SentSection = If(sentSection, "").Trim(),
                .SelectionReason = ReportBuilderKnowledgeTraceService.BuildScoreReason(Of T)(item),
                .Score = item.Score,
                .RecallScore = item.RecallScore,
                .SemanticScore = item.SemanticScore,
                .StructuredScore = item.StructuredScore,
                .ExactScore = item.ExactScore,
                .LexicalScore = item.LexicalScore,
                .SynonymScore = item.SynonymScore,
                .LearnedScore = item.LearnedScore,
                .IdentifierScore = item.IdentifierScore,
                .OutcomeScore = item.OutcomeScore
            })
        Next
    End Sub

    ''' <summary>
    ''' Reads omitted-candidate objects by reflection, because they arrive as plain objects. The
    ''' property names used ("category", "id", "scores", "summary", "reason") must match exactly,
    ''' since the lookup is case-sensitive.
    ''' </summary>
    Private Sub AddOmittedItems(target As IList(Of ReportBuilderKnowledgeOutcomeSnapshotItem),
                                omittedKnowledge As IEnumerable(Of Object))
        If target Is Nothing OrElse omittedKnowledge Is Nothing Then
            Return
        End If

        For Each item In omittedKnowledge
            Dim category = ReadStringProperty(item, "category")
            Dim candidateId = ReadStringProperty(item, "id")
            ' Without a category there is no candidate kind, and without an ID there is no key, so
            ' such entries are dropped.
            If String.IsNullOrWhiteSpace(category) OrElse String.IsNullOrWhiteSpace(candidateId) Then
                Continue For
            End If

            ' Scores sit on a nested object. If "scores" is missing, every score below reads as 0.
            Dim scores = ReadObjectProperty(item, "scores")
            target.Add(New ReportBuilderKnowledgeOutcomeSnapshotItem() With {
                .CandidateKind = ConnectionKnowledgeStore.NormalizeRetrievalOutcomeCandidateKind(category),
                .CandidateId = candidateId,
                .Summary = ReadStringProperty(item, "summary"),
                .SelectionRole = "omitted",
                .SelectionSource = "omitted",
                .SelectionReason = ReadStringProperty(item, "reason"),
                .Score = ReadDoubleProperty(scores, "total"),
                .RecallScore = ReadDoubleProperty(scores, "recall"),
                .SemanticScore = ReadDoubleProperty(scores, "semantic"),
                .StructuredScore = ReadDoubleProperty(scores, "structured"),
                .ExactScore = ReadDoubleProperty(scores, "exact"),
                .LexicalScore = ReadDoubleProperty(scores, "lexical"),
                .SynonymScore = ReadDoubleProperty(scores, "synonym"),
                .LearnedScore = ReadDoubleProperty(scores, "learned"),
                .IdentifierScore = ReadDoubleProperty(scores, "identifier"),
                .OutcomeScore = ReadDoubleProperty(scores, "outcome")
            })
        Next
    End Sub

    ''' <summary>
    ''' Trims the section name before the lookup. Whether the key match ignores case depends on the
    ''' dictionary the caller passes. A missing entry gives "", which later means zero credit.
    ''' </summary>
    Private Function ResolveSelectionSource(selectionSources As IDictionary(Of String, String),
                                            sentSection As String) As String
        If selectionSources Is Nothing OrElse String.IsNullOrWhiteSpace(sentSection) Then
            Return ""
        End If

        Dim value As String = Nothing
        If selectionSources.TryGetValue(sentSection.Trim(), value) Then
            Return If(value, "").Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Tries the exact "chat|instance" key first, then the chat-wide key. A chat-wide hit is
    ''' rejected only when both instance IDs are non-blank and differ, compared ordinally. For
    ''' example, a capture for "i7" queried as "i8" misses the exact key, finds "i7" in the
    ''' fallback, and returns Nothing. Querying with a blank instance ID returns the fallback.
    ''' </summary>
    Private Function ResolveSnapshot(chatId As String,
                                     conversationInstanceId As String) As ReportBuilderKnowledgeOutcomeSnapshot
        Dim snapshot As ReportBuilderKnowledgeOutcomeSnapshot = Nothing
        Dim normalizedInstanceId = If(conversationInstanceId, "").Trim()
        If Snapshots.TryGetValue(BuildSnapshotKey(chatId, normalizedInstanceId), snapshot) Then
            Return snapshot
        End If

        If Snapshots.TryGetValue(BuildSnapshotKey(chatId, ""), snapshot) Then
            If Not String.IsNullOrWhiteSpace(normalizedInstanceId) _
               AndAlso Not String.IsNullOrWhiteSpace(snapshot.ConversationInstanceId) _
               AndAlso Not String.Equals(snapshot.ConversationInstanceId, normalizedInstanceId, StringComparison.Ordinal) Then
                Return Nothing
            End If

            Return snapshot
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Each check applies only when both sides carry a value, so a blank connection name or a
    ''' revision of 0 on either side is never treated as a mismatch. Each skip is logged with its
    ''' reason.
    ''' </summary>
    Private Function ShouldSkipSnapshotForOutcome(snapshot As ReportBuilderKnowledgeOutcomeSnapshot,
                                                  chatId As String,
                                                  expectedConnectionName As String,
                                                  expectedUserRequestRevision As Long) As Boolean
        If snapshot Is Nothing Then
            Return True
        End If

        Dim normalizedExpectedConnectionName = If(expectedConnectionName, "").Trim()
        Dim snapshotConnectionName = If(snapshot.ConnectionName, "").Trim()
        ' Connection names are compared without regard to case, matching the case-insensitive
        ' handling used elsewhere in this module.
        If Not String.IsNullOrWhiteSpace(normalizedExpectedConnectionName) _
           AndAlso Not String.IsNullOrWhiteSpace(snapshotConnectionName) _
           AndAlso Not String.Equals(snapshotConnectionName, normalizedExpectedConnectionName, StringComparison.OrdinalIgnoreCase) Then
            LogSkippedOutcomeSnapshot(chatId, snapshot, "connection_mismatch", normalizedExpectedConnectionName, expectedUserRequestRevision)
            Return True
        End If

        ' For example, expecting revision 5 against a snapshot taken at revision 4 skips the
        ' snapshot, because the user has since changed the request. Expecting 0 skips the check.
        If expectedUserRequestRevision > 0 _
           AndAlso snapshot.UserRequestRevision > 0 _
           AndAlso snapshot.UserRequestRevision <> expectedUserRequestRevision Then
            LogSkippedOutcomeSnapshot(chatId, snapshot, "user_request_revision_mismatch", normalizedExpectedConnectionName, expectedUserRequestRevision)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Logs why a snapshot was skipped and swallows any logging error, so a skip never turns into
    ''' an exception. The log's connection name falls back to the snapshot's own name when no
    ''' expected name was given.
    ''' </summary>
    Private Sub LogSkippedOutcomeSnapshot(chatId As String,
                                          snapshot As ReportBuilderKnowledgeOutcomeSnapshot,
                                          reason As String,
                                          expectedConnectionName As String,
                                          expectedUserRequestRevision As Long)
        Try
            Dim normalizedConnectionName = If(expectedConnectionName, "").Trim()
            If String.IsNullOrWhiteSpace(normalizedConnectionName) AndAlso snapshot IsNot Nothing Then
                normalizedConnectionName = If(snapshot.ConnectionName, "").Trim()
            End If

            BridgitChatLogger.LogEvent(If(chatId, "").Trim(),
                                       "reportbuilder.retrieval_outcome_skipped",
                                       New With {.reason = If(reason, "").Trim(),
                                       .expectedConnectionName = If(expectedConnectionName, "").Trim(),
                                       .snapshotConnectionName = If(snapshot?.ConnectionName, ""),
                                       .expectedUserRequestRevision = expectedUserRequestRevision,
                                       .snapshotUserRequestRevision = If(snapshot Is Nothing, 0L, snapshot.UserRequestRevision),
                                       .conversationInstanceId = If(snapshot?.ConversationInstanceId, "")},
                                       normalizedConnectionName,
                                       BridgitChatType.ReportBuilder.ToString())
        Catch
        End Try
    End Sub

    Private Function BuildSnapshotKey(chatId As String,
                                      conversationInstanceId As String) As String
        ' The same format is used for storing and lookup, so trimming here keeps keys consistent
        ' even with padded input.
        Return $"{If(chatId, "").Trim()}|{If(conversationInstanceId, "").Trim()}"
    End Function

    ''' <summary>
    ''' Returns "" when the chat has no registered builder context, which makes CaptureContext store
    ''' the snapshot only under the chat-wide key.
    ''' </summary>
    Private Function ResolveConversationInstanceId(chatId As String) As String
        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            Return If(context.ConversationInstanceId, "").Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns 0 when the chat is not registered, which disables the revision check for snapshots
    ''' captured then.
    ''' </summary>
    Private Function ResolveUserRequestRevision(chatId As String) As Long
        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            Return context.LatestUserRequestRevision
        End If

        Return 0
    End Function

    ''' <summary>
    ''' A missing or null property becomes "". Any other value is converted with ToString and
    ''' trimmed.
    ''' </summary>
    Private Function ReadStringProperty(value As Object, propertyName As String) As String
        Return If(ReadObjectProperty(value, propertyName)?.ToString(), "").Trim()
    End Function

    Private Function ReadDoubleProperty(value As Object, propertyName As String) As Double
        Dim propertyValue = ReadObjectProperty(value, propertyName)
        If propertyValue Is Nothing Then
            Return 0
        End If

        Try
            Return Convert.ToDouble(propertyValue)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Looks up a public instance property by exact name. A missing property, an ambiguous match or
    ''' a getter that throws all give Nothing, so callers never need their own error handling.
    ''' </summary>
    Private Function ReadObjectProperty(value As Object,
                                        propertyName As String) As Object
        If value Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
            Return Nothing
        End If

        Try
            Dim propertyInfo = value.GetType().GetProperty(propertyName)
            If propertyInfo Is Nothing Then
                Return Nothing
            End If
            Return propertyInfo.GetValue(value)
        Catch
            Return Nothing
        End Try
    End Function

End Module

''' <summary>
''' Groups three delegates that take a ReportBuilderRequestContext so they can be passed as one
''' object. The properties have no defaults, so any of them may be Nothing until a caller assigns
''' it.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeRelevanceCallbacks
    Public Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    Public Property ResolveExistingConversationSql As Func(Of ReportBuilderRequestContext, String)
    Public Property AreSqlFiltersGroundedForDirectReuse As Func(Of ReportBuilderRequestContext, String, Boolean)
End Class
