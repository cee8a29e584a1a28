' Turns a report-builder request into schema lookup inputs: search terms, a retrieval plan, and a
' refinement answer over the previous schema result set. Each builder first tries structured Task
' Decision data when the simplified workflow is on and a handoff exists. Otherwise it calls an
' agent through InvokeAgentAsync, and it uses a fixed default when input is missing or the agent
' fails. Cancellation by the caller is rethrown, while other exceptions are logged and swallowed.
' The refinement path reuses BuildSchemaLookupTermsAsync and then matches the resulting terms
' against the columns of the last result set.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Threading
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils.Extensions
Imports DevExpress.Utils.Html
Imports DevExpress.XtraPivotGrid
Imports System.Text.Json

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    Private Async Function BuildSchemaLookupTermsAsync(
        context As ReportBuilderRequestContext,
        requestText As String,
        plannedTables As List(Of String),
        cancellationToken As CancellationToken) As Task(Of List(Of SchemaLookupTerm))

        ' The fallback is built before any branch so that every exit path, including the catch,
        ' can return it. Each token becomes a non-required term whose only variant is itself, with
        ' scope "any".
        Dim fallbackTokens = ExtractSchemaLookupTokens(requestText)
        Dim fallback = fallbackTokens.
            Select(Function(token) New SchemaLookupTerm With {
                .Term = token,
                .Variants = New List(Of String) From {token},
                .MatchScope = "any",
                .Required = False
            }).
            ToList()

        ' This check runs before the null-context guard and makes no agent call. If it yields no
        ' structured terms, the token fallback is returned instead.
        If IsSimplifiedWorkflowEnabled() AndAlso HasStructuredTaskDecisionSchemaHandoff(context) Then
            Dim structuredTerms = BuildTaskDecisionSchemaLookupTerms(context, plannedTables)
            Return If(structuredTerms.Count > 0, structuredTerms, fallback)
        End If

        If context Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) Then
            Return fallback
        End If

        Try
            ' The stage key takes the first 12 hex characters of the request text's SHA-256, so
            ' identical request text always produces the same key.
            Dim invocation = Await InvokeAgentAsync(Of SchemaLookupConceptPayload)(
                context.ChatId,
                "Schema Lookup Concept Agent",
                $"schema-lookup-concept-{ComputeSha256Hex(requestText).Substring(0, 12)}",
                ResolveStageModel("Schema Lookup Concept Agent"),
                BuildSchemaLookupConceptBootstrap(),
                BuildSchemaLookupConceptInput(context, requestText, plannedTables),
                BuildSchemaLookupConceptSchema(),
                cancellationToken,
                False,
                False).ConfigureAwait(False)

            Dim terms = ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupTerms(EnsurePayload(invocation.Payload))
            ' Broadening runs only when planned tables are supplied. The refinement path passes an
            ' empty list, so it always skips this step.
            If plannedTables IsNot Nothing AndAlso plannedTables.Count > 0 Then
                terms = ReportBuilderSchemaLookupMatchingService.BroadenUnresolvedPlannedTableLookupTerms(terms, plannedTables)
            End If
            ' An empty normalized list does not return here; control falls through to the token
            ' fallback, so an empty agent result never reaches the caller.
            If terms.Count > 0 Then
                Return terms
            End If
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            Throw
        Catch ex As Exception
            ' Any other exception is logged with the fallback tokens and then
            ' swallowed, so the caller still receives the fallback.
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.schema_lookup_concept_failed",
                New With {
                    .ConnectionName = context.ConnectionName,
                    .Message = ex.Message,
                    .Tokens = fallbackTokens
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End Try

        Return fallback

    End Function

    Private Async Function BuildSchemaResultSetRefinementRetrievalPlanAsync(
        context As ReportBuilderRequestContext,
        requestText As String,
        cancellationToken As CancellationToken) As Task(Of SchemaLookupRetrievalPlanPayload)

        ' A plan built for a bare schema slash command takes priority over both the structured
        ' path and the agent.
        Dim basePlan = TryBuildBareSchemaSlashCommandRetrievalPlan(context)
        If basePlan IsNot Nothing Then
            Return basePlan
        End If

        ' The default plan uses concept retrieval with columns and without relationships. It is
        ' returned on blank input or any non-cancellation failure.
        Dim fallbackPlan = New SchemaLookupRetrievalPlanPayload() With {
            .retrievalMode = "concept",
            .requestedResultKind = "mixed",
            .includeColumns = True,
            .includeRelationships = False,
            .summary = "Fallback schema retrieval plan."
        }

        If IsSimplifiedWorkflowEnabled() AndAlso HasStructuredTaskDecisionSchemaHandoff(context) Then
            ' Table names from the Task Decision and the declared evidence are merged, trimmed,
            ' and de-duplicated case-insensitively, then capped at 24. For example, "Orders", "
            ' orders " and "Customers" yield two names.
            Dim structuredTableNames = If(context?.TaskDecision?.schemaTableNames, New List(Of String)())
            Dim structuredEvidenceTables = If(context?.DeclaredEvidenceNeeds?.Tables, New List(Of String)())
            Dim structuredTableCandidates = structuredTableNames.
                Concat(structuredEvidenceTables).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                Select(Function(value) value.Trim()).
                Distinct(StringComparer.OrdinalIgnoreCase).
                Take(24).
                ToList()

            ' An explicit retrieval mode from the Task Decision wins. Otherwise the mode is
            ' "table_columns" when candidates exist and "concept" when none do. An unset column
            ' flag defaults to whether candidates exist. Relationships are included when the flag
            ' is True or when any non-blank join is declared.
            Return New SchemaLookupRetrievalPlanPayload() With {
                .retrievalMode = If(String.IsNullOrWhiteSpace(context?.TaskDecision?.schemaRetrievalMode), If(structuredTableCandidates.Count > 0, "table_columns", "concept"), context.TaskDecision.schemaRetrievalMode),
                .requestedResultKind = If(String.IsNullOrWhiteSpace(context?.TaskDecision?.schemaRequestedResultKind), "mixed", context.TaskDecision.schemaRequestedResultKind),
                .tableNames = structuredTableCandidates,
                .includeColumns = If(context?.TaskDecision?.schemaIncludeColumns, structuredTableCandidates.Count > 0),
                .includeRelationships = If(If(context?.TaskDecision?.schemaIncludeRelationships, False),
                                        True,
                                        (context?.DeclaredEvidenceNeeds?.Joins IsNot Nothing AndAlso context.DeclaredEvidenceNeeds.Joins.Any(Function(value) Not String.IsNullOrWhiteSpace(value)))),
                .columnSelectionMode = If(context?.TaskDecision?.schemaColumnSelectionMode, ""),
                .summary = "Schema retrieval is derived from the structured Task Decision evidence contract."
            }
        End If

        If context Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) Then
            Return fallbackPlan
        End If

        Try
            Dim invocation = Await InvokeAgentAsync(Of SchemaLookupRetrievalPlanPayload)(
                context.ChatId,
                "Schema Context Planner Agent",
                $"schema-context-plan-{ComputeSha256Hex(requestText).Substring(0, 12)}",
                ResolveStageModel("Schema Context Planner Agent"),
                BuildSchemaLookupRetrievalPlanBootstrap(),
                BuildSchemaLookupRetrievalPlanInput(context, requestText),
                BuildSchemaLookupRetrievalPlanSchema(),
                cancellationToken,
                False,
                False).ConfigureAwait(False)

            Dim payload = EnsurePayload(invocation.Payload)
            ' The payload is normalized in place against the request text before it is returned. A
            ' failure here is also caught and leads to the fallback plan.
            NormalizeSchemaLookupRetrievalPlan(payload, requestText)
            Return payload
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            Throw
        Catch ex As Exception
            ' The log records the mode of the plan that is returned instead.
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.schema_context_plan_failed",
                New With {
                    .ConnectionName = context.ConnectionName,
                    .Message = ex.Message,
                    .RetrievalMode = fallbackPlan.retrievalMode
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End Try

        Return fallbackPlan

    End Function

    ''' <summary>
    ''' An empty string means "not handled as a refinement" and is returned from every guard below.
    ''' </summary>
    Private Async Function TryBuildSchemaResultSetRefinementAnswerAsync(
        context As ReportBuilderRequestContext,
        cancellationToken As CancellationToken) As Task(Of String)

        If Not HasCompleteLastSchemaResultSet(context) Then
            Return String.Empty
        End If

        Dim refinementText = BuildSchemaResultSetRefinementRequestText(context)
        If String.IsNullOrWhiteSpace(refinementText) OrElse
           Not LooksLikeSchemaResultSetRefinementText(refinementText) Then
            Return String.Empty
        End If

        ' A follow-up that names a table other than the one in the last result set is left to
        ' other handlers.
        If SchemaResultRequestNamesDifferentExplicitTable(refinementText, context.WorkingContext.LastSchemaResultSet) Then
            Return String.Empty
        End If

        ' Passing an empty planned-table list means the agent terms are never broadened. When the
        ' agent fails, the tokens from the refinement text serve as the terms.
        Dim terms = Await BuildSchemaLookupTermsAsync(context, refinementText, New List(Of String)(), cancellationToken).ConfigureAwait(False)
        ' Refinement-specific normalization may discard every term, and in that case no answer is
        ' built.
        terms = NormalizeSchemaResultSetRefinementTerms(terms, refinementText)
        If terms.Count = 0 Then
            Return String.Empty
        End If

        Dim lastResultSet = context.WorkingContext.LastSchemaResultSet
        ' Columns are matched only within the previous result set; no new schema retrieval happens
        ' on this path.
        Dim matchedColumns = SchemaResultSetRefinement.BuildMatchedColumns(lastResultSet, terms)
        Return BuildSchemaResultSetRefinementAnswer(lastResultSet, matchedColumns, terms)

    End Function

End Class
