' Keeps the approved connection snapshots and their access levels behind one lock, and answers
' schema, identity and paging requests from them. ReplaceSnapshots swaps both dictionaries and
' increments a version counter. RequireApproval gives callers that version before slow metadata
' work, and UpdateLiveSnapshot publishes a refreshed snapshot only if no swap happened in between.
' Query execution follows the same pattern: AuthorizeExecution issues a token holding the version
' and access level, and VerifyExecutionApproval rejects that token once sharing has changed.
' Option Compare Text makes string =, <> and Select Case comparisons here case-insensitive.
Option Compare Text

Imports ModelContextProtocol

''' <summary>Independent live schema services for enabled provider sessions.</summary>
Partial Friend NotInheritable Class VdmMcpSchemaService
	''' <summary>
	''' Guards connections, permissions and approvalVersion. Methods that call each other, such as
	''' VerifyExecutionApproval into AuthorizeExecution and most methods into FindConnection,
	''' re-enter this lock on the same thread, which SyncLock allows.
	''' </summary>
	Private ReadOnly syncRoot As New Object()
	''' <summary>
	''' Keyed case-insensitively by connection id. ReplaceSnapshots replaces the whole dictionary,
	''' while UpdateLiveSnapshot may only overwrite ids that are already present.
	''' </summary>
	Private connections As New Dictionary(Of String, VdmMcpConnectionSnapshot)(
		StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Only ReplaceSnapshots increments this. A captured value that still matches therefore shows
	''' the approved set was not swapped, and live snapshot updates leave it unchanged.
	''' </summary>
	Private approvalVersion As Long
	''' <summary>
	''' Built from the same keys as connections, so it can be indexed directly once a connection
	''' lookup has succeeded.
	''' </summary>
	Private permissions As New Dictionary(Of String, VdmMcpAccessLevel)(
		StringComparer.OrdinalIgnoreCase)

	''' <summary>Returns a copy that excludes live provider connections.</summary>
	Friend Function QueryFeedbackSchema(connectionId As String) _
			As VdmMcpConnectionSnapshot
		SyncLock syncRoot
			Dim item = FindConnection(connectionId)
			' Only Source and DiscoveryCatalog are copied; every other property of the result
			' keeps its default. Unknown or null ids throw through FindConnection.
			Return New VdmMcpConnectionSnapshot With {
				.Source = item.Source,
				.DiscoveryCatalog = item.DiscoveryCatalog}
		End SyncLock
	End Function

	''' <summary>Verifies an object id in the active schema snapshot.</summary>
	Friend Function ContainsObject(connectionId As String, objectId As String) _
			As Boolean
		SyncLock syncRoot
			Dim snapshot As VdmMcpConnectionSnapshot = Nothing
			' Returns False rather than throwing for a null or unapproved connection. The object
			' id must match exactly, including case, unlike the connection id.
			Return connectionId IsNot Nothing AndAlso
				connections.TryGetValue(connectionId, snapshot) AndAlso
				snapshot.Objects.Any(Function(item)
					Return String.Equals(item.ObjectId, objectId, StringComparison.Ordinal)
				End Function)
		End SyncLock
	End Function

	''' <summary>Returns the actual provider identity or Nothing for disabled profiles.</summary>
	Friend Function DiagnosticProvider(connectionId As String) As String
		SyncLock syncRoot
			Dim snapshot As VdmMcpConnectionSnapshot = Nothing
			Return If(connectionId IsNot Nothing AndAlso
				connections.TryGetValue(connectionId, snapshot),
				snapshot.ProviderType,
				Nothing)
		End SyncLock
	End Function

	''' <summary>Returns the actual profile identity or Nothing for disabled profiles.</summary>
	Friend Function DiagnosticConnection(connectionId As String) As String
		SyncLock syncRoot
			Dim snapshot As VdmMcpConnectionSnapshot = Nothing
			' Because the lookup ignores case, this returns the stored spelling: input "sales"
			' returns "Sales" if the profile was approved under that name.
			Return If(connectionId IsNot Nothing AndAlso
				connections.TryGetValue(connectionId, snapshot),
				snapshot.ConnectionId,
				Nothing)
		End SyncLock
	End Function

	''' <summary>Atomically replaces the approved live snapshots.</summary>
	Friend Sub ReplaceSnapshots(snapshots _
			As IEnumerable(Of VdmMcpConnectionSnapshot),
			Optional accessLevels _
			As IDictionary(Of String, VdmMcpAccessLevel) = Nothing)
		' Built before taking the lock, so any validation failure below leaves the previous state
		' untouched. Ids that differ only by case collide here, and ToDictionary throws.
		Dim replacement = snapshots.ToDictionary(Function(item)
			Return item.ConnectionId
		End Function, StringComparer.OrdinalIgnoreCase)
		Dim accessReplacement _
			= New Dictionary(Of String, VdmMcpAccessLevel)(
			StringComparer.OrdinalIgnoreCase)

		' When accessLevels is Nothing, every profile gets SchemaOnly. When it is supplied, a
		' profile without an entry rejects the whole replacement.
		For Each identifier In replacement.Keys
			Dim access = VdmMcpAccessLevel.SchemaOnly
			If accessLevels IsNot Nothing AndAlso
				Not accessLevels.TryGetValue(identifier, access) Then
				Throw New ArgumentException(
					"Every shared profile needs an access level.")
			End If
			' Relies on the enum's numeric order; values outside the SchemaOnly to ReadWriteSql
			' range are rejected.
			If access < VdmMcpAccessLevel.SchemaOnly OrElse
				access > VdmMcpAccessLevel.ReadWriteSql Then
				Throw New ArgumentException(
					"Invalid shared profile access level.")
			End If
			' ReadWriteSql is stored as ReadOnlyQueries, so callers only ever report read_only or
			' schema_only, and allow_writes stays False.
			If access = VdmMcpAccessLevel.ReadWriteSql Then
				access = VdmMcpAccessLevel.ReadOnlyQueries
			End If
			accessReplacement.Add(identifier, access)
		Next

		' The snapshots, the permissions and the version change together under one lock, so
		' readers never pair snapshots from one approval with permissions from another.
		SyncLock syncRoot
			connections = replacement
			permissions = accessReplacement
			approvalVersion += 1
		End SyncLock
	End Sub

	''' <summary>Captures live status versions before slow metadata work.</summary>
	Friend Function RequireApproval(connectionId As String) As Long
		' Throws for an unapproved id. The returned version is what UpdateLiveSnapshot expects
		' after the slow work.
		SyncLock syncRoot
			FindConnection(connectionId)
			Return approvalVersion
		End SyncLock
	End Function

	''' <summary>Authorizes query execution at the current approval version.</summary>
	Friend Function AuthorizeExecution(connectionId As String) _
			As VdmMcpExecutionApproval
		SyncLock syncRoot
			FindConnection(connectionId)
			' Indexing directly works because FindConnection just confirmed the id. SchemaOnly
			' blocks execution, while the schema tools keep working.
			Dim access = permissions(connectionId)
			If access = VdmMcpAccessLevel.SchemaOnly Then
				Throw New McpException(
					"Query execution is disabled for this connection. The VDM " &
					"user must change its MCP access level; schema and view " &
					"tools remain available.")
			End If
			Return New VdmMcpExecutionApproval With {
				.Version = approvalVersion,
				.AccessLevel = access}
		End SyncLock
	End Function

	''' <summary>Verifies an execution approval still matches current sharing state.</summary>
	Friend Sub VerifyExecutionApproval(connectionId As String,
			approval As VdmMcpExecutionApproval)
		SyncLock syncRoot
			' Re-authorizing also throws if the connection was removed or downgraded. A changed
			' version, for example approval 4 against current 5, rejects the request even when the
			' access level is unchanged.
			Dim current = AuthorizeExecution(connectionId)
			If current.Version <> approval.Version OrElse
				current.AccessLevel <> approval.AccessLevel Then
				Throw New McpException(
					"MCP access changed during this request. Check the current " &
					"enabled profiles before retrying.")
			End If
		End SyncLock
	End Sub

	''' <summary>Publishes a live target snapshot for the current response.</summary>
	Friend Sub UpdateLiveSnapshot(snapshot As VdmMcpConnectionSnapshot,
			expectedApprovalVersion As Long)
		SyncLock syncRoot
			' Rejects publishing if ReplaceSnapshots ran after RequireApproval returned the
			' expected version, so a refresh started under an old approval cannot write into the
			' new set.
			If expectedApprovalVersion <> approvalVersion Then _
				Throw New McpException(
					"Sharing approvals changed. Retry after checking the current connection list.")
			' An unknown id throws here instead of adding a new connection.
			FindConnection(snapshot.ConnectionId)
			' The callback runs under the lock before the entry is replaced; if it throws, the old
			' snapshot stays published. It is cleared so the stored snapshot does not keep it.
			snapshot.BeforePublish?.Invoke()
			snapshot.BeforePublish = Nothing
			connections(snapshot.ConnectionId) = snapshot
		End SyncLock
	End Sub

	''' <summary>Lists available schema contents, not a query/write permission grant.</summary>
	Friend Function ListConnections() As Object
		' Sorted case-insensitively by id. ConnectionInfo is called while the lock is held because
		' it reads permissions without locking.
		SyncLock syncRoot
			Return New With {
				.connections = connections.Values.OrderBy(Function(item)
					Return item.ConnectionId
				End Function, StringComparer.OrdinalIgnoreCase) _
				.Select(Function(item)
					Return ConnectionInfo(item)
				End Function).ToArray(),
				.scope = "Independent MCP connection, schema and view services. " &
					"execute_query requires the profile's query permission. Desktop " &
					"display requires an explicit show_view_in_vdm request."}
		End SyncLock
	End Function

	''' <summary>Returns the minimal profile identity needed before showing a view.</summary>
	Friend Function HelpConnections() As VdmMcpHelpConnection()
		SyncLock syncRoot
			' SupportsQueryExecution has three possible values. It is False unless the profile has
			' ReadOnlyQueries, Nothing when the provider type is blank or "unknown" in any case,
			' and otherwise the VdmMcpSqlPolicy result for that provider.
			Return connections.Values.OrderBy(Function(item)
				Return item.ConnectionId
			End Function, StringComparer.OrdinalIgnoreCase) _
				.Select(Function(item) New VdmMcpHelpConnection With {
					.ConnectionId = item.ConnectionId,
					.AccessLevel = If(permissions(item.ConnectionId) _
						= VdmMcpAccessLevel.ReadOnlyQueries,
						"read_only",
						"schema_only"),
					.ExecuteQueries = permissions(item.ConnectionId) >=
						VdmMcpAccessLevel.ReadOnlyQueries,
					.AllowWrites = False,
					.SupportsQueryExecution =
						If(permissions(item.ConnectionId) <>
						VdmMcpAccessLevel.ReadOnlyQueries,
						False,
						If(Not String.IsNullOrWhiteSpace(item.ProviderType) AndAlso
						item.ProviderType <> "unknown",
						VdmMcpSqlPolicy.SupportsReadOnlyProvider(item.ProviderType),
						CType(Nothing, Boolean?)))}).ToArray()
		End SyncLock
	End Function

	''' <summary>Returns the active provider for generated SQL help.</summary>
	Friend Function KnowledgeProviderType(connectionId As String) As String
		SyncLock syncRoot
			Return FindConnection(connectionId).ProviderType
		End SyncLock
	End Function

	''' <summary>Reports live identity and access limits for a written SQL profile.</summary>
	Friend Function GetConnectionInfo(connectionId As String) As Object
		SyncLock syncRoot
			Return ConnectionInfo(FindConnection(connectionId))
		End SyncLock
	End Function

	''' <summary>
	''' Callers must hold syncRoot, because this reads permissions directly. ListConnections and
	''' GetConnectionInfo share it, so both report the same fields.
	''' </summary>
	Private Function ConnectionInfo(item As VdmMcpConnectionSnapshot) As Object
		Dim access = permissions(item.ConnectionId)
		' Stays False for schema-only profiles; ReadOnlyQueries profiles get the same three-way
		' rule as HelpConnections.
		Dim queryRead As Boolean? = False
		If access = VdmMcpAccessLevel.ReadOnlyQueries Then _
			queryRead = If(
				Not String.IsNullOrWhiteSpace(item.ProviderType) AndAlso
				item.ProviderType <> "unknown",
				VdmMcpSqlPolicy.SupportsReadOnlyProvider(item.ProviderType),
				CType(Nothing, Boolean?))
		Dim providerGuidance As String =
			"Enabled profiles permit validated SELECT/CTE queries on " &
			"supported native drivers, including Cache/IRIS, or one named " &
			"stored procedure on any provider. SQL Server accepts local " &
			"DECLARE/SET followed by one SELECT or EXEC; other providers accept " &
			"CALL name(args), EXEC name args or {CALL name(args)}. Procedures " &
			"use the connection's existing database permissions; MCP does not " &
			"inspect or restrict procedure internals. Submit read-only SQL only; " &
			"MCP rejects recognized write statements and batches, but the " &
			"connection's database permissions are the real limit."
		' These cases match regardless of case; any other provider keeps the generic guidance.
		Select Case item.ProviderType
			Case VdmMcpAceConnection.ProviderType
				providerGuidance =
					"InterProse ACE permits one validated PostgreSQL SELECT/CTE " &
					"through the saved report runner. Typed parameter binding is " &
					"unavailable. The ACE report row limit may apply."
			Case VdmMcpRevqConnection.ProviderType
				providerGuidance =
					"RevQ SaaS permits one validated read-only SELECT/CTE " &
					"through the saved Reports Data Service. Typed parameter " &
					"binding is unavailable."
		End Select
		' schema_available is False only when Source equals "unavailable", compared without regard
		' to case.
		Return New With {
			.connection_id = item.ConnectionId,
			.provider_type = item.ProviderType,
			.state_at_capture = item.StateAtCapture,
			.captured_at_utc = item.CapturedAtUtc,
			.schema_refreshed_at_utc = item.SchemaRefreshedAtUtc,
			.schema_source = item.Source,
			.metadata_warnings = item.MetadataWarnings,
			.object_count = item.Objects.Count,
			.schema_available = item.Source <> "unavailable",
			.access_level = If(access = VdmMcpAccessLevel.ReadOnlyQueries,
			"read_only",
			"schema_only"),
			.permissions = New With {
				.schema = True,
				.execute_queries =
				(access >= VdmMcpAccessLevel.ReadOnlyQueries),
				.allow_writes = False},
			.supports_query_execution = queryRead,
			.query_execution_note = providerGuidance,
			.note =
			"Call refresh_schema for this profile's current discovery metadata. " &
			"Use describe_object for field descriptions and available " &
			"relationships; check metadata_warnings for incomplete coverage."
		}
	End Function

	''' <summary>Pages object summaries without full columns or relationships.</summary>
	Friend Function ListObjects(connectionId As String,
			filter As String,
			offset As Integer,
			limit As Integer) As Object
		' Paging is checked before the connection lookup, so a bad offset or limit throws even for
		' an unknown connection.
		ValidatePage(offset, limit)
		If filter IsNot Nothing AndAlso filter.Length > 256 Then _
			Throw New McpException("Filter must be at most 256 characters.")
		' Filtering and paging run outside the lock on this one snapshot reference, so a
		' concurrent UpdateLiveSnapshot does not alter this response.
		Dim snapshot = FindConnection(connectionId)
		' A null or empty filter keeps every object; otherwise a case-insensitive substring of
		' Name or Schema matches. Ordinal ObjectId ordering keeps pages stable between calls.
		Dim selected = snapshot.Objects.Where(Function(item)
			Return String.IsNullOrEmpty(filter) OrElse
				item.Name.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse
				item.Schema.Contains(filter, StringComparison.OrdinalIgnoreCase)
		End Function).OrderBy(Function(item)
			Return item.ObjectId
		End Function, StringComparer.Ordinal).ToArray()
		' total counts all filtered objects, not just the page. With 250 matches, offset 200 and
		' limit 100 give 50 objects and no next_offset, while offset 100 gives next_offset 200.
		Return New With {
			.connection_id = snapshot.ConnectionId,
			.schema_source = snapshot.Source,
			.captured_at_utc = snapshot.CapturedAtUtc,
			.total = selected.Length,
			.next_offset = NextOffset(offset, limit, selected.Length),
			.objects = selected.Skip(offset).Take(limit).Select(Function(item) New With {
				.object_id = item.ObjectId,
				.catalog = item.Catalog,
				.schema = item.Schema,
				.name = item.Name,
				.kind = item.Kind,
				.column_count = item.Columns.Count
			}).ToArray()}
	End Function

	''' <summary>Pages full columns and relationships for one object.</summary>
	Friend Function DescribeObject(connectionId As String,
			objectId As String,
			offset As Integer,
			limit As Integer) As Object
		ValidatePage(offset, limit)
		Dim snapshot = FindConnection(connectionId)
		Dim item = snapshot.Objects.FirstOrDefault(Function(candidate)
			Return String.Equals(candidate.ObjectId, objectId, StringComparison.Ordinal)
		End Function)
		If item Is Nothing Then _
			Throw New McpException(
				"Object is unavailable. Use list_objects to obtain an exact object_id.")
		' One offset and limit page both the columns and the relationships, each with its own next
		' offset. With 30 columns, 5 relationships, offset 0 and limit 10, next_offset is 10 and
		' next_relationship_offset is Nothing; offset 10 returns no relationships.
		Return New With {
			.connection_id = snapshot.ConnectionId,
			.object_id = item.ObjectId,
			.catalog = item.Catalog,
			.schema = item.Schema,
			.name = item.Name,
			.kind = item.Kind,
			.description = item.Description,
			.schema_source = snapshot.Source,
			.captured_at_utc = snapshot.CapturedAtUtc,
			.total_columns = item.Columns.Count,
			.next_offset = NextOffset(offset, limit, item.Columns.Count),
			.columns = DescribedColumns(item).Skip(offset).Take(limit).ToArray(),
			.relationships = item.Relationships.Skip(offset).Take(limit).ToArray(),
			.total_relationships = item.Relationships.Count,
			.next_relationship_offset = NextOffset(offset, limit, item.Relationships.Count),
			.note =
			"Unavailable column/key/relationship metadata is unknown; an " &
			"empty list does not prove absence. Relationship source and " &
			"confidence distinguish discovered and inferred metadata."}
	End Function

	Friend Shared Function DescribedColumns(item As VdmMcpObjectSnapshot) _
			As IEnumerable(Of VdmMcpColumnSnapshot)
		' If no column is known to be a primary key, unknown (Nothing) flags stay unknown.
		If Not item.Columns.Any(
			Function(column) column.IsPrimaryKey.GetValueOrDefault()) Then _
			Return item.Columns
		' Once any column is a known key, unknown flags become False and known values stay as they
		' are. For example, A True, B Nothing and C False become True, False and False.
		Return item.Columns.Select(Function(column)
			Return If(column.IsPrimaryKey.HasValue,
				column, column.WithPrimaryKey(False))
		End Function)
	End Function

	Private Function FindConnection(connectionId As String) _
			As VdmMcpConnectionSnapshot
		SyncLock syncRoot
			Dim item As VdmMcpConnectionSnapshot = Nothing
			' The null check comes first because a Dictionary lookup throws on a null key; both
			' failures produce the same McpException.
			If connectionId Is Nothing OrElse
				Not connections.TryGetValue(connectionId, item) Then _
				Throw New McpException(
					"Connection is unavailable or not approved for MCP.")
			Return item
		End SyncLock
	End Function

	''' <summary>Returns a copy of the exact schema/view snapshot sent to hosted MCP.</summary>
	Friend Function CapturedSchema(connectionId As String) _
			As VdmMcpConnectionSnapshot
		SyncLock syncRoot
			Return FindConnection(connectionId).CopySnapshot()
		End SyncLock
	End Function

	Private Shared Sub ValidatePage(offset As Integer, limit As Integer)
		' Each page holds 1 to 100 items. An offset past the total is accepted and returns an
		' empty page.
		If offset < 0 OrElse limit < 1 OrElse limit > 100 Then
			Throw New McpException(
				"offset must be nonnegative and limit must be between 1 and 100.")
		End If
	End Sub

	Private Shared Function NextOffset(offset As Integer,
			limit As Integer,
			count As Integer) As Integer?
		' The sum is computed as a Long, so an offset near Integer.MaxValue cannot overflow;
		' offset + limit is returned only when it is below count, so it fits. Offset 100 and limit
		' 50 give Nothing for count 120, and 150 for count 151.
		Return If(CLng(offset) + limit < count, offset + limit, CType(Nothing, Integer?))
	End Function
End Class
