' Writes one-line Bridgit statistics to the application log, with one method per stage of a chat
' turn, each using its own event ID. Each method gathers key=value segments joined by "; ", and
' all of them end in Write, which adds a section prefix, caps the message and calls WriteLog with
' the current view as job name and the selected connection. Clean makes every value single-line
' and pipe-free, and the lookups of connection, view and request text swallow their own errors so
' logging cannot break a turn.
Imports Microsoft.Extensions.AI

''' <summary>
''' Structured Bridgit stats logging.
''' </summary>
Friend Module BridgitTextLog
    Private Const Prefix As String = "[Ask Bridgit]"
    Private Const MaxMessageLength As Integer = 2000
    Private Const MaxPreviewLength As Integer = 120
    ''' <summary>
    ''' Marker that may be embedded in a user message; it is removed before the request is measured
    ''' or previewed.
    ''' </summary>
    Private Const ChatIdPrefix As String = "[[BRIDGIT_CHAT_ID:"
    Private Const ChatIdSuffix As String = "]]"
    ''' <summary>
    ''' Event IDs, one per public log method, numbered consecutively from turn start to voice
    ''' transcript.
    ''' </summary>
    Friend Const EventTurnStarted As Integer = 11820
    Friend Const EventRouteSelected As Integer = 11821
    Friend Const EventKnowledgeUsed As Integer = 11822
    Friend Const EventAgentCompleted As Integer = 11823
    Friend Const EventSqlPrepared As Integer = 11824
    Friend Const EventTurnCompleted As Integer = 11825
    Friend Const EventTurnFailed As Integer = 11826
    Friend Const EventVoiceTranscript As Integer = 11827

    Friend Sub LogTurnStarted(chatId As String, settings As BridgeitSettings, messages As IEnumerable(Of ChatMessage))
        ' request_length counts the marker-stripped, trimmed text before any truncation, while the
        ' preview is capped at 120 characters plus "..." and left out when empty.
        Dim requestText As String = ExtractLatestUserMessage(messages)
        Dim segments As New List(Of String) From {
            $"mode={ResolveChatType(settings)}",
            $"connection={ResolveConnectionName(chatId)}",
            $"view={ResolveViewName()}",
            $"request_length={requestText.Length}"
        }

        Dim previewText As String = Preview(requestText)
        If Not String.IsNullOrWhiteSpace(previewText) Then
            segments.Add($"preview=""{previewText}""")
        End If

        Write("Turn started. " & String.Join("; ", segments), "Info", EventTurnStarted, chatId)
    End Sub

    Friend Sub LogRouteSelected(chatId As String, routeName As String, Optional intent As String = "", Optional queryAction As String = "")
        ' A limit of 0 in Clean only flattens whitespace and pipes without truncating; the whole
        ' message is capped later in Write.
        Dim segments As New List(Of String) From {
            $"route={Clean(routeName, 0)}"
        }
        If Not String.IsNullOrWhiteSpace(intent) Then
            segments.Add($"intent={Clean(intent, 0)}")
        End If
        If Not String.IsNullOrWhiteSpace(queryAction) Then
            segments.Add($"query_action={Clean(queryAction, 0)}")
        End If

        Write("Route selected. " & String.Join("; ", segments), "Info", EventRouteSelected, chatId)
    End Sub

    Friend Sub LogKnowledgeUsed(context As ReportBuilderRequestContext, selection As KnowledgeRetrievalSelection)
        ' Nothing is logged without both a context and a selection; each count is 0 for a null
        ' list.
        If context Is Nothing OrElse selection Is Nothing Then
            Return
        End If

        Dim segments As New List(Of String) From {
            $"join_rules={SafeCount(selection.JoinRules)}",
            $"examples={SafeCount(selection.ExampleReports)}",
            $"successful_queries={SafeCount(selection.SuccessfulQueries)}",
            $"repair_lessons={SafeCount(selection.RepairLessons)}",
            $"memories={SafeCount(selection.Memories)}"
        }
        Write("Knowledge used. " & String.Join("; ", segments), "Info", EventKnowledgeUsed, context.ChatId)
    End Sub

    Friend Sub LogAgentCompleted(chatId As String, stageName As String, model As String, responseId As String, startedAtUtc As DateTime, Optional usage As BridgitTokenUsage = Nothing)
        Dim segments As New List(Of String) From {
            $"stage={Clean(stageName, 0)}",
            $"model={Clean(model, 0)}",
            $"response={Clean(responseId, 0)}",
            $"elapsed_ms={ElapsedMs(startedAtUtc)}"
        }
        segments.AddRange(BridgitTokenUsageExtractor.FormatDetails(usage))

        ' The stage name becomes the section, e.g. a stage named Sql is logged under "[Ask Bridgit
        ' - Sql]".
        Write("Agent completed. " & String.Join("; ", segments), "Info", EventAgentCompleted, chatId, sectionSuffix:=stageName)
    End Sub

    Friend Sub LogSqlPrepared(context As ReportBuilderRequestContext, disposition As String, sql As String)
        ' Only the SQL length is logged, never its text, and blank SQL logs nothing.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return
        End If

        Dim displayedDisposition As String = (If(disposition, "")).Trim()
        If String.IsNullOrWhiteSpace(displayedDisposition) Then
            ' A blank disposition is reported as auto_run_requested when the opened report asked
            ' to run, otherwise as prepared.
            displayedDisposition = If(context.OpenedReportRunRequested, "auto_run_requested", "prepared")
        End If
        ' preview_only, blocked and review_only, in any casing, are logged as Warning; everything
        ' else is logged as Info.
        Dim logType As String = If(IsWarningDisposition(displayedDisposition), "Warning", "Info")

        Dim segments As New List(Of String) From {
            $"disposition={Clean(displayedDisposition, 0)}",
            $"sql_length={If(sql, "").Length}"
        }
        Write("SQL prepared. " & String.Join("; ", segments), logType, EventSqlPrepared, context.ChatId)
    End Sub

    Friend Sub LogTurnCompleted(chatId As String, mode As String, responseId As String, responseText As String, startedAtUtc As DateTime, Optional usage As BridgitTokenUsage = Nothing)
        Dim segments As New List(Of String) From {
            $"mode={Clean(mode, 0)}",
            $"response={Clean(responseId, 0)}",
            $"elapsed_ms={ElapsedMs(startedAtUtc)}",
            $"response_length={If(responseText, "").Length}"
        }
        segments.AddRange(BridgitTokenUsageExtractor.FormatDetails(usage))

        Write("Turn completed. " & String.Join("; ", segments), "Info", EventTurnCompleted, chatId)
    End Sub

    Friend Sub LogTurnFailed(chatId As String, mode As String, ex As Exception, startedAtUtc As DateTime)
        Dim segments As New List(Of String) From {
            $"mode={Clean(mode, 0)}",
            $"elapsed_ms={ElapsedMs(startedAtUtc)}",
            $"error={Clean(If(ex?.Message, ""), 700)}"
        }
        ' Cancellations are logged as Warning rather than Error; a null exception counts as Error.
        Dim logType As String = If(TypeOf ex Is OperationCanceledException, "Warning", "Error")

        Write("Turn failed. " & String.Join("; ", segments), logType, EventTurnFailed, chatId)
    End Sub

    Friend Sub LogVoiceTranscript(chatId As String, speaker As String, transcript As String, Optional sourceEvent As String = "")
        ' Blank transcripts are skipped; kept ones are capped at 1200 characters and logged under
        ' the "voice" section.
        If String.IsNullOrWhiteSpace(transcript) Then
            Return
        End If

        Dim segments As New List(Of String) From {
            $"speaker={Clean(speaker, 0)}",
            $"source={Clean(sourceEvent, 0)}",
            $"transcript=""{Clean(transcript, 1200)}"""
        }
        Write("Voice transcript. " & String.Join("; ", segments), "Info", EventVoiceTranscript, chatId, sectionSuffix:="voice")
    End Sub

    Private Sub Write(message As String, logType As String, eventId As Integer, chatId As String, Optional sectionSuffix As String = "")
        Try
            WriteLog(
                ProcessID, ResolveJobName(),
                $"{ResolvePrefix(sectionSuffix)} {Clean(message, MaxMessageLength)}",
                False, "",
                logType, eventId,
                AppConnections.ReturnConnection(AppConnections.SelectedConnection),
                Nothing
            )
        Catch
            ' Logging must not affect a Bridgit request.
        End Try
    End Sub

    Private Function ResolvePrefix(sectionSuffix As String) As String
        ' The suffix is flattened and capped at 80 characters; a blank one keeps the plain "[Ask
        ' Bridgit]" prefix.
        Dim suffix As String = Clean(sectionSuffix, 80)
        If String.IsNullOrWhiteSpace(suffix) Then
            Return Prefix
        End If

        Return $"[Ask Bridgit - {suffix}]"
    End Function

    ''' <summary>
    ''' Null settings are reported as the default Bridgit chat type.
    ''' </summary>
    Private Function ResolveChatType(settings As BridgeitSettings) As String
        If settings Is Nothing Then
            Return BridgitChatType.Bridgit.ToString()
        End If

        Return settings.ChatType.ToString()
    End Function

    ''' <summary>
    ''' Tries the designer chat registry, then the viewer voice registry, then the app's selected
    ''' connection; a failure or blank name at one step moves on to the next, and only a failure at
    ''' the last step returns an empty name.
    ''' </summary>
    Private Function ResolveConnectionName(chatId As String) As String
        Try
            Dim designerContext As BuilderChatContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso
               BuilderChatContextRegistry.TryGet(chatId, designerContext) AndAlso
               designerContext IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(designerContext.ConnectionName) Then
                Return Clean(designerContext.ConnectionName, 0)
            End If
        Catch
        End Try

        Try
            Dim viewerContext As ReportViewerVoiceContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso
               ReportViewerVoiceContextRegistry.TryGet(chatId, viewerContext) AndAlso
               viewerContext IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(viewerContext.ConnectionName) Then
                Return Clean(viewerContext.ConnectionName, 0)
            End If
        Catch
        End Try

        Try
            Return Clean(AppConnections.SelectedConnection, 0)
        Catch
            Return ""
        End Try
    End Function

    Private Function ResolveViewName() As String
        Try
            ' Empty when there is no run info or view, so the log line shows view= with nothing
            ' after it.
            If RunInfo IsNot Nothing AndAlso RunInfo.View IsNot Nothing Then
                Return Clean(RunInfo.View.ViewName, 0)
            End If
        Catch
        End Try

        Return ""
    End Function

    Private Function ResolveJobName() As String
        Dim viewName As String = ResolveViewName()
        If Not String.IsNullOrWhiteSpace(viewName) Then
            Return viewName
        End If

        ' Fallback job name when no view is open.
        Return "Ask Bridgit"
    End Function

    Private Function ExtractLatestUserMessage(messages As IEnumerable(Of ChatMessage)) As String
        If messages Is Nothing Then
            Return ""
        End If

        Try
            ' Scans from the newest message back, skipping non-user messages and user messages
            ' that are blank once the marker is gone; any error yields an empty string.
            Dim allMessages As List(Of ChatMessage) = messages.Where(Function(message) message IsNot Nothing).ToList()
            For index As Integer = allMessages.Count - 1 To 0 Step -1
                Dim currentMessage As ChatMessage = allMessages(index)
                If currentMessage.Role <> ChatRole.User Then
                    Continue For
                End If

                Dim text As String = StripChatIdMarker(If(currentMessage.Text, ""))
                If Not String.IsNullOrWhiteSpace(text) Then
                    Return text.Trim()
                End If
            Next
        Catch
        End Try

        Return ""
    End Function

    Private Function StripChatIdMarker(value As String) As String
        Dim result As String = If(value, "")
        Dim prefixIndex As Integer = result.IndexOf(ChatIdPrefix, StringComparison.Ordinal)
        If prefixIndex < 0 Then
            Return result
        End If

        ' Only the first marker is removed, and one with no closing "]]" leaves the text as is;
        ' e.g. "Hi [[BRIDGIT_CHAT_ID:abc]] there" becomes "Hi  there" with the inner double space
        ' kept.
        Dim suffixIndex As Integer = result.IndexOf(ChatIdSuffix, prefixIndex, StringComparison.Ordinal)
        If suffixIndex <= prefixIndex Then
            Return result
        End If

        Return (result.Substring(0, prefixIndex) & result.Substring(suffixIndex + ChatIdSuffix.Length)).Trim()
    End Function

    Private Function Preview(value As String) As String
        Return Clean(value, MaxPreviewLength)
    End Function

    Private Function Clean(value As String, maxLength As Integer) As String
        ' Line breaks become spaces and pipes become slashes, then whitespace runs collapse, so
        ' each value stays on one log line.
        Dim result As String = (If(value, "")).Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Replace("|", "/")
        result = System.Text.RegularExpressions.Regex.Replace(result, "\s+", " ").Trim()
        ' Truncation trims trailing spaces before adding "...", so output can be three characters
        ' over the limit, e.g. "hello world" with limit 6 gives "hello...".
        If maxLength > 0 AndAlso result.Length > maxLength Then
            result = result.Substring(0, maxLength).TrimEnd() & "..."
        End If
        Return result
    End Function

    Private Function ElapsedMs(startedAtUtc As DateTime) As Long
        ' An unset start time (the default DateTime) and a start in the future both give 0 instead
        ' of a huge or negative duration.
        If startedAtUtc = Nothing Then
            Return 0
        End If

        Dim elapsed As TimeSpan = DateTime.UtcNow - startedAtUtc
        If elapsed < TimeSpan.Zero Then
            Return 0
        End If

        ' CLng rounds the fractional milliseconds to the nearest whole number.
        Return CLng(elapsed.TotalMilliseconds)
    End Function

    Private Function SafeCount(Of T)(items As IEnumerable(Of T)) As Integer
        If items Is Nothing Then
            Return 0
        End If

        Try
            ' Enumerates the sequence to count it; a failure during enumeration counts as 0 rather
            ' than stopping the log.
            Return items.Count()
        Catch
            Return 0
        End Try
    End Function

    Private Function IsWarningDisposition(disposition As String) As Boolean
        Return String.Equals(disposition, "preview_only", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(disposition, "blocked", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(disposition, "review_only", StringComparison.OrdinalIgnoreCase)
    End Function
End Module
