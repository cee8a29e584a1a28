' Defers and retries the builder chat refresh for a context, resets the chat's voice boundary, and
' sends SQL returned by the chat into the report builder editor. Each entry point first checks
' that the form is not disposed. The chat-bound paths also require builderAiChat's Tag to equal
' the context id, because the chat can be swapped during an await. Returned SQL is moved onto the
' UI thread, cleaned and formatted by PrepareReportBuilderSqlForEditorAsync, then applied or
' previewed.
Imports System.Threading
Imports DevExpress.AIIntegration.WinForms.Chat

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Async Sub RefreshBuilderChatForCurrentContextDeferred(contextId As String, forceReload As Boolean, resetVoiceBoundary As Boolean)

        Try
            ' Up to six attempts are made. The first waits 100 ms and later ones wait 300 ms, so
            ' the loop gives up after about 1.6 s. It stops early once a refresh reports success.
            For attempt As Integer = 1 To 6
                Await Task.Delay(If(attempt = 1, 100, 300))

                If IsDisposed OrElse Disposing Then Return

                If InvokeRequired Then
                    ' Off the UI thread, a single attempt is marshalled and the loop ends, so that
                    ' attempt's result is never checked and it is not retried.
                    BeginInvoke(New Action(Sub() RefreshBuilderChatForCurrentContextIfActive(contextId, forceReload, resetVoiceBoundary)))
                    Return
                End If

                If RefreshBuilderChatForCurrentContextIfActive(contextId, forceReload, resetVoiceBoundary) Then Return
            Next
        Catch ex As Exception
        End Try

    End Sub

    Private Async Sub ResetBuilderChatVoiceBoundaryForContext(contextId As String, reason As String)

        If builderAiChat Is Nothing OrElse IsDisposed OrElse Disposing Then Return

        Dim chat As AIChatControl = builderAiChat
        If Not String.Equals(TryCast(chat.Tag, String), contextId, StringComparison.Ordinal) Then Return

        Try
            Dim reset As Boolean = Await AiChatWebViewEnhancements.ResetReportBuilderVoiceBoundaryAsync(chat, contextId, reason)

            If Not String.IsNullOrWhiteSpace(contextId) Then
                BridgitChatLogger.LogEvent(contextId, If(reset, "reportbuilder.voice_boundary_reset", "reportbuilder.voice_boundary_reset_failed"), New With {.Reason = If(reason, "")}, "", MainBuilderChatIdPrefix)
            End If

            ' This re-checks state after the await, since the chat may have been replaced,
            ' disposed or retagged meanwhile. In that case no notification is sent.
            If Not reset OrElse Not ReferenceEquals(builderAiChat, chat) OrElse chat.IsDisposed OrElse Not String.Equals(TryCast(chat.Tag, String), contextId, StringComparison.Ordinal) Then Return

            Await NotifyBuilderChatVoiceRuntimeContextChangedAsync(contextId, "reportbuilder_context_changed")
        Catch ex As Exception
        End Try

    End Sub

    Private Async Function ApplyBuilderChatReturnedSqlAsync(sql As String) As Task

        If String.IsNullOrWhiteSpace(sql) Then Return

        If InvokeRequired Then
            ' RunContinuationsAsynchronously stops the awaiting caller from resuming inline inside
            ' TrySetResult on the UI thread. A failure sets False instead of faulting, so
            ' exceptions from the UI-thread run never reach the caller.
            Dim completion As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            BeginInvoke(New Action(Async Sub()
                                       Try
                                           Await ApplyBuilderChatReturnedSqlAsync(sql)
                                           completion.TrySetResult(True)
                                       Catch ex As Exception
                                           completion.TrySetResult(False)
                                       End Try
                                   End Sub))
            Await completion.Task
            Return
        End If

        Dim sqlForEditor As String = Await PrepareReportBuilderSqlForEditorAsync(sql, CancellationToken.None)

        If Not String.IsNullOrWhiteSpace(sqlForEditor) Then
            HideReportBuilderSuccessfulQueryFeedback("", "successfulQuery")
            ' When auto-run is on, the SQL is applied and run. Otherwise it is only previewed.
            ApplyOrPreviewReportBuilderSql(sqlForEditor, True, builderChatAutoRunEnabled, Not builderChatAutoRunEnabled)
        End If

    End Function

    Private Async Function PrepareReportBuilderSqlForEditorAsync(sql As String,
                                                                Optional cancellationToken As CancellationToken = Nothing) As Task(Of String)

        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Dim sanitized As String = VDMMain.NormalizeAdvancedQueryEditorSqlReadback(VDMMain.NormalizeReportBuilderReturnedSqlText(sql))

        If String.IsNullOrWhiteSpace(sanitized) Then Return ""

        ' If normalization changed more than formatting, the code falls back to the trimmed
        ' original so the query's content is kept.
        If Not ReportBuilderSqlAuthority.FormattingEquivalent(sql, sanitized) Then
            sanitized = sql.Trim()
        End If

        Dim rawCurrentSql As String = (TryCast(builderAiChat?.Tag, String))
        Dim formatted As String = Await ReportBuilderSqlEditorFormattingService.FormatForEditorAsync(
        sanitized,
        rawCurrentSql,
        cancellationToken)
        Dim visibleFormatted As String = VDMMain.NormalizeAdvancedQueryEditorSqlReadback(VDMMain.NormalizeReportBuilderReturnedSqlText(formatted))
        ' The normalized text is returned only when it differs from the formatter's output in
        ' formatting alone. Otherwise the formatter's output is kept.
        If ReportBuilderSqlAuthority.FormattingEquivalent(formatted, visibleFormatted) Then
            Return visibleFormatted
        End If

        Return formatted

    End Function

End Class
