' Applies changes to the chat state held on a BuilderChatContext: the pending unbounded SQL
' awaiting confirmation, a pending planner clarification, the rejected-SQL correction fields,
' numbered saved-example and category lists, and the conversation task frame. Each Friend method
' that passes its guards checks presence with a matching Has predicate before and after mutating.
' It then hands both flags to Record, which logs the transition on the request context's trace.
' Clarification fields are mirrored onto the ReportBuilderRequestContext, and the two
' saved-example savers share a display kind and a version counter.
Option Strict On
Option Explicit On

Imports System
Imports System.Linq

Friend NotInheritable Class ReportBuilderStateLifecycleService

    ' This service centralizes ReportBuilder conversational/pending-state mutations.
    ' Turn-state lifecycle changes flow through this class with trace entries.
    Friend Shared Sub StorePendingUnboundedSql(context As ReportBuilderRequestContext,
                                               builderContext As BuilderChatContext,
                                               sql As String,
                                               explanation As String,
                                               reasonCode As String,
                                               normalizeSummary As Func(Of String, String, String))
        ' Nothing is stored without both contexts and non-blank SQL. The presence check runs
        ' before mutation so the trace shows whether an earlier pending query was replaced.
        If context Is Nothing OrElse builderContext Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then Return

        Dim hadStateBefore = HasPendingUnboundedSql(builderContext)
        builderContext.PendingUnboundedSql = sql.Trim()
        ' A blank explanation falls back to the fixed text unless a normalizeSummary delegate
        ' produces something else.
        builderContext.PendingUnboundedExplanation = Normalize(normalizeSummary,
                                                               explanation,
                                                               "Pending unfiltered query awaiting user confirmation.")
        ' Captures the user message, request revision and query action current when the SQL was
        ' held, reading a missing message or action as an empty string.
        builderContext.PendingUnboundedUserRequest = If(context.LatestUserMessage, "").Trim()
        builderContext.PendingUnboundedUserRequestRevision = builderContext.LatestUserRequestRevision
        builderContext.PendingUnboundedQueryAction = If(context.QueryAction, "").Trim()
        ' The pending SQL also becomes the last generated SQL and explanation, and
        ' ClearPendingUnboundedSql does not undo this.
        builderContext.LastGeneratedSql = builderContext.PendingUnboundedSql
        builderContext.LastGeneratedExplanation = builderContext.PendingUnboundedExplanation

        Record(context, "pending_unbounded_sql", "store", reasonCode, "Stored pending unbounded SQL awaiting user safety decision.", hadStateBefore, HasPendingUnboundedSql(builderContext))
    End Sub

    Friend Shared Sub ClearPendingUnboundedSql(context As ReportBuilderRequestContext,
                                               builderContext As BuilderChatContext,
                                               reasonCode As String)
        ' Only the chat context is required. With no request context the fields are still cleared,
        ' but no trace is written.
        If builderContext Is Nothing Then Return

        Dim hadStateBefore = HasPendingUnboundedSql(builderContext)
        builderContext.PendingUnboundedSql = ""
        builderContext.PendingUnboundedExplanation = ""
        builderContext.PendingUnboundedUserRequest = ""
        builderContext.PendingUnboundedUserRequestRevision = 0
        builderContext.PendingUnboundedQueryAction = ""

        Record(context, "pending_unbounded_sql", "clear", reasonCode, "Cleared pending unbounded SQL state.", hadStateBefore, HasPendingUnboundedSql(builderContext))
    End Sub

    Friend Shared Sub StorePendingQueryClarification(context As ReportBuilderRequestContext,
                                                     builderContext As BuilderChatContext,
                                                     question As String,
                                                     effectiveRequest As String,
                                                     queryAction As String,
                                                     plannerSummary As String,
                                                     reasonCode As String,
                                                     normalizeSummary As Func(Of String, String, String),
                                                     buildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String))
        If context Is Nothing OrElse builderContext Is Nothing OrElse String.IsNullOrWhiteSpace(question) Then Return

        Dim hadStateBefore = HasPendingQueryClarification(builderContext)
        ' A missing, blank or 'none' action in any casing becomes 'build_new', so a stored
        ' clarification always carries a non-blank action.
        Dim resolvedQueryAction = If(queryAction, "").Trim()
        If String.IsNullOrWhiteSpace(resolvedQueryAction) OrElse String.Equals(resolvedQueryAction, "none", StringComparison.OrdinalIgnoreCase) Then
            resolvedQueryAction = "build_new"
        End If

        builderContext.PendingQueryClarificationQuestion = question.Trim()
        Dim fallbackEffectiveRequest As String = ""
        ' The fallback is computed whenever the delegate is given, even if effectiveRequest is
        ' non-blank, and a Nothing result counts as empty.
        If buildEffectiveTaskRequest IsNot Nothing Then
            fallbackEffectiveRequest = If(buildEffectiveTaskRequest.Invoke(context), "")
        End If
        builderContext.PendingQueryClarificationEffectiveRequest = Normalize(normalizeSummary, effectiveRequest, fallbackEffectiveRequest)
        builderContext.PendingQueryClarificationAction = resolvedQueryAction
        builderContext.PendingQueryClarificationPlannerSummary = If(plannerSummary, "").Trim()
        ' This must follow the assignments above, since it copies the freshly stored chat-context
        ' fields onto the request context.
        ApplyPendingQueryClarificationToRequest(context, builderContext)

        Record(context, "pending_query_clarification", "store", reasonCode, "Stored pending planner clarification.", hadStateBefore, HasPendingQueryClarification(builderContext))
    End Sub

    Friend Shared Sub ClearPendingQueryClarification(context As ReportBuilderRequestContext,
                                                     builderContext As BuilderChatContext,
                                                     reasonCode As String)
        ' Without a chat context only the request-side copy is cleared, and no trace is recorded.
        If builderContext Is Nothing Then
            ClearPendingQueryClarificationOnRequest(context)
            Return
        End If

        Dim hadStateBefore = HasPendingQueryClarification(builderContext)
        builderContext.PendingQueryClarificationQuestion = ""
        builderContext.PendingQueryClarificationEffectiveRequest = ""
        builderContext.PendingQueryClarificationAction = ""
        builderContext.PendingQueryClarificationPlannerSummary = ""
        ClearPendingQueryClarificationOnRequest(context)

        Record(context, "pending_query_clarification", "clear", reasonCode, "Cleared pending planner clarification state.", hadStateBefore, HasPendingQueryClarification(builderContext))
    End Sub

    Friend Shared Sub ClearPendingRejectedSqlCorrection(context As ReportBuilderRequestContext,
                                                        builderContext As BuilderChatContext,
                                                        reasonCode As String)
        If builderContext Is Nothing Then Return

        ' Presence depends only on the rejected SQL text, and the other six correction fields are
        ' reset with it.
        Dim hadStateBefore = HasPendingRejectedSqlCorrection(builderContext)
        builderContext.PendingCorrectionRejectedSql = ""
        builderContext.PendingCorrectionOriginalRequest = ""
        builderContext.PendingCorrectionBuilderExplanation = ""
        builderContext.PendingCorrectionSqlSignature = ""
        builderContext.PendingCorrectionValidationState = ""
        builderContext.PendingCorrectionResultRowCount = 0
        builderContext.PendingCorrectionCreatedAtUtc = Nothing

        Record(context, "pending_rejected_sql_correction", "clear", reasonCode, "Cleared pending rejected SQL correction state.", hadStateBefore, HasPendingRejectedSqlCorrection(builderContext))
    End Sub

    Friend Shared Sub SaveLastSavedExampleReferences(context As ReportBuilderRequestContext,
                                                     builderContext As BuilderChatContext,
                                                     references As IEnumerable(Of ReportBuilderSavedExampleReference),
                                                     reasonCode As String)
        If context Is Nothing OrElse builderContext Is Nothing Then Return

        Dim hadStateBefore = HasSavedExampleReferences(builderContext)
        ' A Nothing sequence becomes an empty list, and entries without a non-blank Id are
        ' dropped.
        builderContext.LastSavedExampleReferences = (If(references, Enumerable.Empty(Of ReportBuilderSavedExampleReference)())). _
            Where(Function(reference) reference IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reference.Id)). _
            ToList()
        ' The category list is only made non-null, not emptied, so earlier categories remain
        ' alongside the new examples.
        If builderContext.LastSavedExampleCategoryReferences Is Nothing Then
            builderContext.LastSavedExampleCategoryReferences = New List(Of ReportBuilderSavedExampleCategoryReference)()
        End If
        ' The list just saved takes precedence: examples if any survive, else existing categories,
        ' else an empty kind. The category saver applies the reverse order.
        If HasSavedExampleReferences(builderContext) Then
            builderContext.LastSavedExampleDisplayKind = "examples"
        ElseIf HasSavedExampleCategoryReferences(builderContext) Then
            builderContext.LastSavedExampleDisplayKind = "categories"
        Else
            builderContext.LastSavedExampleDisplayKind = ""
        End If
        AdvanceSavedExampleDisplayVersion(context, builderContext)

        Record(context, "saved_example_references", "store", reasonCode, "Stored numbered saved-example references for follow-up selection.", hadStateBefore, HasSavedExampleReferences(builderContext))
    End Sub

    Friend Shared Sub SaveLastSavedExampleCategoryReferences(context As ReportBuilderRequestContext,
                                                             builderContext As BuilderChatContext,
                                                             references As IEnumerable(Of ReportBuilderSavedExampleCategoryReference),
                                                             reasonCode As String)
        If context Is Nothing OrElse builderContext Is Nothing Then Return

        Dim hadStateBefore = HasSavedExampleCategoryReferences(builderContext)
        ' A category is kept only if it has a label and at least one candidate with a non-blank
        ' Id. For example, a labeled category whose candidates all lack Ids is dropped.
        builderContext.LastSavedExampleCategoryReferences = (If(references, Enumerable.Empty(Of ReportBuilderSavedExampleCategoryReference)())). _
            Where(Function(reference) reference IsNot Nothing AndAlso
                      Not String.IsNullOrWhiteSpace(reference.Label) AndAlso
                      reference.CandidateReferences IsNot Nothing AndAlso
                      reference.CandidateReferences.Any(Function(candidateReference) candidateReference IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidateReference.Id))). _
            ToList()
        If HasSavedExampleCategoryReferences(builderContext) Then
            builderContext.LastSavedExampleDisplayKind = "categories"
        ElseIf HasSavedExampleReferences(builderContext) Then
            builderContext.LastSavedExampleDisplayKind = "examples"
        Else
            builderContext.LastSavedExampleDisplayKind = ""
        End If
        AdvanceSavedExampleDisplayVersion(context, builderContext)

        Record(context, "saved_example_category_references", "store", reasonCode, "Stored saved-example category references for follow-up selection.", hadStateBefore, HasSavedExampleCategoryReferences(builderContext))
    End Sub

    Private Shared Sub AdvanceSavedExampleDisplayVersion(context As ReportBuilderRequestContext,
                                                         builderContext As BuilderChatContext)
        If context Is Nothing OrElse builderContext Is Nothing Then Return

        ' Increments the counter, wrapping from Long.MaxValue to 1 instead of overflowing; 5
        ' becomes 6. The source revision comes from the turn envelope, or is 0 when there is none.
        builderContext.LastSavedExampleDisplayVersion = If(
            builderContext.LastSavedExampleDisplayVersion = Long.MaxValue,
            1L,
            builderContext.LastSavedExampleDisplayVersion + 1L)
        builderContext.LastSavedExampleDisplaySourceUserRequestRevision = If(context.TurnEnvelope Is Nothing, 0L, context.TurnEnvelope.UserRequestRevision)
    End Sub

    Friend Shared Sub UpdateConversationTaskFrame(context As ReportBuilderRequestContext,
                                                  builderContext As BuilderChatContext,
                                                  frame As ReportBuilderConversationTaskFrame,
                                                  reasonCode As String)
        If context Is Nothing OrElse builderContext Is Nothing OrElse frame Is Nothing Then Return

        Dim hadStateBefore = HasConversationTaskFrame(builderContext)
        ' The same frame is set on both contexts, so the chat state and the current request read
        ' identical values.
        builderContext.ConversationState = frame
        context.ConversationState = frame

        Record(context, "conversation_task_frame", "update", reasonCode, "Updated durable ReportBuilder conversation task frame.", hadStateBefore, HasConversationTaskFrame(builderContext))
    End Sub

    Private Shared Sub ApplyPendingQueryClarificationToRequest(context As ReportBuilderRequestContext,
                                                               builderContext As BuilderChatContext)
        If context Is Nothing OrElse builderContext Is Nothing Then Return

        ' Copies the four clarification fields as stored, so the request sees exactly what the
        ' chat context holds.
        context.PendingQueryClarificationQuestion = builderContext.PendingQueryClarificationQuestion
        context.PendingQueryClarificationEffectiveRequest = builderContext.PendingQueryClarificationEffectiveRequest
        context.PendingQueryClarificationAction = builderContext.PendingQueryClarificationAction
        context.PendingQueryClarificationPlannerSummary = builderContext.PendingQueryClarificationPlannerSummary
    End Sub

    Private Shared Sub ClearPendingQueryClarificationOnRequest(context As ReportBuilderRequestContext)
        If context Is Nothing Then Return

        context.PendingQueryClarificationQuestion = ""
        context.PendingQueryClarificationEffectiveRequest = ""
        context.PendingQueryClarificationAction = ""
        context.PendingQueryClarificationPlannerSummary = ""
    End Sub

    Private Shared Function HasPendingUnboundedSql(builderContext As BuilderChatContext) As Boolean
        Return builderContext IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(builderContext.PendingUnboundedSql)
    End Function

    Private Shared Function HasPendingQueryClarification(builderContext As BuilderChatContext) As Boolean
        Return builderContext IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(builderContext.PendingQueryClarificationQuestion)
    End Function

    Private Shared Function HasPendingRejectedSqlCorrection(builderContext As BuilderChatContext) As Boolean
        Return builderContext IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(builderContext.PendingCorrectionRejectedSql)
    End Function

    Private Shared Function HasSavedExampleReferences(builderContext As BuilderChatContext) As Boolean
        ' Checks content rather than list presence: a list holding only Nothing or Id-less entries
        ' counts as empty.
        Return builderContext IsNot Nothing AndAlso
            builderContext.LastSavedExampleReferences IsNot Nothing AndAlso
            builderContext.LastSavedExampleReferences.Any(Function(reference) reference IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reference.Id))
    End Function

    Private Shared Function HasSavedExampleCategoryReferences(builderContext As BuilderChatContext) As Boolean
        ' Only Label is checked, which every entry kept by SaveLastSavedExampleCategoryReferences
        ' has.
        Return builderContext IsNot Nothing AndAlso
            builderContext.LastSavedExampleCategoryReferences IsNot Nothing AndAlso
            builderContext.LastSavedExampleCategoryReferences.Any(Function(reference) reference IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reference.Label))
    End Function

    Private Shared Function HasConversationTaskFrame(builderContext As BuilderChatContext) As Boolean
        Dim frame = builderContext?.ConversationState
        ' A frame counts as present if any of objective, task summary, pending state id or last
        ' effective request is non-blank.
        Return frame IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(frame.ActiveObjective) OrElse
                                            Not String.IsNullOrWhiteSpace(frame.TaskSummary) OrElse
                                            Not String.IsNullOrWhiteSpace(frame.PendingStateId) OrElse
                                            Not String.IsNullOrWhiteSpace(frame.LastEffectiveUserRequest))
    End Function

    Private Shared Function Normalize(normalizeSummary As Func(Of String, String, String),
                                      value As String,
                                      fallback As String) As String
        ' Without a delegate, the trimmed value is used unless blank; otherwise the trimmed
        ' fallback is used, with Nothing read as empty. For example, value '  ' and fallback ' X '
        ' give 'X'. With a delegate, both raw arguments are passed and its result is returned
        ' unchanged.
        If normalizeSummary Is Nothing Then
            Dim cleaned = If(value, "").Trim()
            Return If(String.IsNullOrWhiteSpace(cleaned), If(fallback, "").Trim(), cleaned)
        End If

        Return normalizeSummary(value, fallback)
    End Function

    Private Shared Sub Record(context As ReportBuilderRequestContext,
                              stateArea As String,
                              action As String,
                              reasonCode As String,
                              summary As String,
                              hadStateBefore As Boolean,
                              hasStateAfter As Boolean)
        ' Trace recording needs the request context, but callers may pass Nothing and still apply
        ' their state change.
        If context Is Nothing Then Return

        ReportBuilderTraceCollector.RecordStateTransition(context.Trace,
                                                          stateArea,
                                                          action,
                                                          reasonCode,
                                                          summary,
                                                          hadStateBefore,
                                                          hasStateAfter)
    End Sub

End Class
