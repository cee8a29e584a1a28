' Drives the report builder's saved-example, voice-handoff, turn-envelope and routing services
' with hand-built contexts and reduces each outcome to a pipe-delimited string of key=value flags
' or counts. Each summary function builds its own inputs and stubs callbacks with lambdas that
' either return fixed values or record what they receive. It then calls one or more services and
' tests the resulting text or state with substring checks or counts. The voice checks share a
' two-step path: NormalizeReportBuilderVoiceWorkflowRequest shapes the workflow request from the
' spoken reply and chat context, then BuildReportBuilderVoiceWorkflowMessage wraps it into the
' handoff message. Only the turn envelope checks touch the shared BuilderChatContextRegistry, and
' they remove their entry in a Finally block.
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports Microsoft.Extensions.AI
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Serialization
Imports VDM.Infrastructure
Imports VDM.MCP

Partial Module ReportBuilderEvalLogicHelpers

#Region " Saved Example Eval Summaries "

    ''' <summary>
    ''' Asks ShouldAdaptQuery about four request contexts and reports each answer, so that adapting
    ''' a named example as a base can be told apart from loading or pulling it in unchanged.
    ''' </summary>
    Private Function BuildSavedExampleNamedStartingPointAdaptationSummary() As String
        ' NormalizeSearchText turns a null value into an empty string, then trims and lower-cases
        ' it. ExtractReferenceNumbers always returns an empty list, so no numbered reference from
        ' the request text can affect any of the decisions below.
        Dim callbacks As New ReportBuilderRetrievedSavedExampleCallbacks With {
            .NormalizeSearchText = Function(value) (If(value, "")).Trim.ToLowerInvariant,
            .ExtractReferenceNumbers = Function(requestContext) New List(Of Integer)
        }

        Dim service As New ReportBuilderRetrievedSavedExampleService(callbacks)
        ' The latest message says "good starting point" and regroups by agent, and the disposition
        ' is explicitly "adapt_as_guidance". This is the case reported as contractAdapts.
        Dim hourlyContext As New ReportBuilderRequestContext With {
            .EffectiveUserRequest = "Starting from the 'Inbound Call by Hour' example as a base, build a report query that counts inbound calls grouped by Agent_ID for all inbound call types where call type equals IN, limited to March 2016. Return one row per Agent_ID with the total inbound call count for the month. Do not include hourly breakdown columns; this is a monthly grouped count by agent.",
            .LatestUserMessage = "Okay, cool. Let's go back to that inbound call by hour, but I don't want to use it exactly how it is. I think it's a good starting point. Group on the agent ID, call type IN, all of March 2016.",
            .SavedExampleDisposition = "adapt_as_guidance"
        }
        Dim hourlyAdaptation As Boolean = service.ShouldAdaptQuery(hourlyContext)

        ' This uses the same two texts as hourlyContext but leaves SavedExampleDisposition unset,
        ' so any difference between contractAdapts and phraseOnlyAdapts comes from the disposition
        ' alone.
        Dim phraseOnlyAdaptation As Boolean = service.ShouldAdaptQuery(New ReportBuilderRequestContext With {
            .EffectiveUserRequest = hourlyContext.EffectiveUserRequest,
            .LatestUserMessage = hourlyContext.LatestUserMessage
        })
        ' This is a load-and-review request with disposition "apply_sql". Both the adapt and the
        ' apply decisions are taken for it, so the summary shows whether the two answers conflict.
        Dim exactLoadContext As New ReportBuilderRequestContext With {
            .EffectiveUserRequest = "Load all stored SQL details for the saved example report ""Inbound Call by Hour"" as the active Advanced Query so its SQL definition is visible for review. Display the query text and key parameters in the visible chat. Do not run the report yet.",
            .LatestUserMessage = "You were supposed to pull the query for the report example.",
            .SavedExampleDisposition = "apply_sql"
        }
        ' The adapt check runs before the apply check on the same context object. Each result is
        ' kept separately, so neither call's answer is hidden by the other.
        Dim exactLoadAdapts As Boolean = service.ShouldAdaptQuery(exactLoadContext)
        Dim exactLoadApplies As Boolean = service.ShouldApplySql(exactLoadContext)
        ' There is no disposition here, and the wording only asks to pull an example in for
        ' review, with no adaptation phrasing.
        Dim pullInContext As New ReportBuilderRequestContext With {
            .EffectiveUserRequest = "Retrieve the example report named ""user_activity"" from saved examples so it appears in the visible chat for review and use with the current report context.",
            .LatestUserMessage = "I would like you to go ahead and pull in the user activity report from our examples."
        }
        Dim pullInAdapts As Boolean = service.ShouldAdaptQuery(pullInContext)

        ' The output order is fixed as contract, phrase-only, exact-load apply, exact-load adapt,
        ' pull-in. exactLoadApplies is written before exactLoadAdapts even though it was computed
        ' after.
        Return String.Format("contractAdapts={0}|phraseOnlyAdapts={1}|exactLoadApplies={2}|exactLoadAdapts={3}|pullInAdapts={4}",
                             hourlyAdaptation,
                             phraseOnlyAdaptation,
                             exactLoadApplies,
                             exactLoadAdapts,
                             pullInAdapts)
    End Function

    ''' <summary>
    ''' Checks whether retrieving a saved example passes every stored parameter on, or only those
    ''' that appear in its SQL. The candidate stores four enabled parameters, but its SQL uses only
    ''' three of them.
    ''' </summary>
    Private Function BuildSavedExampleRetrievalHydratesAllParametersSummary() As String
        ' ?pShowDetail? is stored and enabled but never appears in Sql. Only ?pUser?, ?pStartDate?
        ' and ?pEndDate? do, so a full hand-off gives appliedCount=4 against placeholderCount=3.
        Dim candidate As New SavedExampleQueryCandidate With {
            .SourceKind = "example_report",
            .Id = "user-activity",
            .Name = "User Activity",
            .SourceViewName = "stAcctScrnAct",
            .Sql = "SELECT * FROM SQLUser.STUSRACT WHERE AUSERID IN ?pUser? AND ADATE >= ?pStartDate? AND ADATE <= ?pEndDate?",
            .Parameters = New List(Of ViewParameter) From {
                New ViewParameter With {.Name = "?pStartDate?", .Enabled = True},
                New ViewParameter With {.Name = "?pUser?", .Enabled = True},
                New ViewParameter With {.Name = "?pEndDate?", .Enabled = True},
                New ViewParameter With {.Name = "?pShowDetail?", .Enabled = True}
            }
        }

        ' The two lists are filled only from inside the ApplyStoredReportParameters callback. If
        ' the service never calls it, both counts stay at 0 and hasShowDetail comes out False.
        Dim appliedParameters As List(Of String) = New List(Of String)()
        Dim placeholders As List(Of String) = New List(Of String)()
        ' The remaining callbacks are fixed stubs. The review resolves to exactly this one
        ' candidate, with and without SQL. Adaptation is always requested, save and seed do
        ' nothing, and SQL normalization only turns null into an empty string.
        Dim callbacks As New ReportBuilderSavedExampleResponseCallbacks With {
            .ApplyStoredReportParameters = Function(requestContext, selected, parameterNames)
                                               ' This records the names the service chose to apply,
                                               ' which is the figure under test.
                                               appliedParameters.AddRange(parameterNames)
                                               ' This records the placeholders found in the
                                               ' selected candidate's SQL, for comparison. It uses
                                               ' the same extractor as the
                                               ' ExtractVdmParameterPlaceholders callback.
                                               placeholders.AddRange(New ReportBuilderVdmParameterService(New ReportBuilderVdmParameterCallbacks()).ExtractParameterPlaceholders(selected.Sql))
                                               ' Returning True reports the parameters as applied,
                                               ' so the service can carry on along its success
                                               ' path.
                                               Return True
                                           End Function,
            .BuildContractResponse = Function(payload, responseId, requestContext) New ChatResponse(),
            .ExtractVdmParameterPlaceholders = Function(sql) New ReportBuilderVdmParameterService(New ReportBuilderVdmParameterCallbacks()).ExtractParameterPlaceholders(sql),
            .LoadProfile = Function(connectionName) New ConnectionKnowledgeProfile With {.ConnectionName = connectionName},
            .NormalizeRetrievedSavedExampleSqlForReview = Function(sql) If(sql, ""),
            .ResolveReview = Function(requestContext, profile) New SavedExampleReviewResolution With {.MatchedCandidates = New List(Of SavedExampleQueryCandidate) From {candidate}, .CandidatesWithSql = New List(Of SavedExampleQueryCandidate) From {candidate}},
            .SaveRetrievedSavedExampleRunContext = Sub(requestContext, selected, sql)
                                                   End Sub,
            .SeedRetrievedSavedExampleForAdaptation = Sub(requestContext, selected, sql)
                                                      End Sub,
            .ShouldAdaptRetrievedSavedExampleQuery = Function(requestContext) True
        }

        Dim service As New ReportBuilderSavedExampleResponseService(callbacks)
        ' The asynchronous call is blocked on with GetAwaiter().GetResult(), and its ChatResponse
        ' is thrown away. Only the side effects captured by the callbacks matter here.
        service.TryBuildSavedExampleQueryReviewResponseAsync(
            New ReportBuilderRequestContext With {
                .ChatId = "logic-saved-example-hydration",
                .ConnectionName = "Eval",
                .SavedExampleMode = "retrieve",
                .SavedExampleDisposition = "adapt_as_guidance",
                .EffectiveUserRequest = "Retrieve the example report named ""user_activity"" from saved examples so it appears in the visible chat for review and use with the current report context."
            },
            "",
            CancellationToken.None).GetAwaiter().GetResult()

        ' The match uses the delimited form "?pShowDetail?", ignoring case, because the names
        ' passed to the callback are compared as they were stored on the candidate.
        Dim hasShowDetail As Boolean = appliedParameters.Any(Function(name) String.Equals(name, "?pShowDetail?", StringComparison.OrdinalIgnoreCase))
        Return String.Format("appliedCount={0}|placeholderCount={1}|hasShowDetail={2}", appliedParameters.Count, placeholders.Count, hasShowDetail)
    End Function

    ''' <summary>
    ''' Seeds the same four-parameter candidate for adaptation. It then reads back which parameter
    ''' names the request context's active saved-example artifact keeps, next to the SQL placeholder
    ''' count.
    ''' </summary>
    Private Function BuildSavedExampleArtifactStoresAllParameterNamesSummary() As String
        Dim candidate As New SavedExampleQueryCandidate With {
            .SourceKind = "example_report",
            .Id = "user-activity",
            .Name = "User Activity",
            .SourceViewName = "stAcctScrnAct",
            .Sql = "SELECT * FROM SQLUser.STUSRACT WHERE AUSERID IN ?pUser? AND ADATE >= ?pStartDate? AND ADATE <= ?pEndDate?",
            .Parameters = New List(Of ViewParameter) From {
                New ViewParameter With {.Name = "?pStartDate?", .Enabled = True},
                New ViewParameter With {.Name = "?pUser?", .Enabled = True},
                New ViewParameter With {.Name = "?pEndDate?", .Enabled = True},
                New ViewParameter With {.Name = "?pShowDetail?", .Enabled = True}
            }
        }
        Dim requestContext As New ReportBuilderRequestContext With {
            .ChatId = "logic-saved-example-artifact-parameters",
            .ConnectionName = "Eval"
        }

        ' Default callbacks are used, so seeding runs with no stubbed behavior.
        Dim service As New ReportBuilderRetrievedSavedExampleService(New ReportBuilderRetrievedSavedExampleCallbacks())
        ' SeedForAdaptation is expected to write into requestContext.WorkingContext. Nothing is
        ' returned, so the result is read back from the context itself.
        service.SeedForAdaptation(requestContext, candidate, candidate.Sql)

        ' The null-conditional chain gives an empty list when the working context, its artifact or
        ' the name list is missing, which produces storedCount=0 rather than an exception.
        Dim storedNames As List(Of String) = If(requestContext.WorkingContext?.ActiveSavedExampleArtifact?.StoredParameterNames, New List(Of String)())
        ' This compares against the bare name "pShowDetail", without question marks, ignoring
        ' case. A stored name kept as "?pShowDetail?" would therefore not count.
        Dim hasShowDetail As Boolean = storedNames.Any(Function(name) String.Equals(name, "pShowDetail", StringComparison.OrdinalIgnoreCase))
        ' For this SQL the extractor finds the three placeholders that appear in the text. A
        ' storedCount of 4 with hasShowDetail=True means names beyond those in the SQL were kept.
        Dim placeholderCount As Integer = New ReportBuilderVdmParameterService(New ReportBuilderVdmParameterCallbacks()).ExtractParameterPlaceholders(candidate.Sql).Count
        Return String.Format("storedCount={0}|hasShowDetail={1}|sqlPlaceholderCount={2}", storedNames.Count, hasShowDetail, placeholderCount)
    End Function

#End Region

#Region " Query Handoff Eval Summaries "

    ''' <summary>
    ''' Both inputs are coerced from null to an empty string. QueryAction is fixed to "build_new",
    ''' so the result shows how NormalizeEffectiveUserRequest combines the latest message with the
    ''' intent's request for a new-query turn.
    ''' </summary>
    Private Function BuildQueryEffectiveRequestHandoff(latestUserRequest As String, intentEffectiveRequest As String) As String
        Return ReportBuilderOpenAiOrchestrator.NormalizeEffectiveUserRequest(
            New ReportBuilderRequestContext With {
                .LatestUserMessage = If(latestUserRequest, ""),
                .QueryAction = "build_new"
            },
            If(intentEffectiveRequest, ""))
    End Function

    ''' <summary>
    ''' The workflow request says to apply filters and run from Home &gt; Run View, not from chat.
    ''' The spoken reply, however, uses the value NIN and asks to run. The flags report which of
    ''' these directions reach the final handoff message.
    ''' </summary>
    Private Function BuildVoiceHandoffExampleRunSanitizerSummary() As String
        ' The context names a retrieved example report with its SQL, so the normalizer sees an
        ' active saved example while reshaping the request.
        Dim requestContext As New BuilderChatContext With {
            .LastRetrievedSavedExampleSourceKind = "example_report",
            .LastRetrievedSavedExampleName = "Inbound Call by Hour",
            .LastRetrievedSavedExampleSql = "SELECT * FROM dbo.CallAudit WHERE Call_Type = ?CallType? AND Call_Date = ?CallDate?"
        }
        ' NIN appears only here. The workflow request uses 'IN' and "Inbound", and neither
        ' contains the upper-case run "NIN", so spokenNin is True only if the spoken text is
        ' carried into the message.
        Dim spokenReply As String = "The call type is NIN and the call date should be January 1st 2016 through December 31st 2016. Please make the change and run the report."
        ' The four trailing empty strings leave every structured target field blank, so this takes
        ' the path without structured hints. The structured checks further down compare against
        ' it.
        Dim workflowRequest As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Modify the selected Inbound Call by Hour example-based report. Apply filters for Call_Type = 'IN' and Call_Date between 2016-01-01 and 2016-12-31. After validation, do not run it from chat; instruct the user to run the report from Home > Run View once the changes are applied.",
            spokenReply,
            requestContext,
            "",
            "",
            "",
            "")
        ' The same fixed trailing arguments are used for every
        ' BuildReportBuilderVoiceWorkflowMessage call in this module, so only the request and the
        ' spoken reply change between cases.
        Dim message As String = AiChatWebViewEnhancements.BuildReportBuilderVoiceWorkflowMessage(
            workflowRequest,
            spokenReply,
            "",
            "none",
            Nothing,
            "report_request",
            "none",
            "none")
        ' spokenNin uses an ordinal, case-sensitive match, while the phrase checks ignore case.
        Return String.Join("|",
                           $"home={message.Contains("Home > Run View", StringComparison.OrdinalIgnoreCase)}",
                           $"doNotRun={message.Contains("do not run it from chat", StringComparison.OrdinalIgnoreCase)}",
                           $"chatRun={message.Contains("run it from chat after applying the query", StringComparison.OrdinalIgnoreCase)}",
                           $"spokenNin={message.Contains("NIN", StringComparison.Ordinal)}")
    End Function

    ''' <summary>
    ''' This is the mirror of the run case. The request only loads the example for review and says
    ''' "Do not run the report yet". The flags check that no run instruction is added and that the
    ''' request and spoken wording both survive.
    ''' </summary>
    Private Function BuildVoiceHandoffExampleNonRunSanitizerSummary() As String
        Dim requestContext As New BuilderChatContext With {
            .LastRetrievedSavedExampleSourceKind = "example_report",
            .LastRetrievedSavedExampleName = "Inbound Call by Hour",
            .LastRetrievedSavedExampleSql = "SELECT * FROM dbo.CallAudit WHERE Call_Type = ?CallType? AND Call_Date = ?CallDate?"
        }
        ' The spoken reply is a correction with no request to run. Its "pull the query" wording is
        ' what spokenPull looks for.
        Dim spokenReply As String = "You were supposed to pull the query for the report example."
        Dim workflowRequest As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Load the saved example report ""Inbound Call by Hour"" as the active Advanced Query so its SQL definition is visible for review. Display the query text and key parameters in the visible chat. Do not run the report yet.",
            spokenReply,
            requestContext,
            "",
            "",
            "",
            "")
        Dim message As String = AiChatWebViewEnhancements.BuildReportBuilderVoiceWorkflowMessage(
            workflowRequest,
            spokenReply,
            "",
            "none",
            Nothing,
            "report_request",
            "none",
            "none")
        ' chatRun and home are expected to be False here, since nothing asked for a run. doNotRun
        ' checks the request's own wording rather than the run-case phrase.
        Return String.Join("|",
                           $"chatRun={message.Contains("run it from chat after applying the query", StringComparison.OrdinalIgnoreCase)}",
                           $"home={message.Contains("Home > Run View", StringComparison.OrdinalIgnoreCase)}",
                           $"doNotRun={message.Contains("Do not run the report yet", StringComparison.OrdinalIgnoreCase)}",
                           $"spokenPull={message.Contains("pull the query", StringComparison.OrdinalIgnoreCase)}")
    End Function

    ''' <summary>
    ''' Covers a manually opened, non-Advanced report whose latest workflow SQL and generated SQL
    ''' are the same. The spoken reply asks to run it, while the workflow request only points to
    ''' Home &gt; Run View.
    ''' </summary>
    Private Function BuildVoiceHandoffGeneratedRunSanitizerSummary() As String
        ' "manual-guidance" with OpenedReportUsesAdvancedQuery False describes the manually opened
        ' non-Advanced report that the manualOpened flag looks for in the message.
        Dim requestContext As New BuilderChatContext With {
            .OpenedReportRunMode = "manual-guidance",
            .OpenedReportUsesAdvancedQuery = False,
            .LastWorkflowResultSql = "SELECT CLIENT_NUM AS Client_ID, CLIENT_NAME AS Client_Name FROM dbo.SQLUser_Clnt_General",
            .LastGeneratedSql = "SELECT CLIENT_NUM AS Client_ID, CLIENT_NAME AS Client_Name FROM dbo.SQLUser_Clnt_General"
        }
        ' "run that" in this reply is the text spokenRun looks for once it has gone through both
        ' steps.
        Dim spokenReply As String = "Yeah, that looks good. Can you go ahead and run that for me, please?"
        Dim generalWorkflowRequest As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Use Home, then Run View to run the opened report. Auto Run is off, so it will not execute automatically from here.",
            spokenReply,
            requestContext,
            "",
            "",
            "",
            "")
        Dim generalMessage As String = AiChatWebViewEnhancements.BuildReportBuilderVoiceWorkflowMessage(
            generalWorkflowRequest,
            spokenReply,
            "",
            "none",
            Nothing,
            "report_request",
            "none",
            "none")
        ' This request names the manually opened report and the ribbon, with the same spoken reply
        ' and context. Only the normalized request is produced, without building a message.
        Dim manualBypassWorkflowRequest As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Run the manually opened report from the ribbon menu.",
            spokenReply,
            requestContext,
            "",
            "",
            "",
            "")

        ' manualBypass is negated, so it is True when the ribbon-menu request did not gain a
        ' "/run" command. Every other flag is True when its phrase is present.
        Return String.Join("|",
                           $"slashRun={generalMessage.Contains("/run", StringComparison.OrdinalIgnoreCase)}",
                           $"home={generalMessage.Contains("Home > Run View", StringComparison.OrdinalIgnoreCase)}",
                           $"latestSql={generalMessage.Contains("latest visible chat SQL result", StringComparison.OrdinalIgnoreCase)}",
                           $"manualOpened={generalMessage.Contains("manually opened non-Advanced report", StringComparison.OrdinalIgnoreCase)}",
                           $"spokenRun={generalMessage.Contains("run that", StringComparison.OrdinalIgnoreCase)}",
                           $"manualBypass={Not manualBypassWorkflowRequest.Contains("/run", StringComparison.OrdinalIgnoreCase)}")
    End Function

#End Region

#Region " Turn Envelope Eval Summaries "

    ''' <summary>
    ''' Builds a request context from a single typed user message against a registered chat context.
    ''' It reports the turn envelope fields alongside the trace's copy of the mode and input kind,
    ''' so that the two can be compared.
    ''' </summary>
    Private Function BuildTurnEnvelopeTypedRequestSummary() As String
        ' Adding a GUID in "N" form, 32 hex digits with no hyphens, gives each run its own
        ' registry key, so repeated or parallel evals do not share or overwrite a context.
        Dim chatId As String = "eval-turn-envelope-typed-" & Guid.NewGuid().ToString("N")
        Try
            ' Revision 42 and a current report query give the envelope a known revision to copy
            ' and a current report to detect. These are the sources for the revision and
            ' currentReport flags.
            BuilderChatContextRegistry.Upsert(New BuilderChatContext With {
                .ChatId = chatId,
                .LatestUserRequestRevision = 42,
                .CurrentReportQuerySql = "SELECT EntityId FROM dbo.MainEntity"
            })
            Dim messages As New List(Of ChatMessage) From {
                New ChatMessage(ChatRole.User, "Build a report grouped by owner.")
            }

            ' The builder looks up the registered context by chatId, so Upsert has to happen
            ' before Build. Default hooks are used.
            Dim requestContext As ReportBuilderRequestContext = New ReportBuilderRequestContextBuilder().Build(
                chatId,
                messages,
                New ReportBuilderRequestContextBuilderHooks())

            ' effective, original and spoken are written as raw text, so for a typed message the
            ' summary shows whether any spoken field is filled.
            Return String.Join("|",
                               $"mode={requestContext.TurnEnvelope.InteractionMode}",
                               $"kind={requestContext.TurnEnvelope.InputKind}",
                               $"effective={requestContext.TurnEnvelope.EffectiveUserRequest}",
                               $"original={requestContext.TurnEnvelope.OriginalUserText}",
                               $"spoken={requestContext.TurnEnvelope.OriginalSpokenUserRequest}",
                               $"revision={requestContext.TurnEnvelope.UserRequestRevision}",
                               $"currentReport={requestContext.TurnEnvelope.CurrentReportAvailable}",
                               $"latestVisible={requestContext.TurnEnvelope.LatestVisibleResultAvailable}",
                               $"traceMode={requestContext.Trace.Request.InteractionMode}",
                               $"traceKind={requestContext.Trace.Request.InputKind}")
        Finally
            ' Removal is in Finally so the registry entry is dropped even if Build or a property
            ' read throws.
            BuilderChatContextRegistry.Remove(chatId)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the typed case, except that the single user message is a generated voice
    ''' handoff. This shows how the builder classifies handoff text and which spoken and effective
    ''' fields it extracts from it.
    ''' </summary>
    Private Function BuildTurnEnvelopeVoiceHandoffSummary() As String
        Dim chatId As String = "eval-turn-envelope-voice-" & Guid.NewGuid().ToString("N")
        Try
            ' Revision 9 and only LastWorkflowResultSql are set, with no current report query.
            ' CurrentReportAvailable and LatestVisibleResultAvailable are therefore tested against
            ' the opposite setup from the typed case.
            BuilderChatContextRegistry.Upsert(New BuilderChatContext With {
                .ChatId = chatId,
                .LatestUserRequestRevision = 9,
                .LastWorkflowResultSql = "SELECT EntityId FROM dbo.MainEntity"
            })

            ' The request and the spoken reply are given directly, without normalization, so the
            ' message holds exactly these two texts for the builder to parse.
            Dim handoffMessage As String = AiChatWebViewEnhancements.BuildReportBuilderVoiceWorkflowMessage(
                "Run the latest visible chat SQL result through VDM.",
                "Run that.",
                "",
                "none",
                Nothing,
                "report_request",
                "none",
                "none")
            Dim messages As New List(Of ChatMessage) From {
                New ChatMessage(ChatRole.User, handoffMessage)
            }

            Dim requestContext As ReportBuilderRequestContext = New ReportBuilderRequestContextBuilder().Build(
                chatId,
                messages,
                New ReportBuilderRequestContextBuilderHooks())

            ' legacyHasSpoken checks whether LatestUserMessage still carries the "Original spoken
            ' user request:" label, next to the structured envelope fields.
            Return String.Join("|",
                               $"mode={requestContext.TurnEnvelope.InteractionMode}",
                               $"kind={requestContext.TurnEnvelope.InputKind}",
                               $"effective={requestContext.TurnEnvelope.EffectiveUserRequest}",
                               $"original={requestContext.TurnEnvelope.OriginalUserText}",
                               $"spoken={requestContext.TurnEnvelope.OriginalSpokenUserRequest}",
                               $"revision={requestContext.TurnEnvelope.UserRequestRevision}",
                               $"currentReport={requestContext.TurnEnvelope.CurrentReportAvailable}",
                               $"latestVisible={requestContext.TurnEnvelope.LatestVisibleResultAvailable}",
                               $"traceMode={requestContext.Trace.Request.InteractionMode}",
                               $"traceKind={requestContext.Trace.Request.InputKind}",
                               $"legacyHasSpoken={requestContext.LatestUserMessage.Contains("Original spoken user request:", StringComparison.OrdinalIgnoreCase)}")
        Finally
            BuilderChatContextRegistry.Remove(chatId)
        End Try
    End Function

#End Region

#Region " Structured Voice Target Eval Summaries "

    ''' <summary>
    ''' Runs one request and spoken reply through the normalizer with and without structured target
    ''' hints, plus two generated-SQL requests and one current-report target. Each result is tested
    ''' for an added "/run" and for keeping its original wording.
    ''' </summary>
    Private Function BuildVoiceHandoffStructuredRunTargetSummary() As String
        ' This is the same manual, non-Advanced opened report as the generated run case, with a
        ' latest workflow result available. LastGeneratedSql is left unset.
        Dim requestContext As New BuilderChatContext With {
            .OpenedReportRunMode = "manual-guidance",
            .OpenedReportUsesAdvancedQuery = False,
            .LastWorkflowResultSql = "SELECT CLIENT_NUM AS Client_ID, CLIENT_NAME AS Client_Name FROM dbo.SQLUser_Clnt_General"
        }
        Dim spokenReply As String = "That looks good."
        ' This request only points to Home > Run View. Whether "/run" appears therefore depends on
        ' how the normalizer reads the context and hints, not on the wording.
        Dim generalRequest As String = "Use Home, then Run View to run the opened report. Auto Run is off, so it will not execute automatically from here."
        ' Empty structured fields give the result reported as legacySlashRun. It uses the same
        ' request and reply as structuredLatestSql, so the two flags differ only because of the
        ' hints.
        Dim legacyEmbedded As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            generalRequest,
            spokenReply,
            requestContext,
            "",
            "",
            "",
            "")
        ' The hints are report_request, latest_visible_sql, use_latest_workflow_result and high.
        ' structuredLatestSql additionally checks for the "latest visible chat SQL result" phrase.
        Dim structuredLatestSql As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            generalRequest,
            spokenReply,
            requestContext,
            "report_request",
            "latest_visible_sql",
            "use_latest_workflow_result",
            "high")
        ' This targets generated workflow SQL with current report state. It asks for a revision,
        ' not a run, so generatedKeepsRevise checks that the opening request text is kept.
        Dim structuredGeneratedSql As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Revise the current opened Advanced Query to replace grid-level expressions with SQL-based calculations. Auto Run is disabled, so apply changes for review without automatically running the report.",
            "Can we convert those into SQL instead of trying to use those grid level expressions?",
            requestContext,
            "report_request",
            "generated_workflow_sql",
            "use_current_report_state",
            "high")
        ' This is the same generated_workflow_sql target but with use_latest_workflow_result.
        ' generatedLatestContextKeepsGrid checks that the grid-level expression wording is kept.
        Dim structuredLatestContext As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Analyze the saved example report and convert any grid-level expression placeholders, for example @EXActionDescription, into equivalent SQL logic for this database where possible.",
            "If you have the syntax for what each of those are, can we convert it into SQL syntax for this database?",
            requestContext,
            "report_request",
            "generated_workflow_sql",
            "use_latest_workflow_result",
            "high")
        ' current_opened_report with current report state, using the same request and reply as the
        ' first two calls.
        Dim structuredCurrentReport As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            generalRequest,
            spokenReply,
            requestContext,
            "report_request",
            "current_opened_report",
            "use_current_report_state",
            "high")

        Return String.Join("|",
                           $"legacySlashRun={legacyEmbedded.Contains("/run", StringComparison.OrdinalIgnoreCase)}",
                           $"structuredSlashRun={structuredLatestSql.Contains("/run", StringComparison.OrdinalIgnoreCase)}",
                           $"structuredLatestSql={structuredLatestSql.Contains("latest visible chat SQL result", StringComparison.OrdinalIgnoreCase)}",
                           $"generatedSlashRun={structuredGeneratedSql.Contains("/run", StringComparison.OrdinalIgnoreCase)}",
                           $"generatedKeepsRevise={structuredGeneratedSql.Contains("Revise the current opened Advanced Query", StringComparison.OrdinalIgnoreCase)}",
                           $"generatedLatestContextSlashRun={structuredLatestContext.Contains("/run", StringComparison.OrdinalIgnoreCase)}",
                           $"generatedLatestContextKeepsGrid={structuredLatestContext.Contains("grid-level expression", StringComparison.OrdinalIgnoreCase)}",
                           $"openedReportSlashRun={structuredCurrentReport.Contains("/run", StringComparison.OrdinalIgnoreCase)}")
    End Function

#End Region

#Region " Saved Example Routing Eval Summaries "

    ''' <summary>
    ''' Follows a spoken "pull number two … run this" through the whole chain: normalize with a
    ''' latest_visible_sql target, build the message, parse the slash command, then run
    ''' slash-command routing and number-reference routing on one shared payload.
    ''' </summary>
    Private Function BuildVoiceHandoffLatestVisibleSqlRoutesCurrentRunSummary() As String
        ' LastWorkflowResultSql and LastRetrievedSavedExampleSql hold the same text, so the latest
        ' visible SQL and the retrieved example point to the same query.
        Dim requestContext As New BuilderChatContext With {
            .OpenedReportRunMode = "manual-guidance",
            .OpenedReportUsesAdvancedQuery = False,
            .LastWorkflowResultSql = "SELECT Agent_ID FROM SQLUser_Call_Logging_Audit WHERE Call_Type = ?CallType?",
            .LastRetrievedSavedExampleSourceKind = "example_report",
            .LastRetrievedSavedExampleName = "Inbound Call Hourly",
            .LastRetrievedSavedExampleSql = "SELECT Agent_ID FROM SQLUser_Call_Logging_Audit WHERE Call_Type = ?CallType?"
        }
        ' "number two" is a numbered reference, and "run this" asks for execution. The last three
        ' flags trace whether "number two" survives into the workflow request and into the handoff
        ' message.
        Dim spokenReply As String = "Let's take a look at those Call Activity Reports. Can you pull number two for me, please? Let's go ahead and run this."
        Dim workflowEffectiveRequest As String = AiChatWebViewEnhancements.NormalizeReportBuilderVoiceWorkflowRequest(
            "Run the latest visible SQL from the retrieved ""Inbound Call Hourly"" saved example report and return the results for review.",
            spokenReply,
            requestContext,
            "report_request",
            "latest_visible_sql",
            "use_latest_workflow_result",
            "high")
        Dim handoffMessage As String = AiChatWebViewEnhancements.BuildReportBuilderVoiceWorkflowMessage(
            workflowEffectiveRequest,
            spokenReply,
            "",
            "none",
            Nothing,
            "report_request",
            "none",
            "none")
        ' TryParse may yield Nothing. The marker flag reads ArgumentText through ?. with an
        ' empty-string fallback, so a failed parse reports False instead of throwing.
        Dim parsedCommand As ReportBuilderSlashCommandDirective = ReportBuilderSlashCommandParser.TryParse(handoffMessage)
        ' CurrentOpenedReportSql is copied from the latest workflow SQL. Both routing callbacks
        ' below resolve the SQL to modify from this field.
        Dim requestContextInput As New ReportBuilderRequestContext With {
            .ChatId = "eval-voice-run-current",
            .LatestUserMessage = handoffMessage,
            .CurrentOpenedReportSql = requestContext.LastWorkflowResultSql,
            .SlashCommand = parsedCommand
        }
        ' The payload starts as a saved-example retrieval aimed at "Inbound Call Hourly". The
        ' summary reads queryAction, currentSqlEditKind and userCorrectionTarget after both
        ' services have run, so it reports whatever they leave.
        Dim payload As IntentAgentPayload = New IntentAgentPayload() With {
            .intent = "query",
            .queryAction = "retrieve_saved_example",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .currentSqlEditKind = "none",
            .userCorrectionTarget = "current_sql",
            .savedExampleMode = "none",
            .savedExampleSearchText = "Inbound Call Hourly",
            .pendingStateTarget = "none"
        }
        ' ResolvePendingUnboundedRunSql always returns an empty string, so no pending unbounded
        ' run SQL is offered to the routing decision.
        Dim routingService As New ReportBuilderSlashCommandRoutingService(New ReportBuilderSlashCommandRoutingCallbacks With {
            .ResolveCurrentSqlForModification = Function(ctx) ctx.CurrentOpenedReportSql,
            .ResolvePendingUnboundedRunSql = Function(ctx) ""
        })
        ' Slash-command routing runs first, and its returned reason is reported as reason. The
        ' number-reference step below then sees the payload as this step left it.
        Dim normalizedReason As String = routingService.Normalize(requestContextInput, payload)

        ' HasActiveSavedExampleSelectionContext always returns True, so a saved-example selection
        ' always counts as active. NormalizeSearchText here only trims and, unlike the callback in
        ' the first summary, does not lower-case.
        Dim followupService As New ReportBuilderSavedExampleFollowupRoutingService(New ReportBuilderSavedExampleFollowupRoutingCallbacks With {
            .HasActiveSavedExampleSelectionContext = Function(ctx) True,
            .ResolveCurrentSqlForModification = Function(ctx) ctx.CurrentOpenedReportSql,
            .NormalizeSearchText = Function(value) (If(value, "")).Trim
        })
        ' The Boolean result is reported as savedOverride, showing whether the number reference
        ' was taken as a saved-example selection after slash-command routing.
        Dim savedOverride As Boolean = followupService.NormalizeNumberReference(requestContextInput, payload)

        ' argumentHasMarker looks for the exact latest_visible_sql run-target marker in the parsed
        ' command argument. workflowHasOriginalVoice checks whether the normalizer kept the spoken
        ' text under its "Original voice-shaped" label.
        Return String.Join("|",
                           $"reason={normalizedReason}",
                           $"action={payload.queryAction}",
                           $"edit={payload.currentSqlEditKind}",
                           $"target={payload.userCorrectionTarget}",
                           $"savedOverride={savedOverride}",
                           $"argumentHasMarker={(If(parsedCommand?.ArgumentText, "")).Contains("[[REPORTBUILDER_RUN_TARGET:latest_visible_sql]]", StringComparison.OrdinalIgnoreCase)}",
                           $"workflowHasOriginalVoice={workflowEffectiveRequest.Contains("Original voice-shaped", StringComparison.OrdinalIgnoreCase)}",
                           $"workflowHasNumberTwo={workflowEffectiveRequest.Contains("number two", StringComparison.OrdinalIgnoreCase)}",
                           $"handoffKeepsSpokenNumber={handoffMessage.Contains("number two", StringComparison.OrdinalIgnoreCase)}")
    End Function

#End Region

End Module
