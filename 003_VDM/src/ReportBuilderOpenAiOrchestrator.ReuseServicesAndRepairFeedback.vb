' Builds the helper services and hook records that the report builder orchestrator hands to its
' collaborators. Each one is filled with lambdas that forward to the orchestrator's own shared
' functions, so the services reuse that logic through delegates rather than holding a reference to
' the orchestrator. The file also builds the prompt text for repairing SQL the user rejected, and
' forwards runtime repair feedback decisions to other components. It also fills in any missing
' parts of a request's working context and refreshes its current SQL snapshot.
Option Strict On
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Each callback property forwards to the shared function of the same name. Every new instance
    ''' shares the same underlying logic, and no state is captured beyond the arguments each lambda
    ''' receives.
    ''' </summary>
    Private Shared Function CreateDirectKnowledgeReuseSelectionService() As ReportBuilderDirectKnowledgeReuseSelectionService
        Return New ReportBuilderDirectKnowledgeReuseSelectionService(New ReportBuilderDirectKnowledgeReuseSelectionCallbacks() With {
            .BuildEffectiveTaskRequest = Function(ctx As ReportBuilderRequestContext) BuildEffectiveTaskRequest(ctx),
            .BuildFocusedRequestOverlapText = Function(ctx As ReportBuilderRequestContext) BuildFocusedRequestOverlapText(ctx),
            .BuildKnowledgeContextPolicy = Function(stageName As String) BuildKnowledgeContextPolicy(stageName),
            .EnsureKnowledgeSelection = Function(ctx As ReportBuilderRequestContext) EnsureKnowledgeSelection(ctx),
            .ExtractKnowledgeFieldTokens = Function(text As String) ExtractKnowledgeFieldTokens(text),
            .ExtractVdmParameterPlaceholders = Function(sql As String) ExtractVdmParameterPlaceholders(sql),
            .IsExampleReportRelevantToStage = Function(item As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport),
                                                       ctx As ReportBuilderRequestContext,
                                                       policy As KnowledgeContextPolicy) IsExampleReportRelevantToStage(item, ctx, policy),
            .ResolveCurrentSqlForModification = Function(ctx As ReportBuilderRequestContext) ResolveCurrentSqlForModification(ctx),
            .ShouldSuppressExamplesForCurrentSqlRevision = Function(ctx As ReportBuilderRequestContext, selection As KnowledgeRetrievalSelection) ShouldSuppressExamplesForCurrentSqlRevision(ctx, selection)
        })
    End Function

    ''' <summary>
    ''' Most callbacks here are queries, but MarkRetrievedSavedExampleRunParameterPrompt and
    ''' StoreApprovedUnboundedSql are Subs that change the request context. The service can
    ''' therefore record state on the context while deciding how to run an opened report.
    ''' </summary>
    Private Shared Function CreateOpenedReportRunService() As ReportBuilderOpenedReportRunService
        Return New ReportBuilderOpenedReportRunService(New ReportBuilderOpenedReportRunCallbacks() With {
            .LooksLikeReadOnlySql = Function(sql As String) LooksLikeReadOnlySql(sql),
            .ResolvePendingUnboundedRunSql = Function(ctx As ReportBuilderRequestContext) ResolvePendingUnboundedRunSql(ctx),
            .ResolveLastAppliedConversationSql = Function(ctx As ReportBuilderRequestContext) ResolveLastAppliedConversationSql(ctx),
            .IsLastRetrievedSavedExampleSql = Function(ctx As ReportBuilderRequestContext, sql As String) IsLastRetrievedSavedExampleSql(ctx, sql),
            .ApplySuppliedVdmParameterValues = Function(ctx As ReportBuilderRequestContext, sql As String) ApplySuppliedVdmParameterValues(ctx, sql),
            .ExtractVdmParameterPlaceholders = Function(sql As String) ExtractVdmParameterPlaceholders(sql),
            .MarkRetrievedSavedExampleRunParameterPrompt = Sub(ctx As ReportBuilderRequestContext) MarkRetrievedSavedExampleRunParameterPrompt(ctx),
            .BuildVdmParameterValueRequest = Function(parameters As IReadOnlyList(Of String), actionText As String) BuildVdmParameterValueRequest(parameters, actionText),
            .NormalizeSummary = Function(primary As String, fallback As String) NormalizeSummary(primary, fallback),
            .StoreApprovedUnboundedSql = Sub(ctx As ReportBuilderRequestContext, sql As String) StoreApprovedUnboundedSql(ctx, sql),
            .BuildEffectiveTaskRequest = Function(ctx As ReportBuilderRequestContext) BuildEffectiveTaskRequest(ctx),
            .BuildContractResponse = Function(payload As ReportBuilderAssistantPayload,
                                              responseId As String,
                                              ctx As ReportBuilderRequestContext) BuildContractResponse(payload, responseId, ctx)
        })
    End Function

    ''' <summary>
    ''' Only the narrow-path check and prompt trimming are exposed to this service, so it cannot
    ''' reach the rest of the orchestrator's SQL helpers.
    ''' </summary>
    Private Shared Function CreateCurrentSqlRevisionSchemaService() As ReportBuilderCurrentSqlRevisionSchemaService
        Return New ReportBuilderCurrentSqlRevisionSchemaService(New ReportBuilderCurrentSqlRevisionSchemaCallbacks() With {
            .ShouldUseNarrowCurrentSqlRevisionPath = Function(ctx As ReportBuilderRequestContext) ShouldUseNarrowCurrentSqlRevisionPath(ctx),
            .TrimForPrompt = Function(value As String, maxCharacters As Integer) TrimForPrompt(value, maxCharacters)
        })
    End Function

    ''' <summary>
    ''' The callbacks give the renderer the top-level SQL parsers it needs to describe an example
    ''' query. The two trailing constructor arguments are passed as Integer.MaxValue, the largest
    ''' Integer value.
    ''' </summary>
    Private Shared Function CreateExampleContextRenderingService() As ReportBuilderExampleContextRenderingService
        Return New ReportBuilderExampleContextRenderingService(New ReportBuilderExampleContextRenderingCallbacks() With {
            .ExtractSqlProjections = Function(sql As String) ExtractSqlProjections(sql),
            .ExtractTopLevelSqlTableSequence = Function(sql As String) ExtractTopLevelSqlTableSequence(sql),
            .ExtractTopLevelJoinPredicates = Function(sql As String) ExtractTopLevelJoinPredicates(sql),
            .ExtractTopLevelWhereClause = Function(sql As String) ExtractTopLevelWhereClause(sql),
            .ExtractTopLevelOrderByClause = Function(sql As String) ExtractTopLevelOrderByClause(sql),
            .BuildSqlPreview = Function(sql As String, maxCharacters As Integer) BuildSqlPreview(sql, maxCharacters),
            .TrimForPrompt = Function(value As String, maxCharacters As Integer) TrimForPrompt(value, maxCharacters)
        }, Integer.MaxValue, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' The successful-query renderer needs only projection extraction from the orchestrator.
    ''' </summary>
    Private Shared Function CreateSuccessfulQueryContextRenderingService() As ReportBuilderSuccessfulQueryContextRenderingService
        Return New ReportBuilderSuccessfulQueryContextRenderingService(New ReportBuilderSuccessfulQueryContextRenderingCallbacks() With {
            .ExtractSqlProjections = Function(sql As String) ExtractSqlProjections(sql)
        })
    End Function

    ''' <summary>
    ''' The hooks are given to the request context builder. HasCurrentSql is composed inline: it
    ''' resolves the SQL currently being modified and counts it as present only when that SQL passes
    ''' LooksLikeReadOnlySql.
    ''' </summary>
    Private Shared Function BuildRequestContextBuilderHooks() As ReportBuilderRequestContextBuilderHooks
        Return New ReportBuilderRequestContextBuilderHooks() With {
            .ShouldSuppressRuntimeRepairFeedback = Function(context As ReportBuilderRequestContext,
                                                            feedback As String,
                                                            builderContext As BuilderChatContext) ShouldSuppressRuntimeRepairFeedback(context, feedback, builderContext),
            .ShouldTreatUserMessageAsRuntimeRepairFeedback = Function(context As ReportBuilderRequestContext,
                                                                      message As String,
                                                                      builderContext As BuilderChatContext) ShouldTreatUserMessageAsRuntimeRepairFeedback(context, message, builderContext),
            .BuildRejectedSqlCorrectionFeedback = Function(builderContext As BuilderChatContext,
                                                           userCorrection As String) BuildRejectedSqlCorrectionFeedback(builderContext, userCorrection),
            .ClearPendingRejectedSqlCorrection = Sub(builderContext As BuilderChatContext) ClearPendingRejectedSqlCorrection(builderContext),
            .RestoreIntentRouting = Sub(context As ReportBuilderRequestContext, builderContext As BuilderChatContext) RestoreIntentRouting(context, builderContext),
            .EnsureWorkingContext = Sub(context As ReportBuilderRequestContext) EnsureWorkingContext(context),
            .HasCurrentSql = Function(context As ReportBuilderRequestContext) LooksLikeReadOnlySql(ResolveCurrentSqlForModification(context))
        }
    End Function

    Private Shared Function ShouldSuppressRuntimeRepairFeedback(context As ReportBuilderRequestContext,
                                                                feedback As String,
                                                                builderContext As BuilderChatContext) As Boolean
        ' All of the suppression decision is delegated to the RuntimeRepairFeedback member; this
        ' wrapper only matches the hook signature.
        Return RuntimeRepairFeedback.ShouldSuppressRuntimeRepairFeedback(context, feedback, builderContext)
    End Function

    ''' <summary>
    ''' This returns False for every input, so the hook wired above never treats a user message as
    ''' runtime repair feedback.
    ''' </summary>
    Friend Shared Function ShouldTreatUserMessageAsRuntimeRepairFeedback(context As ReportBuilderRequestContext,
                                                                         message As String,
                                                                         builderContext As BuilderChatContext) As Boolean
        Return False
    End Function

    Friend Shared Function IsRuntimeConnectionStateExecutionFeedback(feedback As String) As Boolean
        ' This forwards to the runtime repair feedback service so that callers in this class can
        ' use the check without naming that service.
        Return ReportBuilderRuntimeRepairFeedbackService.IsRuntimeConnectionStateExecutionFeedback(feedback)
    End Function

    Private Shared Function ShouldContinueAfterSuppressedRuntimeFeedback(context As ReportBuilderRequestContext) As Boolean
        ' This wraps the RuntimeRepairFeedback decision on whether processing goes on after
        ' feedback was suppressed.
        Return RuntimeRepairFeedback.ShouldContinueAfterSuppressedFeedback(context)
    End Function

    ''' <summary>
    ''' The repair prompt is assembled from the pending correction fields stored on the builder
    ''' context. Sections are separated by blank lines and joined with CrLf.
    ''' </summary>
    Private Shared Function BuildRejectedSqlCorrectionFeedback(builderContext As BuilderChatContext,
                                                               userCorrection As String) As String
        If builderContext Is Nothing Then
            ' Without a builder context there is nothing to describe, so only the trimmed
            ' correction text is returned. A Nothing correction becomes an empty string.
            Return (If(userCorrection, "")).Trim()
        End If

        ' Most labeled values go through NormalizeSummary with a fallback message for the case
        ' where the captured value is missing. The rejected SQL is only null-coalesced and
        ' trimmed, so a missing SQL leaves an empty fenced sql block. The row count is
        ' interpolated as is. The final Trim removes whitespace left at either end of the joined
        ' text.
        Return String.Join(ControlChars.CrLf, {
            "The user clicked thumbs down on the latest validated ReportBuilder SQL and supplied correction feedback. Repair that rejected SQL for this one turn.",
            "",
            "Original user request:",
            NormalizeSummary(builderContext.PendingCorrectionOriginalRequest, "No original request was captured."),
            "",
            "User correction:",
            NormalizeSummary(userCorrection, "No correction text was supplied."),
            "",
            "Rejected SQL validation state:",
            NormalizeSummary(builderContext.PendingCorrectionValidationState, "unknown"),
            "",
            $"Rejected SQL result row count: {builderContext.PendingCorrectionResultRowCount}",
            "",
            "Rejected SQL:",
            "```sql",
            (If(builderContext.PendingCorrectionRejectedSql, "")).Trim(),
            "```",
            "",
            "Original builder explanation:",
            NormalizeSummary(builderContext.PendingCorrectionBuilderExplanation, "No builder explanation was captured.")
        }).Trim()
    End Function

    ''' <summary>
    ''' The context parameter is optional because the hook wired above passes only the builder
    ''' context, so in that path the lifecycle service receives Nothing for it. The literal string
    ''' is passed along as the reason for the clear.
    ''' </summary>
    Private Shared Sub ClearPendingRejectedSqlCorrection(builderContext As BuilderChatContext,
                                                         Optional context As ReportBuilderRequestContext = Nothing)
        ReportBuilderStateLifecycleService.ClearPendingRejectedSqlCorrection(context,
                                                                             builderContext,
                                                                             "clear_rejected_sql_correction")
    End Sub

    ''' <summary>
    ''' A Nothing context returns at once with no effect. Otherwise every missing sub-object and
    ''' list is created and existing ones are kept, so later code can read these members without
    ''' null checks.
    ''' </summary>
    Private Shared Sub EnsureWorkingContext(context As ReportBuilderRequestContext)
        If context Is Nothing Then
            Return
        End If

        If context.WorkingContext Is Nothing Then
            context.WorkingContext = New ReportBuilderWorkingContext()
        End If

        If context.WorkingContext.CurrentSqlState Is Nothing Then
            context.WorkingContext.CurrentSqlState = New ReportBuilderCurrentSqlState()
        End If

        If context.WorkingContext.ActiveQueryArtifact Is Nothing Then
            context.WorkingContext.ActiveQueryArtifact = New ReportBuilderActiveQueryArtifact()
        End If

        If context.WorkingContext.ValidationEvidence Is Nothing Then
            context.WorkingContext.ValidationEvidence = New ReportBuilderValidationEvidence()
        End If

        If context.WorkingContext.ResolvedSchemaMappings Is Nothing Then
            context.WorkingContext.ResolvedSchemaMappings = New List(Of ReportBuilderResolvedSchemaMapping)()
        End If

        If context.WorkingContext.ResolvedTableScope Is Nothing Then
            context.WorkingContext.ResolvedTableScope = New List(Of ReportBuilderResolvedTableScope)()
        End If

        If context.WorkingContext.LastSchemaResultSet Is Nothing Then
            context.WorkingContext.LastSchemaResultSet = New ReportBuilderSchemaResultSet()
        End If

        ' This check must come after LastSchemaResultSet is ensured. An existing result set whose
        ' Columns is Nothing would otherwise stay that way, and a newly created one would be
        ' dereferenced before it exists.
        If context.WorkingContext.LastSchemaResultSet.Columns Is Nothing Then
            context.WorkingContext.LastSchemaResultSet.Columns = New List(Of ReportBuilderSchemaResultColumn)()
        End If

        If context.WorkingContext.UnresolvedRequirements Is Nothing Then
            context.WorkingContext.UnresolvedRequirements = New List(Of ReportBuilderUnresolvedRequirement)()
        End If

        If context.WorkingContext.UploadedFileExtracts Is Nothing Then
            context.WorkingContext.UploadedFileExtracts = New List(Of ReportBuilderUploadedFileExtract)()
        End If

        If context.WorkingContext.ExpectedOutputAliases Is Nothing Then
            context.WorkingContext.ExpectedOutputAliases = New List(Of String)()
        End If

        ' Unlike the steps above, the current SQL snapshot is overwritten on every call, even when
        ' CurrentSqlState already existed. Calling this again therefore refreshes it from the
        ' context.
        With context.WorkingContext.CurrentSqlState
            ' A Nothing opened-report SQL is stored as an empty string rather than as Nothing.
            .OpenedReportSql = (If(context.CurrentOpenedReportSql, "")).Trim()
            .LastGeneratedSql = ResolveExistingConversationSql(context)
            ' The SQL is resolved once, so tables and projections are both derived from the same
            ' text.
            Dim currentSql = ResolveCurrentSqlForModification(context)
            .CurrentQueryTables = ExtractSqlTableSequence(currentSql)
            ' For each projection the alias is preferred and the expression is used when the alias
            ' is blank. Blank results are dropped, duplicates are removed case-insensitively
            ' keeping the first, and the list is cut at 80 entries. For example, projections with
            ' aliases "Total", "" (expression "a.Id") and "total" give ["Total", "a.Id"].
            .CurrentQueryProjections = ExtractSqlProjections(currentSql).
                Select(Function(item)
                           Dim alias_ = (If(item.AliasName, "")).Trim()
                           If Not String.IsNullOrWhiteSpace(alias_) Then
                               Return alias_
                           End If

                           Return (If(item.Expression, "")).Trim()
                       End Function).
                Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                Take(80).
                ToList()
            ' The timestamp is set in UTC after the snapshot fields are filled, so it marks when
            ' this refresh finished.
            .UpdatedAtUtc = DateTime.UtcNow
        End With
    End Sub

End Class
