' These helpers build fixed fixtures and run small scenario checks for an evaluation harness, and
' each returns a string digest or a Boolean that a caller can compare against an expected value.
' The vocabulary helpers pick one of two hand-built schema catalogs, pass it through
' KnowledgeAutomationService, and flatten the resulting vocabulary into a sorted string. The
' health-profile builders share one baseline: the stale and disabled variants call
' BuildKnownGoodHealthProfile and then mutate SuccessfulQueries(0) and ValidationHistory(0), so
' they depend on the baseline adding exactly one of each. The runtime-error and workflow-status
' checks register state in process-wide registries under a GUID-based id and remove it in Finally
' blocks. The routing checks drive ReportBuilderCurrentSqlRoutingService through stubbed callbacks
' and inspect how it rewrites an IntentAgentPayload.
Imports System.Linq
Imports Microsoft.Extensions.AI

Partial Friend Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Builds a throwaway profile, seeds it from one of two catalogs, and reads back whatever
    ''' entries the seeding left in profile.SchemaVocabulary as one deterministic string. Each entry
    ''' becomes Term:Variants:Source:IsEnabled, and entries are joined with ";". For example, an
    ''' entry with Term "x", Variants {"b","A"}, Source "s" and IsEnabled True renders as
    ''' "x:A,b:s:True".
    ''' </summary>
    Private Function BuildDerivedSchemaVocabularySummary(includeAbbreviations As Boolean) As String
        Dim profile As New ConnectionKnowledgeProfile() With {
            .ConnectionName = "EvalDerivedVocabulary"
        }
        ' The flag only chooses the input catalog; both catalogs use the same connection name but
        ' have different fingerprints.
        Dim catalog = If(includeAbbreviations, BuildAbbreviatedVocabularyCatalog(), BuildGenericVocabularyCatalog())
        Dim automation As New KnowledgeAutomationService()
        automation.SeedSchemaVocabularyFromCatalog(profile, catalog)
        ' Null entries are dropped, and both terms and variants are sorted case-insensitively, so
        ' the output does not depend on the order the service added them.
        Dim entries = profile.SchemaVocabulary _
            .Where(Function(entry) entry IsNot Nothing) _
            .OrderBy(Function(entry) entry.Term, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(entry) $"{entry.Term}:{String.Join(",", entry.Variants.OrderBy(Function(variantValue) variantValue, StringComparer.OrdinalIgnoreCase))}:{entry.Source}:{entry.IsEnabled}") _
            .ToList()
        ' An empty vocabulary yields the literal "none" rather than an empty string, so "nothing
        ' derived" is visible in the digest.
        Return If(entries.Count = 0, "none", String.Join(";", entries))
    End Function

    ''' <summary>
    ''' Has two tables whose column names use truncated suffixes such as Num, Dte, Amt, Desc and
    ''' Nam. The second table has no Description set.
    ''' </summary>
    Private Function BuildAbbreviatedVocabularyCatalog() As ReportBuilderSchemaCatalog
        Dim catalog As New ReportBuilderSchemaCatalog() With {
            .ConnectionName = "EvalDerivedVocabulary",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "derived-vocab-abbrev-v1"
        }
        catalog.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.Record_Inf",
            .Description = "Abbreviated record information",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata() With {.Name = "RecordNum", .DataType = "varchar"},
                New ReportBuilderSchemaColumnMetadata() With {.Name = "CreatedDte", .DataType = "datetime"},
                New ReportBuilderSchemaColumnMetadata() With {.Name = "TotalAmt", .DataType = "decimal"},
                New ReportBuilderSchemaColumnMetadata() With {.Name = "ShortDesc", .DataType = "varchar"}
            }
        })
        catalog.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.Source_Nam",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata() With {.Name = "SourceNam", .DataType = "varchar"}
            }
        })
        Return catalog
    End Function

    ''' <summary>
    ''' A single table with full-word column names, used as the contrast case to the abbreviated
    ''' catalog.
    ''' </summary>
    Private Function BuildGenericVocabularyCatalog() As ReportBuilderSchemaCatalog
        Dim catalog As New ReportBuilderSchemaCatalog() With {
            .ConnectionName = "EvalDerivedVocabulary",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "derived-vocab-generic-v1"
        }
        catalog.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.CustomerGeneral",
            .Description = "Customer profile data",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata() With {.Name = "CustomerName", .DataType = "varchar"},
                New ReportBuilderSchemaColumnMetadata() With {.Name = "CreatedDate", .DataType = "datetime"},
                New ReportBuilderSchemaColumnMetadata() With {.Name = "PolicyNumber", .DataType = "varchar"}
            }
        })
        Return catalog
    End Function

    ''' <summary>
    ''' Reads up to five positional fields, not three: older, saved and validated revisions, a
    ''' connection scope, and an auto-example flag. The separators "|", "," and ";" are
    ''' interchangeable. For example, "5|7|7|Main|true" gives (5, 7, 7, "Main", True).
    ''' RemoveEmptyEntries shifts later fields left, so "5||7" gives Older 5, CurrentSaved 7 and
    ''' CurrentValidated 0. A whitespace-only segment survives the split and trims to "", so its
    ''' field stays 0. Null input yields all defaults.
    ''' </summary>
    Private Function ParseRevisionTriple(input As String) As (Older As Long, CurrentSaved As Long, CurrentValidated As Long, ConnectionScope As String, HasAutoExampleCandidate As Boolean)
        ' Trimming happens after splitting, so spaces around separators never reach the parsers or
        ' the scope string.
        Dim parts = (If(input, "").Split(New Char() {"|"c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)).Select(Function(part) part.Trim()).ToList()

        Dim older As Long
        ' The TryParse result is ignored; a missing or non-numeric field leaves the value at 0.
        If parts.Count > 0 Then Long.TryParse(parts(0), older)

        Dim currentSaved As Long
        If parts.Count > 1 Then Long.TryParse(parts(1), currentSaved)

        Dim currentValidated As Long
        If parts.Count > 2 Then Long.TryParse(parts(2), currentValidated)

        Dim hasAutoExampleCandidate As Boolean
        ' Field 4 is the Boolean; field 3, the scope, is taken as raw text in the Return below,
        ' with "" when absent.
        If parts.Count > 4 Then Boolean.TryParse(parts(4), hasAutoExampleCandidate)

        Return (
            Older:=older,
            CurrentSaved:=currentSaved,
            CurrentValidated:=currentValidated,
            ConnectionScope:=If(parts.Count > 3, parts(3), ""),
            HasAutoExampleCandidate:=hasAutoExampleCandidate)
    End Function

    ''' <summary>
    ''' The baseline healthy profile holds one item of each knowledge kind. The successful query,
    ''' its single validation event and the repair lesson all share provider "sqlserver" and
    ''' fingerprint "schema-a". The derived builders index element 0 of SuccessfulQueries and
    ''' ValidationHistory, so adding items ahead of these would change which item they mutate.
    ''' </summary>
    Private Function BuildKnownGoodHealthProfile() As ConnectionKnowledgeProfile
        Dim profile As New ConnectionKnowledgeProfile() With {
            .ConnectionName = "EvalHealth",
            .SchemaDiscoveryQuery = "SELECT table_name, column_name FROM information_schema.columns"
        }

        profile.ExampleReports.Add(New KnowledgeExampleReport() With {
            .Id = "example-1",
            .Name = "Curated active example"
        })
        profile.SuccessfulQueries.Add(New KnowledgeSuccessfulQuery() With {
            .Id = "successful-1",
            .Description = "Current validated runtime query",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "schema-a",
            .ValidationSource = "validator",
            .ResultRowCount = 10,
            .Sql = "SELECT TOP 10 EntityId FROM dbo.MainEntity"
        })
        ' Attaches a passing validation event to the query just added at index 0, with matching
        ' provider, fingerprint and row count.
        profile.SuccessfulQueries(0).ValidationHistory.Add(New KnowledgeSuccessfulQueryValidationEvent() With {
            .ValidatedAtUtc = Date.UtcNow.AddDays(-1),
            .ValidationSource = "validator",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "schema-a",
            .Outcome = "pass",
            .ResultRowCount = 10
        })
        profile.RepairLessons.Add(New KnowledgeRepairLesson() With {
            .Id = "repair-1",
            .LessonKind = "column_not_found",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "schema-a",
            .ValidatorIssueSummary = "Use the selected schema column name.",
            .FailedSql = "SELECT MissingColumn FROM dbo.MainEntity",
            .CorrectedSql = "SELECT EntityId FROM dbo.MainEntity",
            .Guidance = "Use EntityId from dbo.MainEntity.",
            .AffectedTable = "dbo.MainEntity",
            .ValidationSource = "validated_execution",
            .ValidatedAtUtc = Date.UtcNow.AddDays(-1)
        })
        profile.JoinRules.Add(New KnowledgeJoinRule() With {
            .Id = "join-1",
            .FromTable = "dbo.MainEntity",
            .FromColumn = "EntityId",
            .ToTable = "dbo.EntityStatus",
            .ToColumn = "EntityId"
        })
        profile.UserMemories.Add(New KnowledgeUserMemory() With {
            .Id = "memory-1",
            .Content = "Prefer current records unless the user asks for history."
        })
        profile.SchemaVocabulary.Add(New KnowledgeSchemaVocabularyEntry() With {
            .Id = "vocab-1",
            .Term = "status",
            .AppliesTo = "dbo.EntityStatus.StatusName"
        })
        Return profile
    End Function

    ''' <summary>
    ''' Moves both the query and its history event to "schema-old" together, so they stay consistent
    ''' with each other but no longer match the "schema-a" fingerprint still carried by the repair
    ''' lesson.
    ''' </summary>
    Private Function BuildStaleSuccessfulQueryHealthProfile() As ConnectionKnowledgeProfile
        Dim profile As ConnectionKnowledgeProfile = BuildKnownGoodHealthProfile()
        profile.SuccessfulQueries(0).SchemaFingerprint = "schema-old"
        profile.SuccessfulQueries(0).ValidationHistory(0).SchemaFingerprint = "schema-old"
        Return profile
    End Function

    ''' <summary>
    ''' Disables the successful query two days back and replaces all repair lessons with two. One is
    ''' disabled. The other has no provider, fingerprint, SQL or validation source.
    ''' </summary>
    Private Function BuildDisabledEvidenceHealthProfile() As ConnectionKnowledgeProfile
        Dim profile As ConnectionKnowledgeProfile = BuildKnownGoodHealthProfile()
        profile.SuccessfulQueries(0).DisabledAtUtc = Date.UtcNow.AddDays(-2)
        profile.SuccessfulQueries(0).DisabledReason = "Superseded by curated example."
        ' Clearing first removes the active baseline lesson, so only the two degraded lessons
        ' remain.
        profile.RepairLessons.Clear()
        profile.RepairLessons.Add(New KnowledgeRepairLesson() With {
            .Id = "repair-disabled",
            .LessonKind = "column_not_found",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "schema-a",
            .DisabledAtUtc = Date.UtcNow.AddDays(-2),
            .DisabledReason = "No longer applies to current catalog."
        })
        profile.RepairLessons.Add(New KnowledgeRepairLesson() With {
            .Id = "repair-missing-evidence",
            .ValidatorIssueSummary = "Generic repair guidance without compatibility evidence."
        })
        Return profile
    End Function

    ''' <summary>
    ''' Builds one example scored 1 and one successful query scored 5 whose fingerprint differs from
    ''' the "current-fingerprint" passed to ApplyFlaggedRanking. All three feature flags are
    ''' switched together. The result is "reasonCode|successful=N|exampleScore=S", which captures
    ''' the trace reason, how many successful queries survived, and the top example's score after
    ''' ranking.
    ''' </summary>
    Private Function BuildFlaggedRetrievalReason(flagsEnabled As Boolean) As String
        Dim selection As New KnowledgeRetrievalSelection()
        selection.ExampleReports.Add(New KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)() With {
            .Item = New KnowledgeExampleReport() With {.Id = "example-1", .Name = "Curated example"},
            .Score = 1
        })
        selection.SuccessfulQueries.Add(New KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)() With {
            .Item = New KnowledgeSuccessfulQuery() With {
                .Id = "successful-1",
                .Description = "Runtime query",
                .SchemaFingerprint = "stale-fingerprint",
                .ConfidenceScore = 1.0,
                .UseCount = 4
            },
            .Score = 5
        })
        Dim trace As New ReportBuilderTurnTrace()
        Dim flags As New ReportBuilderFeatureFlags() With {
            .UseTrustWeightedKnowledgeRanking = flagsEnabled,
            .PreferCuratedExamplesOverRuntimeQueries = flagsEnabled,
            .EnforceSchemaFingerprintCompatibility = flagsEnabled
        }
        Dim selector As New ReportBuilderKnowledgeSelector(Nothing, flags)
        Dim flagged = selector.ApplyFlaggedRanking(selection, "current-fingerprint", "sqlserver", trace)
        ' Guards against ranking having removed every example, which reports a score of 0 instead
        ' of indexing an empty list.
        Dim examplesScore As Double = If(flagged.ExampleReports.Count = 0, 0, flagged.ExampleReports(0).Score)
        ' A Nothing ReasonCode becomes "", so the string then starts with "|". The 0.## format
        ' drops trailing zeros: 2 prints "2", and 1.234 prints "1.23".
        Return $"{If(trace.Retrieval.ReasonCode, "")}|successful={flagged.SuccessfulQueries.Count}|exampleScore={examplesScore:0.##}"
    End Function

    ''' <summary>
    ''' Three gates are applied in order: IsReadOnlySelectSql, a shape check for SELECT statements,
    ''' then HasPlausibleReadOnlySqlShape. Leading whitespace is trimmed first, so indented SQL
    ''' still matches StartsWith.
    ''' </summary>
    Private Function LooksLikeSimpleReadOnlySql(sql As String) As Boolean
        Dim trimmedSql = If(sql, "").TrimStart()
        If Not ReportBuilderSqlSafetyService.IsReadOnlySelectSql(trimmedSql) Then Return False

        ' Rejects a SELECT that contains none of " FROM ", " VALUES" or " INFORMATION_SCHEMA", so
        ' "SELECT 1" returns False here. The leading spaces are required: "SELECT x" followed by a
        ' line break and "FROM t" has no " FROM " and is rejected as well.
        If trimmedSql.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) AndAlso
           trimmedSql.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
           trimmedSql.IndexOf(" VALUES", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
           trimmedSql.IndexOf(" INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return False
        End If

        Return ReportBuilderSqlSafetyService.HasPlausibleReadOnlySqlShape(trimmedSql)
    End Function

    ''' <summary>
    ''' Registers a chat context that already holds a last workflow SQL, sends one user message
    ''' carrying a database error text, and checks that the request builder classifies it as repair
    ''' feedback. The GUID "N" suffix keeps the context id unique across runs.
    ''' </summary>
    Private Function RuntimeErrorUserMessageRoutesToRepairFeedback() As Boolean
        Dim contextId = "eval-runtime-error-feedback-" & Guid.NewGuid().ToString("N")

        Try
            BuilderChatContextRegistry.Upsert(New BuilderChatContext() With {
                .ChatId = contextId,
                .ConnectionName = "AskBeltalorEval_runtime_error",
                .LastWorkflowResultSql = "SELECT a.EntityId FROM dbo.MainEntity AS a"
            })
            Dim messages As New List(Of ChatMessage) From {
                New ChatMessage(ChatRole.User,
                    "Message" & vbLf &
                    "Error: Error searching view for the connection AskBeltalorEval_runtime_error: " &
                    "[SQLCODE: <-23>:<Label is not listed among the applicable tables>] " &
                    "[Location: <Prepare>] [%msg: < Label 'MainEntity' is not listed among the applicable tables^" &
                    "SELECT a.EntityId FROM dbo.MainEntity AS a>]")
            }
            Dim hooks As New ReportBuilderRequestContextBuilderHooks()
            ' Uses the orchestrator's own classification rule, while HasCurrentSql is stubbed to
            ' True so the builder sees current SQL regardless of the registered context.
            hooks.ShouldTreatUserMessageAsRuntimeRepairFeedback =
                Function(requestContext, message, builderContext) ReportBuilderOpenAiOrchestrator.ShouldTreatUserMessageAsRuntimeRepairFeedback(requestContext, message, builderContext)
            hooks.HasCurrentSql = Function(requestContext) True
            Dim request = New ReportBuilderRequestContextBuilder().Build(contextId, messages, hooks)
            ' Passes only if the request exists, is flagged as repair feedback, keeps the
            ' "SQLCODE" text in RepairFeedback, and counts exactly one repair attempt.
            Return request IsNot Nothing AndAlso
                request.IsRepairFeedback AndAlso
                request.RepairFeedback.IndexOf("SQLCODE", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                request.RepairAttemptCount = 1
        Finally
            ' Runs even when Build throws, so the registry never keeps eval contexts.
            BuilderChatContextRegistry.Remove(contextId)
        End Try
    End Function

    ''' <summary>
    ''' Registers a chat context and a voice-workflow subscriber, publishes a run_failed status, and
    ''' then checks both what the subscriber received and what was written back onto the stored chat
    ''' context.
    ''' </summary>
    Private Function WorkflowStatusRunFailedUpdate() As Boolean
        Dim contextId = "eval-workflow-status-" & Guid.NewGuid().ToString("N")
        Dim capturedUpdate As ReportBuilderVoiceWorkflowContextUpdate = Nothing

        Try
            BuilderChatContextRegistry.Upsert(New BuilderChatContext() With {
                .ChatId = contextId,
                .LatestUserRequest = "Run the current query.",
                .LatestUserRequestRevision = 7L,
                .OpenedReportHasEnabledParameters = True,
                .OpenedReportEnabledParameterNames = New List(Of String) From {"pUser"}
            })
            ' The callback only stores the update into a local. If PublishStatus does not invoke
            ' it before returning, capturedUpdate stays Nothing and the check fails.
            ReportBuilderVoiceWorkflowContextRegistry.Upsert(contextId,
                Sub(update) capturedUpdate = update)

            ' The arguments are positional; only the Boolean result and the resulting side effects
            ' on the two registries are checked below.
            Dim published = ReportBuilderWorkflowStatusService.PublishStatus(
                contextId,
                "run_failed",
                "The report run failed.",
                "SELECT * FROM SQLUser.STUSRACT WHERE AUSERID IN ?pUser?",
                "[SQLCODE: <-23>:<Label is not listed among the applicable tables>]",
                "",
                New List(Of String) From {"pUser"},
                True,
                "run_failed",
                "",
                0L,
                "",
                True,
                Nothing)

            Dim context As BuilderChatContext = Nothing
            ' AndAlso short-circuits, so TryGet runs only after the captured update has passed.
            ' The stored context must show run_failed, require user action, have no result in
            ' flight, and list pUser.
            Return published AndAlso
                capturedUpdate IsNot Nothing AndAlso
                String.Equals(capturedUpdate.StatusKind, "run_failed", StringComparison.OrdinalIgnoreCase) AndAlso
                capturedUpdate.RequiresUserAction AndAlso
                capturedUpdate.OpenedReportHasEnabledParameters AndAlso
                capturedUpdate.OpenedReportEnabledParameterNames.Contains("pUser") AndAlso
                BuilderChatContextRegistry.TryGet(contextId, context) AndAlso
                context IsNot Nothing AndAlso
                String.Equals(context.LastWorkflowStatusKind, "run_failed", StringComparison.OrdinalIgnoreCase) AndAlso
                context.LastWorkflowRequiresUserAction AndAlso
                Not context.WorkflowResultInFlight AndAlso
                context.LastWorkflowParameterNames.Contains("pUser")
        Finally
            ' Both registrations are removed on every path, the subscriber first and then the chat
            ' context.
            ReportBuilderVoiceWorkflowContextRegistry.Remove(contextId)
            BuilderChatContextRegistry.Remove(contextId)
        End Try
    End Function

    ''' <summary>
    ''' Supplies a payload already classified as modify_current with edit kind remove_filter. Passes
    ''' only if NormalizeSchemaFieldAdd reports no override and leaves the edit kind unchanged.
    ''' </summary>
    Private Function SchemaFieldAddOverridePreservesNonAddEditKind() As Boolean
        Dim callbacks As New ReportBuilderCurrentSqlRoutingCallbacks() With {
            .ResolvePendingUnboundedRunSql = Function(ctx) "",
            .ResolveCurrentSqlForModification = Function(ctx) "SELECT ph.PAY_DATE, ph.COLLECTOR, ph.ACCOUNT_NUM FROM dbo.SQLUser_Payment_History ph",
            .LooksLikeReadOnlySql = Function(sql) LooksLikeSimpleReadOnlySql(sql),
            .NormalizeSummary = Function(primary, fallback) If(String.IsNullOrWhiteSpace(primary), fallback, primary)
        }
        Dim service As New ReportBuilderCurrentSqlRoutingService(callbacks)
        Dim request As New ReportBuilderRequestContext() With {
            .LatestUserMessage = "Remove ACCOUNT_NUM from the grouping and output.",
            .CurrentOpenedReportSql = "SELECT ph.PAY_DATE, ph.COLLECTOR, ph.ACCOUNT_NUM FROM dbo.SQLUser_Payment_History ph",
            .ConnectionName = "AskBeltalorEval"
        }
        Dim payload As New IntentAgentPayload() With {
            .intent = "query",
            .queryAction = "modify_current",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .currentSqlEditKind = "remove_filter",
            .userCorrectionTarget = "current_sql"
        }

        Dim overrode = service.NormalizeSchemaFieldAdd(request, payload)

        Return (Not overrode) AndAlso
               String.Equals(payload.currentSqlEditKind, "remove_filter", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs two phases against NormalizeLatestTurnFilter. First, a saved example has unresolved
    ''' parameters, and the call must return False while leaving run_current_sql and run_existing
    ''' intact. Second, with a literal-valued SQL and no unresolved parameters, the same request
    ''' must be rewritten to modify_current with edit kind "none".
    ''' </summary>
    Private Function RunExistingSavedExampleParametersSkipCurrentSqlRevision() As Boolean
        Dim request As New ReportBuilderRequestContext() With {
            .LatestUserMessage = "/run",
            .CurrentOpenedReportSql = "SELECT a.AccountId FROM dbo.Account a WHERE a.CreatedDate >= ?StartDate?",
            .ConnectionName = "AskBeltalorEval"
        }
        Dim payload As New IntentAgentPayload() With {
            .intent = "query",
            .queryAction = "run_current_sql",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .currentSqlEditKind = "run_existing",
            .effectiveUserRequest = "Change the current query date filter and run it.",
            .summary = "The user wants to change the current query date filter and run the existing SQL."
        }
        Dim callbacks As New ReportBuilderCurrentSqlRoutingCallbacks() With {
            .ResolvePendingUnboundedRunSql = Function(ctx) "",
            .ResolveCurrentSqlForModification = Function(ctx) ctx.CurrentOpenedReportSql,
            .LooksLikeReadOnlySql = Function(sql) LooksLikeSimpleReadOnlySql(sql.Replace("?StartDate?", "'2026-01-01'")),
            .NormalizeSummary = Function(primary, fallback) If(String.IsNullOrWhiteSpace(primary), fallback, primary),
            .HasActiveSavedExampleUnresolvedParameters = Function(ctx) True
        }
        Dim service As New ReportBuilderCurrentSqlRoutingService(callbacks)

        ' The call is evaluated first, so the two payload comparisons see any changes it made.
        If service.NormalizeLatestTurnFilter(request, payload) OrElse
           Not String.Equals(payload.queryAction, "run_current_sql", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(payload.currentSqlEditKind, "run_existing", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' A separate payload with identical fields keeps phase two independent of anything phase
        ' one did to the first payload.
        Dim inFlightPayload As New IntentAgentPayload() With {
            .intent = "query",
            .queryAction = "run_current_sql",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .currentSqlEditKind = "run_existing",
            .effectiveUserRequest = "Change the current query date filter and run it.",
            .summary = "The user wants to change the current query date filter and run the existing SQL."
        }
        Dim sqlCallbacks As New ReportBuilderCurrentSqlRoutingCallbacks() With {
            .ResolvePendingUnboundedRunSql = Function(ctx) "",
            .ResolveCurrentSqlForModification = Function(ctx) "SELECT a.AccountId FROM dbo.Account a WHERE a.CreatedDate >= '2026-01-01'",
            .LooksLikeReadOnlySql = Function(sql) LooksLikeSimpleReadOnlySql(sql),
            .NormalizeSummary = Function(primary, fallback) If(String.IsNullOrWhiteSpace(primary), fallback, primary),
            .HasActiveSavedExampleUnresolvedParameters = Function(ctx) False
        }
        Dim sqlService As New ReportBuilderCurrentSqlRoutingService(sqlCallbacks)

        ' Here the expected outcome is reversed: the call must report a change, set queryAction to
        ' modify_current and clear the edit kind to "none".
        Return sqlService.NormalizeLatestTurnFilter(request, inFlightPayload) AndAlso
               String.Equals(inFlightPayload.queryAction, "modify_current", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(inFlightPayload.currentSqlEditKind, "none", StringComparison.OrdinalIgnoreCase)
    End Function

End Module
