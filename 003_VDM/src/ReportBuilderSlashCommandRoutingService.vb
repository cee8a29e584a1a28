' Turns a valid slash command in the request context into routing decisions by writing fields of
' the IntentAgentPayload in place, then returns a route label such as "local_slash_command_run",
' or "" when the command is left to the model. Every "" return happens before any payload field is
' written. Three callbacks, supplied at construction, look up the current SQL, the pending
' unbounded SQL, and whether /run should run the current SQL; a missing callback counts as empty
' or false. /run is the most involved case: it reads the contract the model already wrote into the
' payload to choose between running the visible SQL, revising the current SQL first, or running
' the opened report. When it revises first, it also flags the chat context in
' BuilderChatContextRegistry. IsRunCommand, IsExplainCommand and
' IsRunCommandBlockedByPendingUnboundedSql let callers test the command without changing the
' payload.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSlashCommandRoutingService
    ''' <summary>
    ''' Never Nothing after construction, so the resolver helpers below can read its delegate
    ''' properties directly.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSlashCommandRoutingCallbacks

    Friend Sub New(callbacks As ReportBuilderSlashCommandRoutingCallbacks)
        ' A null argument is replaced by an empty callbacks object; the helpers still check each
        ' delegate for Nothing before invoking it.
        _callbacks = If(callbacks, New ReportBuilderSlashCommandRoutingCallbacks())
    End Sub

    Friend Function Normalize(context As ReportBuilderRequestContext,
                              payload As IntentAgentPayload) As String
        If context Is Nothing OrElse
           payload Is Nothing OrElse
           context.SlashCommand Is Nothing Then
            Return ""
        End If

        Dim directive = context.SlashCommand
        If Not directive.IsSlashCommand OrElse Not directive.IsValid Then
            Return ""
        End If

        ' The name is trimmed and lowercased, and a null name becomes "", which matches no Case
        ' and so falls through to the final empty return.
        Select Case If(directive.CommandName, "").Trim().ToLowerInvariant()
            Case "schema"
                ' A /schema whose argument asks for SQL to be built or run is not routed locally.
                ' For example, "/schema build a query for orders" matches the verb-then-noun
                ' pattern and returns "".
                If ArgumentRequestsExecutableSql(directive.ArgumentText) Then
                    Return ""
                End If

                payload.intent = "schema"
                payload.queryAction = "none"
                payload.openedReportAction = "none"
                payload.pendingUnboundedAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "schema_question"
                payload.latestTurnActionEvidence = "/schema"
                Return "local_slash_command_schema"

            Case "query"
                payload.intent = "query"
                payload.queryAction = "build_new"
                payload.openedReportAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "action_request"
                payload.latestTurnActionEvidence = "/query"
                Return "local_slash_command_query"

            Case "modify"
                payload.intent = "query"
                payload.queryAction = "modify_current"
                payload.openedReportAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "action_request"
                ' The evidence uses CommandName as given, so its original casing and spacing are
                ' kept, unlike the fixed literals in the other cases.
                payload.latestTurnActionEvidence = "/" & directive.CommandName
                Return "local_slash_command_modify"

            Case "run"
                ' This is computed once, up front, because both the early model-owned exit and the
                ' run-current-SQL branch depend on it.
                Dim shouldReviseCurrentSql = ShouldReviseCurrentSqlBeforeRun(context, payload)
                ' The model's own run-opened-report contract is kept, with "" returned, unless a
                ' revision is needed or the sources point at the current SQL alone.
                If Not shouldReviseCurrentSql AndAlso
                   IsRunOpenedReportContractOwnedByModel(payload) AndAlso
                   Not IsCurrentSqlSourceContract(payload) Then
                    Return ""
                End If

                ' Any one of four signals chooses the current SQL: the model's run-current-SQL
                ' contract, current-SQL-only sources, the run-target marker in the argument, or
                ' the callback.
                If IsRunCurrentSqlContractOwnedByModel(payload) OrElse
                   IsCurrentSqlSourceContract(payload) OrElse
                   TargetsLatestVisibleSql(directive) OrElse
                    ShouldRunCurrentSqlForSlashRun(context) Then
                    ' A pending revision outranks a plain run, so control falls through to the
                    ' revision branch without writing the run_current_sql fields.
                    If Not shouldReviseCurrentSql Then
                        payload.intent = "query"
                        payload.queryAction = "run_current_sql"
                        payload.openedReportAction = "none"
                        payload.pendingUnboundedAction = "none"
                        payload.memoryAction = "none"
                        payload.savedExampleMode = "none"
                        payload.savedExampleSourceKind = "all"
                        payload.savedExampleSearchText = ""
                        payload.currentSqlEditKind = "run_existing"
                        payload.userCorrectionTarget = "none"
                        payload.latestTurnDisposition = "action_request"
                        payload.latestTurnActionEvidence = "/run"
                        payload.effectiveUserRequest = "Run the latest visible chat SQL result through PELLANIA."
                        ' A nonblank summary from the model is kept; the fixed sentence is only a
                        ' fallback.
                        payload.summary = NormalizeSummary(payload.summary, "Run the latest visible chat SQL result through PELLANIA.")
                        Return "local_slash_command_run_current_sql"
                    End If
                End If

                If shouldReviseCurrentSql Then
                    payload.intent = "query"
                    payload.queryAction = "modify_current"
                    payload.openedReportAction = "none"
                    payload.pendingUnboundedAction = "none"
                    payload.memoryAction = "none"
                    payload.latestTurnDisposition = "action_request"
                    payload.latestTurnActionEvidence = "/run"
                    ' The correction target is filled only when the model left it empty or "none",
                    ' so a more specific target survives.
                    If IsEmptyOrNone(payload.userCorrectionTarget) Then
                        payload.userCorrectionTarget = "current_sql"
                    End If
                    If String.IsNullOrWhiteSpace(payload.effectiveUserRequest) Then
                        ' When the model gave no effective request, the /run argument text stands
                        ' in for it. For example, "/run but only active rows" yields "but only
                        ' active rows".
                        payload.effectiveUserRequest = If(directive.ArgumentText, "").Trim()
                    End If
                    payload.summary = NormalizeSummary(payload.summary, "The latest /run request also revises the current SQL, so apply the revision before running it.")
                    ' The chat context is flagged before returning, so a later stage can run the
                    ' SQL after the revision is applied. The flag is tied to the chat's
                    ' LatestUserRequestRevision.
                    MarkPendingCurrentSqlRevisionRun(context)
                    Return "local_slash_command_run_after_current_sql_revision"
                End If

                ' This is the fallback when no run-current-SQL signal fired and no revision is
                ' needed: run the opened report.
                payload.intent = "query"
                payload.queryAction = "run_opened_report"
                payload.openedReportAction = "run"
                payload.pendingUnboundedAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "action_request"
                payload.latestTurnActionEvidence = "/run"
                Return "local_slash_command_run"

            Case "sample"
                payload.intent = "query"
                payload.queryAction = "run_current_sql"
                payload.pendingUnboundedAction = "preview_sample"
                ' A non-positive preview count falls back to 10 rows. For example, /sample with
                ' count 0 previews 10 rows and /sample with count 25 previews 25.
                payload.previewRowCount = If(directive.PreviewRowCount > 0, directive.PreviewRowCount, 10)
                payload.openedReportAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "pending_decision"
                payload.latestTurnActionEvidence = "/sample"
                Return "local_slash_command_sample"

            Case "nofilter"
                payload.intent = "query"
                payload.queryAction = "run_current_sql"
                payload.pendingUnboundedAction = "run_full"
                payload.openedReportAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "pending_decision"
                payload.latestTurnActionEvidence = "/" & directive.CommandName
                Return "local_slash_command_full"

            Case "filter"
                payload.intent = "query"
                ' This is build_new when the callback resolves no current SQL, and modify_current
                ' when it does.
                payload.queryAction = If(String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)), "build_new", "modify_current")
                ' add_filters is set only when pending unbounded SQL exists; otherwise the model's
                ' pendingUnboundedAction is left unchanged.
                If Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then
                    payload.pendingUnboundedAction = "add_filters"
                End If
                payload.openedReportAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "action_request"
                payload.latestTurnActionEvidence = "/filter"
                Return "local_slash_command_filter"

            Case "examples", "example"
                Dim searchText = If(directive.ArgumentText, "").Trim()
                Dim retrieveSavedExample = Not String.IsNullOrWhiteSpace(searchText) AndAlso
                    (String.Equals(If(payload.queryAction, "").Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) AndAlso
                     (String.Equals(If(payload.savedExampleMode, "").Trim(), "retrieve", StringComparison.OrdinalIgnoreCase) OrElse
                      String.Equals(If(payload.savedExampleReferenceKind, "").Trim(), "search_request", StringComparison.OrdinalIgnoreCase) OrElse
                      String.Equals(If(payload.savedExampleDisposition, "").Trim(), "review_only", StringComparison.OrdinalIgnoreCase)))

                payload.intent = "query"
                payload.queryAction = "retrieve_saved_example"
                payload.openedReportAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "action_request"
                payload.latestTurnActionEvidence = "/" & directive.CommandName
                ' A bare /examples lists all saved examples. With an argument, the command either
                ' retrieves a specific example or searches the catalog by that text.
                If String.IsNullOrWhiteSpace(searchText) Then
                    payload.savedExampleMode = "list"
                    payload.savedExampleSourceKind = "all"
                    payload.savedExampleSearchText = ""
                    payload.requestKind = "knowledge_catalog"
                Else
                    payload.savedExampleMode = If(retrieveSavedExample, "retrieve", "search")
                    payload.savedExampleSearchText = searchText
                    payload.requestKind = If(retrieveSavedExample, "saved_report_review", "knowledge_catalog")
                End If
                Return "local_slash_command_examples"

            Case "explain"
                payload.intent = "answer"
                payload.queryAction = "none"
                payload.openedReportAction = "none"
                payload.pendingUnboundedAction = "none"
                payload.memoryAction = "none"
                payload.latestTurnDisposition = "answer_request"
                payload.latestTurnActionEvidence = "/explain"
                payload.effectiveUserRequest = BuildExplainEffectiveRequest(directive)
                payload.summary = "Explain what the current opened report or working SQL query is doing."
                payload.workflowPath = "answer"
                payload.userGoal = "explain"
                ' Source references are replaced rather than appended to. prior_conversation
                ' always comes first; current_sql and current_report are added only when that
                ' context is actually available.
                payload.sourceReferences = New List(Of String) From {"prior_conversation"}
                If Not String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)) Then
                    payload.sourceReferences.Add("current_sql")
                End If
                If Not String.IsNullOrWhiteSpace(If(context.CurrentReportContext, "")) Then
                    payload.sourceReferences.Add("current_report")
                End If
                Return "local_slash_command_explain"

            Case "memory"
                ' /memory is deliberately not routed locally, so the model's payload is left as it
                ' was.
                Return ""
        End Select

        Return ""
    End Function

    ''' <summary>
    ''' This is true only for a valid /run while the pending-unbounded callback returns nonblank
    ''' SQL. It does not consult or change the payload.
    ''' </summary>
    Friend Function IsRunCommandBlockedByPendingUnboundedSql(context As ReportBuilderRequestContext) As Boolean
        Return IsRunCommand(context) AndAlso
               Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context))
    End Function

    ''' <summary>
    ''' It applies the same validity checks as Normalize, so both agree on what counts as a /run.
    ''' </summary>
    Friend Function IsRunCommand(context As ReportBuilderRequestContext) As Boolean
        Return context IsNot Nothing AndAlso
               context.SlashCommand IsNot Nothing AndAlso
               context.SlashCommand.IsSlashCommand AndAlso
               context.SlashCommand.IsValid AndAlso
               String.Equals(If(context.SlashCommand.CommandName, "").Trim(), "run", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The model counts as owning a run-opened-report decision only when all three action fields
    ''' say so and no pending, memory or blocking field is set.
    ''' </summary>
    Private Shared Function IsRunOpenedReportContractOwnedByModel(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then
            Return False
        End If

        Return String.Equals(If(payload.intent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(payload.queryAction, "").Trim(), "run_opened_report", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(payload.openedReportAction, "").Trim(), "run", StringComparison.OrdinalIgnoreCase) AndAlso
               IsEmptyOrNone(payload.pendingUnboundedAction) AndAlso
               IsEmptyOrNone(payload.memoryAction) AndAlso
               IsEmptyOrNone(payload.blockingReason)
    End Function

    ''' <summary>
    ''' Unlike the opened-report contract, this one also requires workflowPath to be
    ''' run_current_sql.
    ''' </summary>
    Private Shared Function IsRunCurrentSqlContractOwnedByModel(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then
            Return False
        End If

        Return String.Equals(If(payload.intent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) AndAlso
               (String.Equals(If(payload.workflowPath, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) AndAlso
                IsEmptyOrNone(payload.openedReportAction) AndAlso
                IsEmptyOrNone(payload.pendingUnboundedAction) AndAlso
                IsEmptyOrNone(payload.memoryAction) AndAlso
                IsEmptyOrNone(payload.blockingReason))
    End Function

    ''' <summary>
    ''' This requires current_sql to be referenced and current_report to be absent; a null list is
    ''' treated as empty and yields False.
    ''' </summary>
    Private Shared Function IsCurrentSqlSourceContract(payload As IntentAgentPayload) As Boolean
        Return payload IsNot Nothing AndAlso
               If(payload.sourceReferences, New List(Of String)()).Any(
                   Function(value) String.Equals(If(value, "").Trim(), "current_sql", StringComparison.OrdinalIgnoreCase)) AndAlso
               Not If(payload.sourceReferences, New List(Of String)()).Any(
                   Function(value) String.Equals(If(value, "").Trim(), "current_report", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The checks run in order. No current SQL, or any memory, feedback or saved-example action,
    ''' gives False. So do edit kind run_existing and any queryAction other than empty or
    ''' modify_current. After that, any other non-empty edit kind gives True; otherwise
    ''' modify_current or a current_sql correction target decides.
    ''' </summary>
    Private Function ShouldReviseCurrentSqlBeforeRun(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)) Then
            Return False
        End If

        If Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.rejectedQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.savedExampleMode) Then
            Return False
        End If

        Dim currentSqlEditKind = If(payload.currentSqlEditKind, "").Trim()
        If String.Equals(currentSqlEditKind, "run_existing", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim queryAction = If(payload.queryAction, "").Trim()
        If Not IsEmptyOrNone(queryAction) AndAlso
           Not String.Equals(queryAction, "modify_current", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If Not IsEmptyOrNone(currentSqlEditKind) AndAlso
           Not String.Equals(currentSqlEditKind, "run_existing", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals(queryAction, "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(If(payload.userCorrectionTarget, "").Trim(), "current_sql", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The run-target marker can sit anywhere in the argument, matched without regard to case; a
    ''' blank or null argument never matches.
    ''' </summary>
    Private Shared Function TargetsLatestVisibleSql(directive As ReportBuilderSlashCommandDirective) As Boolean
        Dim argumentText = If(directive?.ArgumentText, "").Trim()
        If String.IsNullOrWhiteSpace(argumentText) Then
            Return False
        End If

        Return argumentText.IndexOf("[[REPORTBUILDER_RUN_TARGET:latest_visible_sql]]",
                                    StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' This does nothing when the chat id is blank or the registry has no context for it. Otherwise
    ''' it sets the flag and writes the context back with Upsert.
    ''' </summary>
    Private Shared Sub MarkPendingCurrentSqlRevisionRun(context As ReportBuilderRequestContext)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        Dim contextValue As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, contextValue) AndAlso contextValue IsNot Nothing Then
            contextValue.PendingCurrentSqlRevisionRunRequested = True
            contextValue.PendingCurrentSqlRevisionRunRequestRevision = contextValue.LatestUserRequestRevision
            BuilderChatContextRegistry.Upsert(contextValue)
        End If
    End Sub

    Friend Function IsExplainCommand(context As ReportBuilderRequestContext) As Boolean
        Return context IsNot Nothing AndAlso
               context.SlashCommand IsNot Nothing AndAlso
               context.SlashCommand.IsSlashCommand AndAlso
               context.SlashCommand.IsValid AndAlso
               String.Equals(If(context.SlashCommand.CommandName, "").Trim(), "explain", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The pattern matches an action verb followed within 40 characters by an SQL noun, or
    ''' "sql"/"query" followed within 40 characters by a build or run verb. "run the report"
    ''' matches; "what columns are in orders" does not.
    ''' </summary>
    Friend Shared Function ArgumentRequestsExecutableSql(argumentText As String) As Boolean
        Dim value = If(argumentText, "").Trim()
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
            value,
            "\b(?:build|create|write|generate|make|prepare|run|execute|fetch|return|get)\b.{0,40}\b(?:sql|query|rows?|results?|report)\b|\b(?:sql|query)\b.{0,40}\b(?:build|create|write|generate|run|execute)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function


    ''' <summary>
    ''' "none" in any casing counts as empty, as do null and whitespace.
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim textValue = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(textValue) OrElse
               String.Equals(textValue, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the trimmed primary when it has text, and otherwise the trimmed fallback, which is
    ''' "" for a null fallback.
    ''' </summary>
    Private Shared Function NormalizeSummary(primary As String, fallback As String) As String
        Dim textValue = If(primary, "").Trim()
        If Not String.IsNullOrWhiteSpace(textValue) Then
            Return textValue
        End If

        Return If(fallback, "").Trim()
    End Function

    Private Shared Function BuildExplainEffectiveRequest(directive As ReportBuilderSlashCommandDirective) As String
        Dim subject = If(directive?.ArgumentText, "").Trim()
        If Not String.IsNullOrWhiteSpace(subject) Then
            Return $"Explain the current opened report or working SQL query, focusing on: {subject}"
        End If

        Return "Explain what the current opened report or working SQL query is doing."
    End Function

    ''' <summary>
    ''' Both a missing callback and a null result give "", so callers only need to test for blank.
    ''' </summary>
    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        Return If(_callbacks.ResolveCurrentSqlForModification Is Nothing, "", If(_callbacks.ResolveCurrentSqlForModification.Invoke(context), ""))
    End Function

    Private Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        Return If(_callbacks.ResolvePendingUnboundedRunSql Is Nothing, "", If(_callbacks.ResolvePendingUnboundedRunSql.Invoke(context), ""))
    End Function

    ''' <summary>
    ''' A missing callback means False, which leaves the other /run signals to decide.
    ''' </summary>
    Private Function ShouldRunCurrentSqlForSlashRun(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.ShouldRunCurrentSqlForSlashRun IsNot Nothing AndAlso
               _callbacks.ShouldRunCurrentSqlForSlashRun.Invoke(context)
    End Function

End Class
