' Builds and persists a per-chat "task frame" that carries a report-builder conversation's
' objective, mode, pending state, schema mappings, constraints and open questions from one turn to
' the next. Persist merges the previous frame held in the chat-context registry with the intent
' agent's payload and the current request context, then writes the result back through the
' lifecycle service and the registry. BuildPrompt renders the frame stored on the request context
' as bullet text for the next prompt. Option Compare Text makes plain `=` string tests, such as
' the state-action checks in the fallback-objective logic, case-insensitive. Host-supplied
' callbacks provide SQL lookups and summary normalisation; each one is optional.
Option Compare Text

''' <summary>
''' Holds no per-chat data itself; every call reads and writes state through the request context,
''' the payload and the builder chat context it is handed.
''' </summary>
Friend NotInheritable Class ReportBuilderConversationTaskFrameService
    ''' <summary>
    ''' Upper bound on fresh schema mappings kept in a frame once duplicates are collapsed; the
    ''' fallback path that reuses the prior frame's mappings does not apply it.
    ''' </summary>
    Private Const MaxAcceptedSchemaMappings As Integer = 80

    ''' <summary>
    ''' Never Nothing after construction, so the wrapper methods below only need to check each
    ''' individual delegate.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderConversationTaskFrameCallbacks

    Friend Sub New(callbacks As ReportBuilderConversationTaskFrameCallbacks)
        ' A Nothing argument becomes an empty callbacks object, and each wrapper then falls back
        ' to its own default behaviour.
        _callbacks = If(callbacks, New ReportBuilderConversationTaskFrameCallbacks())
    End Sub

    ''' <summary>
    ''' Reads the frame already attached to the request context, not the registry copy that Persist
    ''' writes. It returns "" when there is no frame or when no field added anything beyond the
    ''' fixed header.
    ''' </summary>
    Friend Function BuildPrompt(context As ReportBuilderRequestContext) As String
        Dim frame = context?.ConversationState
        If frame Is Nothing Then Return ""

        ' These three header lines are always present; the `lines.Count <= 3` check at the end
        ' relies on there being exactly three of them.
        Dim lines As New List(Of String) From {
            "ReportBuilder conversation task frame:",
            "- This is durable task state across turns. Prefer it over brittle assumptions from only the latest assistant text.",
            "- Preserve the active objective through side questions unless the latest user request clearly switches tasks."
        }
        ' A literal "none" objective is treated as empty, while the other scalar fields below are
        ' only tested for blank text.
        If Not IsEmptyOrNone(frame.ActiveObjective) Then
            lines.Add($"- activeObjective: {frame.ActiveObjective.Trim()}")
        End If
        If Not String.IsNullOrWhiteSpace(frame.CurrentMode) Then
            lines.Add($"- currentMode: {frame.CurrentMode.Trim()}")
        End If
        If Not String.IsNullOrWhiteSpace(frame.PendingStateId) Then
            lines.Add($"- pendingStateId: {frame.PendingStateId.Trim()}")
        End If
        If Not String.IsNullOrWhiteSpace(frame.TaskSummary) Then
            lines.Add($"- taskSummary: {frame.TaskSummary.Trim()}")
        End If
        If Not String.IsNullOrWhiteSpace(frame.LastStateAction) Then
            lines.Add($"- lastStateAction: {frame.LastStateAction.Trim()}")
        End If
        If Not String.IsNullOrWhiteSpace(frame.LastTransitionReason) Then
            lines.Add($"- lastTransitionReason: {frame.LastTransitionReason.Trim()}")
        End If
        If Not String.IsNullOrWhiteSpace(frame.LastIntent) Then
            lines.Add($"- lastIntent: {frame.LastIntent.Trim()}")
        End If
        If Not String.IsNullOrWhiteSpace(frame.LastQueryAction) Then
            lines.Add($"- lastQueryAction: {frame.LastQueryAction.Trim()}")
        End If
        ' The request goes on its own line with no bullet, so a multi-line user request is kept
        ' intact instead of being squeezed onto the key's line.
        If Not String.IsNullOrWhiteSpace(frame.LastEffectiveUserRequest) Then
            lines.Add("- lastEffectiveUserRequest:")
            lines.Add(frame.LastEffectiveUserRequest.Trim())
        End If
        If Not String.IsNullOrWhiteSpace(frame.CurrentSqlVersion) Then
            lines.Add($"- currentSqlVersion: {frame.CurrentSqlVersion.Trim()}")
        End If
        If frame.AcceptedSchemaMappings IsNot Nothing AndAlso frame.AcceptedSchemaMappings.Count > 0 Then
            lines.Add("Accepted schema mappings:")
            ' Entries with no table or column are skipped. A mapping with label "revenue", table
            ' "sales" and column "amt" prints as "- revenue => sales.amt", and without a label as
            ' "- sales.amt".
            For Each mapping In frame.AcceptedSchemaMappings.Where(Function(value) value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value.TableKey) AndAlso Not String.IsNullOrWhiteSpace(value.ColumnName))
                Dim userLabel = (If(mapping.UserLabel, "")).Trim()
                Dim officialName = $"{mapping.TableKey.Trim()}.{mapping.ColumnName.Trim()}"
                If String.IsNullOrWhiteSpace(userLabel) Then
                    lines.Add($"- {officialName}")
                Else
                    lines.Add($"- {userLabel} => {officialName}")
                End If
            Next
        End If
        If frame.Constraints IsNot Nothing AndAlso frame.Constraints.Count > 0 Then
            lines.Add("Active constraints:")
            ' Blank entries are skipped here, but entries reading "none" are not; Persist's list
            ' normalisation is what removes those before they are stored.
            For Each constraint In frame.Constraints.Where(Function(value) Not String.IsNullOrWhiteSpace(value))
                lines.Add($"- {constraint.Trim()}")
            Next
        End If
        If frame.UnresolvedAsks IsNot Nothing AndAlso frame.UnresolvedAsks.Count > 0 Then
            lines.Add("Unresolved asks:")
            For Each unresolvedAsk In frame.UnresolvedAsks.Where(Function(value) Not String.IsNullOrWhiteSpace(value))
                lines.Add($"- {unresolvedAsk.Trim()}")
            Next
        End If

        ' Three lines means only the header was written, so no frame content exists and the prompt
        ' section is left out completely.
        If lines.Count <= 3 Then Return ""
        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Silently does nothing if there is no context, no payload, no chat id, or no registered
    ''' builder chat context. Otherwise it builds a whole new frame, so a field that resolves to
    ''' blank here replaces whatever the prior frame had.
    ''' </summary>
    Friend Sub Persist(context As ReportBuilderRequestContext,
                       payload As IntentAgentPayload,
                       resolvedIntent As String,
                       reasonCode As String)
        If context Is Nothing OrElse payload Is Nothing Then Return
        If String.IsNullOrWhiteSpace(context.ChatId) Then Return

        Dim builderContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, builderContext) OrElse builderContext Is Nothing Then Return
        ' An empty frame stands in for a missing prior one so the merge below can read its fields
        ' without null checks.
        Dim priorFrame = If(builderContext.ConversationState, New ReportBuilderConversationTaskFrame())
        Dim resolvedStateAction = NormalizeStateAction(payload.stateAction, payload)
        ' When this is true, prior-frame values take precedence and payload values only fill
        ' blanks. Otherwise the payload leads and the prior frame is the fallback. For example, on
        ' a side question the prior objective "monthly sales by region" survives a payload
        ' objective of "what does column X mean".
        Dim preservePriorFrame = ShouldPreservePriorTaskFrame(resolvedStateAction, priorFrame)

        ' CurrentMode, PendingStateId, mappings, LastStateAction, LastIntent and LastQueryAction
        ' are recomputed on every turn. The preserve flag only changes which side wins for
        ' objective, summary, effective request, SQL version, constraints and asks.
        Dim frame As New ReportBuilderConversationTaskFrame With {
            .ActiveObjective = If(preservePriorFrame,
                                  NormalizeConversationStateText(priorFrame.ActiveObjective, payload.stateActiveObjective),
                                  NormalizeConversationStateText(payload.stateActiveObjective, priorFrame.ActiveObjective)),
            .CurrentMode = If(preservePriorFrame,
                              NormalizeConversationStateText(priorFrame.CurrentMode, ResolveConversationStateMode(resolvedIntent, payload)),
                              ResolveConversationStateMode(resolvedIntent, payload)),
            .PendingStateId = ResolveConversationPendingStateId(context, payload),
            .AcceptedSchemaMappings = ResolveAcceptedSchemaMappings(context, priorFrame),
            .TaskSummary = If(preservePriorFrame,
                              NormalizeConversationStateText(priorFrame.TaskSummary, NormalizeSummary(payload.summary, payload.stateTaskSummary)),
                              NormalizeConversationStateText(payload.stateTaskSummary, NormalizeSummary(payload.summary, priorFrame.TaskSummary))),
            .LastStateAction = resolvedStateAction,
            .LastTransitionReason = NormalizeConversationStateText(payload.stateReason, reasonCode),
            .LastIntent = If(resolvedIntent, "").Trim(),
            .LastQueryAction = If(context.QueryAction, "").Trim(),
            .LastEffectiveUserRequest = If(preservePriorFrame AndAlso Not String.IsNullOrWhiteSpace(priorFrame.LastEffectiveUserRequest),
                                           priorFrame.LastEffectiveUserRequest.Trim(),
                                           If(context.EffectiveUserRequest, "").Trim()),
            .CurrentSqlVersion = If(preservePriorFrame,
                                    NormalizeConversationStateText(priorFrame.CurrentSqlVersion, ResolveConversationSqlVersion(context)),
                                    ResolveConversationSqlVersion(context)),
            .Constraints = If(preservePriorFrame,
                              NormalizeConversationStateList(priorFrame.Constraints, payload.stateConstraints, 12),
                              NormalizeConversationStateList(payload.stateConstraints, priorFrame.Constraints, 12)),
            .UnresolvedAsks = If(preservePriorFrame,
                                 NormalizeConversationStateList(priorFrame.UnresolvedAsks, payload.stateUnresolvedAsks, 8),
                                 NormalizeConversationStateList(payload.stateUnresolvedAsks, priorFrame.UnresolvedAsks, 8)),
            .UpdatedAtUtc = Date.UtcNow
        }
        ' An objective that is still blank, or was cleared by an explicit "none", is rebuilt from
        ' the prior objective or the latest request by the fallback rules. That result may itself
        ' be "".
        If String.IsNullOrWhiteSpace(frame.ActiveObjective) Then
            frame.ActiveObjective = ResolveFallbackConversationObjective(context, payload, priorFrame)
        End If
        ' The summary falls back to the objective, so a frame with an objective usually carries a
        ' summary as well.
        If String.IsNullOrWhiteSpace(frame.TaskSummary) Then
            frame.TaskSummary = NormalizeSummary(payload.summary, frame.ActiveObjective)
        End If
        ' This repairs a turn that moved from a schema mode to a "query:" mode but kept the
        ' schema-stage objective word for word. The objective is replaced by the payload's task
        ' summary or, failing that, the effective user request.
        If IsSchemaToQueryModeTransition(priorFrame.CurrentMode, frame.CurrentMode) Then
            If String.Equals(If(frame.ActiveObjective, "").Trim(), If(priorFrame.ActiveObjective, "").Trim(), StringComparison.OrdinalIgnoreCase) Then
                Dim repairedTaskSummary = NormalizeConversationStateText(payload.stateTaskSummary, context.EffectiveUserRequest)
                ' The repair is skipped when there is no replacement text, or when the replacement
                ' equals the current objective and so would change nothing.
                If Not String.IsNullOrWhiteSpace(repairedTaskSummary) AndAlso
                   Not String.Equals(repairedTaskSummary, frame.ActiveObjective, StringComparison.OrdinalIgnoreCase) Then
                    Dim staleObjective = frame.ActiveObjective
                    frame.ActiveObjective = repairedTaskSummary
                    frame.TaskSummary = NormalizeConversationStateText(payload.stateTaskSummary, repairedTaskSummary)
                    ' This fixed reason tag overrides the payload or caller reason set in the
                    ' initializer, so the repair can be told apart in later frames.
                    frame.LastTransitionReason = "mechanical_state_mode_repair_after_intent_retry"
                    BridgitChatLogger.LogEvent(context.ChatId,
                                               "reportbuilder.state_mode_repair",
                                               New With {
                                                   .PriorMode = priorFrame.CurrentMode,
                                                   .CurrentMode = frame.CurrentMode,
                                                   .StaleObjective = staleObjective,
                                                   .RepairedObjective = repairedTaskSummary,
                                                   .RepairSource = "current_task_summary"
                                               },
                                               context.ConnectionName,
                                               BridgitChatType.ReportBuilder.ToString())
                End If
            End If
        End If

        ' The reason tag is derived from the resolved action, for example
        ' "state_action_continue_task". The builder context is then upserted into the registry
        ' after the lifecycle service has been given the new frame.
        ReportBuilderStateLifecycleService.UpdateConversationTaskFrame(context, builderContext, frame, $"state_action_{frame.LastStateAction}")
        BuilderChatContextRegistry.Upsert(builderContext)
    End Sub

    ''' <summary>
    ''' Fills only blank routing fields on the current request from the values recorded on the
    ''' builder chat context. Anything the current request already set is left untouched.
    ''' </summary>
    Friend Sub RestoreIntentRouting(context As ReportBuilderRequestContext,
                                    builderContext As BuilderChatContext)
        If context Is Nothing OrElse builderContext Is Nothing Then Return

        If String.IsNullOrWhiteSpace(context.QueryAction) Then
            context.QueryAction = If(builderContext.LastQueryAction, "").Trim()
        End If
        If String.IsNullOrWhiteSpace(context.PendingUnboundedAction) Then
            context.PendingUnboundedAction = If(builderContext.LastPendingUnboundedAction, "").Trim()
        End If
        If String.IsNullOrWhiteSpace(context.CurrentSqlEditKind) Then
            context.CurrentSqlEditKind = If(builderContext.LastCurrentSqlEditKind, "").Trim()
        End If
        If String.IsNullOrWhiteSpace(context.EffectiveUserRequest) Then
            context.EffectiveUserRequest = If(builderContext.LastEffectiveUserRequest, "").Trim()
        End If
    End Sub

    ''' <summary>
    ''' Recognised actions come back trimmed and lower-cased; "Switch_Task " becomes "switch_task".
    ''' Anything else is inferred from the payload: a reply to a pending clarification becomes
    ''' "resume_pending", a follow-up using the prior request becomes "continue_task", and
    ''' everything else becomes "standalone".
    ''' </summary>
    Friend Function NormalizeStateAction(value As String, payload As IntentAgentPayload) As String
        Dim normalized = If(value, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "continue_task", "answer_side_question", "resume_pending", "switch_task", "close_pending", "standalone"
                Return normalized
        End Select

        If payload IsNot Nothing Then
            If String.Equals(If(payload.pendingStateTarget, "").Trim(), "pending_query_clarification", StringComparison.OrdinalIgnoreCase) _
               AndAlso payload.isReplyToPendingQuestion Then
                Return "resume_pending"
            End If
            If String.Equals(If(payload.followUpMode, "").Trim(), "uses_prior_request", StringComparison.OrdinalIgnoreCase) Then
                Return "continue_task"
            End If
        End If

        Return "standalone"
    End Function

    ''' <summary>
    ''' Preservation needs two things: the action must be "answer_side_question", and the prior
    ''' frame must hold at least one of objective, summary, pending state or effective request.
    ''' Otherwise an empty prior frame would override a side question's own content.
    ''' </summary>
    Private Function ShouldPreservePriorTaskFrame(stateAction As String,
                                                  prior As ReportBuilderConversationTaskFrame) As Boolean
        If prior Is Nothing Then Return False
        If Not String.Equals(If(stateAction, "").Trim(), "answer_side_question", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return Not IsEmptyOrNone(prior.ActiveObjective) _
               OrElse Not String.IsNullOrWhiteSpace(prior.TaskSummary) _
               OrElse Not String.IsNullOrWhiteSpace(prior.PendingStateId) _
               OrElse Not String.IsNullOrWhiteSpace(prior.LastEffectiveUserRequest)
    End Function

    ''' <summary>
    ''' Intent "query" with query action "modify" gives "query:modify". Intent "query" with a blank
    ''' or "none" action gives just "query". A blank intent gives "answer", and any other intent is
    ''' returned lower-cased, so "Schema" gives "schema".
    ''' </summary>
    Private Function ResolveConversationStateMode(resolvedIntent As String, payload As IntentAgentPayload) As String
        Dim normalizedIntent = If(resolvedIntent, "").Trim().ToLowerInvariant()
        Dim currentQueryAction = If(payload?.queryAction, "").Trim()
        If String.Equals(normalizedIntent, "query", StringComparison.OrdinalIgnoreCase) AndAlso
           Not IsEmptyOrNone(currentQueryAction) Then
            Return $"query:{currentQueryAction}"
        End If
        If String.IsNullOrWhiteSpace(normalizedIntent) Then Return "answer"
        Return normalizedIntent
    End Function

    ''' <summary>
    ''' Priority order: a payload target other than blank or "none"; then pending unbounded SQL;
    ''' then a pending clarification question; then prior schema results, but only when a complete
    ''' result set exists and the payload is an explicit schema continuation; otherwise "".
    ''' </summary>
    Private Function ResolveConversationPendingStateId(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As String
        Dim pendingStateTarget = If(payload?.pendingStateTarget, "").Trim()
        ' A payload asking for "prior_schema_results" is dropped and logged only when the
        ' continuation check fails. Given that target, that happens only when the payload also
        ' carries a query action or an opened-report action.
        If String.Equals(pendingStateTarget, "prior_schema_results", StringComparison.OrdinalIgnoreCase) AndAlso
           Not IsExplicitSchemaContinuation(payload) Then
            If context IsNot Nothing Then
                BridgitChatLogger.LogEvent(context.ChatId,
                                           "reportbuilder.state_mode_repair",
                                           New With {
                                               .PriorMode = context.ConversationState?.CurrentMode,
                                               .CurrentMode = ResolveConversationStateMode(If(payload?.intent, ""), payload),
                                               .RequestedPendingState = pendingStateTarget,
                                               .ResolvedPendingState = "none",
                                               .RepairSource = "query_mode_contract"
                                           },
                                           context.ConnectionName,
                                           BridgitChatType.ReportBuilder.ToString())
            End If
            pendingStateTarget = ""
        End If
        If Not String.IsNullOrWhiteSpace(pendingStateTarget) AndAlso Not String.Equals(pendingStateTarget, "none", StringComparison.OrdinalIgnoreCase) Then
            Return pendingStateTarget
        End If
        If context IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then Return "pending_unbounded_sql"
            If Not String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion) Then Return "pending_query_clarification"
            If HasCompleteLastSchemaResultSet(context) AndAlso IsExplicitSchemaContinuation(payload) Then Return "prior_schema_results"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Any query action or opened-report action rules out a schema continuation before the other
    ''' tests run. After that, a schema-results target, a "schema" intent, or a schema lookup that
    ''' corrects a schema object or asks a clarification question each count as continuing.
    ''' </summary>
    Private Shared Function IsExplicitSchemaContinuation(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        If Not IsEmptyOrNone(payload.queryAction) OrElse Not IsEmptyOrNone(payload.openedReportAction) Then Return False
        If String.Equals(If(payload.pendingStateTarget, ""), "prior_schema_results", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(If(payload.intent, ""), "schema", StringComparison.OrdinalIgnoreCase) Then Return True
        If payload.requiresSchemaLookup AndAlso
           (String.Equals(If(payload.userCorrectionTarget, ""), "schema_object", StringComparison.OrdinalIgnoreCase) OrElse
            Not String.IsNullOrWhiteSpace(payload.clarificationQuestion)) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Any prior mode beginning with "schema" qualifies, while the new mode has to carry the
    ''' "query:" prefix that ResolveConversationStateMode adds only when a query action is present.
    ''' </summary>
    Private Shared Function IsSchemaToQueryModeTransition(priorMode As String, currentMode As String) As Boolean
        Return (If(priorMode, "").Trim().StartsWith("schema", StringComparison.OrdinalIgnoreCase) AndAlso
                If(currentMode, "").Trim().StartsWith("query:", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' SQL being modified takes precedence over SQL already present in the conversation. The stored
    ''' version is the knowledge store's normalised signature of that text, not the raw SQL, and it
    ''' is "" when neither lookup finds any.
    ''' </summary>
    Private Function ResolveConversationSqlVersion(context As ReportBuilderRequestContext) As String
        Dim sqlText = ResolveCurrentSqlForModification(context)
        If String.IsNullOrWhiteSpace(sqlText) Then
            sqlText = ResolveExistingConversationSql(context)
        End If
        If String.IsNullOrWhiteSpace(sqlText) Then Return ""
        Return ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sqlText)
    End Function

    ''' <summary>
    ''' The state action is normalised again from the payload here, independent of the value Persist
    ''' resolved. Continuing, resuming and side-question turns reuse a prior objective if one exists
    ''' that is not "none". Other turns use the effective request, then the latest message, and only
    ''' when the gate below allows it.
    ''' </summary>
    Private Function ResolveFallbackConversationObjective(context As ReportBuilderRequestContext,
                                                         payload As IntentAgentPayload,
                                                         prior As ReportBuilderConversationTaskFrame) As String
        Dim stateAction = NormalizeStateAction(payload?.stateAction, payload)
        If stateAction = "continue_task" OrElse
           stateAction = "resume_pending" OrElse
           stateAction = "answer_side_question" Then
            Dim priorObjective = If(prior?.ActiveObjective, "").Trim()
            If Not IsEmptyOrNone(priorObjective) Then Return priorObjective
        End If
        If Not ShouldUseLatestRequestAsFallbackObjective(context, payload) Then
            Return ""
        End If
        Dim effectiveRequest = If(context?.EffectiveUserRequest, "").Trim()
        If Not String.IsNullOrWhiteSpace(effectiveRequest) Then Return effectiveRequest
        Return If(context?.LatestUserMessage, "").Trim()
    End Function

    ''' <summary>
    ''' Query and schema intents always allow the latest request to become the objective. Other
    ''' intents allow it only when the request carries some routing state: a query action, a pending
    ''' unbounded action, a SQL edit kind or a pending clarification question.
    ''' </summary>
    Private Function ShouldUseLatestRequestAsFallbackObjective(context As ReportBuilderRequestContext,
                                                              payload As IntentAgentPayload) As Boolean
        Dim payloadIntent = If(payload?.intent, "").Trim()
        If String.Equals(payloadIntent, "query", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(payloadIntent, "schema", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Return Not (IsEmptyOrNone(context?.QueryAction) AndAlso
                    IsEmptyOrNone(context?.PendingUnboundedAction) AndAlso
                    IsEmptyOrNone(context?.CurrentSqlEditKind) AndAlso
                    String.IsNullOrWhiteSpace(context?.PendingQueryClarificationQuestion))
    End Function

    ''' <summary>
    ''' Fresh mappings from the working context win outright; the prior frame's mappings are used
    ''' only when no fresh mapping passes the filters. Every returned mapping is a new object with
    ''' trimmed text, so the frame does not share instances with its source.
    ''' </summary>
    Private Function ResolveAcceptedSchemaMappings(context As ReportBuilderRequestContext,
                                                   prior As ReportBuilderConversationTaskFrame) As List(Of ReportBuilderResolvedSchemaMapping)
        ' Fresh mappings are kept if active and complete, then grouped by normalised label, table
        ' and column, ignoring case. Each group keeps its highest-confidence entry, and the
        ' survivors are sorted newest request revision first, then by confidence, before the cap
        ' is applied.
        Dim current = ((If(context?.WorkingContext?.ResolvedSchemaMappings, Enumerable.Empty(Of ReportBuilderResolvedSchemaMapping)())).Where(Function(item)
                Return item IsNot Nothing AndAlso
                    IsActiveSchemaMapping(item) AndAlso
                    Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso
                    Not String.IsNullOrWhiteSpace(item.ColumnName)
            End Function).GroupBy(Function(item)
                Return $"{ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(item.UserLabel)}|{item.TableKey}|{item.ColumnName}"
            End Function, StringComparer.OrdinalIgnoreCase).Select(Function(group)
                Return group.OrderByDescending(Function(item) item.Confidence).First()
            End Function).OrderByDescending(Function(item) item.SourceRequestRevision).ThenByDescending(Function(item) item.Confidence).Take(MaxAcceptedSchemaMappings).Select(Function(item)
                Return New ReportBuilderResolvedSchemaMapping With {
                    .UserLabel = (If(item.UserLabel, "")).Trim(),
                    .NormalizedLabel = (If(item.NormalizedLabel, "")).Trim(),
                    .TableKey = (If(item.TableKey, "")).Trim(),
                    .ColumnName = (If(item.ColumnName, "")).Trim(),
                    .DataType = (If(item.DataType, "")).Trim(),
                    .Description = (If(item.Description, "")).Trim(),
                    .Confidence = item.Confidence,
                    .MappingStatus = (If(item.MappingStatus, "")).Trim(),
                    .SupersededByLabel = (If(item.SupersededByLabel, "")).Trim(),
                    .SupersededByTableKey = (If(item.SupersededByTableKey, "")).Trim(),
                    .SupersededByColumnName = (If(item.SupersededByColumnName, "")).Trim(),
                    .SupersededReason = (If(item.SupersededReason, "")).Trim(),
                    .SourceStage = (If(item.SourceStage, "")).Trim(),
                    .SourceRequestRevision = item.SourceRequestRevision,
                    .SchemaFingerprint = (If(item.SchemaFingerprint, "")).Trim(),
                    .UpdatedAtUtc = item.UpdatedAtUtc
                }
            End Function).ToList())
        If current.Count > 0 Then Return current

        Dim priorMappings As List(Of ReportBuilderResolvedSchemaMapping) = prior?.AcceptedSchemaMappings
        If priorMappings Is Nothing Then priorMappings = New List(Of ReportBuilderResolvedSchemaMapping)()
        ' The prior mappings go through the same active and completeness filter but are neither
        ' regrouped, reordered nor capped.
        Return (priorMappings.Where(Function(item)
                                        Return item IsNot Nothing AndAlso
                                            IsActiveSchemaMapping(item) AndAlso
                                            Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso
                                            Not String.IsNullOrWhiteSpace(item.ColumnName)
                                    End Function).Select(Function(item)
                                                             Return New ReportBuilderResolvedSchemaMapping With {
                                                                 .UserLabel = (If(item.UserLabel, "")).Trim(),
                                                                 .NormalizedLabel = (If(item.NormalizedLabel, "")).Trim(),
                                                                 .TableKey = (If(item.TableKey, "")).Trim(),
                                                                 .ColumnName = (If(item.ColumnName, "")).Trim(),
                                                                 .DataType = (If(item.DataType, "")).Trim(),
                                                                 .Description = (If(item.Description, "")).Trim(),
                                                                 .Confidence = item.Confidence,
                                                                 .MappingStatus = (If(item.MappingStatus, "")).Trim(),
                                                                 .SupersededByLabel = (If(item.SupersededByLabel, "")).Trim(),
                                                                 .SupersededByTableKey = (If(item.SupersededByTableKey, "")).Trim(),
                                                                 .SupersededByColumnName = (If(item.SupersededByColumnName, "")).Trim(),
                                                                 .SupersededReason = (If(item.SupersededReason, "")).Trim(),
                                                                 .SourceStage = (If(item.SourceStage, "")).Trim(),
                                                                 .SourceRequestRevision = item.SourceRequestRevision,
                                                                 .SchemaFingerprint = (If(item.SchemaFingerprint, "")).Trim(),
                                                                 .UpdatedAtUtc = item.UpdatedAtUtc
                                                             }
                                                         End Function).ToList())
    End Function

    ''' <summary>
    ''' A mapping with no status counts as active; any status other than "active", such as a
    ''' superseded one, excludes it.
    ''' </summary>
    Private Shared Function IsActiveSchemaMapping(mapping As ReportBuilderResolvedSchemaMapping) As Boolean
        Dim status = (If(mapping?.MappingStatus, "")).Trim()
        Return String.IsNullOrWhiteSpace(status) OrElse
               String.Equals(status, "active", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' An explicit "none" in the primary value clears the field even when a fallback exists; only a
    ''' blank primary defers to the fallback. For example ("none", "x") gives "", (" ", "x") gives
    ''' "x", and (" ", "none") gives "".
    ''' </summary>
    Private Function NormalizeConversationStateText(value As String,
                                                    fallback As String) As String
        Dim normalized = If(value, "").Trim()
        If IsExplicitNone(normalized) Then Return ""
        If String.IsNullOrWhiteSpace(normalized) Then
            normalized = If(fallback, "").Trim()
        End If
        If IsEmptyOrNone(normalized) Then Return ""
        Return normalized
    End Function

    ''' <summary>
    ''' The fallback sequence is consulted only when the primary one yields nothing usable, so the
    ''' two are never mixed. Entries are trimmed, "none" and stage-local instructions are dropped,
    ''' duplicates are removed ignoring case, and the list stops at maxCount (12 constraints or 8
    ''' asks in Persist).
    ''' </summary>
    Private Function NormalizeConversationStateList(values As IEnumerable(Of String),
                                                    fallback As IEnumerable(Of String),
                                                    maxCount As Integer) As List(Of String)
        Dim result As New List(Of String)()
        For Each value In If(values, Enumerable.Empty(Of String)())
            Dim normalized = (If(value, "")).Trim()
            If Not IsEmptyOrNone(normalized) AndAlso
               Not IsStageLocalConversationConstraint(normalized) AndAlso
               Not result.Contains(normalized, StringComparer.OrdinalIgnoreCase) Then
                result.Add(normalized)
            End If
            If result.Count >= maxCount Then Exit For
        Next
        If result.Count = 0 Then
            For Each value In If(fallback, Enumerable.Empty(Of String)())
                Dim normalized = (If(value, "")).Trim()
                If Not IsEmptyOrNone(normalized) AndAlso
                   Not IsStageLocalConversationConstraint(normalized) AndAlso
                   Not result.Contains(normalized, StringComparer.OrdinalIgnoreCase) Then
                    result.Add(normalized)
                End If
                If result.Count >= maxCount Then Exit For
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' These exact sentences are instructions local to a single stage. They are filtered out of
    ''' stored lists so they do not become lasting constraints on later turns. The match is on the
    ''' whole text, ignoring case, and nothing else is filtered.
    ''' </summary>
    Private Shared Function IsStageLocalConversationConstraint(value As String) As Boolean
        Dim normalized = If(value, "").Trim()
        Return String.Equals(normalized, "Do not generate SQL in this stage.", StringComparison.OrdinalIgnoreCase) _
               OrElse String.Equals(normalized, "Do not use large knowledge, schema, examples, or saved-query context.", StringComparison.OrdinalIgnoreCase) _
               OrElse String.Equals(normalized, "Do not generate SQL in this stage. Do not use large knowledge, schema, examples, or saved-query context.", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Exposes the private stage-local test to other code in the assembly without making the filter
    ''' itself Friend.
    ''' </summary>
    Friend Shared Function IsStageLocalConversationConstraintForEvaluation(value As String) As Boolean
        Return IsStageLocalConversationConstraint(value)
    End Function

    ''' <summary>
    ''' Without a callback, a non-blank primary is returned trimmed and otherwise the trimmed
    ''' fallback. With a callback, its result is only trimmed, and Nothing becomes "".
    ''' </summary>
    Private Function NormalizeSummary(primary As String, fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            Dim normalizedPrimary = If(primary, "").Trim()
            If String.IsNullOrWhiteSpace(normalizedPrimary) Then
                Return If(fallback, "").Trim()
            End If
            Return normalizedPrimary
        End If

        Return (If(_callbacks.NormalizeSummary(primary, fallback), "")).Trim()
    End Function

    Private Function TrimForPrompt(text As String, maxLength As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Dim normalizedText = If(text, "").Trim()
            If normalizedText.Length <= maxLength Then Return normalizedText
            Return normalizedText.Substring(0, Math.Max(0, maxLength)).Trim()
        End If

        Return (If(_callbacks.TrimForPrompt(text, maxLength), "")).Trim()
    End Function

    ''' <summary>
    ''' A missing callback yields "", so pending-state resolution simply skips the unbounded-SQL
    ''' case.
    ''' </summary>
    Private Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedRunSql Is Nothing Then Return ""
        Return (If(_callbacks.ResolvePendingUnboundedRunSql(context), "")).Trim()
    End Function

    ''' <summary>
    ''' A missing callback yields False, so "prior_schema_results" is never inferred from context
    ''' alone.
    ''' </summary>
    Private Function HasCompleteLastSchemaResultSet(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.HasCompleteLastSchemaResultSet IsNot Nothing AndAlso
               _callbacks.HasCompleteLastSchemaResultSet(context)
    End Function

    ''' <summary>
    ''' Like the existing-SQL lookup below, a missing callback gives "", and a frame whose SQL
    ''' sources all give "" stores no SQL version.
    ''' </summary>
    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlForModification Is Nothing Then Return ""
        Return (If(_callbacks.ResolveCurrentSqlForModification(context), "")).Trim()
    End Function

    Private Function ResolveExistingConversationSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveExistingConversationSql Is Nothing Then Return ""
        Return (If(_callbacks.ResolveExistingConversationSql(context), "")).Trim()
    End Function

    ''' <summary>
    ''' Treats a blank value and the literal "none" (any case, surrounding spaces ignored) the same,
    ''' because the intent agent uses "none" to mean "no value".
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim normalized = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(normalized) OrElse
               String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Matches only the literal "none", so callers can tell a deliberate clear apart from a missing
    ''' value that should fall back.
    ''' </summary>
    Private Shared Function IsExplicitNone(value As String) As Boolean
        Return String.Equals(If(value, "").Trim(), "none", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
