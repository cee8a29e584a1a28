' Builds fixed scenarios for saved-example handling and reduces each outcome to a pipe-delimited
' key=value string. Each private function assembles its own in-memory inputs (a knowledge profile,
' a request context or an intent payload), wires the relevant service with inline callback
' lambdas, makes one to three service calls, and then reads counts, ids or flags from what comes
' back. The functions share no state and each creates fresh services and callbacks, so they can
' run in any order. Several callbacks return empty collections or empty strings, so no SQL
' projection or table data reaches the services.
Partial Friend Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Two example reports and three successful queries cover three cases: one query is marked as
    ''' promoted to the first example, one repeats the second example's SQL with different spacing,
    ''' and one has SQL unlike either example.
    ''' </summary>
    Private Function BuildSavedExamplePromotedSuccessfulQueryDedupeSummary() As String
        ' Replace(" ", "  ") below turns every single space into two, so "SELECT AccountId"
        ' becomes "SELECT  AccountId" and the second query differs from the second example's
        ' SqlTemplate only in whitespace. UseCount 3/2/1, ConfidenceScore 1.0/0.95/0.9 and
        ' LastUsedAtUtc of now, one minute ago and two minutes ago all descend in the same order
        ' across the three queries.
        Dim profile As New ConnectionKnowledgeProfile With {
            .ConnectionName = "EvalConnection",
            .ExampleReports = New List(Of KnowledgeExampleReport) From {
                New KnowledgeExampleReport With {
                    .Id = "example-account-detail",
                    .Name = "Account details with balance and status",
                    .Description = "Account rows from joined account, balance, and status tables.",
                    .SqlTemplate = "SELECT AccountId, AccountName, Balance FROM dbo.Account WHERE StatusCode = 'A'"
                },
                New KnowledgeExampleReport With {
                    .Id = "example-legacy-payment",
                    .Name = "Account payment dates",
                    .Description = "Account rows with last payment dates.",
                    .SqlTemplate = "SELECT AccountId, LastPaymentDate FROM dbo.AccountPayment WHERE LastPaymentDate IS NOT NULL"
                }
            },
            .SuccessfulQueries = New List(Of KnowledgeSuccessfulQuery) From {
                New KnowledgeSuccessfulQuery With {
                    .Id = "sq-promoted",
                    .Title = "Account details with balance and status",
                    .Description = "Account rows from joined account, balance, and status tables.",
                    .Sql = "SELECT AccountId, AccountName, Balance FROM dbo.Account WHERE StatusCode = 'A'",
                    .ResultColumns = New List(Of String) From {"AccountId", "AccountName", "Balance"},
                    .ResultRowCount = 91,
                    .ConfidenceScore = 1.0,
                    .UseCount = 3,
                    .LastUsedAtUtc = DateTime.UtcNow,
                    .IsPromotedToExampleReport = True,
                    .PromotedExampleReportId = "example-account-detail",
                    .PromotedExampleReportName = "Account details with balance and status"
                },
                New KnowledgeSuccessfulQuery With {
                    .Id = "sq-same-sql",
                    .Title = "Account payment dates",
                    .Description = "Account rows with last payment dates.",
                    .Sql = "SELECT AccountId, LastPaymentDate FROM dbo.AccountPayment WHERE LastPaymentDate IS NOT NULL".Replace(" ", "  "),
                    .ResultColumns = New List(Of String) From {"AccountId", "LastPaymentDate"},
                    .ResultRowCount = 88,
                    .ConfidenceScore = 0.95,
                    .UseCount = 2,
                    .LastUsedAtUtc = DateTime.UtcNow.AddMinutes(-1)
                },
                New KnowledgeSuccessfulQuery With {
                    .Id = "sq-distinct",
                    .Title = "High priority account list",
                    .Description = "Returns account rows flagged as high priority.",
                    .Sql = "SELECT AccountId, PriorityFlag FROM dbo.Account WHERE PriorityFlag = 1",
                    .ResultColumns = New List(Of String) From {"AccountId", "PriorityFlag"},
                    .ResultRowCount = 12,
                    .ConfidenceScore = 0.9,
                    .UseCount = 1,
                    .LastUsedAtUtc = DateTime.UtcNow.AddMinutes(-2)
                }
            }
        }

        ' Null inputs become "" in both text callbacks. Because IndexOf with an empty phrase
        ' returns 0, an empty or null phrase always counts as contained. The SQL projection and
        ' table-sequence callbacks return empty lists, so candidates get nothing from SQL parsing.
        Dim callbacks As New ReportBuilderSavedExampleSearchCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "").Trim().ToLowerInvariant()),
            .ContainsNormalizedPhrase = Function(text As String, phrase As String) (If(text, "").IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0),
            .ExtractSqlProjections = Function(sql As String) New List(Of SqlProjectionInfo)(),
            .BuildSuccessfulQueryDescription = Function(query As KnowledgeSuccessfulQuery) ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryDescription(query),
            .BuildSuccessfulQueryShapeSignature = Function(query As KnowledgeSuccessfulQuery) ConnectionKnowledgeStore.BuildSuccessfulQueryShapeSignature(query),
            .ExtractSqlTableSequence = Function(sql As String) New List(Of String)()
        }
        ' The service receives only these callbacks. BuildCandidates then turns the profile's
        ' example reports and successful queries into one candidate list.
        Dim searchService As New ReportBuilderSavedExampleSearchService(callbacks)
        Dim candidates As List(Of SavedExampleQueryCandidate) = searchService.BuildCandidates(profile)
        ' Candidates are tallied by SourceKind ("example_report" or "successful_query", compared
        ' case-insensitively). Each has flag prints True or False depending on whether that query
        ' id survived into the list.
        Return String.Join("|",
                           $"count={candidates.Count}",
                           $"examples={candidates.Where(Function(candidate) String.Equals(candidate.SourceKind, "example_report", StringComparison.OrdinalIgnoreCase)).Count()}",
                           $"successful={candidates.Where(Function(candidate) String.Equals(candidate.SourceKind, "successful_query", StringComparison.OrdinalIgnoreCase)).Count()}",
                           $"hasPromoted={candidates.Any(Function(candidate) String.Equals(candidate.Id, "sq-promoted", StringComparison.OrdinalIgnoreCase))}",
                           $"hasSameSql={candidates.Any(Function(candidate) String.Equals(candidate.Id, "sq-same-sql", StringComparison.OrdinalIgnoreCase))}",
                           $"hasDistinct={candidates.Any(Function(candidate) String.Equals(candidate.Id, "sq-distinct", StringComparison.OrdinalIgnoreCase))}")
    End Function

    ''' <summary>
    ''' Checks topical search against two examples. The commission example shares only the word
    ''' "summary" with the search phrase (its name is "Commission Summary"). The debtors example's
    ''' description shares "debtor", "payment" and "accounts".
    ''' </summary>
    Private Function BuildSavedExampleTopicalSearchSemanticOverlapSummary() As String
        Dim profile As New ConnectionKnowledgeProfile With {
            .ConnectionName = "EvalConnection",
            .ExampleReports = New List(Of KnowledgeExampleReport) From {
                New KnowledgeExampleReport With {
                    .Id = "commission-summary",
                    .Name = "Commission Summary",
                    .Description = "Summarizes user commission goals and fee income performance.",
                    .SqlTemplate = "SELECT UserName, FeeIncomeGoal FROM dbo.UserCommission"
                },
                New KnowledgeExampleReport With {
                    .Id = "debtors-overview",
                    .Name = "Debtors Overview",
                    .Description = "Use this pattern to review debtor listings, balances, dispositions, and payment activity for accounts listed since a given date.",
                    .SqlTemplate = "SELECT Account_Num, DebtorName, Balance, PaymentCount FROM dbo.DebtorOverview"
                }
            }
        }

        ' Unlike the first scenario, ExtractIdentifierTokens is supplied here and always returns
        ' an empty case-insensitive set. Identifier matching therefore contributes no tokens.
        Dim callbacks As New ReportBuilderSavedExampleSearchCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "").Trim().ToLowerInvariant()),
            .ContainsNormalizedPhrase = Function(text As String, phrase As String) (If(text, "").IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0),
            .ExtractIdentifierTokens = Function(value As String) New HashSet(Of String)(StringComparer.OrdinalIgnoreCase),
            .ExtractSqlProjections = Function(sql As String) New List(Of SqlProjectionInfo)(),
            .BuildSuccessfulQueryDescription = Function(query As KnowledgeSuccessfulQuery) ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryDescription(query),
            .BuildSuccessfulQueryShapeSignature = Function(query As KnowledgeSuccessfulQuery) ConnectionKnowledgeStore.BuildSuccessfulQueryShapeSignature(query),
            .ExtractSqlTableSequence = Function(sql As String) New List(Of String)()
        }
        Dim searchService As New ReportBuilderSavedExampleSearchService(callbacks)
        Dim candidates As List(Of SavedExampleQueryCandidate) = searchService.BuildCandidates(profile)
        ' SearchCandidates filters the list built on the previous line, so the two calls must stay
        ' in this order.
        Dim matches As List(Of SavedExampleQueryCandidate) = searchService.SearchCandidates("debtor account summary with payment history or payment counts", candidates)
        ' When there are no matches, FirstOrDefault gives Nothing and the ?. access yields
        ' Nothing. The If then prints first= with an empty value instead of failing.
        Return String.Join("|",
                           $"count={matches.Count}",
                           $"first={If(matches.FirstOrDefault()?.Name, "")}",
                           $"hasDebtorsOverview={matches.Any(Function(candidate) String.Equals(candidate.Id, "debtors-overview", StringComparison.OrdinalIgnoreCase))}",
                           $"hasCommissionSummary={matches.Any(Function(candidate) String.Equals(candidate.Id, "commission-summary", StringComparison.OrdinalIgnoreCase))}")
    End Function

    ''' <summary>
    ''' Simulates the follow-up "pull that first report" after the assistant listed two numbered
    ''' headings. It records whether Normalize consulted the numbered-reference fallback and what
    ''' routing fields remain on the payload.
    ''' </summary>
    Private Function BuildSavedExampleFollowupFirstReportRoutingSummary() As String
        ' The prior message holds two markdown headings, "### 1." and "### 2.", joined by
        ' Environment.NewLine. This gives the word "first" in the latest message a numbered list
        ' to refer to.
        Dim context As New ReportBuilderRequestContext With {
            .LatestUserMessage = "pull that first report",
            .PriorAssistantMessage = "### 1. Debtors Summary" & Environment.NewLine & "### 2. Payment History"
        }
        ' The payload arrives already routed to retrieve_saved_example, with a numbered_selection
        ' reference and a review_only disposition. Every other action field is "none".
        Dim intentPayload As New IntentAgentPayload With {
            .intent = "query",
            .queryAction = "retrieve_saved_example",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .rejectedQueryFeedbackAction = "none",
            .pendingStateTarget = "saved_example_selection",
            .isReplyToPendingQuestion = True,
            .savedExampleReferenceKind = "numbered_selection",
            .savedExampleDisposition = "review_only",
            .savedExampleMode = "retrieve",
            .latestTurnActionEvidence = "pull that first report",
            .effectiveUserRequest = "pull that first report",
            .workflowPath = "retrieve_saved_example"
        }
        ' The routing callback assigns True to this flag every time it runs, so the summary
        ' reports whether the callback was called.
        Dim fallbackAttempted As Boolean = False
        ' The lambda closes over the local fallbackAttempted variable, so its assignment is
        ' visible to the summary after Normalize returns.
        Dim callbacks As New ReportBuilderIntentNormalizationCallbacks With {
            .NormalizeSavedExampleNumberReferenceRouting = Function(value As ReportBuilderRequestContext, payload As IntentAgentPayload)
                                                               fallbackAttempted = True
                                                               ' The fallback returns False for every context and
                                                               ' payload in this scenario.
                                                               Return False
                                                           End Function
        }
        ' These callbacks are assigned after construction. The intent is trimmed and lowercased,
        ' the effective request is only trimmed, parameter values are always replaced by an empty
        ' list, and the mode is only trimmed.
        callbacks.NormalizeIntent = Function(requestContext As ReportBuilderRequestContext, value As String) (If(value, "").Trim().ToLowerInvariant())
        callbacks.NormalizeEffectiveUserRequest = Function(requestContext As ReportBuilderRequestContext, value As String) (If(value, "").Trim())
        callbacks.NormalizeVdmParameterValues = Function(values As IEnumerable(Of VdmParameterValuePayload)) New List(Of VdmParameterValuePayload)()
        callbacks.NormalizeSavedExampleMode = Function(value As String) (If(value, "").Trim())
        ' The service sees only the callbacks set above. Any callback left unset keeps whatever
        ' default the callbacks type gives it.
        Dim service As New ReportBuilderIntentNormalizationService(callbacks)
        ' Normalize receives the same intentPayload object that the summary reads afterwards. The
        ' printed intent, action, mode, reference and disposition therefore show any values
        ' Normalize left on it.
        Dim normalization As ReportBuilderIntentNormalizationResult = service.Normalize(context, intentPayload)
        ' RoutingOverrideReason is interpolated as-is, so a Nothing reason prints as an empty
        ' value after "override=".
        Return String.Join("|",
                           $"override={normalization.RoutingOverrideReason}",
                           $"fallbackAttempted={fallbackAttempted}",
                           $"intent={intentPayload.intent}",
                           $"queryAction={intentPayload.queryAction}",
                           $"mode={intentPayload.savedExampleMode}",
                           $"reference={intentPayload.savedExampleReferenceKind}",
                           $"disposition={intentPayload.savedExampleDisposition}")
    End Function

    ''' <summary>
    ''' Runs three independent probes: reference-number extraction from a spoken correction,
    ''' search-text construction from a generic request, and filter-inspection detection. The
    ''' results are combined into one summary.
    ''' </summary>
    Private Function BuildSavedExampleCorrectiveNumberAndRetrieveSearchSummary() As String
        ' The routing callbacks object is created with no members set. ExtractReferenceNumbers
        ' here runs only on whatever defaults that object carries.
        Dim routingService As New ReportBuilderSavedExampleFollowupRoutingService(New ReportBuilderSavedExampleFollowupRoutingCallbacks())
        ' The three lines are joined with Environment.NewLine. The spoken part names "eight" and
        ' then "eleven" in words, with a correction between them. The first line quotes a report
        ' title and category but contains no number.
        Dim latestUserMessage As String = "Retrieve the saved example report 'Agent Activity' from the Agent and user performance category for review." & Environment.NewLine &
                                "Original spoken user request for exact parameter values:" & Environment.NewLine &
                                "Number eight, user activity. Where is it at? No, there's not. I told you give me number eleven."
        ' The numbers are later joined with commas, so an empty list prints as "numbers=" and two
        ' numbers print as, e.g., "numbers=8,11".
        Dim numbers As List(Of Integer) = routingService.ExtractReferenceNumbers(New ReportBuilderRequestContext With {
            .LatestUserMessage = latestUserMessage
        })
        ' Unlike the earlier scenarios, the successful-query description and shape-signature
        ' callbacks return "" for every query.
        Dim searchCallbacks As New ReportBuilderSavedExampleSearchCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "").Trim().ToLowerInvariant()),
            .ContainsNormalizedPhrase = Function(text As String, phrase As String) (If(text, "").IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0),
            .ExtractIdentifierTokens = Function(value As String) New HashSet(Of String)(StringComparer.OrdinalIgnoreCase),
            .ExtractSqlProjections = Function(sql As String) New List(Of SqlProjectionInfo)(),
            .BuildSuccessfulQueryDescription = Function(query As KnowledgeSuccessfulQuery) "",
            .BuildSuccessfulQueryShapeSignature = Function(query As KnowledgeSuccessfulQuery) "",
            .ExtractSqlTableSequence = Function(sql As String) New List(Of String)()
        }
        Dim searchService As New ReportBuilderSavedExampleSearchService(searchCallbacks)
        ' The message names no report, so this shows what BuildSearchText produces from a generic
        ' retrieval request alone.
        Dim searchText As String = searchService.BuildSearchText(New ReportBuilderRequestContext With {
            .LatestUserMessage = "Retrieve the saved example report for this profile."
        })
        ' TrimForPrompt ignores maxLength and returns the value unchanged, except that null
        ' becomes "". No prompt text is shortened in this probe.
        Dim renderingCallbacks As New ReportBuilderSavedExampleRenderingCallbacks With {
            .NormalizeSearchText = Function(value As String) (If(value, "").Trim().ToLowerInvariant()),
            .TrimForPrompt = Function(value As String, maxLength As Integer) (If(value, ""))
        }
        Dim renderingService As New ReportBuilderSavedExampleRenderingService(renderingCallbacks)
        ' This message uses the digits "11" and repeats "Where is it at?" from the spoken request
        ' above, outside any retrieval wording.
        Dim filterInspection As Boolean = renderingService.IsFilterInspectionRequest(New ReportBuilderRequestContext With {
            .LatestUserMessage = "Where is it at? Give me number 11."
        })
        ' Booleans interpolate as True or False. The search text is inserted raw, so a value
        ' containing "|" would blur the field boundaries of the summary.
        Return $"numbers={String.Join(",", numbers)}|searchText={searchText}|filterInspection={filterInspection}"
    End Function

End Module
