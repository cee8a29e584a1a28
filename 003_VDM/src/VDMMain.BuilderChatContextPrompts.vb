' Turns the report builder's current state into context for its AI chat and seeds that chat with
' system messages. CreateBuilderChatContext and BuildReportBuilderCurrentReportContextPrompt both
' read the selected connection, the current report view and the advanced query editor SQL, and
' pick the query text by the same rule. The Safe wrappers catch failures, log them through
' LogAskBridgitInitializationWarning and return minimal fallbacks. EnsureBuilderChatSeeded joins
' the system prompt and the context text and sends them to builderAiChat as system messages. It
' keeps the last seeded chat id and prompt in builderChatSeededChatId and builderChatSeededPrompt,
' so an unchanged seed is not sent twice and a changed one can be added to the open transcript
' instead of replacing it. BuilderChatContainsChatIdMarker later looks for the chat id marker that
' a fresh seed writes first.
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports DevExpress.Data.PivotGrid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraPrinting
Imports DevExpress.Utils.Win
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.Drawing
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Menu
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.Views.Printing
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking2010
Imports DevExpress.Utils.Commands
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.WinForms.Chat

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' The marker wraps the chat id in the first system message of a freshly seeded chat.
    ''' BuilderChatContainsChatIdMarker rebuilds the same string to search saved messages, so
    ''' changing either constant stops older transcripts from matching.
    ''' </summary>
    Private Const BridgitChatIdMarkerPrefix As String = "[[BRIDGIT_CHAT_ID:"
    Private Const BridgitChatIdMarkerSuffix As String = "]]"

    ''' <summary>
    ''' Builds the full context record for one chat. The query text, its source label and the run
    ''' mode are chosen by the same rule that BuildReportBuilderCurrentReportContextPrompt repeats,
    ''' and the resolved query is passed into that prompt builder so both describe the same SQL.
    ''' </summary>
    Private Function CreateBuilderChatContext(ByVal chatId As String) As BuilderChatContext
        ' A missing or whitespace-only selected connection becomes "", and that empty value is
        ' passed on to workspace resolution and the prompt builders.
        Dim connectionName As String = If(String.IsNullOrWhiteSpace(GlobalVars.AppConnections.SelectedConnection), "", GlobalVars.AppConnections.SelectedConnection)
        Dim reportBuilderView As ViewInfo = ResolveCurrentBuilderReportView()
        Dim currentAdvancedQuerySql As String = ResolveCurrentAdvancedQueryEditorSql()
        ' Appending "" turns a Nothing result into an empty string before Trim, so a report with
        ' no generated query does not throw here.
        Dim resolvedQueryText As String = (VdmKnowledgeViewHelper.BuildCurrentViewQueryText(reportBuilderView, connectionName) & "").Trim()
        Dim currentAdvancedQueryEnabled As Boolean = IsCurrentAdvancedQueryEnabled(reportBuilderView, currentAdvancedQuerySql)
        ' The editor SQL replaces the generated query only when advanced query is enabled and the
        ' SQL passes the read-only check. If advanced query is enabled but the check fails, the
        ' generated text is kept, and the editor SQL (untrimmed) is used only when the generated
        ' text is blank.
        Dim currentReportQueryUsesAdvancedQuery As Boolean = currentAdvancedQueryEnabled AndAlso IsLikelyReadOnlySql(currentAdvancedQuerySql)
        If currentReportQueryUsesAdvancedQuery Then
            resolvedQueryText = currentAdvancedQuerySql.Trim()
        ElseIf String.IsNullOrWhiteSpace(resolvedQueryText) Then
            resolvedQueryText = currentAdvancedQuerySql
        End If

        Dim enabledParameterNames As List(Of String) = GetEnabledReportParameterNames(reportBuilderView)
        Dim reportHasEnabledParameters As Boolean = enabledParameterNames.Count > 0
        ' Worked cases: editor enabled with read-only SQL gives "advanced query editor"; editor
        ' enabled and the SQL fails the check while generated text exists gives "advanced query";
        ' editor not enabled gives "generated query". Whenever the resolved text ends up blank,
        ' the label is "none available", whatever the editor state.
        Dim currentReportQuerySqlSource As String = If(String.IsNullOrWhiteSpace(resolvedQueryText), "none available", If(currentReportQueryUsesAdvancedQuery, "advanced query editor", If(currentAdvancedQueryEnabled, "advanced query", "generated query")))

        ' ConversationInstanceId is a new 32-hex-digit GUID on every call, so two contexts built
        ' for the same chat id differ there. OpenedReportRunMode follows only whether advanced
        ' query is enabled, not whether its SQL passed the read-only check.
        Return New BuilderChatContext() With {
            .ChatId = chatId,
            .WorkspaceId = BridgitWorkspaceContextRegistry.ResolveWorkspaceId(connectionName, ResolveBuilderChatViewName(), chatId),
            .ConversationInstanceId = Guid.NewGuid().ToString("N"),
            .ConnectionName = connectionName,
            .ViewName = ResolveBuilderChatViewName(),
            .CurrentSection = If(lblSelectedPage Is Nothing OrElse String.IsNullOrWhiteSpace(lblSelectedPage.Text), "", lblSelectedPage.Text),
            .CurrentReportContext = BuildReportBuilderCurrentReportContextPrompt(resolvedQueryText),
            .OpenedReportEvidenceCatalog = BuildReportBuilderOpenedReportEvidenceCatalog(reportBuilderView, resolvedQueryText, currentReportQuerySqlSource, connectionName, currentAdvancedQueryEnabled),
            .CurrentReportQuerySql = resolvedQueryText,
            .CurrentReportQuerySqlSource = currentReportQuerySqlSource,
            .OpenedReportUsesAdvancedQuery = currentAdvancedQueryEnabled,
            .OpenedReportHasEnabledParameters = reportHasEnabledParameters,
            .OpenedReportEnabledParameterNames = enabledParameterNames,
            .OpenedReportRunMode = If(currentAdvancedQueryEnabled, "normal-run", "manual-guidance"),
            .ReportBuilderComposerOptionsAvailable = True,
            .ReportBuilderAutoRunEnabled = Me.builderChatAutoRunEnabled,
            .ReportBuilderPreviewChangesEnabled = Me.builderChatPreviewChangesEnabled
        }
    End Function

    ''' <summary>
    ''' Any exception from the full builder is logged, not rethrown. That exception, or a Nothing
    ''' result, sends the caller to the minimal context, which carries the same chat id and the same
    ''' composer flags.
    ''' </summary>
    Private Function SafeCreateBuilderChatContext(ByVal chatId As String) As BuilderChatContext
        Try
            Dim context As BuilderChatContext = CreateBuilderChatContext(chatId)
            If context IsNot Nothing Then
                Return context
            End If
        Catch ex As Exception
            LogAskBridgitInitializationWarning("builder context registration", ex)
        End Try

        Return CreateMinimalBuilderChatContext(chatId)
    End Function

    ''' <summary>
    ''' Each global or UI read has its own Try, so one failed lookup keeps the values already read.
    ''' All report-specific fields are empty, the source is "none available", and the run mode is
    ''' "manual-guidance".
    ''' </summary>
    Private Function CreateMinimalBuilderChatContext(ByVal chatId As String) As BuilderChatContext
        Dim connectionName As String = ""
        Dim viewName As String
        Dim currentSection As String = ""

        Try
            ' Unlike the full builder, this path trims the selected connection name, and appending
            ' "" covers a Nothing value.
            connectionName = (GlobalVars.AppConnections.SelectedConnection & "").Trim()
        Catch
            connectionName = ""
        End Try

        Try
            viewName = ResolveBuilderChatViewName()
        Catch
            ' If resolving the view name throws, the parameter library's default category name is
            ' used as the view name and in workspace resolution.
            viewName = ParameterLibraryDefaultCategoryName
        End Try

        Try
            currentSection = If(lblSelectedPage Is Nothing OrElse String.IsNullOrWhiteSpace(lblSelectedPage.Text), "", lblSelectedPage.Text)
        Catch
            currentSection = ""
        End Try

        Return New BuilderChatContext() With {
            .ChatId = chatId,
            .WorkspaceId = BridgitWorkspaceContextRegistry.ResolveWorkspaceId(connectionName, viewName, chatId),
            .ConversationInstanceId = Guid.NewGuid().ToString("N"),
            .ConnectionName = connectionName,
            .ViewName = viewName,
            .CurrentSection = currentSection,
            .CurrentReportContext = "",
            .CurrentReportQuerySql = "",
            .CurrentReportQuerySqlSource = "none available",
            .OpenedReportUsesAdvancedQuery = False,
            .OpenedReportHasEnabledParameters = False,
            .OpenedReportRunMode = "manual-guidance",
            .ReportBuilderComposerOptionsAvailable = True,
            .ReportBuilderAutoRunEnabled = Me.builderChatAutoRunEnabled,
            .ReportBuilderPreviewChangesEnabled = Me.builderChatPreviewChangesEnabled
        }
    End Function

    ''' <summary>
    ''' The full prompt is used only when it builds without throwing and is not blank. Otherwise the
    ''' connection name is resolved separately, falls back to "Not selected" if that also throws,
    ''' and feeds the minimal prompt.
    ''' </summary>
    Private Function SafeBuildReportBuilderSystemPrompt(Optional ByVal overrideConnectionName As String = Nothing) As String
        Try
            Dim prompt As String = BuildReportBuilderSystemPrompt(overrideConnectionName)
            If Not String.IsNullOrWhiteSpace(prompt) Then
                Return prompt
            End If
        Catch ex As Exception
            LogAskBridgitInitializationWarning("system prompt build", ex)
        End Try

        Dim connectionName As String
        Try
            connectionName = ResolveReportBuilderPromptConnectionName(overrideConnectionName)
        Catch
            connectionName = "Not selected"
        End Try

        Return BuildMinimalReportBuilderSystemPrompt(connectionName)
    End Function

    ''' <summary>
    ''' Generic pipeline guidance for when the full system prompt is unavailable. A blank name
    ''' becomes "Not selected", so the scope line always names a profile.
    ''' </summary>
    Private Function BuildMinimalReportBuilderSystemPrompt(ByVal connectionName As String) As String
        Dim activeConnectionName As String = If(String.IsNullOrWhiteSpace(connectionName), "Not selected", connectionName.Trim())

        Return String.Join(vbCrLf, {
            "# Ask Bridgit Pipeline Instructions",
            "",
            "## Scope",
            $"- This connection profile targets {activeConnectionName}.",
            "- Treat these notes as shared operating guidance for the Ask Bridgit staged SQL-assistant pipeline.",
            "",
            "## Operating Guidance",
            "- Prefer grounded reuse of current-report context, saved example reports, successful queries, join rules, and memories when they match the request.",
            "- Ask one concise clarification question when the request cannot be grounded safely from the available report context, saved knowledge, and live schema context.",
            "- Use conservative read-only SQL unless the user explicitly asks for another kind of change.",
            "",
            "## Response Style",
            "- Keep responses concise, business-friendly, and aligned with the active connection profile."
        })
    End Function

    ''' <summary>
    ''' Failures are logged and yield "". EnsureBuilderChatSeeded treats an empty result as no
    ''' context message and sends only the system prompt.
    ''' </summary>
    Private Function SafeBuildReportBuilderCurrentReportContextPrompt() As String
        Try
            Return (BuildReportBuilderCurrentReportContextPrompt() & "").Trim()
        Catch ex As Exception
            LogAskBridgitInitializationWarning("current report context build", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The whole log call sits in an empty Catch because this runs on fallback paths. A failure
    ''' inside logging, such as missing RunInfo or connection data, must not escape and defeat the
    ''' fallback. A Nothing action is reported as "initialization".
    ''' </summary>
    Private Sub LogAskBridgitInitializationWarning(ByVal action As String, ByVal ex As Exception)
        Try
            GlobalVars.WriteLog(
                GlobalVars.ProcessID,
                GlobalVars.RunInfo?.View?.ViewName & "",
                $"Ask Bridgit initialization warning during {If(action, "initialization")}. {If(ex IsNot Nothing, ex.Message, "")}",
                False,
                "AskBridgitInit",
                "Warning",
                11827,
                GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        Catch
        End Try
    End Sub

    Private Shared Function ReportHasEnabledParameters(ByVal report As ViewInfo) As Boolean
        Return GetEnabledReportParameterNames(report).Count > 0
    End Function

    ''' <summary>
    ''' Returns the enabled parameter names, trimmed and in report order. Duplicates are dropped
    ''' case-insensitively and the first spelling is kept. For example, enabled "Region", enabled "
    ''' region " and disabled "Year" give ["Region"]. A missing report or parameter list gives an
    ''' empty list, never Nothing.
    ''' </summary>
    Private Shared Function GetEnabledReportParameterNames(ByVal report As ViewInfo) As List(Of String)
        Dim names As New List(Of String)()
        If report Is Nothing OrElse report.Parameters Is Nothing Then
            Return names
        End If

        For Each parameter As ViewParameter In report.Parameters
            If parameter IsNot Nothing AndAlso parameter.Enabled Then
                Dim name As String = (parameter.Name & "").Trim()
                If Not String.IsNullOrWhiteSpace(name) AndAlso Not names.Any(Function(item) String.Equals(item, name, StringComparison.OrdinalIgnoreCase)) Then
                    names.Add(name)
                End If
            End If
        Next

        Return names
    End Function

    ''' <summary>
    ''' Writes one prompt line per enabled, named parameter. Unlike GetEnabledReportParameterNames
    ''' it does not drop duplicate names. "- (none)" is returned both when there is no parameter
    ''' list and when no parameter qualifies.
    ''' </summary>
    Private Shared Function BuildEnabledReportParameterDetails(ByVal report As ViewInfo) As String
        If report Is Nothing OrElse report.Parameters Is Nothing Then
            Return "- (none)"
        End If

        Dim lines As New List(Of String)()
        For Each parameter As ViewParameter In report.Parameters
            If parameter Is Nothing OrElse Not parameter.Enabled Then
                Continue For
            End If

            Dim parameterName As String = (parameter.Name & "").Trim()
            If String.IsNullOrWhiteSpace(parameterName) Then
                Continue For
            End If

            lines.Add(String.Format(
                "- {0}: type={1}; dataType={2}; objectIdentifier={3}; defaultQueryValue={4}; defaultValue={5}; dynamic={6}; restrictList={7}; required={8}; allowSuppressSql={9}",
                parameterName,
                FormatReportBuilderParameterMetadataValue(parameter.Type),
                FormatReportBuilderParameterMetadataValue(parameter.DataType),
                FormatReportBuilderParameterMetadataValue(parameter.ObjectIdentifier),
                FormatReportBuilderParameterMetadataValue(parameter.DefaultQueryValue),
                FormatReportBuilderParameterMetadataValue(parameter.DefaultValue),
                parameter.Dynamic,
                parameter.RestrictList,
                parameter.Required,
                parameter.AllowSuppressSQL))
        Next

        Return If(lines.Count = 0, "- (none)", String.Join(vbCrLf, lines))
    End Function

    ''' <summary>
    ''' Blank values become "(empty)". CR and LF are each replaced by a space so a metadata value
    ''' stays on its own prompt line; "a" CR LF "b" becomes "a  b" with two spaces.
    ''' </summary>
    Private Shared Function FormatReportBuilderParameterMetadataValue(ByVal value As String) As String
        Dim trimmed As String = (value & "").Trim()
        Return If(String.IsNullOrWhiteSpace(trimmed), "(empty)", trimmed.Replace(vbCr, " ").Replace(vbLf, " "))
    End Function

    ''' <summary>
    ''' Has four outcomes. If the report names no connection, it is unverified. If the active name
    ''' is blank, the report's names are listed with a note. If the names include the active
    ''' profile, a case-insensitive match is reported. Otherwise both are listed. Example: report
    ''' connections Sales and HR with active profile "sales" gives "explicitly includes active
    ''' profile sales".
    ''' </summary>
    Private Shared Function BuildOpenedReportConnectionScopeSummary(ByVal report As ViewInfo, ByVal activeConnectionName As String) As String
        Dim reportConnections As List(Of String) = ResolveOpenedReportConnectionNames(report)
        If reportConnections.Count = 0 Then
            Return "unverified; the opened report does not identify a saved connection profile"
        End If

        Dim reportConnectionSummary As String = String.Join(", ", reportConnections)
        If String.IsNullOrWhiteSpace(activeConnectionName) Then
            Return $"explicit report connection(s): {reportConnectionSummary}; no active profile selected"
        End If

        If reportConnections.Any(Function(item) String.Equals(item, activeConnectionName, StringComparison.OrdinalIgnoreCase)) Then
            Return $"explicitly includes active profile {activeConnectionName}"
        End If

        Return $"explicit report connection(s): {reportConnectionSummary}; active profile is {activeConnectionName}"
    End Function

    ''' <summary>
    ''' Gives one of three grounding levels for the prompt. A blank active profile with known report
    ''' connections falls through to "mismatch", because the explicit case needs a non-blank match.
    ''' </summary>
    Private Shared Function BuildOpenedReportProfileGroundingGuidance(ByVal report As ViewInfo, ByVal activeConnectionName As String) As String
        Dim reportConnections As List(Of String) = ResolveOpenedReportConnectionNames(report)
        If reportConnections.Count = 0 Then
            Return "- Profile grounding: unverified; treat this as the currently open UI report, not as proof that the report belongs to or validates against the active connection profile."
        End If

        If Not String.IsNullOrWhiteSpace(activeConnectionName) AndAlso reportConnections.Any(Function(item) String.Equals(item, activeConnectionName, StringComparison.OrdinalIgnoreCase)) Then
            Return "- Profile grounding: explicit; the opened report metadata includes the active connection profile."
        End If

        Return "- Profile grounding: mismatch; do not claim this opened report applies to the active connection profile unless live schema or the user's request explicitly confirms that mapping."
    End Function

    ''' <summary>
    ''' Collects connection names from report fields, MDS linked fields, source tables and the saved
    ''' connection list, in that order. Deduplication and filtering happen in
    ''' AddOpenedReportConnectionName, so the first spelling seen wins.
    ''' </summary>
    Private Shared Function ResolveOpenedReportConnectionNames(ByVal report As ViewInfo) As List(Of String)
        Dim connections As New List(Of String)()
        If report Is Nothing Then
            Return connections
        End If

        If report.ReportFields IsNot Nothing Then
            For Each reportField As ReportField In report.ReportFields
                AddOpenedReportConnectionName(connections, reportField?.Connection)
            Next
        End If

        If report.MDSLinkedFields IsNot Nothing Then
            For Each mdsField As ReportField In report.MDSLinkedFields
                AddOpenedReportConnectionName(connections, mdsField?.Connection)
            Next
        End If

        If report.VDMSourceTables IsNot Nothing Then
            For Each sourceTable As VDMTable In report.VDMSourceTables
                AddOpenedReportConnectionName(connections, sourceTable?.Connection)
            Next
        End If

        If report.ViewConnectionList IsNot Nothing Then
            For Each savedConnection As String In report.ViewConnectionList
                Dim value As String = (savedConnection & "").Trim()
                If String.IsNullOrWhiteSpace(value) Then
                    Continue For
                End If

                ' Saved entries split on "||" and use the second part when it exists. "x||Prod"
                ' yields "Prod", and an entry without the separator is used whole.
                Dim parts() As String = value.Split(New String() {"||"}, StringSplitOptions.None)
                AddOpenedReportConnectionName(connections, If(parts.Length > 1, parts(1), value))
            Next
        End If

        Return connections
    End Function

    ''' <summary>
    ''' Skips Nothing, blank values and the "Database Files" entry. It adds a name only if no
    ''' case-insensitive equal is already present, so the list keeps first-seen order and spelling.
    ''' </summary>
    Private Shared Sub AddOpenedReportConnectionName(ByVal connections As List(Of String), ByVal value As String)
        If connections Is Nothing Then
            Return
        End If

        Dim trimmed As String = (value & "").Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return
        End If

        If String.Equals(trimmed, "Database Files", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If Not connections.Any(Function(item) String.Equals(item, trimmed, StringComparison.OrdinalIgnoreCase)) Then
            connections.Add(trimmed)
        End If
    End Sub

    ''' <summary>
    ''' Seeds or reseeds the chat only when a chat control, a non-blank chat id and an API key all
    ''' exist; otherwise it returns without touching state.
    ''' </summary>
    Private Sub EnsureBuilderChatSeeded(Optional ByVal allowClearForNewSession As Boolean = True, Optional ByVal forceReseed As Boolean = False)
        If builderAiChat Is Nothing Then
            Return
        End If

        Dim chatId As String = BuildBuilderChatId()
        If String.IsNullOrWhiteSpace(chatId) OrElse Not HasBuilderChatApiKeyConfigured() Then
            Return
        End If

        Dim systemPrompt As String = SafeBuildReportBuilderSystemPrompt()
        Dim currentReportContext As String = SafeBuildReportBuilderCurrentReportContextPrompt()
        ' The seed fingerprint is the system prompt, CRLF, then the context. Repeat calls with the
        ' same chat id and an ordinally identical fingerprint return early, unless forceReseed is
        ' set.
        Dim seedPrompt As String = $"{systemPrompt}{vbCrLf}{currentReportContext}"
        If Not forceReseed AndAlso String.Equals(builderChatSeededChatId, chatId, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(builderChatSeededPrompt, seedPrompt, StringComparison.Ordinal) Then
            Return
        End If
        ' The transcript is kept when the chat id is unchanged and only the prompt text differs. A
        ' new chat id, or forceReseed, takes the fresh-session path instead.
        Dim preserveExistingTranscript As Boolean = Not forceReseed AndAlso String.Equals(builderChatSeededChatId, chatId, StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(builderChatSeededChatId)
        ' The tag and both seeded fields are recorded before any message is sent. The early-return
        ' comparison above reads only these two fields.
        builderAiChat.Tag = chatId
        builderChatSeededChatId = chatId
        builderChatSeededPrompt = seedPrompt
        Dim builderChatSettings As New BridgeitSettings(BridgitChatType.ReportBuilder) With {
            .SystemPrompt = systemPrompt
        }

        ' The sends run inside a ToolScope begun with report builder settings that carry the same
        ' system prompt, and the scope is disposed at End Using.
        Using ToolScope.Begin(builderChatSettings)
            If preserveExistingTranscript Then
                ' The update path adds a notice and then repeats the system prompt and any
                ' non-blank context as system messages after the existing history. The chat id
                ' marker is not sent again here.
                builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat("Report builder instructions were updated for this active chat. Use the following updated guidance for future replies in this session."), Microsoft.Extensions.AI.ChatRole.System)
                builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat(systemPrompt), Microsoft.Extensions.AI.ChatRole.System)
                If Not String.IsNullOrWhiteSpace(currentReportContext) Then
                    builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat(currentReportContext), Microsoft.Extensions.AI.ChatRole.System)
                End If
            Else
                ' With clearing allowed, the transcript is emptied and the per-chat registries
                ' keyed by chatId are reset. This keeps earlier turns, pending successful queries,
                ' run evidence and pending repairs out of the new session. Passing False keeps
                ' existing messages but still appends the marker and the prompts.
                If allowClearForNewSession Then
                    builderAiChat.LoadMessages(Array.Empty(Of DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage)())
                    UpdateBuilderChatAutomationStatus("")
                    ChatTurnState.Clear(chatId)
                    ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
                    ReportBuilderRunEvidenceRegistry.Clear(chatId)
                    ClearReportBuilderPendingRepairForChat(chatId)
                    HideReportBuilderSuccessfulQueryFeedback("", "successfulQuery")
                End If

                ' The marker goes first so BuilderChatContainsChatIdMarker can later find this
                ' chat id in the saved transcript.
                builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat($"{BridgitChatIdMarkerPrefix}{chatId}{BridgitChatIdMarkerSuffix}"), Microsoft.Extensions.AI.ChatRole.System)
                builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat(systemPrompt), Microsoft.Extensions.AI.ChatRole.System)
                If Not String.IsNullOrWhiteSpace(currentReportContext) Then
                    builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat(currentReportContext), Microsoft.Extensions.AI.ChatRole.System)
                End If
            End If
        End Using
        ' Runs only after an actual seed or reseed, because every early return above skips it.
        ApplyBuilderChatAutoRunUiAsync()
    End Sub

    ''' <summary>
    ''' Rebuilds the marker and scans the saved message contents case-insensitively. A blank id, a
    ''' missing control, no saved messages or any exception during the scan all give False.
    ''' </summary>
    Private Function BuilderChatContainsChatIdMarker(ByVal chatId As String) As Boolean
        If builderAiChat Is Nothing OrElse String.IsNullOrWhiteSpace(chatId) Then
            Return False
        End If

        Try
            Dim marker As String = $"{BridgitChatIdMarkerPrefix}{chatId}{BridgitChatIdMarkerSuffix}"
            Dim savedMessages As IEnumerable(Of DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage) = builderAiChat.SaveMessages()
            If savedMessages Is Nothing Then
                Return False
            End If

            For Each savedMessage As DevExpress.AIIntegration.Blazor.Chat.BlazorChatMessage In savedMessages
                Dim content As String = If(savedMessage Is Nothing, "", savedMessage.Content & "")
                If content.IndexOf(marker, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            Next
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Only checks that a key is present and not blank; it does not check whether the key is valid.
    ''' </summary>
    Private Function HasBuilderChatApiKeyConfigured() As Boolean
        Return Not String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.Bridgit_APIKey)
    End Function

    ''' <summary>
    ''' Builds the prompt text describing the opened report. When resolvedQueryText is passed, even
    ''' as "", it replaces the generated query. The advanced query override below is then applied
    ''' again, which leaves an already-resolved query unchanged.
    ''' </summary>
    Private Function BuildReportBuilderCurrentReportContextPrompt(Optional ByVal resolvedQueryText As String = Nothing) As String
        Dim viewName As String = ResolveBuilderChatViewName()
        Dim reportBuilderView As ViewInfo = ResolveCurrentBuilderReportView()
        ' If the chat view name is blank, the report's own ViewName is used. With no name from
        ' either source the prompt is "", and no other part is built.
        If String.IsNullOrWhiteSpace(viewName) AndAlso reportBuilderView IsNot Nothing Then
            viewName = reportBuilderView.ViewName & ""
        End If

        If String.IsNullOrWhiteSpace(viewName) Then
            Return ""
        End If

        Dim connectionName As String = If(String.IsNullOrWhiteSpace(GlobalVars.AppConnections.SelectedConnection), "", GlobalVars.AppConnections.SelectedConnection)
        Dim currentAdvancedQuerySql As String = ResolveCurrentAdvancedQueryEditorSql()
        Dim currentReportQuery As String = If(resolvedQueryText, VdmKnowledgeViewHelper.BuildCurrentViewQueryText(reportBuilderView, connectionName) & "").Trim()
        Dim displayedAdvancedQuery As Boolean = IsCurrentAdvancedQueryEnabled(reportBuilderView, currentAdvancedQuerySql)
        Dim currentReportQueryUsesAdvancedQuery As Boolean = displayedAdvancedQuery AndAlso IsLikelyReadOnlySql(currentAdvancedQuerySql)
        Dim openedReportSurfaceContext As String = BuildReportBuilderOpenedReportSurfaceContext(reportBuilderView)
        If currentReportQueryUsesAdvancedQuery Then
            currentReportQuery = currentAdvancedQuerySql.Trim()
        ElseIf String.IsNullOrWhiteSpace(currentReportQuery) Then
            currentReportQuery = currentAdvancedQuerySql
        End If
        ' The surface context is "" whenever the report is Nothing, so this returns "" in practice
        ' only when there is no report and no query text.
        If reportBuilderView Is Nothing AndAlso String.IsNullOrWhiteSpace(currentReportQuery) AndAlso String.IsNullOrWhiteSpace(openedReportSurfaceContext) Then
            Return ""
        End If

        ' Uses the same label rule as CreateBuilderChatContext, so the context record and the
        ' prompt name the same source for the same state.
        Dim querySource As String
        If String.IsNullOrWhiteSpace(currentReportQuery) Then
            querySource = "none available"
        ElseIf currentReportQueryUsesAdvancedQuery Then
            querySource = "advanced query editor"
        ElseIf displayedAdvancedQuery Then
            querySource = "advanced query"
        Else
            querySource = "generated query"
        End If
        Dim enabledParameterNames As List(Of String) = GetEnabledReportParameterNames(reportBuilderView)
        Dim enabledParameterDetails As String = BuildEnabledReportParameterDetails(reportBuilderView)
        Dim enabledReportParameterCount As Integer = enabledParameterNames.Count
        Dim enabledReportParameterNames As String = If(enabledReportParameterCount = 0, "(none)", String.Join(", ", enabledParameterNames))
        Dim openedReportHasEnabledParameters As Boolean = enabledReportParameterCount > 0
        Dim vdmParameterPlaceholders As List(Of String) = ExtractVdmParameterPlaceholders(currentReportQuery)
        Dim visibleVdmParameterPlaceholders As Boolean = vdmParameterPlaceholders.Count > 0
        Dim advancedQueryExpressionPlaceholders As List(Of String) = ExtractAdvancedQueryExpressionPlaceholders(currentReportQuery)
        Dim advancedQueryHasExpressionPlaceholders As Boolean = advancedQueryExpressionPlaceholders.Count > 0
        Dim advancedQueryHasVdmParameterPlaceholders As Boolean = visibleVdmParameterPlaceholders
        ' The mapping result matters only when placeholders were found; it decides which advanced
        ' query run guidance is chosen below.
        Dim advancedQueryParametersAreMapped As Boolean = ReportBuilderVdmParameterCoverage.CoversAllPlaceholders(vdmParameterPlaceholders, enabledParameterNames)
        Dim openedReportRunMode As String = If(displayedAdvancedQuery, "normal-run", "manual-guidance")
        Dim openedReportConnectionScopeSummary As String = BuildOpenedReportConnectionScopeSummary(reportBuilderView, connectionName)
        Dim openedReportProfileGroundingGuidance As String = BuildOpenedReportProfileGroundingGuidance(reportBuilderView, connectionName)
        ' Run guidance cases. A report without advanced query gets Home > Run View. With advanced
        ' query, found placeholders that are all covered let VDM prompt; placeholders not all
        ' covered mean asking for values in chat. With no placeholders, enabled parameters let VDM
        ' prompt, and otherwise the report is runnable from chat.
        Dim openedReportRunGuidance As String = If(displayedAdvancedQuery,
            If(advancedQueryHasVdmParameterPlaceholders AndAlso advancedQueryParametersAreMapped, "- If the user asks to run this opened advanced query report, let VDM prompt for parameter values because every placeholder has a matching enabled report parameter.", If(advancedQueryHasVdmParameterPlaceholders, "- If the user asks to run this Advanced Query SQL, ask for the missing placeholder values in chat before running because not every placeholder has a corresponding enabled VDM report parameter.", If(openedReportHasEnabledParameters, "- If the user asks to run this opened advanced query report, let VDM prompt for parameter values instead of asking for them in chat.", "- This opened report can be run from chat because it already uses Advanced Query."))),
            "- If the user asks to run this opened report, tell them to use Home > Run View instead of converting it to Advanced Query from chat.")

        ' The lines keep a fixed order, and the parameter details block is inserted as one
        ' multi-line entry. Its "(none)" lines come from the helper, not from this list.
        Dim lines As New List(Of String) From {
            "Current opened report context:",
            $"- Active connection profile: {If(String.IsNullOrWhiteSpace(connectionName), "(none)", connectionName)}",
            $"- Opened report connection scope: {openedReportConnectionScopeSummary}",
            $"- View: {viewName}",
            $"- Query source: {querySource}",
            $"- Opened report uses advanced query: {displayedAdvancedQuery}",
            $"- Opened report has enabled parameters: {openedReportHasEnabledParameters}",
            $"- Opened report enabled parameter names: {enabledReportParameterNames}",
            "- Opened report enabled parameter details:",
            enabledParameterDetails,
            "- VDM parameter wrapping contract: Type=IN values already include the parenthesized SQL list at runtime, so use the placeholder where a complete list belongs, such as IN ?Param?. Type=IN No Parenthesis values do not include the outer parentheses, so the Advanced Query SQL must provide them, such as IN (?Param?). Scalar and date parameters are single values and should not be compared as tuple/list expressions.",
            $"- Current report query contains VDM parameter placeholders: {visibleVdmParameterPlaceholders}",
            $"- Advanced Query expression placeholders present: {advancedQueryHasExpressionPlaceholders}",
            $"- Advanced Query expression placeholder names: {If(advancedQueryExpressionPlaceholders.Count = 0, "(none)", String.Join(", ", advancedQueryExpressionPlaceholders))}",
            $"- Opened report run mode: {openedReportRunMode}",
            openedReportProfileGroundingGuidance,
            "- Use this query as the current report definition when the user asks to explain, revise, extend, or troubleshoot the opened report.",
            "- If Advanced Query expression placeholders are present, treat those grid-level expression references as visible in the current SQL context. Do not say they are unavailable merely because the report embedded-expression surface is empty.",
            openedReportRunGuidance
        }

        ' A blank query gets a note that the report may be a graphical draft. Otherwise the query
        ' is placed in a sql fenced block after all the metadata lines.
        If String.IsNullOrWhiteSpace(currentReportQuery) Then
            lines.Add("- Current report query: not available yet; the opened report may still be a graphical-query draft with no generated SQL.")
        Else
            lines.Add("Current report query:")
            lines.Add("```sql")
            lines.Add(currentReportQuery)
            lines.Add("```")
        End If

        ' The surface section follows the query and is separated by a blank line; it is added only
        ' when non-blank.
        If Not String.IsNullOrWhiteSpace(openedReportSurfaceContext) Then
            lines.Add("")
            lines.Add(openedReportSurfaceContext)
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Prefers RunInfo.ReturnView() and ignores any exception from it. It falls back to
    ''' RunInfo.View when that call fails or returns Nothing, and returns Nothing when RunInfo
    ''' itself is missing.
    ''' </summary>
    Private Function ResolveCurrentBuilderReportView() As ViewInfo
        If GlobalVars.RunInfo Is Nothing Then
            Return Nothing
        End If

        Dim report As ViewInfo = Nothing
        Try
            report = GlobalVars.RunInfo.ReturnView()
        Catch
        End Try

        If report Is Nothing Then
            report = GlobalVars.RunInfo.View
        End If

        Return report
    End Function

    ''' <summary>
    ''' The presence flags and counts are always listed for a non-null view. Each body section is
    ''' added only when its text is non-blank, in a fixed order, and is capped by
    ''' TrimReportBuilderPromptSection: 8000 for selected fields, 5000 for MDS fields, 12000 for
    ''' each layout XML and 8000 for expressions.
    ''' </summary>
    Private Function BuildReportBuilderOpenedReportSurfaceContext(ByVal currentView As ViewInfo) As String
        If currentView Is Nothing Then
            Return ""
        End If

        Dim finishedReportText As String = BuildArrayListText(currentView.FinishedReport)
        Dim visualizeText As String = BuildArrayListText(currentView.Visualize)
        Dim selectedFieldsText As String = BuildOpenedReportFieldsText(currentView.ReportFields)
        ' When the view's ReportFields produce no text, the field list built by
        ' BuildOpenedReportFieldsTextFromList is used instead, and that fallback text also decides
        ' the selected-fields flag and section.
        If String.IsNullOrWhiteSpace(selectedFieldsText) Then
            selectedFieldsText = BuildOpenedReportFieldsTextFromList()
        End If
        Dim mdsLinkedFieldsText As String = BuildOpenedReportFieldsText(currentView.MDSLinkedFields)
        Dim embeddedExpressionsText As String = BuildOpenedReportEmbeddedExpressionsText(currentView)
        Dim hasFinishedReport As Boolean = Not String.IsNullOrWhiteSpace(finishedReportText)
        Dim hasVisualize As Boolean = Not String.IsNullOrWhiteSpace(visualizeText)
        Dim hasSelectedFields As Boolean = Not String.IsNullOrWhiteSpace(selectedFieldsText)
        Dim hasMdsLinkedFields As Boolean = Not String.IsNullOrWhiteSpace(mdsLinkedFieldsText)
        Dim hasEmbeddedExpressions As Boolean = Not String.IsNullOrWhiteSpace(embeddedExpressionsText)
        Dim lines As New List(Of String) From {
            "Current opened report surfaces:",
            $"- Selected report fields present: {hasSelectedFields}",
            $"- Selected report fields count: {ResolveOpenedReportFieldCount(currentView.ReportFields, selectedFieldsText)}",
            $"- MDS linked fields present: {hasMdsLinkedFields}",
            $"- MDS linked fields count: {SafeListCount(currentView.MDSLinkedFields)}",
            $"- Finished report layout present: {hasFinishedReport}",
            $"- Finished report layout line count: {SafeArrayListCount(currentView.FinishedReport)}",
            $"- Visualize layout present: {hasVisualize}",
            $"- Visualize layout line count: {SafeArrayListCount(currentView.Visualize)}",
            $"- Report embedded-expression surface present: {hasEmbeddedExpressions}",
            $"- Report embedded-expression surface count: {SafeArrayListCount(currentView.EmbededExpressions)}"
        }

        ' Each section is preceded by a blank line and fenced with a language tag (text or xml)
        ' matching its content.
        If hasSelectedFields Then
            lines.Add("")
            lines.Add("Current selected report fields:")
            lines.Add("```text")
            lines.Add(TrimReportBuilderPromptSection(selectedFieldsText, 8000, "Selected report fields"))
            lines.Add("```")
        End If
        If hasMdsLinkedFields Then
            lines.Add("")
            lines.Add("Current MDS linked fields:")
            lines.Add("```text")
            lines.Add(TrimReportBuilderPromptSection(mdsLinkedFieldsText, 5000, "MDS linked fields"))
            lines.Add("```")
        End If
        If hasFinishedReport Then
            lines.Add("")
            lines.Add("Current finished report layout XML:")
            lines.Add("```xml")
            lines.Add(TrimReportBuilderPromptSection(finishedReportText, 12000, "Finished report layout XML"))
            lines.Add("```")
        End If
        If hasVisualize Then
            lines.Add("")
            lines.Add("Current visualize layout XML:")
            lines.Add("```xml")
            lines.Add(TrimReportBuilderPromptSection(visualizeText, 12000, "Visualize layout XML"))
            lines.Add("```")
        End If
        If hasEmbeddedExpressions Then
            lines.Add("")
            lines.Add("Current embedded expressions:")
            lines.Add("```text")
            lines.Add(TrimReportBuilderPromptSection(embeddedExpressionsText, 8000, "Embedded expressions"))
            lines.Add("```")
        End If

        Return String.Join(vbCrLf, lines)
    End Function
End Class
