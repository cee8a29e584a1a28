' Connects a Bridgit view-parameter tool session to the live view in this window.
' AttachBridgitViewParameterHandlers builds one context for the view, its connection, a new
' revision token and snapshots of the editor SQL. It registers that context under the assistant id
' in the form's single extraction entry, then assigns each tool delegate. Write tools route a copy
' of their arguments carrying that id, which is the field RequireAssistantId reads back.
Option Compare Text

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private ReadOnly bridgitReportExtractionEntry As New BridgitReportExtractionEntry()

    Private Function GetBridgitReportExtractionEntry() As BridgitReportExtractionEntry
        Return bridgitReportExtractionEntry
    End Function

    ''' <summary>The assistant id the tool session routes with each call.</summary>
    Private Shared Function RequireAssistantId(arguments As System.Text.Json.Nodes.JsonObject) As String
        Dim assistantId As String = Nothing
        ' Throws when the arguments are Nothing, when TryString cannot read assistant_id as a
        ' string, or when the id is blank.
        If arguments Is Nothing OrElse Not BridgitNativeParameterDefinition.TryString(arguments("assistant_id"), assistantId) OrElse String.IsNullOrWhiteSpace(assistantId) Then
            Throw New ArgumentException("The tool call carries no assistant id.")
        End If
        Return assistantId
    End Function

    ''' <summary>The Bridgit session on this window: the Report Builder chat currently shown.</summary>
    Private Function GetBridgitSessionToken() As String
        ' Empty when there is no chat control or its Tag is not a String; EnsureBuilderChatSeeded
        ' stores the chat id in Tag.
        Return If(TryCast(builderAiChat?.Tag, String), "")
    End Function

    ''' <summary>Who holds the Bridgit session on this window.</summary>
    Private Function GetBridgitSessionOwner() As String
        Return builderChatOwnerId
    End Function

    ''' <summary>
    ''' Registers the assistant's context and points the session's view-parameter tools at the
    ''' handlers that check and change the live view on the UI thread.
    ''' </summary>
    Private Sub AttachBridgitViewParameterHandlers(tools As BridgitViewParameterToolSession, assistantId As String, liveView As ViewInfo,
                                                   connectionName As String, libraryFolderPath As String, isCurrent As Func(Of Boolean))
        ' CurrentSql and PendingPreviewSql are read once, here. IsCurrentCheck re-evaluates on
        ' each call and fails once the run info returns a different view object than liveView.
        Dim context As New BridgitViewParameterToolContext With {
            .ViewInfo = liveView,
            .DataSource = connectionName,
            .RevisionToken = Guid.NewGuid().ToString("N"),
            .CurrentSql = GetCurrentAdvancedQueryEditorSql(),
            .PendingPreviewSql = pendingAdvancedQueryPreviewSql,
            .IsCurrentCheck = Function() isCurrent() AndAlso CanUseBridgitViewParameterTools() AndAlso ReferenceEquals(GlobalVars.RunInfo.ReturnView(), liveView),
            .Dispatch = AddressOf OnBridgitParameterUiAsync,
            .IsDefinitionSqlReadOnly = Function(sql) IsBridgitParameterDefinitionProtected(connectionName, sql)
        }
        ' These getters read the editor and preview SQL at call time, next to the attach-time
        ' snapshots held in the context.
        Dim getCurrentSql As Func(Of String) = Function() GetCurrentAdvancedQueryEditorSql()
        Dim getPendingPreviewSql As Func(Of String) = Function() pendingAdvancedQueryPreviewSql
        ' Set after the initializer because the callbacks read the context's own snapshots and
        ' revision token; both the snapshots and the live getters are passed so the callee can
        ' compare them.
        context.CompleteParameter = Function(action, name, sql, parameter) DescribeBridgitNativeParameter(liveView, tools, getCurrentSql, getPendingPreviewSql,
                                                                                                          context.CurrentSql, context.PendingPreviewSql, context.RevisionToken,
                                                                                                          action, name, sql, parameter)
        context.CompleteEntity = Function(action, entity, name, sql) ApplyBridgitNativeAddOrUpdate(liveView, tools, getCurrentSql, getPendingPreviewSql,
                                                                                                   context.CurrentSql, context.PendingPreviewSql, context.RevisionToken,
                                                                                                   action, entity, name, sql)
        ' Registration comes before the tool delegates are set, so any routed call finds a context
        ' for this id.
        GetBridgitReportExtractionEntry().Register(assistantId, context)

        ' The tool session has already checked the declared fields; the id only routes the call.
        Dim routed = Function(arguments As System.Text.Json.Nodes.JsonObject) As System.Text.Json.Nodes.JsonObject
                         ' DeepClone leaves the caller's object untouched, and the assignment
                         ' below overwrites any assistant_id the incoming arguments already held.
                         Dim copy = CType(arguments.DeepClone(), System.Text.Json.Nodes.JsonObject)
                         copy("assistant_id") = assistantId
                         Return copy
                     End Function
        ' Reads run inside the session store's exclusive section named get_view_parameter_context,
        ' using the attach-time SQL and revision token.
        tools.ReadAsync = Function(token) context.SessionStore.ExecuteExclusive("get_view_parameter_context",
            Function(toolToken) OnBridgitParameterUiRequestedAsync(liveView, connectionName, context.CurrentSql, context.RevisionToken, libraryFolderPath, AddressOf context.IsCurrent, token))
        tools.AddAsync = Function(arguments, token) ExecuteCreateViewParameterTool(routed(arguments), "add_view_parameter", token)
        tools.UpdateAsync = Function(arguments, token) ExecuteUpdateViewParameterTool(routed(arguments), "update_view_parameter", token)
        ' The capabilities tool takes no arguments, so an empty object is routed only to carry the
        ' assistant id.
        tools.CapabilitiesAsync = Function(token) ExecuteDescribeParameterCapabilitiesTool(routed(New System.Text.Json.Nodes.JsonObject()), token)
        tools.ConfigureAsync = Function(arguments, token) ExecuteConfigureViewParameterTool(routed(arguments), "configure_view_parameter", token)
        tools.ConfigureVariableFilterAsync = Function(arguments, token) ExecuteConfigureVariableFilterTool(routed(arguments), "configure_variable_filter", token)
    End Sub

End Class
