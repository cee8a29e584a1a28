' Serves requests from the Bridgit assistant that read or change a view's parameters, and answers
' each one with a JSON object describing what happened. Add and update calls mark the view dirty,
' may push requested SQL into the query editor, and resynchronize the parameter UI while a
' reentrancy flag is raised. They then report whether the query change was applied, left pending,
' or could not be confirmed. Snapshot and library requests run their work through
' OnBridgitParameterUiAsync, check isContextCurrent first, and fail with "stale_view" when the
' view has moved on. Each add or update issues a fresh revision token, and saving to the library
' requires the caller to echo that token back.
Option Compare Text

Imports System.Text.Json.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Bridgit parameter UI"

    ''' <summary>
    ''' Common tail for every add or update, whether of a parameter or another entity. The three
    ''' ByRef outputs are filled only after the SQL apply and UI sync, so they reflect the state
    ''' after the change. The returned JSON always reports sql_executed and view_saved as False.
    ''' </summary>
    Private Function ApplyBridgitNativeAddOrUpdate(ByVal view As ViewInfo, ByVal session As BridgitViewParameterToolSession,
                                                   ByVal getCurrentSql As Func(Of String), ByVal getPendingPreviewSql As Func(Of String),
                                                   ByRef currentSql As String, ByRef pendingPreviewSql As String, ByRef expectedRevision As String,
                                                   ByVal action As String, ByVal entity As String, ByVal definitionName As String,
                                                   ByVal requestedSql As String) As JsonObject
        ' Parameter names are shown wrapped in question marks, so "Region" becomes "?Region?",
        ' while other entities keep their bare name. Option Compare Text makes this comparison
        ' ignore case, so "Parameter" matches too.
        Dim displayName As String = If(entity = "parameter",
                                       $"?{definitionName}?",
                                       definitionName)
        ' Marks the view dirty and rebuilds the title as application name, "- ", then the file
        ' name, else the view name, else "New", followed by "*". For example, no file and view
        ' "Sales" gives "<app>- Sales*".
        GlobalVars.ViewChangesMade = True
        Me.Text = GlobalVars.ApplicationName & "- " &
                  If(String.IsNullOrWhiteSpace(GlobalVars.CQVFileName),
                     If(String.IsNullOrWhiteSpace(view.ViewName), "New", view.ViewName),
                     GlobalVars.CQVFileName) & "*"

        ' Provisional summary, replaced near the end of the method. If the SQL apply or UI sync
        ' below throws, this is the text the session keeps.
        session.LastMutationSummary = $"{action} {entity.Replace("_", " ")} {displayName}. The view is unsaved and the query was not executed."

        ' Saves the flag and restores it in Finally rather than resetting it to False. A nested
        ' call therefore hands back the outer caller's value, and an exception cannot leave the
        ' flag stuck on.
        Dim previous As Boolean = updatingBridgitParameterSettings
        updatingBridgitParameterSettings = True
        Try
            ' Nothing means no query change was asked for; any other string, even an empty one, is
            ' passed to the editor.
            If requestedSql IsNot Nothing Then
                ApplyOrPreviewReportBuilderSql(requestedSql, False, False, True)
            End If

            ' For a parameter, the changed one is reselected. For other entities, the listbox
            ' keeps its current selection, which becomes Nothing if the listbox is missing or its
            ' selected item is not a String.
            SynchronizeBridgitParameterUi(view,
                                          If(entity = "parameter", definitionName,
                                             TryCast(ViewParameterListbox?.SelectedItem, String)))
        Finally
            updatingBridgitParameterSettings = previous
        End Try

        ' Read through the callbacks after the UI work, so the caller receives the post-change SQL
        ' and preview text.
        currentSql = getCurrentSql()
        pendingPreviewSql = getPendingPreviewSql()
        ' A new token is issued on every call, formatted as 32 hex digits without hyphens. Any
        ' caller still holding an older token fails revision checks such as the one in the library
        ' save.
        expectedRevision = Guid.NewGuid().ToString("N")
        ' Checked in this order. "not_requested" means no SQL was given. "pending_preview" means
        ' preview SQL is waiting, even if the editor already matches. "applied" means the editor
        ' SQL is formatting-equivalent to the request. Otherwise the result is "not_applied". This
        ' reads the form field directly, not the pendingPreviewSql output.
        Dim queryUpdate As String = If(requestedSql Is Nothing, "not_requested",
                                       If(Not String.IsNullOrWhiteSpace(pendingAdvancedQueryPreviewSql), "pending_preview",
                                          If(ReportBuilderSqlAuthority.FormattingEquivalent(GetCurrentAdvancedQueryEditorSql(), requestedSql),
                                             "applied", "not_applied")))
        ' Example: action "Updated", entity "variable_filter", name "F1", query applied gives
        ' "Updated variable filter F1. The query filter was applied. The view is unsaved; the
        ' query was not executed."
        Dim resultSummary As String = $"{action} {entity.Replace("_", " ")} {displayName}. " &
                                      If(queryUpdate = "pending_preview", "The query filter is waiting in Preview Changes.",
                                         If(queryUpdate = "applied", "The query filter was applied.",
                                            If(queryUpdate = "not_applied", "The query change could not be confirmed; inspect the current query before continuing.",
                                               "The query was left unchanged."))) &
                                      " The view is unsaved; the query was not executed."
        session.LastMutationSummary = resultSummary
        ' The user must act when the change waits in Preview Changes or could not be confirmed.
        ' "applied" and "not_requested" need nothing.
        session.NeedsUserAction = (queryUpdate = "pending_preview" OrElse queryUpdate = "not_applied")
        ' Status is the entity plus "_added" when action equals "Added" (ignoring case), and
        ' "_updated" for any other action. For example, "parameter_added".
        Return New JsonObject From {
            {"status", entity & If(action = "Added", "_added", "_updated")},
            {"name", displayName},
            {"expected_revision", expectedRevision},
            {"query_update", queryUpdate},
            {"requires_user_action", session.NeedsUserAction},
            {"sql_executed", False},
            {"view_saved", False},
            {"summary", resultSummary}
        }
    End Function

    ''' <summary>
    ''' Runs the common add or update path with entity fixed to "parameter", then attaches a wiring
    ''' analysis of the parameter against the view's query, parameters and variable filters.
    ''' </summary>
    Private Function DescribeBridgitNativeParameter(ByVal view As ViewInfo, ByVal session As BridgitViewParameterToolSession,
                                                    ByVal getCurrentSql As Func(Of String), ByVal getPendingPreviewSql As Func(Of String),
                                                    ByRef currentSql As String, ByRef pendingPreviewSql As String, ByRef expectedRevision As String,
                                                    ByVal action As String, ByVal name As String, ByVal requestedSql As String,
                                                    ByVal parameter As ViewParameter) As JsonObject
        Dim result As JsonObject = ApplyBridgitNativeAddOrUpdate(view, session, getCurrentSql, getPendingPreviewSql,
                                                                 currentSql, pendingPreviewSql, expectedRevision,
                                                                 action, "parameter", name, requestedSql)
        ' currentSql here is the value just assigned through ByRef by the call above, not the
        ' value the caller passed in.
        Dim wiring As JsonObject = BridgitNativeParameterDefinition.DescribeWiring(
            parameter, currentSql, pendingAdvancedQueryPreviewSql, view.Parameters, view.VariableFilters)
        result("wiring") = wiring
        result("kind") = JsonValue.Create(parameter.Type)
        result("lookup_sql_executed") = JsonValue.Create(False)
        ' Each advisory is appended to the session summary, separated by spaces, and the result
        ' summary is overwritten so the two stay equal. With no advisories, the summary from the
        ' common path stands.
        Dim advisories As JsonArray = CType(wiring("advisories"), JsonArray)
        If advisories.Count > 0 Then
            session.LastMutationSummary &= " " & String.Join(" ", advisories.Select(Function(item) CStr(item)))
            result("summary") = JsonValue.Create(session.LastMutationSummary)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds a read-only snapshot of the view's parameters and variable filters for the assistant.
    ''' Parameter values are not included; only flags such as lookup_query_configured and
    ''' comparison_value_configured, and the count of static choices.
    ''' </summary>
    Private Function OnBridgitParameterUiRequestedAsync(ByVal view As ViewInfo, ByVal connectionProfile As String,
                                                        ByVal currentSql As String, ByVal expectedRevision As String,
                                                        ByVal libraryFolderPath As String, ByVal isContextCurrent As Func(Of Boolean),
                                                        ByVal token As Threading.CancellationToken) As Task(Of JsonObject)
        Return OnBridgitParameterUiAsync(Function()
                                             ' Cancellation is checked before staleness, so a
                                             ' cancelled request throws instead of returning a
                                             ' failure object.
                                             token.ThrowIfCancellationRequested()
                                             If Not isContextCurrent() Then
                                                 Return BridgitViewParameterToolSession.Failure("stale_view", "The view or its parameters changed. Start again from the current view.")
                                             End If

                                             Dim parameters As New JsonArray()
                                             ' A missing parameter list is treated as empty, and
                                             ' null entries are skipped rather than reported.
                                             For Each parameter As ViewParameter In If(view.Parameters, New List(Of ViewParameter)())
                                                 If parameter Is Nothing Then Continue For
                                                 parameters.Add(New JsonObject From {
                                                                {"name", parameter.Name},
                                                                {"data_type", parameter.DataType},
                                                                {"kind", parameter.Type},
                                                                {"dynamic", parameter.Dynamic},
                                                                {"required", parameter.Required},
                                                                {"enabled", parameter.Enabled},
                                                                {"description", parameter.Description},
                                                                {"date_format", parameter.DateFormat},
                                                                {"time_format", parameter.TimeFormat},
                                                                {"date_time_picker_type", parameter.DateTimePickerType},
                                                                {"dialog_type", parameter.DialogType},
                                                                {"object_identifier", parameter.ObjectIdentifier},
                                                                {"prompt_page", parameter.PromptPage},
                                                                {"order", parameter.Order},
                                                                {"restrict_list", parameter.RestrictList},
                                                                {"allow_value_edit", parameter.AllowValueEdit},
                                                                {"reset_on_search", parameter.ResetOnSearch},
                                                                {"static_choice_count", If(parameter.ValueList?.Count, 0)},
                                                                {"lookup_query_configured", Not String.IsNullOrWhiteSpace(parameter.DynamicQuery)},
                                                                {"variable_filter", parameter.VariableFilter},
                                                                {"allow_suppress_sql", parameter.AllowSuppressSQL},
                                                                {"suppression_statement", parameter.SQLStatement},
                                                                {"enabled_by_parameter", parameter.EnabledByParameter},
                                                                {"enabled_by_expression", parameter.EnabledByExpression},
                                                                {"comparison_value_configured", Not String.IsNullOrEmpty(parameter.ParameterValue)},
                                                                {"wiring", BridgitNativeParameterDefinition.DescribeWiring(parameter, currentSql, pendingAdvancedQueryPreviewSql, view.Parameters, view.VariableFilters)}
                                                            })
                                             Next

                                             ' Variable filters are sent with name and statement
                                             ' only, with the same null handling as parameters.
                                             Dim variableFilters As New JsonArray()
                                             For Each filter As VDMVariableFilter In If(view.VariableFilters, New List(Of VDMVariableFilter)())
                                                 If filter Is Nothing Then Continue For
                                                 variableFilters.Add(New JsonObject From {
                                                                     {"name", filter.Name},
                                                                     {"statement", filter.Statement}
                                                                 })
                                             Next

                                             ' The revision echoed here is the one a library save
                                             ' must present. provider_kind is an empty string when
                                             ' the connection profile resolves to no provider
                                             ' info.
                                             Return New JsonObject From {
                                                 {"expected_revision", expectedRevision},
                                                 {"parameters", parameters},
                                                 {"variable_filters", variableFilters},
                                                 {"query", currentSql},
                                                 {"parameter_library_available", Not String.IsNullOrWhiteSpace(libraryFolderPath)},
                                                 {"provider_kind", If(ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionProfile)?.ProviderKind, "")},
                                                 {"preview_changes_enabled", builderChatPreviewChangesEnabled},
                                                 {"contains_result_rows", False},
                                                 {"contains_parameter_values", False}
                                             }
                                         End Function, token)
    End Function

    ''' <summary>
    ''' A connection marker inside the definition SQL overrides the supplied profile; only the
    ''' marker's query portion is checked. The chat tag is passed as Nothing when the chat is absent
    ''' or its Tag is not a String.
    ''' </summary>
    Private Function IsBridgitParameterDefinitionProtected(ByVal connectionProfile As String, ByVal definitionSql As String) As Boolean
        Dim marker As QueryConnectionMarkerInfo = QueryConnectionMarkerResolver.Parse(definitionSql)
        Dim profile As String = If(marker.HasConnectionProfile, marker.ConnectionProfile, connectionProfile)
        Return IsReportBuilderSqlDataProtected(TryCast(builderAiChat?.Tag, String), profile, marker.Query, "view_parameter_definition")
    End Function

    ''' <summary>
    ''' Guards an external metadata call with two currency checks, one before and one after. Each
    ''' check runs isContextCurrent through OnBridgitParameterUiAsync, while the metadata call
    ''' itself is awaited outside it. ConfigureAwait(False) lets the continuations resume off the
    ''' original context.
    ''' </summary>
    Private Async Function OnBridgitMetadataToolRequestedAsync(ByVal isContextCurrent As Func(Of Boolean),
                                                               ByVal executeMetadataToolAsync As Func(Of String, JsonObject, Threading.CancellationToken, Task(Of JsonObject)),
                                                               ByVal toolName As String, ByVal arguments As JsonObject,
                                                               ByVal token As Threading.CancellationToken) As Task(Of JsonObject)
        Dim before As JsonObject = Await OnBridgitParameterUiAsync(Function() New JsonObject From {{"current", isContextCurrent()}}, token).ConfigureAwait(False)
        If Not CBool(before("current")) Then
            Return BridgitViewParameterToolSession.Failure("stale_view", "The source changed before metadata retrieval.")
        End If

        ' If the context changes while this call is running, its result is discarded and the
        ' second check returns "stale_view" instead.
        Dim result As JsonObject = Await executeMetadataToolAsync(toolName, arguments, token).ConfigureAwait(False)
        Dim after As JsonObject = Await OnBridgitParameterUiAsync(Function() New JsonObject From {{"current", isContextCurrent()}}, token).ConfigureAwait(False)
        If Not CBool(after("current")) Then
            Return BridgitViewParameterToolSession.Failure("stale_view", "The source changed during metadata retrieval; restart from the current view.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs a parameter library tool after confirming that the view and the library folder are both
    ''' unchanged. On a successful save it refreshes the desktop library view, unless a library
    ''' parameter is being edited.
    ''' </summary>
    Private Function OnBridgitParameterLibraryToolRequested(ByVal view As ViewInfo, ByVal expectedRevision As String,
                                                            ByVal libraryFolderPath As String, ByVal isContextCurrent As Func(Of Boolean),
                                                            ByVal toolName As String, ByVal arguments As JsonObject,
                                                            ByVal token As Threading.CancellationToken) As Task(Of JsonObject)
        Return OnBridgitParameterUiAsync(Function()
                                             token.ThrowIfCancellationRequested()
                                             ' A library folder change counts as stale even when
                                             ' the view is current. The paths are compared
                                             ' ignoring case.
                                             If Not isContextCurrent() OrElse Not String.Equals(libraryFolderPath, GetParameterLibraryFolderPath(), StringComparison.OrdinalIgnoreCase) Then
                                                 Return BridgitViewParameterToolSession.Failure("stale_view", "The view, request or library location changed. Restart from the current context.")
                                             End If

                                             Dim sourceParameter As ViewParameter = Nothing
                                             ' Only the save tool needs a source parameter; every
                                             ' other tool receives Nothing.
                                             If toolName = "save_view_parameter_to_library" Then
                                                 ' The caller must present the revision issued with
                                                 ' the latest snapshot or mutation, so a save cannot
                                                 ' be based on an outdated read.
                                                 If CStr(arguments("expected_view_revision")) <> expectedRevision Then
                                                     Return BridgitViewParameterToolSession.Failure("stale_view", "Read the current view revision before saving a parameter to the library.")
                                                 End If

                                                 ' The requested name is normalized, so " ?Region? "
                                                 ' becomes "Region". View names are likewise stripped
                                                 ' of "?" before a case-insensitive match.
                                                 Dim parameterName As String = CStr(arguments("view_parameter_name")).Trim().Trim("?"c)
                                                 Dim matches As List(Of ViewParameter) = If(view.Parameters, New List(Of ViewParameter)()) _
                                                     .Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.Name.Trim("?"c), parameterName, StringComparison.OrdinalIgnoreCase)).ToList()
                                                 ' Zero matches and duplicate matches both fail, so
                                                 ' the save is never ambiguous about its source.
                                                 If matches.Count <> 1 Then
                                                     Return BridgitViewParameterToolSession.Failure("parameter_not_unique", "Select an exact unique source parameter from get_view_parameter_context.")
                                                 End If

                                                 ' The library tool receives the result of Clone, not
                                                 ' the instance held in view.Parameters.
                                                 sourceParameter = matches(0).Clone()
                                             End If

                                             Dim result As JsonObject = BridgitParameterLibraryTools.Execute(libraryFolderPath, toolName, arguments, sourceParameter, token)
                                             ' The desktop is touched only when the tool reports
                                             ' "library_saved"; other statuses are returned
                                             ' unchanged.
                                             If CStr(result("status")) = "library_saved" Then
                                                 Dim editingParameterLibraryParameter As Boolean = IsEditingParameterLibraryParameter()
                                                 ' While a library parameter is being edited, the
                                                 ' refresh is skipped and reported as
                                                 ' "deferred_while_editing_library".
                                                 If Not editingParameterLibraryParameter Then
                                                     Dim previous As Boolean = updatingBridgitParameterSettings
                                                     updatingBridgitParameterSettings = True
                                                     Try
                                                         ' The stale selection is cleared before the library
                                                         ' is reloaded from storage, with the reentrancy flag
                                                         ' raised and restored as in the add or update path.
                                                         selectedParameterLibraryNode = Nothing
                                                         RefreshParameterLibraryFromStorage()
                                                     Finally
                                                         updatingBridgitParameterSettings = previous
                                                     End Try
                                                 End If

                                                 result("desktop_refresh") = JsonValue.Create(If(editingParameterLibraryParameter, "deferred_while_editing_library", "requested"))
                                             End If

                                             Return result
                                         End Function, token)
    End Function

#End Region

End Class
