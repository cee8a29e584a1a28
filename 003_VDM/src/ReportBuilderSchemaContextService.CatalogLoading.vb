' Builds and caches one schema catalog per connection name, and picks the catalog tables and
' columns that a report-builder working context forces into a selection. BuildCatalogLoadAsync
' first returns an unexpired cached catalog. Otherwise it tries provider GetSchema column rows,
' then the connection's discovery SQL through a shared single-flight load, and last provider
' metadata that is serialized and read back. Non-empty results are cached for 15 minutes in shared
' per-connection caches keyed by NormalizeCacheText. Failures are recorded as per-connection
' diagnostic text that GetLastCatalogDiagnostic returns.
Imports System.Collections.Concurrent
Imports System.Data
Imports System.Threading

Partial Friend NotInheritable Class ReportBuilderSchemaContextService
    ''' <summary>
    ''' Discovery SQL that contains this text anywhere, in any letter case, makes
    ''' BuildCatalogLoadAsync read columns through provider metadata instead of running the SQL.
    ''' </summary>
    Private Const ProviderSchemaColumnsDiscoveryMarker As String = "__VDM_PROVIDER_SCHEMA_COLUMNS__"

    ''' <summary>
    ''' Gathers table keys from four sources into one case-insensitive set: active schema mappings,
    ''' active table scope, optionally the prior schema result set, and the tables of the current
    ''' query. The first two count only when the active state lists mapping or table keys. The
    ''' current query's tables are added with no active-state filter. Keys that ResolveCatalogTable
    ''' cannot find in the catalog are dropped.
    ''' </summary>
    Private Shared Function SelectWorkingContextForcedTableMatches(
        catalog As ReportBuilderSchemaCatalog,
        workingContext As ReportBuilderWorkingContext,
        includePriorSchemaResultSet As Boolean,
        activeSchemaState As ActiveWorkingSchemaStateSelection) As List(Of ReportBuilderSchemaTableMetadata)

        Dim tables As New List(Of ReportBuilderSchemaTableMetadata)
        ' Bad input gives an empty list, never Nothing, so callers can enumerate the result
        ' directly.
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse workingContext Is Nothing Then Return tables

        ' Case-insensitive, so "dbo.Sales" and "DBO.SALES" count as one key and resolve once.
        Dim tableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If activeSchemaState IsNot Nothing AndAlso activeSchemaState.MappingKeys.Count > 0 AndAlso workingContext.ResolvedSchemaMappings IsNot Nothing Then
            For Each mapping In workingContext.ResolvedSchemaMappings
                If Not IsActiveSchemaMapping(mapping) Then Continue For
                If mapping Is Nothing OrElse String.IsNullOrWhiteSpace(mapping.TableKey) Then Continue For
                ' A mapping counts only when its BuildSchemaMappingKey value is among the active
                ' state's mapping keys. Otherwise it belongs to context that is no longer active.
                If Not activeSchemaState.MappingKeys.Contains(BuildSchemaMappingKey(mapping)) Then Continue For
                tableKeys.Add(mapping.TableKey)
            Next
        End If

        If activeSchemaState IsNot Nothing AndAlso activeSchemaState.TableKeys.Count > 0 AndAlso workingContext.ResolvedTableScope IsNot Nothing Then
            For Each tableScope In workingContext.ResolvedTableScope
                If Not IsActiveTableScope(tableScope) Then Continue For
                If tableScope Is Nothing OrElse String.IsNullOrWhiteSpace(tableScope.TableKey) Then Continue For
                If Not activeSchemaState.TableKeys.Contains(tableScope.TableKey) Then Continue For
                tableKeys.Add(tableScope.TableKey)
            Next
        End If

        If includePriorSchemaResultSet AndAlso workingContext.LastSchemaResultSet IsNot Nothing AndAlso workingContext.LastSchemaResultSet.Columns IsNot Nothing Then
            For Each item In workingContext.LastSchemaResultSet.Columns
                If Not IsActiveSchemaResultColumn(workingContext, item) Then Continue For
                If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.TableKey) Then Continue For
                tableKeys.Add(item.TableKey)
            Next
        End If

        ' Tables already in the current SQL are always forced, even when the active schema state
        ' is Nothing or empty.
        If workingContext.CurrentSqlState IsNot Nothing AndAlso workingContext.CurrentSqlState.CurrentQueryTables IsNot Nothing Then
            For Each tableKey In workingContext.CurrentSqlState.CurrentQueryTables
                If String.IsNullOrWhiteSpace(tableKey) Then Continue For
                tableKeys.Add(tableKey)
            Next
        End If

        For Each tableKey In tableKeys
            Dim matchedTable = ResolveCatalogTable(catalog, tableKey)
            If matchedTable Is Nothing Then Continue For
            tables.Add(matchedTable)
        Next

        ' Several gathered keys can resolve to the same catalog table. Grouping by the catalog key
        ' keeps the first of them, so each table appears once.
        Return tables _
            .GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .ToList()
    End Function

    ''' <summary>
    ''' Turns active schema mappings and, when requested, prior result-set columns into column
    ''' decisions. Each decision has a confidence of at least 95, so forced columns outrank weaker
    ''' matches. A column must exist in the resolved catalog table, and the catalog's spelling of
    ''' the name is used. Duplicates are reduced to one decision per table and column.
    ''' </summary>
    Private Shared Function SelectWorkingContextForcedColumnMatches(
        catalog As ReportBuilderSchemaCatalog,
        workingContext As ReportBuilderWorkingContext,
        includePriorSchemaResultSet As Boolean,
        activeSchemaState As ActiveWorkingSchemaStateSelection) As List(Of SchemaSelectionDecision)

        Dim decisions As New List(Of SchemaSelectionDecision)
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse workingContext Is Nothing Then Return decisions

        If activeSchemaState IsNot Nothing AndAlso activeSchemaState.MappingKeys.Count > 0 Then
            ' A missing mapping list is treated as empty rather than skipping the block with a
            ' separate check.
            For Each mapping In If(workingContext.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping))
                If Not IsActiveSchemaMapping(mapping) Then Continue For
                If mapping Is Nothing OrElse String.IsNullOrWhiteSpace(mapping.TableKey) OrElse String.IsNullOrWhiteSpace(mapping.ColumnName) Then Continue For
                If Not activeSchemaState.MappingKeys.Contains(BuildSchemaMappingKey(mapping)) Then Continue For
                Dim matchedTable = ResolveCatalogTable(catalog, mapping.TableKey)
                If matchedTable Is Nothing OrElse matchedTable.Columns Is Nothing Then Continue For
                ' The comparison goes through SameText, so the decision keeps the catalog's casing
                ' of the column name even when the mapping spelled it differently.
                Dim matchedColumn = matchedTable.Columns.FirstOrDefault(Function(column) SameText(column.Name, mapping.ColumnName))
                If matchedColumn Is Nothing Then Continue For
                decisions.Add(New SchemaSelectionDecision With {
                    .TableKey = matchedTable.Key,
                    .ColumnName = matchedColumn.Name,
                    .MatchedTokens = New List(Of String) From {If(mapping.UserLabel, matchedColumn.Name)},
                    .Reason = "working_context_schema_mapping",
                    .Confidence = Math.Max(95, mapping.Confidence),
                    .SourcePhrase = If(mapping.UserLabel, "")
                })
            Next
        End If

        ' Prior result-set columns are reused only when the caller asks for them, and only those
        ' that IsActiveSchemaResultColumn accepts.
        If includePriorSchemaResultSet AndAlso workingContext.LastSchemaResultSet IsNot Nothing AndAlso workingContext.LastSchemaResultSet.Columns IsNot Nothing Then
            For Each item In workingContext.LastSchemaResultSet.Columns
                If Not IsActiveSchemaResultColumn(workingContext, item) Then Continue For
                If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.TableKey) OrElse String.IsNullOrWhiteSpace(item.ColumnName) Then Continue For
                Dim matchedTable = ResolveCatalogTable(catalog, item.TableKey)
                If matchedTable Is Nothing OrElse matchedTable.Columns Is Nothing Then Continue For
                Dim matchedColumn = matchedTable.Columns.FirstOrDefault(Function(column) SameText(column.Name, item.ColumnName))
                If matchedColumn Is Nothing Then Continue For
                decisions.Add(New SchemaSelectionDecision With {
                    .TableKey = matchedTable.Key,
                    .ColumnName = matchedColumn.Name,
                    .MatchedTokens = New List(Of String) From {If(item.MatchedTerm, item.ColumnName)},
                    .Reason = "last_schema_result_set",
                    .Confidence = Math.Max(95, item.Confidence),
                    .SourcePhrase = If(workingContext.LastSchemaResultSet.SearchBasis, "")
                })
            Next
        End If

        ' Groups by "table|column" without regard to case and keeps the highest confidence. For
        ' example, a mapping giving (Sales, Amount, 95) and a result column giving (sales, amount,
        ' 97) leave only the 97 decision. On a tie the stable sort keeps the earlier one, so
        ' mapping decisions win.
        Return decisions _
            .GroupBy(Function(item) $"{item.TableKey}|{item.ColumnName}", StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.OrderByDescending(Function(item) item.Confidence).First()) _
            .ToList()
    End Function

    ''' <summary>
    ''' Public entry point that returns only the catalog part of the load result.
    ''' </summary>
    Friend Async Function BuildCatalogAsync(
        connectionName As String,
        cancellationToken As CancellationToken,
        Optional forceRefresh As Boolean = False,
        Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As Task(Of ReportBuilderSchemaCatalog)

        Return (Await BuildCatalogLoadAsync(connectionName, cancellationToken, forceRefresh, progress)).Catalog
    End Function

    ''' <summary>
    ''' Looks up the text under the same normalized key that SetCatalogDiagnostic uses. An empty
    ''' string means no failure is recorded, and it is also returned for a stored Nothing.
    ''' </summary>
    Friend Shared Function GetLastCatalogDiagnostic(connectionName As String) As String
        Dim diagnostic As String = Nothing
        If CatalogDiagnostics.TryGetValue(NormalizeCacheText(connectionName), diagnostic) Then
            Return If(diagnostic, "")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Loads a catalog in this order: cache, provider column metadata, non-marker discovery SQL,
    ''' then provider metadata serialized and read back. Only catalogs with at least one table are
    ''' cached, so an empty result is retried on the next call. Cancellation from the caller's token
    ''' propagates. Any other exception becomes a diagnostic, and the function returns Nothing.
    ''' </summary>
    Private Async Function BuildCatalogLoadAsync(
        connectionName As String,
        cancellationToken As CancellationToken,
        Optional forceRefresh As Boolean = False,
        Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As Task(Of CatalogLoadResult)

        Dim cacheKey As String = NormalizeCacheText(connectionName)
        Dim cached As CachedCatalogEntry = Nothing
        If Not forceRefresh AndAlso CatalogCache.TryGetValue(cacheKey, cached) Then
            If cached IsNot Nothing AndAlso cached.ExpiresAtUtc > DateTime.UtcNow Then
                ' A cached catalog may still carry a blank or generic provider kind. Resolution is
                ' retried on each hit.
                ApplyResolvedProviderInfo(connectionName, cached.Catalog)
                Return New CatalogLoadResult(cached.Catalog, False)
            End If

            ' An expired or null entry is removed so it cannot be served again.
            CatalogCache.TryRemove(cacheKey, Nothing)
        End If

        If forceRefresh Then
            ' Drops cached catalogs and in-flight loads for this connection's key prefix before
            ' rebuilding.
            InvalidateCatalogCache(connectionName)
        End If

        Dim catalogText As String = ""
        Dim discoverySql = ""
        Try
            ' The discovery SQL is fetched up front but is consulted only if the provider-column
            ' path yields no tables.
            discoverySql = ReportBuilderSchemaDiscoverySqlProvider.GetDiscoverySql(connectionName)
            Dim providerSchemaColumnsCatalog = LoadProviderSchemaColumnsCatalog(connectionName, GetConnectionFromName(connectionName), progress)
            If providerSchemaColumnsCatalog IsNot Nothing AndAlso providerSchemaColumnsCatalog.Tables IsNot Nothing AndAlso providerSchemaColumnsCatalog.Tables.Count > 0 Then
                CatalogDiagnostics.TryRemove(cacheKey, Nothing)
                ' A blank connection name normalizes to an empty key. Catalogs built for it are
                ' returned but never cached.
                If cacheKey.Length > 0 Then
                    CatalogCache(cacheKey) = New CachedCatalogEntry() With {
                        .Catalog = providerSchemaColumnsCatalog,
                        .ExpiresAtUtc = DateTime.UtcNow.AddMinutes(15)
                    }
                End If
                Return New CatalogLoadResult(providerSchemaColumnsCatalog, False)
            End If

            ' Plain discovery SQL goes through the single-flight loader. The old diagnostic is
            ' cleared first, so it no longer reports an earlier failure.
            If Not IsProviderSchemaColumnsDiscovery(discoverySql) Then
                CatalogDiagnostics.TryRemove(cacheKey, Nothing)
                Dim catalog = Await LoadCatalogAsync(connectionName, discoverySql, cancellationToken, progress)
                If catalog IsNot Nothing AndAlso catalog.Tables IsNot Nothing AndAlso catalog.Tables.Count > 0 AndAlso cacheKey.Length > 0 Then
                    CatalogCache(cacheKey) = New CachedCatalogEntry() With {
                        .Catalog = catalog,
                        .ExpiresAtUtc = DateTime.UtcNow.AddMinutes(15)
                    }
                End If
                Return New CatalogLoadResult(catalog, False)
            End If

            ' Marker path: the metadata service supplies the schema, and the progress steps report
            ' 1, 2 and 3 of 20 as it advances.
            Dim providerCatalog = ReportBuilderProviderMetadataService.GetSchema(connectionName)
            ApplyResolvedProviderInfo(connectionName, providerCatalog)
            Dim rowCount = If(providerCatalog Is Nothing OrElse providerCatalog.Tables Is Nothing, 0, providerCatalog.Tables.Count)
            ' The detail text uses singular or plural: 1 table gives "1 table", and 12 gives "12
            ' tables".
            ReportSchemaRefreshProgress(progress, 1, 20, "Provider schema enrichment", String.Format("{0:N0} table{1}", rowCount, If(rowCount = 1, "", "s")), 0, 0)
            catalogText = ReportBuilderSchemaSerializationService.Serialize(providerCatalog)
            ReportSchemaRefreshProgress(progress, 2, 20, "Provider schema serialized", "Applying discovery filters", 0, 0)

            ' The serialized text is read back through DeserializeCatalogForSchemaContext on the
            ' thread pool, and its load result is returned unchanged. The token only stops the
            ' work from starting.
            Dim load = Await Task.Run(Function() DeserializeCatalogForSchemaContext(catalogText, connectionName), cancellationToken)
            ReportSchemaRefreshProgress(progress, 3, 20, "Catalog loaded", "Caching discovery catalog", 0, 0)
            ApplyResolvedProviderInfo(connectionName, load.Catalog)
            CatalogDiagnostics.TryRemove(cacheKey, Nothing)
            If load.Catalog IsNot Nothing AndAlso load.Catalog.Tables IsNot Nothing AndAlso load.Catalog.Tables.Count > 0 AndAlso cacheKey.Length > 0 Then
                CatalogCache(cacheKey) = New CachedCatalogEntry() With {
                    .Catalog = load.Catalog,
                    .ExpiresAtUtc = DateTime.UtcNow.AddMinutes(15)
                }
            End If

            Return load
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            Throw
        Catch ex As Exception
            SetCatalogDiagnostic(connectionName, $"Schema discovery failed: {If(ex Is Nothing, "unknown error", ex.Message)}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills in the provider kind and name only when the catalog's kind is blank or "generic-sql",
    ''' so a specific kind already set is never overwritten. The provider name falls back to the
    ''' kind. Any exception from resolution is swallowed and leaves the catalog unchanged.
    ''' </summary>
    Private Shared Sub ApplyResolvedProviderInfo(connectionName As String, catalog As ReportBuilderSchemaCatalog)
        If catalog Is Nothing Then Return
        If Not String.IsNullOrWhiteSpace(catalog.ProviderKind) AndAlso Not String.Equals(catalog.ProviderKind, "generic-sql", StringComparison.OrdinalIgnoreCase) Then Return

        Try
            Dim providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
            If providerInfo Is Nothing OrElse String.IsNullOrWhiteSpace(providerInfo.ProviderKind) Then Return
            catalog.ProviderKind = providerInfo.ProviderKind
            catalog.ProviderName = If(String.IsNullOrWhiteSpace(providerInfo.ProviderName), providerInfo.ProviderKind, providerInfo.ProviderName)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A blank normalized name clears the whole catalog cache and every in-flight load. Otherwise,
    ''' every key that starts with the normalized name is removed, so invalidating "Sales" also
    ''' removes "SalesArchive".
    ''' </summary>
    Friend Shared Sub InvalidateCatalogCache(connectionName As String)
        Dim cacheKey = NormalizeCacheText(connectionName)
        If String.IsNullOrWhiteSpace(cacheKey) Then
            CatalogCache.Clear()
            CatalogLoads.Clear()
            Return
        End If

        ' The matching keys are copied to a list before removal, so entries are not removed while
        ' the key collection is being enumerated.
        For Each key In CatalogCache.Keys.Where(Function(value) value.StartsWith(cacheKey)).ToList()
            Dim removedEntry As CachedCatalogEntry = Nothing
            CatalogCache.TryRemove(key, removedEntry)
        Next

        ' Removing the in-flight load makes the next request start a fresh one. Callers already
        ' awaiting the old task still receive its result.
        For Each key In CatalogLoads.Keys.Where(Function(value) value.StartsWith(cacheKey)).ToList()
            Dim load As Lazy(Of Task(Of ReportBuilderSchemaCatalog)) = Nothing
            CatalogLoads.TryRemove(key, load)
        Next
    End Sub

    ''' <summary>
    ''' Concurrent calls for one normalized key share a single LoadCatalogSingleFlightAsync task.
    ''' The Lazy wrapper means only one factory result is ever started, even if GetOrAdd races. The
    ''' shared task uses the first caller's SQL, token and progress.
    ''' </summary>
    Private Shared Async Function LoadCatalogAsync(
        connectionName As String,
        discoverySql As String,
        cancellationToken As CancellationToken,
        Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As Task(Of ReportBuilderSchemaCatalog)

        Dim cacheKey = NormalizeCacheText(connectionName)
        Dim load = CatalogLoads.GetOrAdd(cacheKey, Function(key) New Lazy(Of Task(Of ReportBuilderSchemaCatalog))(
            Function()
                Return LoadCatalogSingleFlightAsync(connectionName, discoverySql, cancellationToken, progress)
            End Function))

        Try
            Return Await load.Value
        Finally
            ' Removes the entry only while the key still maps to this same Lazy. A newer load
            ' started after invalidation is left alone, and a finished or failed load is not
            ' reused by later calls.
            DirectCast(CatalogLoads, ICollection(Of KeyValuePair(Of String, Lazy(Of Task(Of ReportBuilderSchemaCatalog))))).Remove(New KeyValuePair(Of String, Lazy(Of Task(Of ReportBuilderSchemaCatalog)))(cacheKey, load))
        End Try
    End Function

    ''' <summary>
    ''' A Nothing SQL string is treated as empty, so it never counts as the marker.
    ''' </summary>
    Friend Shared Function IsProviderSchemaColumnsDiscovery(discoverySql As String) As Boolean
        Return If(discoverySql, "").IndexOf(ProviderSchemaColumnsDiscoveryMarker, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Builds a catalog from provider GetSchema rows. Column rows are required: a copy of the
    ''' connection's cached rows is used, or rows are fetched with retries. If no rows can be had, a
    ''' diagnostic is recorded and Nothing is returned. Table and primary-key metadata are optional
    ''' and become Nothing on failure, in which case normalization falls back to defaults. Rows are
    ''' mapped with the "provider_schema" source tag, and index metadata is then added.
    ''' </summary>
    Friend Shared Function LoadProviderSchemaColumnsCatalog(connectionName As String, connection As ConnectionSchema, Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As ReportBuilderSchemaCatalog
        If connection Is Nothing OrElse connection.DConnection Is Nothing OrElse connection.DConnection.Connection Is Nothing Then Return Nothing

        Dim providerColumns As DataTable = Nothing
        Dim providerTables As DataTable = Nothing
        Dim providerPrimaryKeys As DataTable = Nothing

        providerColumns = CopyProviderSchemaTable(connection.SchemaColumns)
        If providerColumns Is Nothing Then
            Dim fetchError As Exception = Nothing
            providerColumns = FetchProviderSchemaColumns(connection, fetchError)
            If providerColumns Is Nothing Then
                Dim reason As String = If(fetchError Is Nothing, "The provider returned no column rows.", $"{fetchError.GetType().Name}: {fetchError.Message}")
                SetCatalogDiagnostic(connectionName, $"Provider schema discovery failed while fetching columns: {reason}")
                Return Nothing
            End If
        End If

        Try
            providerTables = CopyProviderSchemaTable(connection.SchemaTables)
            If providerTables Is Nothing Then
                ' A three-element array of Nothing values places no restriction on catalog, schema
                ' or table, so every table is returned.
                providerTables = connection.DConnection.Connection.GetSchema("Tables", New String(2) {})
            End If
        Catch
            providerTables = Nothing
        End Try
        Try
            ' A provider that lacks a "PrimaryKeys" collection throws here. The exception is
            ' caught, and every column is then marked as not a primary key.
            providerPrimaryKeys = connection.DConnection.Connection.GetSchema("PrimaryKeys", New String(2) {})
        Catch
            providerPrimaryKeys = Nothing
        End Try

        Dim normalizedColumns = NormalizeProviderSchemaColumns(providerColumns, providerTables, providerPrimaryKeys)
        ReportSchemaRefreshProgress(progress, 2, 18, "Mapping provider schema rows", DescribeDataTable(normalizedColumns), 0, 0)

        Dim adapter = ReportBuilderTypeProviderAdapterRegistry.Resolve(connection)
        Dim providerCatalog = MapCatalog(connectionName, normalizedColumns, adapter, progress, "provider_schema")
        EnrichCatalogIndexMetadata(connection, providerCatalog, adapter)
        Return providerCatalog
    End Function

    ''' <summary>
    ''' Tries GetSchema("Columns") up to 8 times with 500 ms pauses between tries, at most 3.5 s of
    ''' sleeping in total. An empty result counts as a miss but leaves fetchError unchanged, so
    ''' fetchError holds the last exception thrown, if any. On success the rows are stored on the
    ''' connection, so later builds can copy them instead of fetching again.
    ''' </summary>
    Private Shared Function FetchProviderSchemaColumns(connection As ConnectionSchema, ByRef fetchError As Exception) As DataTable
        fetchError = Nothing
        If connection Is Nothing OrElse connection.DConnection Is Nothing OrElse connection.DConnection.Connection Is Nothing Then Return Nothing

        For attempt = 1 To 8
            Try
                Dim providerColumns = connection.DConnection.Connection.GetSchema("Columns", New String(2) {})
                If providerColumns IsNot Nothing AndAlso providerColumns.Rows.Count > 0 Then
                    connection.SchemaColumns = providerColumns
                    Return providerColumns
                End If
            Catch ex As Exception
                fetchError = ex
            End Try

            If attempt < 8 Then Thread.Sleep(500)
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' An empty or columnless table gives Nothing, which makes the caller fetch fresh rows. If the
    ''' copy fails, the original table is returned and is shared with the caller.
    ''' </summary>
    Private Shared Function CopyProviderSchemaTable(table As DataTable) As DataTable
        If table Is Nothing OrElse table.Rows.Count = 0 OrElse table.Columns.Count = 0 Then Return Nothing
        Try
            Return table.Copy()
        Catch
            Return table
        End Try
    End Function

    ''' <summary>
    ''' Converts provider rows of any naming style into one fixed shape of twelve string columns for
    ''' MapCatalog. Each value is read under several candidate column names, because providers name
    ''' the same column differently, such as TABLE_SCHEMA, TABLE_SCHEM or OWNER. Rows without a
    ''' table or column name are skipped.
    ''' </summary>
    Private Shared Function NormalizeProviderSchemaColumns(providerColumns As DataTable, providerTables As DataTable, providerPrimaryKeys As DataTable) As DataTable
        Dim result As New DataTable
        result.Columns.Add("SchemaName")
        result.Columns.Add("TableName")
        result.Columns.Add("ObjectType")
        result.Columns.Add("ColumnName")
        result.Columns.Add("DataType")
        result.Columns.Add("TableDescription")
        result.Columns.Add("ColumnDescription")
        result.Columns.Add("IsPrimaryKey")
        result.Columns.Add("IsNullable")
        result.Columns.Add("MaxLength")
        result.Columns.Add("Precision")
        result.Columns.Add("Scale")

        ' With no column rows, the empty but fully shaped table is returned, so callers can still
        ' read its column names.
        If providerColumns Is Nothing OrElse providerColumns.Rows.Count = 0 Then Return result

        Dim tableMetadata = BuildProviderTableMetadata(providerTables)
        Dim primaryKeys = BuildProviderPrimaryKeyLookup(providerPrimaryKeys)

        For Each source As DataRow In providerColumns.Rows
            Dim schemaName = ReadRowValue(source, "SchemaName", "TableSchema", "TABLE_SCHEMA", "TABLE_SCHEM", "TABLE_OWNER", "OWNER")
            Dim tableName = ReadRowValue(source, "TableName", "TABLE_NAME", "ObjectName", "Table")
            Dim columnName = ReadRowValue(source, "ColumnName", "COLUMN_NAME", "FieldName", "Column")
            If String.IsNullOrWhiteSpace(tableName) OrElse String.IsNullOrWhiteSpace(columnName) Then Continue For

            Dim tableKey = BuildProviderTableKey(schemaName, tableName)
            Dim tableMeta As ProviderTableMetadata = Nothing
            tableMetadata.TryGetValue(tableKey, tableMeta)

            Dim row = result.NewRow()
            row("SchemaName") = schemaName
            row("TableName") = tableName
            ' A table missing from the tables metadata defaults to object type "TABLE".
            row("ObjectType") = If(String.IsNullOrWhiteSpace(tableMeta?.ObjectType), "TABLE", tableMeta.ObjectType)
            row("ColumnName") = columnName
            row("DataType") = ReadRowValue(source, "DataType", "DATA_TYPE_NAME", "TYPE_NAME", "DATA_TYPE", "SQL_DATA_TYPE", "ColumnType")
            ' With no description available, the table name is used as the table description.
            row("TableDescription") = If(String.IsNullOrWhiteSpace(tableMeta?.Description), tableName, tableMeta.Description)
            row("ColumnDescription") = ReadRowValue(source, "ColumnDescription", "COLUMN_DESCRIPTION", "REMARKS", "Description", "Notes")
            ' Primary-key status is stored as the strings "true" and "false" because every column
            ' in the result table is text.
            row("IsPrimaryKey") = If(primaryKeys.Contains(BuildProviderColumnKey(schemaName, tableName, columnName)), "true", "false")
            row("IsNullable") = NormalizeProviderNullable(ReadRowValue(source, "IsNullable", "NULLABLE", "Nullable", "AllowsNull"))
            ' The Replace call adds the spelling "COLUMNSIZE" as a further candidate.
            row("MaxLength") = ReadFirstPositiveIntegerValue(source, {"MaxLength", "Max Length", "COLUMN_SIZE", "COLUMN_SIZE".Replace("_", ""), "LENGTH", "CHAR_OCTET_LENGTH"})
            row("Precision") = ReadFirstPositiveIntegerValue(source, {"Precision", "PRECISION", "NUMERIC_PRECISION"})
            ' Scale accepts zero, which is a valid scale, while length and precision need a
            ' positive value.
            row("Scale") = ReadFirstNonNegativeIntegerValue(source, {"Scale", "SCALE", "NUMERIC_SCALE"})
            result.Rows.Add(row)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Indexes table type and description by BuildProviderTableKey without regard to case, so that
    ''' column rows can look them up. A later row with the same key replaces the earlier one. A
    ''' Nothing table gives an empty lookup.
    ''' </summary>
    Private Shared Function BuildProviderTableMetadata(providerTables As DataTable) As Dictionary(Of String, ProviderTableMetadata)
        Dim result As New Dictionary(Of String, ProviderTableMetadata)(StringComparer.OrdinalIgnoreCase)
        If providerTables Is Nothing Then Return result

        For Each row As DataRow In providerTables.Rows
            Dim schemaName = ReadRowValue(row, "SchemaName", "TableSchema", "TABLE_SCHEMA", "TABLE_SCHEM", "TABLE_OWNER", "OWNER")
            Dim tableName = ReadRowValue(row, "TableName", "TABLE_NAME", "ObjectName", "Table")
            If String.IsNullOrWhiteSpace(tableName) Then Continue For
            result(BuildProviderTableKey(schemaName, tableName)) = New ProviderTableMetadata With {
                .ObjectType = ReadRowValue(row, "ObjectType", "OBJECT_TYPE", "TABLE_TYPE", "TableType", "ObjectKind"),
                .Description = ReadRowValue(row, "TableDescription", "TABLE_DESCRIPTION", "REMARKS", "Description", "Notes")
            }
        Next

        Return result
    End Function
End Class
