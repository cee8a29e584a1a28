' Routes report builder workflow events, keyed by chat id, to handlers that a chat registers.
' PublishStatus normalizes a status, writes it into the chat's stored context, logs it, and pushes
' one update object to the visible-status handler and then to the voice handler. Further
' registries let callers apply SQL, preview SQL, run the opened report, or apply stored parameters
' through that chat's handler. Each registry is a concurrent map with ordinal keys, so a later
' Upsert replaces the earlier handler. Calls with a blank chat id, or for a chat with no handler,
' return False and do nothing.
Imports System.Collections.Concurrent

''' <summary>
''' Snapshot of one workflow status as handed to the registered handlers; string fields start as
''' empty strings rather than Nothing, and list fields start as empty lists.
''' </summary>
Public Class ReportBuilderVoiceWorkflowContextUpdate

    Public Property ChatId As String = ""
    Public Property UserRequest As String = ""
    ''' <summary>
    ''' Revision of the user request this status belongs to; PublishStatus falls back to the
    ''' context's latest revision when the caller passes zero or less.
    ''' </summary>
    Public Property UserRequestRevision As Long
    Public Property ResultText As String = ""
    Public Property Sql As String = ""
    Public Property Disposition As String = ""
    Public Property StatusKind As String = ""
    Public Property StatusMessage As String = ""
    Public Property ErrorText As String = ""
    Public Property RunId As String = ""
    Public Property ParameterNames As New List(Of String)()
    Public Property RequiresUserAction As Boolean
    Public Property OpenedReportHasEnabledParameters As Boolean
    Public Property OpenedReportEnabledParameterNames As New List(Of String)()
    ''' <summary>
    ''' Text from BuildPromptSummary(40) on the observation passed to PublishStatus, or empty when
    ''' none was passed.
    ''' </summary>
    Public Property ResultObservationSummary As String = ""
    Public Property UpdatedAtUtc As DateTime?

End Class

''' <summary>
''' Holds at most one voice workflow handler per chat id.
''' </summary>
Public Module ReportBuilderVoiceWorkflowContextRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Action(Of ReportBuilderVoiceWorkflowContextUpdate))(StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of ReportBuilderVoiceWorkflowContextUpdate))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        _handlers(chatId) = handler
    End Sub

    ''' <summary>
    ''' Runs the handler synchronously on the caller's thread, so an exception from it reaches the
    ''' caller. True only means a handler was found and returned without throwing.
    ''' </summary>
    Public Function TryNotify(chatId As String, update As ReportBuilderVoiceWorkflowContextUpdate) As Boolean
        If String.IsNullOrWhiteSpace(chatId) OrElse update Is Nothing Then Return False

        Dim handler As Action(Of ReportBuilderVoiceWorkflowContextUpdate) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then Return False

        handler(update)
        Return True
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Action(Of ReportBuilderVoiceWorkflowContextUpdate) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub

End Module

''' <summary>
''' Same shape as the voice registry but with its own map, so one chat can hold a visible-status
''' handler and a voice handler at the same time.
''' </summary>
Public Module ReportBuilderWorkflowVisibleStatusRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Action(Of ReportBuilderVoiceWorkflowContextUpdate))(StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of ReportBuilderVoiceWorkflowContextUpdate))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        _handlers(chatId) = handler
    End Sub

    Public Function TryNotify(chatId As String, update As ReportBuilderVoiceWorkflowContextUpdate) As Boolean
        If String.IsNullOrWhiteSpace(chatId) OrElse update Is Nothing Then Return False

        Dim handler As Action(Of ReportBuilderVoiceWorkflowContextUpdate) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then Return False

        handler(update)
        Return True
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Action(Of ReportBuilderVoiceWorkflowContextUpdate) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub

End Module

''' <summary>
''' Publishes workflow status changes for a chat; the constants are the status kinds shared by
''' callers, though PublishStatus accepts any string.
''' </summary>
Public Module ReportBuilderWorkflowStatusService

    Public Const StatusRunQueued As String = "run_queued"
    Public Const StatusRunDispatched As String = "run_dispatched"
    Public Const StatusParameterPromptShown As String = "parameter_prompt_shown"
    Public Const StatusRunFailed As String = "run_failed"
    Public Const StatusRunCompleted As String = "run_completed"

    ''' <summary>
    ''' Returns True only when a voice handler is registered for the chat; the result of the
    ''' visible-status notification is ignored. A blank chat id returns False before any state
    ''' changes.
    ''' </summary>
    Public Function PublishStatus(chatId As String,
                                  statusKind As String,
                                  statusMessage As String,
                                  Optional sql As String = "",
                                  Optional errorText As String = "",
                                  Optional runId As String = "",
                                  Optional parameterNames As IEnumerable(Of String) = Nothing,
                                  Optional requiresUserAction As Boolean = False,
                                  Optional disposition As String = "",
                                  Optional userRequest As String = "",
                                  Optional userRequestRevision As Long = 0,
                                  Optional connectionName As String = "",
                                  Optional terminal As Boolean = False,
                                  Optional resultObservation As BridgitResultObservation = Nothing) As Boolean
        If String.IsNullOrWhiteSpace(chatId) Then Return False

        Dim context As BuilderChatContext = Nothing
        ' With no stored context a fresh one is built here and stored by the Upsert further down,
        ' so publishing a status also creates the chat's context.
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then
            context = New BuilderChatContext() With {.ChatId = chatId}
        End If

        Dim normalizedStatusKind = (If(statusKind, "")).Trim()
        Dim normalizedStatusMessage = (If(statusMessage, "")).Trim()
        Dim normalizedErrorText = (If(errorText, "")).Trim()
        Dim normalizedSql = (If(sql, "")).Trim()
        Dim normalizedDisposition = (If(disposition, "")).Trim()
        ' Disposition falls back to the status kind and then to "status"; e.g. disposition "" with
        ' status kind " run_failed " gives "run_failed".
        If String.IsNullOrWhiteSpace(normalizedDisposition) Then
            normalizedDisposition = normalizedStatusKind
        End If
        If String.IsNullOrWhiteSpace(normalizedDisposition) Then
            normalizedDisposition = "status"
        End If
        ' Names are trimmed, blanks dropped, and duplicates removed ignoring case while keeping
        ' the first spelling; e.g. {" Year", "year", ""} gives {"Year"}.
        Dim parameters As New List(Of String)()
        If parameterNames IsNot Nothing Then
            For Each item In parameterNames
                Dim normalizedName = (If(item, "")).Trim()
                If String.IsNullOrWhiteSpace(normalizedName) Then Continue For
                If parameters.Any(Function(existing) String.Equals(existing, normalizedName, StringComparison.OrdinalIgnoreCase)) Then Continue For
                parameters.Add(normalizedName)
            Next
        End If

        Dim normalizedUserRequest = (If(userRequest, "")).Trim()
        ' A blank request falls back to the context's latest request, and a revision of zero or
        ' less falls back to the context's latest revision.
        If String.IsNullOrWhiteSpace(normalizedUserRequest) Then
            normalizedUserRequest = (If(context.LatestUserRequest, "")).Trim()
        End If
        Dim normalizedUserRequestRevision = If(userRequestRevision > 0, userRequestRevision, context.LatestUserRequestRevision)
        Dim uiConfirmedAtUtc = DateTime.UtcNow
        ' With no run id given, the chat's last run id is reused so successive statuses of one run
        ' share it; only a chat without any run id gets a new guid in "N" format, 32 hex digits
        ' without dashes.
        Dim normalizedRunId = (If(runId, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedRunId) Then
            normalizedRunId = (If(context.LastWorkflowRunId, "")).Trim()
        End If
        If String.IsNullOrWhiteSpace(normalizedRunId) Then
            normalizedRunId = Guid.NewGuid().ToString("N")
        End If
        ' Visible text is the message, else the error text, else the status kind; e.g. an empty
        ' message with error "timeout" shows "timeout".
        Dim normalizedVisibleText = normalizedStatusMessage
        If String.IsNullOrWhiteSpace(normalizedVisibleText) AndAlso Not String.IsNullOrWhiteSpace(normalizedErrorText) Then
            normalizedVisibleText = normalizedErrorText
        End If
        If String.IsNullOrWhiteSpace(normalizedVisibleText) Then
            normalizedVisibleText = normalizedStatusKind
        End If

        context.LastWorkflowResultUserRequest = normalizedUserRequest
        context.LastWorkflowResultUserRequestRevision = normalizedUserRequestRevision
        context.LastWorkflowResultText = normalizedVisibleText
        ' Blank SQL keeps the previously stored SQL instead of erasing it, and the update below
        ' then reports that stored SQL.
        If Not String.IsNullOrWhiteSpace(normalizedSql) Then
            context.LastWorkflowResultSql = normalizedSql
        End If
        context.LastWorkflowResultDisposition = normalizedDisposition
        context.LastWorkflowResultUpdatedAtUtc = uiConfirmedAtUtc
        context.LastWorkflowStatusKind = normalizedStatusKind
        context.LastWorkflowStatusMessage = normalizedStatusMessage
        context.LastWorkflowRunId = normalizedRunId
        context.LastWorkflowErrorText = normalizedErrorText
        ' The same list instance is stored on the context and sent in the update.
        context.LastWorkflowParameterNames = parameters
        context.LastWorkflowRequiresUserAction = requiresUserAction
        ' An observation is stored, supplies the workspace id only when the context has none, and
        ' is registered as the query builder capability; the Upsert below registers it once more
        ' from LastResultObservation.
        If resultObservation IsNot Nothing Then
            context.LastResultObservation = resultObservation
            If String.IsNullOrWhiteSpace(context.WorkspaceId) Then
                context.WorkspaceId = (If(resultObservation.WorkspaceId, "")).Trim()
            End If
            BridgitWorkspaceContextRegistry.RegisterCapability(
                context.WorkspaceId,
                context.ConnectionName,
                context.ViewName,
                "query_builder",
                resultObservation)
        End If
        ' Only terminal statuses clear the in-flight flag, revision and start time; non-terminal
        ' statuses leave them as they were.
        If terminal Then
            context.WorkflowResultInFlight = False
            context.WorkflowResultInFlightUserRequestRevision = 0
            context.WorkflowResultInFlightStartedAtUtc = Nothing
        End If
        ' Upsert runs after all field updates because it also resolves a missing workspace id and
        ' refreshes the pending handoff from the stored state.
        BuilderChatContextRegistry.Upsert(context)
        ' The log records the kind, message, run id, flags and parameter names, but only whether
        ' SQL, error text or an observation were present.
        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.workflow_status_updated",
            $"status={normalizedStatusKind}; message={normalizedStatusMessage}; runId={normalizedRunId}; requiresUserAction={requiresUserAction}; hasSql={Not String.IsNullOrWhiteSpace(normalizedSql)}; hasError={Not String.IsNullOrWhiteSpace(normalizedErrorText)}; hasObservation={resultObservation IsNot Nothing}; containsRaw={resultObservation IsNot Nothing AndAlso resultObservation.ContainsRawValues}; params=[{String.Join(",", parameters)}]; userRev={normalizedUserRequestRevision}",
            connectionName,
            BridgitChatType.ReportBuilder.ToString())

        Dim update As New ReportBuilderVoiceWorkflowContextUpdate() With {
            .ChatId = chatId,
            .UserRequest = normalizedUserRequest,
            .UserRequestRevision = normalizedUserRequestRevision,
            .ResultText = normalizedVisibleText,
            .Sql = If(String.IsNullOrWhiteSpace(normalizedSql), context.LastWorkflowResultSql, normalizedSql),
            .Disposition = normalizedDisposition,
            .StatusKind = normalizedStatusKind,
            .StatusMessage = normalizedStatusMessage,
            .ErrorText = normalizedErrorText,
            .RunId = normalizedRunId,
            .ParameterNames = parameters,
            .RequiresUserAction = requiresUserAction,
            .OpenedReportHasEnabledParameters = context.OpenedReportHasEnabledParameters,
            .OpenedReportEnabledParameterNames = If(context.OpenedReportEnabledParameterNames, New List(Of String)()),
            .ResultObservationSummary = If(resultObservation Is Nothing, "", resultObservation.BuildPromptSummary(40)),
            .UpdatedAtUtc = uiConfirmedAtUtc
        }
        ' The visible handler runs first, then the voice handler; both get the same update object,
        ' so changes one handler makes to it are seen by the other.
        ReportBuilderWorkflowVisibleStatusRegistry.TryNotify(chatId, update)
        Return ReportBuilderVoiceWorkflowContextRegistry.TryNotify(chatId, update)
    End Function

End Module

''' <summary>
''' Every handler is stored as Func(Of String, Task), so synchronous and asynchronous registrations
''' share one map and replace each other.
''' </summary>
Public Module ReportBuilderSqlApplyRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Func(Of String, Task))(StringComparer.Ordinal)

    ''' <summary>
    ''' Wraps a synchronous handler so it runs to completion inside the call and hands back an
    ''' already completed task.
    ''' </summary>
    Public Sub Upsert(chatId As String, handler As Action(Of String))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        _handlers(chatId) = Function(sql As String)
                                handler(sql)
                                Return Task.CompletedTask
                            End Function
    End Sub

    Public Sub UpsertAsync(chatId As String, handler As Func(Of String, Task))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        _handlers(chatId) = handler
    End Sub

    ''' <summary>
    ''' Invokes the handler and drops the returned task, so for an async handler the call returns
    ''' once the handler reaches its first incomplete await, and True only means the call started.
    ''' </summary>
    Public Function TryApply(chatId As String, sql As String) As Boolean
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(sql) Then Return False

        Dim handler As Func(Of String, Task) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then Return False

        handler.Invoke(sql)
        Return True
    End Function

    ''' <summary>
    ''' Awaits the handler, so its exceptions surface to the caller; ConfigureAwait(False) lets the
    ''' continuation run off the caller's context.
    ''' </summary>
    Public Async Function TryApplyAsync(chatId As String, sql As String) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(sql) Then Return False

        Dim handler As Func(Of String, Task) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then Return False

        Await handler(sql).ConfigureAwait(False)
        Return True
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Func(Of String, Task) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub

End Module

Public Module ReportBuilderSqlPreviewRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Action(Of String))(StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of String))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        _handlers(chatId) = handler
    End Sub

    ''' <summary>
    ''' Blank SQL is rejected before the lookup, so the handler never receives an empty preview.
    ''' </summary>
    Public Function TryPreview(chatId As String, sql As String) As Boolean
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(sql) Then Return False

        Dim handler As Action(Of String) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then Return False

        handler(sql)
        Return True
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Action(Of String) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub

End Module

Public Module ReportBuilderOpenedReportRunRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Action(Of String))(StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Action(Of String))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        _handlers(chatId) = handler
    End Sub

    ''' <summary>
    ''' Unlike the SQL registries, an empty SQL still runs the report; Nothing is turned into an
    ''' empty string before the handler is called.
    ''' </summary>
    Public Function TryRun(chatId As String, Optional sqlToApplyBeforeRun As String = "") As Boolean
        If String.IsNullOrWhiteSpace(chatId) Then Return False

        Dim handler As Action(Of String) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then Return False

        handler(If(sqlToApplyBeforeRun, ""))
        Return True
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Action(Of String) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub

End Module

''' <summary>
''' Parameters and variable filters handed to a chat's apply handler in one call.
''' </summary>
Public Class ReportBuilderStoredParameterBundle

    Public Property Parameters As New List(Of ViewParameter)()
    Public Property VariableFilters As New List(Of VDMVariableFilter)()
    Public Property PreserveExactParameters As Boolean

End Class

Public Module ReportBuilderStoredParameterApplyRegistry

    Private ReadOnly _handlers As New ConcurrentDictionary(Of String, Func(Of ReportBuilderStoredParameterBundle, Boolean))(StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, handler As Func(Of ReportBuilderStoredParameterBundle, Boolean))
        If String.IsNullOrWhiteSpace(chatId) OrElse handler Is Nothing Then Return
        _handlers(chatId) = handler
    End Sub

    ''' <summary>
    ''' Wraps a nonempty parameter list in a bundle with no filters and PreserveExactParameters
    ''' False, then defers to the bundle overload, which clones the parameters once more.
    ''' </summary>
    Public Function TryApply(chatId As String, parameters As IReadOnlyList(Of ViewParameter)) As Boolean
        If parameters Is Nothing OrElse parameters.Count = 0 Then Return False

        Return TryApply(
            chatId,
            New ReportBuilderStoredParameterBundle() With {
                .Parameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(parameters)
            })
    End Function

    Public Function TryApply(chatId As String, bundle As ReportBuilderStoredParameterBundle) As Boolean
        If String.IsNullOrWhiteSpace(chatId) OrElse bundle Is Nothing Then Return False
        ' A bundle must carry at least one parameter or one variable filter, otherwise nothing is
        ' applied.
        If (bundle.Parameters Is Nothing OrElse bundle.Parameters.Count = 0) AndAlso (bundle.VariableFilters Is Nothing OrElse bundle.VariableFilters.Count = 0) Then Return False

        Dim handler As Func(Of ReportBuilderStoredParameterBundle, Boolean) = Nothing
        If Not _handlers.TryGetValue(chatId, handler) OrElse handler Is Nothing Then Return False

        ' The handler receives a new bundle built from the clone results, not the caller's object,
        ' and its Boolean is returned as is.
        Return handler(New ReportBuilderStoredParameterBundle() With {
            .Parameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(bundle.Parameters),
            .VariableFilters = ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(bundle.VariableFilters),
            .PreserveExactParameters = bundle.PreserveExactParameters
        })
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim handler As Func(Of ReportBuilderStoredParameterBundle, Boolean) = Nothing
        _handlers.TryRemove(chatId, handler)
    End Sub

End Module
