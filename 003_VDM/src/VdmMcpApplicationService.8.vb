Option Compare Text
Imports System.Data.Common
Imports System.Threading
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools, IVdmMcpEmailProfileTools,
        IVdmMcpSavedCalendarTools, IVdmMcpArtifactHistoryTools, IVdmMcpQueryFeedbackTools,
        IVdmMcpQuaneVoTools

    Partial Friend NotInheritable Class awq
        ''' <summary>
        ''' Executes one query and, when feedback capture is enabled, offers
        ''' the successful result for query feedback.
        ''' </summary>
        Friend Async Function pci() As Task(Of Object)
            Try
                ' The slot is taken before the inner Try, so Release runs only after a slot was
                ' actually acquired. A wait that is cancelled skips the Release but still disposes
                ' pca.
                Await pcb.querySlots.WaitAsync(pbi).ConfigureAwait(False)
                Try
                    pbi.ThrowIfCancellationRequested()
                    pbh.Invoke()
                    Using connection = pbj.Invoke()
                        Dim qfEvidence As VdmMcpQueryFeedback.Evidence = Nothing
                        If pbk Then
                            Try
                                Dim kind = VdmMcpQueryFeedback.ProviderKind(connection)
                                Dim context = pbl.CaptureQueryFeedbackContext(
                                    pbd, kind, pbh, pbi, pcb.schemas.QueryFeedbackSchema(pbd))
                                qfEvidence = New VdmMcpQueryFeedback.Evidence With {
                                    .Sql = pbm.Trim(),
                                    .Provider = kind,
                                    .Target = VdmMcpQueryFeedback.SourceTarget(connection),
                                    .Revision = context.Item1,
                                    .Fingerprint = context.Item2,
                                    .Lineage = pbn,
                                    .Slot = pbo,
                                    .Selected = Array.Empty(Of KnowledgeRetrievalOutcomeRecord)()
                                }
                                ' Only parameters that the SQL actually references are kept,
                                ' matched by name ignoring case. An empty reference set yields an
                                ' empty array.
                                If pbp IsNot Nothing Then
                                    Dim referenced =
                                        New HashSet(Of String)(
                                            VdmMcpParameterService.References(pbm),
                                            StringComparer.OrdinalIgnoreCase)
                                    qfEvidence.Parameters =
                                        pbp.Where(Function(p) referenced.Contains(p.Name)).
                                            Select(Function(p) New VdmMcpViewParameter With {
                                                .Name = p.Name, .DataType = p.DataType,
                                                .Required = p.Required, .IsList = p.IsList,
                                                .ListParentheses = p.ListParentheses
                                            }).ToArray()
                                End If
                                pbq.Link(
                                    qfEvidence, pbd, pbe.Version,
                                    pbr, pbs, pbt)
                            Catch ex As Exception When Not pbu AndAlso Not TypeOf ex Is OperationCanceledException
                                qfEvidence = Nothing
                            End Try
                        End If

                        Dim data As Object
                        Try
                            data = Await VdmMcpQueryExecutor.ExecuteAsync(
                            connection, pbd, pbm, pbv, pbw, pbe,
                            pbh, pbi, pbx.Values, pby, New VdmMcpDiagnosticStore(pbg.DiagnosticDirectory),
                            pbz).ConfigureAwait(False)
                        Catch ex As DbException When qfEvidence IsNot Nothing AndAlso Not pbi.IsCancellationRequested
                            pbh.Invoke()
                            SyncLock pcb.syncRoot
                                ' The repair is attached only if the feedback object is still the
                                ' service's current one. A replaced session's feedback object gets
                                ' nothing.
                                If pbq Is pcb.queryFeedback Then
                                    pbq.AttachRepair(pbd, pbe.Version, qfEvidence, ex)
                                End If
                            End SyncLock
                            Throw
                        End Try

                        If qfEvidence Is Nothing Then Return data
                        pbi.ThrowIfCancellationRequested()
                        pbh.Invoke()
                        Try
                            Try
                                ' Some providers do not report ServerVersion. In that case the
                                ' evidence records an empty version instead of failing.
                                qfEvidence.Version = connection.ServerVersion
                            Catch ex As NotSupportedException
                                qfEvidence.Version = ""
                            End Try
                            SyncLock pcb.syncRoot
                                If pbq Is pcb.queryFeedback Then Return pbq.Offer(pbd, pbe.Version, qfEvidence, data)
                            End SyncLock
                            Return data
                        Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                            Return data
                        End Try
                    End Using
                Finally
                    pcb.querySlots.Release()
                End Try
            Finally
                pca.Dispose()
            End Try
        End Function

    End Class

    Friend NotInheritable Class awr
        Public pcj As VdmMcpViewParameter

        ''' <summary>
        ''' A Nothing source leaves pcj unset.
        ''' </summary>
        Public Sub New(other As awr)
            If other IsNot Nothing Then
                pcj = other.pcj
            End If
        End Sub

        Friend Function pck(known As VdmMcpViewParameter) As Boolean
            ' pcj must be set before this is called. Names match ignoring case.
            Return String.Equals(known.Name, pcj.Name, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class aws
        Public pcl As HashSet(Of String)

        Public Sub New(other As aws)
            If other IsNot Nothing Then
                pcl = other.pcl
            End If
        End Sub

        Friend Function pcm(p As VdmMcpViewParameter) As Boolean
            ' Matching uses pcl's own comparer. pcl must be set before this is called.
            Return pcl.Contains(p.Name)
        End Function
    End Class

    Friend NotInheritable Class awt
        Public pcn As CancellationToken
        Public pco As String
        Public pcp As VdmMcpExecutionApproval
        Public pcq As VdmMcpRuntimeConfiguration
        Public pcr As VdmMcpQueryFeedback
        Public pcs As VdmMcpQueryFeedback.Ballot
        Public pcu As Action
        Public pcv As VdmMcpQueryFeedback.Evidence
        Public pcw As String
        Public pcx As VdmMcpKnowledgeService
        Public pcy As String
        Public pcz As VdmMcpApplicationService
        Public pda As Func(Of VdmMcpConnectionSnapshot)

        Friend Sub pdb()
            pcn.ThrowIfCancellationRequested()
            ' Confirm the execution approval still holds and the session has not changed.
            pcz.schemas.VerifyExecutionApproval(pco, pcp)
            SyncLock pcz.syncRoot
                ' Reference comparison means that a configuration or feedback instance that was
                ' replaced fails the check, even if its contents are equal.
                If Not ReferenceEquals(pcz.configuration, pcq) OrElse
                    Not ReferenceEquals(pcz.queryFeedback, pcr) Then
                    Throw New McpException(
                        "The MCP feedback grant or session changed.")
                End If
            End SyncLock
        End Sub

        Friend Function pdc() As Object
            ' Locking on the ballot serializes concurrent votes on the same query result, so only
            ' one save can happen per ballot.
            SyncLock pcs
                pcu()
                Using connection = pcq.ConnectionFactories(pco).Invoke()
                    ' The vote is refused if the connection now points somewhere other than the
                    ' target recorded when the query ran.
                    If VdmMcpQueryFeedback.SourceTarget(connection) <> pcv.Target Then
                        Throw New McpException(
                            "This connection changed after execution.")
                    End If
                End Using
                ' Repeating the same vote is idempotent and returns the earlier save. A different
                ' choice on the same result is rejected.
                If pcs.Choice IsNot Nothing Then
                    If pcs.Choice <> pcw Then
                        Throw New McpException(
                            "This query result already has a different vote.")
                    End If
                    If pcs.Saved Is Nothing Then
                        Throw New McpException(
                            "The previous vote was not confirmed. Inspect the connection Knowledge before continuing.")
                    End If
                    Return pcs.Saved
                End If

                ' Choice is recorded before the save. If SaveQueryFeedback throws, Choice stays
                ' set while Saved stays Nothing, and every later vote on this result is refused
                ' until the Knowledge is inspected.
                pcs.Choice = pcw
                If pda Is Nothing Then
                    pda = Function() pcz.schemas.QueryFeedbackSchema(pco)
                End If
                pcs.Saved = pcx.SaveQueryFeedback(
                        pco, pcw, pcv.Sql,
                        If(Not String.IsNullOrWhiteSpace(pcv.Request),
                           pcv.Request, pcy?.Trim()),
                        pcs.Columns, pcs.Rows, pcv.Provider, pcv.Version,
                        pcv.Fingerprint, pcv.Revision, pcv.Selected,
                        pcv.Repair, pcu, pcn, pcv.Parameters,
                        pda)
                Return pcs.Saved
            End SyncLock
        End Function

    End Class

    Friend NotInheritable Class awu
        Public pde As CancellationToken
        Public pdg As VdmMcpRuntimeConfiguration
        Public pdh As String
        Public pdi As Long
        Public pdj As Action
        Public pdk As VdmMcpSchemaRefreshProgress
        Public pdl As VdmMcpApplicationService
        Public pdm As Action

        Friend Sub pdn()
            pde.ThrowIfCancellationRequested()
            ' pdi is the approval value captured when the refresh started. Any change to it, or a
            ' swapped configuration, aborts the refresh.
            If Not ReferenceEquals(Volatile.Read(pdl.configuration), pdg) OrElse
               pdl.schemas.RequireApproval(pdh) <> pdi Then
                Throw New McpException("MCP sharing changed during schema refresh.")
            End If
        End Sub
    End Class

    Friend NotInheritable Class awv
        Public pdp As Boolean
        Public pdq As VdmMcpConnectionSnapshot
        Public pdr As VdmMcpApplicationService.awu

        Friend Sub pds()
            pdr.pdj()
            ' Nothing is written when pdp is False, although pdj still runs.
            If pdp Then
                pdr.pdk.Stage(4, "Saving the MCP schema catalog")
                ' The stage 5 callback is created once and reused. Saving reports stage 4 first
                ' and then stage 5 through this callback.
                If pdr.pdm Is Nothing Then
                    pdr.pdm = Sub()
                                  pdr.pdj()
                                  pdr.pdk.Stage(5, "Verifying the saved MCP schema catalog")
                              End Sub
                End If
                VdmMcpSchemaCache.Save(
                        pdr.pdg.KnowledgeRoot, pdq,
                        pdr.pdm)
            End If
        End Sub
    End Class

    Friend NotInheritable Class aww
        Public pdt As CancellationToken
        Public pdu As VdmMcpSchemaRefreshProgress
        Public pdv As String
        Public pdw As VdmMcpKnowledgeService
        Public pdx As Func(Of DbConnection)
        Public pdy As VdmMcpApplicationService
        Public pdz As Action

        Friend Sub peb()
            pdy.schemas.AuthorizeExecution(pdv)
        End Sub

        Friend Async Function pea() As Task(Of VdmMcpConnectionSnapshot)
            pdt.ThrowIfCancellationRequested()
            pdu.Stage(1, "Running provider discovery for " & pdv)
            Dim discovery = pdw.ReadDiscoverySettingsDetail(pdv)
            Using connectionToDispose = pdx()
                Await connectionToDispose.OpenAsync(pdt).ConfigureAwait(False)
                pdt.ThrowIfCancellationRequested()
                Dim discoveryFailure = ""
                ' The authorization delegate is created once and cached for reuse across calls.
                If pdz Is Nothing Then
                    pdz = AddressOf peb
                End If
                Dim discovered = VdmMcpSchemaDiscovery.Discover(
                    pdv, connectionToDispose,
                    (discovery.Schema, discovery.Joins), pdz,
                    pdt, pdu, discoveryFailure,
                    If(discovery.Source = "mcp_override", "saved MCP", "saved Beltalor Knowledge"))
                ' Discover returns Nothing when it falls back. In that case discoveryFailure may
                ' describe the saved query that failed, and generic provider metadata is read
                ' next.
                If discovered IsNot Nothing Then Return discovered
                pdu.Stage(2, "Reading provider table, view and column metadata")
                Dim tables As DataTable
                Try
                    ' Without tables there is no snapshot, so this failure is fatal, while views
                    ' and columns below are optional.
                    tables = connectionToDispose.GetSchema("Tables")
                Catch ex As Exception When TypeOf ex Is DbException OrElse TypeOf ex Is NotSupportedException OrElse
                    TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                    ' Cancellation takes priority over reporting a schema error.
                    pdt.ThrowIfCancellationRequested()
                    Throw New McpException(
                        "Schema discovery failed for " & pdv & ". " &
                        If(discoveryFailure.Length > 0,
                           discoveryFailure.Replace(
                               " MCP used the provider's generic metadata instead, so field descriptions, keys and joins may be incomplete. To improve discovery, use get_schema_discovery_settings, test_schema_discovery_query and, with the user's approval, save_schema_discovery_query.",
                               "") & " ",
                           "VDM has no built-in discovery query for this provider. ") &
                        "The provider's generic metadata also failed (" & VdmMcpSchemaDiscovery.DescribeFailure(ex) &
                        "). The previous MCP snapshot was retained. Next: call get_schema_discovery_settings to see the provider and column contract, explore the database's own catalog with execute_query, check a catalog SELECT with test_schema_discovery_query, and save it with save_schema_discovery_query only after the user approves. Then run refresh_schema again.")
                End Try
                Dim views As DataTable = Nothing
                Dim columns As DataTable = Nothing
                Dim unsupported As New List(Of String)
                Try
                    views = connectionToDispose.GetSchema("Views")
                Catch ex As NotSupportedException
                    ' Missing views or columns only add a warning. Exceptions of other types still
                    ' propagate.
                    unsupported.Add("views")
                Catch ex As ArgumentException
                    unsupported.Add("views")
                End Try
                pdt.ThrowIfCancellationRequested()
                Try
                    columns = connectionToDispose.GetSchema("Columns")
                Catch ex As NotSupportedException
                    unsupported.Add("columns")
                Catch ex As ArgumentException
                    unsupported.Add("columns")
                End Try
                pdt.ThrowIfCancellationRequested()
                Dim snapshot = VdmMcpSchemaMapper.FromCachedMetadata(
                    pdv, tables, views, columns)
                pdu.Stage(3, "Capturing the current provider schema")
                snapshot.Source = "live_provider_schema"
                snapshot.ProviderType = connectionToDispose.GetType().FullName
                snapshot.StateAtCapture = "open_for_schema_request"
                ' A live capture counts as refreshed at the moment it was captured.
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
                ' Notes are joined with spaces. With no notes, the warning is an empty string.
                snapshot.MetadataWarnings = String.Join(" ", notes)
                Return snapshot
            End Using
        End Function

    End Class

    Friend NotInheritable Class awx
        Public pec As CancellationToken
        Public ped As VdmMcpRuntimeConfiguration
        Public pee As String
        Public pef As String
        Public peg As String
        Public peh As VdmMcpApplicationService

        Friend Function pei() As Object
            pec.ThrowIfCancellationRequested()
            Return peh.CreateDraft(
                ped, pee, VdmMcpViewQuery.Parse(pee, pef, peg, False), Nothing, Nothing, Nothing)
        End Function
    End Class

    Friend NotInheritable Class awy
        Public pej As CancellationToken
        Public pek As String
        Public pel As String
        Public pem As String
        Public peo As VdmMcpRuntimeConfiguration
        Public pep As String
        Public peq As VdmMcpApplicationService

        Friend Function per() As Object
            pej.ThrowIfCancellationRequested()
            Dim queries = VdmMcpViewQuery.Parse(pek, pel, pem, False)
            ' Queries are validated before saving, so an invalid set is never written to the view
            ' store.
            peq.RequireQueries(pek, queries)
            Return peq.History(peo).ObserveResult(
                VdmMcpQueryViewStore.Save(
                    peo.ViewRoot, pek, pel, pep,
                    peo.ApplicationVersion,
                    pej, queries, Nothing),
                "view", pek, Nothing, Nothing, False, Nothing)
        End Function
    End Class

    Partial Friend NotInheritable Class awz
        Public pes As CancellationToken
        Public pet As VdmMcpRuntimeConfiguration
        Public peu As String
        Public pev As String
        Public pew As VdmMcpApplicationService

        Public Sub New(other As awz)
            ' Every field except pew is copied. A Nothing source leaves all fields at their
            ' defaults.
            If other IsNot Nothing Then
                pes = other.pes
                pet = other.pet
                peu = other.peu
                pev = other.pev
            End If
        End Sub
    End Class

End Class
