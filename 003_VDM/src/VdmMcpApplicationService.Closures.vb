' Holds the per-call state objects behind the application service's tools; each keeps the token,
' session, connection id and service captured at the start of a call, plus one method that does
' the work. QueryRun.RunAsync waits for a slot in the service's query semaphore, can build and
' link query-feedback evidence, runs the query, then offers the result for feedback or attaches
' repair evidence when the database call fails. The vote, refresh, catalog-save and discovery
' classes recheck the captured session, feedback instance or approval before they persist
' anything, and throw McpException when these have changed. Option Compare Text makes the = and <>
' string comparisons here case-insensitive.
Option Compare Text
Imports System.Data.Common
Imports System.Threading
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools, IVdmMcpEmailProfileTools,
        IVdmMcpSavedCalendarTools, IVdmMcpArtifactHistoryTools, IVdmMcpQueryFeedbackTools,
        IVdmMcpQuaneVoTools

    Partial Friend NotInheritable Class QueryRun
        ''' <summary>
        ''' Executes one query and, when feedback capture is enabled, offers
        ''' the successful result for query feedback.
        ''' </summary>
        Friend Async Function RunAsync() As Task(Of Object)
            Try
                ' The slot is taken before the inner Try, so Release runs only after a slot was
                ' actually acquired. A wait that is cancelled skips the Release but still disposes
                ' boundedScope.
                Await service.querySlots.WaitAsync(boundedToken).ConfigureAwait(False)
                ' Cancellation and approval are checked again after the wait for a slot, which can
                ' be long. A query whose approval was withdrawn while it was queued therefore
                ' never opens a connection.
                Try
                    boundedToken.ThrowIfCancellationRequested()
                    verifyApproval.Invoke()
                    ' The connection stays open through execution and feedback recording, because
                    ' ServerVersion and SourceTarget both read it.
                    Using connection = databaseFactory.Invoke()
                        Dim qfEvidence As VdmMcpQueryFeedback.Evidence = Nothing
                        ' When recordFeedback is False, qfEvidence stays Nothing and the executed
                        ' result is returned unchanged.
                        If recordFeedback Then
                            Try
                                Dim kind = VdmMcpQueryFeedback.ProviderKind(connection)
                                ' The returned pair carries the knowledge revision in Item1 and
                                ' the fingerprint in Item2. Both are stored on the evidence so the
                                ' saved feedback can be tied to the knowledge state that was
                                ' active.
                                Dim context = activeKnowledge.CaptureQueryFeedbackContext(
                                    connectionId, kind, verifyApproval, boundedToken, service.schemas.QueryFeedbackSchema(connectionId))
                                qfEvidence = New VdmMcpQueryFeedback.Evidence With {
                                    .Sql = sql.Trim(),
                                    .Provider = kind,
                                    .Target = VdmMcpQueryFeedback.SourceTarget(connection),
                                    .Revision = context.Item1,
                                    .Fingerprint = context.Item2,
                                    .Lineage = lineage,
                                    .Slot = queryIndex,
                                    .Selected = Array.Empty(Of KnowledgeRetrievalOutcomeRecord)()
                                }
                                ' Only the parameters that the SQL actually references are kept,
                                ' matched ignoring case. For example, with parameters Region and
                                ' Year and SQL that references only region, just Region is copied
                                ' into the evidence.
                                If parameters IsNot Nothing Then
                                    Dim referenced =
                                        New HashSet(Of String)(
                                            VdmMcpParameterService.References(sql),
                                            StringComparer.OrdinalIgnoreCase)
                                    qfEvidence.Parameters =
                                        parameters.Where(Function(p) referenced.Contains(p.Name)).
                                            Select(Function(p) New VdmMcpViewParameter With {
                                                .Name = p.Name, .DataType = p.DataType,
                                                .Required = p.Required, .IsList = p.IsList,
                                                .ListParentheses = p.ListParentheses
                                            }).ToArray()
                                End If
                                ' Link ties the evidence to the retrieval id, the knowledge ids
                                ' used and the run being repaired, for this connection and
                                ' approval version.
                                activeQueryFeedback.Link(
                                    qfEvidence, connectionId, approval.Version,
                                    retrievalId, usedKnowledgeIds, repairOf)
                            Catch ex As Exception When Not repairRetrieval AndAlso Not TypeOf ex Is OperationCanceledException
                                qfEvidence = Nothing
                            End Try
                        End If

                        Dim data As Object
                        Try
                            data = Await VdmMcpQueryExecutor.ExecuteAsync(
                            connection, connectionId, sql, maxRows, timeoutSeconds, approval,
                            verifyApproval, boundedToken, input.Values, reportData, New VdmMcpDiagnosticStore(session.DiagnosticDirectory),
                            prepareConnection).ConfigureAwait(False)
                        Catch ex As DbException When qfEvidence IsNot Nothing AndAlso Not boundedToken.IsCancellationRequested
                            ' A database error is reported as repair evidence only when evidence
                            ' exists and the run was not cancelled. Approval is verified first,
                            ' and the original exception is always rethrown afterwards.
                            verifyApproval.Invoke()
                            SyncLock service.syncRoot
                                ' The reference check under syncRoot keeps repair data from
                                ' reaching a feedback instance that the service has already
                                ' replaced.
                                If activeQueryFeedback Is service.queryFeedback Then
                                    activeQueryFeedback.AttachRepair(connectionId, approval.Version, qfEvidence, ex)
                                End If
                            End SyncLock
                            Throw
                        End Try

                        ' Without evidence, there is nothing to offer and the raw result is
                        ' returned.
                        If qfEvidence Is Nothing Then Return data
                        boundedToken.ThrowIfCancellationRequested()
                        verifyApproval.Invoke()
                        ' At this point the query has succeeded, so a feedback failure must not
                        ' lose the result. Any exception except cancellation falls back to
                        ' returning data unchanged.
                        Try
                            Try
                                ' Some providers throw NotSupportedException for ServerVersion; in
                                ' that case an empty version is recorded.
                                qfEvidence.Version = connection.ServerVersion
                            Catch ex As NotSupportedException
                                qfEvidence.Version = ""
                            End Try
                            SyncLock service.syncRoot
                                ' When the feedback instance is still current, the value Offer
                                ' returns becomes the tool result in place of data.
                                If activeQueryFeedback Is service.queryFeedback Then Return activeQueryFeedback.Offer(connectionId, approval.Version, qfEvidence, data)
                            End SyncLock
                            Return data
                        Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                            Return data
                        End Try
                    End Using
                Finally
                    ' This Release is paired with the WaitAsync above. It runs on every path after
                    ' the slot was taken, including exceptions thrown by execution or feedback.
                    service.querySlots.Release()
                End Try
            Finally
                ' boundedScope is disposed last, after the slot has been released, whether the
                ' wait succeeded, was cancelled or failed.
                boundedScope.Dispose()
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Holds one parameter so that HasSameName can serve as a case-insensitive name predicate
    ''' against other parameters.
    ''' </summary>
    Friend NotInheritable Class ParameterNameMatch
        Public parameter As VdmMcpViewParameter

        ''' <summary>
        ''' A Nothing source leaves parameter unset.
        ''' </summary>
        Public Sub New(other As ParameterNameMatch)
            If other IsNot Nothing Then
                parameter = other.parameter
            End If
        End Sub

        Friend Function HasSameName(known As VdmMcpViewParameter) As Boolean
            ' parameter must be set before this is called. Names match ignoring case.
            Return String.Equals(known.Name, parameter.Name, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' The constructor assigns the same HashSet reference rather than building a new set. Both
    ''' filters then share one set, and a later change to it is seen by both.
    ''' </summary>
    Friend NotInheritable Class ParameterNameFilter
        Public names As HashSet(Of String)

        Public Sub New(other As ParameterNameFilter)
            If other IsNot Nothing Then
                names = other.names
            End If
        End Sub

        Friend Function IsNamed(p As VdmMcpViewParameter) As Boolean
            ' Matching uses the comparer of names, which must be set before this is called.
            Return names.Contains(p.Name)
        End Function
    End Class

    ''' <summary>
    ''' Holds the captured state for recording one vote on a query result. The vote is tied to the
    ''' approval, session and feedback instance that were current when the result was produced.
    ''' </summary>
    Friend NotInheritable Class QueryFeedbackVote
        Public cancellationToken As CancellationToken
        Public connectionId As String
        Public approval As VdmMcpExecutionApproval
        Public session As VdmMcpRuntimeConfiguration
        Public activeQueryFeedback As VdmMcpQueryFeedback
        Public ballot As VdmMcpQueryFeedback.Ballot
        Public verify As Action
        Public missedProposal As VdmMcpQueryFeedback.Evidence
        Public decision As String
        Public activeKnowledge As VdmMcpKnowledgeService
        Public userRequest As String
        Public service As VdmMcpApplicationService
        Public readFeedbackSchema As Func(Of VdmMcpConnectionSnapshot)

        ''' <summary>
        ''' Throws when the token is cancelled, when the approval check fails, or when the service
        ''' has switched to another configuration or feedback instance since this vote was created.
        ''' </summary>
        Friend Sub VerifyApprovalAndSession()
            cancellationToken.ThrowIfCancellationRequested()
            ' Confirm the execution approval still holds and the session has not changed.
            service.schemas.VerifyExecutionApproval(connectionId, approval)
            SyncLock service.syncRoot
                If Not ReferenceEquals(service.configuration, session) OrElse
                    Not ReferenceEquals(service.queryFeedback, activeQueryFeedback) Then
                    Throw New McpException(
                        "The MCP feedback grant or session changed.")
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Locking the ballot serialises votes on the same result. Repeating the same decision
        ''' returns the saved record, while a different decision is rejected.
        ''' </summary>
        Friend Function SaveVote() As Object
            SyncLock ballot
                verify()
                ' A fresh connection is opened only to compare its source target with the one
                ' recorded at execution. Under Option Compare Text this comparison ignores case.
                Using connection = session.ConnectionFactories(connectionId).Invoke()
                    If VdmMcpQueryFeedback.SourceTarget(connection) <> missedProposal.Target Then
                        Throw New McpException(
                            "This connection changed after execution.")
                    End If
                End Using
                ' Choice is set before the save is attempted. If SaveQueryFeedback throws, Choice
                ' keeps the decision and Saved stays Nothing. For example, a retry of the same
                ' vote then fails with the "not confirmed" error instead of saving twice.
                If ballot.Choice IsNot Nothing Then
                    If ballot.Choice <> decision Then
                        Throw New McpException(
                            "This query result already has a different vote.")
                    End If
                    If ballot.Saved Is Nothing Then
                        Throw New McpException(
                            "The previous vote was not confirmed. Inspect the connection Knowledge before continuing.")
                    End If
                    Return ballot.Saved
                End If

                ballot.Choice = decision
                ' The default schema reader is created once and kept in the field, so later votes
                ' through this object reuse it.
                If readFeedbackSchema Is Nothing Then
                    readFeedbackSchema = Function() service.schemas.QueryFeedbackSchema(connectionId)
                End If
                ' The request text comes from the evidence when it has one; otherwise the trimmed
                ' userRequest is used, or Nothing if userRequest is Nothing. verify is passed
                ' along so the save itself can recheck approval and session.
                ballot.Saved = activeKnowledge.SaveQueryFeedback(
                        connectionId, decision, missedProposal.Sql,
                        If(Not String.IsNullOrWhiteSpace(missedProposal.Request),
                           missedProposal.Request, userRequest?.Trim()),
                        ballot.Columns, ballot.Rows, missedProposal.Provider, missedProposal.Version,
                        missedProposal.Fingerprint, missedProposal.Revision, missedProposal.Selected,
                        missedProposal.Repair, verify, cancellationToken, missedProposal.Parameters,
                        readFeedbackSchema)
                Return ballot.Saved
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' Holds the state captured when a schema refresh starts, so that each later step can confirm
    ''' that sharing has not changed in the meantime.
    ''' </summary>
    Friend NotInheritable Class SchemaRefresh
        Public cancellationToken As CancellationToken
        Public session As VdmMcpRuntimeConfiguration
        Public connectionId As String
        Public requiresApproval As Long
        Public verify As Action
        Public progress As VdmMcpSchemaRefreshProgress
        Public service As VdmMcpApplicationService
        Public reportVerifying As Action

        ''' <summary>
        ''' The configuration is read with Volatile.Read and no lock, so this check does not wait on
        ''' syncRoot.
        ''' </summary>
        Friend Sub VerifySharingUnchanged()
            cancellationToken.ThrowIfCancellationRequested()
            ' requiresApproval is the approval value captured when the refresh started. Any change to it, or a
            ' swapped configuration, aborts the refresh.
            If Not ReferenceEquals(Volatile.Read(service.configuration), session) OrElse
               service.schemas.RequireApproval(connectionId) <> requiresApproval Then
                Throw New McpException("MCP sharing changed during schema refresh.")
            End If
        End Sub
    End Class

    Friend NotInheritable Class SchemaCatalogSave
        Public persistenceEnabled As Boolean
        Public snapshot As VdmMcpConnectionSnapshot
        Public refresh As VdmMcpApplicationService.SchemaRefresh

        ''' <summary>
        ''' Runs verify before saving, which reports stage 4. The verifying callback, built once and
        ''' cached on the refresh, calls verify again before reporting stage 5. A sharing change is
        ''' therefore caught both before and during the save.
        ''' </summary>
        Friend Sub SaveCatalog()
            refresh.verify()
            ' Nothing is written when persistenceEnabled is False, although verify still runs.
            If persistenceEnabled Then
                refresh.progress.Stage(4, "Saving the MCP schema catalog")
                If refresh.reportVerifying Is Nothing Then
                    refresh.reportVerifying = Sub()
                                                  refresh.verify()
                                                  refresh.progress.Stage(5, "Verifying the saved MCP schema catalog")
                                              End Sub
                End If
                VdmMcpSchemaCache.Save(
                        refresh.session.KnowledgeRoot, snapshot,
                        refresh.reportVerifying)
            End If
        End Sub
    End Class

    Friend NotInheritable Class SchemaDiscovery
        Public cancellationToken As CancellationToken
        Public progress As VdmMcpSchemaRefreshProgress
        Public connectionId As String
        Public knowledgeReader As VdmMcpKnowledgeService
        Public connectionFactory As Func(Of DbConnection)
        Public service As VdmMcpApplicationService
        Public authorize As Action

        Friend Sub AuthorizeExecution()
            service.schemas.AuthorizeExecution(connectionId)
        End Sub

        ''' <summary>
        ''' First tries the saved or built-in discovery query. When that yields no snapshot, it
        ''' falls back to the provider's generic Tables, Views and Columns metadata, and any error
        ''' text from the first attempt is carried into the result.
        ''' </summary>
        Friend Async Function DiscoverAsync() As Task(Of VdmMcpConnectionSnapshot)
            cancellationToken.ThrowIfCancellationRequested()
            progress.Stage(1, "Running provider discovery for " & connectionId)
            Dim discovery = knowledgeReader.ReadDiscoverySettingsDetail(connectionId)
            Using connectionToDispose = connectionFactory()
                Await connectionToDispose.OpenAsync(cancellationToken).ConfigureAwait(False)
                cancellationToken.ThrowIfCancellationRequested()
                Dim discoveryFailure = ""
                ' AuthorizeExecution is used as the default callback and is cached in the field
                ' for later calls.
                If authorize Is Nothing Then
                    authorize = AddressOf AuthorizeExecution
                End If
                ' discoveryFailure is filled by Discover when the saved query fails. The source
                ' label depends on whether discovery.Source equals "mcp_override", compared
                ' case-insensitively.
                Dim discovered = VdmMcpSchemaDiscovery.Discover(
                    connectionId, connectionToDispose,
                    (discovery.Schema, discovery.Joins), authorize,
                    cancellationToken, progress, discoveryFailure,
                    If(discovery.Source = "mcp_override", "saved MCP", "saved Beltalor Knowledge"))
                If discovered IsNot Nothing Then Return discovered
                progress.Stage(2, "Reading provider table, view and column metadata")
                Dim tables As DataTable
                ' Table metadata is required; failing to get it ends the refresh. The four caught
                ' exception kinds become an McpException that states the previous snapshot was
                ' kept and lists the next steps.
                Try
                    tables = connectionToDispose.GetSchema("Tables")
                Catch ex As Exception When TypeOf ex Is DbException OrElse TypeOf ex Is NotSupportedException OrElse
                    TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                    ' If cancellation caused the failure, an OperationCanceledException is thrown
                    ' instead of the McpException.
                    cancellationToken.ThrowIfCancellationRequested()
                    Throw New McpException(
                        "Schema discovery failed for " & connectionId & ". " &
                        If(discoveryFailure.Length > 0,
                           discoveryFailure.Replace(
                               " MCP used the provider's generic metadata instead, so field descriptions, keys and joins may be incomplete. To improve discovery, use get_schema_discovery_settings, test_schema_discovery_query and, with the user's approval, save_schema_discovery_query.",
                               "") & " ",
                           "VDM has no built-in discovery query for this provider. ") &
                        "The provider's generic metadata also failed (" & VdmMcpSchemaDiscovery.DescribeFailure(ex) &
                        "). The previous MCP snapshot was retained. Next: call get_schema_discovery_settings to see the provider and column contract, explore the database's own catalog with execute_query, check a catalog SELECT with test_schema_discovery_query, and save it with save_schema_discovery_query only after the user approves. Then run refresh_schema again.")
                End Try
                ' Views and columns are optional. NotSupportedException and ArgumentException only
                ' record the kind as unsupported, while any other exception propagates.
                Dim views As DataTable = Nothing
                Dim columns As DataTable = Nothing
                Dim unsupported As New List(Of String)
                Try
                    views = connectionToDispose.GetSchema("Views")
                Catch ex As NotSupportedException
                    unsupported.Add("views")
                Catch ex As ArgumentException
                    unsupported.Add("views")
                End Try
                cancellationToken.ThrowIfCancellationRequested()
                Try
                    columns = connectionToDispose.GetSchema("Columns")
                Catch ex As NotSupportedException
                    unsupported.Add("columns")
                Catch ex As ArgumentException
                    unsupported.Add("columns")
                End Try
                cancellationToken.ThrowIfCancellationRequested()
                ' views or columns can be Nothing here when the provider did not support them.
                Dim snapshot = VdmMcpSchemaMapper.FromCachedMetadata(
                    connectionId, tables, views, columns)
                progress.Stage(3, "Capturing the current provider schema")
                snapshot.Source = "live_provider_schema"
                snapshot.ProviderType = connectionToDispose.GetType().FullName
                snapshot.StateAtCapture = "open_for_schema_request"
                ' The refresh time is set equal to the capture time, so both describe this single
                ' read.
                snapshot.SchemaRefreshedAtUtc = snapshot.CapturedAtUtc
                Dim notes As New List(Of String)
                ' A failed saved-query attempt is the most specific lead: it comes first.
                If discoveryFailure.Length > 0 Then notes.Add(discoveryFailure)
                If unsupported.Count > 0 Then
                    notes.Add("Provider does not support: " & String.Join(", ", unsupported))
                End If
                If snapshot.Objects.Count = 0 Then
                    notes.Add("Provider metadata returned no tables or views. Use get_schema_discovery_settings and test_schema_discovery_query to set up a catalog SELECT for this database.")
                End If
                ' The notes are joined with spaces, giving an empty string when there are none.
                ' For example, with no saved-query failure, unsupported views and some tables, the
                ' result is "Provider does not support: views".
                snapshot.MetadataWarnings = String.Join(" ", notes)
                Return snapshot
            End Using
        End Function

    End Class

    Friend NotInheritable Class ViewDraft
        Public cancellationToken As CancellationToken
        Public session As VdmMcpRuntimeConfiguration
        Public connectionId As String
        Public sql As String
        Public mqName As String
        Public service As VdmMcpApplicationService

        ''' <summary>
        ''' Checks cancellation, parses the SQL into queries, then hands them to the service's
        ''' CreateDraft with the remaining arguments left as Nothing.
        ''' </summary>
        Friend Function CreateDraft() As Object
            cancellationToken.ThrowIfCancellationRequested()
            Return service.CreateDraft(
                session, connectionId, VdmMcpViewQuery.Parse(connectionId, sql, mqName, False), Nothing, Nothing, Nothing)
        End Function
    End Class

    Friend NotInheritable Class ViewSave
        Public cancellationToken As CancellationToken
        Public connectionId As String
        Public sql As String
        Public mqName As String
        Public session As VdmMcpRuntimeConfiguration
        Public viewName As String
        Public service As VdmMcpApplicationService

        ''' <summary>
        ''' RequireQueries runs before the store is touched, so rejected queries write nothing. The
        ''' saved result is then passed through the session history, recorded as a "view" for this
        ''' connection.
        ''' </summary>
        Friend Function SaveView() As Object
            cancellationToken.ThrowIfCancellationRequested()
            Dim queries = VdmMcpViewQuery.Parse(connectionId, sql, mqName, False)
            service.RequireQueries(connectionId, queries)
            Return service.History(session).ObserveResult(
                VdmMcpQueryViewStore.Save(
                    session.ViewRoot, connectionId, sql, viewName,
                    session.ApplicationVersion,
                    cancellationToken, queries, Nothing),
                "view", connectionId, Nothing, Nothing, False, Nothing)
        End Function
    End Class

    Partial Friend NotInheritable Class awz
        Public pes As CancellationToken
        Public pet As VdmMcpRuntimeConfiguration
        Public peu As String
        Public pev As String
        Public pew As VdmMcpApplicationService

        ''' <summary>
        ''' Copies pes, pet, peu and pev from other; pew is not copied and stays Nothing. A Nothing
        ''' source leaves every field at its default.
        ''' </summary>
        Public Sub New(other As awz)
            If other IsNot Nothing Then
                pes = other.pes
                pet = other.pet
                peu = other.peu
                pev = other.pev
            End If
        End Sub
    End Class

End Class
