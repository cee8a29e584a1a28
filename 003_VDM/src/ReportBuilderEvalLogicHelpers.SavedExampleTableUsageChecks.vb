' Builds three pipe-delimited key=value summaries that exercise saved-example selection and
' table-usage search against small in-memory candidate lists, reporting match counts and names as
' one comparable string. Each function wires a service with inline callbacks, many of which return
' empty lists, False or empty text, so only the path being examined can produce candidates. The
' first function registers a chat context in BuilderChatContextRegistry before its two Resolve
' calls and removes it after them. The other two call ResolveTableUsageSearch and feed its Targets
' into SearchTableUsageCandidates, changing the declared tables, wording or input mode between
' calls.
Imports System.Text.RegularExpressions

Partial Friend Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Resolves two follow-up messages against a five-item numbered list from the prior reply, one
    ''' loosely worded and one naming a report exactly. Returns
    ''' "fuzzyCount=n|exactCount=n|exact=Name".
    ''' </summary>
    Private Function BuildSavedExampleActiveListSemanticSelectionSummary() As String
        Dim logicContext As New ReportBuilderLogicContext()
        logicContext.NamedCandidates = New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "acct-rep", .Name = "Account Representative Productivity", .Sql = "select 1"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "agent-comparison", .Name = "Agent Comparison", .Sql = "select 2"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "agent-productivity", .Name = "Agent Productivity", .Sql = "select 3"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "agent-team-comparison", .Name = "Agent Team Comparison", .Sql = "select 4"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "daily-productivity", .Name = "Daily Productivity Stats", .Sql = "select 5"}
        }
        ' The GUID suffix in "N" format (32 hex digits, no hyphens) gives each run its own
        ' registry key, so repeated or concurrent runs do not overwrite each other's references.
        Dim requestContext As New BuilderChatContext With {
            .ChatId = "logic-saved-example-active-selection-" & Guid.NewGuid().ToString("N"),
            .ConnectionName = "Eval",
            .ViewName = "Default"
        }
        ' The indexed Select overload passes zero-based positions, hence index + 1:
        ' "agent-comparison" at index 1 becomes reference 2, matching "2. **Agent Comparison**" in
        ' the prior reply.
        requestContext.LastSavedExampleReferences = logicContext.NamedCandidates.Select(Function(candidate, index) New ReportBuilderSavedExampleReference With {
            .Number = index + 1,
            .SourceKind = candidate.SourceKind,
            .Id = candidate.Id,
            .Name = candidate.Name
        }).ToList()
        ' Must run before the Resolve calls; those requests carry only the same ChatId, which is
        ' their sole link to the references stored here.
        BuilderChatContextRegistry.Upsert(requestContext)

        ' Normalization trims and lowercases, with Nothing treated as empty; phrase containment is
        ' a case-insensitive substring test. ExtractReferenceNumbers always returns an empty list,
        ' so no explicit numbers are taken from the message.
        logicContext.ReferenceService = New ReportBuilderSavedExampleReferenceService(New ReportBuilderSavedExampleReferenceCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "").Trim.ToLowerInvariant),
            .ContainsNormalizedPhrase = Function(text As String, phrase As String) If(text, "").IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0,
            .ExtractReferenceNumbers = Function(_requestContext As ReportBuilderRequestContext) New List(Of Integer)
        })
        ' Numbered, catalog-category, list, search and table-usage callbacks all return empty
        ' lists, False or empty text, leaving the logicContext resolvers (active selection,
        ' collective, implicit single) as the only routes to candidates. NormalizeMode maps null
        ' or blank to "none" and otherwise trims and lowercases, so "retrieve" passes through
        ' unchanged.
        Dim reviewService As New ReportBuilderSavedExampleReviewService(New ReportBuilderSavedExampleReviewCallbacks With {
            .BuildCandidates = AddressOf logicContext.BuildSavedExampleCandidateSnapshots,
            .NormalizeMode = Function(value As String) If(String.IsNullOrWhiteSpace(value), "none", value.Trim.ToLowerInvariant),
            .ResolveNumberedCandidates = Function(_requestContext As ReportBuilderRequestContext, _items As IEnumerable(Of SavedExampleQueryCandidate)) New List(Of SavedExampleQueryCandidate),
            .ResolveActiveSelectionCandidates = AddressOf logicContext.ResolveActiveSavedExampleSelectionCandidates,
            .ResolveCollectiveCandidates = AddressOf logicContext.ResolveCollectiveSavedExampleCandidates,
            .ResolveImplicitSingleCandidates = AddressOf logicContext.ResolveImplicitSingleSavedExampleCandidate,
            .ResolveCatalogCategoryCandidates = Function(_requestContext As ReportBuilderRequestContext, _items As IEnumerable(Of SavedExampleQueryCandidate), _searchText As String) New List(Of SavedExampleQueryCandidate),
            .BuildSearchText = Function(_requestContext As ReportBuilderRequestContext) "",
            .NormalizeSearchCriterion = Function(value As String) (If(value, "").Trim()),
            .IsListRequest = Function(_requestContext As ReportBuilderRequestContext) False,
            .IsSearchRequest = Function(_requestContext As ReportBuilderRequestContext, _searchText As String) False,
            .ResolveTableUsageSearch = Function(_requestContext As ReportBuilderRequestContext, _searchText As String) New SavedExampleTableUsageResolution,
            .SearchTableUsageCandidates = Function(_targets As HashSet(Of String), _items As IEnumerable(Of SavedExampleQueryCandidate)) New List(Of SavedExampleQueryCandidate),
            .SearchCandidates = Function(_searchText As String, _items As IEnumerable(Of SavedExampleQueryCandidate)) New List(Of SavedExampleQueryCandidate)
        })
        ' Imitates a grouped markdown reply with a count heading; it reaches the service only as
        ' PriorAssistantMessage.
        Dim previousResponse = String.Join(Environment.NewLine, {
            "**Agent and rep performance (5)**",
            "1. **Account Representative Productivity**",
            "2. **Agent Comparison**",
            "3. **Agent Productivity**",
            "4. **Agent Team Comparison**",
            "5. **Daily Productivity Stats**"
        })
        ' No EffectiveUserRequest and no report name appear verbatim, so any match must come from
        ' the active-selection or fuzzy resolvers rather than an exact name.
        Dim fuzzyResolution = reviewService.Resolve(New ReportBuilderRequestContext With {
            .ChatId = requestContext.ChatId,
            .ConnectionName = "Eval",
            .ViewName = "Default",
            .SavedExampleMode = "retrieve",
            .LatestUserMessage = "Number, let's do with the age in comparison.",
            .PriorAssistantMessage = previousResponse
        }, New ConnectionKnowledgeProfile())
        ' The doubled quotes are VB escapes, so the message contains the literal text "Agent
        ' Comparison" in quotes; EffectiveUserRequest is set to the same text.
        Dim exactResolution = reviewService.Resolve(New ReportBuilderRequestContext With {
            .ChatId = requestContext.ChatId,
            .ConnectionName = "Eval",
            .ViewName = "Default",
            .SavedExampleMode = "retrieve",
            .LatestUserMessage = "Load the saved Example Report named ""Agent Comparison"" from the current example catalog.",
            .EffectiveUserRequest = "Load the saved Example Report named ""Agent Comparison"" from the current example catalog.",
            .PriorAssistantMessage = previousResponse
        }, New ConnectionKnowledgeProfile())

        ' Runs after both resolutions so the registered references stay visible to each of them.
        BuilderChatContextRegistry.Remove(requestContext.ChatId)
        ' FirstOrDefault()?.Name combined with If(..., "") yields an empty exact field when
        ' nothing resolved, so the summary keeps three fields.
        Return String.Join("|",
            $"fuzzyCount={fuzzyResolution.CandidatesWithSql.Count}",
            $"exactCount={exactResolution.CandidatesWithSql.Count}",
            $"exact={If(exactResolution.CandidatesWithSql.FirstOrDefault()?.Name, "")}")
    End Function

    ''' <summary>
    ''' Checks whether a declared short table name such as "payment_history" finds SQL that
    ''' references SQLUser_Payment_History, and compares voice, typed and schema-qualified requests
    ''' over the same candidates.
    ''' </summary>
    Private Function BuildSavedExampleTableUsageDeclaredEvidenceSummary() As String
        Dim callbacks As New ReportBuilderSavedExampleSearchCallbacks()
        ' Only the table-sequence extractor is supplied; the other search callbacks keep their
        ' defaults for this service.
        callbacks.ExtractSqlTableSequence = Function(sql As String) ReportBuilderSqlShapeService.ExtractSqlTableSequence(sql)
        Dim service As New ReportBuilderSavedExampleSearchService(callbacks)
        Dim query = "What example reports or successful queries do we have that use the Payment_History table?"
        ' Voice handoff request: the flag and the envelope both mark it as voice, and the declared
        ' table is lowercase shorthand without schema or SQLUser_ prefix.
        Dim voiceRequest As New ReportBuilderRequestContext With {
            .ConnectionName = "EvalGenericProfile",
            .IsVoiceWorkflowHandoff = True,
            .TurnEnvelope = New ReportBuilderWorkflowTurnEnvelope With {
                .InteractionMode = "voice",
                .InputKind = "voice_workflow_handoff"
            },
            .LatestUserMessage = query,
            .EffectiveUserRequest = query,
            .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds With {.Tables = New List(Of String) From {"payment_history"}}
        }
        ' Four entries reference SQLUser_Payment_History, either directly or inside a grouped
        ' derived table, and the first has no dbo schema. "Agent Call Stats" uses an unrelated
        ' table, and "Payment History Archive" uses a table whose name begins with the target
        ' name; the unrelated field watches these two.
        Dim candidates As New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {
                .SourceKind = "example_report",
                .Name = "Commission Summary",
                .Sql = "SELECT ph.AMT_APPLIED FROM SQLUser_User_Master AS u INNER JOIN SQLUser_Payment_History AS ph ON u.USER_ID = ph.COLLECTOR"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "example_report",
                .Name = "Debtors Overview",
                .Sql = "SELECT d.ACCOUNT_NUM, pay.PaymentCount FROM dbo.SQLUser_Dbtr_Clnt_Generl_Inf AS d LEFT JOIN (SELECT ph.ACCOUNT_NUM, COUNT(*) AS PaymentCount FROM dbo.SQLUser_Payment_History AS ph GROUP BY ph.ACCOUNT_NUM) AS pay ON d.ACCOUNT_NUM = pay.ACCOUNT_NUM"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Name = "Debtor account payment history summary",
                .Sql = "SELECT d.ACCOUNT_NUM, pay.AmountApplied FROM dbo.SQLUser_Dbtr_Clnt_Generl_Inf AS d INNER JOIN (SELECT ph.ACCOUNT_NUM, SUM(ph.AMT_APPLIED) AS AmountApplied FROM dbo.SQLUser_Payment_History AS ph GROUP BY ph.ACCOUNT_NUM) AS pay ON d.ACCOUNT_NUM = pay.ACCOUNT_NUM"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Name = "February payment history by type",
                .Sql = "SELECT ph.PAYMENT_TYPE, SUM(ph.AMT_APPLIED) FROM dbo.SQLUser_Payment_History AS ph GROUP BY ph.PAYMENT_TYPE"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "example_report",
                .Name = "Agent Call Stats",
                .Sql = "SELECT a.Agent_ID FROM dbo.SQLUser_Call_Logging_Audit AS a"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "example_report",
                .Name = "Payment History Archive",
                .Sql = "SELECT a.ACCOUNT_NUM FROM dbo.SQLUser_Payment_History_Archive AS a"
            }
        }
        ' The same search text is used for all three resolutions, so only the request fields
        ' differ between them.
        Dim voiceResolution = service.ResolveTableUsageSearch(voiceRequest, "Payment_History table")
        Dim voiceMatches = service.SearchTableUsageCandidates(voiceResolution.Targets, candidates)
        ' Typed user message with no voice handoff flag; its count is reported next to the voice
        ' count for comparison.
        Dim typedMatches = service.SearchTableUsageCandidates(
            service.ResolveTableUsageSearch(New ReportBuilderRequestContext With {
                .ConnectionName = "EvalGenericProfile",
                .TurnEnvelope = New ReportBuilderWorkflowTurnEnvelope With {
                    .InteractionMode = "typed",
                    .InputKind = "user_message"
                },
                .LatestUserMessage = query,
                .EffectiveUserRequest = query,
                .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds With {.Tables = New List(Of String) From {"payment_history"}}
            }, "Payment_History table").Targets, candidates)
        ' Declared table given with schema and prefix and no turn envelope, to compare against the
        ' shorthand form.
        Dim qualifiedMatches = service.SearchTableUsageCandidates(
            service.ResolveTableUsageSearch(New ReportBuilderRequestContext With {
                .ConnectionName = "EvalGenericProfile",
                .LatestUserMessage = query,
                .EffectiveUserRequest = query,
                .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds With {.Tables = New List(Of String) From {"dbo.SQLUser_Payment_History"}}
            }, "Payment_History table").Targets, candidates)
        ' Names are trimmed and sorted case-insensitively, so the names field does not depend on
        ' the order of the returned matches.
        Dim candidateNames = voiceMatches.Select(Function(candidate) (If(candidate.Name, "")).Trim()).
            OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).
            ToList()

        ' shorthand reports whether the resolved targets include the lowercase shorthand itself;
        ' unrelated is True if either the call-stats or the archive candidate appears among the
        ' voice matches.
        Return String.Join("|",
            $"source={voiceResolution.TargetSource}",
            $"shorthand={voiceResolution.Targets.Contains("payment_history")}",
            $"voiceMatches={voiceMatches.Count}",
            $"typedMatches={typedMatches.Count}",
            $"qualifiedMatches={qualifiedMatches.Count}",
            $"names={String.Join(",", candidateNames)}",
            $"unrelated={voiceMatches.Any(Function(candidate) String.Equals(candidate.Name, "Agent Call Stats", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(candidate.Name, "Payment History Archive", StringComparison.OrdinalIgnoreCase))}")
    End Function

    ''' <summary>
    ''' Checks that a conceptual label ("status table"), a differently segmented name and a
    ''' one-letter misspelling each resolve to targets, and that an empty answer for an unknown
    ''' table asks for clarification.
    ''' </summary>
    Private Function BuildSavedExampleConceptualTableLabelSummary() As String
        Dim searchCallbacks As New ReportBuilderSavedExampleSearchCallbacks()
        ' Replaces each run of characters other than ASCII letters, digits and underscore with one
        ' space, then trims and lowercases: "dbo.App_Account_Status" becomes "dbo
        ' app_account_status".
        searchCallbacks.NormalizeSearchText =
            Function(value As String) Regex.Replace(If(value, ""), "[^A-Za-z0-9_]+", " ").Trim.ToLowerInvariant
        searchCallbacks.ContainsNormalizedPhrase =
            Function(text As String, phrase As String) If(text, "").IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0
        searchCallbacks.ExtractSqlTableSequence =
            Function(sql As String) ReportBuilderSqlShapeService.ExtractSqlTableSequence(sql)
        Dim searchService As New ReportBuilderSavedExampleSearchService(searchCallbacks)
        ' Three table names contain "Status" in different positions (Account_Status,
        ' Workflow_Status, Status_History); Balance has none, which gives the matches count a
        ' contrast case.
        Dim candidates As New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {
                .SourceKind = "example_report",
                .Name = "Account overview",
                .Sql = "SELECT s.Code FROM dbo.App_Account_Status AS s"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Name = "Workflow summary",
                .Sql = "SELECT s.Code FROM dbo.App_Workflow_Status AS s"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Name = "Status history archive",
                .Sql = "SELECT h.Code FROM dbo.App_Status_History AS h"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "example_report",
                .Name = "Balance summary",
                .Sql = "SELECT b.Amount FROM dbo.App_Account_Balance AS b"
            }
        }
        ' The declared table is a descriptive phrase rather than an identifier, so the reported
        ' source and targets show how the phrase was interpreted.
        Dim conceptualResolution = searchService.ResolveTableUsageSearch(
            New ReportBuilderRequestContext With {
                .ConnectionName = "EvalGenericProfile",
                .LatestUserMessage = "What examples reference the status table?",
                .EffectiveUserRequest = "Show saved examples that reference a status table.",
                .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds With {.Tables = New List(Of String) From {"status table"}}
            },
            "status table")
        Dim conceptualMatches = searchService.SearchTableUsageCandidates(conceptualResolution.Targets, candidates)
        ' "dbt_r_status" splits its underscores differently from App_Dbtr_Status; the segmented
        ' field reports the match count and the first match's name.
        Dim explicitResolution = searchService.ResolveTableUsageSearch(
            New ReportBuilderRequestContext With {
                .ConnectionName = "EvalGenericProfile",
                .LatestUserMessage = "What examples reference dbt_r_status?",
                .EffectiveUserRequest = "Show saved examples that reference the table dbt_r_status.",
                .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds With {.Tables = New List(Of String) From {"dbt_r_status"}}
            },
            "dbt_r_status")
        Dim explicitMatches = searchService.SearchTableUsageCandidates(explicitResolution.Targets, New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Name = "Debtor status summary",
                .Sql = "SELECT s.Code FROM dbo.App_Dbtr_Status AS s"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Name = "Status history archive",
                .Sql = "SELECT h.Code FROM dbo.App_Status_History AS h"
            }
        })
        ' "dbtr_statuz" differs from dbtr_status in its last letter only; the near field reports
        ' count and first name in the same format.
        Dim nearMatchResolution = searchService.ResolveTableUsageSearch(
            New ReportBuilderRequestContext With {
                .ConnectionName = "EvalGenericProfile",
                .LatestUserMessage = "What examples reference dbtr_statuz?",
                .EffectiveUserRequest = "Show saved examples that reference the table dbtr_statuz.",
                .DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds With {.Tables = New List(Of String) From {"dbtr_statuz"}}
            },
            "dbtr_statuz")
        Dim nearMatches = searchService.SearchTableUsageCandidates(nearMatchResolution.Targets, New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Name = "Debtor status summary",
                .Sql = "SELECT s.Code FROM dbo.App_Dbtr_Status AS s"
            },
            New SavedExampleQueryCandidate With {
                .SourceKind = "successful_query",
                .Name = "Status history archive",
                .Sql = "SELECT h.Code FROM dbo.App_Status_History AS h"
            }
        })
        ' Two empty candidate lists, the label "unknown table", True and Nothing represent the
        ' case with nothing found; clarifies tests the reply for the question phrase,
        ' case-insensitively.
        Dim renderingService As New ReportBuilderSavedExampleRenderingService(New ReportBuilderSavedExampleRenderingCallbacks())
        Dim clarificationResponse = renderingService.BuildAvailableAnswer(
            New List(Of SavedExampleQueryCandidate)(),
            New List(Of SavedExampleQueryCandidate)(),
            "unknown table",
            True,
            Nothing)
        ' Left as a deferred query; String.Join enumerates it once when the names field is built.
        Dim candidateNames = conceptualMatches.Select(Function(candidate) (If(candidate.Name, "")).Trim()).
            OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)

        ' Targets are sorted before joining, so the target field is the same whatever order the
        ' resolved set returns them in.
        Return String.Join("|",
            $"source={conceptualResolution.TargetSource}",
            $"target={String.Join(",", conceptualResolution.Targets.OrderBy(Function(target) target, StringComparer.OrdinalIgnoreCase))}",
            $"matches={conceptualMatches.Count}",
            $"names={String.Join(",", candidateNames)}",
            $"segmented={explicitMatches.Count}:{If(explicitMatches.FirstOrDefault()?.Name, "")}",
            $"near={nearMatches.Count}:{If(nearMatches.FirstOrDefault()?.Name, "")}",
            $"clarifies={clarificationResponse.IndexOf("What table-name fragment or business concept", StringComparison.OrdinalIgnoreCase) >= 0}")
    End Function

End Module
