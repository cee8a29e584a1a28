' Turns a profile's saved discovery SQL into a schema snapshot. Discover checks that a real query
' is saved, then Capture runs it through Run, which applies cancellation, the authorize callback
' and the read-only SQL policy before each query. Map folds the rows into table and column
' DataTables for VdmMcpSchemaMapper and marks primary keys, and an optional join query adds
' relationships through AddJoins. Expected failures and empty results come back as Nothing with a
' failure text, so the caller can fall back to generic metadata, while cancellation still
' propagates.
Option Compare Text

Imports System.Data.Common
Imports ModelContextProtocol

''' <summary>
''' Runs a profile's discovery SQL (a catalog SELECT returning the schema column contract, and an
''' optional join SELECT) on an open provider connection and maps the rows into an MCP schema
''' snapshot, under the same read-only policy as execute_query.
''' </summary>
Friend Module VdmMcpSchemaDiscovery

    ''' <summary>
    ''' The column contract that the catalog SELECT is expected to return; Map tries these names
    ''' first and then accepts provider-style aliases.
    ''' </summary>
    Friend ReadOnly SchemaColumns As String() = {"SchemaName", "TableName", "ColumnName", "DataType", "Description", "IsNullable", "IsPrimaryKey", "ObjectType", "TableDescription"}
    Friend ReadOnly JoinColumns As String() = {"FromTable", "FromColumn", "ToTable", "ToColumn"}

    ''' <summary>
    ''' Starts with a space because it is appended directly after the sentence that describes each
    ''' failure.
    ''' </summary>
    Private Const FallbackNote As String = " MCP used the provider's generic metadata instead, so field descriptions, keys and joins may be incomplete. To improve discovery, use get_schema_discovery_settings, test_schema_discovery_query and, with the user's approval, save_schema_discovery_query."
    ''' <summary>
    ''' The check happens only after the whole result has been loaded into memory, and the
    ''' InvalidOperationException it raises is reported by Discover as an ordinary failure.
    ''' </summary>
    Private Const MaxRows As Integer = 200000

    ''' <summary>
    ''' Returns the snapshot the saved discovery SQL gives, or Nothing when there is none, it is the
    ''' generic driver-metadata setting, or it fails or maps no tables. On failure, failure tells
    ''' which query failed and why; the caller then reads the provider's generic metadata.
    ''' </summary>
    Friend Function Discover(connectionId As String, connection As DbConnection, queries As (Schema As String, Joins As String),
                             authorize As Action, token As Threading.CancellationToken, progress As VdmMcpSchemaRefreshProgress,
                             ByRef failure As String, label As String) As VdmMcpConnectionSnapshot
        ' Cleared first, so Nothing with an empty failure means no query is saved, and Nothing
        ' with text means the query was tried and failed.
        failure = ""
        If Not IsQuery(queries.Schema) Then Return Nothing
        progress?.Stage(1, "Running the " & label & " discovery query")
        Try
            Dim snapshot = Capture(connectionId, connection, queries, authorize, token)
            ' A snapshot with no objects counts as a failure, for example when no rows come back
            ' or every row has a blank table name.
            If snapshot.Objects.Count > 0 Then Return snapshot
            failure = "The " & label & " discovery query returned no tables." & FallbackNote
        Catch ex As Exception When TypeOf ex Is DbException OrElse TypeOf ex Is InvalidOperationException OrElse
            TypeOf ex Is McpException OrElse TypeOf ex Is ArgumentException
            ' Once the token is cancelled, command.Cancel can surface as a DbException; this
            ' rethrows it as cancellation instead of reporting a discovery failure. Exception
            ' types outside the filter reach the caller unchanged.
            token.ThrowIfCancellationRequested()
            failure = "The " & label & " discovery query failed (" & DescribeFailure(ex) & ")." & FallbackNote
        End Try
        Return Nothing
    End Function

    ''' <summary>True for discovery SQL that is a query of its own (not blank, not the driver-metadata marker).</summary>
    Friend Function IsQuery(schemaSql As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(schemaSql) AndAlso
            Not ReportBuilderSchemaContextService.IsProviderSchemaColumnsDiscovery(schemaSql)
    End Function

    ''' <summary>Runs both queries and maps them; errors reach the caller.</summary>
    Friend Function Capture(connectionId As String, connection As DbConnection, queries As (Schema As String, Joins As String),
                            authorize As Action, token As Threading.CancellationToken) As VdmMcpConnectionSnapshot
        ' The same rows feed both Map and MapCatalog, so the snapshot objects and the discovery
        ' catalog describe one result.
        Dim rows = Run(connection, queries.Schema, authorize, token)
        Dim snapshot = Map(connectionId, rows)
        snapshot.DiscoveryCatalog = ReportBuilderSchemaContextService.MapCatalog(connectionId, rows, ReportBuilderTypeProviderAdapterRegistry.Resolve(connection.GetType().FullName, False), Nothing, "discovery_sql")
        ' A blank join query skips join discovery entirely; when present, it goes through Run
        ' again, so it is authorized and policy-checked separately.
        If Not String.IsNullOrWhiteSpace(queries.Joins) Then
            Dim joins = Run(connection, queries.Joins, authorize, token)
            AddJoins(snapshot, joins)
            snapshot.DiscoveredJoinRules = joins.Rows.Cast(Of DataRow)().Select(AddressOf KnowledgeAutomationService.MapJoinRuleRow).Where(Function(rule) rule IsNot Nothing).ToList()
        End If
        snapshot.Source = "saved_discovery_query"
        snapshot.ProviderType = connection.GetType().FullName
        snapshot.StateAtCapture = "open_for_schema_request"
        ' Copied from the capture time so that both timestamps agree for a snapshot built from
        ' discovery SQL.
        snapshot.SchemaRefreshedAtUtc = snapshot.CapturedAtUtc
        Return snapshot
    End Function

    Friend Function DescribeFailure(ex As Exception) As String
        Dim message = If(ex.Message, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        ' Line breaks become spaces and long text is cut, so a 500-character message keeps 400
        ' characters plus an ellipsis, prefixed by the type name, for example "DbException: ...".
        If message.Length > 400 Then message = message.Substring(0, 400) & "…"
        Return ex.GetType().Name & ": " & message
    End Function

    Private Function Run(connection As DbConnection, sql As String, authorize As Action, token As Threading.CancellationToken) As DataTable
        ' The order matters: cancellation, then authorization, then policy validation all happen
        ' before any command runs, so rejected SQL never reaches the provider.
        token.ThrowIfCancellationRequested()
        authorize?.Invoke()
        VdmMcpSqlPolicy.Validate(connection.GetType(), sql, VdmMcpAccessLevel.ReadOnlyQueries)
        Dim table As New DataTable With {.Locale = Globalization.CultureInfo.InvariantCulture}
        Using command = connection.CreateCommand()
            command.CommandText = sql
            command.CommandTimeout = 170
            ' Cancelling the token while the reader runs calls command.Cancel; the registration is
            ' disposed once loading ends.
            Using token.Register(Sub() command.Cancel())
                Using reader = command.ExecuteReader()
                    table.Load(reader)
                End Using
            End Using
        End Using
        token.ThrowIfCancellationRequested()
        If table.Rows.Count > MaxRows Then Throw New InvalidOperationException("The discovery query returned more than " & MaxRows & " rows.")
        Return table
    End Function

    ''' <summary>
    ''' Returns the first listed column that exists, is not NULL and is not blank after trimming. It
    ''' returns "" when none does, so missing columns give empty values rather than errors.
    ''' </summary>
    Private Function Text(row As DataRow, ParamArray names As String()) As String
        For Each name In names
            If row.Table.Columns.Contains(name) AndAlso Not row.IsNull(name) Then
                Dim value = Convert.ToString(row(name), Globalization.CultureInfo.InvariantCulture).Trim()
                If value.Length > 0 Then Return value
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Rows of the schema contract (SchemaName, TableName, ColumnName, ...; the provider metadata
    ''' names TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, ... are accepted too) become one object per
    ''' table with its columns.
    ''' </summary>
    Private Function Map(connectionId As String, rows As DataTable) As VdmMcpConnectionSnapshot
        Dim tables As New DataTable, columns As New DataTable
        ' Uses the provider-metadata column names, so FromCachedMetadata can read these tables as
        ' it reads cached driver metadata.
        For Each name In {"TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE", "DESCRIPTION"} : tables.Columns.Add(name) : Next
        For Each name In {"TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME", "DATA_TYPE", "DESCRIPTION", "IS_NULLABLE"} : columns.Columns.Add(name) : Next
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
        Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In rows.Rows
            Dim schema = Text(row, "SchemaName", "TABLE_SCHEMA", "TableSchema", "Owner", "TABLE_SCHEM")
            Dim table = Text(row, "TableName", "TABLE_NAME", "ObjectName", "Table")
            Dim column = Text(row, "ColumnName", "COLUMN_NAME", "FieldName", "Column")
            If table.Length = 0 Then Continue For
            ' Keyed case-sensitively on schema.table, so only the first row of each table supplies
            ' its ObjectType and TableDescription. A row with a table but no column still
            ' registers the table.
            If seen.Add(schema & "." & table) Then
                tables.Rows.Add(schema, table, Text(row, "ObjectType", "TABLE_TYPE", "TableType"), Text(row, "TableDescription", "TABLE_DESCRIPTION"))
            End If
            If column.Length = 0 Then Continue For
            columns.Rows.Add(schema, table, column, Text(row, "DataType", "DATA_TYPE", "TYPE_NAME", "ColumnType"),
                             Text(row, "Description", "ColumnDescription", "COMMENTS", "REMARKS"), Text(row, "IsNullable", "IS_NULLABLE", "NULLABLE"))
            ' TRUE, YES, Y and 1 are accepted in any case, because Text trims the value and it is
            ' upper-cased here; "yes" marks the column as a key, while "no" or blank does not.
            If {"TRUE", "YES", "Y", "1"}.Contains(Text(row, "IsPrimaryKey", "IS_PRIMARY_KEY", "PrimaryKey").ToUpperInvariant()) Then keys.Add(schema & "." & table & "." & column)
        Next
        Dim snapshot = VdmMcpSchemaMapper.FromCachedMetadata(connectionId, tables, Nothing, columns)
        For Each item In snapshot.Objects
            For index = 0 To item.Columns.Count - 1
                ' Key lookup ignores case, so "dbo.Orders.ID" from the rows matches a mapped
                ' column named dbo.orders.id.
                Dim key = item.Schema & "." & item.Name & "." & item.Columns(index).Name
                If keys.Contains(key) Then item.Columns(index) = item.Columns(index).WithPrimaryKey(True)
            Next
        Next
        Return snapshot
    End Function

    ''' <summary>Join rows (FromTable, FromColumn, ToTable, ToColumn) become relationships of both ends.</summary>
    Private Sub AddJoins(snapshot As VdmMcpConnectionSnapshot, rows As DataTable)
        For Each row As DataRow In rows.Rows
            Dim link As New VdmMcpRelationshipSnapshot With {
                .FromObject = Text(row, "FromTable", "FROM_TABLE", "FK_TABLE_NAME", "SourceTable", "ParentTable"),
                .FromColumn = Text(row, "FromColumn", "FROM_COLUMN", "FK_COLUMN_NAME", "SourceColumn"),
                .ToObject = Text(row, "ToTable", "TO_TABLE", "PK_TABLE_NAME", "TargetTable", "ReferencedTable"),
                .ToColumn = Text(row, "ToColumn", "TO_COLUMN", "PK_COLUMN_NAME", "TargetColumn", "ReferencedColumn"),
                .Kind = "join", .Source = "discovery_query", .Confidence = 1.0}
            ' A row needs both table names to become a link; the column names may stay empty.
            If link.FromObject.Length = 0 OrElse link.ToObject.Length = 0 Then Continue For
            ' Matching uses only the object name, ignoring case and schema, so the same link
            ' object is added to both ends and to every object that shares either name. A
            ' self-join adds it once, because each object is yielded once.
            For Each item In snapshot.Objects.Where(Function(candidate) String.Equals(candidate.Name, link.FromObject, StringComparison.OrdinalIgnoreCase) OrElse
                                                        String.Equals(candidate.Name, link.ToObject, StringComparison.OrdinalIgnoreCase))
                item.Relationships.Add(link)
            Next
        Next
    End Sub

End Module
