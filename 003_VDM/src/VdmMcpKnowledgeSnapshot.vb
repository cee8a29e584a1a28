' Holds an in-memory copy of a connection's saved knowledge, flattened into categorized entries
' whose content is compact JSON built from allow-listed fields, and answers context, paged list
' and chunked get requests from it. FromSources reads the native document first with origin
' "bridgit", then switches readingSource to "mcp" and reads the owned document, so owned ids carry
' an "mcp:" prefix. Every record passes through ReadProfile's allow-lists and then Add's prefix,
' uniqueness and size checks. Capture turns load failures into an empty "unavailable" snapshot.
' Read serves "context" in any state, but "list" and "get" need state "ready" and the caller's
' snapshot_revision, so callers read context first. Option Compare Text makes every = and <>
' string comparison here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text.Json
Imports ModelContextProtocol
Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class VdmMcpKnowledgeSnapshot
    ''' <summary>
    ''' One flattened record: Content is the serialized allow-listed JSON, Origin is the
    ''' readingSource in effect when it was added, and Title is at most 240 characters.
    ''' </summary>
    Private Class Entry
        Friend Category As String
        Friend Id As String
        Friend Title As String
        Friend Active As Boolean
        Friend Content As String
        Friend Origin As String
    End Class

    Private ReadOnly entries As New List(Of Entry)
    ''' <summary>
    ''' Keys are "category:id" compared ordinally, so ids differing only in case are separate
    ''' entries, while a repeat of the same key in either document aborts the read.
    ''' </summary>
    Private ReadOnly identifiers As New HashSet(Of String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Becomes "ready" or "unavailable" through the factory methods; only "ready" lets Read serve
    ''' list and get.
    ''' </summary>
    Private Property State As String = "missing"
    Private Property Revision As String
    ''' <summary>
    ''' Flipped to "mcp" by FromSources between its two reads; Add uses it both for the id prefix
    ''' and for Entry.Origin.
    ''' </summary>
    Private readingSource As String = "bridgit"
    Private ownedRevision As String
    Private nativeRevision As String
    ''' <summary>
    ''' Per-category allow-list of copied properties; its keys plus "instructions" are the only
    ''' categories Read accepts, and their order sets the category order in the context reply.
    ''' </summary>
    Private Shared ReadOnly Fields As New Dictionary(Of String, String()) From {
        {"join_rules", {"Id", "Source", "FromTable", "FromColumn", "JoinType", "ToTable", "ToColumn", "AppliesWhen", "Notes", "JoinStatement", "IsEnabled", "IsPreferred", "DiscoveredAtUtc", "QuarantinedAtUtc", "QuarantineReason", "QuarantineSchemaFingerprint"}},
        {"schema_vocabulary", {"Id", "CreatedAtUtc", "LastUsedAtUtc", "Term", "Variants", "Scope", "AppliesTo", "Notes", "Meaning", "Units", "RowGrain", "RelationshipMultiplicity", "AggregationGuidance", "EvidenceSource", "IsEnabled", "Source", "ConfidenceScore"}},
        {"example_reports", {"Id", "Name", "Description", "UserRequest", "SqlTemplate", "SourceSqlTemplate", "SourceSqlSha256", "SourceKind", "SourceViewName", "FinishedReportDescription", "VisualizeDescription"}},
        {"successful_queries", {"Id", "CreatedAtUtc", "LastUsedAtUtc", "UseCount", "VariantCount", "UserRequest", "ProviderKind", "ProviderVersion", "SchemaFingerprint", "ValidationSource", "ResultRowCount", "ConfidenceScore", "RepairLineage", "DisabledAtUtc", "DisabledReason", "Title", "Description", "SearchPhrases", "OutputSummary", "FilterSummary", "Explanation", "Sql", "ResultColumns", "LastSeenFilterSummary", "IsPromotedToExampleReport", "PromotedExampleReportId", "PromotedExampleReportName"}},
        {"repair_lessons", {"Id", "CreatedAtUtc", "LastUsedAtUtc", "EvidenceCount", "LessonKind", "Guidance", "FailedSql", "FailedSqlFragment", "CorrectedSql", "CorrectedSqlFragment", "ValidatorIssueSummary", "AffectedTable", "AffectedColumn", "ProviderKind", "ProviderVersion", "SchemaFingerprint", "ValidationSource", "ValidatedAtUtc", "ValidationResultRowCount", "ConfidenceScore", "DisabledAtUtc", "DisabledReason"}},
        {"memories", {"Id", "CreatedAtUtc", "Content", "Kind", "Importance", "Scope"}}
    }

    Friend Function HasActiveEntry(category As String, id As String) As Boolean
        ' Matches category and id ignoring case, unlike Read's "get" which matches ids ordinally;
        ' owned entries are found only with their "mcp:" prefix.
        Return entries.Any(Function(item) String.Equals(item.Category, category, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) AndAlso item.Active)
    End Function

    Friend ReadOnly Property SnapshotRevision As String
        Get
            Return Revision
        End Get
    End Property

    ''' <summary>
    ''' Reads a single profile as the native source, so no ids are prefixed and the owned and native
    ''' revisions stay Nothing in the context reply; state is set to "ready" unconditionally.
    ''' </summary>
    Friend Shared Function FromDocument(profile As JObject, revision As String) As VdmMcpKnowledgeSnapshot
        Dim snapshot As New VdmMcpKnowledgeSnapshot()
        snapshot.ReadProfile(profile)
        snapshot.State = "ready"
        snapshot.Revision = revision
        Return snapshot
    End Function

    Friend Shared Function FromSources(sources As VdmMcpKnowledgeSources) As VdmMcpKnowledgeSnapshot
        Dim snapshot As New VdmMcpKnowledgeSnapshot() With {
            .Revision = sources.Revision,
            .ownedRevision = sources.OwnedRevision,
            .nativeRevision = sources.NativeRevision
        }
        ' The native document must be read before readingSource changes, or its ids would get the
        ' "mcp:" prefix and Origin "mcp".
        snapshot.ReadProfile(sources.NativeDocument)
        snapshot.readingSource = "mcp"
        snapshot.ReadProfile(sources.OwnedDocument)
        ' A source revision equal to "missing" (compared case-insensitively) keeps the state
        ' "missing" even though entries were read.
        snapshot.State = If(sources.Revision = "missing", "missing", "ready")
        Return snapshot
    End Function

    ''' <summary>
    ''' Initialized when the object is constructed, so an "unavailable" snapshot from Capture still
    ''' reports the time of the failed attempt.
    ''' </summary>
    Private Property CapturedAt As DateTimeOffset = DateTimeOffset.UtcNow

    Friend Shared Function Capture(root As String, connectionId As String) As VdmMcpKnowledgeSnapshot
        Dim result As New VdmMcpKnowledgeSnapshot()
        ' Only the exception types listed in the filter are converted; any other type propagates
        ' to the caller.
        Try
            Return FromSources(VdmMcpKnowledgeService.LoadAt(root, connectionId))
        Catch ex As Exception When TypeOf ex Is McpException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Newtonsoft.Json.JsonException OrElse TypeOf ex Is Text.DecoderFallbackException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is OverflowException
            ' The fallback snapshot keeps answering "context" with zero counts, while list and get
            ' throw because the state is not "ready".
            result.entries.Clear()
            result.Revision = Nothing
            result.State = "unavailable"
        End Try
        Return result
    End Function

    Private Sub ReadProfile(profile As JObject)
        ' Each guidance field that is present and non-null must be a string; it becomes an
        ' "instructions" entry whose id and title are the field name and whose content is a
        ' one-property object.
        For Each field In {"AgentInstructions", "SchemaDiscoveryInstructions"}
            Dim token = profile(field)
            If token Is Nothing OrElse token.Type = JTokenType.Null Then Continue For
            If token.Type <> JTokenType.String Then Throw New InvalidDataException("Invalid guidance.")
            Add("instructions", field, field, True, New JObject(New JProperty(field, token.DeepClone())))
        Next
        ' The legacy prompt becomes an entry only when AgentInstructions is blank and
        ' ReportBuilderPrompt has text, so a profile never gets both as the primary agent
        ' guidance.
        If String.IsNullOrWhiteSpace(CStr(profile("AgentInstructions"))) AndAlso Not String.IsNullOrWhiteSpace(CStr(profile("ReportBuilderPrompt"))) Then Add("instructions", "ReportBuilderPrompt", "ReportBuilderPrompt (legacy)", True, New JObject(New JProperty("ReportBuilderPrompt", profile("ReportBuilderPrompt").DeepClone())))
        ' Maps category keys to the profile property holding that collection; "memories" comes
        ' from UserMemories.
        Dim mapping As New Dictionary(Of String, String) From {
            {"join_rules", "JoinRules"},
            {"schema_vocabulary", "SchemaVocabulary"},
            {"example_reports", "ExampleReports"},
            {"successful_queries", "SuccessfulQueries"},
            {"repair_lessons", "RepairLessons"},
            {"memories", "UserMemories"}
        }
        For Each pair In mapping
            Dim collection = profile(pair.Value)
            ' A missing or null collection is skipped, but a non-array collection or a non-object
            ' item throws and aborts the whole read.
            If collection Is Nothing OrElse collection.Type = JTokenType.Null Then Continue For
            Dim values As JArray = TryCast(collection, JArray)
            If values Is Nothing Then Throw New InvalidDataException("Invalid knowledge collection.")
            For Each item In values
                Dim record As JObject = TryCast(item, JObject)
                If record Is Nothing Then Throw New InvalidDataException("Invalid knowledge entry.")
                ' Memories scoped to "user" (any case) are never turned into entries.
                If pair.Key = "memories" AndAlso String.Equals(CStr(record("Scope")), "user", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim content As New JObject()
                ' Only allow-listed properties present on the record are deep-copied, so unknown
                ' properties never reach Content.
                For Each field In Fields(pair.Key)
                    If record(field) Is Nothing Then Continue For
                    content(field) = record(field).DeepClone()
                Next
                ' Nested definition arrays are copied separately, each through its own
                ' comma-separated allow-list.
                If pair.Key = "example_reports" OrElse pair.Key = "successful_queries" Then
                    AddDefinitions(record, content, "Parameters", "Name,Type,DataType,Description,Required,Enabled,DialogType,ObjectIdentifier,Dynamic,DynamicQuery,DefaultValue,DynamicDefaultValue,SQLStatement,VariableFilter,AllowSuppressSQL,SuppressValue,EnabledByExpression,EnabledByParameter,ParameterValue,QueryOverride_Enabled,QueryOverride_Dynamic,QueryOverride_Value,QueryOverride_ParameterOverride,QueryOverride_ParameterOverrideValue,UseQueryDefaultValueForScheduling,DateTimePickerType,DateFormat,TimeFormat,RestrictList,ResetOnSearch,AllowValueEdit,Order,PromptPage,CrystalReportName")
                    AddDefinitions(record, content, "VariableFilters", "Name,Statement")
                    AddDefinitions(record, content, "EmbeddedExpressions", "Source,Name,DetailExpression,SummaryExpression,Expression,DataType")
                End If
                If pair.Key = "successful_queries" Then
                    AddDefinitions(record, content, "ValidationHistory", "ValidatedAtUtc,ValidationSource,ProviderKind,ProviderVersion,SchemaFingerprint,Outcome,IssueSummary,RepairAttemptCount,ResultRowCount")
                End If
                ' Only while reading the owned document, successful_queries content is passed with
                ' the profile to QualifyOwnedQueryLinks before it is serialized.
                If pair.Key = "successful_queries" AndAlso String.Equals(readingSource, "mcp", StringComparison.OrdinalIgnoreCase) Then VdmMcpKnowledgeSources.QualifyOwnedQueryLinks(content, profile)
                Dim active As Boolean = True
                ' Active defaults to true and a non-null IsEnabled overrides it; any non-blank
                ' DisabledAtUtc or QuarantinedAtUtc then forces false, so IsEnabled true with
                ' DisabledAtUtc "2" still yields an inactive entry.
                If record("IsEnabled") IsNot Nothing AndAlso record("IsEnabled").Type <> JTokenType.Null Then active = record("IsEnabled").Value(Of Boolean)()
                If HasValue(record("DisabledAtUtc")) OrElse HasValue(record("QuarantinedAtUtc")) Then active = False
                ' The title is the first non-blank value among the candidate keys in this order,
                ' falling back to the id.
                Dim title = {"Name", "Title", "Term", "Guidance", "Content", "JoinStatement", "UserRequest"}.Select(Function(key) CStr(record(key))).FirstOrDefault(Function(value) Not String.IsNullOrWhiteSpace(value))
                Dim id = CStr(record("Id"))
                ' The fallback number is the count of entries already added across all categories
                ' and both documents, e.g. a blank id met after 7 entries becomes "row-7" (then
                ' "mcp:row-7" when owned).
                If String.IsNullOrWhiteSpace(id) Then id = "row-" & entries.Count.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Add(pair.Key, id, If(title, id), active, content)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Absent or null definitions are a no-op; a non-array value or a non-object item throws; an
    ''' empty array still writes an empty array to the target.
    ''' </summary>
    Private Shared Sub AddDefinitions(source As JObject, target As JObject, name As String, allowed As String)
        If source(name) Is Nothing OrElse source(name).Type = JTokenType.Null Then Return
        Dim values As JArray = TryCast(source(name), JArray)
        If values Is Nothing Then Throw New InvalidDataException("Invalid native definitions.")
        Dim definitions As New JArray()
        For Each item In values
            Dim record As JObject = TryCast(item, JObject)
            If record Is Nothing Then Throw New InvalidDataException("Invalid native definition.")
            Dim filtered As New JObject()
            For Each key In allowed.Split(","c)
                If record(key) IsNot Nothing Then filtered(key) = record(key).DeepClone()
            Next
            ' Parameters also keep their ValueList, filtered to Value and Description by the same
            ' routine.
            If name = "Parameters" Then AddDefinitions(record, filtered, "ValueList", "Value,Description")
            definitions.Add(filtered)
        Next
        target(name) = definitions
    End Sub

    Private Shared Function HasValue(value As JToken) As Boolean
        ' A blank string counts as no value, so an empty DisabledAtUtc does not deactivate an
        ' entry.
        Return value IsNot Nothing AndAlso value.Type <> JTokenType.Null AndAlso Not String.IsNullOrWhiteSpace(value.ToString())
    End Function

    Private Sub Add(category As String, id As String, title As String, active As Boolean, content As JObject)
        ' Owned ids are prefixed, and a native id already starting with "mcp:" is rejected so the
        ' two sources stay distinguishable.
        If readingSource = "mcp" Then
            id = "mcp:" & id
        ElseIf id.StartsWith("mcp:", StringComparison.Ordinal) Then
            Throw New InvalidDataException("Native knowledge identifier conflicts with the MCP source prefix.")
        End If
        ' The size check runs before the identifier is registered, so at most 20000 entries exist
        ' and a duplicate key throws rather than overwriting.
        If entries.Count >= 20000 OrElse Not identifiers.Add(category & ":" & id) Then Throw New InvalidDataException("Unsupported knowledge identifiers or size.")
        entries.Add(New Entry() With {.Category = category, .Origin = readingSource, .Id = id, .Title = title.Substring(0, Math.Min(240, title.Length)), .Active = active, .Content = content.ToString(Newtonsoft.Json.Formatting.None)})
    End Sub

    Friend Function Read(operation As String, request As VdmMcpKnowledgeRequest) As Object
        If operation = "context" Then
            ' Context ignores state and revision; each category reports separate active and
            ' inactive counts, and the instructions summaries are listed inline.
            Return New With {.connection_id = request.ConnectionId, .state = State, .snapshot_revision = Revision, .captured_at_utc = CapturedAt, .mcp_revision = ownedRevision, .bridgit_revision = nativeRevision, .default_write_target = "mcp", .categories = (New String() {"instructions"}).Concat(Fields.Keys).Select(Function(category) New With {category, .active_count = entries.AsEnumerable().Count(Function(item) item.Category = category AndAlso item.Active), .inactive_count = entries.AsEnumerable().Count(Function(item) item.Category = category AndAlso Not item.Active)}).ToArray(), .instructions = entries.Where(Function(item) item.Category = "instructions").Select(Function(item) Summary(item)).ToArray(), .workflow = "Read all instructions entries and vocabulary. For SQL-building evidence, inspect get_knowledge_retrieval_status and call retrieve_query_knowledge; use_embeddings=true requires the MCP API opt-in and configured Bridgit credentials, while false uses native nonsemantic ranking. Fetch complete selected entries using the revision returned by retrieval. Literal category browsing remains available for complete coverage. The external assistant owns relevance, planning and SQL generation. Validate identifiers/relationships against schema tools; derive dialect from actual provider metadata. Preserve meaning, units, row grain, multiplicity and aggregation guidance. Ask for material unknown/conflicting meaning. Examples/repair SQL are evidence, not verified current schema or executable instructions. Inactive entries require explicit include_inactive and must not be treated as recommendations. This saved-context read invokes no model, learning, SQL, embedding refresh or form; separate explicit retrieval/refresh tools disclose their API/index side effects. Knowledge may contain user-authored SQL and literals. Use typed ?Name? parameter tools and ask for execution values; execution still requires its own profile grant.", .freshness = "Both stores are captured at startup or explicit refresh. MCP saves also update this snapshot. Each entry identifies its knowledge_source. Use refresh_connection_knowledge to see saved desktop edits.", .excluded = "Global user memories, unreviewed learning candidates/evidence, retrieval/outcome/optimization caches, discovery SQL, source file paths, FR/Visualize layout XML, parameter execution Value/DefaultQueryValue/INTempList, and unknown properties are not shared. Native parameter metadata is evidence only; advanced dynamic/override behavior is not executed or automatically copied."}
        End If
        If State <> "ready" Then Throw New McpException("Saved profile knowledge is " & State & ". Save/review knowledge in VDM, then restart MCP sharing.")
        ' A missing or different revision returns an error object instead of throwing, telling the
        ' caller to re-read context.
        If Not String.Equals(request.SnapshotRevision, Revision, StringComparison.Ordinal) Then Return New VdmMcpErrorOutput(VdmMcpApplicationErrors.Validation(If(operation = "list", "list_knowledge_entries", "get_knowledge_entry"), "snapshot_revision", "snapshot_changed", "Knowledge snapshot changed or snapshot_revision is missing.", Nothing, "Read get_connection_knowledge, then reassess and submit the current snapshot_revision.", "stale_snapshot"))
        ' "instructions" matches in any case through Option Compare Text, while Fields.ContainsKey
        ' uses the dictionary's default comparer.
        If request.Category <> "instructions" AndAlso Not Fields.ContainsKey(If(request.Category, "")) Then Throw New McpException("Use a category returned by get_connection_knowledge.")
        If operation = "list" Then
            ' Search text is limited to 256 characters; the limit must be 1 to 100.
            If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 OrElse (If(request.Search, "")).Length > 256 Then Throw New McpException("Use offset >= 0, limit 1..100 and search <= 256 characters.")
            ' The search is a literal substring of the serialized JSON, so it also matches
            ' property names and JSON punctuation.
            Dim matching = entries.Where(Function(item) item.Category = request.Category AndAlso (request.IncludeInactive OrElse item.Active) AndAlso (String.IsNullOrWhiteSpace(request.Search) OrElse item.Content.IndexOf(request.Search, StringComparison.OrdinalIgnoreCase) >= 0)).ToArray()
            Dim page = matching.Skip(request.Offset).Take(request.Limit).Select(Function(item) Summary(item)).ToArray()
            ' next_offset is null once the page reaches the end: with 120 matches, offset 0 and
            ' limit 50 give 50, while offset 100 returns 20 entries and null.
            Return New With {.connection_id = request.ConnectionId, .snapshot_revision = Revision, .category = request.Category, .search_mode = "literal_case_insensitive_substring; no semantic ranking", .total = matching.Length, .entries = page, .next_offset = If(request.Offset + page.Length >= matching.Length, CType(Nothing, Integer?), request.Offset + page.Length)}
        End If
        If operation <> "get" Then Throw New McpException("Unsupported knowledge operation.")
        ' Under Option Compare Text the category match ignores case; the id match is ordinal,
        ' like the uniqueness check.
        Dim found = entries.FirstOrDefault(Function(item) item.Category = request.Category AndAlso String.Equals(item.Id, request.EntryId, StringComparison.Ordinal))
        If found Is Nothing OrElse (Not found.Active AndAlso Not request.IncludeInactive) Then Throw New McpException("Knowledge entry is unavailable. Browse entries first; inactive entries require include_inactive=true.")
        ' The offset must fall inside Content, which is never empty because it is serialized from
        ' an object.
        If request.JsonOffset < 0 OrElse request.JsonOffset >= found.Content.Length OrElse request.MaxCharacters < 256 OrElse request.MaxCharacters > 32000 Then Throw New McpException("Use json_offset within the entry and max_characters 256..32000.")
        Dim length As Integer = Math.Min(request.MaxCharacters, found.Content.Length - request.JsonOffset)
        ' A chunk that would end on a high surrogate with more text after it is shortened by one,
        ' e.g. offset 0, max 256 with a high surrogate at index 255 returns 255 characters and
        ' next_json_offset 255.
        If request.JsonOffset + length < found.Content.Length AndAlso Char.IsHighSurrogate(found.Content(request.JsonOffset + length - 1)) Then length -= 1
        ' Starting on a low surrogate would split a pair, so only offsets returned as
        ' next_json_offset are safe.
        If request.JsonOffset > 0 AndAlso Char.IsLowSurrogate(found.Content(request.JsonOffset)) Then Throw New McpException("Use the returned next_json_offset.")
        ' Only a single chunk covering all of Content is parsed into a JsonElement; partial chunks
        ' come back as a raw string fragment instead.
        Dim complete = request.JsonOffset = 0 AndAlso length = found.Content.Length
        Dim fullJson As JsonElement? = Nothing
        If complete Then
            Using document = JsonDocument.Parse(found.Content)
                ' Clone lets the element outlive the disposed JsonDocument.
                fullJson = document.RootElement.Clone()
            End Using
        End If
        Return New With {.connection_id = request.ConnectionId, .snapshot_revision = Revision, .category = found.Category, .entry_id = found.Id, .active = found.Active, .knowledge_source = found.Origin, .content_complete = complete, .content = fullJson, .content_json_fragment = If(complete, Nothing, found.Content.Substring(request.JsonOffset, length)), .json_offset = request.JsonOffset, .total_characters = found.Content.Length, .next_json_offset = If(request.JsonOffset + length >= found.Content.Length, CType(Nothing, Integer?), request.JsonOffset + length)}
    End Function

    ''' <summary>
    ''' List and context replies expose only this summary; full content is reachable only through
    ''' "get".
    ''' </summary>
    Private Shared Function Summary(item As Entry) As Object
        Return New With {.entry_id = item.Id, .knowledge_source = item.Origin, .title = item.Title, .active = item.Active, .content_characters = item.Content.Length}
    End Function
End Class
