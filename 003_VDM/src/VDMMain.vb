' Lets an external Bridgit tool session edit the parameters of the open view while the form stays
' the owner of that view. CaptureBridgitViewParameterTools checks CanUseBridgitViewParameterTools,
' then builds a session that exposes two schema-reading definitions and, when a library folder
' exists, a parameter-library tool. It passes the session to AttachBridgitViewParameterHandlers
' together with an ownership check. PublishBridgitParameterDefinition places a new or edited
' parameter and renumbers Order. SynchronizeBridgitParameterUi redraws the parameter editor from
' those Order values, and OnBridgitParameterUiAsync runs UI work on the form's thread.
Imports System.Text.Json.Nodes
Imports System.Threading

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Reset to Nothing each time Bridgit edits rebuild the parameter list.
    ''' </summary>
    Private selectedParameterLibraryNode As DevExpress.XtraTreeList.Nodes.TreeListNode

    ''' <summary>
    ''' True only for a live form whose view is editable, not encrypted and not a VoV; any other
    ''' case turns Bridgit parameter tools off.
    ''' </summary>
    Friend Function CanUseBridgitViewParameterTools() As Boolean
        Return Not IsDisposed AndAlso
               Not Disposing AndAlso
               Not GlobalVars.ViewOnly AndAlso
               Not GlobalVars.EncryptedView AndAlso
               GlobalVars.RunInfo IsNot Nothing AndAlso
               GlobalVars.RunInfo.ReturnView IsNot Nothing AndAlso
               GlobalVars.RunInfo.ReturnView.IsVoV = False
    End Function

    ''' <summary>
    ''' Creates the live Bridgit view-parameter tool session. It is intentionally
    ''' narrower than solution editing: unsaved parameter edits only.
    ''' </summary>
    Friend Function CaptureBridgitViewParameterTools(ownsRequest As Func(Of Boolean)) As BridgitViewParameterToolSession
        ' Callers get Nothing instead of a session when the gate fails.
        If Not CanUseBridgitViewParameterTools() Then Return Nothing
        Dim liveView = GlobalVars.RunInfo.ReturnView
        Dim connectionName = GlobalVars.AppConnections.SelectedConnection
        Dim libraryFolderPath = GetParameterLibraryFolderPath()
        Dim sessionId = Guid.NewGuid().ToString("N")
        ' These lambdas read the token and owner again on each call, while sessionToken and
        ' sessionOwner keep the values from capture time.
        Dim currentSession = Function() GetBridgitSessionToken()
        Dim currentOwner = Function() GetBridgitSessionOwner()
        Dim sessionToken As String = currentSession.Invoke()
        Dim sessionOwner As String = currentOwner.Invoke()
        ' The session counts as current only while the token still matches the captured one and
        ' the owner is not Bridgit.LocalOwner (case-insensitive), so a later session change makes
        ' this session stale.
        Dim hasCurrentSession = Function() currentSession.Invoke() = sessionToken AndAlso Not currentOwner.Invoke().Equals(Bridgit.LocalOwner, StringComparison.OrdinalIgnoreCase)
        Dim tools As New BridgitViewParameterToolSession
        Dim schemaTools As New ReportBuilderEvidenceToolSession(
            New ReportBuilderRequestContext With {.ConnectionName = connectionName},
            New ReportBuilderPipelineDependencies With {.SchemaCatalogProvider = New ReportBuilderSchemaCatalogProvider})

        ' View-parameter calls may need to discover/read schema context, but they
        ' must not expose query mutation or validation operations.
        tools.SchemaDefinitions = New JsonArray()
        ' Only search_schema and describe_schema_object are copied, and they are deep-cloned
        ' because a JsonNode can belong to just one parent array.
        For Each definition In schemaTools.GetDefinitions()
            If {"search_schema", "describe_schema_object"}.Contains(CStr(definition("name"))) Then
                tools.SchemaDefinitions.Add(definition.DeepClone())
            End If
        Next
        tools.ReadSchemaAsync =
            Function(objectName, args, token) schemaTools.ExecuteAsync(objectName, args, token)
        If Not String.IsNullOrWhiteSpace(libraryFolderPath) Then
            ' The view parameter is matched by name with "?" trimmed and case ignored, so
            ' "?Region" matches "region"; a missing view_parameter_name becomes an empty string.
            tools.LibraryAsync =
            Function(tool, args, token) Task.FromResult(BridgitParameterLibraryTools.Execute(libraryFolderPath, tool, args,
                liveView.Parameters?.FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(item.Name.Trim("?"c), If(CStr(args("view_parameter_name")), "").Trim("?"c), StringComparison.OrdinalIgnoreCase)), token))
        End If
        ' Each handler call must pass both the caller's ownsRequest check and the session-token
        ' check.
        AttachBridgitViewParameterHandlers(tools, sessionId, liveView, connectionName, libraryFolderPath, Function() ownsRequest() AndAlso hasCurrentSession())
        Return tools
    End Function

    Private Shared Sub PublishBridgitParameterDefinition(view As ViewInfo, original As ViewParameter, updated As ViewParameter, requestedPosition As Integer?)
        If view.Parameters Is Nothing Then view.Parameters = New List(Of ViewParameter)
        ' Parameters with Order 0 or less sort last, and OrderBy is stable, so ties keep their
        ' list order.
        Dim parameters = (From item In view.Parameters Where item IsNot Nothing Order By If(item.Order <= 0, Integer.MaxValue, item.Order)).ToList()

        ' Positions are 1-based. Example: A,B,C with B replaced at position 1 gives index 0 after
        ' B is removed, then [B',A,C] is renumbered 1,2,3. A new parameter with no position goes
        ' last, and out-of-range positions are clamped.
        Dim sourceIndex = If(original Is Nothing, parameters.Count, parameters.IndexOf(original))
        If original IsNot Nothing Then parameters.Remove(original)
        If requestedPosition.HasValue Then sourceIndex = requestedPosition.Value - 1
        sourceIndex = Math.Max(0, Math.Min(sourceIndex, parameters.Count))
        parameters.Insert(sourceIndex, updated)
        ' The storage order of view.Parameters is left unchanged, because position lives only in
        ' Order.
        If original Is Nothing Then
            view.Parameters.Add(updated)
        Else
            view.Parameters(view.Parameters.IndexOf(original)) = updated
        End If
        For index As Integer = 0 To parameters.Count - 1
            parameters(index).Order = index + 1
        Next
    End Sub

    Private Sub SynchronizeBridgitParameterUi(view As ViewInfo, preferredName As String)
        ' Order numbers are the durable source of truth. Normalizing them lets a
        ' Bridgit edit become visible when another parameter previously shared the
        ' inserted tool position.
        Dim parameters = (From item In (If(view.Parameters, New List(Of ViewParameter))) Where item IsNot Nothing Order By If(item.Order <= 0, Integer.MaxValue, item.Order)).ToList()
        For index As Integer = 0 To parameters.Count - 1
            parameters(index).Order = index + 1
        Next
        ' The page count is the largest of 1, the current count and the highest PromptPage; for
        ' example, a current count of 1 and a PromptPage of 3 give 3.
        view.NumberOfParameterPages = Math.Max(Math.Max(1, view.NumberOfParameterPages), (From item In parameters Select item.PromptPage).DefaultIfEmpty(1).Max())

        ' If no name matches, the grid gets Nothing and no item is selected.
        Dim selected = parameters.FirstOrDefault(Function(item) item.Name = preferredName)
        selectedParameterLibraryNode = Nothing

        ViewParameterListbox.BeginUpdate()
        Try
            ViewParameterListbox.Items.Clear()
            For Each parameter In parameters
                ViewParameterListbox.Items.Add(parameter.Name.Trim("?"c))
            Next
            If selected IsNot Nothing Then ViewParameterListbox.SelectedItem = selected.Name.Trim("?"c)
            ParameterGrid.SelectedObject = selected
            ParameterGrid.Refresh()
            If txtNumberOfParameterPages IsNot Nothing Then txtNumberOfParameterPages.EditValue = view.NumberOfParameterPages
            If ParameterScrollableControl IsNot Nothing Then ClearParameters()
        Finally
            ViewParameterListbox.EndUpdate()
        End Try
    End Sub

    Private Function OnBridgitParameterUiAsync(action As Func(Of JsonObject), token As CancellationToken) As Task(Of JsonObject)
        token.ThrowIfCancellationRequested()
        If IsDisposed OrElse Disposing Then Return Task.FromResult(BridgitViewParameterToolSession.Failure("view_closed", "The source view is closed."))
        ' On the UI thread the action runs inline, with no queuing.
        If Not InvokeRequired Then Return Task.FromResult(action())
        ' RunContinuationsAsynchronously stops awaiting code from running inline on the UI thread
        ' when the result is set.
        Dim completion As New TaskCompletionSource(Of JsonObject)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim run As Action = Sub()
                                Try
                                    completion.TrySetResult(action())
                                Catch ex As OperationCanceledException
                                    completion.TrySetCanceled(token)
                                Catch ex As Exception
                                    completion.TrySetException(ex)
                                End Try
                            End Sub
        Try
            BeginInvoke(run)
        Catch ex As InvalidOperationException
            completion.TrySetResult(BridgitViewParameterToolSession.Failure("view_closed", "The source view is closed."))
        End Try
        ' WaitAsync ends only the wait on cancellation; an action already queued still runs.
        Return completion.Task.WaitAsync(token)
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Designer components are disposed only on explicit disposal, not during finalization.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
