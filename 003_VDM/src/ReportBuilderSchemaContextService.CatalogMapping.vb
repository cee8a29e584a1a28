' Turns provider schema-discovery result tables into a ReportBuilderSchemaCatalog and then layers
' index metadata from provider schema collections onto its columns. MapCatalog groups
' one-row-per-column discovery data into tables, reports throttled progress and computes the
' catalog fingerprint. EnrichCatalogIndexMetadata later matches provider index rows to those
' columns by uppercase "SCHEMA|TABLE|COLUMN" keys and recomputes the fingerprint, so it must run
' after MapCatalog has produced the catalog. The remaining helpers build those keys and the
' catalog cache key, normalize flag and integer text, pick which discovery table to use and record
' per-connection diagnostics.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports BRATAREX.Shared.Data.Interface.Reporting.ReportBuilder.Contracts
Imports BRATAREX.Shared.Data.Interface.Reporting.ReportBuilder.Models
Imports BRATAREX.Shared.Data.Interface.Reporting.ReportBuilder.Providers
Imports BRATAREX.Shared.Data.Interface.Reporting.ReportBuilder.Services
Imports VS = BRATAREX.Shared.Data.Interface.Shared.ViewSupport

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

#Region "Context Mapping"

    ''' <summary>
    ''' Builds a set of uppercase "SCHEMA|TABLE|COLUMN" keys for primary-key columns, for example
    ''' schema " dbo ", table "Orders", column "Id" gives "DBO|ORDERS|ID". A Nothing table gives an
    ''' empty set. Rows without a table or column name are skipped, but a blank schema is kept,
    ''' giving a key such as "|ORDERS|ID".
    ''' </summary>
    Private Shared Function BuildProviderPrimaryKeyLookup(providerPrimaryKeys As DataTable) As HashSet(Of String)
        Dim lookup As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If providerPrimaryKeys Is Nothing Then
            Return lookup
        End If

        For Each row As DataRow In providerPrimaryKeys.Rows
            ' Each ReadRowValue call lists alternative column names for the same value, so result
            ' tables shaped by different providers can be read.
            Dim tableSchema = ReadRowValue(row, "SchemaName", "TableSchema", "TABLE_SCHEMA", "TABLE_SCHEM", "TABLE_OWNER", "OWNER")
            Dim tableName = ReadRowValue(row, "TableName", "TABLE_NAME", "ObjectName", "Table")
            Dim columnName = ReadRowValue(row, "ColumnName", "COLUMN_NAME", "FieldName", "Column")
            If String.IsNullOrWhiteSpace(tableName) OrElse String.IsNullOrWhiteSpace(columnName) Then
                Continue For
            End If

            lookup.Add(BuildProviderColumnKey(tableSchema, tableName, columnName))
        Next

        Return lookup
    End Function

    ''' <summary>
    ''' Trims and uppercases both parts and turns Nothing into "", so differently cased or padded
    ''' names from separate sources produce equal keys.
    ''' </summary>
    Private Shared Function BuildProviderTableKey(schemaName As String, tableName As String) As String
        Return $"{If(schemaName, "").Trim().ToUpperInvariant()}|{If(tableName, "").Trim().ToUpperInvariant()}"
    End Function

    ''' <summary>
    ''' Appends the normalized column name to the table key. EnrichCatalogIndexMetadata uses it both
    ''' when indexing provider rows and when looking up catalog columns, so the two sides must stay
    ''' built the same way.
    ''' </summary>
    Private Shared Function BuildProviderColumnKey(schemaName As String, tableName As String, columnName As String) As String
        Return $"{BuildProviderTableKey(schemaName, tableName)}|{If(columnName, "").Trim().ToUpperInvariant()}"
    End Function

    ''' <summary>
    ''' Maps flag text to the strings "true" or "false", not Booleans, and returns DBNull for blank
    ''' or unrecognized text. For example " Yes " gives "true", "N" gives "false" and "2" gives
    ''' DBNull.
    ''' </summary>
    Private Shared Function NormalizeProviderNullable(value As String) As Object
        Dim normalized = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return DBNull.Value
        End If

        If String.Equals(normalized, "0", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalized, "false", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalized, "no", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalized, "n", StringComparison.OrdinalIgnoreCase) Then
            Return "false"
        End If

        If String.Equals(normalized, "1", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalized, "true", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalized, "yes", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalized, "y", StringComparison.OrdinalIgnoreCase) Then
            Return "true"
        End If

        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Returns the first value greater than zero as a string, or DBNull when none qualifies. With
    ''' candidates ("Length", "MaxLength") holding "0" and "50", the result is "50", because 0 fails
    ''' the predicate.
    ''' </summary>
    Private Shared Function ReadFirstPositiveIntegerValue(row As DataRow, columnNames As IEnumerable(Of String)) As Object
        Dim numberValue = ReadFirstIntegerValue(row, columnNames, Function(number) number > 0)
        Return If(numberValue.HasValue, CObj(numberValue.Value.ToString()), DBNull.Value)
    End Function

    ''' <summary>
    ''' Same as the positive variant but accepts zero, so the example of "0" then "50" yields "0".
    ''' </summary>
    Private Shared Function ReadFirstNonNegativeIntegerValue(row As DataRow, columnNames As IEnumerable(Of String)) As Object
        Dim numberValue = ReadFirstIntegerValue(row, columnNames, Function(number) number >= 0)
        Return If(numberValue.HasValue, CObj(numberValue.Value.ToString()), DBNull.Value)
    End Function

    ''' <summary>
    ''' The order of columnNames sets the priority: the first value that parses and passes the
    ''' predicate wins. Blank or unparsable values fall through to the next name, and a Nothing
    ''' predicate accepts any integer. Integer.TryParse uses the default integer style, so text such
    ''' as "1,000" or "12.5" is skipped rather than rounded.
    ''' </summary>
    Private Shared Function ReadFirstIntegerValue(row As DataRow,
                                                  columnNames As IEnumerable(Of String),
                                                  predicate As Func(Of Integer, Boolean)) As Integer?
        If row Is Nothing OrElse columnNames Is Nothing Then
            Return Nothing
        End If

        For Each columnName In columnNames
            Dim rawValue = ReadRowValue(row, columnName)
            Dim numberValue As Integer
            If Not String.IsNullOrWhiteSpace(rawValue) AndAlso
               Integer.TryParse(rawValue, numberValue) AndAlso
               (predicate Is Nothing OrElse predicate(numberValue)) Then
                Return numberValue
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Precedence is: the passed table if it has rows, then the connection result if it has rows,
    ''' then the passed table if it at least has columns, and finally the connection result as it
    ''' is, which may be Nothing or empty.
    ''' </summary>
    Private Shared Function ResolveDiscoveryResultTable(passedTable As DataTable, connectionResult As DataTable) As DataTable
        If passedTable IsNot Nothing AndAlso passedTable.Rows.Count > 0 Then
            Return passedTable
        End If

        If connectionResult IsNot Nothing AndAlso connectionResult.Rows.Count > 0 Then
            Return connectionResult
        End If

        If passedTable IsNot Nothing AndAlso passedTable.Columns.Count > 0 Then
            Return passedTable
        End If

        Return connectionResult
    End Function

    ''' <summary>
    ''' Keyed by the trimmed, uppercased connection name, so " main " and "MAIN" share one entry. A
    ''' Nothing diagnostic is stored as "".
    ''' </summary>
    Private Shared Sub SetCatalogDiagnostic(connectionName As String, diagnostic As String)
        CatalogDiagnostics(NormalizeCacheText(connectionName)) = If(diagnostic, "")
    End Sub

    ''' <summary>
    ''' Produces a short summary for diagnostics. For example, a table with 20 columns lists the
    ''' first 16 names followed by ", +4 more".
    ''' </summary>
    Private Shared Function DescribeDataTable(table As DataTable) As String
        If table Is Nothing Then
            Return "null"
        End If

        Dim columns = table.Columns.Cast(Of DataColumn)().Select(Function(column) column.ColumnName).Take(16).ToList()
        Dim extraColumnCount = table.Columns.Count - columns.Count
        Dim extraSuffix = If(extraColumnCount > 0, $", +{extraColumnCount:N0} more", "")
        Return $"rows={table.Rows.Count:N0}, columns={table.Columns.Count:N0} [{String.Join(", ", columns)}{extraSuffix}]"
    End Function

    ''' <summary>
    ''' Does nothing when no progress sink is supplied. Nothing texts are sent as "" so receivers
    ''' never see Nothing strings.
    ''' </summary>
    Private Shared Sub ReportSchemaRefreshProgress(progress As IProgress(Of KnowledgeSchemaRefreshProgress),
                                                   stepNumber As Integer,
                                                   stepCount As Integer,
                                                   statusText As String,
                                                   Optional detailText As String = "",
                                                   Optional tableCount As Integer = 0,
                                                   Optional fieldCount As Integer = 0)
        If progress Is Nothing Then
            Return
        End If

        progress.Report(New KnowledgeSchemaRefreshProgress With {
            .StepNumber = stepNumber,
            .StepCount = stepCount,
            .StatusText = If(statusText, ""),
            .DetailText = If(detailText, ""),
            .TableCount = tableCount,
            .FieldCount = fieldCount
        })
    End Sub

    ''' <summary>
    ''' Combines the normalized connection name, a provider identity string and a hash of the
    ''' discovery SQL. Any failure while resolving the connection or adapter leaves the provider
    ''' part blank, so a key is still produced.
    ''' </summary>
    Private Shared Function BuildCatalogCacheKey(connectionName As String, discoverySql As String) As String
        Dim providerKind = ""
        Try
            Dim connection = GlobalVars.AppConnections.ReturnConnection(connectionName)
            If connection IsNot Nothing AndAlso connection.DConnection IsNot Nothing Then
                Dim adapter = ReportBuilderTypeProviderAdapterRegistry.Resolve(connection)
                Dim connectionTypeLabel = ""
                ' ReturnType is tried first. If reading or converting it throws, the raw Type
                ' property is used instead.
                Try
                    connectionTypeLabel = CStr(connection.DConnection.ReturnType())
                Catch
                    connectionTypeLabel = If(connection.DConnection.Type, "")
                End Try

                providerKind = $"{If(adapter?.ProviderKind, "")}|{If(adapter?.ProviderDisplayName, "")}|{connectionTypeLabel}"
            End If
        Catch
            providerKind = ""
        End Try

        Return String.Join("|", NormalizeCacheText(connectionName), NormalizeCacheText(providerKind), ComputeHash(discoverySql))
    End Function

    Private Shared Function NormalizeCacheText(value As String) As String
        Return If(value, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' The SQL is trimmed before hashing, so surrounding whitespace does not change the key. The
    ''' SHA-256 digest is rendered as 64 lowercase hex characters with the dashes from BitConverter
    ''' removed.
    ''' </summary>
    Private Shared Function ComputeHash(value As String) As String
        Using sha = SHA256.Create()
            Dim bytes = sha.ComputeHash(Encoding.UTF8.GetBytes(If(value, "").Trim()))
            Return BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing instead of an empty catalog when the table is Nothing or has no rows.
    ''' Otherwise each row describes one column, and rows are grouped into tables by schema and
    ''' table name.
    ''' </summary>
    Friend Shared Function MapCatalog(connectionName As String,
                                       table As DataTable,
                                       adapter As IReportBuilderTypeProviderAdapter,
                                       Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing,
                                       Optional metadataSource As String = "discovery_sql") As ReportBuilderSchemaCatalog
        If table Is Nothing OrElse table.Rows.Count = 0 Then
            Return Nothing
        End If

        Dim tablesByKey As New Dictionary(Of String, ReportBuilderSchemaTableMetadata)(StringComparer.OrdinalIgnoreCase)
        Dim processedRows = 0
        Dim totalRows = table.Rows.Count
        Dim progressStopwatch = Stopwatch.StartNew()

        For Each row As DataRow In table.Rows
            processedRows += 1
            Dim schemaName = ReadRowValue(row, "SchemaName", "TableSchema", "TABLE_SCHEMA", "Owner")
            Dim tableName = ReadRowValue(row, "TableName", "TABLE_NAME", "ObjectName", "Table")
            Dim columnName = ReadRowValue(row, "ColumnName", "COLUMN_NAME", "FieldName", "Column")
            If String.IsNullOrWhiteSpace(tableName) OrElse String.IsNullOrWhiteSpace(columnName) Then
                Continue For
            End If

            ' The key is "schema.table", or the table name alone when there is no schema. The
            ' dictionary ignores case, so "dbo.Orders" and "DBO.orders" merge into one table
            ' entry.
            Dim tableKey = If(String.IsNullOrWhiteSpace(schemaName), tableName.Trim(), $"{schemaName.Trim()}.{tableName.Trim()}")
            Dim tableMetadata As ReportBuilderSchemaTableMetadata = Nothing
            ' Table-level values such as description, object type and FACSQL name come from the
            ' first row seen for a table. The same fields on later rows for that table are
            ' ignored.
            If Not tablesByKey.TryGetValue(tableKey, tableMetadata) Then
                Dim description = ReadRowValue(row, "TableDescription", "TABLE_DESCRIPTION", "ObjectDescription", "TableNotes")
                Dim objectType = ReadRowValue(row, "ObjectType", "OBJECT_TYPE", "TableType", "TABLE_TYPE", "ObjectKind")
                Dim facSqlTableName = ReadRowValue(row, "FACSQLTableName", "FacSqlTableName", "FACSQL_TABLE_NAME")
                tableMetadata = New ReportBuilderSchemaTableMetadata With {
                    .Key = tableKey,
                    .NormalizedKey = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(tableKey),
                    .NormalizedTailKey = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tableName),
                    .Aliases = New List(Of String) From {
                        ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tableName),
                        ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(tableKey),
                        ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(facSqlTableName)
                    },
                    .Description = CombineDiscoveryMetadata(description, facSqlTableName),
                    .ObjectType = NormalizeDiscoveryObjectType(objectType),
                    .MetadataSource = If(String.IsNullOrWhiteSpace(metadataSource), "discovery_sql", metadataSource),
                    .MetadataConfidence = 1.0R
                }
                tablesByKey(tableKey) = tableMetadata
            End If

            Dim dataType = ReadRowValue(row, "DataType", "DATA_TYPE", "SQL_DATA_TYPE", "TypeName", "ColumnType")
            Dim columnDescription = ReadRowValue(row, "ColumnDescription", "COLUMN_DESCRIPTION", "FieldDescription", "FIELD_DESCRIPTION", "Description", "Notes")
            Dim facsFieldName = ReadRowValue(row, "FACSFieldName", "FACS_FIELD_NAME", "Field_Name", "FIELD_NAME")
            Dim facSqlFieldName = ReadRowValue(row, "FACSQLFieldName", "FacSqlFieldName", "FACSQL_FIELD_NAME")
            ' Each qualifying row appends one column to its table, in discovery row order.
            tableMetadata.Columns.Add(New ReportBuilderSchemaColumnMetadata With {
                .TableKey = tableMetadata.Key,
                .TableTailKey = tableMetadata.NormalizedTailKey,
                .Name = columnName.Trim(),
                .NormalizedName = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnName),
                .DataType = dataType,
                .LogicalType = If(adapter Is Nothing, ReportBuilderLogicalTypeKind.Unknown, adapter.NormalizeLogicalType(dataType)),
                .Description = CombineDiscoveryMetadata(columnDescription, facsFieldName, facSqlFieldName),
                .IsPrimaryKey = ReadBooleanValue(row, "IsPrimaryKey", "PrimaryKey", "IsKey"),
                .IsNullable = ReadNullableBooleanValue(row, "IsNullable", "Nullable", "AllowsNull"),
                .MaxLength = ReadIntegerValue(row, "MaxLength", "Length", "CharacterMaximumLength"),
                .Precision = ReadIntegerValue(row, "Precision", "NumericPrecision"),
                .Scale = ReadIntegerValue(row, "Scale", "NumericScale"),
                .IsIndexed = ReadNullableBooleanValue(row, "IsIndexed", "Indexed", "IsIndex"),
                .IsUnique = ReadNullableBooleanValue(row, "IsUnique", "Unique", "UniqueIndex"),
                .IndexNames = ParseIndexNames(ReadRowValue(row, "IndexNames", "IndexName", "INDEX_NAME", "Indexes"))
            })

            ' Throttles progress to the last row, every 500th row, or once at least a second has
            ' passed since the last report. For example, 1,200 rows mapped quickly report at 500,
            ' 1,000 and 1,200.
            If processedRows = totalRows OrElse processedRows Mod 500 = 0 OrElse progressStopwatch.ElapsedMilliseconds >= 1000 Then
                ReportSchemaRefreshProgress(progress,
                                            2,
                                            18,
                                            "Mapping schema rows",
                                            $"{processedRows:N0} of {totalRows:N0} rows mapped; {tablesByKey.Count:N0} tables, {tablesByKey.Values.Sum(Function(mappedTable) mappedTable.Columns.Count):N0} fields",
                                            tableCount:=tablesByKey.Count,
                                            fieldCount:=tablesByKey.Values.Sum(Function(mappedTable) mappedTable.Columns.Count))
                ' Restarting the stopwatch makes the one-second rule measure time since the last
                ' report, not since mapping began.
                progressStopwatch.Restart()
            End If
        Next

        ' Step 3 of 18 is announced before the catalog object and its fingerprint are built.
        ReportSchemaRefreshProgress(progress,
                                    3,
                                    18,
                                    "Building schema fingerprint",
                                    $"{tablesByKey.Count:N0} tables, {tablesByKey.Values.Sum(Function(schemaTable) schemaTable.Columns.Count):N0} fields",
                                    tableCount:=tablesByKey.Count,
                                    fieldCount:=tablesByKey.Values.Sum(Function(schemaTable) schemaTable.Columns.Count))

        ' Tables are sorted by key, ignoring case, so the catalog's table order does not depend on
        ' the order of discovery rows. Without an adapter the provider name is "Generic SQL" and
        ' the kind is "".
        Dim result As New ReportBuilderSchemaCatalog With {
            .ConnectionName = connectionName,
            .ProviderKind = If(adapter Is Nothing, "", adapter.ProviderKind),
            .ProviderName = If(adapter Is Nothing, "Generic SQL", adapter.ProviderDisplayName),
            .Tables = tablesByKey.Values.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase).ToList()
        }
        ' The fingerprint is computed only after Tables is filled, because it is built from the
        ' finished catalog together with the provider identity.
        result.SchemaFingerprint = ReportBuilderSchemaFingerprintService.BuildFingerprint(result, New ReportBuilderProviderInfo With {
            .ProviderKind = result.ProviderKind,
            .ProviderName = result.ProviderName
        })
        Return result
    End Function

    ''' <summary>
    ''' Reads the provider's "Indexes" and "IndexColumns" schema collections and merges index names
    ''' and uniqueness into catalog columns whose index flags are still unset. The fingerprint is
    ''' then recomputed because column metadata has changed.
    ''' </summary>
    Private Shared Sub EnrichCatalogIndexMetadata(connection As ConnectionSchema,
                                                  catalog As ReportBuilderSchemaCatalog,
                                                  adapter As IReportBuilderTypeProviderAdapter)
        If connection Is Nothing OrElse connection.DConnection Is Nothing OrElse connection.DConnection.Connection Is Nothing OrElse catalog Is Nothing Then
            Return
        End If

        Dim indexCollection = TryGetProviderSchemaCollection(connection, "Indexes")
        Dim indexColumnCollection = TryGetProviderSchemaCollection(connection, "IndexColumns")
        ' When neither collection is available, the catalog and its fingerprint are left
        ' untouched.
        If indexCollection Is Nothing AndAlso indexColumnCollection Is Nothing Then
            Return
        End If

        ' First pass records uniqueness per "SCHEMA|TABLE|indexName". Only the index name is left
        ' in its original case, but the dictionary ignores case anyway. A later row for the same
        ' index overwrites an earlier one.
        Dim uniquenessByIndex As New Dictionary(Of String, Boolean?)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In If(indexCollection IsNot Nothing,
                                      indexCollection.Rows.Cast(Of DataRow)(),
                                      Enumerable.Empty(Of DataRow)())
            Dim schemaName = ReadRowValue(row, "SchemaName", "TABLE_SCHEMA", "TABLE_SCHEM", "TABLE_OWNER", "OWNER")
            Dim tableName = ReadRowValue(row, "TableName", "TABLE_NAME", "ObjectName", "Table")
            Dim indexName = ReadRowValue(row, "IndexName", "INDEX_NAME", "CONSTRAINT_NAME", "Name")
            If String.IsNullOrWhiteSpace(tableName) OrElse String.IsNullOrWhiteSpace(indexName) Then
                Continue For
            End If

            uniquenessByIndex($"{BuildProviderTableKey(schemaName, tableName)}|{indexName.Trim()}") = ReadNullableBooleanValue(row, "IsUnique", "UNIQUE", "UNIQUE_INDEX", "Unique")
        Next

        Dim providerIndexMetadataByColumn As New Dictionary(Of String, ProviderIndexColumnMetadata)(StringComparer.OrdinalIgnoreCase)
        ' Second pass reads IndexColumns first and then Indexes, and both feed the same per-column
        ' entries. Rows without a column name, which are typical of index-level rows, are skipped.
        For Each collection In {indexColumnCollection, indexCollection}
            If collection Is Nothing Then
                Continue For
            End If

            For Each row As DataRow In collection.Rows
                Dim schemaName = ReadRowValue(row, "SchemaName", "TABLE_SCHEMA", "TABLE_SCHEM", "TABLE_OWNER", "OWNER")
                Dim tableName = ReadRowValue(row, "TableName", "TABLE_NAME", "ObjectName", "Table")
                Dim columnName = ReadRowValue(row, "ColumnName", "COLUMN_NAME", "FieldName", "Column")
                Dim indexName = ReadRowValue(row, "IndexName", "INDEX_NAME", "CONSTRAINT_NAME", "Name")
                If String.IsNullOrWhiteSpace(tableName) OrElse String.IsNullOrWhiteSpace(columnName) Then
                    Continue For
                End If

                Dim providerColumnKey = BuildProviderColumnKey(schemaName, tableName, columnName)
                Dim providerColumnMetadata As ProviderIndexColumnMetadata = Nothing
                If Not providerIndexMetadataByColumn.TryGetValue(providerColumnKey, providerColumnMetadata) Then
                    providerColumnMetadata = New ProviderIndexColumnMetadata()
                    providerIndexMetadataByColumn(providerColumnKey) = providerColumnMetadata
                End If

                If Not String.IsNullOrWhiteSpace(indexName) Then
                    providerColumnMetadata.IndexNames.Add(indexName.Trim())
                End If

                Dim columnUniqueness = ReadNullableBooleanValue(row, "IsUnique", "UNIQUE", "UNIQUE_INDEX", "Unique")
                ' When a row carries no uniqueness flag of its own, the flag recorded for its
                ' index in the first pass is used.
                If Not columnUniqueness.HasValue AndAlso Not String.IsNullOrWhiteSpace(indexName) Then
                    uniquenessByIndex.TryGetValue($"{BuildProviderTableKey(schemaName, tableName)}|{indexName.Trim()}", columnUniqueness)
                End If

                ' Uniqueness is OR-merged across rows: an unset value takes the row's value, and
                ' once true it stays true. For example, False then True gives True, True then
                ' False stays True, and only all-False input yields False.
                If columnUniqueness.HasValue Then
                    providerColumnMetadata.IsUnique = If(providerColumnMetadata.IsUnique, columnUniqueness.Value) OrElse
                                                      columnUniqueness.Value
                End If
            Next
        Next

        For Each schemaTable In If(catalog.Tables, New List(Of ReportBuilderSchemaTableMetadata)())
            If schemaTable Is Nothing Then
                Continue For
            End If

            ' Splits the catalog key back into schema and table so the lookup key matches those
            ' built from provider rows. Columns with no provider index rows are skipped.
            Dim tableIdentity = SplitProviderCatalogTableKey(schemaTable.Key)
            For Each column In If(schemaTable.Columns, New List(Of ReportBuilderSchemaColumnMetadata)())
                If column Is Nothing Then
                    Continue For
                End If

                Dim providerColumnKey = BuildProviderColumnKey(tableIdentity.Item1, tableIdentity.Item2, column.Name)
                Dim providerColumnMetadata As ProviderIndexColumnMetadata = Nothing
                If Not providerIndexMetadataByColumn.TryGetValue(providerColumnKey, providerColumnMetadata) Then
                    Continue For
                End If

                ' Values already set from discovery take precedence. Only an unset IsIndexed
                ' becomes True, and IsUnique is copied only when it is unset and the provider
                ' reported a value.
                If Not column.IsIndexed.HasValue Then
                    column.IsIndexed = True
                End If
                If Not column.IsUnique.HasValue AndAlso providerColumnMetadata.IsUnique.HasValue Then
                    column.IsUnique = providerColumnMetadata.IsUnique
                End If
                If column.IndexNames Is Nothing Then
                    column.IndexNames = New List(Of String)()
                End If

                ' Adds provider index names that are not already present, ignoring case, then
                ' sorts the list so the order is stable regardless of row order.
                For Each indexName In providerColumnMetadata.IndexNames
                    If Not column.IndexNames.Contains(indexName, StringComparer.OrdinalIgnoreCase) Then
                        column.IndexNames.Add(indexName)
                    End If
                Next

                column.IndexNames = column.IndexNames.OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToList()
            Next
        Next

        ' Adapter identity is preferred. When no adapter is passed, the provider kind and name
        ' already stored on the catalog are used.
        catalog.SchemaFingerprint = ReportBuilderSchemaFingerprintService.BuildFingerprint(catalog, New ReportBuilderProviderInfo With {
            .ProviderKind = If(adapter?.ProviderKind, catalog.ProviderKind),
            .ProviderName = If(adapter?.ProviderDisplayName, catalog.ProviderName)
        })
    End Sub

#End Region

End Class
