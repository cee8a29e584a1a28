' Handles the answer/schema branch and the query-planner step of the report builder chat, and
' hands prompt building, agent calls and state capture to an injected callbacks object.
' TryHandleAnswerOrSchemaAsync renders prior structured schema results directly when it can.
' Otherwise it gathers schema text through BuildLocalSchemaLookupContextAsync or the lookup
' coordinator, calls the answer agent, and screens ambiguous_information replies for internal
' identifiers. RunPlannerWithSchemaRetryAsync runs the planner, merges its evidence needs, and may
' widen the schema once and rerun it. Shared state lives on the request context, which these
' methods and callbacks write to, and Option Compare Text makes Select Case comparisons
' case-insensitive.
Option Compare Text

Imports DevExpress.AIIntegration
Imports DevExpress.XtraReports.UI
Imports Microsoft.Extensions.AI
Imports System.Text.RegularExpressions

''' <summary>
''' Holds no per-request state of its own: request values arrive as parameters or live on the
''' ReportBuilderRequestContext, and the only fields are the callbacks object and the limits set in
''' the constructor.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaLookupFlowService

    ''' <summary>
    ''' Supplies every prompt builder, agent invocation, matching routine and capture hook used
    ''' here. Members tested with Is Nothing before use, such as RequestsSchemaTableNameResults,
    ''' ResolveSchemaLookupObjectMatchCount, BuildSchemaTableNameLookupPrompt and the matched-owner
    ''' pair, are optional. Members called with ?.Invoke are skipped when unset. The rest are
    ''' invoked directly, so they have to be set.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSchemaLookupFlowCallbacks
    Private ReadOnly _maxDescriptionCharacters As Integer
    ''' <summary>
    ''' Caps how many current-SQL revision matches AugmentCurrentSqlRevisionSchemaContextAsync
    ''' appends. It goes straight into Take, so zero or a negative value appends nothing and that
    ''' method returns the schema unchanged.
    ''' </summary>
    Private ReadOnly _maxFinalMatches As Integer
    Private ReadOnly _maxRelationshipRules As Integer

    Friend Sub New(callbacks As ReportBuilderSchemaLookupFlowCallbacks,
                   maxDescriptionCharacters As Integer,
                   maxFinalMatches As Integer,
                   maxRelationshipRules As Integer)
        _callbacks = callbacks
        _maxDescriptionCharacters = maxDescriptionCharacters
        _maxFinalMatches = maxFinalMatches
        _maxRelationshipRules = maxRelationshipRules
    End Sub

    ''' <summary>
    ''' Returns Nothing when the resolved intent is neither answer nor schema, which tells the
    ''' caller this handler did not apply. Otherwise it returns a finished ChatResponse with intent
    ''' answer and empty sql. The early exits come in this order: explain without context, a refined
    ''' prior result set, a full prior result set, an unavailable catalog, and a full result set
    ''' captured by the lookup just run. requiresSchemaLookup lets an answer intent still take the
    ''' schema path.
    ''' </summary>
    Friend Async Function TryHandleAnswerOrSchemaAsync(context As ReportBuilderRequestContext,
                                                       schemaService As ReportBuilderSchemaContextService,
                                                       schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
                                                       resolvedIntent As String,
                                                       requiresSchemaLookup As Boolean,
                                                       intentSummary As String,
                                                       intentResponseId As String,
                                                       cancellationToken As System.Threading.CancellationToken) As Task(Of ChatResponse)
        ' Matching is ordinal and case-insensitive, so values such as Answer or SCHEMA also
        ' qualify.
        If Not String.Equals(resolvedIntent, "answer", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(resolvedIntent, "schema", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        ' /explain with nothing to explain ends the request before any knowledge or schema work.
        ' Any pending query clarification is first cleared through the optional callback.
        If _callbacks.IsExplainSlashCommand(context) AndAlso
           Not _callbacks.HasExplainableReportOrQueryContext(context) Then
            _callbacks.ClearPendingQueryClarification?.Invoke(context)
            Return _callbacks.BuildContractResponse(New ReportBuilderAssistantPayload With {
                .intent = "answer",
                .answer = "I do not have an opened report or current SQL query available to explain yet. Open a report, work on a query, or paste SQL into the chat and then use `/explain` again.",
                .sql = "",
                .explanation = "The /explain command requires current report context or current SQL."
            }, intentResponseId, context)
        End If

        ' The effective task request, not the raw latest message, drives the schema lookup below,
        ' both locally and in the coordinator fallback.
        Dim taskRequest As String = _callbacks.BuildEffectiveTaskRequest(context)
        Dim schemaLookupRequested As Boolean = String.Equals(resolvedIntent, "schema", StringComparison.OrdinalIgnoreCase) OrElse
                                               requiresSchemaLookup
        ' Knowledge selection is ensured before any lookup, so later callbacks and
        ' ResolvePrimaryKnowledgeDisplayName can read context.CachedKnowledgeSelection. The
        ' callback is optional and is skipped when unset.
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Selecting saved knowledge...")
        _callbacks.EnsureKnowledgeSelection?.Invoke(context)
        Dim deferredAnswerSchemaLookup As String = ""
        ' Ambiguous-information requests bypass both direct renderings of prior result sets. They
        ' are also the only requests screened for leaked internal identifiers after the agent
        ' replies.
        Dim ambiguousInformationRequest As Boolean = IsAmbiguousInformationRequest(context)
        Dim schemaResultSetRefinementResponse As String = ""
        ' The refinement callback is not called at all for ambiguous requests, and an empty string
        ' stands for no refinement.
        schemaResultSetRefinementResponse = If(ambiguousInformationRequest,
                                               "",
                                               Await _callbacks.TryBuildSchemaResultSetRefinementAnswerAsync(context, cancellationToken).ConfigureAwait(False))
        If Not String.IsNullOrWhiteSpace(schemaResultSetRefinementResponse) Then
            Return _callbacks.BuildContractResponse(New ReportBuilderAssistantPayload With {
                .intent = "answer",
                .answer = schemaResultSetRefinementResponse,
                .sql = "",
                .explanation = "Rendered a refined prior schema result set directly from structured local schema state."
            }, intentResponseId, context)
        End If

        ' A full prior result set is rendered verbatim instead of being summarized by an agent. A
        ' blank rendering falls through to the normal path.
        If Not ambiguousInformationRequest AndAlso _callbacks.ShouldRenderFullSchemaResultSetDirectly(context) Then
            Dim fullSchemaResultSetResponse As String = _callbacks.BuildFullSchemaResultSetAnswer(context)
            If Not String.IsNullOrWhiteSpace(fullSchemaResultSetResponse) Then
                Return _callbacks.BuildContractResponse(New ReportBuilderAssistantPayload With {
                    .intent = "answer",
                    .answer = fullSchemaResultSetResponse,
                    .sql = "",
                    .explanation = "Rendered the complete prior schema result set directly from structured local schema state instead of summarizing through the Answer Agent."
                }, intentResponseId, context)
            End If
        End If

        If schemaLookupRequested Then
            ReportBuilderStatusRegistry.TrySet(context.ChatId, "Searching local schema catalog...")
            ' Local catalog search comes first. An empty string means the connection, catalog or
            ' matching produced nothing usable, and only then is the lookup coordinator asked.
            deferredAnswerSchemaLookup = Await BuildLocalSchemaLookupContextAsync(context, schemaService, taskRequest, cancellationToken).ConfigureAwait(False)

            If String.IsNullOrWhiteSpace(deferredAnswerSchemaLookup) Then
                ' The coordinator fallback is called with the answer stage label and Nothing as
                ' its final argument, and only the Prompt of its result is used.
                Dim answerSchemaFallback As ReportBuilderSchemaContextResult = Await schemaLookupCoordinator.BuildAndTraceAsync(
                    context,
                    "answer",
                    taskRequest,
                    _callbacks.BuildSchemaCurrentContext(context),
                    _callbacks.BuildSelectionSeed(context),
                    cancellationToken,
                    context.WorkingContext,
                    Nothing).ConfigureAwait(False)
                deferredAnswerSchemaLookup = answerSchemaFallback.Prompt
            End If

            ' If neither source produced schema text, the request ends with the
            ' catalog-unavailable response instead of letting the agent answer without schema
            ' evidence.
            If String.IsNullOrWhiteSpace(deferredAnswerSchemaLookup) Then
                Return _callbacks.BuildSchemaCatalogUnavailableResponse(context, intentResponseId)
            End If

            ' The full-result-set check is repeated because the lookup above runs capture
            ' callbacks on the context, which can leave a complete result set ready to render
            ' directly.
            If Not ambiguousInformationRequest AndAlso _callbacks.ShouldRenderFullSchemaResultSetDirectly(context) Then
                Dim resultSetResponse As String = _callbacks.BuildFullSchemaResultSetAnswer(context)
                If Not String.IsNullOrWhiteSpace(resultSetResponse) Then
                    Return _callbacks.BuildContractResponse(New ReportBuilderAssistantPayload With {
                        .intent = "answer",
                        .answer = resultSetResponse,
                        .sql = "",
                        .explanation = "Rendered the complete schema result set directly from structured local schema state instead of summarizing through the Schema Answer Agent."
                    }, intentResponseId, context)
                End If
            End If
        End If

        ' answerInput is kept so the correction retry can extend this same input instead of
        ' rebuilding it.
        Dim answerInput As String = _callbacks.BuildAnswerInput(context, intentSummary, deferredAnswerSchemaLookup, schemaLookupRequested)

        ' The status text, stage label, trace key and bootstrap all switch on
        ' schemaLookupRequested, while the model is always resolved for the Answer Agent stage.
        ReportBuilderStatusRegistry.TrySet(context.ChatId, If(schemaLookupRequested, "Running Schema Answer Agent...", "Running Answer Agent..."))
        Dim answerResult As AgentInvocationResult(Of AnswerAgentPayload) =
            Await _callbacks.InvokeAnswerAgentAsync(
                context.ChatId,
                If(schemaLookupRequested, "Schema Answer Agent", "Answer Agent"),
                If(schemaLookupRequested, "schema-answer", "answer"),
                _callbacks.ResolveStageModel("Answer Agent"),
                _callbacks.BuildAnswerBootstrap(schemaLookupRequested),
                answerInput,
                _callbacks.BuildAnswerSchema.Invoke(),
                cancellationToken).ConfigureAwait(False)
        ' EnsureAnswerPayload is applied to every agent payload before its answer is read, here
        ' and after the retry.
        Dim answerPayload As AnswerAgentPayload = _callbacks.EnsureAnswerPayload(answerResult.Payload)

        ' Only schema-path answers to ambiguous_information requests are screened. An identifier
        ' counts only if it appears in the schema text given to the agent and not in the user's
        ' own words, so echoing a term the user typed is allowed.
        If schemaLookupRequested AndAlso IsAmbiguousInformationRequest(context) Then
            Dim unexpectedIdentifiers As List(Of String) =
                FindUnexpectedInternalSchemaIdentifiers(context, deferredAnswerSchemaLookup, answerPayload.answer)
            If unexpectedIdentifiers.Count > 0 Then
                Dim correctedAnswerResult As AgentInvocationResult(Of AnswerAgentPayload) =
                    Await RetryAmbiguousSchemaAnswerAsync(
                        context,
                        answerInput,
                        deferredAnswerSchemaLookup,
                        answerResult,
                        answerPayload,
                        unexpectedIdentifiers,
                        cancellationToken).ConfigureAwait(False)
                ' Both the result and the payload are replaced, so the final response carries the
                ' retry's response id, or the original id when the retry threw.
                answerResult = correctedAnswerResult
                answerPayload = _callbacks.EnsureAnswerPayload(correctedAnswerResult.Payload)
            End If
        End If

        ' The answer is trimmed and the explanation is normalized against the intent summary; sql
        ' is always empty on this path.
        Return _callbacks.BuildContractResponse(New ReportBuilderAssistantPayload With {
            .intent = "answer",
            .answer = answerPayload.answer.Trim(),
            .sql = "",
            .explanation = _callbacks.NormalizeSummary(answerPayload.explanation, intentSummary)
        }, answerResult.ResponseId, context)
    End Function

    ''' <summary>
    ''' True only for a non-null context whose RequestKind, trimmed, equals ambiguous_information
    ''' ignoring case. A null RequestKind counts as empty.
    ''' </summary>
    Private Shared Function IsAmbiguousInformationRequest(context As ReportBuilderRequestContext) As Boolean
        Return context IsNot Nothing AndAlso
               String.Equals((If(context.RequestKind, "")).Trim(), "ambiguous_information", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Makes exactly one corrective agent call. The correction is accepted only when it is
    ''' non-blank and free of flagged identifiers. If it is not, or if the call throws anything
    ''' other than cancellation of this token, a canned clarification from
    ''' BuildSafeAmbiguousSchemaAnswerResult is returned instead. schemaSummary must be the same
    ''' text the first answer was checked against, so both checks use the same evidence.
    ''' </summary>
    Private Async Function RetryAmbiguousSchemaAnswerAsync(context As ReportBuilderRequestContext,
                                                          answerInput As String,
                                                          schemaSummary As String,
                                                          originalResult As AgentInvocationResult(Of AnswerAgentPayload),
                                                          originalPayload As AnswerAgentPayload,
                                                          exposedIdentifiers As List(Of String),
                                                          cancellationToken As System.Threading.CancellationToken) As Task(Of AgentInvocationResult(Of AnswerAgentPayload))
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.schema_answer_contract_retry_started",
            New With {
                .reason = "ambiguous_information_exposed_internal_schema_identifiers",
                .exposedIdentifierCount = exposedIdentifiers.Count
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)

        Try
            ' The retry uses the schema bootstrap and its own trace key,
            ' schema-answer-contract-retry, so it can be told apart from the first call.
            ReportBuilderStatusRegistry.TrySet(context.ChatId, "Correcting Schema Answer Agent response...")
            Dim correctedResult As AgentInvocationResult(Of AnswerAgentPayload) =
                Await _callbacks.InvokeAnswerAgentAsync(
                    context.ChatId,
                    "Schema Answer Agent",
                    "schema-answer-contract-retry",
                    _callbacks.ResolveStageModel("Answer Agent"),
                    _callbacks.BuildAnswerBootstrap(True),
                    BuildAmbiguousSchemaAnswerCorrectionInput(answerInput, originalPayload.answer, exposedIdentifiers),
                    _callbacks.BuildAnswerSchema.Invoke(),
                    cancellationToken).ConfigureAwait(False)
            Dim correctedPayload As AnswerAgentPayload = _callbacks.EnsureAnswerPayload(correctedResult.Payload)
            ' The corrected answer is checked against the same schema summary, and a blank answer
            ' is rejected even when no identifiers are found.
            Dim remainingIdentifiers As List(Of String) =
                FindUnexpectedInternalSchemaIdentifiers(context, schemaSummary, correctedPayload.answer)

            If remainingIdentifiers.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(correctedPayload.answer) Then
                BridgitChatLogger.LogEvent(
                    context.ChatId,
                    "reportbuilder.schema_answer_contract_retry_succeeded",
                    New With {.reason = "ambiguous_information_contract_restored"},
                    context.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString)
                Return correctedResult
            End If

            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.schema_answer_contract_retry_rejected",
                New With {
                    .reason = "ambiguous_information_still_exposed_internal_schema_identifiers",
                    .exposedIdentifierCount = remainingIdentifiers.Count
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString)
            ' The rejected path keeps the retry's response id, so the returned result points at
            ' the latest agent response.
            Return BuildSafeAmbiguousSchemaAnswerResult(context, schemaSummary, correctedResult.ResponseId)

        Catch exception As OperationCanceledException When cancellationToken.IsCancellationRequested
            ' The When filter rethrows only when this request's token was cancelled. An
            ' OperationCanceledException from anywhere else falls into the general handler and
            ' produces the canned answer.
            Throw
        Catch exception As Exception
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.schema_answer_contract_retry_failed",
                New With {
                    .reason = "ambiguous_information_contract_retry_failed",
                    .exceptionType = exception.GetType().FullName,
                    .exceptionMessage = exception.Message
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString)
            ' On failure the original response id is used, since no corrected response exists.
            Return BuildSafeAmbiguousSchemaAnswerResult(context, schemaSummary, originalResult.ResponseId)
        End Try
    End Function

    ''' <summary>
    ''' Appends a Contract Correction section to the original agent input, followed by the rejected
    ''' draft and a comma-separated list of the flagged identifiers; null inputs become empty
    ''' strings. Example: identifiers Cust_Id and dbo.Orders produce the line "Cust_Id, dbo.Orders".
    ''' </summary>
    Private Shared Function BuildAmbiguousSchemaAnswerCorrectionInput(answerInput As String,
                                                                     rejectedAnswer As String,
                                                                     exposedIdentifiers As List(Of String)) As String
        Return String.Join(Environment.NewLine, {
            (If(answerInput, "")).Trim(),
            "",
            "## Contract Correction",
            "",
            "The prior draft was rejected because this `ambiguous_information` response exposed internal database identifiers. Rewrite the answer once using the same evidence and preserve the strongest business-facing saved match. Do not name or enumerate tables, fields, columns, joins, or other internal schema identifiers. Ask one concise business-level clarification only if the request still has multiple plausible meanings.",
            "",
            "Rejected draft:",
            (If(rejectedAnswer, "")).Trim(),
            "",
            "Detected internal identifiers that must not appear:",
            String.Join(", ", exposedIdentifiers)
        })
    End Function

    ''' <summary>
    ''' Returns the internal identifiers found in an answer, deduplicated case-insensitively and
    ''' sorted. The list is empty when the request is not ambiguous_information or when either text
    ''' is blank. After bracket and dot-spacing normalization, a match counts only if it occurs as a
    ''' whole identifier in the schema summary and does not occur in the user's latest message or
    ''' effective request.
    ''' </summary>
    Private Shared Function FindUnexpectedInternalSchemaIdentifiers(context As ReportBuilderRequestContext,
                                                                     schemaSummary As String,
                                                                     answer As String) As List(Of String)
        If Not IsAmbiguousInformationRequest(context) OrElse
           String.IsNullOrWhiteSpace(schemaSummary) OrElse
           String.IsNullOrWhiteSpace(answer) Then
            Return New List(Of String)()
        End If

        ' Both user texts are combined, so an identifier typed in either one is exempt.
        Dim requestEvidence As String = $"{(If(context.LatestUserMessage, "")).Trim()} {(If(context.EffectiveUserRequest, "")).Trim()}".Trim()
        Dim normalizedSchemaEvidence As String = NormalizeSchemaIdentifierEvidence(schemaSummary)
        Dim normalizedRequestEvidence As String = NormalizeSchemaIdentifierEvidence(requestEvidence)
        Dim candidates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' First pass: dotted names of two to four parts, each part a bare identifier or a
        ' bracketed name, with optional spaces around the dots, for example [dbo] . [Orders] or
        ' sales.Orders.Total. The lookarounds stop a match from starting or ending inside a longer
        ' word.
        For Each match As Match In Regex.Matches(
                    answer,
                    "(?<![A-Za-z0-9_@$#])(?:\[[^\]\r\n]+\]|[A-Za-z_][A-Za-z0-9_@$#]*)(?:\s*\.\s*(?:\[[^\]\r\n]+\]|[A-Za-z_][A-Za-z0-9_@$#]*)){1,3}(?![A-Za-z0-9_@$#])",
                    RegexOptions.CultureInvariant)
            AddUnexpectedSchemaIdentifier(candidates, match.Value, normalizedSchemaEvidence, normalizedRequestEvidence)
        Next

        ' Second pass: single words, kept only when LooksLikeInternalIdentifierToken says they
        ' look like code identifiers. The lookbehind does not include the dot, so each part of a
        ' dotted name is also tested on its own. Example: in "use dbo.Cust_Orders" the first pass
        ' yields dbo.Cust_Orders and this pass yields Cust_Orders. Both are kept if the schema
        ' summary contains them and the user did not type them.
        For Each match As Match In Regex.Matches(
                    answer,
                    "(?<![A-Za-z0-9_@$#])[A-Za-z_][A-Za-z0-9_@$#]*(?![A-Za-z0-9_@$#])",
                    RegexOptions.CultureInvariant)
            If LooksLikeInternalIdentifierToken(match.Value) Then
                AddUnexpectedSchemaIdentifier(candidates, match.Value, normalizedSchemaEvidence, normalizedRequestEvidence)
            End If
        Next

        ' The HashSet already dropped case-insensitive duplicates, and the ordering gives a stable
        ' list for logging and for the correction prompt.
        Return candidates.OrderBy(Function(value As String) value, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Shared Sub AddUnexpectedSchemaIdentifier(candidates As HashSet(Of String),
                                                    rawIdentifier As String,
                                                    normalizedEvidence As String,
                                                    normalizedRequest As String)
        ' The raw match is normalized the same way as the evidence texts, so [dbo].[Orders] in the
        ' answer compares equal to dbo.Orders in the schema summary.
        Dim identifier As String = NormalizeSchemaIdentifierEvidence(rawIdentifier).Trim()
        ' A match is kept only when it is present in the schema evidence and absent from the
        ' request. A word that is not in the schema text is treated as ordinary prose.
        If String.IsNullOrWhiteSpace(identifier) OrElse
           Not ContainsIdentifier(normalizedEvidence, identifier) OrElse
           ContainsIdentifier(normalizedRequest, identifier) Then
            Return
        End If

        candidates.Add(identifier)
    End Sub

    ''' <summary>
    ''' Whole-identifier, case-insensitive search: the escaped identifier must not be preceded or
    ''' followed by a letter, digit, _, @, $ or #. Example: Orders is found in "dbo.Orders x" but
    ''' not in "OrdersArchive". Blank inputs return False.
    ''' </summary>
    Private Shared Function ContainsIdentifier(text As String, identifier As String) As Boolean
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(identifier) Then Return False

        Return Regex.IsMatch(
            text,
            $"(?<![A-Za-z0-9_@$#]){Regex.Escape(identifier)}(?![A-Za-z0-9_@$#])",
            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Removes all square brackets, then collapses the whitespace around every dot into a single
    ''' dot. For example, "[dbo] . [Order Lines]" becomes "dbo.Order Lines". A null value becomes an
    ''' empty string.
    ''' </summary>
    Private Shared Function NormalizeSchemaIdentifierEvidence(value As String) As String
        Return Regex.Replace(Regex.Replace(If(value, ""), "[\[\]]", ""), "\s*\.\s*", ".")
    End Function

    ''' <summary>
    ''' A word looks internal when it has at least four characters and either contains an
    ''' underscore, has a lowercase letter directly followed by an uppercase one, or consists only
    ''' of uppercase letters, digits and _$#@ starting with a letter. Examples: Cust_Id, OrderDate
    ''' and CUSTNO qualify; Orders, SQL and Id do not.
    ''' </summary>
    Private Shared Function LooksLikeInternalIdentifierToken(value As String) As Boolean
        Dim token As String = (If(value, "")).Trim()
        If token.Length < 4 Then Return False

        Return token.Contains("_"c) OrElse
               Regex.IsMatch(token, "[a-z][A-Z]", RegexOptions.CultureInvariant) OrElse
               Regex.IsMatch(token, "^[A-Z][A-Z0-9_$#@]{3,}$", RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Builds the replacement answer without calling any agent. It names the top saved report or
    ''' query only when that name would itself pass the identifier screen, and otherwise uses the
    ''' generic question. Example: a saved report named Cust_Orders_Summary that also appears in the
    ''' schema summary would be flagged, so the generic wording is used.
    ''' </summary>
    Private Shared Function BuildSafeAmbiguousSchemaAnswerResult(context As ReportBuilderRequestContext,
                                                               schemaSummary As String,
                                                               responseId As String) As AgentInvocationResult(Of AnswerAgentPayload)
        Dim primaryKnowledgeName As String = ResolvePrimaryKnowledgeDisplayName(context)
        Dim answer As String = "I found relevant saved report guidance, but the request could refer to more than one business concept. Which business result do you want listed?"

        If Not String.IsNullOrWhiteSpace(primaryKnowledgeName) Then
            Dim specificAnswer As String =
                $"The strongest saved match is **{primaryKnowledgeName}**. The request could still refer to more than one business concept. Which business result do you want listed?"
            If FindUnexpectedInternalSchemaIdentifiers(context, schemaSummary, specificAnswer).Count = 0 Then
                answer = specificAnswer
            End If
        End If

        ' The payload carries a fixed explanation, and a null response id becomes an empty string.
        Return New AgentInvocationResult(Of AnswerAgentPayload) With {
            .Payload = New AnswerAgentPayload With {
                .answer = answer,
                .explanation = "A noncompliant ambiguous-information answer was replaced with a business-level clarification."
            },
            .ResponseId = If(responseId, "")
        }
    End Function

    ''' <summary>
    ''' Picks the single highest-scoring named entry across the example reports and then the
    ''' successful queries. Comparisons are strictly greater-than, so on a tie the earlier entry
    ''' wins and reports beat queries: a report and a query both scoring 0.8 yield the report name.
    ''' Entries with blank names are ignored. No selection, or no named entry, gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function ResolvePrimaryKnowledgeDisplayName(context As ReportBuilderRequestContext) As String
        Dim selection As KnowledgeRetrievalSelection = context?.CachedKnowledgeSelection
        If selection Is Nothing Then Return ""

        Dim bestName As String = ""
        Dim bestScore As Double = Double.MinValue

        For Each rankedReport In selection.ExampleReports
            Dim name As String = (If(rankedReport?.Item?.Name, "")).Trim()
            If Not String.IsNullOrWhiteSpace(name) AndAlso rankedReport.Score > bestScore Then
                bestName = name
                bestScore = rankedReport.Score
            End If
        Next

        For Each rankedQuery In selection.SuccessfulQueries
            Dim title As String = (If(rankedQuery?.Item?.Title, "")).Trim()
            If Not String.IsNullOrWhiteSpace(title) AndAlso rankedQuery.Score > bestScore Then
                bestName = title
                bestScore = rankedQuery.Score
            End If
        Next

        Return bestName
    End Function

    ''' <summary>
    ''' Runs the Query Planner Agent once. When the planner reports schema gap terms and it also
    ''' needs more evidence, asks for clarification, or the schema already has a coverage gap, the
    ''' schema is rebuilt once with a gap-focused request. The planner reruns only when it had asked
    ''' for clarification and the expanded schema text actually changed. The result holds the final
    ''' schema, payload and response id, plus a clarification response when the final payload still
    ''' asks a question.
    ''' </summary>
    Friend Async Function RunPlannerWithSchemaRetryAsync(context As ReportBuilderRequestContext,
                                                        schemaService As ReportBuilderSchemaContextService,
                                                        schemaLookupCoordinator As ReportBuilderSchemaLookupCoordinator,
                                                        querySchema As ReportBuilderSchemaContextResult,
                                                        intentSummary As String,
                                                        effectiveQueryRequest As String,
                                                        useKnowledgeOverride As Boolean,
                                                        cancellationToken As System.Threading.CancellationToken) As Task(Of ReportBuilderPlannerSchemaFlowResult)
        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Running Query Planner Agent...")
        Dim plannerResult As AgentInvocationResult(Of QueryPlannerAgentPayload) =
            Await _callbacks.PlanAsync(
                context.ChatId,
                _callbacks.ResolveStageModel("Query Planner Agent"),
                useKnowledgeOverride,
                _callbacks.BuildPlannerInput(context, intentSummary, querySchema.Prompt),
                _callbacks.BuildPlannerSchema.Invoke(),
                cancellationToken).ConfigureAwait(False)
        ' Every planner payload passes through EnsurePlannerPayload before use, and each planner
        ' run records its selection contract trace.
        Dim plannerPayload As QueryPlannerAgentPayload = _callbacks.EnsurePlannerPayload(plannerResult.Payload)
        Dim plannerSelectionContract As ReportBuilderContextSelectionContract =
            ReportBuilderContextSelectionContractService.BuildForContext(
                context,
                "Query Planner Agent",
                Nothing,
                plannerPayload)
        ReportBuilderContextSelectionContractService.RecordTrace(context, plannerSelectionContract)
        ' Merging happens before the retry decision because its return value, whether the planner
        ' added any new evidence value, is one of the retry triggers. The merge can also clear the
        ' cached knowledge selection.
        Dim plannerProvidedEvidenceNeeds As Boolean = MergePlannerEvidenceNeeds(context, plannerPayload)
        Dim plannerSchemaGapRetryTerms As List(Of String) = _callbacks.ExtractPlannerSchemaGapRetryTerms(plannerPayload)
        Dim plannerRequestedClarification As Boolean =
        Not String.IsNullOrWhiteSpace(plannerPayload.clarificationQuestion)
        ' Retries are skipped inside an active evidence tool scope and when the planner named no
        ' gap terms. Example: two gap terms, no new evidence and no clarification question, but a
        ' schema CoverageGap that is not blank. A retry still happens with source
        ' planner_required_evidence_expansion, and the planner is not rerun because it asked
        ' nothing.
        Dim shouldRetryPlanner As Boolean =
        ReportBuilderEvidenceToolScope.Current Is Nothing AndAlso
        plannerSchemaGapRetryTerms.Count > 0 AndAlso
        (plannerProvidedEvidenceNeeds OrElse
         plannerRequestedClarification OrElse
         Not String.IsNullOrWhiteSpace(If(querySchema?.CoverageGap, "")))
        If shouldRetryPlanner Then
            Dim retryRequest As String =
            _callbacks.BuildPlannerSchemaGapRetryRequest(effectiveQueryRequest, plannerSchemaGapRetryTerms)
            ' The source label serves both as the coordinator stage name and as the logged
            ' sourceKind. It reflects whether the planner asked for clarification.
            Dim retrySource As String =
            If(plannerRequestedClarification, "planner_schema_gap_retry", "planner_required_evidence_expansion")
            Try
                ReportBuilderStatusRegistry.TrySet(context.ChatId, "Expanding schema context for required planner evidence...")
                BridgitChatLogger.LogEvent(
                    context.ChatId,
                    "reportbuilder.planner_schema_gap_retry_started",
                    New With {
                        .sourceKind = retrySource,
                        .missingFields = plannerSchemaGapRetryTerms,
                        .coverageGap = If(querySchema?.CoverageGap, ""),
                        .clarificationQuestion = plannerPayload.clarificationQuestion,
                        .plannerRequestedEvidenceExpansion = plannerProvidedEvidenceNeeds,
                        .request = effectiveQueryRequest
                    },
                    context.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString)
                ' This second event logs only the number of missing fields, while the first one
                ' logs the terms themselves.
                BridgitChatLogger.LogEvent(
                    context.ChatId,
                    "reportbuilder.retrieval_expansion",
                    New With {
                        .sourceKind = retrySource,
                        .missingFields = plannerSchemaGapRetryTerms.Count,
                        .coverageGap = If(querySchema?.CoverageGap, "")
                    },
                    context.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString)

                ' The coordinator is asked with the gap-focused retry request instead of the
                ' original query request, using the same current-context and selection-seed
                ' builders as elsewhere.
                Dim expandedSchema As ReportBuilderSchemaContextResult = Await schemaLookupCoordinator.BuildAndTraceAsync(
                context,
                retrySource,
                retryRequest,
                _callbacks.BuildSchemaCurrentContext(context),
                _callbacks.BuildSelectionSeed(context),
                cancellationToken,
                context.WorkingContext,
                Nothing).ConfigureAwait(False)
                ' The expanded result then goes through the current-SQL revision augmentation with
                ' the same retry request, which may append matches for fields the current SQL
                ' lacks.
                expandedSchema = Await AugmentCurrentSqlRevisionSchemaContextAsync(
                context,
                schemaService,
                expandedSchema,
                retryRequest,
                cancellationToken).ConfigureAwait(False)

                ' The expansion is adopted only when its prompt text is non-blank and differs, by
                ' exact ordinal comparison, from the current prompt. An identical prompt brings no
                ' new evidence, so the original schema and planner result stand.
                If Not String.IsNullOrWhiteSpace(If(expandedSchema?.Prompt, "")) AndAlso
                Not String.Equals(If(expandedSchema?.Prompt, ""), If(querySchema?.Prompt, ""), StringComparison.Ordinal) Then
                    querySchema = expandedSchema
                    ' Without a clarification question the planner's plan is kept, and only the
                    ' richer schema is returned for later stages.
                    If plannerRequestedClarification Then
                        ReportBuilderStatusRegistry.TrySet(context.ChatId, "Rerunning Query Planner Agent...")
                        plannerResult =
                        Await _callbacks.PlanAsync(
                            context.ChatId,
                            _callbacks.ResolveStageModel("Query Planner Agent"),
                            useKnowledgeOverride,
                            _callbacks.BuildPlannerInput(context, intentSummary, querySchema.Prompt),
                            _callbacks.BuildPlannerSchema.Invoke(),
                            cancellationToken).ConfigureAwait(False)
                        plannerPayload = _callbacks.EnsurePlannerPayload(plannerResult.Payload)
                        plannerSelectionContract =
                            ReportBuilderContextSelectionContractService.BuildForContext(
                                context,
                                "Query Planner Agent",
                                Nothing,
                                plannerPayload)
                        ReportBuilderContextSelectionContractService.RecordTrace(context, plannerSelectionContract)
                        ' The merge result is not needed after the rerun, but the rerun's needs
                        ' are still recorded on the context.
                        MergePlannerEvidenceNeeds(context, plannerPayload)
                    End If
                End If
            Catch exception As OperationCanceledException When cancellationToken.IsCancellationRequested
                ' Only this request's cancellation propagates. Any other failure during the retry
                ' is logged, and the flow continues with whatever schema and planner result were
                ' in place when it happened.
                Throw
            Catch exception As Exception
                BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.planner_schema_gap_retry_failed",
                New With {
                    .sourceKind = retrySource,
                    .exceptionType = exception.GetType().FullName,
                    .exceptionMessage = exception.Message,
                    .missingFields = plannerSchemaGapRetryTerms
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString)
            End Try
        End If

        ' Publishes the final planner's output decisions to the context as fresh copies. Null
        ' items are dropped and null string fields become empty strings; a missing list yields an
        ' empty list, so later stages never see Nothing here.
        context.ActiveCurrentOutputDecisions =
            If(plannerPayload.currentOutputDecisions, New List(Of CurrentOutputDecisionPayload)()) _
            .Where(Function(item As CurrentOutputDecisionPayload) item IsNot Nothing) _
            .Select(Function(item As CurrentOutputDecisionPayload) New CurrentOutputDecisionPayload With {
                .outputName = If(item.outputName, ""),
                .action = If(item.action, ""),
                .sourceTableKey = If(item.sourceTableKey, ""),
                .sourceColumnName = If(item.sourceColumnName, ""),
                .targetTableKey = If(item.targetTableKey, ""),
                .targetColumnName = If(item.targetColumnName, ""),
                .latestTurnEvidence = If(item.latestTurnEvidence, "")
            }) _
            .ToList()
        ' The trace status reflects the final payload: planner_clarification when it still carries
        ' a question, otherwise planner_completed.
        ReportBuilderTraceCollector.RecordAgentStage(
        context.Trace,
        "Query Planner Agent",
        _callbacks.ResolveStageModel("Query Planner Agent"),
        plannerResult.ResponseId,
        If(String.IsNullOrWhiteSpace(plannerPayload.clarificationQuestion), "planner_completed", "planner_clarification"),
        plannerPayload.summary,
        plannerPayload.clarificationQuestion)

        Dim clarificationResponse As ChatResponse = Nothing
        ' A clarification is stored as pending, together with the effective task request, the
        ' query action and the summary. It is also turned into a ready answer response, which is
        ' handed back in the result.
        If Not String.IsNullOrWhiteSpace(plannerPayload.clarificationQuestion) Then
            _callbacks.StorePendingQueryClarification?.Invoke(
            context,
            plannerPayload.clarificationQuestion,
            _callbacks.BuildEffectiveTaskRequest(context),
            context.QueryAction,
            plannerPayload.summary)
            clarificationResponse = _callbacks.BuildContractResponse(New ReportBuilderAssistantPayload With {
            .intent = "answer",
            .answer = plannerPayload.clarificationQuestion.Trim(),
            .sql = "",
            .explanation = _callbacks.NormalizeSummary(plannerPayload.summary, "A clarification is needed before SQL can be built safely.")
        }, plannerResult.ResponseId, context)
        End If

        Return New ReportBuilderPlannerSchemaFlowResult With {
        .QuerySchema = querySchema,
        .PlannerPayload = plannerPayload,
        .PlannerResponseId = plannerResult.ResponseId,
        .ClarificationResponse = clarificationResponse
    }
    End Function

    ''' <summary>
    ''' Checks the planner's currentOutputDecisions against every output the latest turn refers to,
    ''' but only for the modify_current query action; otherwise, or when no outputs are referenced,
    ''' Outcome stays skipped. Each referenced output needs a decision with an allowed action,
    ''' source table and column lineage, and latest-turn evidence. Issues are collected instead of
    ''' thrown, and Outcome becomes passed or failed at the end.
    ''' </summary>
    Private Shared Function ValidateCurrentOutputDecisions(context As ReportBuilderRequestContext,
                                                          plannerPayload As QueryPlannerAgentPayload) As CurrentOutputDecisionValidationResult
        Dim result As New CurrentOutputDecisionValidationResult()
        If context Is Nothing OrElse
           Not String.Equals(context.QueryAction, "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return result
        End If

        result.ReferencedOutputs = ResolveReferencedCurrentOutputs(context)
        If result.ReferencedOutputs.Count = 0 Then
            Return result
        End If

        Dim decisions As List(Of CurrentOutputDecisionPayload) = If(plannerPayload?.currentOutputDecisions, New List(Of CurrentOutputDecisionPayload)()) _
        .Where(Function(item As CurrentOutputDecisionPayload) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.outputName)) _
        .ToList()

        For Each referencedOutput In result.ReferencedOutputs
            ' Decisions are matched to outputs with the continuity service's reference matching,
            ' not plain equality, and only the first matching decision is checked. Decisions
            ' without an outputName were filtered out above.
            Dim decision As CurrentOutputDecisionPayload = decisions.FirstOrDefault(
            Function(item As CurrentOutputDecisionPayload) _
                ReportBuilderCurrentOutputContinuityContractService.CurrentOutputReferencesMatch(item.outputName, referencedOutput))
            If decision Is Nothing Then
                result.Issues.Add($"missing currentOutputDecisions item for `{referencedOutput}`")
                Continue For
            End If

            ' The action is trimmed and lowercased, and only retain, group, aggregate, remove and
            ' replace are accepted. An empty action is reported as invalid with empty backticks.
            Dim normalizedAction As String = (If(decision.action, "")).Trim().ToLowerInvariant()
            If Not {"retain", "group", "aggregate", "remove", "replace"} _
            .Contains(normalizedAction, StringComparer.OrdinalIgnoreCase) Then
                result.Issues.Add($"`{referencedOutput}` has invalid continuity action `{normalizedAction}`")
            End If

            If String.IsNullOrWhiteSpace(decision.sourceTableKey) OrElse
           String.IsNullOrWhiteSpace(decision.sourceColumnName) Then
                result.Issues.Add($"`{referencedOutput}` is missing resolved sourceTableKey/sourceColumnName lineage")
            End If

            If String.IsNullOrWhiteSpace(decision.latestTurnEvidence) Then
                result.Issues.Add($"`{referencedOutput}` is missing latest-turn evidence")
            End If

            ' A replace needs an Intent schema mapping action of replace whose source label
            ' matches the output, unless the output is an advanced query expression reference.
            ' Example: output Total has decision replace, and the Intent maps Total to table
            ' Orders, column NetTotal, but the decision targets column GrossTotal; the columns
            ' disagree and an issue is added. An Intent action with a blank target table or column
            ' does not constrain that part.
            If String.Equals(normalizedAction, "replace", StringComparison.OrdinalIgnoreCase) Then
                Dim schemaAction As SchemaMappingActionPayload = (If(context.IntentSchemaMappingActions, New List(Of SchemaMappingActionPayload)())) _
                .FirstOrDefault(Function(item As SchemaMappingActionPayload) _
                                    item IsNot Nothing AndAlso
                                    String.Equals(If(item.action, ""), "replace", StringComparison.OrdinalIgnoreCase) AndAlso
                                    SchemaActionSourceMatchesOutput(item.sourceLabel, referencedOutput))
                ' Because of the ElseIf chain, an advanced expression without an Intent action
                ' still has to name a target, but there is nothing to compare that target with.
                If schemaAction Is Nothing AndAlso
               Not ReportBuilderCurrentOutputContinuityContractService.IsAdvancedQueryExpressionReference(referencedOutput) Then
                    result.Issues.Add($"`{referencedOutput}` cannot use replace without an explicit Intent schemaMappingActions=replace")
                ElseIf String.IsNullOrWhiteSpace(decision.targetTableKey) OrElse
                   String.IsNullOrWhiteSpace(decision.targetColumnName) Then
                    result.Issues.Add($"`{referencedOutput}` replacement is missing targetTableKey/targetColumnName")
                ElseIf schemaAction IsNot Nothing Then
                    If (Not String.IsNullOrWhiteSpace(schemaAction.targetTableKey) AndAlso
                        Not String.Equals(schemaAction.targetTableKey.Trim(), decision.targetTableKey.Trim(), StringComparison.OrdinalIgnoreCase)) OrElse
                   (Not String.IsNullOrWhiteSpace(schemaAction.targetColumnName) AndAlso
                        Not String.Equals(schemaAction.targetColumnName.Trim(), decision.targetColumnName.Trim(), StringComparison.OrdinalIgnoreCase)) Then
                        result.Issues.Add($"`{referencedOutput}` replacement target contradicts the Intent schema mapping action")
                    End If
                End If
            End If
        Next

        ' An output missing its decision adds one issue and skips its other checks, while each
        ' remaining rule can add its own issue.
        result.Outcome = If(result.Issues.Count = 0, "passed", "failed")
        Return result
    End Function

    ''' <summary>
    ''' Starts from the normalized, case-insensitively distinct output references of the latest
    ''' turn. It then adds each declared current-SQL dependency that matches a projection of the
    ''' current SQL and is not already listed. Example: the latest turn refers to Total, the current
    ''' projections are Total and Region, and the declared dependencies are Region and Margin.
    ''' Region is added; Margin is not, because the current query does not project it.
    ''' </summary>
    Private Shared Function ResolveReferencedCurrentOutputs(context As ReportBuilderRequestContext) As List(Of String)
        Dim latestTurnOutputs As List(Of String) = (If(context?.TurnEnvelope?.CurrentOutputReferences,
                                                      New List(Of String)())) _
        .Where(Function(value As String) Not String.IsNullOrWhiteSpace(value)) _
        .Select(Function(value As String) ReportBuilderCurrentOutputContinuityContractService.NormalizeCurrentOutputReference(value)) _
        .Distinct(StringComparer.OrdinalIgnoreCase) _
        .ToList()
        Dim currentOutputs As List(Of String) = (If(context?.WorkingContext?.CurrentSqlState?.CurrentQueryProjections,
                                                   New List(Of String)())) _
        .Where(Function(value As String) Not String.IsNullOrWhiteSpace(value)) _
        .Select(Function(value As String) ReportBuilderCurrentOutputContinuityContractService.NormalizeCurrentOutputReference(value)) _
        .ToList()
        For Each decisionDependency In If(context?.DeclaredEvidenceNeeds?.CurrentSqlDependencies, New List(Of String)())
            Dim normalizedDependency As String =
            ReportBuilderCurrentOutputContinuityContractService.NormalizeCurrentOutputReference(decisionDependency)
            If currentOutputs.Any(Function(value As String)
                                      Return ReportBuilderCurrentOutputContinuityContractService.CurrentOutputReferencesMatch(value, normalizedDependency)
                                  End Function) AndAlso
               Not latestTurnOutputs.Any(Function(existing As String)
                                             Return ReportBuilderCurrentOutputContinuityContractService.CurrentOutputReferencesMatch(existing, normalizedDependency)
                                         End Function) Then
                latestTurnOutputs.Add(normalizedDependency)
            End If
        Next

        Return latestTurnOutputs
    End Function

    ''' <summary>
    ''' True when the labels match under continuity reference matching, or when both normalize to
    ''' the same composite identifier ignoring case.
    ''' </summary>
    Private Shared Function SchemaActionSourceMatchesOutput(sourceLabel As String,
                                                           outputName As String) As Boolean
        Return ReportBuilderCurrentOutputContinuityContractService.CurrentOutputReferencesMatch(sourceLabel, outputName) OrElse
           String.Equals(
               ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(sourceLabel),
               ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(outputName),
               StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes the validation outcome, referenced outputs and issues under the given phase name; a
    ''' null context or validation logs nothing.
    ''' </summary>
    Private Shared Sub LogCurrentOutputContinuityValidation(context As ReportBuilderRequestContext,
                                                           validation As CurrentOutputDecisionValidationResult,
                                                           phase As String)
        If context Is Nothing OrElse validation Is Nothing Then Return
        BridgitChatLogger.LogEvent(
        context.ChatId,
        "reportbuilder.current_output_continuity_validation",
        New With {
            .phase = phase,
            .outcome = validation.Outcome,
            .referencedOutputs = validation.ReferencedOutputs,
            .issues = validation.Issues
        },
        context.ConnectionName,
        BridgitChatType.ReportBuilder.ToString)
    End Sub

    ''' <summary>
    ''' Folds the planner's evidence needs into context.DeclaredEvidenceNeeds, creating that object
    ''' when it is absent, and returns True when any list gained a value. Each line evaluates the
    ''' merge before OrElse changed, so every list is merged even after an earlier one reported a
    ''' change; with the operands reversed, the later merges would be short-circuited.
    ''' </summary>
    Private Shared Function MergePlannerEvidenceNeeds(context As ReportBuilderRequestContext,
                                                     plannerPayload As QueryPlannerAgentPayload) As Boolean
        If context Is Nothing OrElse plannerPayload Is Nothing Then Return False

        Dim plannerNeeds As ReportBuilderEvidenceNeeds = ReportBuilderContextSelectionContractService.BuildEvidenceNeeds(Nothing, plannerPayload)
        If context.DeclaredEvidenceNeeds Is Nothing Then
            context.DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds()
        End If

        Dim changed As Boolean = False
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.Fields, plannerNeeds.Fields) OrElse changed
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.Tables, plannerNeeds.Tables) OrElse changed
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.RequiredSqlTables, plannerNeeds.RequiredSqlTables) OrElse changed
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.Filters, plannerNeeds.Filters) OrElse changed
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.Outputs, plannerNeeds.Outputs) OrElse changed
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.Joins, plannerNeeds.Joins) OrElse changed
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.CurrentSqlDependencies, plannerNeeds.CurrentSqlDependencies) OrElse changed
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.SelectedExamples, plannerNeeds.SelectedExamples) OrElse changed
        changed = MergeEvidenceValues(context.DeclaredEvidenceNeeds.RepairNeeds, plannerNeeds.RepairNeeds) OrElse changed

        ' Only a change that leaves expansion requests in the merged needs invalidates the
        ' knowledge selection. New values without any expansion request keep the cached selection.
        If changed AndAlso ReportBuilderKnowledgeEvidenceContractService.GetExpansionRequests(
            context.DeclaredEvidenceNeeds).Count > 0 Then
            ' Planner repair evidence should immediately rebuild the knowledge contract.
            context.CachedKnowledgeSelection = Nothing
            context.KnowledgeRetrievalExpansionApplied = False
        End If

        Return changed
    End Function

    ''' <summary>
    ''' Appends each non-blank source value, trimmed, unless the target already holds it ignoring
    ''' case. Duplicates within the source also collapse, because the target is checked after each
    ''' add. Example: target {Amount} and source {" amount ", "Region", "region"} add only Region
    ''' and return True. Null lists return False and change nothing.
    ''' </summary>
    Private Shared Function MergeEvidenceValues(target As List(Of String), source As IEnumerable(Of String)) As Boolean
        If target Is Nothing OrElse source Is Nothing Then Return False

        Dim changed As Boolean = False
        For Each item In source.Where(Function(value) Not String.IsNullOrWhiteSpace(value))
            Dim normalized As String = item.Trim()
            If Not target.Contains(normalized, StringComparer.OrdinalIgnoreCase) Then
                target.Add(normalized)
                changed = True
            End If
        Next

        Return changed
    End Function

    ''' <summary>
    ''' Turns the request into schema prompt text from the local catalog. It returns an empty string
    ''' when there is no context, schema service, connection name, catalog or table. A retrieval
    ''' plan from the callbacks selects among the outcomes, tried in this order: a table inventory
    ''' prompt, a term-driven field or table-name lookup, an explicit-table prompt for resolved
    ''' tables, and confidence-scored candidate matching. Most branches record their result in the
    ''' working context through capture callbacks before returning.
    ''' </summary>
    Friend Async Function BuildLocalSchemaLookupContextAsync(context As ReportBuilderRequestContext,
                                                        schemaService As ReportBuilderSchemaContextService,
                                                        effectiveTaskRequest As String,
                                                        cancellationToken As System.Threading.CancellationToken) As Task(Of String)
        If context Is Nothing OrElse schemaService Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) Then
            Return ""
        End If

        Dim schemaCatalog As ReportBuilderSchemaCatalog = Await schemaService.BuildCatalogAsync(
        context.ConnectionName,
        cancellationToken,
        False,
        Nothing).ConfigureAwait(False)

        If schemaCatalog Is Nothing OrElse schemaCatalog.Tables Is Nothing OrElse schemaCatalog.Tables.Count = 0 Then
            Return ""
        End If

        ' The retrieval plan may be Nothing, and the reads of it below guard against that with ?.
        ' or a default.
        Dim retrievalPlan As SchemaLookupRetrievalPlanPayload =
        Await _callbacks.BuildSchemaLookupRetrievalPlanAsync(context, effectiveTaskRequest, cancellationToken).ConfigureAwait(False)
        ' A missing plan or mode becomes empty. Only matching_terms turns on explicit column
        ' terms, and only table_owners selects the owner-table result shape.
        Dim normalizedColumnSelectionMode As String = If(retrievalPlan?.columnSelectionMode, "").Trim().ToLowerInvariant()
        Dim explicitColumnTermsRequested As Boolean = String.Equals(normalizedColumnSelectionMode, "matching_terms", StringComparison.OrdinalIgnoreCase)
        Dim tableOwnerResultRequested As Boolean =
        String.Equals(If(retrievalPlan?.requestedResultKind, ""), "table_owners", StringComparison.OrdinalIgnoreCase)
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.schema_column_selection_mode",
            New With {
                .retrievalMode = If(retrievalPlan?.retrievalMode, ""),
                .requestedResultKind = If(retrievalPlan?.requestedResultKind, ""),
                .columnSelectionMode = normalizedColumnSelectionMode
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)
        ' Inventory plans return before any object matching or term extraction, after one catalog
        ' build and one plan call.
        If _callbacks.IsSchemaTableInventoryPlan(retrievalPlan) Then
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.schema_table_inventory",
                New With {
                    .connectionName = context.ConnectionName,
                    .catalogTableCount = schemaCatalog.Tables.Count,
                    .catalogColumnCount = schemaCatalog.Tables _
                        .Where(Function(item As ReportBuilderSchemaTableMetadata) item IsNot Nothing) _
                        .Sum(Function(item As ReportBuilderSchemaTableMetadata) (If(item.Columns, New List(Of ReportBuilderSchemaColumnMetadata)())).Count),
                    .retrievalMode = If(retrievalPlan?.retrievalMode, ""),
                    .requestedResultKind = If(retrievalPlan?.requestedResultKind, ""),
                    .includeColumns = If(retrievalPlan?.includeColumns, False),
                    .includeRelationships = If(retrievalPlan?.includeRelationships, False),
                    .request = If(effectiveTaskRequest, "")
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString)
            Return _callbacks.BuildSchemaTableInventoryPrompt(context, effectiveTaskRequest, schemaCatalog, retrievalPlan)
        End If
        ' Table-name lookups depend on an optional callback, and when it is unset they are never
        ' requested.
        Dim tableNameLookupRequested As Boolean = Not _callbacks.RequestsSchemaTableNameResults Is Nothing AndAlso
        _callbacks.RequestsSchemaTableNameResults(retrievalPlan)
        Dim broadSchemaObjectLookup As Boolean = _callbacks.ShouldForceSchemaObjectLookup(effectiveTaskRequest, retrievalPlan)
        Dim broadObjectInventoryRequested As Boolean = broadSchemaObjectLookup AndAlso
                                                   Not _callbacks.IsSchemaLookupConceptPlan(retrievalPlan)
        ' Object matches are resolved up front for all remaining paths. For table-name lookups,
        ' their count is replaced by the callback's separate count when available, so logs and
        ' prompts can report more matches than were returned.
        Dim objectMatches As List(Of SchemaLookupObjectMatch) =
        _callbacks.ResolveSchemaLookupObjectMatches(schemaCatalog, effectiveTaskRequest, retrievalPlan)
        Dim objectMatchCount As Integer = objectMatches.Count
        If tableNameLookupRequested AndAlso Not _callbacks.ResolveSchemaLookupObjectMatchCount Is Nothing Then
            objectMatchCount = _callbacks.ResolveSchemaLookupObjectMatchCount(schemaCatalog, effectiveTaskRequest, retrievalPlan)
        End If
        ' Tables from object matches are deduplicated by key, ignoring case and keeping the first;
        ' when none remain, the plan's declared tables are used instead. Example: matches on
        ' dbo.Orders, DBO.ORDERS and dbo.Customers give two tables.
        Dim resolvedTables As List(Of ReportBuilderSchemaTableMetadata) = objectMatches _
        .Select(Function(match As SchemaLookupObjectMatch) match.Table) _
        .Where(Function(table As ReportBuilderSchemaTableMetadata) table IsNot Nothing) _
        .GroupBy(Function(table As ReportBuilderSchemaTableMetadata) table.Key, StringComparer.OrdinalIgnoreCase) _
        .Select(Function(group) group.First()) _
        .ToList()
        Dim plannedTables As List(Of ReportBuilderSchemaTableMetadata) =
        _callbacks.ResolveSchemaLookupPlanTables(schemaCatalog, retrievalPlan)
        If resolvedTables.Count = 0 Then
            resolvedTables = plannedTables
        End If
        ' Explicit table names from the plan are passed on to term extraction only when no table
        ' could be resolved, and they are trimmed and deduplicated ignoring case.
        Dim explicitTableNames As New List(Of String)
        If resolvedTables.Count = 0 AndAlso
       If(retrievalPlan?.tableNames, New List(Of String)()).Count > 0 Then
            explicitTableNames = retrievalPlan.tableNames _
            .Where(Function(item As String) Not String.IsNullOrWhiteSpace(item)) _
            .Select(Function(item As String) item.Trim()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
        End If

        ' Column mode all with resolved tables skips the term-driven path below and leaves these
        ' tables to the explicit-table path.
        Dim broadValueSearchRequested As Boolean =
        resolvedTables.Count > 0 AndAlso
        String.Equals(normalizedColumnSelectionMode, "all", StringComparison.OrdinalIgnoreCase)

        Dim allSchemaCandidates As List(Of SchemaLookupCandidate) = _callbacks.BuildSchemaLookupCandidates(schemaCatalog)
        Dim candidateScopeKind As String = "full_catalog"
        ' With matching_terms and declared tables, candidates are narrowed to columns of those
        ' tables by exact trimmed key, ignoring case; otherwise the whole catalog is searched.
        ' Example: declared table dbo.Orders keeps candidates whose TableName is dbo.Orders and
        ' drops those from dbo.Customers.
        If explicitColumnTermsRequested AndAlso plannedTables.Count > 0 Then
            Dim allowedTableKeys As HashSet(Of String) = plannedTables _
            .Where(Function(table As ReportBuilderSchemaTableMetadata) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)) _
            .Select(Function(table As ReportBuilderSchemaTableMetadata) table.Key.Trim()) _
            .ToHashSet(StringComparer.OrdinalIgnoreCase)
            allSchemaCandidates = allSchemaCandidates.Where(Function(candidate As SchemaLookupCandidate) candidate IsNot Nothing AndAlso allowedTableKeys.Contains((If(candidate.TableName, "")).Trim())).ToList()
            candidateScopeKind = "planner_declared_tables"
        End If
        BridgitChatLogger.LogEvent(
        context.ChatId,
        "reportbuilder.schema_candidate_scope",
        New With {
            .columnSelectionMode = normalizedColumnSelectionMode,
            .scopeKind = candidateScopeKind,
            .allowedTables = If(retrievalPlan?.tableNames, New List(Of String)()),
            .retainedSchemaTables = plannedTables.Select(Function(table As ReportBuilderSchemaTableMetadata) If(table?.Key, "")).ToList(),
            .retainedCandidateCount = allSchemaCandidates.Count,
            .retainedCandidatesWithDescriptions = allSchemaCandidates _
            .Where(Function(candidate As SchemaLookupCandidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Description)) _
            .Count
        },
        context.ConnectionName,
        BridgitChatType.ReportBuilder.ToString)
        Dim requiredLookupTerms As List(Of SchemaLookupTerm) = Nothing

        ' Term-driven path: it needs candidates, must not be an all-columns request, and runs
        ' either for matching_terms or when the protected-field callback asks for it.
        ' requiredLookupTerms is reused later, so terms are built at most once per call.
        If allSchemaCandidates.Count > 0 AndAlso
           Not broadValueSearchRequested AndAlso
           (explicitColumnTermsRequested OrElse _callbacks.ShouldResolveProtectedSchemaFields(effectiveTaskRequest, retrievalPlan)) Then
            requiredLookupTerms = Await _callbacks.BuildSchemaLookupTermsAsync(
                context,
                effectiveTaskRequest,
                explicitTableNames,
                cancellationToken).ConfigureAwait(False)

            ' Table-name lookups replace generic terms with focus tokens from earlier turns before
            ' matching table names, and they always return here. The dedicated prompt builder is
            ' used when set; otherwise the explicit-table builder is used without columns.
            If tableNameLookupRequested Then
                requiredLookupTerms = NormalizeTableNameLookupTerms(context, effectiveTaskRequest, retrievalPlan, requiredLookupTerms)
                Dim tableNameMatches As List(Of ReportBuilderSchemaTableMetadata) =
                    If(_callbacks.ResolveSchemaLookupTermTables Is Nothing,
                       New List(Of ReportBuilderSchemaTableMetadata)(),
                       _callbacks.ResolveSchemaLookupTermTables(schemaCatalog, requiredLookupTerms))
                ' When present, the callback's count is the total number of matching tables, which
                ' can differ from how many were returned.
                Dim tableNameMatchCount As Integer = tableNameMatches.Count
                If Not _callbacks.ResolveSchemaLookupTermTableCount Is Nothing Then
                    tableNameMatchCount = _callbacks.ResolveSchemaLookupTermTableCount(schemaCatalog, requiredLookupTerms)
                End If

                BridgitChatLogger.LogEvent(
                    context.ChatId,
                    "reportbuilder.schema_lookup_table_name_matches",
                    New With {
                        .connectionName = context.ConnectionName,
                        .schemaFingerprint = If(schemaCatalog?.SchemaFingerprint, ""),
                        .request = If(effectiveTaskRequest, ""),
                        .requestedResultKind = If(retrievalPlan?.requestedResultKind, ""),
                        .requiredTerms = If(requiredLookupTerms, New List(Of SchemaLookupTerm)()) _
                            .Select(Function(item As SchemaLookupTerm)
                                        Return New With {
                                            .term = If(item?.Term, ""),
                                            .variants = If(item?.Variants, New List(Of String)()),
                                            .matchScope = If(item?.MatchScope, ""),
                                            .required = If(item?.Required, False)
                                        }
                                    End Function) _
                            .ToList(),
                        .matchingTableCount = tableNameMatchCount,
                        .returnedTableCount = tableNameMatches.Count,
                        .droppedToMaxTables = False,
                        .matches = tableNameMatches _
                            .Select(Function(table As ReportBuilderSchemaTableMetadata)
                                        Return New With {
                                            .tableKey = If(table?.Key, ""),
                                            .objectType = If(table?.ObjectType, ""),
                                            .columnCount = If(table?.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count
                                        }
                                    End Function) _
                            .ToList()
                    },
                    context.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString)
                ' The table scope is recorded under a source label naming the path that produced
                ' it; the same hook is called with other labels on the explicit-table paths.
                _callbacks.CaptureSchemaLookupTableScope.Invoke(
                    context,
                    schemaCatalog,
                    tableNameMatches,
                    "schema_lookup_table_name_matches")
                If Not _callbacks.BuildSchemaTableNameLookupPrompt Is Nothing Then
                    Return _callbacks.BuildSchemaTableNameLookupPrompt(
                        context,
                        effectiveTaskRequest,
                        schemaCatalog,
                        tableNameMatches,
                        tableNameMatchCount)
                End If
                Return _callbacks.BuildExplicitTableSchemaLookupPrompt(
                    context,
                    effectiveTaskRequest,
                    schemaCatalog,
                    tableNameMatches,
                    False,
                    Nothing,
                    New List(Of SchemaLookupObjectMatch)())
            End If

            ' Field path: protected matches are resolved, logged through a callback, and then
            ' shape the reply. A matched-owner prompt is used only for table_owners requests with
            ' at least one match and both owner callbacks set.
            Dim protectedMatches As List(Of SchemaLookupResolvedMatch) =
                _callbacks.ResolveProtectedSchemaFieldMatches(
                    context,
                    schemaCatalog,
                    allSchemaCandidates,
                    requiredLookupTerms,
                    effectiveTaskRequest)
            _callbacks.LogProtectedSchemaFieldResolution.Invoke(
                context,
                schemaCatalog,
                effectiveTaskRequest,
                allSchemaCandidates,
                requiredLookupTerms,
                protectedMatches)

            ' With matching_terms, the field result is returned even when nothing matched, so an
            ' explicit term search never falls through to the table or scoring paths. Without it,
            ' zero matches continue below.
            If protectedMatches.Count > 0 OrElse explicitColumnTermsRequested Then
                If tableOwnerResultRequested AndAlso
                   protectedMatches.Count > 0 AndAlso
                   Not _callbacks.CaptureMatchedOwnerTableSchemaResultSet Is Nothing AndAlso
                   Not _callbacks.BuildMatchedOwnerTableSchemaResultPrompt Is Nothing Then
                    _callbacks.CaptureMatchedOwnerTableSchemaResultSet.Invoke(
                    context,
                    schemaCatalog,
                    effectiveTaskRequest,
                    protectedMatches,
                    requiredLookupTerms,
                    allSchemaCandidates.Count)
                    BridgitChatLogger.LogEvent(
                    context.ChatId,
                    "reportbuilder.schema_match_attribution",
                    New With {
                        .requestedResultKind = "table_owners",
                        .retainedModelTableCount = If(context?.WorkingContext?.LastSchemaResultSet?.ReturnedColumnCount, 0),
                        .matchedFieldCount = protectedMatches.Count,
                        .exactOwnerTableCount = protectedMatches.AsEnumerable().Count(Function(item As SchemaLookupResolvedMatch) Not String.Equals(If(item?.MatchClass, "exact"), "related", StringComparison.OrdinalIgnoreCase)),
                        .relatedOwnerTableCount = protectedMatches.AsEnumerable().Count(Function(item As SchemaLookupResolvedMatch) String.Equals(If(item?.MatchClass, "exact"), "related", StringComparison.OrdinalIgnoreCase))
                    },
                    context.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString)
                    Return _callbacks.BuildMatchedOwnerTableSchemaResultPrompt(
                    context,
                    effectiveTaskRequest,
                    schemaCatalog,
                    allSchemaCandidates.Count,
                    protectedMatches)
                End If

                _callbacks.CaptureSchemaLookupWorkingContext.Invoke(
                context,
                schemaCatalog,
                protectedMatches,
                requiredLookupTerms,
                effectiveTaskRequest,
                allSchemaCandidates.Count)
                Return _callbacks.BuildSchemaLookupResultPrompt(
                context,
                effectiveTaskRequest,
                schemaCatalog,
                allSchemaCandidates.Count,
                protectedMatches)
            End If
        End If

        ' Explicit-table path: taken when tables were resolved, or when a broad object inventory
        ' was asked for that is not a concept plan. With no resolved tables, the prompt is built
        ' from an empty table list.
        If resolvedTables.Count > 0 OrElse
           (broadSchemaObjectLookup AndAlso broadObjectInventoryRequested) Then
            Dim catalogColumnTotal As Integer = schemaCatalog.Tables _
                .Where(Function(item As ReportBuilderSchemaTableMetadata) item IsNot Nothing) _
                .Sum(Function(item As ReportBuilderSchemaTableMetadata) (If(item.Columns, New List(Of ReportBuilderSchemaColumnMetadata)())).Count)

            ' For table-name requests, the dedicated prompt builder, when set, answers with the
            ' resolved tables; when it is unset, the flow continues into the explicit-table
            ' prompt.
            If tableNameLookupRequested Then
                BridgitChatLogger.LogEvent(
                    context.ChatId,
                    "reportbuilder.schema_lookup_table_name_object_matches",
                    New With {
                        .connectionName = context.ConnectionName,
                        .catalogTableCount = schemaCatalog.Tables.Count,
                        .catalogColumnCount = catalogColumnTotal,
                        .retrievalMode = If(retrievalPlan?.retrievalMode, ""),
                        .requestedResultKind = If(retrievalPlan?.requestedResultKind, ""),
                        .objectMatchCount = objectMatchCount,
                        .returnedTableCount = resolvedTables.Count,
                        .droppedToMaxTables = False,
                        .matches = resolvedTables _
                            .Select(Function(table As ReportBuilderSchemaTableMetadata)
                                        Return New With {
                                            .tableKey = table.Key,
                                            .objectType = If(table.ObjectType, ""),
                                            .description = (If(table.Description, "")).Trim(),
                                            .columnCount = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count
                                        }
                                    End Function) _
                            .ToList(),
                        .objectMatches = objectMatches _
                            .Select(Function(match As SchemaLookupObjectMatch)
                                        Return New With {
                                            .hint = match.Hint,
                                            .tableKey = If(match.Table?.Key, ""),
                                            .objectType = If(match.Table?.ObjectType, ""),
                                            .confidence = match.Confidence,
                                            .reason = match.Reason
                                        }
                                    End Function) _
                            .ToList()
                    },
                    context.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString)
                _callbacks.CaptureSchemaLookupTableScope.Invoke(
                    context,
                    schemaCatalog,
                    resolvedTables,
                    "schema_lookup_table_name_object_matches")
                If Not _callbacks.BuildSchemaTableNameLookupPrompt Is Nothing Then
                    Return _callbacks.BuildSchemaTableNameLookupPrompt(
                        context,
                        effectiveTaskRequest,
                        schemaCatalog,
                        resolvedTables,
                        objectMatchCount)
                End If
            End If

            ' Relationship inclusion is decided first because column inclusion depends on it. Join
            ' rules are fetched only when relationships are included, and otherwise stay Nothing.
            Dim includeRelationships As Boolean =
           _callbacks.ShouldIncludeSchemaLookupRelationships(retrievalPlan)
            Dim includeColumns As Boolean =
           _callbacks.ShouldIncludeSchemaLookupColumns(retrievalPlan, includeRelationships)
            Dim joinRules As List(Of KnowledgeJoinRule) = Nothing

            If includeRelationships Then
                joinRules = _callbacks.SelectJoinRulesForTables(
                context.ConnectionName,
                resolvedTables)
            End If

            BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.schema_lookup_explicit_tables",
            New With {
                .connectionName = context.ConnectionName,
                .catalogTableCount = schemaCatalog.Tables.Count,
                .catalogColumnCount = catalogColumnTotal,
                .retrievalMode = If(retrievalPlan?.retrievalMode, ""),
                .columnSelectionMode = normalizedColumnSelectionMode,
                .includeColumns = includeColumns,
                .includeRelationships = includeRelationships,
                .forcedTables = resolvedTables _
                    .Select(Function(table As ReportBuilderSchemaTableMetadata)
                                Return New With {
                                    .tableKey = table.Key,
                                    .objectType = If(table.ObjectType, ""),
                                    .description = (If(table.Description, "")).Trim(),
                                    .columnCount = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count
                                }
                            End Function) _
                    .ToList(),
                .objectMatches = objectMatches _
                    .Select(Function(match As SchemaLookupObjectMatch)
                                Return New With {
                                    .hint = match.Hint,
                                    .tableKey = If(match.Table?.Key, ""),
                                    .objectType = If(match.Table?.ObjectType, ""),
                                    .confidence = match.Confidence,
                                    .reason = match.Reason
                                }
                            End Function) _
                    .ToList(),
                .joinRuleCount = If(joinRules, New List(Of KnowledgeJoinRule)()).Count,
                .inventoryRequested = False
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString)
            _callbacks.CaptureSchemaLookupTableScope.Invoke(
                context,
                schemaCatalog,
                resolvedTables,
                "schema_lookup_explicit_tables")
            ' The explicit-table result set is captured only when columns are included, while the
            ' table scope is captured in every case.
            If includeColumns Then
                _callbacks.CaptureExplicitTableSchemaResultSet.Invoke(
                context,
                schemaCatalog,
                effectiveTaskRequest,
                resolvedTables,
                normalizedColumnSelectionMode)
            End If
            Return _callbacks.BuildExplicitTableSchemaLookupPrompt(
            context,
            effectiveTaskRequest,
            schemaCatalog,
            resolvedTables,
            includeColumns,
            joinRules,
            objectMatches)
        End If

        ' Scoring path: with nothing left to score, the result is an empty string, which sends
        ' TryHandleAnswerOrSchemaAsync to the coordinator fallback.
        If allSchemaCandidates.Count = 0 Then
            Return ""
        End If
        ' Terms are built here only if the term-driven path did not already build them.
        If requiredLookupTerms Is Nothing Then
            requiredLookupTerms = Await _callbacks.BuildSchemaLookupTermsAsync(
                context,
                effectiveTaskRequest,
                explicitTableNames,
                cancellationToken).ConfigureAwait(False)
        End If

        ' Each candidate is scored by the callback, and only positive confidence is kept, ordered
        ' by confidence descending, then by table name and column name ignoring case. Example:
        ' confidences 0.9 on Orders.Total, 0.9 on Customers.Total and 0 on Orders.Id give
        ' Customers.Total followed by Orders.Total, and Orders.Id is dropped.
        Dim schemaMatches As List(Of SchemaLookupResolvedMatch) = allSchemaCandidates _
        .Select(Function(candidate As SchemaLookupCandidate) _
                    _callbacks.BuildLocalSchemaLookupMatch(
                        candidate,
                        requiredLookupTerms,
                        If(context?.ConnectionName, ""))) _
        .Where(Function(match As SchemaLookupResolvedMatch) match IsNot Nothing AndAlso match.Confidence > 0) _
        .OrderByDescending(Function(item As SchemaLookupResolvedMatch) item.Confidence) _
        .ThenBy(Function(item As SchemaLookupResolvedMatch) item.Candidate.TableName, StringComparer.OrdinalIgnoreCase) _
        .ThenBy(Function(item As SchemaLookupResolvedMatch) item.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase) _
        .ToList()
        ' When no single candidate scores, the multi-required matcher is tried over the same
        ' candidates and terms.
        If schemaMatches.Count = 0 Then
            schemaMatches = _callbacks.BuildMultiRequiredSchemaLookupMatches(
            allSchemaCandidates,
            requiredLookupTerms,
            If(context?.ConnectionName, ""))
        End If

        ' The log lists every scored match with its confidence and reason before any owner-table
        ' or standard prompt is chosen.
        BridgitChatLogger.LogEvent(
        context.ChatId,
        "reportbuilder.schema_lookup_matches",
        New With {
            .connectionName = context.ConnectionName,
            .catalogTableCount = schemaCatalog.Tables.Count,
            .candidateCount = allSchemaCandidates.Count,
            .explicitTableNames = explicitTableNames,
            .requiredTerms = requiredLookupTerms _
                .Select(Function(item As SchemaLookupTerm) New With {
                    .term = item.Term,
                    .variants = item.Variants,
                    .matchScope = item.MatchScope,
                    .required = item.Required
                }) _
                .ToList(),
            .matchCount = schemaMatches.Count,
            .matches = schemaMatches _
                .Select(Function(item As SchemaLookupResolvedMatch) New With {
                    .tableKey = item.Candidate.TableName,
                    .columnName = item.Candidate.ColumnName,
                    .dataType = item.Candidate.DataType,
                    .description = (If(item.Candidate.Description, "")).Trim(),
                    .confidence = item.Confidence,
                    .reason = item.Reason
                }) _
                .ToList()
        },
        context.ConnectionName,
        BridgitChatType.ReportBuilder.ToString)

        ' As on the field path, owner-table output is used when requested and available. Otherwise
        ' the matches, even an empty list, go into the working context and the standard result
        ' prompt.
        If tableOwnerResultRequested AndAlso
           schemaMatches.Count > 0 AndAlso
           Not _callbacks.CaptureMatchedOwnerTableSchemaResultSet Is Nothing AndAlso
           Not _callbacks.BuildMatchedOwnerTableSchemaResultPrompt Is Nothing Then
            _callbacks.CaptureMatchedOwnerTableSchemaResultSet.Invoke(
            context,
            schemaCatalog,
            effectiveTaskRequest,
            schemaMatches,
            requiredLookupTerms,
            allSchemaCandidates.Count)
            Return _callbacks.BuildMatchedOwnerTableSchemaResultPrompt(
            context,
            effectiveTaskRequest,
            schemaCatalog,
            allSchemaCandidates.Count,
            schemaMatches)
        End If

        _callbacks.CaptureSchemaLookupWorkingContext.Invoke(
        context,
        schemaCatalog,
        schemaMatches,
        requiredLookupTerms,
        effectiveTaskRequest,
        allSchemaCandidates.Count)
        Return _callbacks.BuildSchemaLookupResultPrompt(
        context,
        effectiveTaskRequest,
        schemaCatalog,
        allSchemaCandidates.Count,
        schemaMatches)
    End Function

    ''' <summary>
    ''' True when the text mentions an object word or a preposition such as in, from or within, also
    ''' mentions fields, columns, descriptions, metadata or inventory, and does not filter to a
    ''' specific field set. Example: "list the columns in the orders table" gives True; "list
    ''' columns in orders that contain amount" gives False.
    ''' </summary>
    Private Shared Function RequestsCompleteSchemaObjectFieldListing(value As String) As Boolean
        Dim requestText As String = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(requestText) Then
            Return False
        End If

        Dim requestsMultipleObjects As Boolean =
        Regex.IsMatch(requestText, "\b(?:tables?|views?|objects?|sources?|datasets?)\b", RegexOptions.IgnoreCase) OrElse
        Regex.IsMatch(requestText, "\b(?:inside(?:\s+of)?|within|from|in|on)\b", RegexOptions.IgnoreCase)
        Dim requestsFieldMetadata As Boolean =
        Regex.IsMatch(requestText, "\b(?:fields?|columns?|descriptions?|metadata|inventory)\b", RegexOptions.IgnoreCase)

        Return requestsMultipleObjects AndAlso
           requestsFieldMetadata AndAlso
           Not RequestFiltersSpecificFieldSet(requestText)
    End Function

    ''' <summary>
    ''' Requires a field-like word first. It then detects filtering either through verbs such as
    ''' contain, matching, named or called, or through "have/has/having &lt;word&gt; [related]
    ''' fields/columns" where the word is not a generic one like all, the or every. Example: "tables
    ''' having customer related fields" is a filter; "tables that have all columns" is not.
    ''' </summary>
    Private Shared Function RequestFiltersSpecificFieldSet(value As String) As Boolean
        Dim requestText As String = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(requestText) Then
            Return False
        End If

        If Not Regex.IsMatch(requestText, "\b(?:fields?|columns?|descriptions?|metadata|names?)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        If Regex.IsMatch(requestText, "\b(?:that|which|where|whose)?\s*(?:contain|contains|containing|match|matches|matching|include|includes|including|mention|mentions|mentioned|named|called)\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        Return Regex.IsMatch(requestText, "\b(?:have|has|having)\s+(?!(?:all|any|available|complete|current|each|entire|every|existing|full|get|give|list|me|one|prior|previous|pull|schema|show|table|the|these|those|their|what|which|whose)\b)[A-Za-z][A-Za-z0-9_-]*(?:\s+related)?\s+(?:fields?|columns?)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Keeps only the meaningful terms when at least one exists. When every term is generic, such
    ''' as tables or all, it derives required table_name terms from the first earlier source that
    ''' has non-generic tokens. If none is found, the non-null generic terms are returned unchanged.
    ''' </summary>
    Friend Shared Function NormalizeTableNameLookupTerms(context As ReportBuilderRequestContext,
                                                        effectiveTaskRequest As String,
                                                        retrievalPlan As SchemaLookupRetrievalPlanPayload,
                                                        lookupTerms As List(Of SchemaLookupTerm)) As List(Of SchemaLookupTerm)
        ' A null list is treated as empty, and null terms are dropped before classification.
        Dim fallbackTerms As List(Of SchemaLookupTerm) = If(lookupTerms, New List(Of SchemaLookupTerm)())
        Dim normalizedTerms As List(Of SchemaLookupTerm) = fallbackTerms _
        .Where(Function(term As SchemaLookupTerm) term IsNot Nothing) _
        .ToList()
        Dim meaningfulTerms As List(Of SchemaLookupTerm) = normalizedTerms _
        .Where(Function(term As SchemaLookupTerm) Not IsGenericTableNameLookupTerm(term)) _
        .ToList()
        If meaningfulTerms.Count > 0 Then
            Return meaningfulTerms
        End If

        Dim priorFocusTokens As List(Of String) = ExtractPriorSchemaLookupFocusTokens(context, effectiveTaskRequest, retrievalPlan)
        If priorFocusTokens.Count = 0 Then
            Return normalizedTerms
        End If

        ' Each focus token becomes its own required term, matched against table names, with itself
        ' as its only variant.
        Return priorFocusTokens _
        .Select(Function(token As String) New SchemaLookupTerm With {
            .Term = token,
            .Variants = New List(Of String) From {token},
            .MatchScope = "table_name",
            .Required = True
        }) _
        .ToList()
    End Function

    Private Shared Function ExtractPriorSchemaLookupFocusTokens(context As ReportBuilderRequestContext,
                                                               effectiveTaskRequest As String,
                                                               retrievalPlan As SchemaLookupRetrievalPlanPayload) As List(Of String)
        ' Sources are tried in this order: the plan summary comes before the prior conversation,
        ' and the current request comes last.
        Dim sourceValues As List(Of String) = New List(Of String) From {
        If(retrievalPlan?.summary, ""),
        If(context?.PriorSubstantiveUserMessage, ""),
        If(context?.PriorAssistantMessage, ""),
        If(context?.EffectiveUserRequest, ""),
        If(effectiveTaskRequest, "")
    }
        Dim result As New List(Of String)()
        For Each sourceValue In sourceValues
            For Each token In ReportBuilderSchemaLookupMatchingService.ExtractSchemaLookupTokens(sourceValue)
                Dim normalizedToken As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(token)
                If Not IsGenericTableNameLookupToken(normalizedToken) AndAlso
                   Not result.Contains(normalizedToken, StringComparer.OrdinalIgnoreCase) Then
                    result.Add(normalizedToken)
                End If
            Next

            ' Stops at the first source that yields any usable token, so later sources never add
            ' to an earlier source's tokens.
            If result.Count > 0 Then
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' A null term, or one whose term and variants are all blank, counts as generic; otherwise the
    ''' term is generic only when every one of its values is.
    ''' </summary>
    Private Shared Function IsGenericTableNameLookupTerm(term As SchemaLookupTerm) As Boolean
        If term Is Nothing Then
            Return True
        End If

        Dim candidateValues As New List(Of String)
        If Not String.IsNullOrWhiteSpace(term.Term) Then
            candidateValues.Add(term.Term)
        End If
        For Each [variant] In If(term.Variants, New List(Of String)())
            If Not String.IsNullOrWhiteSpace([variant]) Then
                candidateValues.Add([variant])
            End If
        Next

        Return candidateValues.Count = 0 OrElse
           candidateValues.All(Function(value As String)
                                   Return IsGenericTableNameLookupToken(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value))
                               End Function)
    End Function

    ''' <summary>
    ''' Tokens shorter than three characters are generic. The Select Case list covers scope words,
    ''' schema nouns and request verbs, and under Option Compare Text its comparisons ignore case.
    ''' Any other token defers to the matching service's stop-word check.
    ''' </summary>
    Private Shared Function IsGenericTableNameLookupToken(value As String) As Boolean
        Dim token As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If token.Length < 3 Then
            Return True
        End If

        Select Case token
            Case "ALL", "ANY", "CHECK", "WHOLE", "FULL", "ENTIRE", "COMPLETE", "EVERY",
                "EVERYTHING", "ANYTHING", "ANYWHERE", "SCHEMA", "DATABASE", "DATAMODEL",
                "DATA", "MODEL", "METADATA", "CATALOG", "TABLE", "TABLES", "VIEW",
                "VIEWS", "OBJECT", "OBJECTS", "SOURCE", "SOURCES", "ALLOBJECTS",
                "ALLTABLES", "ALLVIEWS", "ALLSOURCES", "ENTIRESCHEMA", "FULLSCHEMA",
                "FIELD", "FIELDS", "COLUMN", "COLUMNS", "ATTRIBUTE", "ATTRIBUTES",
                "NAME", "NAMES", "ALLFIELDS", "ALLCOLUMNS", "ALLATTRIBUTES",
                "CONTAIN", "CONTAINS", "CONTAINING", "MATCH", "MATCHES", "MATCHING",
                "INCLUDE", "INCLUDES", "INCLUDING", "FIND", "LIST", "SHOW", "GET",
                "RETURN", "PULL", "TERM", "TERMS", "REQUEST", "LATEST", "PRIOR",
                "PREVIOUS", "CURRENT", "LIVE", "ASK", "ASKS", "ASKING", "LOOK",
                "LOOKUP", "SEARCH", "SEARCHES", "SEARCHING"
                Return True
        End Select

        Return ReportBuilderSchemaLookupMatchingService.IsSchemaLookupStopWord(token)
    End Function

    ''' <summary>
    ''' Updates querySchema in place: Catalog, Prompt, PromptCharacterCount and ForcedTableMatches.
    ''' A null input becomes a new empty result, so the caller always gets an instance back.
    ''' Cancellation is rethrown. Other exceptions are logged and the partly updated result is returned.
    ''' </summary>
    Friend Async Function AugmentCurrentSqlRevisionSchemaContextAsync(context As ReportBuilderRequestContext,
                                                                    schemaService As ReportBuilderSchemaContextService,
                                                                    querySchema As ReportBuilderSchemaContextResult,
                                                                    effectiveTaskRequest As String,
                                                                    cancellationToken As System.Threading.CancellationToken) As Task(Of ReportBuilderSchemaContextResult)
        ' A null input is replaced so that every exit below, the error path included, has a result
        ' to return.
        If querySchema Is Nothing Then
            querySchema = New ReportBuilderSchemaContextResult()
        End If

        ' Nothing is searched unless the callback reports that the current SQL revision has
        ' missing fields to look up for this request.
        If Not _callbacks.ShouldSearchCurrentSqlRevisionMissingFields(context, effectiveTaskRequest) Then
            Return querySchema
        End If

        Try
            Dim schemaCatalog As ReportBuilderSchemaCatalog = querySchema.Catalog
            ' The catalog is loaded only when the schema result lacks one, and it is stored back
            ' on the result so later uses of that result do not rebuild it.
            If schemaCatalog Is Nothing AndAlso Not schemaService Is Nothing AndAlso
           Not String.IsNullOrWhiteSpace(context?.ConnectionName) Then
                schemaCatalog = Await schemaService.BuildCatalogAsync(
                context.ConnectionName,
                cancellationToken,
                False,
                Nothing).ConfigureAwait(False)
                querySchema.Catalog = schemaCatalog
            End If

            ' Each early exit is still logged with a reason, catalog_unavailable or
            ' no_lookup_terms, and returns the schema unchanged.
            If schemaCatalog Is Nothing OrElse
               schemaCatalog.Tables Is Nothing OrElse
               schemaCatalog.Tables.Count = 0 Then
                _callbacks.LogCurrentSqlRevisionSchemaSearch.Invoke(
                context,
                effectiveTaskRequest,
                Nothing,
                New List(Of SchemaLookupTerm)(),
                New List(Of SchemaLookupResolvedMatch)(),
                New List(Of SchemaLookupResolvedMatch)(),
                "catalog_unavailable")
                Return querySchema
            End If

            Dim allSchemaCandidates As List(Of SchemaLookupCandidate) = _callbacks.BuildSchemaLookupCandidates(schemaCatalog)
            If allSchemaCandidates.Count = 0 Then
                _callbacks.LogCurrentSqlRevisionSchemaSearch.Invoke(
                context,
                effectiveTaskRequest,
                schemaCatalog,
                New List(Of SchemaLookupTerm)(),
                New List(Of SchemaLookupResolvedMatch)(),
                New List(Of SchemaLookupResolvedMatch)(),
                "catalog_unavailable")
                Return querySchema
            End If

            ' Terms come from a request built around the current SQL revision, not from the raw
            ' task request, and no explicit table names are passed.
            Dim fieldLookupRequest As String =
            _callbacks.BuildCurrentSqlRevisionFieldLookupRequest(context, effectiveTaskRequest)
            Dim requiredLookupTerms As List(Of SchemaLookupTerm) =
            Await _callbacks.BuildSchemaLookupTermsAsync(
                context,
                fieldLookupRequest,
                New List(Of String)(),
                cancellationToken).ConfigureAwait(False)
            If requiredLookupTerms Is Nothing OrElse requiredLookupTerms.Count = 0 Then
                _callbacks.LogCurrentSqlRevisionSchemaSearch.Invoke(
                context,
                effectiveTaskRequest,
                schemaCatalog,
                New List(Of SchemaLookupTerm)(),
                New List(Of SchemaLookupResolvedMatch)(),
                New List(Of SchemaLookupResolvedMatch)(),
                "no_lookup_terms")
                Return querySchema
            End If

            Dim resolvedMatches As List(Of SchemaLookupResolvedMatch) =
            _callbacks.ResolveProtectedSchemaFieldMatches(
            context,
            schemaCatalog,
            allSchemaCandidates,
            requiredLookupTerms,
            fieldLookupRequest)
            ' Matches are filtered by the callback against the existing prompt and the current
            ' SQL, sorted as on the scoring path, and capped at _maxFinalMatches. Example: eight
            ' resolved matches, six of which pass the filter, with a cap of five keep the five
            ' highest-confidence ones. Both the resolved and the final lists are logged.
            Dim finalMatches As List(Of SchemaLookupResolvedMatch) = resolvedMatches _
            .Where(Function(item As SchemaLookupResolvedMatch) _callbacks.ShouldAppendCurrentSqlRevisionSchemaMatch(
                item,
                querySchema.Prompt,
                _callbacks.ResolveCurrentSqlForModification(context))) _
            .OrderByDescending(Function(match As SchemaLookupResolvedMatch) match.Confidence) _
            .ThenBy(Function(match As SchemaLookupResolvedMatch) match.Candidate.TableName, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(match As SchemaLookupResolvedMatch) match.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase) _
            .Take(_maxFinalMatches) _
            .ToList()

            _callbacks.LogCurrentSqlRevisionSchemaSearch.Invoke(
            context,
            effectiveTaskRequest,
            schemaCatalog,
            requiredLookupTerms,
            resolvedMatches,
            finalMatches,
            "completed")

            If finalMatches.Count = 0 Then
                Return querySchema
            End If
            ' The final matches are captured in the working context before the prompt is built
            ' from them.
            _callbacks.CaptureSchemaLookupWorkingContext.Invoke(
            context,
            schemaCatalog,
            finalMatches,
            requiredLookupTerms,
            fieldLookupRequest,
            allSchemaCandidates.Count)

            Dim supplementalPrompt As String = _callbacks.BuildSchemaLookupResultPrompt(
            context,
            fieldLookupRequest,
            schemaCatalog,
            allSchemaCandidates.Count,
            finalMatches)
            ' The supplemental section is appended under its own heading with CRLF separators, and
            ' PromptCharacterCount is recomputed so it stays equal to the prompt length.
            If Not String.IsNullOrWhiteSpace(supplementalPrompt) Then
                querySchema.Prompt = String.Join(
                vbCrLf,
                {
                    (If(querySchema.Prompt, "")).Trim(),
                    "",
                    "Supplemental full-catalog schema lookup for current SQL revision:",
                    supplementalPrompt.Trim()
                }).Trim()
                querySchema.PromptCharacterCount = querySchema.Prompt.Length
                ' Each distinct table behind a final match is added to ForcedTableMatches unless
                ' it is already there, ignoring case.
                For Each supplementalTable In finalMatches _
                .Select(Function(match As SchemaLookupResolvedMatch) If(match?.Candidate?.TableName, "")) _
                .Where(Function(value As String) Not String.IsNullOrWhiteSpace(value)) _
                .Distinct(StringComparer.OrdinalIgnoreCase)
                    If Not querySchema.ForcedTableMatches.Contains(supplementalTable, StringComparer.OrdinalIgnoreCase) Then
                        querySchema.ForcedTableMatches.Add(supplementalTable)
                    End If
                Next
            End If
        Catch exception As OperationCanceledException When cancellationToken.IsCancellationRequested
            Throw
        Catch exception As Exception
            ' Other failures are logged, and the result keeps whatever was set before the failure,
            ' such as a freshly loaded catalog.
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.current_sql_revision_schema_search_failed",
                New With {
                    .connectionName = If(context?.ConnectionName, ""),
                    .request = If(effectiveTaskRequest, ""),
                    .exceptionType = exception.GetType().FullName,
                    .exceptionMessage = exception.Message
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString)
        End Try

        Return querySchema
    End Function

    ''' <summary>
    ''' Collects validation results. Outcome stays skipped unless ValidateCurrentOutputDecisions
    ''' reaches its checks, and then becomes passed or failed.
    ''' </summary>
    Private NotInheritable Class CurrentOutputDecisionValidationResult
        Public Property Outcome As String = "skipped"
        Public Property ReferencedOutputs As New List(Of String)()
        Public Property Issues As New List(Of String)()
    End Class

End Class
