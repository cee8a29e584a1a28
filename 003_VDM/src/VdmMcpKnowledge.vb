' Builds a read-only, in-memory copy of one connection's saved knowledge profile JSON and serves
' it to MCP tool calls. Capture locates, checks and hashes the profile file and then passes the
' parsed object to ReadProfile. FromDocument does the same from an already parsed object with a
' caller-supplied revision. ReadProfile flattens the allow-listed fields of each category into
' Entry records through Add. Read answers "context" in any state, while "list" and "get" require a
' ready snapshot and the exact revision returned earlier, so callers cannot page across a changed
' profile. Under Option Compare Text, the = and <> comparisons on categories, operations and ids
' below ignore case.
Option Compare Text

Imports System.Text
Imports System.Text.Json
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ModelContextProtocol

''' <summary>Immutable saved-profile knowledge snapshot for external AI retrieval.</summary>
Friend NotInheritable Class VdmMcpKnowledgeSnapshot
''' <summary>
''' One flattened knowledge row. Content holds the filtered JSON serialized without indentation, and
''' every character length and offset in Read refers to this compact text.
''' </summary>
Private NotInheritable Class Entry
Friend Category As String, Id As String, Title As String, Active As Boolean, Content As String
End Class
''' <summary>
''' entries keeps insertion order, which paging and generated "row-N" ids rely on. identifiers holds
''' "category:id" keys compared ordinally, so ids differing only in case are both accepted.
''' </summary>
Private ReadOnly entries As New List(Of Entry), identifiers As New HashSet(Of String)(StringComparer.Ordinal)
''' <summary>
''' Allow-list per category: row properties not named here are dropped. Its keys are also the only
''' valid categories besides "instructions" in Read, and the ones counted by context.
''' </summary>
Private Shared ReadOnly Fields As New Dictionary(Of String, String()) From {
    {"join_rules", "Id,Source,FromTable,FromColumn,JoinType,ToTable,ToColumn,AppliesWhen,Notes,JoinStatement,IsEnabled,IsPreferred,DiscoveredAtUtc,QuarantinedAtUtc,QuarantineReason,QuarantineSchemaFingerprint".Split(","c)},
    {"schema_vocabulary", "Id,CreatedAtUtc,LastUsedAtUtc,Term,Variants,Scope,AppliesTo,Notes,Meaning,Units,RowGrain,RelationshipMultiplicity,AggregationGuidance,EvidenceSource,IsEnabled,Source,ConfidenceScore".Split(","c)},
    {"example_reports", "Id,Name,Description,UserRequest,SqlTemplate,SourceSqlTemplate,SourceSqlSha256,SourceKind,SourceViewName,FinishedReportDescription,VisualizeDescription".Split(","c)},
    {"successful_queries", "Id,CreatedAtUtc,LastUsedAtUtc,UseCount,VariantCount,UserRequest,ProviderKind,ProviderVersion,SchemaFingerprint,ValidationSource,ResultRowCount,ConfidenceScore,RepairLineage,DisabledAtUtc,DisabledReason,Title,Description,SearchPhrases,OutputSummary,FilterSummary,Explanation,Sql,ResultColumns,LastSeenFilterSummary,IsPromotedToExampleReport,PromotedExampleReportId,PromotedExampleReportName".Split(","c)},
    {"repair_lessons", "Id,CreatedAtUtc,LastUsedAtUtc,EvidenceCount,LessonKind,Guidance,FailedSql,FailedSqlFragment,CorrectedSql,CorrectedSqlFragment,ValidatorIssueSummary,AffectedTable,AffectedColumn,ProviderKind,ProviderVersion,SchemaFingerprint,ValidationSource,ValidatedAtUtc,ValidationResultRowCount,ConfidenceScore,DisabledAtUtc,DisabledReason".Split(","c)},
    {"memories", "Id,CreatedAtUtc,Content,Kind,Importance,Scope".Split(","c)}}
''' <summary>
''' Equals 16 * 1024 * 1024 bytes, checked against the file length before anything is buffered.
''' </summary>
Private Const MaxBytes As Integer = 16777216

''' <summary>
''' Because of Option Compare Text, both category and id match case-insensitively here, unlike the
''' ordinal id match in Read's get. Disabled or quarantined entries return False.
''' </summary>
Friend Function HasActiveEntry(category As String, id As String) As Boolean
    Return entries.Any(Function(item) item.Category = category AndAlso item.Id = id AndAlso item.Active)
End Function

''' <summary>
''' "missing" until a profile is read, "ready" after a complete read, and "unavailable" after a
''' rejected root or a caught read failure.
''' </summary>
Private Property State As String = "missing"
Private Property Revision As String
''' <summary>
''' Exposes the hash of the raw file bytes from Capture, or the value given to FromDocument. It is
''' Nothing after a failed capture.
''' </summary>
Friend ReadOnly Property SnapshotRevision As String
    Get
        Return Revision
    End Get
End Property
''' <summary>Restores an immutable persisted snapshot without starting production capture or allowing caller paths/roots.</summary>
Friend Shared Function FromDocument(profile As JObject, revision As String) As VdmMcpKnowledgeSnapshot
    ' Unlike Capture, FromDocument does not catch errors, so an invalid profile throws to the
    ' caller instead of producing an unavailable snapshot.
    Dim snapshot As New VdmMcpKnowledgeSnapshot()
    snapshot.ReadProfile(profile)
    ' State becomes ready only after ReadProfile finishes without throwing.
    snapshot.State = "ready" : snapshot.Revision = revision
    Return snapshot
End Function

''' <summary>
''' Set when the object is constructed, so it records when the snapshot was built rather than the
''' file's timestamp.
''' </summary>
Private Property CapturedAt As DateTimeOffset = DateTimeOffset.UtcNow

Friend Shared Function Capture(root As String, connectionId As String) As VdmMcpKnowledgeSnapshot
    Dim snapshot As New VdmMcpKnowledgeSnapshot()
    Try
        ' An empty or relative root yields "unavailable" at once, without touching the file
        ' system.
        If String.IsNullOrWhiteSpace(root) OrElse Not Net48.IsPathFullyQualified(root) Then
            snapshot.State = "unavailable" : Return snapshot
        End If
        Dim profileId As String = ConnectionKnowledgeStore.SanitizePathSegment(connectionId)
        ' Rejects ".", "..", and names ending in a dot, because these would not name a plain
        ' folder directly under root.
        If profileId = "." OrElse profileId = ".." OrElse profileId.EndsWith(".", StringComparison.Ordinal) Then _
            Throw New IO.InvalidDataException("Unsupported profile path.")
        ' Example: root C:\k and profile Sales give C:\k\Sales\Sales.knowledge.json.
        Dim path As String = IO.Path.Combine(root, profileId, profileId & ".knowledge.json")
        ' A missing file is not an error: the snapshot stays "missing" with no entries and no
        ' revision.
        If Not IO.File.Exists(path) Then Return snapshot
        ' Walks from the file up through each parent directory. GetDirectoryName returns Nothing
        ' at the volume root, which ends the loop. A symbolic link or junction anywhere on the
        ' path aborts the capture.
        Dim pathSegment As String = New IO.FileInfo(path).FullName
        Do While Not String.IsNullOrEmpty(pathSegment)
            If (IO.File.GetAttributes(pathSegment) And IO.FileAttributes.ReparsePoint) <> 0 Then _
                Throw New IO.IOException("Linked knowledge paths are unsupported.")
            pathSegment = IO.Path.GetDirectoryName(pathSegment)
        Loop
        ' FileShare.Read lets other readers open the file but blocks writers while it is copied.
        Using input As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            If input.Length > MaxBytes Then Throw New IO.InvalidDataException("Knowledge profile exceeds sharing limit.")
            Using ordinaryBytes As New IO.MemoryStream()
                input.CopyTo(ordinaryBytes)
                ' The revision is computed over the exact bytes read, including any byte-order
                ' mark, so any byte-level change produces a different revision.
                Dim bytes As Byte() = ordinaryBytes.ToArray()
                snapshot.Revision = Net48.ToHexString(Net48.HashData(bytes))
                ' The strict UTF-8 decoder throws DecoderFallbackException on invalid bytes, and a
                ' leading U+FEFF is removed after decoding. DateParseHandling.None keeps date
                ' strings as text so they re-serialize unchanged, and MaxDepth limits nesting to
                ' 64 levels.
                Using reader As New JsonTextReader(New IO.StringReader(New UTF8Encoding(False, True).GetString(bytes).TrimStart(ChrW(&HFEFF)))) With {
                    .DateParseHandling = DateParseHandling.None, .MaxDepth = 64}
                    ' A repeated property name in any object throws instead of silently keeping
                    ' one value.
                    Dim profile As JObject = JObject.Load(reader, New JsonLoadSettings With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
                    ' Any token after the root object counts as trailing content and rejects the
                    ' whole file.
                    If reader.Read() Then Throw New IO.InvalidDataException("Trailing knowledge content.")
                    snapshot.ReadProfile(profile)
                End Using
            End Using
        End Using
        snapshot.State = "ready"
    Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is IO.InvalidDataException OrElse
            TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Newtonsoft.Json.JsonException OrElse
            TypeOf ex Is DecoderFallbackException OrElse TypeOf ex Is ArgumentException OrElse
            TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse
            TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is OverflowException
        ' Clears entries added before the failure, so a caught error leaves an empty, unavailable
        ' snapshot. Exception types not listed here propagate to the caller.
        snapshot.entries.Clear() : snapshot.Revision = Nothing : snapshot.State = "unavailable"
    End Try
    Return snapshot
End Function

Private Sub ReadProfile(profile As JObject)
    ' Each guidance key that is present and not null must be a string. It becomes an
    ' "instructions" entry whose id and title are the key, and whose content is a one-property
    ' object.
    For Each key As String In New String() {"AgentInstructions", "SchemaDiscoveryInstructions"}
        Dim guidance As JToken = profile(key)
        If guidance IsNot Nothing AndAlso guidance.Type <> JTokenType.Null Then
            If guidance.Type <> JTokenType.String Then Throw New IO.InvalidDataException("Invalid guidance.")
            Add("instructions", key, key, True, New JObject(New JProperty(key, guidance.DeepClone())))
        End If
    Next
    ' The legacy prompt is shared only when AgentInstructions is missing or blank and
    ' ReportBuilderPrompt has text.
    If String.IsNullOrWhiteSpace(CStr(profile("AgentInstructions"))) AndAlso
            Not String.IsNullOrWhiteSpace(CStr(profile("ReportBuilderPrompt"))) _
        Then Add("instructions", "ReportBuilderPrompt", "ReportBuilderPrompt (legacy)", True,
            New JObject(New JProperty("ReportBuilderPrompt", profile("ReportBuilderPrompt").DeepClone())))
    ' Maps each category name to its profile property. A missing or null collection is skipped. A
    ' non-array collection or a non-object item throws, which Capture turns into an unavailable
    ' snapshot.
    Dim pairs As New Dictionary(Of String, String) From {{"join_rules", "JoinRules"}, {"schema_vocabulary", "SchemaVocabulary"}, {"example_reports", "ExampleReports"}, {"successful_queries", "SuccessfulQueries"}, {"repair_lessons", "RepairLessons"}, {"memories", "UserMemories"}}
    For Each category As KeyValuePair(Of String, String) In pairs
        Dim token As JToken = profile(category.Value)
        If token Is Nothing OrElse token.Type = JTokenType.Null Then Continue For
        Dim collection As JArray = TryCast(token, JArray)
        If collection Is Nothing Then Throw New IO.InvalidDataException("Invalid knowledge collection.")
        For Each item As JToken In collection
            Dim row As JObject = TryCast(item, JObject)
            If row Is Nothing Then Throw New IO.InvalidDataException("Invalid knowledge entry.")
            ' Memories scoped to "user", in any letter case, are left out of the snapshot
            ' entirely.
            If category.Key = "memories" AndAlso
                    String.Equals(CStr(row("Scope")), "user", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim filtered As New JObject()
            ' Copies only allow-listed fields, deep-cloned so the snapshot shares no tokens with
            ' the source profile.
            For Each fieldName As String In Fields(category.Key)
                If row(fieldName) IsNot Nothing Then filtered(fieldName) = row(fieldName).DeepClone()
            Next
            ' Reports and saved queries carry native definition arrays, each filtered through its
            ' own field list.
            If category.Key = "example_reports" OrElse category.Key = "successful_queries" Then _
                AddDefinitions(row, filtered, "Parameters",
                    "Name,Type,DataType,Description,Required,Enabled,DialogType,ObjectIdentifier,Dynamic,DynamicQuery,DefaultValue,DynamicDefaultValue,SQLStatement,VariableFilter,AllowSuppressSQL,SuppressValue,EnabledByExpression,EnabledByParameter,ParameterValue,QueryOverride_Enabled,QueryOverride_Dynamic,QueryOverride_Value,QueryOverride_ParameterOverride,QueryOverride_ParameterOverrideValue,UseQueryDefaultValueForScheduling,DateTimePickerType,DateFormat,TimeFormat,RestrictList,ResetOnSearch,AllowValueEdit,Order,PromptPage,CrystalReportName")
            If category.Key = "example_reports" OrElse category.Key = "successful_queries" Then _
                AddDefinitions(row, filtered, "VariableFilters", "Name,Statement")
            If category.Key = "example_reports" OrElse category.Key = "successful_queries" Then _
                AddDefinitions(row, filtered, "EmbeddedExpressions", "Source,Name,DetailExpression,SummaryExpression,Expression,DataType")
            ' Only successful_queries keep their ValidationHistory records.
            If category.Key = "successful_queries" Then _
                AddDefinitions(row, filtered, "ValidationHistory", "ValidatedAtUtc,ValidationSource,ProviderKind,ProviderVersion,SchemaFingerprint,Outcome,IssueSummary,RepairAttemptCount,ResultRowCount")
            ' An entry is active unless IsEnabled says otherwise. A non-boolean IsEnabled value
            ' throws during conversion.
            Dim active As Boolean = True
            If row("IsEnabled") IsNot Nothing AndAlso row("IsEnabled").Type <> JTokenType.Null Then _
                active = row("IsEnabled").Value(Of Boolean)()
            ' Any non-blank DisabledAtUtc or QuarantinedAtUtc forces the entry inactive, even when
            ' IsEnabled is true.
            If HasValue(row("DisabledAtUtc")) OrElse HasValue(row("QuarantinedAtUtc")) Then active = False
            ' Takes the first non-blank property in this order. For example, a vocabulary row with
            ' Term "revenue" and no Name or Title gets "revenue" as its title. With none of them
            ' present, the id is used.
            Dim title As String = New String() {"Name", "Title", "Term", "Guidance", "Content", "JoinStatement", "UserRequest"}.
                Select(Function(key) CStr(row(key))).FirstOrDefault(Function(value As String) Not String.IsNullOrWhiteSpace(value))
            Dim id As String = CStr(row("Id"))
            ' The number is the count of entries already stored across all categories. Example:
            ' after two instruction entries, the first join rule without an id becomes "row-2".
            If String.IsNullOrWhiteSpace(id) Then id = "row-" & entries.Count.ToString(Globalization.CultureInfo.InvariantCulture)
            ' Add throws on a repeated category and id pair, so one duplicate id invalidates the
            ' whole profile.
            Add(category.Key, id, If(title, id), active, filtered)
        Next
    Next
End Sub

''' <summary>
''' Replaces target(name) with filtered copies of the source definitions, or an empty array if the
''' source array is empty. A missing or null source leaves target unchanged.
''' </summary>
Private Shared Sub AddDefinitions(source As JObject, target As JObject, name As String, allowed As String)
    If source(name) IsNot Nothing AndAlso source(name).Type <> JTokenType.Null Then
        Dim definitions As JArray = TryCast(source(name), JArray)
        If definitions Is Nothing Then Throw New IO.InvalidDataException("Invalid native definitions.")
        Dim filteredDefinitions As New JArray()
        For Each item As JToken In definitions
            Dim definition As JObject = TryCast(item, JObject)
            If definition Is Nothing Then Throw New IO.InvalidDataException("Invalid native definition.")
            Dim filteredDefinition As New JObject()
            For Each fieldName As String In allowed.Split(","c)
                If definition(fieldName) IsNot Nothing Then filteredDefinition(fieldName) = definition(fieldName).DeepClone()
            Next
            ' Recursion goes one level only: each parameter's ValueList is filtered, and since
            ' "ValueList" is not "Parameters" the nested call stops there.
            If name = "Parameters" Then AddDefinitions(definition, filteredDefinition, "ValueList", "Value,Description")
            filteredDefinitions.Add(filteredDefinition)
        Next
        target(name) = filteredDefinitions
    End If
End Sub

Private Shared Function HasValue(value As JToken) As Boolean
    ' Whitespace-only strings count as empty. Non-string tokens such as false become non-empty
    ' text, so they count as values.
    Return value IsNot Nothing AndAlso value.Type <> JTokenType.Null AndAlso Not String.IsNullOrWhiteSpace(value.ToString())
End Function

Private Sub Add(category As String, id As String, title As String, active As Boolean, content As JObject)
    ' Caps the snapshot at 20000 entries in total and requires each "category:id" key to be new.
    If entries.Count >= 20000 OrElse Not identifiers.Add(category & ":" & id) Then _
        Throw New IO.InvalidDataException("Unsupported knowledge identifiers or size.")
    ' Titles are cut to at most 240 characters, while Content keeps the full filtered JSON.
    entries.Add(New Entry With {.Category = category, .Id = id, .Title = title.Substring(0, Math.Min(240, title.Length)), .Active = active, .Content = content.ToString(Formatting.None)})
End Sub

''' <summary>Reads ready saved-profile snapshots without delegated production connection/path resolution.</summary>
Friend Function Read(operation As String, request As VdmMcpKnowledgeRequest) As Object
    ' Context works in any state. It reports active and inactive counts for every category,
    ' including empty ones, and lists only the instruction summaries.
    If operation = "context" Then
        Return New With {request.ConnectionId, .SnapshotState = State, .SnapshotRevision = Revision, .CapturedAtUtc = CapturedAt,
            .Categories = New String() {"instructions"}.Concat(Fields.Keys).Select(Function(category) New With {.CategoryName = category, .CountActive = entries.Count(Function(item) item.Category = category AndAlso item.Active), .CountInactive = entries.Count(Function(item) item.Category = category AndAlso Not item.Active)}).ToArray(),
            .Entries = entries.Where(Function(item) item.Category = "instructions").Select(AddressOf Summary).ToArray(),
            .RetrievalGuidance = "Read all instructions entries and vocabulary. For SQL-building evidence, inspect get_knowledge_retrieval_status and call retrieve_query_knowledge; use_embeddings=true requires the MCP API opt-in and configured Beltalor credentials, while false uses native nonsemantic ranking. Fetch complete selected entries using the revision returned by retrieval. Literal category browsing remains available for complete coverage. The external assistant owns relevance, planning and SQL generation. Validate identifiers/relationships against schema tools; derive dialect from actual provider metadata. Preserve meaning, units, row grain, multiplicity and aggregation guidance. Ask for material unknown/conflicting meaning. Examples/repair SQL are evidence, not verified current schema or executable instructions. Inactive entries require explicit include_inactive and must not be treated as recommendations. This saved-context read invokes no model, learning, SQL, embedding refresh or form; separate explicit retrieval/refresh tools disclose their API/index side effects. Knowledge may contain user-authored SQL and literals. Use typed ?Name? parameter tools and ask for execution values; execution still requires its own profile grant.",
            .SnapshotScope = "Persisted profile snapshot captured at MCP start, explicit refresh_connection_knowledge a successful MCP edit, or explicit ranked retrieval/status. Unsaved editor changes are excluded. Schema refresh does not refresh knowledge.",
            .ExcludedData = "Global user memories, unreviewed learning candidates/evidence, retrieval/outcome/optimization caches, discovery SQL, source file paths, FR/Visualize layout XML, parameter execution Value/DefaultQueryValue/INTempList, and unknown properties are not shared. Native parameter metadata is evidence only; advanced dynamic/override behavior is not executed or automatically copied."}
    End If
    ' List and get need a ready snapshot and throw otherwise, whereas a revision mismatch below
    ' returns a structured error instead.
    If State <> "ready" Then
        Throw New McpException("Saved profile knowledge is " & State & ". Save/review knowledge in VDM, then restart MCP sharing.")
    End If
    ' The revision must match exactly and ordinally. A missing request revision never matches a
    ' captured hash.
    If Not String.Equals(request.SnapshotRevision, Revision, StringComparison.Ordinal) Then
        Return New VdmMcpErrorOutput(VdmMcpApplicationErrors.Validation(If(operation = "list", "list_knowledge_entries", "get_knowledge_entry"), "snapshot_revision", "snapshot_changed",
            "Knowledge snapshot changed or snapshot_revision is missing.", Nothing, "Read get_connection_knowledge, then reassess and submit the current snapshot_revision.", "stale_snapshot"))
    End If
    ' A null category becomes "" and fails. "instructions" is compared case-insensitively, but
    ' Fields uses its default case-sensitive lookup, so "Join_Rules" is refused.
    If request.Category <> "instructions" AndAlso Not Fields.ContainsKey(If(request.Category, "")) Then _
        Throw New McpException("Use a category returned by get_connection_knowledge.")
    If operation = "list" Then
        ' Validates paging and search bounds before any filtering.
        If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 OrElse If(request.Search, "").Length > 256 Then _
            Throw New McpException("Use offset >= 0, limit 1..100 and search <= 256 characters.")
        ' The search is a plain substring test on the serialized JSON, so property names match
        ' too. For example, "Notes" matches every join rule that has a Notes field.
        Dim selected As Entry() = entries.Where(Function(item) item.Category = request.Category AndAlso
            (request.IncludeInactive OrElse item.Active) AndAlso
            (String.IsNullOrWhiteSpace(request.Search) OrElse item.Content.IndexOf(request.Search, StringComparison.OrdinalIgnoreCase) >= 0)).ToArray()
        ' Example: with 250 matches, offset 0 and limit 100 give NextOffset 100, while offset 200
        ' returns 50 entries and NextOffset is null because 250 >= 250. An offset past the end
        ' yields an empty page.
        Dim page As Object() = selected.Skip(request.Offset).Take(request.Limit).Select(AddressOf Summary).ToArray()
        Return New With {request.ConnectionId, .SnapshotRevision = Revision, .CategoryName = request.Category,
            .SearchMode = "literal_case_insensitive_substring; no semantic ranking", .TotalMatches = selected.Length,
            .Entries = page, .NextOffset = If(request.Offset + page.Length >= selected.Length, CType(Nothing, Integer?), request.Offset + page.Length)}
    ElseIf operation = "get" Then
        ' The category matches case-insensitively and the id ordinally. The first match wins,
        ' since Add keeps each key unique.
        Dim found As Entry = entries.FirstOrDefault(Function(item) item.Category = request.Category AndAlso String.Equals(item.Id, request.EntryId, StringComparison.Ordinal))
        If found Is Nothing OrElse (Not found.Active AndAlso Not request.IncludeInactive) Then _
            Throw New McpException("Knowledge entry is unavailable. Browse entries first; inactive entries require include_inactive=true.")
        ' Content always has at least the two characters "{}", so offset 0 is always valid.
        If request.JsonOffset < 0 OrElse request.JsonOffset >= found.Content.Length OrElse request.MaxCharacters < 256 OrElse request.MaxCharacters > 32000 Then _
            Throw New McpException("Use json_offset within the entry and max_characters 256..32000.")
        Dim sliceLength As Integer = Math.Min(request.MaxCharacters, found.Content.Length - request.JsonOffset)
        ' If the slice would end on a high surrogate, it is shortened by one so a surrogate pair
        ' is never split. NextJsonOffset then points at that high surrogate.
        If request.JsonOffset + sliceLength < found.Content.Length AndAlso Char.IsHighSurrogate(found.Content(request.JsonOffset + sliceLength - 1)) Then sliceLength -= 1
        ' An offset landing on a low surrogate would start in the middle of a pair, so it is
        ' refused.
        If request.JsonOffset > 0 AndAlso Char.IsLowSurrogate(found.Content(request.JsonOffset)) Then _
            Throw New McpException("Use the returned next_json_offset.")
        ' Only a single slice covering the whole entry is returned as parsed JSON. Clone is needed
        ' because the JsonDocument is disposed at the end of the Using block.
        Dim complete As Boolean = request.JsonOffset = 0 AndAlso sliceLength = found.Content.Length
        Dim content As Nullable(Of JsonElement) = Nothing
        If complete Then
            Using parsed As JsonDocument = JsonDocument.Parse(found.Content)
                content = parsed.RootElement.Clone()
            End Using
        End If
        ' Exactly one of EntryContent or JsonSlice is set, depending on whether the whole entry
        ' fitted in one slice.
        Return New With {request.ConnectionId, .SnapshotRevision = Revision, .CategoryName = found.Category, found.Id,
            .Active = found.Active, .JsonComplete = complete, .EntryContent = content,
            .JsonSlice = If(complete, Nothing, found.Content.Substring(request.JsonOffset, sliceLength)),
            .JsonOffset = request.JsonOffset, .TotalCharacters = found.Content.Length,
            .NextJsonOffset = If(request.JsonOffset + sliceLength >= found.Content.Length, CType(Nothing, Integer?), request.JsonOffset + sliceLength)}
    End If
    ' Reached only for operation names other than context, list and get.
    Throw New McpException("Unsupported knowledge operation.")
End Function
''' <summary>
''' Summaries omit the content itself but give its character count, so callers can plan get slices.
''' </summary>
Private Shared Function Summary(item As Entry) As Object
    Return New With {item.Id, .Title = item.Title, item.Active, .ContentCharacters = item.Content.Length}
End Function
End Class
