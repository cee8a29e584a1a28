Option Compare Text

Imports System.Data.Common
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ''' <summary>
    ''' What test_schema_discovery_query reports: coverage and a small sample of the mapped
    ''' candidate, and whether the profile's saved Bridgit discovery SQL failed when re-run.
    ''' </summary>
    Friend NotInheritable Class DiscoveryQueryTest
        Public Property ConnectionId As String
        Public Property DatabaseName As String
        Public Property ProviderType As String
        Public Property TableCount As Integer
        Public Property ColumnCount As Integer
        Public Property RelationshipCount As Integer
        Public Property Sample As Object()
        Public Property SavedBridgitQuery As String = "none"
        Public Property SavedBridgitQueryError As String
        Public Property SavedFailingSchemaHash As String
    End Class

    ''' <summary>
    ''' The settings get_schema_discovery_settings shows: the saved discovery SQL and where it comes
    ''' from, the revision a save must quote, and the column contract a catalog SELECT returns.
    ''' </summary>
    Friend Function GetDiscoverySettings(connectionId As String) As Object
        Dim detail = ReadDiscoverySettingsDetail(connectionId)
        Return New With {
            .connection_id = connectionId, .readable = detail.Readable, .expected_revision = detail.ExpectedRevision,
            .source = detail.Source, .schema_sql = detail.Schema, .join_sql = detail.Joins,
            .bridgit_has_custom_schema = detail.BridgitHasCustomSchema, .bridgit_has_custom_joins = detail.BridgitHasCustomJoins,
            .legacy_mcp_override = detail.OverrideSchema.Length > 0 OrElse detail.OverrideJoins.Length > 0,
            .schema_column_contract = VdmMcpSchemaDiscovery.SchemaColumns,
            .join_column_contract = VdmMcpSchemaDiscovery.JoinColumns,
            .max_sql_length = MaxDiscoverySqlLength}
    End Function

    ''' <summary>
    ''' Runs a candidate discovery query (and join query) on its own connection with the read-only
    ''' policy and the mapping refresh_schema uses. A failure or an empty mapping throws with the
    ''' database's reason. When the profile has different saved Bridgit discovery SQL, that query is
    ''' re-run too: a working one is never replaced, so the test then fails; a failing one (or the
    ''' driver-metadata setting) is reported by its hash, which a later save must quote.
    ''' </summary>
    Friend Async Function TestDiscoveryQueryAsync(connectionId As String, schemaSql As String, joinSql As String,
                                                  factory As Func(Of DbConnection), approval As VdmMcpExecutionApproval,
                                                  expectedRevision As String, verify As Action,
                                                  token As Threading.CancellationToken) As Task(Of DiscoveryQueryTest)
        verify()
        Dim detail = ReadDiscoverySettingsDetail(connectionId)
        If Not String.IsNullOrWhiteSpace(expectedRevision) AndAlso expectedRevision <> detail.ExpectedRevision Then _
            Throw New McpException("Knowledge changed since get_schema_discovery_settings. Read the settings again; nothing was tested.")
        Using connection = factory()
            Await connection.OpenAsync(token).ConfigureAwait(False)
            Dim result As New DiscoveryQueryTest With {.ConnectionId = connectionId, .DatabaseName = connection.Database,
                                                       .ProviderType = connection.GetType().FullName}
            Dim candidate As VdmMcpConnectionSnapshot
            Try
                candidate = VdmMcpSchemaDiscovery.Capture(connectionId, connection, (schemaSql, joinSql), verify, token)
            Catch ex As Exception When TypeOf ex Is DbException OrElse TypeOf ex Is InvalidOperationException
                token.ThrowIfCancellationRequested()
                Throw New McpException("The discovery query failed on " & connectionId & ": " & VdmMcpSchemaDiscovery.DescribeFailure(ex))
            End Try
            If candidate.Objects.Count = 0 Then _
                Throw New McpException("The discovery query ran but mapped no tables. Alias the catalog columns to the schema column contract (TableName, ColumnName, ...).")
            result.TableCount = candidate.Objects.Count
            result.ColumnCount = candidate.Objects.Sum(Function(item) item.Columns.Count)
            result.RelationshipCount = candidate.Objects.SelectMany(Function(item) item.Relationships).Distinct().Count()
            result.Sample = candidate.Objects.Take(10).Select(Function(item) CObj(New With {
                .table = If(item.Schema.Length > 0, item.Schema & ".", "") & item.Name, .kind = item.Kind,
                .columns = item.Columns.Take(10).Select(Function(column) column.Name).ToArray(), .column_count = item.Columns.Count})).ToArray()

            Dim saved = If(detail.BridgitSchema, "")
            If saved.Trim().Length > 0 AndAlso NormalizeDiscoverySql(saved) <> NormalizeDiscoverySql(schemaSql) Then
                If Not VdmMcpSchemaDiscovery.IsQuery(saved) Then
                    result.SavedBridgitQuery = "generic_driver_metadata"
                Else
                    Try
                        Dim savedSnapshot = VdmMcpSchemaDiscovery.Capture(connectionId, connection, (saved, detail.BridgitJoins), verify, token)
                        If savedSnapshot.Objects.Count > 0 Then _
                            Throw New McpException("The profile's saved discovery query works on this database (" & savedSnapshot.Objects.Count &
                                                   " tables). MCP never replaces a working discovery query; change it in Edit Knowledge > Schema Discovery.")
                        result.SavedBridgitQuery = "maps_no_tables"
                    Catch ex As Exception When TypeOf ex Is DbException OrElse TypeOf ex Is InvalidOperationException
                        token.ThrowIfCancellationRequested()
                        result.SavedBridgitQuery = "fails"
                        result.SavedBridgitQueryError = VdmMcpSchemaDiscovery.DescribeFailure(ex)
                    End Try
                End If
                result.SavedFailingSchemaHash = DiscoveryQueryHash(saved)
            End If
            verify()
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Drops what was prepared for the external index: it was built against the schema being
    ''' replaced.
    ''' </summary>
    Friend Sub Clear()
        SyncLock gate
            preparations.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs as a refreshed schema is published with a writable Knowledge store: the knowledge
    ''' refresh that follows starts without preparations of the previous schema.
    ''' </summary>
    Friend Sub BeginStartupRefresh()
        Clear()
    End Sub

    ''' <summary>A missing, null, blank or empty-array value.</summary>
    Private Shared Function IsNullValue(value As Newtonsoft.Json.Linq.JToken) As Boolean
        If value Is Nothing OrElse value.Type = Newtonsoft.Json.Linq.JTokenType.Null OrElse value.Type = Newtonsoft.Json.Linq.JTokenType.Undefined Then Return True
        If value.Type = Newtonsoft.Json.Linq.JTokenType.Array Then Return Not value.HasValues
        Return value.Type = Newtonsoft.Json.Linq.JTokenType.String AndAlso String.IsNullOrWhiteSpace(CStr(value))
    End Function

    ''' <summary>
    ''' Cosine similarity of the query vector and the entry's stored embedding (0 when either has
    ''' no length).
    ''' </summary>
    Private Shared Function Dot(query As List(Of Single), entry As KnowledgeRetrievalIndexEntry, queryNorm As Double) As Double
        Dim vector = entry.Embedding
        If vector Is Nothing OrElse vector.Count <> query.Count OrElse queryNorm <= 0 Then Return 0
        Dim sum As Double = 0, norm As Double = 0
        For index = 0 To query.Count - 1
            sum += CDbl(query(index)) * vector(index)
            norm += CDbl(vector(index)) * vector(index)
        Next
        If norm <= 0 Then Return 0
        Return sum / (queryNorm * Math.Sqrt(norm))
    End Function

    ''' <summary>One document of the external index as external_documents lists it (the SQLite store's page shape).</summary>
    Private Shared Function ExternalSummary(entry As KnowledgeRetrievalIndexEntry) As Object
        Return New With {.document_id = DocumentId(entry), .category = entry.Category, .entry_id = entry.SourceId,
                         .text_revision = TextRevision(entry), .characters = If(entry.RetrievalText, "").Length,
                         .has_embedding = entry.Embedding IsNot Nothing AndAlso entry.Embedding.Count > 0}
    End Function

    ''' <summary>Removes the legacy JSON vector file once the index lives in its SQLite store.</summary>
    Private Shared Sub RemoveSupportFiles(legacy As String)
        For Each path In {legacy, legacy & ".tmp"}
            CheckPaths(path)
            If IO.File.Exists(path) Then IO.File.Delete(path)
        Next
    End Sub

    ''' <summary>The background part of an external index preparation; it takes the gate like every other operation.</summary>
    Private Function PrepareExternal(operation As String, request As VdmMcpKnowledgeRequest, verify As Action) As Object
        SyncLock gate
            Return RunExternalKnowledge(operation, request, verify, Threading.CancellationToken.None)
        End SyncLock
    End Function

    ''' <summary>The error object an MCP tool result carries for this failure.</summary>
    Private Shared Function StructuredErrorPayload(failure As Exception) As Text.Json.JsonElement?
        Dim result = VdmMcpApplicationErrors.Create("prepare_external_knowledge_index", failure)
        Dim payload As Text.Json.JsonElement = Nothing
        If result.StructuredContent.HasValue AndAlso result.StructuredContent.Value.TryGetProperty("error", payload) Then Return payload
        Return Nothing
    End Function

    ''' <summary>
    ''' Only memories scoped to the connection profile reach MCP; session and personal (user)
    ''' memories stay in VDM.
    ''' </summary>
    Private Shared Function CanUseMemoryScope(profile As ConnectionKnowledgeProfile, item As KnowledgeUserMemory) As Boolean
        Return item IsNot Nothing AndAlso ConnectionKnowledgeStore.NormalizeMemoryScope(item.Scope) = "profile"
    End Function

End Class
