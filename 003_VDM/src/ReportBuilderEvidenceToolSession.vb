' Exposes read-only evidence tools that a model calls to browse schema metadata, saved connection
' knowledge and relationships, with paged JSON results. ExecuteAsync finds the named tool
' definition, checks the arguments against that definition's own parameter schema, then sends the
' call to one handler. The schema catalog and the knowledge profile are loaded lazily on first
' use, under one semaphore, and cached in fields for the life of the session. Knowledge loading
' first tries the catalog, so that eligibility filters can use its fingerprint. Option Compare
' Text makes every VB `=` string comparison here case-insensitive, including tool names,
' categories and entry ids.
Option Compare Text

Imports System.Text.Json.Nodes

    ''' <summary>Serves schema and evidence intents; the model requests selected items and paging.</summary>
    Friend NotInheritable Class ReportBuilderEvidenceToolSession

        ''' <summary>
        ''' Key used to load both the catalog and the profile, and compared against the connection
        ''' names those objects report. Empty when the request context or its name is Nothing.
        ''' </summary>
        Private ReadOnly _connectionName As String
        Private ReadOnly _dependencies As ReportBuilderPipelineDependencies
        ''' <summary>
        ''' Single-slot semaphore that serializes the lazy loads of the catalog and of the profile
        ''' and knowledge list. SemaphoreSlim is not reentrant, so no code path may wait on it while
        ''' already holding it.
        ''' </summary>
        Private ReadOnly _gate As New Threading.SemaphoreSlim(1, 1)
        ''' <summary>
        ''' Cached only after a load passes every check. It stays Nothing when loading failed, and
        ''' ReadRelationships and the envelopes accept that.
        ''' </summary>
        Private _catalog As ReportBuilderSchemaCatalog
        ''' <summary>
        ''' Set before the provider is called, so after any failed load later calls throw at once
        ''' instead of loading again.
        ''' </summary>
        Private _catalogLoadAttempted As Boolean
        Private _profile As ConnectionKnowledgeProfile
        ''' <summary>
        ''' Set only after the profile passes its checks. A profile load that fails is therefore
        ''' tried again on the next call, unlike the catalog.
        ''' </summary>
        Private _profileLoaded As Boolean
        ''' <summary>
        ''' Knowledge entries built once from the profile and sorted. Eligibility is decided with
        ''' whatever catalog was available when the list was first built.
        ''' </summary>
        Private _knowledge As List(Of EvidenceEntry)

        ''' <summary>
        ''' Pipe-separated category list. CategoryProperty splits it into the JSON enum, so this
        ''' order is the order offered to the model.
        ''' </summary>
        Private Const Categories As String =
            "instructions|example_report|successful_query|schema_vocabulary|join_rule|repair_lesson|memory"

        Friend Sub New(context As ReportBuilderRequestContext,
                       dependencies As ReportBuilderPipelineDependencies)
            ' Null-conditional plus If() lets a missing context or name fall back to an empty key
            ' instead of throwing.
            _connectionName = If(context?.ConnectionName, "")
            _dependencies = dependencies
        End Sub

        ''' <summary>
        ''' Builds fresh definition objects on every call. ExecuteAsync relies on this to look up
        ''' the schema it validates against, so editing a property here changes both what the model
        ''' sees and what is accepted.
        ''' </summary>
        Friend Function GetDefinitions() As JsonArray
            ' Each properties argument is a raw JSON member fragment that Definition splices into
            ' an object schema. Fragments must be comma-joined with no trailing comma. Page limits
            ' are 100 for schema and relationships and 50 for knowledge search, and
            ' read_query_knowledge pages by characters instead.
            Return New JsonArray(
                Definition(
                    "search_schema",
                    "Browse or search the current connection's complete schema metadata. Terms are OR substring matches across object/column names and descriptions; [] browses. Page through results, then describe exact objects to see every field.",
                    """terms"":{""type"":""array"",""items"":{""type"":""string""},""maxItems"":12}," &
                    PageProperties(100)),
                Definition(
                    "describe_schema_object",
                    "Read the actual fields of an exact fully qualified object_id returned by search_schema. Pages retain all columns, independent of search terms. No rows are read.",
                    """object_id"":{""type"":""string""}," & PageProperties(100)),
                Definition(
                    "search_query_knowledge",
                    "Browse/search saved query-building knowledge by category and model-supplied OR substring terms. [] browses; use exact entry IDs to read complete definitions. Search matches names/descriptions/guidance, not runtime data.",
                    CategoryProperty(True) &
                    ",""terms"":{""type"":""array"",""items"":{""type"":""string""},""maxItems"":12}," &
                    PageProperties(50)),
                Definition(
                    "read_query_knowledge",
                    "Read a saved evidence definition as paginated JSON text. Saved SQL is preserved exactly; parameters expose names/types only. Follow next_offset until complete. Does not run queries or native lookups.",
                    CategoryProperty(False) &
                    ",""entry_id"":{""type"":""string""}," &
                    """offset"":{""type"":""integer"",""minimum"":0}," &
                    """max_characters"":{""type"":""integer"",""minimum"":1,""maximum"":16000}"),
                Definition(
                    "read_relationships",
                    "Read provider relationships and eligible saved join evidence, scoped to an exact object_id, or empty object_id to browse all. Evidence supports model judgment; it never requires joins or outputs.",
                    """object_id"":{""type"":""string""}," & PageProperties(100)))
        End Function

        ''' <summary>
        ''' Returns a JSON object in every handled case. Failures are reported through the Failure
        ''' shape, and only cancellation escapes as an exception.
        ''' </summary>
        Friend Async Function ExecuteAsync(name As String,
                                           arguments As JsonObject,
                                           token As Threading.CancellationToken) As Task(Of JsonObject)
            token.ThrowIfCancellationRequested()
            ' Because of Option Compare Text this match ignores case. For example, "Search_Schema"
            ' finds the search_schema definition and also reaches the matching Case below.
            Dim definition = GetDefinitions().OfType(Of JsonObject).
                FirstOrDefault(Function(item) item("name").GetValue(Of String)() = name)
            If definition Is Nothing Then Return Failure("name", "unknown_tool",
                "Use a registered evidence tool.")
            ' Validation runs before any loading, so a malformed call never triggers a catalog or
            ' profile load. Nothing means the arguments are valid.
            Dim validation = ValidateArguments(arguments,
                                               DirectCast(definition("parameters"), JsonObject))
            If validation IsNot Nothing Then Return validation

            Try
                Select Case name
                    Case "search_schema"
                        Dim catalog = Await GetCatalogAsync(token).ConfigureAwait(False)
                        Return SearchSchema(arguments, catalog, token)
                    Case "describe_schema_object"
                        Dim catalog = Await GetCatalogAsync(token).ConfigureAwait(False)
                        Return DescribeObject(arguments, catalog, token)
                    ' Both knowledge tools share the cached entry list. VB's If() evaluates only
                    ' the chosen branch, so only one handler runs.
                    Case "search_query_knowledge", "read_query_knowledge"
                        Dim entries = Await GetKnowledgeAsync(token).ConfigureAwait(False)
                        Return If(name = "search_query_knowledge",
                                  SearchKnowledge(arguments, entries, token),
                                  ReadKnowledge(arguments, entries))
                    Case "read_relationships"
                        ' Awaited only for its side effects. It loads _profile, whose JoinRules
                        ' ReadRelationships reads directly, and it tries the catalog. _catalog is
                        ' then passed even when it is Nothing, and ReadRelationships checks for
                        ' that.
                        Await GetKnowledgeAsync(token).ConfigureAwait(False)
                        Return ReadRelationships(arguments, _catalog, token)
                End Select
            Catch ex As OperationCanceledException
                ' Cancellation is rethrown so callers see it as cancellation rather than as
                ' unavailable evidence.
                Throw
            Catch ex As Exception
                Return Failure("evidence", "evidence_unavailable",
                    "Evidence could not be loaded. Do not infer that an object or saved definition is absent; explain the unavailable evidence or use other supplied context.")
            End Try
            ' Reached only when no Case branch above returned.
            Return Failure("name", "unknown_tool", "Use a registered evidence tool.")
        End Function

        ''' <summary>
        ''' Unlike ExecuteAsync, this does not catch load failures, so a missing provider or a
        ''' rejected catalog surfaces to the caller as an exception.
        ''' </summary>
        Friend Async Function BuildSchemaSummaryAsync(token As Threading.CancellationToken) As Task(Of ReportBuilderSchemaContextResult)
            Dim catalog = Await GetCatalogAsync(token).ConfigureAwait(False)
            ' Counts list slots, including null table entries, while the column sum below skips
            ' them. For example, tables with 4 and 2 columns plus one null slot give 3 objects and
            ' 6 columns.
            Dim tableCount = If(catalog.Tables, New List(Of ReportBuilderSchemaTableMetadata)).Count
            Dim columnCount = (If(catalog.Tables, New List(Of ReportBuilderSchemaTableMetadata)) _
                    .Where(Function(table) table IsNot Nothing) _
                    .Sum(Function(table) If(table.Columns?.Count, 0)))
            ' Lines are joined with CRLF, and PromptCharacterCount reports the length of exactly
            ' this joined text.
            Dim summary = String.Join(vbCrLf, {
                "Schema evidence is available through the native read-only evidence tools.",
                $"Connection profile: {_connectionName}",
                $"Runtime provider: {catalog.ProviderName}; provider kind: {catalog.ProviderKind}",
                $"Catalog currently supplied: {tableCount} objects; {columnCount} columns. Empty column metadata means unavailable metadata, not proof that an object has no fields.",
                $"Schema fingerprint: {catalog.SchemaFingerprint}",
                "Use search_schema and paginated describe_schema_object to inspect actual names, types and descriptions. Use read_relationships for scoped relationship evidence.",
                "Use search_query_knowledge/read_query_knowledge for saved patterns and editable vocabulary. An empty search browses; an omitted field in a page is not absent.",
                "The model selects evidence and authors SQL. Tool results do not authorize execution or alter the current report or user-selected mappings."})
            Return New ReportBuilderSchemaContextResult With {
                .Prompt = summary,
                .Catalog = catalog,
                .DeliveryMode = "native_evidence_tools",
                .CatalogTableCount = tableCount,
                .CatalogColumnCount = columnCount,
                .PromptCharacterCount = summary.Length,
                .BudgetProfile = "native_evidence_tools"}
        End Function

        Private Async Function GetCatalogAsync(token As Threading.CancellationToken) As Task(Of ReportBuilderSchemaCatalog)
            ' The wait sits outside the Try, so Release in Finally runs only after the gate was
            ' actually acquired. A cancelled wait releases nothing.
            Await _gate.WaitAsync(token).ConfigureAwait(False)
            Try
                If _catalog Is Nothing Then
                    ' A previous attempt failed, so the session gives up rather than calling the
                    ' provider again.
                    If _catalogLoadAttempted Then Throw New InvalidOperationException()
                    If _dependencies?.SchemaCatalogProvider Is Nothing Then Throw New InvalidOperationException()
                    _catalogLoadAttempted = True
                    Dim catalog = Await _dependencies.SchemaCatalogProvider.LoadCatalogAsync(
                        _connectionName, token, False).ConfigureAwait(False)
                    ' A null catalog is rejected. A catalog that names a different connection is
                    ' rejected too, ignoring case, but a blank catalog name is accepted as
                    ' matching.
                    If catalog Is Nothing Then Throw New InvalidOperationException()
                    If Not String.IsNullOrWhiteSpace(catalog.ConnectionName) AndAlso
                       Not String.Equals(catalog.ConnectionName, _connectionName,
                       StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException()
                    ' Cached only here, after the checks, so a rejected catalog is never served.
                    _catalog = catalog
                End If
                Return _catalog
            Finally
                ' Released even when loading throws, so later callers are not left blocked.
                _gate.Release()
            End Try
        End Function

        Private Async Function GetKnowledgeAsync(token As Threading.CancellationToken) As Task(Of List(Of EvidenceEntry))
            ' The catalog is optional here. Non-cancellation failures are swallowed and leave it
            ' Nothing, and the eligibility checks below then receive an empty fingerprint or a
            ' Nothing catalog.
            Dim catalog As ReportBuilderSchemaCatalog = Nothing
            Try
                catalog = Await GetCatalogAsync(token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                Throw
            Catch
            End Try
            ' Taken only after GetCatalogAsync has released the gate. Waiting on it while holding
            ' it would never complete, because the semaphore has one slot.
            Await _gate.WaitAsync(token).ConfigureAwait(False)
            Try
                If Not _profileLoaded Then
                    If _dependencies?.KnowledgeRepository Is Nothing Then Throw New InvalidOperationException()
                    ' When the repository is a ConnectionKnowledgeRepository, a new
                    ' ConnectionKnowledgeStore keyed by the connection name loads the profile
                    ' instead of the repository's own LoadProfile.
                    If TypeOf _dependencies.KnowledgeRepository Is ConnectionKnowledgeRepository Then
                        _profile = New ConnectionKnowledgeStore(_connectionName).LoadProfile()
                    Else
                        _profile = _dependencies.KnowledgeRepository.LoadProfile(_connectionName)
                    End If
                    ' A null profile, or one that names another connection (a blank name is
                    ' allowed), throws before _profileLoaded is set.
                    If _profile Is Nothing Then Throw New InvalidOperationException()
                    If Not String.IsNullOrWhiteSpace(_profile.ConnectionName) AndAlso
                       Not String.Equals(_profile.ConnectionName, _connectionName,
                       StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException()
                    _profileLoaded = True
                End If
                ' Later calls reuse the built list, so profile edits made after the first build
                ' are not seen by this session.
                If _knowledge IsNot Nothing Then Return _knowledge

                Dim entries = New List(Of EvidenceEntry)()
                ' The two instruction entries use fixed ids, so they are always present. Their
                ' guidance text may still be null.
                AddEntry(entries, "instructions", "AgentInstructions",
                         "Saved profile instructions", "Editable profile operating guidance",
                         New JsonObject From {{"guidance", _profile.AgentInstructions}})
                AddEntry(entries, "instructions", "SchemaDiscoveryInstructions",
                         "Saved schema discovery instructions", "Editable profile schema guidance",
                         New JsonObject From {{"guidance", _profile.SchemaDiscoveryInstructions}})

                ' Null collections act as empty and null items are skipped. The token is checked
                ' once per item so a large profile can be cancelled between items.
                For Each example In If(_profile.ExampleReports, New List(Of KnowledgeExampleReport))
                    token.ThrowIfCancellationRequested()
                    If example Is Nothing Then Continue For
                    Dim expressions = New JsonArray()
                    For Each expression In If(example.EmbeddedExpressions, New List(Of KnowledgeEmbeddedExpression))
                        If expression Is Nothing Then Continue For
                        expressions.Add(New JsonObject From {
                                        {"name", expression.Name},
                                        {"source", expression.Source},
                                        {"expression", expression.Expression},
                                        {"data_type", expression.DataType},
                                        {"detail", expression.DetailExpression},
                                        {"summary", expression.SummaryExpression}})
                    Next
                    ' The finished report and visualization XML are exposed only as presence
                    ' flags, never as content. AddEntry drops the example if its Id is blank.
                    AddEntry(entries, "example_report", example.Id, example.Name, example.Description,
                             New JsonObject From {
                                {"sql", example.SqlTemplate},
                                {"user_request", example.UserRequest},
                                {"embedded_expressions", expressions},
                                {"parameters", ParameterMetadata(example.Parameters)},
                                {"has_finished_report", Not String.IsNullOrWhiteSpace(example.FinishedReportXml)},
                                {"has_visualize", Not String.IsNullOrWhiteSpace(example.VisualizeXml)}})
                Next

                For Each query In If(_profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery))
                    token.ThrowIfCancellationRequested()
                    ' Successful queries are listed only when the maintenance service accepts them
                    ' for the current schema fingerprint. An empty string is passed when no
                    ' catalog loaded.
                    If ConnectionKnowledgeMaintenanceService.IsSuccessfulQueryRuntimeEligible(query, If(catalog?.SchemaFingerprint, "")) Then
                        AddEntry(entries, "successful_query", query.Id, query.Title, query.Description,
                                 New JsonObject From {
                                    {"sql", query.Sql},
                                    {"user_request", query.UserRequest},
                                    {"output_summary", query.OutputSummary},
                                    {"filter_summary", query.FilterSummary},
                                    {"provider_kind", query.ProviderKind},
                                    {"schema_fingerprint", query.SchemaFingerprint},
                                    {"validation_source", query.ValidationSource},
                                    {"parameters", ParameterMetadata(query.Parameters)}})
                    End If
                Next

                For Each entry In If(_profile.SchemaVocabulary, New List(Of KnowledgeSchemaVocabularyEntry))
                    token.ThrowIfCancellationRequested()
                    ' Disabled vocabulary entries are left out. VB's & operator treats a Nothing
                    ' Meaning or Notes as empty text, so the description never throws.
                    If entry IsNot Nothing AndAlso entry.IsEnabled Then
                        AddEntry(entries, "schema_vocabulary", entry.Id, entry.Term,
                                 entry.Meaning & " " & entry.Notes,
                                 New JsonObject From {
                                    {"term", entry.Term},
                                    {"variants", StringArray(entry.Variants)},
                                    {"scope", entry.Scope},
                                    {"applies_to", entry.AppliesTo},
                                    {"meaning", entry.Meaning},
                                    {"notes", entry.Notes},
                                    {"units", entry.Units},
                                    {"row_grain", entry.RowGrain},
                                    {"relationship_multiplicity", entry.RelationshipMultiplicity},
                                    {"aggregation_guidance", entry.AggregationGuidance},
                                    {"evidence_source", entry.EvidenceSource},
                                    {"source", entry.Source}})
                    End If
                Next

                For Each rule In If(_profile.JoinRules, New List(Of KnowledgeJoinRule))
                    token.ThrowIfCancellationRequested()
                    ' Eligibility receives the catalog itself, which may be Nothing. The entry
                    ' name takes the form "From -> To" for display and search.
                    If ConnectionKnowledgeMaintenanceService.IsJoinRuleRuntimeEligible(rule, catalog) Then
                        AddEntry(entries, "join_rule", rule.Id,
                                 $"{rule.FromTable} -> {rule.ToTable}",
                                 rule.AppliesWhen & " " & rule.Notes, JoinDefinition(rule))
                    End If
                Next

                For Each lesson In If(_profile.RepairLessons, New List(Of KnowledgeRepairLesson))
                    token.ThrowIfCancellationRequested()
                    ' Filtered by fingerprint like successful queries. The name joins table and
                    ' column with a dot, such as "Orders.Total".
                    If ConnectionKnowledgeMaintenanceService.IsRepairLessonRuntimeEligible(lesson, If(catalog?.SchemaFingerprint, "")) Then
                        AddEntry(entries, "repair_lesson", lesson.Id,
                                 $"{lesson.AffectedTable}.{lesson.AffectedColumn}",
                                 lesson.Guidance,
                                 New JsonObject From {
                                    {"guidance", lesson.Guidance},
                                    {"failed_sql", lesson.FailedSql},
                                    {"corrected_sql", lesson.CorrectedSql},
                                    {"provider_kind", lesson.ProviderKind},
                                    {"schema_fingerprint", lesson.SchemaFingerprint},
                                    {"validation_source", lesson.ValidationSource}})
                    End If
                Next

                For Each memory In If(_profile.UserMemories, New List(Of KnowledgeUserMemory))
                    token.ThrowIfCancellationRequested()
                    If memory Is Nothing Then Continue For
                    AddEntry(entries, "memory", memory.Id, memory.Kind, memory.Content,
                             New JsonObject From {
                                {"content", memory.Content},
                                {"scope", memory.Scope},
                                {"kind", memory.Kind},
                                {"importance", memory.Importance}})
                Next

                ' Ordinal sort by category, then by id, gives a fixed order, so paging offsets
                ' stay meaningful across calls. For example, example_report comes before
                ' instructions, which comes before join_rule.
                _knowledge = entries _
                    .OrderBy(Function(entry) entry.Category, StringComparer.Ordinal) _
                    .ThenBy(Function(entry) entry.Id, StringComparer.Ordinal) _
                    .ToList()
                Return _knowledge
            Finally
                _gate.Release()
            End Try
        End Function

        ''' <summary>
        ''' Lists every non-null table whose key or description matches, or that has at least one
        ''' matching column. An empty term list lists them all.
        ''' </summary>
        Private Function SearchSchema(args As JsonObject,
                                      catalog As ReportBuilderSchemaCatalog,
                                      token As Threading.CancellationToken) As JsonObject
            Dim terms = ReadSearchTerms(args)
            Dim items = New List(Of JsonObject)()
            ' Sorted case-insensitively by key so pages are stable regardless of provider order.
            For Each table In If(catalog.Tables, New List(Of ReportBuilderSchemaTableMetadata)) _
                    .Where(Function(item) item IsNot Nothing) _
                    .OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
                token.ThrowIfCancellationRequested()
                Dim columns = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata))
                ' Counts non-null columns whose name or description matches. With no terms it
                ' equals the number of non-null columns. For example, the term "cust" against a
                ' table with a CustomerId column gives 1.
                Dim matchingColumns = columns.AsEnumerable().Count(Function(column) column IsNot Nothing AndAlso
                    MatchesSearchTerms(terms, column.Name, column.Description))
                If MatchesSearchTerms(terms, table.Key, table.Description) OrElse matchingColumns <> 0 Then
                    ' Descriptions are cut to 600 characters to keep each page small. column_count
                    ' includes null column slots.
                    items.Add(New JsonObject From {
                        {"object_id", table.Key},
                        {"object_type", table.ObjectType},
                        {"description", Bounded(table.Description, 600)},
                        {"column_count", columns.Count},
                        {"matching_column_count", matchingColumns},
                        {"column_metadata_status", If(columns.Count = 0, "metadata_unavailable", "available")}})
                End If
            Next
            ' Paging also wraps the items in the common envelope.
            Return Page(items, args, catalog)
        End Function

        Private Function DescribeObject(args As JsonObject,
                                        catalog As ReportBuilderSchemaCatalog,
                                        token As Threading.CancellationToken) As JsonObject
            ' Validation guarantees object_id is present and is a string.
            Dim objectId = args("object_id").GetValue(Of String)()
            ' Checked before lookup, so an empty catalog reports missing metadata instead of an
            ' unknown object.
            If catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
                Return Failure("object_id", "metadata_unavailable",
                    "The schema catalog is unavailable. Do not infer that the object or its fields are absent; use supplied saved evidence or explain the missing metadata.")
            End If
            Dim table = FindObject(catalog, objectId)
            If table Is Nothing Then Return Failure("object_id", "object_not_found",
                "Use an exact fully qualified object_id returned by search_schema.")
            ' Returns a plain envelope without items, total or offset fields, so the offset and
            ' limit arguments are ignored in this case.
            If table.Columns Is Nothing OrElse table.Columns.Count = 0 Then
                Dim unavailable = Envelope(catalog)
                unavailable("object_id") = table.Key
                unavailable("column_metadata_status") = "metadata_unavailable"
                unavailable("guidance") =
                    "Column metadata is unavailable for this object. Do not infer that it has no fields. Use supplied saved definitions or explain the missing metadata."
                Return unavailable
            End If
            Dim items = New List(Of JsonObject)()
            ' Columns stay in catalog order, unsorted, and null slots are skipped, so total counts
            ' only non-null columns.
            For Each column In If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata))
                token.ThrowIfCancellationRequested()
                If column Is Nothing Then Continue For
                items.Add(New JsonObject From {
                   {"name", column.Name},
                   {"data_type", column.DataType},
                   {"logical_type", column.LogicalType.ToString()},
                   {"description", Bounded(column.Description, 1000)},
                   {"primary_key", column.IsPrimaryKey},
                   {"nullable", NullableBoolean(column.IsNullable)},
                   {"indexed", NullableBoolean(column.IsIndexed)},
                   {"unique", NullableBoolean(column.IsUnique)}})
            Next
            Dim result = Page(items, args, catalog)
            result("object_id") = table.Key
            result("column_metadata_status") = "available"
            Return result
        End Function

        Private Function SearchKnowledge(args As JsonObject,
                                         entries As List(Of EvidenceEntry),
                                         token As Threading.CancellationToken) As JsonObject
            ' The category is either "all" or one stored category. Option Compare Text makes the
            ' comparison below ignore case.
            Dim category = args("category").GetValue(Of String)()
            Dim terms = ReadSearchTerms(args)
            Dim items = New List(Of JsonObject)()
            For Each entry In entries
                token.ThrowIfCancellationRequested()
                ' Terms are also matched against SearchText, the full serialized definition, so a
                ' term can hit SQL, notes or parameter names that are not shown in the listing.
                If (category = "all" OrElse category = entry.Category) AndAlso
                   MatchesSearchTerms(terms, entry.Name, entry.Description, entry.SearchText) Then
                    items.Add(New JsonObject From {
                        {"category", entry.Category},
                        {"entry_id", entry.Id},
                        {"name", Bounded(entry.Name, 400)},
                        {"description", Bounded(entry.Description, 700)},
                        {"provenance", "saved_profile_knowledge"}})
                End If
            Next
            ' Uses the cached _catalog only for envelope fields. When it is Nothing, the page
            ' carries the metadata_unavailable note.
            Return Page(items, args, _catalog)
        End Function

        ''' <summary>
        ''' Returns one slice of an entry's serialized definition. Offsets and lengths count UTF-16
        ''' characters of the JSON text.
        ''' </summary>
        Private Function ReadKnowledge(args As JsonObject, entries As List(Of EvidenceEntry)) As JsonObject
            ' "all" cannot reach this point, because the read tool's category enum excludes it.
            ' Both comparisons ignore case under Option Compare Text.
            Dim entry = entries.FirstOrDefault(Function(item) item.Category = args("category").GetValue(Of String)() AndAlso
                                                              item.Id = args("entry_id").GetValue(Of String)())
            If entry Is Nothing Then
                Return Failure("entry_id", "knowledge_not_found", "Use an eligible category and exact entry_id returned by search_query_knowledge.")
            End If
            Dim offset = args("offset").GetValue(Of Integer)()
            Dim maxCharacters = args("max_characters").GetValue(Of Integer)()
            Dim content = entry.Definition.ToJsonString()
            ' An offset equal to the length is allowed and returns empty, complete content. Only
            ' offsets past the end fail.
            If offset > content.Length Then
                Return Failure("offset", "offset_out_of_range", "Use next_offset from the previous page, or start at zero.")
            End If
            ' For example, with 25000 characters and a 16000 maximum, offset 0 returns 16000 with
            ' next_offset 16000. Offset 16000 then returns the last 9000 characters and complete
            ' is true.
            Dim length = Math.Min(maxCharacters, content.Length - offset)
            Dim result = Envelope(_catalog)
            result("category") = entry.Category
            result("entry_id") = entry.Id
            result("content_format") = "json_text_utf16_offsets"
            result("content") = content.Substring(offset, length)
            result("total_characters") = content.Length
            result("offset") = offset
            result("complete") = offset + length >= content.Length
            ' The cast gives If() a JsonNode common type, so the final page writes JSON null.
            result("next_offset") = If(offset + length < content.Length, CType(offset + length, JsonNode), Nothing)
            Return result
        End Function

        ''' <summary>
        ''' Merges provider relationships with eligible saved join rules, optionally limited to one
        ''' object. An empty object_id browses all of them.
        ''' </summary>
        Private Function ReadRelationships(args As JsonObject,
                                           catalog As ReportBuilderSchemaCatalog,
                                           token As Threading.CancellationToken) As JsonObject
            Dim objectId = args("object_id").GetValue(Of String)()
            ' Unknown objects are rejected only when the catalog has tables. Without schema
            ' metadata any id is accepted and simply filters by name.
            If objectId.Length > 0 AndAlso catalog IsNot Nothing AndAlso
               catalog.Tables IsNot Nothing AndAlso catalog.Tables.Count > 0 AndAlso
               FindObject(catalog, objectId) Is Nothing Then
                Return Failure("object_id", "object_not_found",
                    "Use an exact fully qualified object_id returned by search_schema, or empty text to browse all relationships.")
            End If
            Dim relationships = New List(Of JsonObject)()
            ' Provider relationships come first and join rules after them, each in source order,
            ' so offsets depend on both sources staying unchanged.
            For Each relationship In If(catalog?.Relationships, New List(Of ReportBuilderSchemaRelationshipMetadata))
                token.ThrowIfCancellationRequested()
                If relationship IsNot Nothing AndAlso InScope(objectId, relationship.FromTable, relationship.ToTable) Then
                    relationships.Add(New JsonObject From {
                        {"from_table", relationship.FromTable},
                        {"from_column", relationship.FromColumn},
                        {"to_table", relationship.ToTable},
                        {"to_column", relationship.ToColumn},
                        {"relationship_type", relationship.RelationshipType},
                        {"source", relationship.Source},
                        {"confidence", relationship.Confidence}})
                End If
            Next
            ' _profile is set here because ExecuteAsync awaited GetKnowledgeAsync first, and a
            ' failed profile load would have ended in evidence_unavailable.
            For Each rule In If(_profile.JoinRules, New List(Of KnowledgeJoinRule))
                token.ThrowIfCancellationRequested()
                If ConnectionKnowledgeMaintenanceService.IsJoinRuleRuntimeEligible(rule, catalog) AndAlso
                   InScope(objectId, rule.FromTable, rule.ToTable) Then
                    ' Built fresh, so these items lack the category and provenance fields that
                    ' AddEntry stamps onto the knowledge copy. Eligibility is rechecked against
                    ' the current catalog.
                    relationships.Add(JoinDefinition(rule))
                End If
            Next
            Return Page(relationships, args, catalog)
        End Function

        ''' <summary>
        ''' Produces a new object on every call. This matters because AddEntry mutates the object it
        ''' receives and a JsonNode can belong to only one parent.
        ''' </summary>
        Private Shared Function JoinDefinition(rule As KnowledgeJoinRule) As JsonObject
            Return New JsonObject From {
                {"entry_id", rule.Id},
                {"from_table", rule.FromTable},
                {"from_column", rule.FromColumn},
                {"to_table", rule.ToTable},
                {"to_column", rule.ToColumn},
                {"join_type", rule.JoinType},
                {"sql", rule.JoinStatement},
                {"applies_when", rule.AppliesWhen},
                {"notes", rule.Notes},
                {"source", rule.Source},
                {"preferred", rule.IsPreferred}}
        End Function

        ''' <summary>
        ''' Exposes only the name and the two type fields of each parameter, never values. A null
        ''' collection gives an empty array.
        ''' </summary>
        Private Shared Function ParameterMetadata(parameters As IEnumerable(Of ViewParameter)) As JsonArray
            Dim result = New JsonArray()
            For Each parameter In If(parameters, Enumerable.Empty(Of ViewParameter)())
                If parameter IsNot Nothing Then
                    result.Add(New JsonObject From {
                       {"name", parameter.Name},
                       {"type", parameter.Type},
                       {"data_type", parameter.DataType}})
                End If
            Next
            Return result
        End Function

        Private Shared Sub AddEntry(entries As List(Of EvidenceEntry),
                                    category As String,
                                    id As String,
                                    name As String,
                                    description As String,
                                    definition As JsonObject)
            ' Entries without a usable id are dropped silently, because they could never be read
            ' back by entry_id.
            If String.IsNullOrWhiteSpace(id) Then Return
            ' Stamps identity fields into the definition itself, so read_query_knowledge content
            ' describes itself. This mutates the caller's object.
            definition("category") = category
            definition("entry_id") = id
            definition("name") = If(name, "")
            definition("description") = If(description, "")
            definition("provenance") = "saved_profile_knowledge"
            ' SearchText is serialized after stamping, so it includes the provenance text. A
            ' search for "saved_profile" therefore matches every entry.
            entries.Add(New EvidenceEntry With {
                        .Category = category,
                        .Id = id,
                        .Name = If(name, ""),
                        .Description = If(description, ""),
                        .Definition = definition,
                        .SearchText = definition.ToJsonString()})
        End Sub

        Private Function Envelope(catalog As ReportBuilderSchemaCatalog) As JsonObject
            ' Schema counts as available only when at least one table is present. A loaded catalog
            ' with an empty table list still gets the verification note.
            Dim hasSchema = catalog IsNot Nothing AndAlso catalog.Tables IsNot Nothing AndAlso catalog.Tables.Count > 0
            ' Shared success header. The two false flags mark every successful response as
            ' metadata only.
            Dim result = New JsonObject From {
                {"ok", True},
                {"connection_name", _connectionName},
                {"schema_fingerprint", If(catalog?.SchemaFingerprint, "")},
                {"provider_kind", If(catalog?.ProviderKind, "")},
                {"schema_metadata_status", If(hasSchema, "available", "metadata_unavailable")},
                {"source", "native_metadata_and_saved_knowledge"},
                {"report_sql_executed", False},
                {"contains_result_values", False}}
            If Not hasSchema Then
                result("schema_verification_note") =
                    "Live schema metadata is unavailable. Saved evidence is readable but its applicability to the current schema could not be verified; do not infer that objects or fields are absent."
            End If
            Return result
        End Function

        Private Function Page(items As List(Of JsonObject),
                              args As JsonObject,
                              catalog As ReportBuilderSchemaCatalog) As JsonObject
            ' Validation guarantees offset is 0 or more and limit lies between 1 and the tool's
            ' declared maximum.
            Dim offset = args("offset").GetValue(Of Integer)()
            ' An offset equal to the count returns an empty, complete page. Only offsets past the
            ' end fail.
            If offset > items.Count Then
                Return Failure("offset", "offset_out_of_range",
                    "Use next_offset from the previous page, or start at zero.")
            End If
            Dim limit = args("limit").GetValue(Of Integer)()
            Dim result = Envelope(catalog)
            Dim pageItems = New JsonArray()
            ' For example, 230 items at offset 100 with limit 100 give 100 items and next_offset
            ' 200. Offset 200 gives the last 30 with complete true and a null next_offset. Each
            ' item is created per call, so attaching it here finds no existing parent.
            For Each item In items.Skip(offset).Take(limit)
                pageItems.Add(item)
            Next
            result("items") = pageItems
            result("total") = items.Count
            result("offset") = offset
            result("complete") = offset + pageItems.Count >= items.Count
            result("next_offset") = If(offset + pageItems.Count < items.Count,
                                       CType(offset + pageItems.Count, JsonNode), Nothing)
            Return result
        End Function

        ''' <summary>
        ''' Requires an exact key match ignoring case, and the first match wins. A null table list
        ''' behaves as empty.
        ''' </summary>
        Private Shared Function FindObject(catalog As ReportBuilderSchemaCatalog,
                                           key As String) As ReportBuilderSchemaTableMetadata
            Return (If(catalog.Tables, New List(Of ReportBuilderSchemaTableMetadata))) _
                   .FirstOrDefault(Function(table) table IsNot Nothing AndAlso
                   String.Equals(table.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function InScope(key As String,
                                        fromTable As String,
                                        toTable As String) As Boolean
            ' An empty key puts everything in scope. Otherwise either end of the link must equal
            ' the key, ignoring case, and a null end never matches.
            Return key.Length = 0 OrElse String.Equals(key, fromTable, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(key, toTable, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function ReadSearchTerms(args As JsonObject) As List(Of String)
            ' Trims terms, drops blank ones and removes case-insensitive duplicates. For example,
            ' [" Cust ", "cust", ""] becomes ["Cust"]. Validation has already ensured every item
            ' is a string.
            Return DirectCast(args("terms"), JsonArray) _
                   .Select(Function(item) item.GetValue(Of String)().Trim()) _
                   .Where(Function(item) item.Length > 0) _
                   .Distinct(StringComparer.OrdinalIgnoreCase) _
                   .ToList()
        End Function

        Private Shared Function MatchesSearchTerms(terms As List(Of String),
                                                   ParamArray values As String()) As Boolean
            ' Terms are OR-ed and substring-matched without regard to case, and null values count
            ' as empty. For example, the terms ["ord", "zzz"] match "Orders" through the first
            ' term alone.
            Return terms.Count = 0 OrElse terms.Any(Function(term) values.Any(
                   Function(value) If(value, "").IndexOf(term,
                   StringComparison.OrdinalIgnoreCase) >= 0))
        End Function

        Private Shared Function StringArray(values As IEnumerable(Of String)) As JsonArray
            Dim result = New JsonArray()
            ' Null items become empty strings so the array holds only string values.
            For Each value In If(values, Enumerable.Empty(Of String)())
                result.Add(If(value, ""))
            Next
            Return result
        End Function

        Private Shared Function NullableBoolean(value As Boolean?) As JsonNode
            ' The cast gives If() a JsonNode type, so a missing value writes JSON null.
            Return If(value.HasValue, CType(value.Value, JsonNode), Nothing)
        End Function

        ''' <summary>
        ''' Truncates by UTF-16 character count. A Nothing value becomes an empty string.
        ''' </summary>
        Private Shared Function Bounded(value As String, limit As Integer) As String
            Dim result = If(value, "")
            Return If(result.Length > limit, result.Substring(0, limit), result)
        End Function

        Private Shared Function Definition(name As String,
                                           description As String,
                                           properties As String) As JsonObject
            ' Wraps the fragment in an object schema that forbids extra properties.
            ' ValidateArguments enforces the same rule at runtime.
            Dim parameters = JsonNode.Parse(
                "{""type"":""object"",""additionalProperties"":false,""properties"":{" &
                properties & "}}").AsObject()
            ' Every declared property is marked required, which strict function schemas expect.
            ' Optional fields are expressed as empty values such as [] or "" instead.
            parameters("required") =
                StringArray(DirectCast(parameters("properties"),
                                       JsonObject).Select(Function(pair) pair.Key))
            Return New JsonObject From {
                {"type", "function"},
                {"name", name},
                {"description", description},
                {"strict", True},
                {"parameters", parameters}}
        End Function

        Private Shared Function PageProperties(limit As Integer) As String
            ' The maximum is written with invariant culture so the JSON digits do not depend on
            ' the current culture.
            Return """offset"":{""type"":""integer"",""minimum"":0}," &
                   """limit"":{""type"":""integer"",""minimum"":1,""maximum"":" &
                   limit.ToString(System.Globalization.CultureInfo.InvariantCulture) & "}"
        End Function

        Private Shared Function CategoryProperty(includeAll As Boolean) As String
            Dim values = Categories.Split("|"c).ToList()
            ' "all" is offered first, and only to the search tool, because reading needs one
            ' concrete category.
            If includeAll Then values.Insert(0, "all")
            Return """category"":{""type"":""string"",""enum"":" &
                   StringArray(values).ToJsonString() & "}"
        End Function

        ''' <summary>
        ''' Returns the first failure found, or Nothing. Unknown fields are checked before missing
        ''' ones, and missing fields are reported in declaration order.
        ''' </summary>
        Private Shared Function ValidateArguments(args As JsonObject,
                                                  schema As JsonObject) As JsonObject
            If args Is Nothing Then Return Failure("arguments", "missing_arguments", "Supply all fields in the tool schema.")
            Dim properties = DirectCast(schema("properties"), JsonObject)
            For Each pair In args
                If Not properties.ContainsKey(pair.Key) Then
                    Return Failure(pair.Key, "unknown_field", "Use only fields declared in the tool schema.")
                End If
            Next
            ' Presence is required for every declared property. A JSON null counts as missing.
            For Each pair In properties
                Dim value As JsonNode = Nothing
                If Not args.TryGetPropertyValue(pair.Key, value) OrElse value Is Nothing Then
                    Return Failure(pair.Key, "missing_field", "Supply the required field using the tool schema.")
                End If
                Dim definition = DirectCast(pair.Value, JsonObject)
                Dim json = TryCast(value, JsonValue)
                Select Case definition("type").GetValue(Of String)()
                    Case "integer"
                        Dim number As Integer
                        ' Rejects values that are not numbers or that do not convert to an
                        ' Integer.
                        If json Is Nothing OrElse Not json.TryGetValue(number) Then
                            Return Failure(pair.Key, "invalid_type", "Supply an integer.")
                        End If
                        ' Every integer property declares a minimum, so reading it here never
                        ' meets a missing key. A maximum is checked only when one is declared.
                        If number < definition("minimum").GetValue(Of Integer)() OrElse
                           (definition.ContainsKey("maximum") AndAlso number > definition("maximum").GetValue(Of Integer)()) Then
                            Return Failure(pair.Key, "out_of_range", "Use the bounds declared in the tool schema.")
                        End If
                    Case "string"
                        Dim text As String = Nothing
                        If json Is Nothing OrElse Not json.TryGetValue(text) Then
                            Return Failure(pair.Key, "invalid_type", "Supply a string.")
                        End If
                        ' Caps every string field, including object ids and entry ids, at 1000
                        ' characters.
                        If text.Length > 1000 Then
                            Return Failure(pair.Key, "text_too_long", "Use an exact identifier returned by the evidence tools.")
                        End If
                        ' Under Option Compare Text this comparison ignores case, so "JOIN_RULE"
                        ' is accepted as a category.
                        If definition.ContainsKey("enum") AndAlso
                           Not DirectCast(definition("enum"), JsonArray).Any(
                           Function(item) item.GetValue(Of String)() = text) Then
                            Return Failure(pair.Key, "invalid_choice", "Use a category declared in the tool schema.")
                        End If
                    Case "array"
                        Dim array = TryCast(value, JsonArray)
                        ' Array fields are the search terms, which are limited to 12 items. This
                        ' matches the declared maxItems.
                        If array Is Nothing OrElse array.Count > 12 Then
                            Return Failure(pair.Key, "invalid_terms",
                                "Supply up to 12 string terms, or [] to browse.")
                        End If
                        For Each item In array
                            Dim term As String = Nothing
                            Dim termValue = TryCast(item, JsonValue)
                            ' Each term must be a JSON string of at most 200 characters. Numbers
                            ' or nested values inside the array fail.
                            If termValue Is Nothing OrElse Not termValue.TryGetValue(term) OrElse term.Length > 200 Then
                                Return Failure(pair.Key, "invalid_terms",
                                    "Each term must be a string of at most 200 characters.")
                            End If
                        Next
                End Select
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Failure shape shared by all tools. It carries the same two false flags as the success
        ''' envelope but no connection or schema fields.
        ''' </summary>
        Private Shared Function Failure(field As String,
                                        code As String,
                                        action As String) As JsonObject
            Return New JsonObject From {
                {"ok", False},
                {"error", New JsonObject From {
                        {"field", field},
                        {"code", code},
                        {"corrective_action", action}}},
                {"report_sql_executed", False},
                {"contains_result_values", False}}
        End Function

        ''' <summary>
        ''' One saved knowledge item. Definition is the stamped JSON returned by reads, and
        ''' SearchText is that JSON serialized when the entry was added.
        ''' </summary>
        Private NotInheritable Class EvidenceEntry
            Friend Property Category As String
            Friend Property Id As String
            Friend Property Name As String
            Friend Property Description As String
            Friend Property SearchText As String
            Friend Property Definition As JsonObject
        End Class
    End Class
