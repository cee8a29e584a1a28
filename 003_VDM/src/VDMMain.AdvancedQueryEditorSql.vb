' Keeps the Advanced Query SQL editor and the ReportBuilder parameter list in step when SQL from
' the Bridgit chat is applied. Editor text is read from the RichEdit document and passed through a
' shared normalizer, whose output is used only when it counts as formatting-equivalent. SQL is
' formatted by that same readback path before it is written into the editor. After SQL is applied,
' the reconcile pass compares placeholders in the previous and new SQL with the enabled parameters
' of the current builder view. It drops parameters only when the chat context's last edit was a
' filter removal, and a one-shot field of stored names and a matching active saved example add
' names that must be kept.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports DevExpress.XtraEditors


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "AI Query Builder Form"



    ''' <summary>
    ''' Repairs ReportBuilder parameter state after Advanced Query SQL has actually been applied.
    ''' Bridgit can add active-example requirements and run the parameter gate before VDM applies
    ''' the SQL from the chat card. This applied-SQL pass adds any live parameter name that still
    ''' appears in the final SQL placeholders, including names introduced by the Bridgit SQL
    ''' correction, and removes only stale prior-SQL parameters.
    ''' </summary>
    Private Sub ReconcileReportBuilderParametersForAppliedAdvancedQuery(sql As String, previousSql As String)
        Try
            ' The stored names are used once: the field is cleared before any early exit, so names
            ' saved for this apply cannot carry into a later one.
            Dim previousStoredParameterNames = storedReportBuilderParameterNamesForNextAdvancedQueryApply
            storedReportBuilderParameterNamesForNextAdvancedQueryApply = Nothing
            Dim activeSavedExampleParameterNames = ResolveActiveSavedExampleStoredParameterNamesForSql(sql)
            Dim workingBuilderView = ResolveCurrentBuilderReportView()
            If workingBuilderView Is Nothing OrElse workingBuilderView.Parameters Is Nothing Then Exit Sub

            ' Only enabled parameters with a non-blank normalized name take part; if there are
            ' none, nothing is reconciled.
            Dim appliedParameterNames = workingBuilderView.Parameters _
                .Where(Function(parameter) parameter IsNot Nothing AndAlso parameter.Enabled) _
                .Select(Function(parameter) ReportBuilderVdmParameterCoverage.NormalizeParameterName(parameter.Name)) _
                .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
            If appliedParameterNames.Count = 0 Then Exit Sub

            Dim previousSqlParameterNames = ExtractVdmParameterPlaceholders(previousSql) _
                .Select(Function(name) ReportBuilderVdmParameterCoverage.NormalizeParameterName(name)) _
                .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
                .ToHashSet(StringComparer.OrdinalIgnoreCase)
            ' The required set starts from the placeholders in the new SQL and is widened with the
            ' stored names and a matching saved example's names, so those survive even when the
            ' SQL no longer references them.
            Dim requiredParameterNames = ExtractVdmParameterPlaceholders(sql) _
                .Select(Function(name) ReportBuilderVdmParameterCoverage.NormalizeParameterName(name)) _
                .ToHashSet(StringComparer.OrdinalIgnoreCase)
            If previousStoredParameterNames IsNot Nothing Then
                requiredParameterNames.UnionWith(previousStoredParameterNames)
            End If
            If activeSavedExampleParameterNames IsNot Nothing Then
                requiredParameterNames.UnionWith(activeSavedExampleParameterNames)
            End If

            ' Stale names are placeholders in the previous SQL that are not required now. Example:
            ' previous SQL with placeholders normalizing to Region and Year, new SQL with only
            ' Year, and no stored or example names gives a stale set of just Region.
            Dim staleParameterNames = previousSqlParameterNames _
                .Where(Function(name) Not requiredParameterNames.Contains(name)) _
                .ToHashSet(StringComparer.OrdinalIgnoreCase)
            ' Removal happens only on a remove_filter turn; otherwise the stale set is emptied,
            ' the loop below marks every applied parameter as required, and nothing is removed.
            If Not ShouldRemoveAdvancedQueryParametersForCurrentBuilderTurn(staleParameterNames) Then
                staleParameterNames.Clear()
            End If

            ' Every enabled parameter not marked stale becomes required, so only stale parameters
            ' can be removed; in the example, Year and unrelated parameters stay and Region goes.
            For Each appliedParameterName In appliedParameterNames
                If Not staleParameterNames.Contains(appliedParameterName) Then
                    requiredParameterNames.Add(appliedParameterName)
                End If
            Next

            ' Captured before the list is replaced so the log can report both counts.
            Dim previousParameterCount = workingBuilderView.Parameters.Count
            Dim parametersToRemove = workingBuilderView.Parameters _
                .Where(Function(parameter) ShouldRemoveAdvancedQueryParameter(parameter, requiredParameterNames)) _
                .Select(Function(parameter) If(parameter.Name, "").Trim()) _
                .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
            If parametersToRemove.Count = 0 Then Exit Sub

            ' The list is rebuilt with the same predicate used to collect the removed names, so
            ' both agree on which parameters go.
            workingBuilderView.Parameters = workingBuilderView.Parameters _
                .Where(Function(parameter) Not ShouldRemoveAdvancedQueryParameter(parameter, requiredParameterNames)) _
                .ToList()
            ' The page count becomes the highest remaining prompt page, with negative pages read
            ' as zero and a floor of one; remaining pages 0 and 2 give 2, and an empty list gives
            ' 1.
            workingBuilderView.NumberOfParameterPages = Math.Max(1, workingBuilderView.Parameters _
                .Where(Function(parameter) parameter IsNot Nothing) _
                .Select(Function(parameter) Math.Max(0, parameter.PromptPage)) _
                .DefaultIfEmpty(0) _
                .Max())

            RefreshStoredReportBuilderParameterUi(workingBuilderView)
            Call GlobalVars.ChangesMade()

            ' Without a chat tag the reconciliation still takes effect but is not logged.
            Dim chatTag = TryCast(builderAiChat?.Tag, String)
            If Not String.IsNullOrWhiteSpace(chatTag) Then
                BridgitChatLogger.LogEvent(chatTag, "reportbuilder.applied_sql_parameters_reconciled", New With {
                    .ViewName = If(workingBuilderView.ViewName, ""),
                    .RemovedParameters = parametersToRemove,
                    .RequiredParameters = requiredParameterNames.OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToList(),
                    .PreviousStoredParameters = (If(previousStoredParameterNames Is Nothing, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), previousStoredParameterNames)).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToList(),
                    .ActiveSavedExampleParameters = (If(activeSavedExampleParameterNames Is Nothing, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), activeSavedExampleParameterNames)).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToList(),
                    .PreviousParameterCount = previousParameterCount,
                    .CurrentParameterCount = workingBuilderView.Parameters.Count
                }, ResolveReportBuilderValidationConnectionName(chatTag), BridgitChatType.ReportBuilder.ToString())
            End If
        Catch ex As Exception
            ' Any failure is logged and swallowed so the SQL apply is not interrupted; changes
            ' made before the failure stay in place.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo?.View?.ViewName & "", "Error reconciling ReportBuilder parameters after applying Advanced Query SQL. " & ex.Message, False, "ReconcileReportBuilderParametersForAppliedAdvancedQuery", "Error", 11794, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the active saved example's stored parameter names only when the given SQL has the
    ''' same normalized signature as the example's SQL, compared ignoring case. Every exit, failures
    ''' included, returns a set rather than Nothing; an empty set means nothing extra is required.
    ''' </summary>
    Private Function ResolveActiveSavedExampleStoredParameterNamesForSql(sql As String) As HashSet(Of String)
        Dim requiredParameterNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Try
            If String.IsNullOrWhiteSpace(sql) Then Return requiredParameterNames

            Dim chatTag = TryCast(builderAiChat?.Tag, String)
            If String.IsNullOrWhiteSpace(chatTag) Then Return requiredParameterNames

            Dim context As BuilderChatContext = Nothing
            If Not BuilderChatContextRegistry.TryGet(chatTag, context) OrElse context Is Nothing Then Return requiredParameterNames

            Dim activeSavedExample = context.WorkingContext?.ActiveSavedExampleArtifact
            If activeSavedExample Is Nothing OrElse activeSavedExample.StoredParameterNames Is Nothing OrElse activeSavedExample.StoredParameterNames.Count = 0 Then
                Return requiredParameterNames
            End If

            Dim activeExampleSql = If(activeSavedExample.Sql, "").Trim()
            If String.IsNullOrWhiteSpace(activeExampleSql) Then Return requiredParameterNames
            Dim candidateSql = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sql)
            Dim activeSignature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(activeExampleSql)
            If Not String.Equals(candidateSql, activeSignature, StringComparison.OrdinalIgnoreCase) Then Return requiredParameterNames

            For Each parameterName In activeSavedExample.StoredParameterNames
                ' Names are normalized with the stored-parameter rule, and blank results are
                ' skipped.
                Dim normalizedName = NormalizeReportBuilderStoredParameterName(parameterName)
                If Not String.IsNullOrWhiteSpace(normalizedName) Then
                    requiredParameterNames.Add(normalizedName)
                End If
            Next
        Catch
            ' Best-effort reconciliation only. Never fail an Advanced Query apply because
            ' saved-example metadata could not be resolved.
        End Try

        Return requiredParameterNames
    End Function

    ''' <summary>
    ''' Null, disabled and blank-named parameters are never removed. An enabled parameter is removed
    ''' when its normalized name is absent from the required set, and every enabled named parameter
    ''' is removed if the set is Nothing.
    ''' </summary>
    Private Shared Function ShouldRemoveAdvancedQueryParameter(parameter As ViewParameter, requiredParameterNames As ISet(Of String)) As Boolean
        If parameter Is Nothing OrElse Not parameter.Enabled Then Return False

        Dim parameterName = ReportBuilderVdmParameterCoverage.NormalizeParameterName(parameter.Name)
        If String.IsNullOrWhiteSpace(parameterName) Then Return False

        Return requiredParameterNames Is Nothing OrElse Not requiredParameterNames.Contains(parameterName)
    End Function

    ''' <summary>
    ''' True only when at least one stale placeholder exists and the registered chat context's last
    ''' SQL edit kind, trimmed and ignoring case, is remove_filter. A missing tag or context, or any
    ''' exception, gives False, which keeps all parameters.
    ''' </summary>
    Private Function ShouldRemoveAdvancedQueryParametersForCurrentBuilderTurn(removedSqlPlaceholderNames As ISet(Of String)) As Boolean
        If removedSqlPlaceholderNames Is Nothing OrElse removedSqlPlaceholderNames.Count = 0 Then Return False

        Try
            Dim chatTag = TryCast(builderAiChat?.Tag, String)
            If String.IsNullOrWhiteSpace(chatTag) Then Return False

            Dim context As BuilderChatContext = Nothing
            If Not BuilderChatContextRegistry.TryGet(chatTag, context) OrElse context Is Nothing Then Return False

            Return String.Equals((If(context.LastCurrentSqlEditKind, "")).Trim(), "remove_filter", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns whether the embedded Bridgit chat control exists and neither it nor this form
    ''' has been disposed or is being disposed.
    ''' </summary>
    Private Function IsBuilderChatPaneVisible() As Boolean
        Try
            Return builderAiChat IsNot Nothing AndAlso Not builderAiChat.IsDisposed AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing
        Catch
            ' An exception while probing the control or form counts as not visible.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the user-facing SQL editor in rich-text-safe form for Bridgit so RichEdit
    ''' formatting/paragraph metadata cannot be mistaken for SQL text.
    ''' </summary>
    Private Function GetCurrentAdvancedQueryEditorSql() As String
        Try
            ' Read errors yield an empty string instead of reaching Bridgit.
            Return ReadAdvancedQueryEditorSqlText()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Any classification other than ContentChanged counts as equivalent, so only content
    ''' differences make two SQL texts unequal.
    ''' </summary>
    Private Shared Function SqlTextEquivalent(leftSql As String, rightSql As String) As Boolean
        Return Not ReportBuilderSqlPreviewDiffClassifier.ClassifyChange(leftSql, rightSql) = ReportBuilderSqlPreviewChangeKind.ContentChanged
    End Function

    Private Shared Function NormalizeSqlLineEndings(sql As String) As String
        ' CRLF is replaced before a lone CR, so "a" CR LF "b" becomes "a" LF "b" rather than two
        ' line feeds; Nothing becomes an empty string.
        Return If(sql, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
    End Function

    Private Function ReadAdvancedQueryEditorSqlText() As String
        If txtSQLAdvancedDetails Is Nothing Then Return ""

        ' The document's plain text over its whole range is preferred; an empty or whitespace-only
        ' document, or any exception, falls back to the control's Text property.
        Try
            If txtSQLAdvancedDetails.Document IsNot Nothing Then
                Dim wholeDocumentRange = txtSQLAdvancedDetails.Document.Range
                If wholeDocumentRange IsNot Nothing AndAlso wholeDocumentRange.Length > 0 Then
                    Dim plainText = txtSQLAdvancedDetails.Document.GetText(wholeDocumentRange)
                    If Not String.IsNullOrWhiteSpace(plainText) Then
                        Return NormalizeAdvancedQueryEditorSqlReadback(plainText)
                    End If
                End If
            End If
        Catch
            ' Fall back to the RichEdit Text property below.
        End Try

        Try
            Return NormalizeAdvancedQueryEditorSqlReadback(If(txtSQLAdvancedDetails.Text, ""))
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function NormalizeAdvancedQueryEditorSqlReadback(sql As String) As String
        ' The normalizer's output is kept only when judged formatting-equivalent to the input;
        ' otherwise the input is returned unchanged, with Nothing as an empty string, so readback
        ' does not alter what the SQL says.
        Dim normalizedSql = AdvancedQuerySqlNormalizer.NormalizeEditorSqlText(sql)
        Return If(ReportBuilderSqlAuthority.FormattingEquivalent(sql, normalizedSql), normalizedSql, If(sql, ""))
    End Function

    ''' <summary>
    ''' Both dot-spacing helpers only forward to the shared normalizer for bracket-qualified names.
    ''' </summary>
    Private Shared Function NormalizeAdvancedQueryDotSpacingOutsideQuotedText(sql As String) As String
        Return AdvancedQuerySqlNormalizer.NormalizeBracketQualifiedDotSpacing(sql)
    End Function

    Private Shared Function NormalizeAdvancedQueryDotSpacingSegment(segment As String) As String
        Return AdvancedQuerySqlNormalizer.NormalizeBracketQualifiedDotSpacingSegment(segment)
    End Function

    Private Sub ApplyBridgitSqlToAdvancedQueryEditor(sql As String)
        If txtSQLAdvancedDetails Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then Exit Sub

        ' Incoming SQL passes through the same readback normalization, so what is written matches
        ' what a later read returns.
        Dim formattedSql = NormalizeAdvancedQueryEditorSqlReadback(sql)
        If String.IsNullOrWhiteSpace(formattedSql) Then Exit Sub

        ' Autocomplete is switched off and any open list closed before the text is replaced.
        DisableAdvancedQueryAutocompleteFromBridgit()
        txtSQLAdvancedDetails.Document.BeginUpdate()
        ' EndUpdate sits in Finally so the document leaves update mode even if Replace or
        ' InitializeRichedit throws; the caret then goes to the end of the new text.
        Try
            txtSQLAdvancedDetails.Document.Replace(txtSQLAdvancedDetails.Document.Range, formattedSql)
            InitializeRichedit()
            txtSQLAdvancedDetails.Document.CaretPosition = txtSQLAdvancedDetails.Document.Range.End
        Finally
            txtSQLAdvancedDetails.Document.EndUpdate()
        End Try

        ' Cursor status, the change flag and the repaint run after the update batch has closed.
        UpdateAdvancedQueryCursorStatus()
        Call GlobalVars.ChangesMade()
        txtSQLAdvancedDetails.Refresh()
        txtSQLAdvancedDetails.Invalidate()
        txtSQLAdvancedDetails.Update()
    End Sub

    Private Sub DisableAdvancedQueryAutocompleteFromBridgit()
        CloseAdvancedQueryAutocomplete()

        ' If the checkbox exists and is checked it is unchecked; otherwise the saved setting is
        ' cleared directly.
        If chkAutoComplete IsNot Nothing AndAlso chkAutoComplete.Checked Then
            chkAutoComplete.Checked = False
        Else
            GlobalVars.VDMSettings.AutoComplete = False
        End If
    End Sub

#End Region

End Class
