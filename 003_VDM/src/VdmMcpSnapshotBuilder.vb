' Builds one schema snapshot per approved connection profile. It starts from the app's cached
' table, view and column metadata. When a saved schema catalog holds any tables, the snapshot's
' objects come from that catalog instead. AvailableProfiles feeds Capture, and each requested name
' is checked against it before anything is read. One stale name therefore fails the whole call
' rather than returning partial results. Each snapshot is filled in order: mapper output, then
' provider type and connection state, then catalog objects.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Linq

Partial Friend Module VdmMcpSnapshotBuilder

    ''' <summary>
    ''' Merges configured profile names with live app connection names, drops blank names, and
    ''' collapses names that differ only in case, keeping the first one seen. The result is sorted
    ''' case-insensitively, so "Sales", "sales" and "" yield just "Sales".
    ''' </summary>
    Friend Function AvailableProfiles() As String()
        Dim profiles = GlobalVars.GetConnectionProfiles().
            Cast(Of String)().
            ToList()

        ' AppConnections can be Nothing, and then only the configured profiles count.
        If Not GlobalVars.AppConnections Is Nothing Then
            profiles.AddRange(GlobalVars.AppConnections.Connections.
                Select(Function(item) item.ConnectionName))
        End If

        Return profiles.
            Where(Function(name) Not String.IsNullOrWhiteSpace(name)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).
            ToArray()
    End Function

    ''' <summary>
    ''' Returns snapshots in the order each name first appears in approvedProfiles, and throws
    ''' before returning anything if any name is unknown.
    ''' </summary>
    Friend Function Capture(approvedProfiles As IEnumerable(Of String)) As List(Of VdmMcpConnectionSnapshot)
        Dim available = New HashSet(Of String)(AvailableProfiles(), StringComparer.OrdinalIgnoreCase)
        Dim snapshots As New List(Of VdmMcpConnectionSnapshot)

        ' A repeated name in a different case is handled once, so "Prod" and "PROD" produce a
        ' single snapshot.
        For Each profile In approvedProfiles.Distinct(StringComparer.OrdinalIgnoreCase)
            If Not available.Contains(profile) Then
                Throw New InvalidOperationException("A selected profile is no longer available. Reload the profile list.")
            End If

            Dim connection = GlobalVars.AppConnections?.ReturnConnection(profile)
            ' The mapper receives copies of the cached DataTables, so it cannot change the
            ' connection's own cache. A missing connection or table passes Nothing.
            Dim snapshot = VdmMcpSchemaMapper.FromCachedMetadata(
                profile,
                connection?.SchemaTables?.Copy(),
                connection?.SchemaViews?.Copy(),
                connection?.SchemaColumns?.Copy())

            ' Provider type and open or closed state are read only from a DbConnection. A
            ' connection object of any other kind gives "unknown". With no connection at all,
            ' StateAtCapture keeps whatever the mapper set.
            Dim live = TryCast(connection?.DConnection?.Connection, DbConnection)
            If Not live Is Nothing Then
                snapshot.ProviderType = live.GetType().FullName
                snapshot.StateAtCapture = If(live.State = ConnectionState.Open, "open", "closed")
            ElseIf Not connection Is Nothing Then
                snapshot.StateAtCapture = "unknown"
            End If

            Dim store As New ConnectionKnowledgeStore(profile)
            Dim knowledgeProfile = store.LoadProfile()
            Dim schemaCatalog = store.LoadSchemaCatalog(knowledgeProfile.SchemaDiscoveryQuery)
            ' A catalog that is missing or has zero tables leaves the mapper's objects in place.
            If Not schemaCatalog Is Nothing AndAlso Not schemaCatalog.Tables Is Nothing AndAlso schemaCatalog.Tables.Count > 0 Then
                snapshot.Source = "vdm_saved_schema_catalog"
                If schemaCatalog.LastRefreshedAtUtc.HasValue Then
                    ' The stored time is treated as UTC whatever its Kind, so the resulting offset
                    ' is zero.
                    snapshot.SchemaRefreshedAtUtc = New DateTimeOffset(
                        DateTime.SpecifyKind(schemaCatalog.LastRefreshedAtUtc.Value, DateTimeKind.Utc))
                End If
                snapshot.Objects = schemaCatalog.Tables.
                    Where(Function(item) Not item Is Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key)).
                    Select(Function(table)
                               Dim item = New VdmMcpObjectSnapshot With {
                                   .ObjectId = VdmMcpSchemaMapper.ObjectId("", "", table.Key, table.ObjectType),
                                   .Name = table.Key,
                                   .Kind = If(String.IsNullOrWhiteSpace(table.ObjectType), "unknown", table.ObjectType),
                                   .Description = If(table.Description, ""),
                                   .Columns = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)).
                                       Where(Function(column) Not column Is Nothing).
                                       Select(Function(column) New VdmMcpColumnSnapshot With {
                                           .Name = column.Name,
                                           .DataType = column.DataType,
                                           .Description = If(column.Description, ""),
                                           .IsNullable = column.IsNullable,
                                           .IsPrimaryKey = If(column.IsPrimaryKey, New Boolean?(True), Nothing)
                                       }).
                                       ToList(),
                                   .Relationships = If(schemaCatalog.Relationships, New List(Of ReportBuilderSchemaRelationshipMetadata)).
                                       Where(Function(link) Not link Is Nothing AndAlso
                                           (String.Equals(link.FromTable, table.Key, StringComparison.OrdinalIgnoreCase) OrElse
                                            String.Equals(link.ToTable, table.Key, StringComparison.OrdinalIgnoreCase))).
                                       Select(Function(link) New VdmMcpRelationshipSnapshot With {
                                           .FromObject = link.FromTable,
                                           .FromColumn = link.FromColumn,
                                           .ToObject = link.ToTable,
                                           .ToColumn = link.ToColumn,
                                           .Kind = link.RelationshipType,
                                           .Source = link.Source,
                                           .Confidence = link.Confidence
                                       }).
                                       ToList()
                               }
                               Return item
                           End Function).
                    ToList()
            End If

            snapshots.Add(snapshot)
        Next

        Return snapshots
    End Function

End Module
