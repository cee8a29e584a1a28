' Runs a report-building chat turn. Each entry point turns a chat id and its messages into a
' request context through the dependency set's context builder. From there it either runs the full
' query pipeline, asks the discovery agent for a discovery payload, or returns a pipeline result
' built from the trace's final disposition. Generated SQL passes through the safety service, which
' may send it once through a repair service before the reply is shaped. Helpers answer bare
' greetings locally and tidy successful-query summaries and captures before they are shown or
' stored.
Option Compare Text

Imports Microsoft.Extensions.AI
Imports System.Text.Json
Imports System.Text.RegularExpressions

Friend Partial NotInheritable Class ReportBuilderOpenAiOrchestrator

    Private Const HiddenFeedbackMarker As String = "[[REPORTBUILDER_INTERNAL_REVIEW]]"
    Private Const MaxExampleDescriptionPromptCharacters As Integer = 2147483647
    Private Const MaxExampleRequestPromptCharacters As Integer = 2147483647
    Private Const MaxSchemaLookupDescriptionCharacters As Integer = 2147483647
    Private Const MaxSchemaLookupFinalMatches As Integer = 2147483647
    Private Const MaxSchemaLookupExplicitTables As Integer = 2147483647
    Private Const MaxSchemaLookupTableNameMatches As Integer = 2147483647
    Private Const MaxSchemaLookupRelationshipRules As Integer = 2147483647
    Private Const MinSchemaLookupMappingConfidence As Integer = 55
    Private Const MinSchemaLookupTableScopeConfidence As Integer = 50
    ''' <summary>
    ''' Set once in the constructor and never Nothing afterwards, because either the supplied set or
    ''' a default set is stored. Every entry point reads its context builder and agents from it.
    ''' </summary>
    Private ReadOnly _dependencies As ReportBuilderPipelineDependencies
    ''' <summary>
    ''' Takes the body of a Markdown code fence, with or without a sql tag, up to the nearest
    ''' closing fence. For example, "```sql" then "SELECT 1" then "```" captures "SELECT 1" plus the
    ''' line break before the closing fence.
    ''' </summary>
    Private Shared ReadOnly FencedSqlPattern As New Regex("```(?:sql)?\s*(?<sql>[\s\S]*?)```", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Multiline mode lets ^ match at any line start. The greedy capture then runs from the first
    ''' line that begins with SELECT or WITH to the end of the text, so any prose after the query is
    ''' captured too.
    ''' </summary>
    Private Shared ReadOnly LineStartedSqlPattern As New Regex("(?ims)^\s*(?<sql>(?:SELECT|WITH)\b[\s\S]*)$", RegexOptions.Compiled)
    ''' <summary>
    ''' Catches a SELECT that begins mid-sentence. The capture runs from the first whole-word SELECT
    ''' to the end of the text.
    ''' </summary>
    Private Shared ReadOnly InlineSqlPattern As New Regex("(?is)\b(?<sql>SELECT\b[\s\S]*)", RegexOptions.Compiled)
    ''' <summary>
    ''' Matches "/run" only as a standalone token. The lookbehind rejects "abc/run" and "x_/run",
    ''' and the trailing \b rejects "/running", but "please /run" matches.
    ''' </summary>
    Private Shared ReadOnly SlashRunCommandTokenPattern As New Regex("(?<![A-Za-z0-9_])/run\b", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Recognises a leading common table expression: WITH, a name, an optional column list, AS and
    ''' a parenthesised body, followed by SELECT. The greedy body backtracks to the closing
    ''' parenthesis that is followed by SELECT, so "WITH t AS (SELECT 1) SELECT * FROM t" matches.
    ''' </summary>
    Private Shared ReadOnly CteSqlPattern As New Regex("(?is)^\s*WITH\s+[A-Za-z_][A-Za-z0-9_]*(?:\s*\([^)]*\))?\s+AS\s*\([\s\S]+\)\s*SELECT\b", RegexOptions.Compiled)
    ''' <summary>
    ''' These collaborators are built once for the class by their factory functions. They are shared
    ''' by every instance and every concurrent request, so any state one of them keeps is seen
    ''' across chats.
    ''' </summary>
    Private Shared ReadOnly ConversationTaskFrames As ReportBuilderConversationTaskFrameService = CreateConversationTaskFrameService()
    Private Shared ReadOnly SavedExampleFollowupRouting As ReportBuilderSavedExampleFollowupRoutingService = CreateSavedExampleFollowupRoutingService()
    Private Shared ReadOnly SlashCommandRouting As ReportBuilderSlashCommandRoutingService = CreateSlashCommandRoutingService()
    Private Shared ReadOnly RuntimeRepairFeedback As ReportBuilderRuntimeRepairFeedbackService = CreateRuntimeRepairFeedbackService()
    Private Shared ReadOnly RequestFocus As ReportBuilderRequestFocusService = CreateRequestFocusService()
    Private Shared ReadOnly SavedExampleSearch As ReportBuilderSavedExampleSearchService = CreateSavedExampleSearchService()
    Private Shared ReadOnly SavedExampleReferences As ReportBuilderSavedExampleReferenceService = CreateSavedExampleReferenceService()
    Private Shared ReadOnly SavedExampleRendering As ReportBuilderSavedExampleRenderingService = CreateSavedExampleRenderingService()
    Private Shared ReadOnly RetrievedSavedExamples As ReportBuilderRetrievedSavedExampleService = CreateRetrievedSavedExampleService()
    Private Shared ReadOnly SavedExampleReviews As ReportBuilderSavedExampleReviewService = CreateSavedExampleReviewService()
    Private Shared ReadOnly SqlProjections As ReportBuilderSqlProjectionService = CreateSqlProjectionService()
    Private Shared ReadOnly SchemaResultSetRefinement As ReportBuilderSchemaResultSetRefinementService = CreateSchemaResultSetRefinementService()
    Private Shared ReadOnly SchemaLookupResolution As ReportBuilderSchemaLookupResolutionService = CreateSchemaLookupResolutionService()
    Private Shared ReadOnly ProtectedSchemaFields As ReportBuilderProtectedSchemaFieldResolutionService = CreateProtectedSchemaFieldResolutionService()
    Private Shared ReadOnly VdmParameters As ReportBuilderVdmParameterService = CreateVdmParameterService()
    Private Shared ReadOnly ResponseText As New ReportBuilderResponseTextService()
    Private Shared ReadOnly ContractResponses As ReportBuilderContractResponseService = CreateContractResponseService()
    Private Shared ReadOnly SqlRevisionSafety As ReportBuilderSqlRevisionSafetyService = CreateSqlRevisionSafetyService()
    Private Shared ReadOnly PlannerSchemaGaps As ReportBuilderPlannerSchemaGapService = CreatePlannerSchemaGapService()
    Private Shared ReadOnly KnowledgeContextPolicies As ReportBuilderKnowledgeContextPolicyService = CreateKnowledgeContextPolicyService()
    Private Shared ReadOnly RuntimeContexts As ReportBuilderRuntimeContextService = CreateRuntimeContextService()
    Private Shared ReadOnly AgentInputs As ReportBuilderAgentInputRenderingService = CreateAgentInputRenderingService()
    Private Shared ReadOnly KnowledgeRelevance As ReportBuilderKnowledgeRelevanceService = CreateKnowledgeRelevanceService()
    Private Shared ReadOnly TargetedKnowledgeContexts As ReportBuilderTargetedKnowledgeContextService = CreateTargetedKnowledgeContextService()
    Private Shared ReadOnly DirectKnowledgeReuseSelection As ReportBuilderDirectKnowledgeReuseSelectionService = CreateDirectKnowledgeReuseSelectionService()
    Private Shared ReadOnly OpenedReportRuns As ReportBuilderOpenedReportRunService = CreateOpenedReportRunService()
    Private Shared ReadOnly CurrentSqlRevisionSchemas As ReportBuilderCurrentSqlRevisionSchemaService = CreateCurrentSqlRevisionSchemaService()
    Private Shared ReadOnly ExampleContextRendering As ReportBuilderExampleContextRenderingService = CreateExampleContextRenderingService()
    Private Shared ReadOnly SuccessfulQueryContextRendering As ReportBuilderSuccessfulQueryContextRenderingService = CreateSuccessfulQueryContextRenderingService()

    Public Sub New(apiKey As String)
        Me.New(apiKey, Nothing)
    End Sub

    Friend Sub New(apiKey As String, dependencies As ReportBuilderPipelineDependencies)
        ' A Nothing key becomes an empty string, and surrounding whitespace is removed before the
        ' key reaches either the default factory or EnsureDefaults.
        Dim safeApiKey As String = If(apiKey, "").Trim()
        _dependencies = If(dependencies, ReportBuilderPipelineDependencies.CreateDefault(safeApiKey))
        ' Runs on both paths, so a caller-supplied dependency set also receives the trimmed key.
        _dependencies.EnsureDefaults(safeApiKey)
    End Sub

    Public Async Function GenerateResponseAsync(chatId As String,
                                                messages As IEnumerable(Of ChatMessage),
                                                cancellationToken As Threading.CancellationToken) _
        As Task(Of ChatResponse)

        ' The pipeline reply is passed through the Markdown normalizer before it leaves the class,
        ' so callers of this method never see the raw response.
        Dim response As ChatResponse = Await GenerateResponseCoreAsync(chatId, messages, cancellationToken)
        Return ReportBuilderAuthoredMarkdownNormalizer.NormalizeChatResponse(response)
    End Function

    Public Async Function DiscoverReportRequestAsync(chatId As String,
                                                      messages As IEnumerable(Of ChatMessage),
                                                      cancellationToken As Threading.CancellationToken) _
        As Task(Of ReportBuilderDiscoveryPayload)
        ' Unlike the other entry points, this one trims the chat id before building the context
        ' and calling the agent.
        Dim safeChatId As String = If(chatId, "").Trim()
        ' Enumerable.ToList throws when messages is Nothing.
        Dim safeMessages As List(Of ChatMessage) = messages.ToList
        ' The request context is built from the registered chat and its messages, the same way a
        ' turn builds it, and the Report Discovery Agent reads that context.
        Dim context As ReportBuilderRequestContext = _dependencies.RequestContextBuilder.Build(safeChatId, safeMessages, BuildRequestContextBuilderHooks())
        Dim discovery = Await _dependencies.DiscoveryAgent.DiscoverAsync(safeChatId,
                                                                      ResolveStageModel("Report Discovery Agent"),
                                                                      BuildReportDiscoveryInput(context),
                                                                      BuildReportDiscoverySchema(),
                                                                      cancellationToken).ConfigureAwait(False)
        ' A missing discovery result or payload yields an empty payload instead of Nothing.
        Return If(discovery?.Payload, New ReportBuilderDiscoveryPayload())
    End Function

    Friend Async Function GeneratePipelineAsync(chatId As String,
                                                messages As IEnumerable(Of ChatMessage),
                                                cancellationToken As Threading.CancellationToken) _
        As Task(Of ReportBuilderPipelineResult)
        ' This path neither logs a pipeline start nor opens the evidence tool scope. It builds the
        ' context and hands it straight to the query processing.
        Dim context As ReportBuilderRequestContext = _dependencies.RequestContextBuilder.Build(chatId, messages, BuildRequestContextBuilderHooks())
        Dim response As ChatResponse = Await ProcessQueryInternalAsync(context, cancellationToken).ConfigureAwait(False)
        ' The trace or its disposition may be absent. Each field of the result then falls back to
        ' an empty string, while Trace and Response are passed through as they are.
        Dim disposition = context.Trace?.FinalDisposition
        Return New ReportBuilderPipelineResult With {
            .Intent = If(disposition?.Intent, ""),
            .QueryAction = If(disposition?.QueryAction, ""),
            .Disposition = If(disposition?.Disposition, ""),
            .ReasonCode = If(disposition?.ReasonCode, ""),
            .ClarificationQuestion = If(disposition?.ClarificationQuestion, ""),
            .Answer = If(response?.Text, ""),
            .Trace = context.Trace,
            .Response = response
        }
    End Function

    Private Async Function GenerateResponseCoreAsync(chatId As String,
                                                     messages As IEnumerable(Of ChatMessage),
                                                     cancellationToken As Threading.CancellationToken) _
        As Task(Of ChatResponse)

        ' The start event is logged before the context is built, so it is recorded even if
        ' building the context throws.
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.pipeline.started", messages,
                                   Nothing, BridgitChatType.ReportBuilder.ToString)
        Dim context As ReportBuilderRequestContext = _dependencies.RequestContextBuilder.Build(chatId, messages, BuildRequestContextBuilderHooks())
        Return Await GenerateResponseWithEvidenceAsync(context, cancellationToken)
    End Function

    Private Async Function GenerateResponseWithEvidenceAsync(context As ReportBuilderRequestContext,
                                                             cancellationToken As Threading.CancellationToken) _
        As Task(Of ChatResponse)

        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        ' The scope is disposed only after the awaited processing finishes. Any evidence tools
        ' invoked during processing therefore run inside it.
        Using ReportBuilderEvidenceToolScope.BeginScope(context, _dependencies)
            Return Await ProcessQueryInternalAsync(context, cancellationToken).ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>
    ''' True when there is a pending unbounded-run SQL or a pending clarification question, meaning
    ''' an earlier turn is waiting on the user's decision.
    ''' </summary>
    Private Shared Function HasActiveQueryDecision(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If
        Return Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) _
        OrElse Not String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion)
    End Function

    Private Shared Function RequiresCurrentOutputDecisionPlanning(context As ReportBuilderRequestContext) _
        As Boolean
        ' Applies only to the "modify_current" query action, compared without regard to case. Any
        ' other action, or a missing context, returns False.
        If context Is Nothing OrElse Not String.Equals(If(context.QueryAction, ""), "modify_current",
                                                       StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Explicit references to current outputs in the turn envelope are enough on their own to
        ' need planning.
        If context.TurnEnvelope?.CurrentOutputReferences IsNot Nothing AndAlso
           context.TurnEnvelope.CurrentOutputReferences.Count > 0 Then
            Return True
        End If

        ' Blank projection names are dropped, and the set ignores case so that dependencies
        ' written in different case still match.
        Dim currentOutputs As HashSet(Of String) = (If(context.WorkingContext?.CurrentSqlState?.CurrentQueryProjections, New List(Of String)) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .ToHashSet(StringComparer.OrdinalIgnoreCase))

        ' Example: projections {"Total","Region"} with declared dependencies {"region"} return
        ' True. Dependencies {"Customer"} return False.
        Return If(context.DeclaredEvidenceNeeds?.CurrentSqlDependencies, New List(Of String)).Any(AddressOf currentOutputs.Contains)
    End Function

    Private Shared Function TryBuildLightweightAnswerOnlyResponse(context As ReportBuilderRequestContext,
                                                                  intentPayload As IntentAgentPayload,
                                                                  resolvedIntent As String,
                                                                  responseId As String) As ChatResponse
        ' Nothing tells the caller to continue with the normal pipeline. A reply is built here
        ' only for a bare greeting that needs no other work.
        If Not IsLightweightAnswerOnlyTurn(context, intentPayload, resolvedIntent) Then
            Return Nothing
        End If

        BridgitChatLogger.LogEvent(context.ChatId,
                                  "reportbuilder.lightweight_answer_only",
                                  New _
                                      With {
                                          .reason = "trivial_terminal_answer",
                                          .message = context.LatestUserMessage,
                                          .intentSummary = intentPayload.summary
                                      },
                                  context.ConnectionName,
                                  BridgitChatType.ReportBuilder.ToString)

        ' The reply carries no SQL, so the contract response treats it as a plain answer turn.
        Dim payload As New ReportBuilderAssistantPayload With {
            .intent = "answer",
            .answer = BuildLightweightGreetingAnswer(context.LatestUserMessage),
            .sql = "",
            .explanation = "Answered a trivial terminal greeting locally after the Intent Agent classified the turn as answer-only."
        }
        Return BuildContractResponse(payload, responseId, context)
    End Function

    Private Shared Function IsLightweightAnswerOnlyTurn(context As ReportBuilderRequestContext,
                                                        intentPayload As IntentAgentPayload,
                                                        resolvedIntent As String) As Boolean
        ' Every check below must pass for the greeting shortcut. Any single failure sends the turn
        ' through the full pipeline.
        If context Is Nothing OrElse intentPayload Is Nothing Then
            Return False
        End If
        If Not String.Equals(resolvedIntent, "answer", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If Not IsTrivialTerminalGreeting(context.LatestUserMessage) Then
            Return False
        End If
        ' Any requested action, schema lookup, pending-question reply or clarification from the
        ' Intent Agent means the turn carries real work, even if the message itself looks like a
        ' greeting.
        If intentPayload.requiresSchemaLookup OrElse intentPayload.isReplyToPendingQuestion OrElse
           Not IsNoneValue(intentPayload.queryAction) OrElse
           Not IsNoneValue(intentPayload.openedReportAction) OrElse
           Not IsNoneValue(intentPayload.pendingUnboundedAction) OrElse
           Not IsNoneValue(intentPayload.memoryAction) OrElse
           Not IsNoneValue(intentPayload.successfulQueryFeedbackAction) OrElse
           Not IsNoneValue(intentPayload.rejectedQueryFeedbackAction) OrElse
           Not IsNoneValue(intentPayload.pendingStateTarget) OrElse
           Not IsNoneValue(intentPayload.userCorrectionTarget) OrElse
           Not IsNoneValue(intentPayload.savedExampleReferenceKind) OrElse
           Not IsNoneValue(intentPayload.currentSqlEditKind) OrElse
           Not IsNoneValue(intentPayload.safetyDecisionIntent) OrElse
           Not String.IsNullOrWhiteSpace(intentPayload.clarificationQuestion) Then
            Return False
        End If
        ' The shortcut is also refused while a pending unbounded run, a pending clarification or a
        ' rejected-SQL correction is outstanding. Answering with a greeting would leave that state
        ' unanswered.
        Return Not (Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) _
            OrElse Not String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion) _
            OrElse context.PendingRejectedSqlCorrectionExists)
    End Function

    Private Shared Function IsTrivialTerminalGreeting(message As String) As Boolean
        ' Lowercases the text and replaces every character that is not a letter, digit, whitespace
        ' or apostrophe with a space. Runs of whitespace are then collapsed. For example, "Hello,
        ' there!" becomes "hello there".
        Dim normalized As String = Regex.Replace(If(message, "").Trim().ToLowerInvariant(),
                                                     "[^\p{L}\p{Nd}\s']", " ")
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        ' An empty result, or one longer than 32 characters, is rejected before the list is
        ' checked.
        If normalized.Length = 0 OrElse normalized.Length > 32 Then
            Return False
        End If

        ' Only an exact match counts, so "hi, list orders" fails. Option Compare Text also makes
        ' this comparison ignore case, although the text is already lowercased.
        Select Case normalized
            Case "hi", "hello", "hey", "hiya", "hi there", "hello there", "hey there",
                     "good morning", "good afternoon", "good evening"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function BuildLightweightGreetingAnswer(message As String) As String
        ' Uses the same normalization as IsTrivialTerminalGreeting, so the prefix checks below see
        ' the same text that passed that test.
        Dim normalized As String = Regex.Replace(If(message, "").Trim().ToLowerInvariant(),
                                                     "[^\p{L}\p{Nd}\s']", " ")
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        If normalized.StartsWith("good morning", StringComparison.OrdinalIgnoreCase) Then
            Return "Good morning - how can I help with the report or query?"
        End If
        If normalized.StartsWith("good afternoon", StringComparison.OrdinalIgnoreCase) Then
            Return "Good afternoon - how can I help with the report or query?"
        End If
        If normalized.StartsWith("good evening", StringComparison.OrdinalIgnoreCase) Then
            Return "Good evening - how can I help with the report or query?"
        End If

        ' Every other accepted greeting, such as "hello there" or "hey", gets this reply.
        Return "Hi - how can I help with the report or query?"
    End Function

    Private Shared Function IsNoneValue(value As String) As Boolean
        ' Nothing, blank text and "none" in any case all count as no value. For example, " None "
        ' returns True.
        Dim safeValue As String = If(value, "").Trim()
        Return safeValue.Length = 0 OrElse
               String.Equals(safeValue, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A repaired query re-enters this method with allowRepair False, so it is validated
    ''' again but never repaired a second time. That caps each request at one repair round
    ''' and stops endless repair recursion.
    ''' </summary>
    Private Async Function BuildSafeQueryResponseAsync(context As ReportBuilderRequestContext,
                                                       sql As String,
                                                       explanation As String,
                                                       responseId As String,
                                                       cancellationToken As Threading.CancellationToken,
                                                       Optional allowRepair As Boolean = True) As Task(Of ChatResponse)
        ' The safety service validates the SQL. A query that needs repair goes once through the
        ' repair service, which re-enters here with allowRepair False; otherwise the decision
        ' becomes the reply.
        Dim decision As ReportBuilderSqlSafetyDecision = New ReportBuilderSqlSafetyService(BuildSqlSafetyCallbacks()).Evaluate(context, sql, explanation, allowRepair)
        ' When the repair service returns Nothing, control falls through and the safety decision
        ' itself becomes the reply.
        If allowRepair AndAlso decision IsNot Nothing AndAlso decision.Outcome = ReportBuilderSqlSafetyOutcome.NeedsRepair Then
            Dim repaired As ChatResponse = Await TryBuildReviewedRefusalResponseAsync(context, sql, explanation, responseId, decision, allowRepair, cancellationToken).ConfigureAwait(False)
            If repaired IsNot Nothing Then Return repaired
        End If

        Return BuildContractResponse(BuildAssistantPayloadFromSqlSafetyDecision(decision), responseId, context)
    End Function

    ''' <summary>
    ''' Repairs a query the safety service sent back for repair. A Nothing return means no repair
    ''' was made, and the caller must handle the refusal itself.
    ''' </summary>
    Private Async Function TryBuildReviewedRefusalResponseAsync(context As ReportBuilderRequestContext,
                                                                sql As String,
                                                                explanation As String,
                                                                responseId As String,
                                                                decision As ReportBuilderSqlSafetyDecision,
                                                                allowRepair As Boolean,
                                                                cancellationToken As _
                                                                Threading.CancellationToken) As  _
        Task(Of ChatResponse)
        ' The repair service repairs from the decision's validation and sends the repaired SQL
        ' back through BuildSafeQueryResponseAsync with repairs switched off, so a refused query
        ' can be rewritten only once. Nothing means no repair was made.
        If Not allowRepair OrElse decision Is Nothing Then Return Nothing
        ' A new repair service is created for each call. It receives only the decision's
        ' validation, not its outcome.
        Return Await CreateSqlRepairService().TryRepairInvalidGeneratedSqlAsync(context, sql, explanation, responseId, decision.Validation, cancellationToken).ConfigureAwait(False)
    End Function

    Private Function EnrichSuccessfulQueryKnowledgeSummaryAsync(context As ReportBuilderRequestContext,
                                                                payload As ReportBuilderAssistantPayload,
                                                                cancellationToken As Threading.CancellationToken _
                                                               ) As Task(Of ReportBuilderAssistantPayload)
        ' The method runs synchronously and returns an already completed task. The same payload
        ' instance comes back, changed in place or not at all.
        If payload Is Nothing Then
            Return Task.FromResult(payload)
        End If

        If context Is Nothing Then
            Return Task.FromResult(payload)
        End If

        ' Only a query reply with non-blank SQL gets a summary. Answers and empty SQL pass through
        ' untouched.
        If Not String.Equals(If(payload.intent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) _
            OrElse String.IsNullOrWhiteSpace(payload.sql) Then
            Return Task.FromResult(payload)
        End If

        ' The summary is built from the context and the payload, then written over the payload's
        ' five successful-query fields.
        Dim fallbackSummary As SuccessfulQuerySummaryAgentPayload = BuildFallbackSuccessfulQuerySummary(context,
                                                                                                        payload)
        ApplySuccessfulQuerySummary(payload, fallbackSummary)

        Return Task.FromResult(payload)
    End Function

    Friend Async Function EnrichApprovedSuccessfulQueryCaptureAsync(chatId As String,
                                                                    connectionName As String,
                                                                    capture As ReportBuilderSuccessfulQueryCapture,
                                                                    cancellationToken As _
                                                                    Threading.CancellationToken) As  _
        Task(Of ReportBuilderSuccessfulQueryCapture)
        ' The caller's capture is never changed, because the work happens on a trimmed copy. A
        ' Nothing capture yields Nothing.
        Dim enriched As ReportBuilderSuccessfulQueryCapture = CloneApprovedSuccessfulQueryCapture(capture)
        If enriched Is Nothing OrElse String.IsNullOrWhiteSpace(enriched.Sql) Then
            Return enriched
        End If

        Return enriched
    End Function

    Private Shared Function CloneApprovedSuccessfulQueryCapture(
        capture As ReportBuilderSuccessfulQueryCapture) As  _
        ReportBuilderSuccessfulQueryCapture
        If capture Is Nothing Then
            Return Nothing
        End If
        ' Each text field becomes an empty string when Nothing, and is otherwise trimmed.
        ' Revisions, row count and validation time are copied as they are.
        Dim cloned As ReportBuilderSuccessfulQueryCapture = New ReportBuilderSuccessfulQueryCapture With  _
            {
            .ChatId = If(capture.ChatId, "").Trim(),
            .ConversationInstanceId = If(capture.ConversationInstanceId, "").Trim(),
            .UserRequest = If(capture.UserRequest, "").Trim(),
            .UserRequestRevision = capture.UserRequestRevision,
            .ApprovalUserRequest = If(capture.ApprovalUserRequest, "").Trim(),
            .ApprovalUserRequestRevision = capture.ApprovalUserRequestRevision,
            .Explanation = If(capture.Explanation, "").Trim(),
            .KnowledgeTitle = If(capture.KnowledgeTitle, "").Trim(),
            .KnowledgeDescription = If(capture.KnowledgeDescription, "").Trim()
        }
        ' Blank phrases are dropped, the rest are trimmed, and duplicates that differ only in case
        ' are removed. For example, {" Sales ", "sales", ""} leaves a single "Sales".
        cloned.KnowledgeSearchPhrases =
            If(capture.KnowledgeSearchPhrases, New List(Of String)()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Select(Function(value) value.Trim()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
        cloned.KnowledgeOutputSummary = If(capture.KnowledgeOutputSummary, "").Trim()
        cloned.KnowledgeFilterSummary = If(capture.KnowledgeFilterSummary, "").Trim()
        cloned.Sql = If(capture.Sql, "").Trim()
        cloned.ResultRowCount = capture.ResultRowCount
        cloned.ValidatedAtUtc = capture.ValidatedAtUtc
        Return cloned
    End Function

    Private Shared Sub ApplySuccessfulQuerySummary(payload As ReportBuilderAssistantPayload,
                                                   summary As SuccessfulQuerySummaryAgentPayload)
        ' A missing payload or summary leaves the payload unchanged.
        If payload Is Nothing OrElse summary Is Nothing Then
            Return
        End If

        ' All five fields are overwritten, so a summary with blank values clears what the payload
        ' held before.
        payload.successfulQueryTitle = If(summary.title, "").Trim()
        payload.successfulQueryDescription = If(summary.description, "").Trim()
        payload.successfulQuerySearchPhrases =
            ConnectionKnowledgeStore.NormalizeKnowledgeSearchPhrases(summary.searchPhrases)
        payload.successfulQueryOutputSummary = If(summary.outputSummary, "").Trim()
        payload.successfulQueryFilterSummary = If(summary.filterSummary, "").Trim()
    End Sub

    Private Shared Function NormalizeSuccessfulQuerySummary(summary As SuccessfulQuerySummaryAgentPayload,
                                                            fallback As SuccessfulQuerySummaryAgentPayload) _
                                                            As SuccessfulQuerySummaryAgentPayload
        ' Title and description are normalized first. The flag lets the helper treat the title
        ' differently from the longer description.
        Dim title As String _
            = NormalizeDurableSuccessfulQuerySummaryText(If(summary?.title, ""), titleOnly:=True)
        Dim description As String _
            = NormalizeDurableSuccessfulQuerySummaryText(If(summary?.description, ""), titleOnly:=False)
        Return New SuccessfulQuerySummaryAgentPayload With  _
            {
            .title = FirstNonEmpty({title, If(fallback?.title, ""), "Saved query pattern"}),
            .description = FirstNonEmpty({description, If(fallback?.description, ""),  _
                                          "Saved successful query pattern."}),
            .outputSummary = FirstNonEmpty({If(summary?.outputSummary, ""), If(fallback?.outputSummary, "")}),
            .filterSummary = FirstNonEmpty({If(summary?.filterSummary, ""), If(fallback?.filterSummary, "")}),
            .searchPhrases = ConnectionKnowledgeStore.NormalizeKnowledgeSearchPhrases(
                (If(summary?.searchPhrases, New List(Of String)()) _
                 .Concat(If(fallback?.searchPhrases, New List(Of String)())) _
                 .ToList())).Take(8).ToList()
        }
    End Function

    Private Shared Function ReconcileSuccessfulQuerySummaryWithSql _
        (ByVal sql As String, ByVal summary As SuccessfulQuerySummaryAgentPayload,
         ByVal fallback As SuccessfulQuerySummaryAgentPayload) As SuccessfulQuerySummaryAgentPayload
        ' Mutates and returns the same instance. A Nothing summary or blank SQL returns it
        ' unchanged.
        If summary Is Nothing Then
            Return summary
        End If

        Dim safeSql As String = If(sql, "").Trim()
        If String.IsNullOrWhiteSpace(safeSql) Then
            Return summary
        End If

        ' Collects parameter tokens of the form ?Name?, removing case-only duplicates. For
        ' example, "...WHERE d >= ?StartDate? AND e <= ?startdate?" yields one "?StartDate?".
        Dim sqlParameters As List(Of String) =
            (From match In Regex.Matches(safeSql, "\?[A-Za-z_][A-Za-z0-9_]*\?").Cast(Of Match)() _
             Select match.Value).Distinct(StringComparer.OrdinalIgnoreCase).ToList()

        Dim topLevelWhere As String = ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(safeSql)
        ' This plain text search finds WHERE anywhere in the SQL, including inside subqueries
        ' where the top-level extraction returns nothing.
        Dim hasWhereClause As Boolean = Regex.IsMatch(safeSql, "\bWHERE\b", RegexOptions.IgnoreCase)

        ' The summary is rewritten only when it claims there is no filter while the SQL has a
        ' top-level WHERE, a WHERE anywhere, or a parameter. In every other case the summary is
        ' kept.
        If (Not Regex.IsMatch(If(summary.filterSummary, ""),
                              "\b(?:unfiltered|no\s+where|no\s+filter|no\s+parameter|without\s+filter)\b",
                              RegexOptions.IgnoreCase)) _
           OrElse (String.IsNullOrWhiteSpace(topLevelWhere) _
                   AndAlso Not hasWhereClause _
                   AndAlso sqlParameters.Count = 0) Then
            Return summary
        End If

        ' At least one part is always added here, because reaching this point needs a top-level
        ' WHERE, some WHERE, or a parameter.
        Dim filterParts As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(topLevelWhere) Then
            filterParts.Add($"Filters: {topLevelWhere.Trim()}")
        ElseIf hasWhereClause Then
            filterParts.Add("Contains WHERE predicates; review SQL for exact filter and correlation details.")
        End If

        If sqlParameters.Count > 0 Then
            filterParts.Add($"VDM parameters: {String.Join(", ", sqlParameters)}")
        End If

        ' Example: the summary says "Unfiltered listing" and ExtractTopLevelWhereClause returns "d
        ' >= ?StartDate?". The filter summary then becomes "Filters: d >= ?StartDate? VDM
        ' parameters: ?StartDate?".
        summary.filterSummary = FirstNonEmpty({String.Join(" ", filterParts), If(fallback?.filterSummary, "")})
        Return summary
    End Function

End Class
