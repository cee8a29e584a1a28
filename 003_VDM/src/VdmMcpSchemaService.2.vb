' Keeps an in-memory catalog of connection snapshots and per-connection access levels that MCP
' tools read, all guarded by syncRoot. ReplaceSnapshots validates and swaps the whole catalog and
' bumps approvalVersion. Callers take a version from RequireApproval or AuthorizeExecution and
' later pass it back to UpdateLiveSnapshot or VerifyExecutionApproval, which reject the call if a
' replacement happened in between. The listing and describe methods turn snapshots into anonymous
' response objects with offset/limit paging. Option Compare Text makes the = and <> string tests
' in this file, such as ProviderType <> "unknown", case-insensitive.
Option Compare Text

Imports ModelContextProtocol

''' <summary>Read-only MCP view over authoritative VDM connection state.</summary>
Friend NotInheritable Class VdmMcpSchemaService
    Private ReadOnly syncRoot As New Object()
    ''' <summary>
    ''' Keyed case-insensitively, so "Main" and "main" name the same connection; the keys always
    ''' match the keys in permissions because both are built from one replacement set.
    ''' </summary>
    Private connections As New Dictionary(Of String, VdmMcpConnectionSnapshot)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Starts at 0 and rises by one on each ReplaceSnapshots; it serves as the token that detects a
    ''' catalog change between two calls.
    ''' </summary>
    Private approvalVersion As Long
    Private permissions As New Dictionary(Of String, VdmMcpAccessLevel)(StringComparer.OrdinalIgnoreCase)

    Friend Function ContainsObject(connectionId As String, objectId As String) As Boolean
        SyncLock syncRoot
            Dim snapshot As VdmMcpConnectionSnapshot = Nothing
            ' The null check matters because Dictionary.TryGetValue throws on a null key; object
            ' ids are matched ordinally and case-sensitively, unlike connection ids.
            Return connectionId IsNot Nothing AndAlso connections.TryGetValue(connectionId, snapshot) AndAlso
                   snapshot.Objects.Any(Function(item) String.Equals(item.ObjectId, objectId, StringComparison.Ordinal))
        End SyncLock
    End Function

    ''' <summary>Returns a diagnostic-only provider hint without changing MCP exposure or execution rules.</summary>
    Friend Function DiagnosticProvider(connectionId As String) As String
        SyncLock syncRoot
            Dim snapshot As VdmMcpConnectionSnapshot = Nothing
            Return If(connectionId IsNot Nothing AndAlso connections.TryGetValue(connectionId, snapshot), snapshot.ProviderType, Nothing)
        End SyncLock
    End Function

    ''' <summary>Returns only the exact catalog connection identifier already known by VDM.</summary>
    Friend Function DiagnosticConnection(connectionId As String) As String
        SyncLock syncRoot
            Dim snapshot As VdmMcpConnectionSnapshot = Nothing
            ' Returns the stored casing, so asking for "main" yields "Main" if the catalog holds
            ' it that way.
            Return If(connectionId IsNot Nothing AndAlso connections.TryGetValue(connectionId, snapshot), snapshot.ConnectionId, Nothing)
        End SyncLock
    End Function

    ''' <summary>Replaces cataloged connection metadata without activating any connection.</summary>
    Friend Sub ReplaceSnapshots(snapshots As IEnumerable(Of VdmMcpConnectionSnapshot), Optional accessLevels As IDictionary(Of String, VdmMcpAccessLevel) = Nothing)
        ' Everything up to the SyncLock only builds local dictionaries, so any exception here,
        ' including ToDictionary's on two ids differing only by case, leaves the current catalog
        ' untouched.
        Dim replacement = snapshots.ToDictionary(Function(item) item.ConnectionId, StringComparer.OrdinalIgnoreCase)
        Dim policies As New Dictionary(Of String, VdmMcpAccessLevel)(StringComparer.OrdinalIgnoreCase)
        For Each connectionId In replacement.Keys
            Dim accessLevel = VdmMcpAccessLevel.SchemaOnly
            ' With no accessLevels map, every connection keeps SchemaOnly; with a map, a missing
            ' entry rejects the whole batch.
            If accessLevels IsNot Nothing AndAlso Not accessLevels.TryGetValue(connectionId, accessLevel) Then
                Throw New ArgumentException("Every shared profile needs an access level.")
            ElseIf accessLevel < VdmMcpAccessLevel.SchemaOnly OrElse accessLevel > VdmMcpAccessLevel.ReadWriteSql Then
                Throw New ArgumentException("Invalid shared profile access level.")
            ElseIf accessLevel = VdmMcpAccessLevel.ReadWriteSql Then
                ' ReadWriteSql is stored as ReadOnlyQueries, so permissions never holds
                ' ReadWriteSql and the allow_writes fields below are always False.
                accessLevel = VdmMcpAccessLevel.ReadOnlyQueries
            End If
            policies.Add(connectionId, accessLevel)
        Next
        SyncLock syncRoot
            connections = replacement
            permissions = policies
            ' Snapshots, permissions and version change under one lock, so any approval issued
            ' before this point no longer matches.
            approvalVersion += 1
        End SyncLock
    End Sub

    Friend Function RequireApproval(connectionId As String) As Long
        SyncLock syncRoot
            ' Called only for its exception on an unknown connection; the returned version is the
            ' token UpdateLiveSnapshot later checks.
            FindConnection(connectionId)
            Return approvalVersion
        End SyncLock
    End Function

    Friend Function AuthorizeExecution(connectionId As String) As VdmMcpExecutionApproval
        SyncLock syncRoot
            FindConnection(connectionId)
            ' Safe to index directly because FindConnection has just proved the key exists in
            ' connections, and both dictionaries share keys.
            Dim accessLevel = permissions(connectionId)
            If accessLevel = VdmMcpAccessLevel.SchemaOnly Then
                Throw New McpException("Query execution is disabled for this connection. The VDM user must change its MCP access level; schema and view tools remain available.")
            End If
            Return New VdmMcpExecutionApproval() With {.Version = approvalVersion, .AccessLevel = accessLevel}
        End SyncLock
    End Function

    Friend Sub VerifyExecutionApproval(connectionId As String, approval As VdmMcpExecutionApproval)
        SyncLock syncRoot
            ' SyncLock is re-entrant on the same thread, so AuthorizeExecution can lock again; it
            ' also throws first if the connection was removed or dropped to SchemaOnly.
            Dim current = AuthorizeExecution(connectionId)
            ' Any replacement fails the check even with unchanged access: an approval taken at
            ' version 3 is rejected once the version is 4.
            If current.Version <> approval.Version OrElse current.AccessLevel <> approval.AccessLevel Then
                Throw New McpException("MCP access changed during this request. Check the current enabled profiles before retrying.")
            End If
        End SyncLock
    End Sub

    Friend Sub UpdateLiveSnapshot(snapshot As VdmMcpConnectionSnapshot, expectedApprovalVersion As Long)
        SyncLock syncRoot
            ' The version is checked before the lookup, and this update does not raise the version
            ' or touch permissions.
            If expectedApprovalVersion <> approvalVersion Then Throw New McpException("Sharing approvals changed. Retry after checking the current connection list.")
            FindConnection(snapshot.ConnectionId)
            ' Only overwrites an existing entry, since FindConnection throws for ids not in the
            ' catalog.
            connections(snapshot.ConnectionId) = snapshot
        End SyncLock
    End Sub

    Friend Function ListConnections() As Object
        SyncLock syncRoot
            Return New With {
                .connections = connections.Values.OrderBy(Function(item) item.ConnectionId, StringComparer.OrdinalIgnoreCase).Select(Function(item) CType(ConnectionInfo(item), Object)).ToArray(),
                .note = "Independent MCP connection, schema and view services. execute_query requires the profile's query permission. Desktop display requires an explicit show_view_in_vdm request."
            }
        End SyncLock
    End Function

    Friend Function HelpConnections() As VdmMcpHelpConnection()
        SyncLock syncRoot
            Return connections.Values.OrderBy(Function(item) item.ConnectionId, StringComparer.OrdinalIgnoreCase).
                Select(Function(item) New VdmMcpHelpConnection() With {
                    .ConnectionId = item.ConnectionId,
                    .AccessLevel = If(permissions(item.ConnectionId) = VdmMcpAccessLevel.ReadOnlyQueries, "read_only", "schema_only"),
                    .ExecuteQueries = permissions(item.ConnectionId) >= VdmMcpAccessLevel.ReadOnlyQueries,
                    .AllowWrites = False,
                    .SupportsQueryExecution = If(permissions(item.ConnectionId) <> VdmMcpAccessLevel.ReadOnlyQueries, CType(False, Boolean?),
                        If(Not String.IsNullOrWhiteSpace(item.ProviderType) AndAlso item.ProviderType <> "unknown", CType(VdmMcpSqlPolicy.SupportsReadOnlyProvider(item.ProviderType), Boolean?), Nothing))
                }).ToArray()
        End SyncLock
    End Function

    Friend Function KnowledgeProviderType(connectionId As String) As String
        SyncLock syncRoot
            Return FindConnection(connectionId).ProviderType
        End SyncLock
    End Function

    Friend Function GetConnectionInfo(connectionId As String) As Object
        SyncLock syncRoot
            Return ConnectionInfo(FindConnection(connectionId))
        End SyncLock
    End Function

    ''' <summary>
    ''' Takes no lock of its own; every caller already holds syncRoot.
    ''' </summary>
    Private Function ConnectionInfo(item As VdmMcpConnectionSnapshot) As Object
        Dim accessLevel = permissions(item.ConnectionId)
        Dim querySupport As Boolean? = CType(False, Boolean?)
        If accessLevel = VdmMcpAccessLevel.ReadOnlyQueries Then
            ' Same three-way result as HelpConnections: False, Nothing for an unidentified
            ' provider, or the policy answer.
            querySupport = If(Not String.IsNullOrWhiteSpace(item.ProviderType) AndAlso item.ProviderType <> "unknown",
                CType(VdmMcpSqlPolicy.SupportsReadOnlyProvider(item.ProviderType), Boolean?), Nothing)
        End If
        ' schema_rows_available uses a text compare, so "Unavailable" also counts as unavailable.
        Return New With {
            .connection_id = item.ConnectionId,
            .provider_type = item.ProviderType,
            .state_at_capture = item.StateAtCapture,
            .captured_at_utc = item.CapturedAtUtc,
            .schema_refreshed_at_utc = item.SchemaRefreshedAtUtc,
            .metadata_source = item.Source,
            .metadata_warnings = item.MetadataWarnings,
            .object_count = item.Objects.Count,
            .schema_rows_available = item.Source <> "unavailable",
            .access_level = If(accessLevel = VdmMcpAccessLevel.ReadOnlyQueries, "read_only", "schema_only"),
            .permissions = New With {.inspect_schema = True, .execute_queries = accessLevel >= VdmMcpAccessLevel.ReadOnlyQueries, .allow_writes = False},
            .query_execution_supported = querySupport,
            .query_policy = "Enabled profiles permit validated SELECT/CTE queries on supported native drivers, including Cache/IRIS. Native SQL Server also accepts local DECLARE/SET followed by one SELECT or stored-procedure EXEC. EXEC uses the connection's existing database permissions; MCP does not inspect or restrict procedure internals. Direct SQL writes remain blocked. Other providers retain their current rules.",
            .note = "Metadata is a snapshot. Call refresh_schema to retrieve current provider metadata. To use a newly saved Knowledge schema catalog, restart MCP sharing in VDM."}
    End Function

    Friend Function ListObjects(connectionId As String, filter As String, offset As Integer, limit As Integer) As Object
        ValidatePage(offset, limit)
        If filter IsNot Nothing AndAlso filter.Length > 256 Then Throw New McpException("Filter must be at most 256 characters.")
        Dim snapshot = FindConnection(connectionId)
        ' Matches the filter as a case-insensitive substring of Name or Schema and sorts by
        ' ObjectId ordinally so pages stay stable; with 250 matches, offset 200 and limit 100
        ' return 50 objects and next_offset Nothing.
        Dim filtered = snapshot.Objects.Where(Function(item) String.IsNullOrEmpty(filter) OrElse item.Name.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse item.Schema.Contains(filter, StringComparison.OrdinalIgnoreCase)).
            OrderBy(Function(item) item.ObjectId, StringComparer.Ordinal).ToArray()
        Return New With {
            .connection_id = snapshot.ConnectionId,
            .source = snapshot.Source,
            .captured_at_utc = snapshot.CapturedAtUtc,
            .total_matching_objects = filtered.Length,
            .next_offset = NextOffset(offset, limit, filtered.Length),
            .objects = filtered.Skip(offset).Take(limit).Select(Function(item) New With {
                .object_id = item.ObjectId, .catalog = item.Catalog, .schema = item.Schema,
                .name = item.Name, .kind = item.Kind, .column_count = item.Columns.Count
            }).ToArray()
        }
    End Function

    ''' <summary>
    ''' One offset/limit pair pages both columns and relationships: with 30 columns, 5
    ''' relationships, offset 0 and limit 20, next_column_offset is 20 and next_relationship_offset
    ''' is Nothing.
    ''' </summary>
    Friend Function DescribeObject(connectionId As String, objectId As String, offset As Integer, limit As Integer) As Object
        ValidatePage(offset, limit)
        Dim snapshot = FindConnection(connectionId)
        Dim objectItem = snapshot.Objects.FirstOrDefault(Function(candidate) String.Equals(candidate.ObjectId, objectId, StringComparison.Ordinal))
        If objectItem Is Nothing Then Throw New McpException("Object is unavailable. Use list_objects to obtain an exact object_id.")
        Return New With {
            .connection_id = snapshot.ConnectionId,
            .object_id = objectItem.ObjectId,
            .catalog = objectItem.Catalog,
            .schema = objectItem.Schema,
            .name = objectItem.Name,
            .kind = objectItem.Kind,
            .description = objectItem.Description,
            .source = snapshot.Source,
            .captured_at_utc = snapshot.CapturedAtUtc,
            .total_columns = objectItem.Columns.Count,
            .next_column_offset = NextOffset(offset, limit, objectItem.Columns.Count),
            .columns = objectItem.Columns.Skip(offset).Take(limit).ToArray(),
            .relationships = objectItem.Relationships.Skip(offset).Take(limit).ToArray(),
            .total_relationships = objectItem.Relationships.Count,
            .next_relationship_offset = NextOffset(offset, limit, objectItem.Relationships.Count),
            .note = "Unavailable column/key/relationship metadata is unknown; an empty list does not prove absence. Relationship source and confidence distinguish discovered and inferred metadata."
        }
    End Function

    ''' <summary>
    ''' Null and unknown ids get the same message, so a caller cannot tell whether an id exists but
    ''' is not cataloged.
    ''' </summary>
    Private Function FindConnection(connectionId As String) As VdmMcpConnectionSnapshot
        SyncLock syncRoot
            Dim snapshot As VdmMcpConnectionSnapshot = Nothing
            If connectionId Is Nothing OrElse Not connections.TryGetValue(connectionId, snapshot) Then
                Throw New McpException("Connection is unavailable or not approved for MCP.")
            End If
            Return snapshot
        End SyncLock
    End Function

    Private Shared Sub ValidatePage(offset As Integer, limit As Integer)
        ' Caps every page at 100 items.
        If offset < 0 OrElse limit < 1 OrElse limit > 100 Then Throw New McpException("offset must be nonnegative and limit must be between 1 and 100.")
    End Sub

    Private Shared Function NextOffset(offset As Integer, limit As Integer, count As Integer) As Integer?
        ' Widening to Long keeps the sum from overflowing Integer near its maximum; offset 0,
        ' limit 50, count 120 gives 50, while offset 100 gives Nothing.
        If CLng(offset) + limit < count Then Return offset + limit
        Return Nothing
    End Function
End Class
