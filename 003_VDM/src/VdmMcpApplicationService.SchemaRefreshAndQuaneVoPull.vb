' Adds a library parameter to a view draft, refreshes a connection's schema and the MCP Knowledge
' derived from it, and lists or pulls QuaneVo views into the local view root. A schema refresh
' checks approval and captures the knowledge service under syncRoot. It then claims a
' per-connection slot in activeSchemaRefreshes and discovers the schema on a worker thread. Next
' it saves and verifies the catalog when persistence is allowed, publishes the live snapshot, and
' reports the knowledge outcome. A QuaneVo pull reserves a new local name, downloads and
' size-checks the view, parses and checks its sources in memory, re-runs the transfer guard, and
' only then saves the copy.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools, IVdmMcpEmailProfileTools, IVdmMcpSavedCalendarTools, IVdmMcpArtifactHistoryTools, IVdmMcpQueryFeedbackTools, IVdmMcpQuaneVoTools

    ''' <summary>
    ''' Builds the parameter from the library on the thread pool, merges it into the draft's list by
    ''' name, and hands the whole list to SetViewParametersAsync, which receives the sql and
    ''' queryIndex unchanged.
    ''' </summary>
    Public Async Function ApplyLibraryParameterAsync(connectionId As String,
                                                     viewId As String,
                                                     category As String,
                                                     parameterName As String,
                                                     targetName As String,
                                                     replaceExisting As Boolean,
                                                     sql As String,
                                                     queryIndex As Integer,
                                                     cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.ApplyLibraryParameterAsync
        Dim contextValue As VdmMcpRuntimeConfiguration = Me.Context(connectionId)
        Dim library = Me.LibraryContext(False)
        Dim parameter As VdmMcpViewParameter = Await Task.Run(
            Function() VdmMcpAppFeatures.ApplyLibraryParameter(category, parameterName, targetName).Parameter,
            cancellationToken).ConfigureAwait(False)
        ' This is a reference comparison made after the await. If LibraryContext now returns a
        ' different object, the parameter was built under permissions that no longer hold, so it
        ' is rejected.
        If Me.LibraryContext(False) IsNot library Then
            Throw New McpException("MCP library permissions changed.")
        End If

        Dim parameters As List(Of VdmMcpViewParameter) = Me.GetDraft(contextValue, connectionId, viewId, True).Parameters.ToList()
        ' Names match without regard to case, so "Region" replaces or collides with an existing
        ' "region".
        Dim existingIndex As Integer = parameters.FindIndex(Function(item) String.Equals(item.Name, parameter.Name, StringComparison.OrdinalIgnoreCase))
        If existingIndex >= 0 Then
            If Not replaceExisting Then
                Throw New McpException("The draft already contains that parameter name. Set replace_existing=true only for an explicit replacement, or supply target_name.")
            End If

            ' Replacing in place keeps the parameter at its original position in the draft's
            ' order.
            parameters(existingIndex) = parameter
        Else
            parameters.Add(parameter)
        End If

        Return Await Me.SetViewParametersAsync(connectionId, viewId, parameters, sql, queryIndex, cancellationToken).ConfigureAwait(False)
    End Function

    Public Async Function RefreshSchemaAsync(connectionId As String,
                                             progress As VdmMcpSchemaRefreshProgress,
                                             cancellationToken As CancellationToken) As Task(Of Object) Implements IVdmMcpApplicationTools.RefreshSchemaAsync
        ' The approval value is carried into the SchemaRefresh state and later into
        ' UpdateLiveSnapshot.
        Dim requiresApproval As Long = Me.schemas.RequireApproval(connectionId)
        Dim contextValue As VdmMcpRuntimeConfiguration = Me.Context(connectionId)
        Dim knowledgeReader As VdmMcpKnowledgeService
        ' The configuration check and the capture of knowledge happen under the same lock. This
        ' means the knowledge service used below belongs to the sharing this refresh began with.
        SyncLock Me.syncRoot
            If Not Object.ReferenceEquals(Me.configuration, contextValue) Then
                Throw New McpException("MCP sharing changed before schema discovery.")
            End If

            knowledgeReader = Me.knowledge
        End SyncLock
        ' The delegate is handed to RefreshFromSchema and reused in the failure path, so both
        ' clear the same captured service.
        Dim clearKnowledge As New Action(Sub() knowledgeReader.Clear())
        ' The slot is claimed only after the sharing check. If the slot is taken, the method
        ' throws before the Try, so a second caller never removes the active refresh's entry.
        If Not Me.activeSchemaRefreshes.TryAdd(connectionId, 0) Then
            Throw New McpException("A schema refresh is already active for this connection.")
        End If

        Try
            Dim snapshot As VdmMcpConnectionSnapshot = Await Me.DiscoverSchemaAsync(connectionId,
                                                                                    contextValue,
                                                                                    knowledgeReader,
                                                                                    progress,
                                                                                    cancellationToken).ConfigureAwait(False)
            ' Persistence requires all three conditions: Manage access, a fully qualified
            ' KnowledgeRoot, and ReadWrite mode. A missing root becomes an empty string, which
            ' fails the path test.
            Dim persistenceEnabled As Boolean = contextValue.KnowledgeAccess = VdmMcpKnowledgeAccess.Manage AndAlso
                Net48.IsPathFullyQualified(If(contextValue.KnowledgeRoot, String.Empty)) AndAlso
                ConnectionKnowledgePersistenceScope.Mode = KnowledgePersistenceMode.ReadWrite
            ' Stages 4 and 5: with persistence the snapshot is saved under the Knowledge root and
            ' verified before it is published, while sharing is still the one this refresh began with.
            Dim refresh As New SchemaRefresh With {.cancellationToken = cancellationToken, .session = contextValue, .connectionId = connectionId, .requiresApproval = requiresApproval, .progress = progress, .service = Me}
            ' The verify delegate is bound to this refresh's own state, so SaveCatalog can
            ' re-check sharing against the session captured here.
            refresh.verify = AddressOf refresh.VerifySharingUnchanged
            Call New SchemaCatalogSave With {.persistenceEnabled = persistenceEnabled, .snapshot = snapshot, .refresh = refresh}.SaveCatalog()
            ' This is set before UpdateLiveSnapshot is called. With persistence it starts a
            ' startup refresh of knowledge; otherwise it clears the stale knowledge.
            snapshot.BeforePublish = Sub()
                                         If persistenceEnabled Then
                                             knowledgeReader.BeginStartupRefresh()
                                         Else
                                             knowledgeReader.Clear()
                                         End If
                                     End Sub
            Me.schemas.UpdateLiveSnapshot(snapshot, requiresApproval)
            ' Serializing the connection info and re-reading its top-level properties gives a
            ' mutable dictionary, so knowledge_refresh can be added beside the existing fields.
            Dim result As Dictionary(Of String, Object) = JsonSerializer.SerializeToElement(Of Object)(Me.schemas.GetConnectionInfo(connectionId)).EnumerateObject().ToDictionary(Function(item) item.Name, Function(item) CObj(item.Value))
            If persistenceEnabled Then
                Try
                    result("knowledge_refresh") = knowledgeReader.RefreshFromSchema(snapshot, progress, clearKnowledge, cancellationToken)
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                    clearKnowledge()
                    result("knowledge_refresh") = New With {.status = "knowledge_refresh_failed", .catalog_verified = True, .[error] = VdmMcpApplicationErrors.Create("refresh_schema", ex).StructuredContent?.GetProperty("error")}
                End Try
            Else
                ' Without persistence, only the live snapshot changed; the caller is told why
                ' knowledge was not rebuilt.
                result("knowledge_refresh") = New With {.status = "schema_only", .catalog_verified = False, .message = "Full MCP Knowledge refresh requires a writable Knowledge Manage store."}
            End If

            Return result
        Finally
            ' The removed value is ignored; this only frees the slot, whether the refresh
            ' succeeded, failed or was cancelled.
            Dim released As Byte
            Me.activeSchemaRefreshes.TryRemove(connectionId, released)
        End Try
    End Function


    ''' <summary>
    ''' Runs SchemaDiscovery on the thread pool using the profile's own connection factory. A
    ''' connection id with no factory is rejected before any work starts.
    ''' </summary>
    Private Async Function DiscoverSchemaAsync(connectionId As String,
                                               contextValue As VdmMcpRuntimeConfiguration,
                                               knowledgeReader As VdmMcpKnowledgeService,
                                               progress As VdmMcpSchemaRefreshProgress,
                                               cancellationToken As CancellationToken) As Task(Of VdmMcpConnectionSnapshot)
        Dim connectionFactory As Func(Of Data.Common.DbConnection) = Nothing
        If Not contextValue.ConnectionFactories.TryGetValue(connectionId, connectionFactory) Then
            Throw New McpException("The approved profile has no independent connection factory.")
        End If

        ' Task.Run gets CancellationToken.None so the work is always started. WaitAsync lets the
        ' caller stop waiting on cancellation, while the discovery itself observes the token it
        ' was given.
        Return Await Task.Run(
            Async Function()
                cancellationToken.ThrowIfCancellationRequested()
                Return Await New SchemaDiscovery With {.cancellationToken = cancellationToken, .progress = progress, .connectionId = connectionId,
                                           .knowledgeReader = knowledgeReader, .connectionFactory = connectionFactory, .service = Me}.DiscoverAsync().ConfigureAwait(False)
            End Function,
            CancellationToken.None).WaitAsync(cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Lists the remote catalog through the profile's client, with the transfer guard passed along.
    ''' The result states that no SQL was executed.
    ''' </summary>
    Public Async Function ListQuaneVoViewsAsync(profile As String,
                                                   search As String,
                                                   offset As Integer,
                                                   limit As Integer,
                                                   token As CancellationToken) As Task(Of Object) Implements IVdmMcpQuaneVoTools.ListQuaneVoViewsAsync
        Dim contextValue As VdmMcpRuntimeConfiguration = Me.Context(profile)
        Dim client As VdmMcpQuaneVoClient = RequireQuaneVoProfile(contextValue, profile)
        Dim value = Await client.ListAsync(search, offset, limit, Me.TransferGuard(contextValue, profile, token), token).ConfigureAwait(False)
        Return New With {.quanevo_profile = profile, .catalog = value, .sql_executed = False}
    End Function

    Public Async Function PullQuaneVoViewAsync(profile As String,
                                                  reportName As String,
                                                  viewName As String,
                                                  connectionId As String,
                                                  token As CancellationToken) As Task(Of Object) Implements IVdmMcpQuaneVoTools.PullQuaneVoViewAsync
        Dim contextValue As VdmMcpRuntimeConfiguration = Me.Context(profile)
        Dim client As VdmMcpQuaneVoClient = RequireQuaneVoProfile(contextValue, profile)
        ' When no connection id is given, the profile name is used as the connection id.
        connectionId = If(connectionId, profile)
        Me.schemas.RequireApproval(connectionId)
        Dim transferPath As String = ResolveTransferPath(contextValue.ViewRoot, viewName)
        ' Both files and directories count as taken, so a pull can only create a new local name.
        If File.Exists(transferPath) OrElse Directory.Exists(transferPath) Then
            ' Never replace an existing local view with an unapproved remote pull.
            Throw New McpException("A local view already has that name. Choose a new local filename.")
        End If
        Dim mutationGuard As Action = Me.TransferGuard(contextValue, profile, token)
        Dim content As String = Await client.OpenAsync(reportName, mutationGuard, token).ConfigureAwait(False)
        ' The limit is measured in UTF-8 bytes, not characters, matching what would be written;
        ' 16777216 is 16 × 1024 × 1024.
        If Encoding.UTF8.GetByteCount(content) > 16777216 Then
            Throw New McpException("The returned native view exceeds the supported 16 MiB file size.")
        End If

        ' The content is parsed from memory with the intended path and connection, so nothing
        ' touches disk before the source checks.
        Dim remoteObservation As VdmMcpNativeViewDocument = VdmMcpNativeViewDocument.ReadSnapshot(Encoding.UTF8.GetBytes(content), transferPath, connectionId)
        ' Digest native SQL and referenced files before the complete copy is exposed.
        Me.RequireTransferSources(remoteObservation, connectionId)
        ' The guard runs again after the download and the checks, so a change during the network
        ' wait stops the save.
        mutationGuard()
        ' The name is resolved against the view root once more right before saving; the returned
        ' path is not used.
        ResolveTransferPath(contextValue.ViewRoot, viewName)
        Dim result = remoteObservation.SaveCopy(contextValue.ViewRoot, connectionId, viewName, token)
        ' The saved entry is passed through the history observer, and the guidance tells the
        ' caller how to open the copy.
        Return New With {
            .quanevo_profile = profile,
            .report_name = reportName,
            .connection_id = connectionId,
            .saved = Me.History(contextValue).ObserveResult(result, "view", connectionId, Nothing, Nothing, False, Nothing),
            .sql_executed = False,
            .guidance = "Open the saved copy with open_view using this connection_id and the returned local view_name. No desktop display was requested."}
    End Function


End Class
