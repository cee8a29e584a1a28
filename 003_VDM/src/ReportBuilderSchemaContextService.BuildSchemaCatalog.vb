' Builds a schema catalog for one connection and returns Nothing when no usable connection is
' registered. A closed connection is reopened and looked up again before use. If the discovery
' text selects provider schema discovery, the catalog comes from the provider's column schema.
' Otherwise the discovery SQL runs through the connection object, its rows are mapped with a type
' adapter chosen for that connection, and index metadata is added. Both paths record a diagnostic
' with the table and field counts.
Imports BRATAREX.dmConnect
Imports BRATAREX.ConnectionKnowledgeService
Imports DevExpress.Utils.Menu

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    Private Shared Async Function BuildSchemaCatalogAsync(connectionString As String,
                                                          discoverySql As String,
                                                          progress As IProgress(Of KnowledgeSchemaRefreshProgress),
                                                          cancellationToken As Threading.CancellationToken) As Task(Of ReportBuilderSchemaCatalog)
        ' The token is checked only here and is not passed to any later call.
        cancellationToken.ThrowIfCancellationRequested()
        Dim schemaCatalog As ReportBuilderSchemaCatalog = Nothing

        Dim connectionSchema As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionString)
        If connectionSchema Is Nothing OrElse connectionSchema.DConnection Is Nothing Then
            Return Nothing
        End If

        ' Reopening can leave a different connection object registered, so the reference is
        ' fetched again and checked again.
        If GlobalVars.AppConnections.Closed(connectionString) Then
            GlobalVars.AppConnections.ReOpenConnection(connectionString)
            connectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionString)
            If connectionSchema Is Nothing OrElse connectionSchema.DConnection Is Nothing Then
                Return Nothing
            End If
        End If

        If IsProviderSchemaColumnsDiscovery(discoverySql) Then
            ' Both paths report step 1 of 18 first, with zero counts.
            ReportSchemaRefreshProgress(progress, 1, 18, "Running provider schema discovery", "Calling GetSchema(""Columns"").", 0, 0)
            schemaCatalog = LoadProviderSchemaColumnsCatalog(connectionString, connectionSchema, progress)
            SetCatalogDiagnostic(connectionString, $"Provider schema discovery result: catalog tables={If(schemaCatalog?.Tables?.Count, 0):N0}; catalog fields={If(schemaCatalog?.Tables?.Sum(Function(schemaTable) If(schemaTable?.Columns?.Count, 0)), 0):N0}.")
            Return schemaCatalog
        End If

        ' Result is shared connection state that the discovery run can change. A copy lets the
        ' Finally block put it back whether mapping succeeds or throws. If Result was Nothing,
        ' nothing is restored.
        Dim originalResultTable As DataTable = Nothing
        If connectionSchema.Result IsNot Nothing Then
            originalResultTable = connectionSchema.Result.Copy()
        End If

        Try

            ReportSchemaRefreshProgress(progress, 1, 18, "Running Discovery SQL", "", 0, 0)
            Dim passedTable As New DataTable()
            connectionSchema.FillDetail(passedTable, discoverySql)
            ' ResolveDiscoveryResultTable picks either the filled table or the connection's
            ' Result. The diagnostic below describes all three tables so the chosen source is
            ' visible.
            Dim resultTable As DataTable = ResolveDiscoveryResultTable(passedTable, connectionSchema.Result)
            ReportSchemaRefreshProgress(progress, 2, 18, "Mapping schema rows", DescribeDataTable(resultTable), 0, 0)
            Dim adapter As IReportBuilderTypeProviderAdapter = ReportBuilderTypeProviderAdapterRegistry.Resolve(connectionSchema)
            schemaCatalog = MapCatalog(connectionString, resultTable, adapter, progress, "discovery_sql")
            EnrichCatalogIndexMetadata(connectionSchema, schemaCatalog, adapter)
            SetCatalogDiagnostic(connectionString, $"Discovery SQL result: passed table {DescribeDataTable(passedTable)}; connection result {DescribeDataTable(connectionSchema.Result)}; mapped table {DescribeDataTable(resultTable)}; catalog tables={If(schemaCatalog?.Tables?.Count, 0):N0}; catalog fields={If(schemaCatalog?.Tables?.Sum(Function(schemaTable) If(schemaTable?.Columns?.Count, 0)), 0):N0}.")
            Return schemaCatalog
        Catch exception As Exception
            ' The failure is recorded, then rethrown unchanged to the caller.
            SetCatalogDiagnostic(connectionString, $"Discovery SQL failed: {exception.GetType().Name}: {exception.Message}")
            Throw
        Finally
            If originalResultTable IsNot Nothing Then
                connectionSchema.Result = originalResultTable
            End If
        End Try
    End Function

End Class
