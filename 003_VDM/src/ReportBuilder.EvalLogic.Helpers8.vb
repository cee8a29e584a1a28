' Builds fixed evaluation summaries for saved-example follow-up handling, each as a pipe-separated
' string of key=value pairs. The category follow-up function needs a strict order: register a chat
' context under a fresh chat id, store category and last-shown references, register it again,
' resolve a request through the review service, read back whether category references remain, then
' remove the context. The mixed-category and model-selection functions hand their cases to
' ResolveMixedCategorySelection and ResolveModelFirstSavedExampleSelection and only join the
' outcomes.
Partial Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Returns keys in a fixed order so the output can be compared as a single string:
    ''' categoriesPreserved, collective, category, shouldList and catalog.
    ''' </summary>
    Private Function BuildSavedExampleCategoryFollowupPreservesDrilldownSummary() As String
        ' Sixteen example_report candidates form both the category's full member list and the pool
        ' that BuildCandidates returns to the review service; the distinct Sql values only keep
        ' each entry unique.
        Dim candidates = New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "acct-rep", .Name = "Account Rep Productivity", .Sql = "select 1"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "agent-activity", .Name = "Agent Activity", .Sql = "select 2"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "agent-comparison", .Name = "Agent Comparison", .Sql = "select 3"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "agent-goals", .Name = "Agent Goals", .Sql = "select 4"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "agent-productivity", .Name = "Agent Productivity", .Sql = "select 5"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "daily-productivity", .Name = "Daily Productivity", .Sql = "select 6"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "monthly-productivity", .Name = "Monthly Productivity", .Sql = "select 7"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "productivity-by-client", .Name = "Productivity By Client", .Sql = "select 8"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "representative-summary", .Name = "Representative Summary", .Sql = "select 9"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "rep-worklog", .Name = "Representative Work Log", .Sql = "select 10"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "schedule-users", .Name = "Schedule Users", .Sql = "select 11"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "user-activity", .Name = "User Activity", .Sql = "select 12"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "user-comparison", .Name = "User Comparison", .Sql = "select 13"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "user-goals", .Name = "User Goals", .Sql = "select 14"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "user-productivity", .Name = "User Productivity", .Sql = "select 15"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "users-per-schedule", .Name = "Users Per Schedule", .Sql = "select 16"}
        }
        ' A "N"-formatted Guid, 32 hex digits with no hyphens, keeps this run's registry entry
        ' apart from any other chat, since the registry is looked up by ChatId.
        Dim chatId = "logic-saved-example-category-followup-" & Guid.NewGuid().ToString("N")
        ' The request and the chat context carry the same ChatId, connection and view, so later
        ' calls made with request reach the context stored here.
        Dim request = New ReportBuilderRequestContext With {.ChatId = chatId, .ConnectionName = "Eval", .ViewName = "Default"}
        Dim chatContext = New BuilderChatContext With {.ChatId = chatId, .ConnectionName = "Eval", .ViewName = "Default"}
        ' Seeds one earlier category, numbered 2, whose members are numbered by position: acct-rep
        ' is 1 and users-per-schedule is 16. The normalized label is the label trimmed and
        ' lowercased, the same form NormalizeSearchText produces.
        chatContext.LastSavedExampleCategoryReferences = New List(Of ReportBuilderSavedExampleCategoryReference) From {
            New ReportBuilderSavedExampleCategoryReference With {
                .Number = 2,
                .Label = "Agent and user productivity",
                .NormalizedLabel = "agent and user productivity",
                .CandidateReferences = candidates.Select(Function(candidate, index) New ReportBuilderSavedExampleReference With {
                    .Number = index + 1,
                    .SourceKind = candidate.SourceKind,
                    .Id = candidate.Id,
                    .Name = candidate.Name
                }).ToList()
            }
        }
        ' The context is registered before the save call, which takes both the request and the
        ' context.
        BuilderChatContextRegistry.Upsert(chatContext)
        ' The filter keeps names containing "Schedule", "Daily Productivity" or "Agent Activity".
        ' In list order that is Agent Activity, Daily Productivity, Schedule Users and Users Per
        ' Schedule. Select numbers them 1 to 4 after filtering, so these numbers differ from the
        ' category numbers 2, 6, 11 and 16.
        ReportBuilderStateLifecycleService.SaveLastSavedExampleReferences(request, chatContext, candidates.Where(Function(candidate) candidate.Name.Contains("Schedule", StringComparison.OrdinalIgnoreCase) OrElse candidate.Name.Contains("Daily Productivity", StringComparison.OrdinalIgnoreCase) OrElse candidate.Name.Contains("Agent Activity", StringComparison.OrdinalIgnoreCase)).Select(Function(candidate, index) New ReportBuilderSavedExampleReference With {
            .Number = index + 1,
            .SourceKind = candidate.SourceKind,
            .Id = candidate.Id,
            .Name = candidate.Name
        }), "saved_examples_reference_store")
        ' Registers the context again so the registry holds it as it stands after the save call.
        BuilderChatContextRegistry.Upsert(chatContext)

        ' Null text or phrase becomes an empty string before matching. An empty phrase gives
        ' IndexOf 0 and so counts as a match for any text. Reference-number extraction goes to a
        ' routing service built with default callbacks.
        Dim service = New ReportBuilderSavedExampleReferenceService(New ReportBuilderSavedExampleReferenceCallbacks With {
            .NormalizeSearchText = Function(value) (If(value, "")).Trim().ToLowerInvariant(),
            .ContainsNormalizedPhrase = Function(text, phrase) (If(text, "")).IndexOf(If(phrase, ""), StringComparison.OrdinalIgnoreCase) >= 0,
            .ExtractReferenceNumbers = Function(context) New ReportBuilderSavedExampleFollowupRoutingService(New ReportBuilderSavedExampleFollowupRoutingCallbacks()).ExtractReferenceNumbers(context)
        })
        ' Only the resolver methods come from the real reference service. Listing and search
        ' predicates return False and every search returns an empty list, so any catalog result
        ' must come from the category and reference resolvers. NormalizeMode maps null or blank to
        ' "none" and otherwise trims and lowercases, so "search" stays "search".
        Dim review = New ReportBuilderSavedExampleReviewService(New ReportBuilderSavedExampleReviewCallbacks With {
            .BuildCandidates = Function(profile As ConnectionKnowledgeProfile) candidates,
            .NormalizeMode = Function(value) If(String.IsNullOrWhiteSpace(value), "none", value.Trim().ToLowerInvariant()),
            .ResolveNumberedCandidates = AddressOf service.ResolveNumberedCandidates,
            .ResolveActiveSelectionCandidates = AddressOf service.ResolveActiveSelectionCandidates,
            .ResolveCollectiveCandidates = AddressOf service.ResolveCollectiveCandidates,
            .ResolveImplicitSingleCandidates = AddressOf service.ResolveImplicitSingleCandidates,
            .ResolveCatalogCategoryCandidates = AddressOf service.ResolveCategoryCandidates,
            .HasLastCategoryReferences = Function(context) service.HasLastCategoryReferences(context),
            .BuildSearchText = Function(context) "Agent and user productivity category",
            .NormalizeSearchCriterion = Function(value) (If(value, "")).Trim(),
            .IsListRequest = Function(context) False,
            .IsSearchRequest = Function(context, searchText) False,
            .ResolveTableUsageSearch = Function(context, searchText) New SavedExampleTableUsageResolution(),
            .SearchTableUsageCandidates = Function(targets, items) New List(Of SavedExampleQueryCandidate)(),
            .SearchCandidates = Function(searchText, items) New List(Of SavedExampleQueryCandidate)()
        })
        ' The request uses search mode with category wording and a message that asks for the full
        ' 16-item list.
        Dim resolution = review.Resolve(New ReportBuilderRequestContext With {
            .ChatId = chatId,
            .ConnectionName = "Eval",
            .ViewName = "Default",
            .SavedExampleMode = "search",
            .SavedExampleSearchText = "Agent and user productivity category",
            .LatestUserMessage = "Retrieve and display the complete 'Agent and user productivity' example catalog list that was previously summarized as 16 items. The current response only shows three ambiguous matches.",
            .EffectiveUserRequest = "Retrieve and display the complete 'Agent and user productivity' example catalog list that was previously summarized as 16 items."
        }, New ConnectionKnowledgeProfile())
        ' This is read after Resolve, through the original request, so it reports whether the
        ' seeded category references are still reachable after resolution.
        Dim categoriesPreserved = service.HasLastCategoryReferences(request)
        ' Removing the entry keeps this run's context out of the registry once its values have
        ' been read.
        BuilderChatContextRegistry.Remove(chatId)
        ' Booleans format as True or False and counts as integers, for example collective=0.
        Return String.Join("|", {
            $"categoriesPreserved={categoriesPreserved}",
            $"collective={resolution.CollectiveMatches.Count}",
            $"category={resolution.IsCategoryDrilldown}",
            $"shouldList={resolution.ShouldListOrSearch}",
            $"catalog={resolution.CatalogCandidates.Count}"
        })
    End Function

    ''' <summary>
    ''' The mixed-category case runs three phrasings against the same candidates and categories,
    ''' then joins the three formatted results.
    ''' </summary>
    Private Function BuildSavedExampleMixedCategoryNumberSelectionSummary() As String
        Dim candidates = New List(Of SavedExampleQueryCandidate) From {
            New SavedExampleQueryCandidate With {.SourceKind = "successful_query", .Id = "payment-account", .Name = "Account payment history summary", .Sql = "select 1"},
            New SavedExampleQueryCandidate With {.SourceKind = "successful_query", .Id = "payment-type", .Name = "Payment history by type", .Sql = "select 2"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "account-review", .Name = "Account Overview", .Sql = "select 3"},
            New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Id = "commission", .Name = "Commission Summary", .Sql = "select 4"}
        }
        ' Take and Skip split the four candidates by position: the two payment queries form
        ' category 1, Account Overview alone forms category 2, and Commission Summary alone forms
        ' category 3.
        Dim categories = New List(Of SavedExampleCatalogCategory) From {
            New SavedExampleCatalogCategory With {.Label = "Payment history summaries", .Summary = "Payment history totals and breakdowns.", .Candidates = candidates.Take(2).ToList()},
            New SavedExampleCatalogCategory With {.Label = "Account review patterns", .Summary = "Account-level review examples.", .Candidates = candidates.Skip(2).Take(1).ToList()},
            New SavedExampleCatalogCategory With {.Label = "Commission reporting", .Summary = "Commission examples.", .Candidates = candidates.Skip(3).Take(1).ToList()}
        }
        ' The typed case refers to category 1 by number, and the effective request also names its
        ' label. The last argument is False here.
        Dim typed = ResolveMixedCategorySelection(candidates, categories, "Let's look at category 1.", "From the current saved example search results, list the items in category 1, Payment history summaries.", False)
        ' This case uses looser wording ("that 1st category there") with the same effective
        ' request, and the last argument is True.
        Dim voice = ResolveMixedCategorySelection(candidates, categories, "Can you let's look at that 1st category there.", "From the current saved example search results, list the items in category 1, Payment history summaries.", True)
        ' The third case also passes True but asks for "both items" in category 1, which matches
        ' that category's two members.
        Dim correction = ResolveMixedCategorySelection(candidates, categories, "List both items in category 1.", "List both items in category 1, Payment history summaries, with names and brief descriptions.", True)
        ' Each result goes through BuildMixedCategoryResolutionResult, so all three share one
        ' output format.
        Return String.Join("|", {
            $"typed={BuildMixedCategoryResolutionResult(typed)}",
            $"voice={BuildMixedCategoryResolutionResult(voice)}",
            $"correction={BuildMixedCategoryResolutionResult(correction)}"
        })
    End Function

    ''' <summary>
    ''' This runs the same check with the flag False and then True, each labelled by the name the
    ''' code uses.
    ''' </summary>
    Private Function BuildSavedExampleModelSelectionBeatsNumberFallbackSummary() As String
        Return String.Join("|", {
            $"typed={ResolveModelFirstSavedExampleSelection(False)}",
            $"voice={ResolveModelFirstSavedExampleSelection(True)}"
        })
    End Function
End Module
