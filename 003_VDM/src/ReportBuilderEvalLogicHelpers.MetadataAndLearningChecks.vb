' Eval hooks that build fixed report-builder inputs, run them through a context, metadata,
' knowledge-store or saved-example service, and reduce the outcome to a pass/fail Boolean or a
' pipe-joined summary string. Most checks mutate only local lists or objects they create, then
' read back counts and fields. The schema block reuse check touches process-wide state: it clears
' an environment variable and the reuse cache for a fresh conversation id, and restores both in
' Finally. The knowledge-store checks either upsert twice to see whether a record is replaced or
' merged, or convert a learning candidate into a stored record and then mark the candidate
' promoted. The JSON reading helpers return "" rather than Nothing when a step is absent.
Imports System.Text.Json.Nodes
Imports Microsoft.Extensions.AI

Partial Module ReportBuilderEvalLogicHelpers

#Region "Report Builder Context Eval Hooks"

    ''' <summary>
    ''' Sends the same schema text through the reuse service twice for one conversation. It passes
    ''' when the first output still carries the full relationship section and the second output is
    ''' the reuse form. That form holds a digest whose counts match the content: two
    ''' provider/catalog primary key lines and one shared identifier group (ACCOUNT_NUM).
    ''' </summary>
    Private Function ReportBuilderSchemaBlockReuseDigest() As Boolean
        ' The "N" format gives 32 hex digits with no hyphens, and the Guid keeps this
        ' conversation's cached blocks apart from any other run or conversation.
        Dim conversationId As String = "eval-schema-block-reuse-" & Guid.NewGuid().ToString("N")
        ' Captured so Finally can put the process-wide setting back whether the check passes,
        ' fails or throws.
        Dim previousMode As String = Environment.GetEnvironmentVariable("ASK_BRIDGIT_CONTEXT_BLOCK_REUSE_MODE")
        Try
            ' Unsetting the variable makes the check run against whatever mode the service uses
            ' when none is configured.
            Environment.SetEnvironmentVariable("ASK_BRIDGIT_CONTEXT_BLOCK_REUSE_MODE", Nothing)
            ' Starting from an empty cache for this id means the first Apply cannot find an
            ' earlier block to reuse.
            ReportBuilderContextBlockReuseService.Clear(conversationId)
            Dim content As String = String.Join(vbCrLf, {
                "Live focused schema context:",
                "Selected-table relationship context for planning only:",
                "- Provider/catalog primary keys on selected tables:",
                "  - Dbtr_General_Inf: ACCOUNT_NUM (source: provider/catalog primary key; confidence: 100)",
                "  - Dbtr_Status: ACCOUNT_NUM (source: provider/catalog primary key; confidence: 100)",
                "- Selected-table shared identifier columns:",
                "  - ACCOUNT_NUM: Dbtr_General_Inf.ACCOUNT_NUM, Dbtr_Status.ACCOUNT_NUM (source: shared identifier column; confidence: 85; includes primary key: true)",
                "- Inferred same-key edges among selected tables:",
                "  - Dbtr_General_Inf.ACCOUNT_NUM = Dbtr_Status.ACCOUNT_NUM (source: inferred_same_key; confidence: 50)",
                "Candidate tables and columns:",
                "- Dbtr_General_Inf"
            })
            ' The first call for this conversation, so the content has not yet been recorded for
            ' reuse.
            Dim firstResult As String = ReportBuilderContextBlockReuseService.Apply(conversationId, "SQL Builder Agent", "sql-builder", content, False)
            ' Identical content on the second call, with the final argument flipped to True, is
            ' what should produce the reuse marker instead of the full text.
            Dim secondResult As String = ReportBuilderContextBlockReuseService.Apply(conversationId, "SQL Builder Agent", "sql-builder", content, True)
            ' Every substring test is case-insensitive, so only the presence of each marker
            ' matters, not its casing or position.
            Return firstResult.IndexOf("Selected-table relationship context", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   secondResult.IndexOf("Reused context: protected_live_focused_schema", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   secondResult.IndexOf("Relationship/key digest:", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   secondResult.IndexOf("primaryKeyLines=2", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   secondResult.IndexOf("sharedIdentifierGroups=1", StringComparison.OrdinalIgnoreCase) >= 0
        Finally
            ' If the variable was absent before, previousMode is Nothing and setting it to Nothing
            ' removes it again.
            Environment.SetEnvironmentVariable("ASK_BRIDGIT_CONTEXT_BLOCK_REUSE_MODE", previousMode)
            ' Clearing after the run leaves no cached block behind under this one-off conversation
            ' id.
            ReportBuilderContextBlockReuseService.Clear(conversationId)
        End Try
    End Function

    ''' <summary>
    ''' Two tables that each mark ACCOUNT_NUM as primary key and add one non-key column, mirroring
    ''' the relationship text above. NormalizedName is the lowercase form of Name in every column.
    ''' </summary>
    Private Function BuildEvalRelationshipTables() As List(Of ReportBuilderSchemaTableMetadata)
        Return New List(Of ReportBuilderSchemaTableMetadata) From {
            New ReportBuilderSchemaTableMetadata With {
                .Key = "Dbtr_General_Inf",
                .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                    New ReportBuilderSchemaColumnMetadata With {.TableKey = "Dbtr_General_Inf", .Name = "ACCOUNT_NUM", .NormalizedName = "account_num", .DataType = "varchar", .IsPrimaryKey = True},
                    New ReportBuilderSchemaColumnMetadata With {.TableKey = "Dbtr_General_Inf", .Name = "Name", .NormalizedName = "name", .DataType = "varchar"}
                }
            },
            New ReportBuilderSchemaTableMetadata With {
                .Key = "Dbtr_Status",
                .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                    New ReportBuilderSchemaColumnMetadata With {.TableKey = "Dbtr_Status", .Name = "ACCOUNT_NUM", .NormalizedName = "account_num", .DataType = "varchar", .IsPrimaryKey = True},
                    New ReportBuilderSchemaColumnMetadata With {.TableKey = "Dbtr_Status", .Name = "Status", .NormalizedName = "status", .DataType = "varchar"}
                }
            }
        }
    End Function

    ''' <summary>
    ''' Uses 100 input tokens, 25 of them cached, and two output items of different types. The
    ''' expected values follow from those numbers: uncached 100 − 25 = 75, hit ratio 25 / 100 =
    ''' 0.25, 20 tokens over threshold, and one compaction item.
    ''' </summary>
    Private Function ReportBuilderResponseMetadataExtractionPasses() As Boolean
        Dim payload As New JsonObject()
        payload("output") = New JsonArray(
            New JsonObject() From {{"type", "message"}},
            New JsonObject() From {{"type", "compaction"}}
        )
        Dim usage As New BridgitTokenUsage With {
            .InputTokens = 100,
            .CachedInputTokens = 25
        }

        ' The 80 here is the value the expected 20 over-threshold tokens is measured against (100
        ' − 80 = 20).
        Dim metadata = ReportBuilderResponsesMetadataExtractor.ExtractResponsesMetadata(payload, usage, 80)
        ' The ratio is a floating-point value, so it is compared within 0.0001 instead of with
        ' exact equality.
        Return metadata IsNot Nothing AndAlso
               metadata.CachedInputTokens.GetValueOrDefault() = 25 AndAlso
               metadata.UncachedInputTokens.GetValueOrDefault() = 75 AndAlso
               metadata.CacheHitRatio.HasValue AndAlso Math.Abs(metadata.CacheHitRatio.Value - 0.25) < 0.0001 AndAlso
               metadata.InputTokensOverCompactionThreshold.GetValueOrDefault() = 20 AndAlso
               metadata.CompactionItemCount = 1 AndAlso
               metadata.OutputItemTypeCounts.ContainsKey("message") AndAlso
               metadata.OutputItemTypeCounts.ContainsKey("compaction")
    End Function

    ''' <summary>
    ''' Walks payload.text.format.schema and returns the schema node serialized as JSON. A missing
    ''' payload, a missing level, or a level that is not an object ends the chain through the
    ''' null-conditional operators and yields "".
    ''' </summary>
    Private Function ExtractReportDiscoverySchemaText(payload As JsonObject) As String
        If payload Is Nothing Then
            Return ""
        End If
        Dim text As JsonObject = TryCast(payload("text"), JsonObject)
        Dim format As JsonObject = TryCast(text?("format"), JsonObject)
        Dim schemaNode As JsonNode = format?("schema")
        Return If(schemaNode?.ToJsonString(), "")
    End Function

    ''' <summary>
    ''' Returns "" for a null payload, a blank name, a missing property or a JSON null. A present
    ''' value that is not a JSON string, such as a number or an object, makes GetValue throw
    ''' instead.
    ''' </summary>
    Private Function ReadJsonString(payload As JsonObject, propertyName As String) As String
        If payload Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return ""
        Dim node As JsonNode = Nothing
        If Not payload.TryGetPropertyValue(propertyName, node) OrElse node Is Nothing Then Return ""
        Return If(node.GetValue(Of String)(), "")
    End Function

    ''' <summary>
    ''' Upserts a rule with the same Id and endpoints but with both flags set to False. It passes
    ''' only if the list still holds one rule, so the rule was updated in place and not appended,
    ''' and that rule now has both flags off.
    ''' </summary>
    Private Function JoinRuleUpsertSameIdHonorsFlags() As Boolean
        Dim rules = New List(Of KnowledgeJoinRule) From {
            New KnowledgeJoinRule With {
                .Id = "join-rule-flags",
                .FromTable = "SourceTable",
                .FromColumn = "SourceId",
                .ToTable = "TargetTable",
                .ToColumn = "TargetId",
                .IsEnabled = True,
                .IsPreferred = True
            }
        }
        ' The incoming rule differs from the stored one only in IsEnabled and IsPreferred, which
        ' isolates whether the upsert copies flags onto an existing match.
        Dim replacement = ConnectionKnowledgeStore.UpsertJoinRule(rules, New KnowledgeJoinRule With {
            .Id = "join-rule-flags",
            .FromTable = "SourceTable",
            .FromColumn = "SourceId",
            .ToTable = "TargetTable",
            .ToColumn = "TargetId",
            .IsEnabled = False,
            .IsPreferred = False
        })
        ' The assertions read rules(0), not the returned object, so they check what the list
        ' actually holds after the upsert.
        Return replacement IsNot Nothing AndAlso rules.Count = 1 AndAlso
               Not rules(0).IsEnabled AndAlso
               Not rules(0).IsPreferred
    End Function

    ''' <summary>
    ''' Builds thirteen alternating turns that start and end with a user message. The first and last
    ''' carry distinct marker phrases. The summary reports whether each marker survives in the built
    ''' transcript and which earlier user message is picked as the prior substantive one.
    ''' </summary>
    Private Function BuildConversationTranscriptBudgetSummary() As String
        Dim turns As New List(Of ChatMessage) From {
            New ChatMessage(ChatRole.User, "Early mixed workflow request: show available saved examples for payment activity."),
            New ChatMessage(ChatRole.Assistant, "Matching saved examples include Payment Activity and Payment Detail."),
            New ChatMessage(ChatRole.User, "Use the first example and keep it for review only."),
            New ChatMessage(ChatRole.Assistant, "Retrieved Payment Activity for review."),
            New ChatMessage(ChatRole.User, "Run the query exactly as shown."),
            New ChatMessage(ChatRole.Assistant, "The query ran and returned a preview."),
            New ChatMessage(ChatRole.User, "Explain why this report groups by status."),
            New ChatMessage(ChatRole.Assistant, "The grouping comes from the saved example output shape."),
            New ChatMessage(ChatRole.User, "Now shift gears and show schema fields for account status."),
            New ChatMessage(ChatRole.Assistant, "Schema fields related to account status are available."),
            New ChatMessage(ChatRole.User, "Review the saved examples again for account status."),
            New ChatMessage(ChatRole.Assistant, "The matching examples include Account Status Summary."),
            New ChatMessage(ChatRole.User, "Late mixed workflow schema question: what payment amount fields are available?")
        }
        ' Default hooks are passed, so the builder's own budget and selection rules decide what
        ' the transcript keeps.
        Dim request = New ReportBuilderRequestContextBuilder().Build("eval-transcript-budget", turns, New ReportBuilderRequestContextBuilderHooks())
        ' Guards against a null transcript so the Contains calls below cannot throw.
        Dim transcript As String = If(request.ConversationTranscript, "")
        Return String.Join("|",
                           $"early={transcript.Contains("Early mixed workflow request", StringComparison.OrdinalIgnoreCase)}",
                           $"latest={transcript.Contains("Late mixed workflow schema question", StringComparison.OrdinalIgnoreCase)}",
                           $"prior={request.PriorSubstantiveUserMessage}")
    End Function

    ''' <summary>
    ''' Upserts two candidates that share kind, request, reason code, failed SQL and schema
    ''' fingerprint. The first is pending review and the second is promoted. The summary reports how
    ''' many candidates the list ends with and the state, evidence count, target and kind of the
    ''' returned candidate.
    ''' </summary>
    Private Function BuildLearningCandidateUpsertSummary() As String
        Dim candidates As New List(Of KnowledgeLearningCandidate)
        ' Neither input sets EvidenceCount, so the evidence number in the summary is whatever the
        ' upsert itself computes.
        ConnectionKnowledgeStore.UpsertLearningCandidate(candidates, New KnowledgeLearningCandidate With {
            .CandidateKind = "repair_lesson",
            .State = "pending_review",
            .SourceEventType = "validation_failure",
            .EffectiveUserRequest = "Add status name to the current query.",
            .ReasonCode = "COLUMN_NOT_FOUND",
            .ValidationSource = "preapply_type_validation",
            .FailedSql = "SELECT s.StatusName FROM dbo.Status s",
            .IssueSummary = "StatusName was not found.",
            .SchemaFingerprint = "schema-a",
            .ConfidenceScore = 0.35
        })
        ' A later event for the same failure: it adds corrected SQL and a promotion target and
        ' raises confidence from 0.35 to 1.0.
        Dim promoted = ConnectionKnowledgeStore.UpsertLearningCandidate(candidates, New KnowledgeLearningCandidate With {
            .CandidateKind = "repair_lesson",
            .State = "promoted",
            .SourceEventType = "validated_repair_promoted",
            .EffectiveUserRequest = "Add status name to the current query.",
            .ReasonCode = "COLUMN_NOT_FOUND",
            .ValidationSource = "validated_execution",
            .FailedSql = "SELECT s.StatusName FROM dbo.Status s",
            .CorrectedSql = "SELECT sl.StatusName FROM dbo.StatusLookup sl",
            .PromotionTargetKind = "repair_lesson",
            .PromotionTargetId = "repair-123",
            .SchemaFingerprint = "schema-a",
            .ConfidenceScore = 1.0
        })

        ' The leading number is the list count, which shows whether the second upsert merged into
        ' the first record or added a new one.
        Return $"{candidates.Count}|state={promoted.State}|evidence={promoted.EvidenceCount}|target={promoted.PromotionTargetKind}:{promoted.PromotionTargetId}|kind={promoted.CandidateKind}"
    End Function

    ''' <summary>
    ''' Converts a pending successful-query candidate into a stored query, upserts it into an empty
    ''' list, and then points the candidate at the stored query's Id as a promotion. The summary
    ''' checks the query count, the carried row count of 4, that a request signature and validation
    ''' history were produced, and that the target Id is set.
    ''' </summary>
    Private Function BuildLearningCandidateSuccessfulPromotionSummary() As String
        Dim queries As New List(Of KnowledgeSuccessfulQuery)
        Dim candidate = New KnowledgeLearningCandidate With {
            .CandidateKind = "successful_query",
            .State = "pending_review",
            .EffectiveUserRequest = "List active order ids.",
            .SourceEventType = "curator_review",
            .Sql = "SELECT OrderId FROM dbo.Orders WHERE IsActive = 1",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "schema-a",
            .ResultRowCount = 4,
            .EvidenceCount = 2,
            .ConfidenceScore = 0.88
        }
        Dim success = ConnectionKnowledgeStore.UpsertSuccessfulQuery(
            queries,
            ConnectionKnowledgeStore.BuildSuccessfulQueryFromLearningCandidate(candidate))
        ' The candidate is changed only after the upsert, so the record built from it still
        ' reflects the pending candidate.
        candidate.State = "promoted"
        candidate.PromotionTargetKind = "successful_query"
        ' If the upsert returns Nothing, the target Id becomes "" and the summary's target flag
        ' reports False.
        candidate.PromotionTargetId = If(success?.Id, "")

        Return $"{candidate.State}|target={Not String.IsNullOrWhiteSpace(candidate.PromotionTargetId)}|" _
               & $"queries={queries.Count}|rows={success.ResultRowCount}|request={Not String.IsNullOrWhiteSpace(success.RequestSignature)}|" _
               & $"history={success.ValidationHistory.Count}"
    End Function

    ''' <summary>
    ''' Does the same promotion flow for a repair-lesson candidate. The summary checks the lesson
    ''' count, lesson kind, the validation row count carried from ResultRowCount 7, evidence count
    ''' and whether guidance text was produced.
    ''' </summary>
    Private Function BuildLearningCandidateRepairPromotionSummary() As String
        Dim lessons As New List(Of KnowledgeRepairLesson)
        Dim candidate = New KnowledgeLearningCandidate With {
            .CandidateKind = "repair_lesson",
            .State = "pending_review",
            .EffectiveUserRequest = "Add status name to the current query.",
            .ReasonCode = "COLUMN_NOT_FOUND",
            .ValidationSource = "validated_execution",
            .IssueSummary = "StatusName was not found on dbo.Status.",
            .FailedSql = "SELECT s.StatusName FROM dbo.Status s",
            .CorrectedSql = "SELECT sl.StatusName FROM dbo.StatusLookup sl",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "schema-a",
            .ResultRowCount = 7,
            .EvidenceCount = 2,
            .ConfidenceScore = 0.91
        }
        Dim repair = ConnectionKnowledgeStore.UpsertRepairLesson(
            lessons,
            ConnectionKnowledgeStore.BuildRepairLessonFromLearningCandidate(candidate, "EvalConnection", "EvalConnection"))
        candidate.State = "promoted"
        candidate.PromotionTargetKind = "repair_lesson"
        ' Target Id falls back to "" when no lesson comes back, which the target flag below
        ' reports as False.
        candidate.PromotionTargetId = If(repair?.Id, "")

        Return $"{candidate.State}|target={Not String.IsNullOrWhiteSpace(candidate.PromotionTargetId)}|" _
               & $"lessons={lessons.Count}|kind={repair.LessonKind}|rows={repair.ValidationResultRowCount}|" _
               & $"evidence={repair.EvidenceCount}|guidance={Not String.IsNullOrWhiteSpace(repair.Guidance)}"
    End Function

    ''' <summary>
    ''' Uses one saved query whose Description, OutputSummary and FilterSummary carry real content,
    ''' while Explanation and UserRequest are conversational filler. The summary shows the candidate
    ''' name, whether the built description mentions the filter, the number of search phrases,
    ''' whether "priority watchlist" finds the query, and whether the filler leaked into the
    ''' description.
    ''' </summary>
    Private Function BuildSuccessfulQuerySavedExampleMetadataSummary() As String
        Dim profile As New ConnectionKnowledgeProfile With {
            .ConnectionName = "EvalConnection",
            .SuccessfulQueries = New List(Of KnowledgeSuccessfulQuery) From {
                New KnowledgeSuccessfulQuery With {
                    .Id = "sq-llm-summary",
                    .Title = "High Priority Accounts",
                    .Description = "Returns account identifiers and names flagged as high priority.",
                    .SearchPhrases = New List(Of String) From {"show priority account watchlist", "flagged high priority accounts"},
                    .OutputSummary = "Returns AccountId, AccountName, and PriorityFlag.",
                    .FilterSummary = "Filters PriorityFlag = 1.",
                    .Explanation = "Sure, I ran it and it worked.",
                    .UserRequest = "That worked, save it.",
                    .Sql = "SELECT AccountId, AccountName, PriorityFlag FROM dbo.Account WHERE PriorityFlag = 1",
                    .ResultColumns = New List(Of String) From {"AccountId", "AccountName", "PriorityFlag"},
                    .ResultRowCount = 8,
                    .ConfidenceScore = 1.0,
                    .UseCount = 3,
                    .LastUsedAtUtc = DateTime.UtcNow
                }
            }
        }
        ' Normalization trims and lowercases, turning null into "", and phrase matching is a
        ' case-insensitive substring test. The SQL projection and table-sequence extractors return
        ' empty lists, so search can only use the query's text fields. Description and shape
        ' signature use the real services.
        Dim callbacks = New ReportBuilderSavedExampleSearchCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "").Trim().ToLowerInvariant()),
            .ContainsNormalizedPhrase = Function(text As String, phrase As String) If(text, "").IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0,
            .ExtractSqlProjections = Function(sql As String) New List(Of SqlProjectionInfo)(),
            .BuildSuccessfulQueryDescription = Function(query As KnowledgeSuccessfulQuery) ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryDescription(query),
            .BuildSuccessfulQueryShapeSignature = Function(query As KnowledgeSuccessfulQuery) ConnectionKnowledgeStore.BuildSuccessfulQueryShapeSignature(query),
            .ExtractSqlTableSequence = Function(sql As String) New List(Of String)()
        }
        Dim service = New ReportBuilderSavedExampleSearchService(callbacks)
        Dim candidates = service.BuildCandidates(profile)
        Dim candidate = candidates.FirstOrDefault(Function(item) String.Equals(item.Id, "sq-llm-summary", StringComparison.OrdinalIgnoreCase))
        ' "priority watchlist" is not a contiguous substring of either stored phrase, so a match
        ' depends on how the service splits or scores the query text.
        Dim matches = service.SearchCandidates("priority watchlist", candidates)
        Dim match = matches.FirstOrDefault(Function(item) String.Equals(item.Id, "sq-llm-summary", StringComparison.OrdinalIgnoreCase))
        ' The search above runs before this check, so "missing" is returned only after both calls
        ' have run.
        If candidate Is Nothing Then Return "missing"
        Dim description As String = If(candidate.Description, "")
        Return String.Join("|",
                           candidate.Name,
                           $"descHasFilter={description.IndexOf("PriorityFlag = 1", StringComparison.OrdinalIgnoreCase) >= 0}",
                           $"phraseCount={If(candidate.SearchPhrases, New List(Of String)).Count}",
                           $"match={match IsNot Nothing}",
                           $"badExplanation={description.IndexOf("Sure, I ran it", StringComparison.OrdinalIgnoreCase) >= 0}")
    End Function
#End Region


End Module
