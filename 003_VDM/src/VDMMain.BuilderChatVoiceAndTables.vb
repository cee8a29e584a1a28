' Form-side helpers for the report builder's AI chat web view: they focus its message composer,
' set its thinking status, push voice workflow results and runtime context into a live voice
' session, and add a table to the report's linking canvas. Each voice push first asks the web view
' whether a voice session is active, then pushes, then writes a chat event plus a
' context-freshness record whose status ("fresh", "stale_or_unavailable" or "stale_or_failed")
' matches the outcome. The async helpers recheck the chat control and the form's disposal state
' after every await. AddReportTable raises shared global flags while it works, clears them in its
' Finally block, and then refreshes the builder chat.
Option Compare Text

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Gives focus to the chat control and its composer twice: once after the optional delay, and
    ''' again 250 ms later. Any exception is swallowed, so a failed focus attempt never reaches the
    ''' caller.
    ''' </summary>
    Private Async Function FocusBuilderChatComposerAsync(delayMs As Integer) As Task
        If builderAiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return

        Try
            If delayMs > 0 Then
                Await Task.Delay(delayMs)
            End If

            ' The form may have closed or the chat may have been cleared during the await, so the
            ' state is checked again before the control is touched.
            If builderAiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return
            builderAiChat.Focus()
            Await AiChatWebViewEnhancements.FocusComposerAsync(builderAiChat)

            Await Task.Delay(250)

            If builderAiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return
            builderAiChat.Focus()
            Await AiChatWebViewEnhancements.FocusComposerAsync(builderAiChat)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Declared as Async Sub, so callers cannot await it or observe failures, and exceptions from
    ''' the status call are discarded here.
    ''' </summary>
    Private Async Sub SetBuilderChatThinkingStatus(status As String)
        If builderAiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return

        Try
            Await AiChatWebViewEnhancements.SetReportBuilderThinkingStatusAsync(builderAiChat, status)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fire-and-forget like the status setter. The push is skipped when the update is missing or no
    ''' voice session is active for the update's chat id.
    ''' </summary>
    Private Async Sub NotifyBuilderChatVoiceWorkflowResult(update As ReportBuilderVoiceWorkflowContextUpdate)
        If update Is Nothing OrElse builderAiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return

        ' This check sits outside the Try block and passes False, so it never uses the
        ' conversation fallback that runtime pushes can enable.
        If Not Await AiChatWebViewEnhancements.IsReportBuilderVoiceSessionActiveAsync(builderAiChat, update.ChatId, False) Then Return

        Try
            Dim pushed As Boolean = Await AiChatWebViewEnhancements.NotifyReportBuilderVoiceWorkflowResultAsync(builderAiChat, update)

            If pushed Then
                ' Only the lengths of the result text and SQL and a HasSql flag are logged, not
                ' their content. Missing fields are logged as empty strings.
                BridgitChatLogger.LogEvent(
                    If(update.ChatId, ""),
                    "reportbuilder.voice_workflow_result_context_pushed",
                    New With {
                        .UserRequest = If(update.UserRequest, ""),
                        .Disposition = If(update.Disposition, ""),
                        .StatusKind = If(update.StatusKind, ""),
                        .RunId = If(update.RunId, ""),
                        .ResultTextLength = If(update.ResultText, "").Length,
                        .SqlLength = If(update.Sql, "").Length,
                        .HasSql = Not String.IsNullOrWhiteSpace(update.Sql),
                        .RequiresUserAction = update.RequiresUserAction
                    },
                    "",
                    MainBuilderChatIdPrefix
                )
                ' Records that the latest workflow result reached the voice session, along with
                ' the request revision it belongs to.
                LogBuilderChatVoiceContextFreshness(
                    update.ChatId,
                    "latest_workflow_result",
                    "fresh",
                    "workflow_result_context_push_succeeded",
                    update.UserRequest,
                    update.UserRequestRevision,
                    update.Disposition,
                    If(update.ResultText, "").Length,
                    Not String.IsNullOrWhiteSpace(update.Sql),
                    "",
                    False
                )
            Else
                ' A False return from the push is logged as an unavailable web view or voice
                ' channel, which is kept distinct from the exception case below.
                BridgitChatLogger.LogEvent(
                    If(update.ChatId, ""),
                    "reportbuilder.voice_workflow_result_context_push_failed",
                    New With {
                        .UserRequest = If(update.UserRequest, ""),
                        .Disposition = If(update.Disposition, ""),
                        .StatusKind = If(update.StatusKind, ""),
                        .RunId = If(update.RunId, ""),
                        .ResultTextLength = If(update.ResultText, "").Length,
                        .SqlLength = If(update.Sql, "").Length,
                        .HasSql = Not String.IsNullOrWhiteSpace(update.Sql),
                        .Failure = "webview_or_voice_channel_unavailable"
                    },
                    "",
                    MainBuilderChatIdPrefix
                )
                LogBuilderChatVoiceContextFreshness(
                    update.ChatId,
                    "latest_workflow_result",
                    "stale_or_unavailable",
                    "workflow_result_context_push_unavailable",
                    update.UserRequest,
                    update.UserRequestRevision,
                    update.Disposition,
                    If(update.ResultText, "").Length,
                    Not String.IsNullOrWhiteSpace(update.Sql),
                    "",
                    False
                )
            End If
        Catch ex As Exception
            ' The exception payload carries only the request, the disposition and the error
            ' message.
            BridgitChatLogger.LogEvent(
                If(update.ChatId, ""),
                "reportbuilder.voice_workflow_result_context_push_failed",
                New With {
                    .UserRequest = If(update.UserRequest, ""),
                    .Disposition = If(update.Disposition, ""),
                    .Failure = "exception",
                    .ErrorMessage = ex.Message
                },
                "",
                MainBuilderChatIdPrefix
            )
            ' The freshness record reports zero length and no SQL here, whatever the update held,
            ' and puts the exception message in the detail slot.
            LogBuilderChatVoiceContextFreshness(
                update.ChatId,
                "latest_workflow_result",
                "stale_or_failed",
                "workflow_result_context_push_exception",
                update.UserRequest,
                update.UserRequestRevision,
                update.Disposition,
                0,
                False,
                ex.Message,
                False
            )
        End Try
    End Sub

    ''' <summary>
    ''' Must run on the UI thread. When called from another thread it re-posts itself through
    ''' BeginInvoke and returns at once. The chat id is read from the control's Tag, and a missing
    ''' or blank Tag ends the call silently.
    ''' </summary>
    Private Async Sub NotifyBuilderChatVoiceRuntimeContextChanged(reason As String)
        If builderAiChat Is Nothing Then Return

        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf NotifyBuilderChatVoiceRuntimeContextChanged), New Object() {reason})
            Return
        End If

        Dim chatId As String = TryCast(builderAiChat.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Await NotifyBuilderChatVoiceRuntimeContextChangedAsync(chatId, reason)
    End Sub

    Private Async Function NotifyBuilderChatVoiceRuntimeContextChangedAsync(chatId As String, reason As String) As Task
        If String.IsNullOrWhiteSpace(chatId) OrElse builderAiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return

        ' The fallback is enabled only for this reason, compared without case:
        ' "ReportBuilder_Context_Changed" gives True, while any other reason or Nothing gives
        ' False. The same flag drives both the activity check and the push.
        Dim includeConversationFallback As Boolean = String.Equals(If(reason, ""), "reportbuilder_context_changed", StringComparison.OrdinalIgnoreCase)

        If Not Await AiChatWebViewEnhancements.IsReportBuilderVoiceSessionActiveAsync(builderAiChat, chatId, includeConversationFallback) Then Return

        Try
            Dim pushed As Boolean = Await AiChatWebViewEnhancements.NotifyReportBuilderVoiceRuntimeContextAsync(builderAiChat, chatId, includeConversationFallback)

            If pushed Then
                BridgitChatLogger.LogEvent(
                    chatId,
                    "reportbuilder.voice_runtime_context_pushed",
                    New With {
                        .Reason = If(reason, ""),
                        .IncludeConversationFallback = includeConversationFallback,
                        .AutoRunEnabled = builderChatAutoRunEnabled,
                        .PreviewChangesEnabled = builderChatPreviewChangesEnabled
                    },
                    "",
                    MainBuilderChatIdPrefix
                )
                ' Runtime pushes carry no user request, so the request, revision, disposition,
                ' length and SQL slots get empty or zero values, and the reason goes in the detail
                ' slot.
                LogBuilderChatVoiceContextFreshness(chatId, "runtime", "fresh", "runtime_context_push_succeeded", "", 0L, "", 0, False, reason, includeConversationFallback)
            Else
                BridgitChatLogger.LogEvent(
                    chatId,
                    "reportbuilder.voice_runtime_context_push_failed",
                    New With {
                        .Reason = If(reason, ""),
                        .IncludeConversationFallback = includeConversationFallback,
                        .Failure = "webview_or_voice_channel_unavailable"
                    },
                    "",
                    MainBuilderChatIdPrefix
                )
                LogBuilderChatVoiceContextFreshness(chatId, "runtime", "stale_or_unavailable", "runtime_context_push_unavailable", "", 0L, "", 0, False, reason, includeConversationFallback)
            End If
        Catch ex As Exception
            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.voice_runtime_context_push_failed",
                New With {
                    .Reason = If(reason, ""),
                    .IncludeConversationFallback = includeConversationFallback,
                    .Failure = "exception",
                    .ErrorMessage = ex.Message
                },
                "",
                MainBuilderChatIdPrefix
            )
            ' When the reason is blank, the exception message is used as the detail instead.
            LogBuilderChatVoiceContextFreshness(chatId, "runtime", "stale_or_failed", "runtime_context_push_exception", "", 0L, "", 0, False, If(String.IsNullOrWhiteSpace(reason), ex.Message, reason), includeConversationFallback)
        End Try
    End Function

    ''' <summary>
    ''' The two global flags are set before the Try block, so the Finally block clears them on every
    ''' path that enters it.
    ''' </summary>
    Friend Async Sub AddReportTable(tableName As String, Optional addToList As Boolean = False, Optional listView As ViewInfo = Nothing)
        GlobalVars.AppConnections.InThread = True
        GlobalVars.TableAddedForDrag = True
        Try
        ' The name is normalised through the identifier lookup before it is used for any
        ' prefixing, existence check or field lookup.
        tableName = GlobalVars.IdentifierLookupName(tableName)

        ' Report tables are created lazily, only when the progress bar is hidden and they have not
        ' been created yet.
        If ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never And Not GlobalVars.VDMReportTablesCreated Then
            VDMLinking.CreateReportTables(GlobalVars.RunInfo.View, True, False)
        End If

        ' If the selected connection is reported as in use, nothing is added and a warning is
        ' logged instead.
        Dim connectionInUse As Boolean = Await CheckConnectionInUseAsync(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), 5, "(Add Table)", False)
        Dim connection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)

        If Not connectionInUse Then
            Dim newTable As New VDMTable With {.TableName = tableName}
            ' The connection is assigned here only in multiple-database mode. The existence check
            ' further down, however, assigns the selected connection unconditionally once a new
            ' table is accepted.
            If GlobalVars.VDMSettings.MultipleDatabase Then
                newTable.Connection = GlobalVars.AppConnections.SelectedConnection
            End If
            SetVDMTablePrefix(newTable)

            ' A "Database Files" table with no registered connection gets one created and
            ' registered on the spot. In both branches the file-table info is attached to the
            ' connection so the fields can be read.
            If newTable.Connection = "Database Files" And connection Is Nothing Then
                Dim fileConnection As New ConnectionSchema()
                fileConnection.ConnectionName = "Database Files"
                GlobalVars.AppConnections.AddConnection(fileConnection)
                connection = fileConnection
                Dim fileInfo As FileTable = GetFileTable(newTable.TableName)
                connection.DataFileInfo = fileInfo
            ElseIf connection IsNot Nothing AndAlso connection.ConnectionName = "Database Files" Then
                Dim fileInfo As FileTable = GetFileTable(newTable.TableName)
                connection.DataFileInfo = fileInfo
            End If

            ' A table that already exists is not added again. For a new table, its canvas bounds
            ' are reserved before it joins ReportTables; then its fields are loaded, historical
            ' links are restored, its visual is created and the panel is invalidated to repaint.
            If Not CheckIfTableExists(newTable) Then
                ReserveNewLinkingTableBounds(newTable)
                GlobalVars.RunInfo.View.ReportTables.Add(newTable)
                GlobalVars.RunInfo.View.SourceTables.Add(newTable.TableAlias)
                newTable.Connection = GlobalVars.AppConnections.SelectedConnection
                VDMLinking.GetTableFields(GlobalVars.RunInfo.View, newTable.TableName, newTable.TableAlias, newTable.TablePrefix, GlobalVars.AppConnections.SelectedConnection)
                AddHistoricalLinks(newTable)
                CreateTable(GlobalVars.RunInfo.View, newTable.TableAlias, True)
                PanelLinking.Invalidate()
            End If

            ' Field insertion runs even when the table already existed, because it depends only on
            ' the AddTableToList flag.
            If GlobalVars.AppConnections.AddTableToList Then
                ' A caller-supplied view takes precedence over the current view.
                Dim view As ViewInfo = If(listView, GlobalVars.RunInfo.ReturnView())
                Dim listTable As VDMTable = ReturnVDMTable(view, GlobalVars.AppConnections.AddTableToListName)
                ' A failure stops insertion at that field, logs the error and refreshes the
                ' badges. Fields inserted before the failure stay in the view.
                Try
                    For i As Integer = 0 To listTable.Fields.Count - 1
                        Dim field As New ReportField()
                        field.Field = listTable.Fields(i).FieldName
                        ' The schema prefix and its dot are removed, so "dbo.Orders" with the
                        ' prefix "dbo" becomes "Orders".
                        field.Table = listTable.TableName.Replace(listTable.TablePrefix & ".", "")
                        field.Schema = listTable.TablePrefix
                        field.Type = "Data Field"
                        field.Connection = GlobalVars.AppConnections.SelectedConnection
                        view.ReportFields.Add(field)
                        field.InsertToList(True, view)
                    Next
                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding field: " & ex.Message, False, "", "Error", 29739, connection, Nothing)
                    PrepBadges()
                End Try
            End If
        Else
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & connection.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19639, connection, Nothing)
        End If

        Finally
        ' These flags are cleared on the added and canceled paths and after an error, and
        ' AddTableToList is reset so the next add does not repeat the field insertion.
        GlobalVars.TableAddedForDrag = False
        GlobalVars.AppConnections.InThread = False
        GlobalVars.AppConnections.AddTableToList = False
        End Try
        ' Runs after the Finally block, so the chat is refreshed only when no exception escaped
        ' the outer Try. Such an exception would leave this Async Sub unhandled.
        RefreshBuilderChatAfterReportDefinitionChange()
    End Sub

End Class
