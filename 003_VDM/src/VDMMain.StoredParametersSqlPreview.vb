' Merges stored parameter and variable-filter bundles into the current view, and routes SQL
' proposed through the builder chat either straight into the Advanced Query editor or through a
' diff review panel first. ApplyOrPreviewReportBuilderSql classifies the proposal against the
' editor text. A content change with previews enabled goes to ShowAdvancedQueryDiffPreview, which
' parks the request in the pendingAdvancedQueryPreview fields until the panel's Apply or Discard
' handler picks it up. Every other case goes directly to ApplyReportBuilderSqlCore, which applies
' nothing unless the SQL passes the read-only check. Review decisions go back to the chat as
' hidden system messages. Option Compare Text makes the plain "=" string comparisons below
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.DXErrorProvider
Imports Microsoft.Extensions.AI

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Host panel for the diff review. It is created lazily by EnsureAdvancedQueryDiffPreviewPanel
    ''' and stays Nothing if the editor's split container is unavailable.
    ''' </summary>
    Private advancedQueryDiffPreviewHost As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' Review panel inside the host. Its ApplyRequested and DiscardRequested events are wired once,
    ''' when the panel is created.
    ''' </summary>
    Private advancedQueryDiffReviewPanel As AdvancedQueryDiffReviewPanel
    ''' <summary>
    ''' Case-insensitive set of parameter names stripped of their ? delimiters. It is assigned only
    ''' when a bundle has PreserveExactParameters set, and then replaced whole; other bundles leave
    ''' any earlier set untouched.
    ''' </summary>
    Private storedReportBuilderParameterNamesForNextAdvancedQueryApply As HashSet(Of String)
    ''' <summary>
    ''' Prefixed to every system message that SendAdvancedQueryPreviewDecisionToChat sends, so the
    ''' chat can tell this review feedback apart from user text.
    ''' </summary>
    Private Const ReportBuilderHiddenFeedbackMarker As String = "[[REPORTBUILDER_INTERNAL_REVIEW]]"

    ''' <summary>
    ''' Every failure path returns a new empty list rather than Nothing: no RunInfo, no view, no
    ''' filter list, or an exception, which is logged and swallowed. Callers can enumerate the
    ''' result without checks.
    ''' </summary>
    Private Function CaptureCurrentReportBuilderKnowledgeVariableFilters() As List(Of VDMVariableFilter)
        Try
            If GlobalVars.RunInfo Is Nothing Then Return New List(Of VDMVariableFilter)()
            Dim view = GlobalVars.RunInfo.ReturnView()
            If view?.VariableFilters Is Nothing Then Return New List(Of VDMVariableFilter)()
            Return ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(view.VariableFilters)
        Catch ex As System.Exception
            GlobalVars.WriteLog(
                GlobalVars.ProcessID,
                If(GlobalVars.RunInfo?.View?.ViewName, ""),
                "Error capturing ReportBuilder variable filters for knowledge. " & ex.Message,
                False,
                "CaptureCurrentReportBuilderKnowledgeVariableFilters",
                "Error",
                11794,
                GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection),
                Nothing)
            Return New List(Of VDMVariableFilter)()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when at least one parameter or filter was merged and the UI refreshed;
    ''' every guard or failure returns False.
    ''' </summary>
    Private Function ApplyStoredReportBuilderParameters(bundle As ReportBuilderStoredParameterBundle) As Boolean
        ' Returning early on a disposed or disposing form keeps the code away from Invoke and the
        ' controls, which would throw on a destroyed handle.
        If IsDisposed OrElse Disposing Then Return False

        ' Calls from worker threads re-enter this same overload on the UI thread through a
        ' synchronous Invoke and unbox its Boolean result, so all merging and control updates
        ' below run on the UI thread.
        If InvokeRequired Then
            Dim applyCallback As New Func(Of ReportBuilderStoredParameterBundle, Boolean)(AddressOf ApplyStoredReportBuilderParameters)
            Return CBool(Invoke(applyCallback, bundle))
        End If

        Try
            If GlobalVars.RunInfo Is Nothing Then Return False
            Dim currentView = GlobalVars.RunInfo.ReturnView()
            If currentView Is Nothing OrElse bundle Is Nothing Then Return False

            Dim storedParameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(bundle.Parameters)
            Dim storedVariableFilters = ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(bundle.VariableFilters)
            ' A bundle with neither parameters nor filters changes nothing and does not call
            ' GlobalVars.ChangesMade.
            If storedParameters.Count = 0 AndAlso storedVariableFilters.Count = 0 Then Return False

            ' Parameters are merged before the filters, and both before the UI refresh, because
            ' RefreshStoredReportBuilderParameterUi rebuilds the lists from the merged view.
            MergeStoredReportBuilderParameters(currentView, storedParameters)
            If bundle.PreserveExactParameters Then
                ' The name set is built from the same stored list that was just merged. Names are
                ' normalized there, so "?CustId?" and "CustId" yield the same entry.
                storedReportBuilderParameterNamesForNextAdvancedQueryApply = BuildStoredReportBuilderParameterNameSet(storedParameters)
            End If
            MergeStoredReportBuilderVariableFilters(currentView, storedVariableFilters)
            RefreshStoredReportBuilderParameterUi(currentView)
            RefreshRegisteredBuilderChatCurrentReportContext()
            GlobalVars.ChangesMade()
            Return True
        Catch ex As System.Exception
            GlobalVars.WriteLog(
                GlobalVars.ProcessID,
                If(GlobalVars.RunInfo?.View?.ViewName, ""),
                "Error applying stored ReportBuilder parameters. " & ex.Message,
                False,
                "ApplyStoredReportBuilderParameters",
                "Error",
                11792,
                GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection),
                Nothing)
            ' Merges that completed before an exception stay on the view; only the refresh and
            ' change notification are skipped.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that fills only Parameters on a new bundle. The bundle's other members
    ''' keep whatever its constructor gives them, so PreserveExactParameters takes effect only if
    ''' that default enables it.
    ''' </summary>
    Private Function ApplyStoredReportBuilderParameters(parameters As IReadOnlyList(Of ViewParameter)) As Boolean
        Return ApplyStoredReportBuilderParameters(New ReportBuilderStoredParameterBundle() With {
            .Parameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(parameters)
        })
    End Function

    ''' <summary>
    ''' Upserts each stored parameter by its delimiter-free name, ignoring case, then re-sorts the
    ''' whole list and raises the page count so every stored PromptPage fits.
    ''' </summary>
    Private Sub MergeStoredReportBuilderParameters(currentView As ViewInfo, storedParameters As IEnumerable(Of ViewParameter))
        If currentView Is Nothing Then Return
        If currentView.Parameters Is Nothing Then
            currentView.Parameters = New List(Of ViewParameter)()
        End If

        ' Enumerates the result of CloneKnowledgeParameters rather than the argument itself;
        ' Nothing entries in it are skipped.
        For Each storedParameter In ConnectionKnowledgeStore.CloneKnowledgeParameters(storedParameters)
            If storedParameter Is Nothing Then Continue For
            Dim normalizedName = NormalizeReportBuilderStoredParameterName(storedParameter.Name)
            ' Names that are blank or made only of ? marks, such as "??", normalize to "" and are
            ' dropped.
            If String.IsNullOrWhiteSpace(normalizedName) Then Continue For
            ' Rewraps names missing a delimiter: "CustId" or "?CustId" becomes "?CustId?". The
            ' check trims first, so " ?CustId? " passes and keeps its outer spaces as stored.
            If Not (storedParameter.Name.Trim().StartsWith("?", StringComparison.Ordinal) AndAlso
                    storedParameter.Name.Trim().EndsWith("?", StringComparison.Ordinal)) Then
                storedParameter.Name = "?" & normalizedName & "?"
            End If

            ' Matching ignores case and delimiters, so an existing "?custid?" matches a stored
            ' "CustId". FindIndex returns only the first match, so later duplicates in the view
            ' are left in place.
            Dim existingIndex = currentView.Parameters.FindIndex(
                Function(parameter) parameter IsNot Nothing AndAlso NormalizeReportBuilderStoredParameterName(parameter.Name).Equals(
                    normalizedName,
                    StringComparison.OrdinalIgnoreCase))
            If existingIndex >= 0 Then
                ' The stored object replaces the existing one whole; none of the old parameter's
                ' properties survive.
                currentView.Parameters(existingIndex) = storedParameter
            Else
                currentView.Parameters.Add(storedParameter)
            End If
        Next

        ' Drops Nothing entries, then sorts by Order with zero or negative orders pushed to the
        ' end, breaking ties by normalized name. For example, Orders 2, 0, 1 end up as 1, 2, 0.
        currentView.Parameters = currentView.Parameters _
            .Where(Function(parameter) parameter IsNot Nothing) _
            .OrderBy(Function(parameter) If(parameter.Order <= 0, Integer.MaxValue, parameter.Order)) _
            .ThenBy(Function(parameter) NormalizeReportBuilderStoredParameterName(parameter.Name), StringComparer.OrdinalIgnoreCase) _
            .ToList()
        ' Negative PromptPage values count as 0, and an empty list yields 0. The page count
        ' therefore never drops below its old value or 1: with 1 page and parameters on pages 0
        ' and 3, it becomes 3.
        Dim maxStoredPage = currentView.Parameters.Select(Function(parameter) Math.Max(0, parameter.PromptPage)).DefaultIfEmpty(0).Max()
        currentView.NumberOfParameterPages = Math.Max(Math.Max(1, currentView.NumberOfParameterPages), maxStoredPage)
    End Sub

    ''' <summary>
    ''' Upserts filters by exact Name, ignoring case and with no delimiter handling. A matching
    ''' filter is replaced whole, new ones are appended, and the list is neither re-sorted nor
    ''' purged of Nothing entries.
    ''' </summary>
    Private Sub MergeStoredReportBuilderVariableFilters(currentView As ViewInfo, storedVariableFilters As IEnumerable(Of VDMVariableFilter))
        If currentView Is Nothing Then Return
        If currentView.VariableFilters Is Nothing Then
            currentView.VariableFilters = New List(Of VDMVariableFilter)()
        End If

        For Each storedVariableFilter In ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(storedVariableFilters)
            If storedVariableFilter Is Nothing OrElse String.IsNullOrWhiteSpace(storedVariableFilter.Name) Then Continue For
            Dim existingIndex = currentView.VariableFilters.FindIndex(
                Function(existing) existing IsNot Nothing AndAlso
                    String.Equals(existing.Name, storedVariableFilter.Name, StringComparison.OrdinalIgnoreCase))
            If existingIndex >= 0 Then
                currentView.VariableFilters(existingIndex) = storedVariableFilter
            Else
                currentView.VariableFilters.Add(storedVariableFilter)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds each parameter-related control from the view. Every control is skipped when it is
    ''' Nothing or disposed, so a partly torn-down form does not throw.
    ''' </summary>
    Private Sub RefreshStoredReportBuilderParameterUi(currentView As ViewInfo)
        Try
            If ParameterGrid IsNot Nothing AndAlso Not ParameterGrid.IsDisposed Then
                ' The grid may still point at a parameter object the merge replaced, so it is
                ' detached before the lists are rebuilt.
                ParameterGrid.SelectedObject = Nothing
            End If

            If ParameterScrollableControl IsNot Nothing AndAlso Not ParameterScrollableControl.IsDisposed Then
                ParameterScrollableControl.Controls.Clear()
            End If

            If ViewParameterListbox IsNot Nothing AndAlso Not ViewParameterListbox.IsDisposed Then
                ViewParameterListbox.Items.Clear()
                If currentView?.Parameters IsNot Nothing Then
                    ' Uses the same ordering as the merge. The list must hold no Nothing entries,
                    ' which MergeStoredReportBuilderParameters ensures; otherwise item.Order would
                    ' throw into the Catch below.
                    For Each parameter In currentView.Parameters _
                            .OrderBy(Function(item) If(item.Order <= 0, Integer.MaxValue, item.Order)) _
                            .ThenBy(Function(item) NormalizeReportBuilderStoredParameterName(item.Name), StringComparer.OrdinalIgnoreCase)
                        ' The list shows names without ? delimiters, for example "CustId" for
                        ' "?CustId?".
                        ViewParameterListbox.Items.Add(NormalizeReportBuilderStoredParameterName(parameter.Name))
                    Next
                    If ViewParameterListbox.Items.Count > 0 Then
                        ViewParameterListbox.SelectedIndex = 0
                    End If
                End If
            End If

            If txtNumberOfParameterPages IsNot Nothing AndAlso Not txtNumberOfParameterPages.IsDisposed Then
                ' Shows at least 1, even when the view is Nothing or its page count is zero or
                ' negative.
                txtNumberOfParameterPages.EditValue = Math.Max(1, If(currentView?.NumberOfParameterPages, 1))
            End If

            If lstVariableFilters IsNot Nothing AndAlso Not lstVariableFilters.IsDisposed Then
                lstVariableFilters.Items.Clear()
                If currentView?.VariableFilters IsNot Nothing Then
                    ' Filters are listed alphabetically ignoring case, which can differ from their
                    ' order in the view's list. Nameless and Nothing entries are hidden.
                    For Each variableFilter In currentView.VariableFilters _
                            .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Name)) _
                            .OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
                        lstVariableFilters.Items.Add(variableFilter.Name)
                    Next
                    If lstVariableFilters.Items.Count > 0 Then
                        lstVariableFilters.SelectedIndex = 0
                    End If
                End If
            End If

            ' Runs last so the autocomplete nodes are rebuilt from the merged parameters.
            RefreshAdvancedQueryParameterAutocompleteNodes()
        Catch ex As System.Exception
            ' An exception partway leaves later controls cleared or stale; it is logged and not
            ' rethrown.
            GlobalVars.WriteLog(
                GlobalVars.ProcessID,
                If(GlobalVars.RunInfo?.View?.ViewName, ""),
                "Error refreshing stored ReportBuilder parameter UI. " & ex.Message,
                False,
                "RefreshStoredReportBuilderParameterUi",
                "Error",
                11793,
                GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection),
                Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Trims whitespace first, then any run of ? at either end. " ?CustId? " gives "CustId", "??X?"
    ''' gives "X", and Nothing gives "". Spaces inside the delimiters survive: "? X ?" gives " X ".
    ''' </summary>
    Private Shared Function NormalizeReportBuilderStoredParameterName(value As String) As String
        Return If(value, "").Trim().Trim("?"c)
    End Function

    ''' <summary>
    ''' Returns an empty set for a Nothing sequence; Nothing items and blank names are skipped. The
    ''' set ignores case, so "?CustId?" and "custid" collapse into one entry.
    ''' </summary>
    Private Shared Function BuildStoredReportBuilderParameterNameSet(parameters As IEnumerable(Of ViewParameter)) As HashSet(Of String)
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each parameter In If(parameters, Enumerable.Empty(Of ViewParameter)())
            Dim normalizedName = NormalizeReportBuilderStoredParameterName(parameter?.Name)
            If Not String.IsNullOrWhiteSpace(normalizedName) Then names.Add(normalizedName)
        Next
        Return names
    End Function

    Private Sub ApplyOrPreviewReportBuilderSql(sql As String, validateAfterApply As Boolean, runAfterApply As Boolean, navigateAfterApply As Boolean)
        ' A blank proposal is ignored without logging.
        If String.IsNullOrWhiteSpace(sql) Then Return
        Dim currentSql As String = GetCurrentAdvancedQueryEditorSql()
        ' The chat id is read from the chat control's Tag. It is Nothing when there is no chat or
        ' the Tag is not a String, and later lookups then find no context.
        Dim chatId As String = TryCast(If(builderAiChat Is Nothing, Nothing, builderAiChat.Tag), String)
        Dim connectionName As String = ResolveReportBuilderValidationConnectionName(chatId)
        Dim normalizedProposedSql As String = NormalizeReportBuilderSqlForActiveProvider(connectionName, sql)
        Dim explicitFormatRequest As Boolean = IsCurrentReportBuilderSqlFormatRequest(chatId)
        ' Unless the user explicitly asked for formatting, a proposal that differs only in
        ' formatting is replaced by the current editor text, so cosmetic rewrites are not applied.
        ' An explicit format request always takes the proposed text.
        Dim sqlToApply As String = If(explicitFormatRequest = False AndAlso
                                      ReportBuilderSqlAuthority.FormattingEquivalent(currentSql, normalizedProposedSql),
                                      currentSql, normalizedProposedSql)
        Dim changeKind As ReportBuilderSqlPreviewChangeKind = ReportBuilderSqlPreviewDiffClassifier.ClassifyChange(currentSql, sqlToApply)
        ' Whatever the classifier returns, any pair that is not formatting-equivalent is forced to
        ' ContentChanged, so a cosmetic verdict cannot let a real change skip the preview.
        If Not ReportBuilderSqlAuthority.FormattingEquivalent(currentSql, sqlToApply) Then
            changeKind = ReportBuilderSqlPreviewChangeKind.ContentChanged
        End If
        ' The preview appears only when previews are enabled and the change is material. Other
        ' cases apply directly, though ApplyReportBuilderSqlCore still enforces the read-only
        ' check.
        If builderChatPreviewChangesEnabled AndAlso changeKind = ReportBuilderSqlPreviewChangeKind.ContentChanged Then
            LogReportBuilderPreviewChangesDecision("shown", currentSql, sqlToApply, changeKind, validateAfterApply, runAfterApply)
            ShowAdvancedQueryDiffPreview(currentSql, sqlToApply, validateAfterApply, runAfterApply, navigateAfterApply)
        Else
            ' The chosen label only feeds the decision log; the apply itself is the same for every
            ' label.
            Dim bypassAction As String = ResolveReportBuilderPreviewBypassAction(changeKind, explicitFormatRequest)
            LogReportBuilderPreviewChangesDecision(bypassAction, currentSql, sqlToApply, changeKind, validateAfterApply, runAfterApply)
            ApplyReportBuilderSqlCore(sqlToApply, validateAfterApply, runAfterApply, navigateAfterApply)
        End If
    End Sub

    ''' <summary>
    ''' Converts CRLF and lone CR to LF, trims, then writes every line break as CRLF. For example,
    ''' "a" CR "b" CR LF becomes "a" CRLF "b". Nothing or whitespace-only input gives "".
    ''' </summary>
    Private Shared Function NormalizeReportBuilderReturnedSqlText(sql As String) As String
        Dim normalized As String = (If(sql, "")).Replace(Chr(13) & Chr(10), Chr(10)).Replace(Chr(13), Chr(10)).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""
        Return normalized.Replace(Chr(10), Chr(13) & Chr(10))
    End Function

    ''' <summary>
    ''' True only when the chat has a registered context whose LastCurrentSqlEditKind is "format",
    ''' ignoring case and surrounding whitespace.
    ''' </summary>
    Private Function IsCurrentReportBuilderSqlFormatRequest(chatId As String) As Boolean
        If String.IsNullOrWhiteSpace(chatId) Then Return False
        Dim chatContext As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, chatContext) OrElse chatContext Is Nothing Then Return False
        Return String.Equals((If(chatContext.LastCurrentSqlEditKind, "")).Trim(), "format", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' An explicit format request with a cosmetic change gives "applied_explicit_cosmetic", and a
    ''' cosmetic change alone gives "bypassed_cosmetic". Any other kind, including ContentChanged
    ''' when previews are off, gives "bypassed".
    ''' </summary>
    Private Shared Function ResolveReportBuilderPreviewBypassAction(changeKind As ReportBuilderSqlPreviewChangeKind, explicitFormatRequest As Boolean) As String
        If explicitFormatRequest AndAlso changeKind = ReportBuilderSqlPreviewChangeKind.CosmeticOnly Then
            Return "applied_explicit_cosmetic"
        ElseIf changeKind = ReportBuilderSqlPreviewChangeKind.CosmeticOnly Then
            Return "bypassed_cosmetic"
        Else
            Return "bypassed"
        End If
    End Function

    ''' <summary>
    ''' Returns the SQL as given, turning Nothing into "".
    ''' </summary>
    Private Function NormalizeReportBuilderSqlForActiveProvider(connectionName As String, sql As String) As String
        Return If(sql, "")
    End Function

    ''' <summary>
    ''' Returns True when the SQL is read-only for the connection's provider kind, or for "" when
    ''' the provider cannot be resolved. Either outcome is recorded with the boundary name; a block
    ''' also posts the standard refusal as the chat automation status.
    ''' </summary>
    Private Function IsReportBuilderSqlDataProtected(chatId As String, connectionName As String, sql As String, boundary As String) As Boolean
        Dim isReadOnly As Boolean = ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider(
            If(ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)?.ProviderKind, ""),
            sql)
        ReportBuilderSqlAuthority.Record(
            chatId,
            boundary,
            sql,
            "",
            If(isReadOnly, "model_or_user_editor", "blocked_database_command"),
            ReportBuilderValidationProvenance.DataProtection)
        If Not isReadOnly Then UpdateBuilderChatAutomationStatus(ReportBuilderSqlSafetyService.BuildReadOnlySqlBlockedAnswer())
        Return isReadOnly
    End Function

    ''' <summary>
    ''' Nothing is logged without a chat id. materialChange is true for content changes and for
    ''' explicit cosmetic applies, and any logging exception is swallowed so it never stops an
    ''' apply.
    ''' </summary>
    Private Sub LogReportBuilderPreviewChangesDecision(action As String, currentSql As String, proposedSql As String, changeKind As ReportBuilderSqlPreviewChangeKind, validateAfterApply As Boolean, runAfterApply As Boolean)
        Try
            Dim chatId As String = TryCast(If(builderAiChat Is Nothing, Nothing, builderAiChat.Tag), String)
            If String.IsNullOrWhiteSpace(chatId) Then Return
            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.preview_changes_decision",
                New With {
                    .action = If(action, "").Trim(),
                    .previewChangesEnabled = builderChatPreviewChangesEnabled,
                    .changeKind = changeKind.ToString(),
                    .materialChange = changeKind = ReportBuilderSqlPreviewChangeKind.ContentChanged OrElse
                        String.Equals(If(action, "").Trim(), "applied_explicit_cosmetic", StringComparison.OrdinalIgnoreCase),
                    .validateAfterApply = validateAfterApply,
                    .runAfterApply = runAfterApply
                },
                ResolveReportBuilderValidationConnectionName(chatId),
                BridgitChatType.ReportBuilder.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows the diff and parks the request. Nothing is stored or shown when the panel cannot be
    ''' built.
    ''' </summary>
    Private Sub ShowAdvancedQueryDiffPreview(currentSql As String, proposedSql As String, validateAfterApply As Boolean, runAfterApply As Boolean, navigateAfterApply As Boolean)
        EnsureAdvancedQueryDiffPreviewPanel()
        If advancedQueryDiffPreviewHost Is Nothing OrElse advancedQueryDiffReviewPanel Is Nothing Then Return
        ' These fields are the only link to the Apply and Discard handlers, which run later on a
        ' user click. They keep the raw, unnormalized SQL.
        pendingAdvancedQueryPreviewSql = If(proposedSql, "")
        pendingAdvancedQueryPreviewCurrentSql = If(currentSql, "")
        pendingAdvancedQueryPreviewValidateAfterApply = validateAfterApply
        pendingAdvancedQueryPreviewRunAfterApply = runAfterApply
        pendingAdvancedQueryPreviewNavigateAfterApply = navigateAfterApply
        NavigationFrameMain.SelectedPage = NavPageAdvQuery
        lblSelectedPage.Text = "Advanced Query - Review Bridgit Changes"
        ' Line-ending normalization is used for display only. A side falls back to its raw text
        ' when FormattingEquivalent says normalizing changed it.
        Dim normalizedCurrentSql As String = NormalizeReportBuilderReturnedSqlText(currentSql)
        Dim normalizedProposedSql As String = NormalizeReportBuilderReturnedSqlText(proposedSql)
        If Not ReportBuilderSqlAuthority.FormattingEquivalent(currentSql, normalizedCurrentSql) Then normalizedCurrentSql = If(currentSql, "")
        If Not ReportBuilderSqlAuthority.FormattingEquivalent(proposedSql, normalizedProposedSql) Then normalizedProposedSql = If(proposedSql, "")
        advancedQueryDiffReviewPanel.LoadDiff(normalizedCurrentSql, normalizedProposedSql, runAfterApply)
        advancedQueryDiffPreviewHost.Visible = True
        advancedQueryDiffPreviewHost.BringToFront()
        advancedQueryDiffReviewPanel.Focus()
    End Sub

    ''' <summary>
    ''' Builds the host and panel once; later calls return at the first check, so the handlers are
    ''' never attached twice. If the split container or its Panel2 is missing, nothing is built.
    ''' </summary>
    Private Sub EnsureAdvancedQueryDiffPreviewPanel()
        If advancedQueryDiffPreviewHost IsNot Nothing AndAlso advancedQueryDiffReviewPanel IsNot Nothing Then Return
        If SplitContainerControl11 Is Nothing OrElse SplitContainerControl11.Panel2 Is Nothing Then Return
        ' Filled and hidden until a preview is shown. BringToFront makes it cover the editor's
        ' Panel2 content while visible.
        advancedQueryDiffPreviewHost = New DevExpress.XtraEditors.PanelControl() With {
            .Name = "advancedQueryDiffPreviewHost",
            .Dock = DockStyle.Fill,
            .Visible = False,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        }
        advancedQueryDiffReviewPanel = New AdvancedQueryDiffReviewPanel()
        AddHandler advancedQueryDiffReviewPanel.ApplyRequested, AddressOf AdvancedQueryDiffReviewPanel_ApplyRequested
        AddHandler advancedQueryDiffReviewPanel.DiscardRequested, AddressOf AdvancedQueryDiffReviewPanel_DiscardRequested
        advancedQueryDiffPreviewHost.Controls.Add(advancedQueryDiffReviewPanel)
        SplitContainerControl11.Panel2.Controls.Add(advancedQueryDiffPreviewHost)
        advancedQueryDiffPreviewHost.BringToFront()
    End Sub

    Private Sub AdvancedQueryDiffReviewPanel_ApplyRequested(sender As Object, e As EventArgs)
        ' GetEffectiveSql gives the reviewed result, which may reflect a partial selection; the
        ' stored proposal is used only if the panel is gone.
        Dim sql As String = If(advancedQueryDiffReviewPanel Is Nothing, pendingAdvancedQueryPreviewSql, advancedQueryDiffReviewPanel.GetEffectiveSql())
        ' The pending values are copied into locals because ClearAdvancedQueryDiffPreview resets
        ' them before the apply runs.
        Dim currentSql As String = pendingAdvancedQueryPreviewCurrentSql
        Dim proposedSql As String = pendingAdvancedQueryPreviewSql
        Dim validateAfterApply As Boolean = pendingAdvancedQueryPreviewValidateAfterApply
        Dim runAfterApply As Boolean = pendingAdvancedQueryPreviewRunAfterApply
        Dim navigateAfterApply As Boolean = pendingAdvancedQueryPreviewNavigateAfterApply
        ' A partial selection takes precedence over the run flag when labeling the decision.
        Dim decisionAction As String = If(advancedQueryDiffReviewPanel IsNot Nothing AndAlso advancedQueryDiffReviewPanel.HasPartialSelection(), "partially_approved", If(runAfterApply, "approved_and_run", "approved"))
        ' The chat is told first, the preview is cleared, and only then is the SQL applied, using
        ' the copied flags.
        SendAdvancedQueryPreviewDecisionToChat(decisionAction, currentSql, proposedSql, sql)
        ClearAdvancedQueryDiffPreview()
        ApplyReportBuilderSqlCore(sql, validateAfterApply, runAfterApply, navigateAfterApply)
    End Sub

    ''' <summary>
    ''' Nothing is applied. The chat hears that the current SQL stays, and focus returns to the SQL
    ''' editor.
    ''' </summary>
    Private Sub AdvancedQueryDiffReviewPanel_DiscardRequested(sender As Object, e As EventArgs)
        SendAdvancedQueryPreviewDecisionToChat("discarded", pendingAdvancedQueryPreviewCurrentSql, pendingAdvancedQueryPreviewSql, Nothing)
        ClearAdvancedQueryDiffPreview()
        txtSQLAdvancedDetails.Focus()
    End Sub

    ''' <summary>
    ''' Resets all pending state and hides the host without disposing it, so the next preview reuses
    ''' the same panel.
    ''' </summary>
    Private Sub ClearAdvancedQueryDiffPreview()
        pendingAdvancedQueryPreviewCurrentSql = ""
        pendingAdvancedQueryPreviewSql = ""
        pendingAdvancedQueryPreviewValidateAfterApply = False
        pendingAdvancedQueryPreviewRunAfterApply = False
        pendingAdvancedQueryPreviewNavigateAfterApply = False
        If advancedQueryDiffPreviewHost IsNot Nothing Then advancedQueryDiffPreviewHost.Visible = False
    End Sub

    ''' <summary>
    ''' Sends nothing unless the chat has a String chat id. The decision text comes from the action,
    ''' and any action it does not recognize gets the discard wording.
    ''' </summary>
    Private Sub SendAdvancedQueryPreviewDecisionToChat(action As String, currentSql As String, proposedSql As String, Optional appliedSql As String = Nothing)
        If builderAiChat Is Nothing OrElse String.IsNullOrWhiteSpace(TryCast(builderAiChat.Tag, String)) Then Return
        Dim normalizedAction As String = If(action, "").Trim().ToLowerInvariant()
        Dim decisionText As String
        If normalizedAction = "approved_and_run" Then
            decisionText = "The user reviewed and approved the proposed Advanced Query SQL and requested it be run."
        ElseIf normalizedAction = "approved" Then
            decisionText = "The user reviewed and approved the proposed Advanced Query SQL. It is now the active Advanced Query SQL."
        ElseIf normalizedAction = "partially_approved" Then
            decisionText = "The user reviewed the proposed Advanced Query SQL and selectively rejected some changes. The selected result is now the active Advanced Query SQL."
        Else
            decisionText = "The user reviewed and discarded the proposed Advanced Query SQL. It was not applied and should not be treated as active."
        End If
        Dim resultHeader As String = If(String.Equals(action, "discarded", StringComparison.OrdinalIgnoreCase),
            "The active Advanced Query SQL remains:",
            If(String.Equals(action, "partially_approved", StringComparison.OrdinalIgnoreCase), "The selected Advanced Query SQL is:", "The approved Advanced Query SQL is:"))
        ' A discard reports the current SQL; any other action reports appliedSql, falling back to
        ' the proposal when it is Nothing.
        Dim resultSql As String = If(String.Equals(action, "discarded", StringComparison.OrdinalIgnoreCase), currentSql, If(appliedSql, proposedSql))
        ' The message is the decision, the resulting SQL in a sql fence, then the reviewed
        ' proposal in another fence, joined with CRLF.
        Dim contextText As String = String.Join(Chr(13) & Chr(10), New String() {decisionText, "", resultHeader, "```sql", If(resultSql, "").Trim(), "```", "", "The reviewed proposal was:", "```sql", If(proposedSql, "").Trim(), "```"})
        Try
            ' Sent with the System role behind the hidden marker; send failures are swallowed so a
            ' chat error never blocks the apply.
            builderAiChat.SendMessage(GlobalVars.NormalizePromptForChat(ReportBuilderHiddenFeedbackMarker & contextText), ChatRole.System, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The single path that writes SQL into the Advanced Query editor, shared by direct applies and
    ''' approved previews.
    ''' </summary>
    Private Sub ApplyReportBuilderSqlCore(sql As String, validateAfterApply As Boolean, runAfterApply As Boolean, navigateAfterApply As Boolean)
        If String.IsNullOrWhiteSpace(sql) Then Return
        ' Blank input, or input that is blank after readback normalization, is dropped before any
        ' check or UI change.
        Dim normalizedSql As String = NormalizeAdvancedQueryEditorSqlReadback(sql)
        If String.IsNullOrWhiteSpace(normalizedSql) Then Return
        Dim chatId As String = TryCast(If(builderAiChat Is Nothing, Nothing, builderAiChat.Tag), String)
        Dim connectionName As String = ResolveReportBuilderValidationConnectionName(chatId)
        ' The read-only check runs before any editor or UI change, so a blocked statement leaves
        ' the editor untouched.
        If Not IsReportBuilderSqlDataProtected(chatId, connectionName, normalizedSql, "editor_apply") Then Return

        ' Captured before the page switch and editor changes, so the chat composer regains focus
        ' only if its pane was open beforehand.
        Dim builderPaneWasVisible As Boolean = IsBuilderChatPaneVisible()

        ResetAdvancedQueryGridLayoutState()
        chkUseAdvancedQuery.Checked = True
        NavPageAdvQuery.Caption = "Advanced Query *"
        ' The old editor text is read before replacement so parameter reconciliation can compare
        ' old and new SQL.
        Dim currentEditorSql As String = GetCurrentAdvancedQueryEditorSql()
        ApplyBridgitSqlToAdvancedQueryEditor(normalizedSql)
        ReconcileReportBuilderParametersForAppliedAdvancedQuery(normalizedSql, currentEditorSql)
        RefreshRegisteredBuilderChatCurrentReportContext()

        If navigateAfterApply Then
            NavigationFrameMain.SelectedPage = NavPageAdvQuery
            lblSelectedPage.Text = "Advanced Query - SQL Script Editor"
            txtSQLAdvancedDetails.ScrollToCaret()
        End If

        ' When validation is requested, the direct run below is skipped, so validate and run are
        ' never both started here.
        If validateAfterApply Then ValidateReportBuilderSqlAsync(normalizedSql)

        If runAfterApply AndAlso Not validateAfterApply Then
            Dim runChatId As String = TryCast(If(builderAiChat Is Nothing, Nothing, builderAiChat.Tag), String)
            ' The run context is prepared before the search button is clicked, so the triggered
            ' search sees it.
            PrepareReportBuilderProgrammaticRunContext(runChatId, ResolveReportBuilderValidationConnectionName(runChatId), normalizedSql, 0)
            btnSearch.PerformClick()
        End If

        If builderPaneWasVisible Then QueueBuilderChatComposerFocusRestoreShort()
    End Sub

End Class
