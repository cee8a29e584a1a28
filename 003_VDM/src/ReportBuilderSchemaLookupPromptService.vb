' Turns a local live schema catalog, and the results of earlier schema searches, into plain-text
' prompt blocks for a language model. It also writes the fixed instructions and per-request inputs
' for two planning steps: extracting concept terms and choosing a retrieval plan.
' NormalizeRetrievalPlan then cleans the returned plan in place, so later code sees only the mode,
' result-kind and flag values handled here. Each builder is a stateless Shared function that
' appends to its own StringBuilder and returns trimmed text. The only shared state it reads is the
' caller's context, including the LastSchemaResultSet that the owner-table prompt depends on.
' Column lines in the inventory and explicit-lookup prompts share the same type-summary and
' description helpers.
Option Compare Text

Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Holds only Shared members and is never instantiated; every builder takes all its inputs as
''' arguments.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaLookupPromptService
    ''' <summary>
    ''' The private constructor blocks instances, so callers must use the Shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lists every catalog object as one line, optionally with one indented line per column, under
    ''' a header that tells the reader the list is exhaustive. For example, a table with key
    ''' "Orders", object type "VIEW", three columns and description "Order header" renders as "-
    ''' Orders [VIEW] (3 columns) - Order header". maxDescriptionCharacters only limits column
    ''' descriptions; table descriptions are written in full.
    ''' </summary>
    Friend Shared Function BuildTableInventoryPrompt(context As ReportBuilderRequestContext, effectiveTaskRequest As String, catalog As ReportBuilderSchemaCatalog, maxFinalMatches As Integer, maxDescriptionCharacters As Integer, Optional includeColumns As Boolean = False) As String
        ' A null catalog or Tables list becomes an empty list, so the method still returns a
        ' header and a "no objects" line. Tables with blank keys are dropped before counting, and
        ' the rest are sorted case-insensitively by key.
        Dim tables = If(catalog?.Tables, New List(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).
            OrderBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Counts columns only on tables that survived the blank-key filter, so this total can
        ' differ from the catalog totals printed by the other builders, which count all non-null
        ' tables.
        Dim totalColumnCount = tables.Sum(Function(table) If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count)
        Dim sb As New StringBuilder()
        ' A missing context or connection name leaves the profile value empty rather than failing.
        sb.AppendLine($"Connection profile: {If(context?.ConnectionName, "")}")
        sb.AppendLine("Schema delivery mode: full object inventory from local live schema catalog.")
        sb.AppendLine($"Full catalog available locally: {tables.Count} schema objects / {totalColumnCount} columns.")
        sb.AppendLine("The user asked for available schema objects. The object list below is authoritative local schema knowledge for this connection.")
        sb.AppendLine("Schema result scope: exhaustive for local live schema objects in this connection at the time of lookup.")
        ' The includeColumns flag changes both this scope sentence and whether column lines are
        ' emitted below, so the two stay consistent.
        If includeColumns Then
            sb.AppendLine("Column metadata is included because the schema planner requested fields/columns for the inventory; object and column absence can be treated as authoritative for this full inventory.")
        Else
            sb.AppendLine("Column metadata is summarized by object count only because the schema planner requested object inventory.")
        End If
        sb.AppendLine()
        sb.AppendLine("Latest user schema lookup request:")
        ' A null request becomes an empty line; surrounding whitespace is trimmed so the request
        ' starts directly under its label.
        sb.AppendLine((If(effectiveTaskRequest, "")).Trim())
        sb.AppendLine()
        sb.AppendLine("Available schema objects:")
        ' With no objects, the method returns right after the list heading, so the "no objects"
        ' line is always the final line.
        If tables.Count = 0 Then
            sb.AppendLine("- No schema objects were available in the live schema catalog.")
            Return sb.ToString().Trim()
        End If

        For Each table In tables
            ' The per-table count uses the raw Columns list count, including any null entries; the
            ' column lines below skip nulls.
            Dim columnCount = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count
            Dim description = (If(table.Description, "")).Trim()
            Dim descriptionSuffix = If(String.IsNullOrWhiteSpace(description), "", $" - {description}")
            Dim objectTypeSuffix = If(String.IsNullOrWhiteSpace(table.ObjectType), "", $" [{table.ObjectType}]")
            sb.AppendLine($"- {table.Key}{objectTypeSuffix} ({columnCount} columns){descriptionSuffix}")
            If includeColumns Then
                ' Columns are listed alphabetically, ignoring case, with null entries skipped,
                ' each rendered as name, type summary and a length-limited description.
                For Each column In If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).
                        Where(Function(item) item IsNot Nothing).
                        OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
                    sb.AppendLine($"  - {column.Name} ({BuildColumnTypeSummary(column)}){BuildColumnDescriptionSuffix(column, maxDescriptionCharacters)}")
                Next
            End If
        Next

        ' Trim removes the trailing line break left by the last AppendLine.
        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Renders only object names that an earlier search matched, without column lines. It separates
    ''' the true match count from the number of names shown, so a caller can pass a truncated
    ''' matchedTables list while reporting the full count.
    ''' </summary>
    Friend Shared Function BuildTableNameLookupPrompt(context As ReportBuilderRequestContext, effectiveTaskRequest As String, catalog As ReportBuilderSchemaCatalog, matchedTables As List(Of ReportBuilderSchemaTableMetadata), totalMatchedObjectCount As Integer, maxDescriptionCharacters As Integer) As String
        ' The displayed list is filtered and sorted the same way as the inventory: null or
        ' blank-key tables are dropped and keys are ordered ignoring case.
        Dim displayedTables = If(matchedTables, New List(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).
            OrderBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Catalog totals here include tables with blank keys; only null entries are excluded.
        Dim allTables = If(catalog?.Tables, New List(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(table) table IsNot Nothing).
            ToList()
        Dim totalColumnCount = allTables.Sum(Function(table) If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count)
        ' The larger of the two values is reported, so the exact count never falls below what is
        ' shown. For example, a caller total of 40 with 25 displayed prints 40; a caller total of
        ' 0 with 5 displayed prints 5.
        Dim matchedObjectCount = Math.Max(totalMatchedObjectCount, displayedTables.Count)
        Dim sb As New StringBuilder()
        sb.AppendLine($"Connection profile: {If(context?.ConnectionName, "")}")
        sb.AppendLine("Schema delivery mode: targeted table/object-name lookup from local live schema catalog.")
        sb.AppendLine($"Full catalog available locally: {allTables.Count} schema objects / {totalColumnCount} columns.")
        sb.AppendLine("The local schema search scanned the full catalog for object names matching the requested table/object-name pattern.")
        sb.AppendLine("Schema result scope: exhaustive for object-name matches to the requested terms, but not exhaustive for related columns, descriptions, aliases, or broader concepts.")
        sb.AppendLine("If the user believes a missing item exists, use the exact user term in a broader schema lookup before treating it as absent.")
        sb.AppendLine("Use the matched live schema object count below as the exact count. Do not infer the count by recounting the included names when omitted names are reported.")
        sb.AppendLine("Column metadata is intentionally not included for this table-name result unless the user asks for fields or columns.")
        sb.AppendLine()
        sb.AppendLine("Latest user schema lookup request:")
        sb.AppendLine((If(effectiveTaskRequest, "")).Trim())
        sb.AppendLine()
        ' The reader is told to trust this number over a recount, because the list may hold fewer
        ' names than the true match count.
        sb.AppendLine($"Matched live schema object count: {matchedObjectCount}")
        sb.AppendLine($"Matched live schema objects included in this prompt: {displayedTables.Count}")
        sb.AppendLine()
        sb.AppendLine("Matched live schema objects:")
        ' An empty match list ends the prompt after the heading with a single "not found" line.
        If displayedTables.Count = 0 Then
            sb.AppendLine("- No matching schema object names were found in the live schema catalog.")
            Return sb.ToString().Trim()
        End If

        For Each table In displayedTables
            Dim columnCount = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count
            Dim description = (If(table.Description, "")).Trim()
            Dim descriptionSuffix = If(String.IsNullOrWhiteSpace(description), "", $" - {description}")
            Dim objectTypeSuffix = If(String.IsNullOrWhiteSpace(table.ObjectType), "", $" [{table.ObjectType}]")
            sb.AppendLine($"- {table.Key}{objectTypeSuffix} ({columnCount} columns){descriptionSuffix}")
        Next

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Describes specific named objects, optionally with their full column lists and saved join
    ''' rules. Each object can be annotated with the strongest search match that selected it, via
    ''' objectMatches.
    ''' </summary>
    Friend Shared Function BuildExplicitTableLookupPrompt(context As ReportBuilderRequestContext, effectiveTaskRequest As String, catalog As ReportBuilderSchemaCatalog, explicitTables As List(Of ReportBuilderSchemaTableMetadata), includeColumns As Boolean, relationshipRules As List(Of KnowledgeJoinRule), maxDescriptionCharacters As Integer, Optional objectMatches As List(Of SchemaLookupObjectMatch) = Nothing) As String
        Dim allTables = If(catalog?.Tables, New List(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(item) item IsNot Nothing).
            ToList()
        Dim totalColumnCount = allTables.Sum(Function(item) If(item.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count)
        ' Section inclusion is keyed on Nothing versus non-Nothing, not on list size. An empty
        ' list still emits the join-rule heading with a "none found" line, while Nothing omits the
        ' section and its instruction entirely.
        Dim includeRelationshipRules = relationshipRules IsNot Nothing
        Dim sb As New StringBuilder()
        sb.AppendLine($"Connection profile: {If(context?.ConnectionName, "")}")
        sb.AppendLine("Schema delivery mode: targeted object lookup from local live schema catalog.")
        ' The object count here counts every entry in catalog.Tables, while the column total above
        ' sums only non-null tables.
        sb.AppendLine($"Full catalog available locally: {If(catalog?.Tables?.Count, 0)} schema objects / {totalColumnCount} columns.")
        sb.AppendLine("The user named or implied one or more schema objects. The metadata below is authoritative local schema knowledge for the matched live objects.")
        sb.AppendLine("Schema result scope: complete for the matched live objects listed here. It is not a full-catalog inventory unless explicitly stated.")
        sb.AppendLine("If a user believes a different object should exist and it is not listed as a matched live object, search the broader schema with that exact term before concluding absence.")
        If includeRelationshipRules Then
            sb.AppendLine("Use the authoritative join rules below for relationship and join questions. Do not infer joins from naming patterns when join rules are available.")
        End If
        ' When columns are included, the prompt states that each listed column set is complete, so
        ' an unlisted column can be reported as absent from that object.
        If includeColumns Then
            sb.AppendLine("Use the matched object columns below for field and description questions. The listed columns are the complete live metadata available for each matched object in this lookup.")
            sb.AppendLine("If a requested column is not listed under a matched object, say it was not found in that object's live metadata. Do not describe the object metadata as a slice or imply that hidden columns may exist.")
        End If
        sb.AppendLine("Distinguish live schema matches from saved report/example references in the final answer.")
        sb.AppendLine()
        sb.AppendLine("Latest user schema lookup request:")
        sb.AppendLine((If(effectiveTaskRequest, "")).Trim())
        sb.AppendLine()
        sb.AppendLine("Matched live schema objects:")
        ' A null or empty explicitTables list yields a single "not found" line, and the join-rule
        ' section may still follow.
        If explicitTables Is Nothing OrElse explicitTables.Count = 0 Then
            sb.AppendLine("- No requested object names from the request were found in the live schema catalog.")
        Else
            ' Objects are rendered in case-insensitive key order, regardless of the order the
            ' caller supplied.
            For Each table In explicitTables.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
                Dim description = (If(table.Description, "")).Trim()
                Dim descriptionSuffix = If(String.IsNullOrWhiteSpace(description), "", $" - {description}")
                Dim objectTypeSuffix = If(String.IsNullOrWhiteSpace(table.ObjectType), "", $" [{table.ObjectType}]")
                ' Picks the highest-confidence match whose table key equals this object's key,
                ' ignoring case. For example, two matches on "Orders" with confidence 0.6 and 0.9
                ' annotate the line with the 0.9 match. On a tie, the one earlier in objectMatches
                ' wins, because the ordering is stable.
                Dim objectMatch = If(objectMatches, New List(Of SchemaLookupObjectMatch)()).
                    Where(Function(match) match?.Table IsNot Nothing AndAlso String.Equals(match.Table.Key, table.Key, StringComparison.OrdinalIgnoreCase)).
                    OrderByDescending(Function(match) match.Confidence).
                    FirstOrDefault()
                ' Objects with no match entry get no annotation; otherwise the reason, hint and
                ' confidence are appended to the same line.
                Dim matchSuffix = If(objectMatch Is Nothing, "", $" Match: {objectMatch.Reason}; hint `{objectMatch.Hint}`; confidence={objectMatch.Confidence}.")
                ' Null columns are dropped before counting, so the header count equals the number
                ' of column lines printed.
                Dim matchedColumns = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).
                    Where(Function(column) column IsNot Nothing).
                    OrderBy(Function(column) column.Name, StringComparer.OrdinalIgnoreCase).
                    ToList()
                sb.AppendLine($"- {table.Key}{objectTypeSuffix} ({matchedColumns.Count} columns){descriptionSuffix}{matchSuffix}")
                If includeColumns Then
                    ' An object with no columns gets an explicit line instead of an empty block,
                    ' so absence is stated rather than implied.
                    If matchedColumns.Count = 0 Then
                        sb.AppendLine("  - No columns were available for this object in the live schema metadata.")
                    Else
                        For Each column In matchedColumns
                            sb.AppendLine($"  - {column.Name} ({BuildColumnTypeSummary(column)}){BuildColumnDescriptionSuffix(column, maxDescriptionCharacters)}")
                        Next
                    End If
                End If
            Next
        End If

        If includeRelationshipRules Then
            sb.AppendLine()
            sb.AppendLine("Authoritative join rules touching exact requested tables:")
            ' Each rule renders as a join line, a direction line and optional condition and notes
            ' lines.
            If relationshipRules Is Nothing OrElse relationshipRules.Count = 0 Then
                sb.AppendLine("- No enabled saved join rules were found for the exact requested tables.")
            Else
                For Each relationship In relationshipRules
                    ' The statement text comes from ConnectionKnowledgeStore; a blank result falls
                    ' back to a line built directly from the rule's join type and table and column
                    ' fields.
                    Dim joinStatement = ConnectionKnowledgeStore.BuildJoinStatement(relationship)
                    If Not String.IsNullOrWhiteSpace(joinStatement) Then
                        sb.AppendLine($"- {joinStatement}")
                    Else
                        sb.AppendLine($"- {relationship.JoinType} {relationship.FromTable}.{relationship.FromColumn} = {relationship.ToTable}.{relationship.ToColumn}")
                    End If
                    ' The direction line is written for every rule, even when the statement above
                    ' already covers the same columns.
                    sb.AppendLine($"  Relationship: {relationship.FromTable}.{relationship.FromColumn} -> {relationship.ToTable}.{relationship.ToColumn}")
                    If Not String.IsNullOrWhiteSpace(relationship.AppliesWhen) Then
                        sb.AppendLine($"  Applies when: {relationship.AppliesWhen}")
                    End If
                    If Not String.IsNullOrWhiteSpace(relationship.Notes) Then
                        sb.AppendLine($"  Notes: {relationship.Notes}")
                    End If
                Next
            End If
        End If

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Builds the parenthesised metadata text for a catalog column by joining the known facts with
    ''' "; ". For example, an int primary key that is not nullable, indexed and unique, with index
    ''' PK_Orders, gives "int; primary key; not nullable; indexed; unique index; indexes PK_Orders".
    ''' A null column returns an empty string.
    ''' </summary>
    Friend Shared Function BuildColumnTypeSummary(column As ReportBuilderSchemaColumnMetadata) As String
        If column Is Nothing Then
            Return ""
        End If

        Dim parts As New List(Of String)()
        ' A missing data type is added as an empty part and removed by the blank filter at the
        ' end, so it leaves no stray separator.
        parts.Add(If(column.DataType, ""))
        If column.IsPrimaryKey Then
            parts.Add("primary key")
        End If
        ' Nullable facts appear only when the metadata states them; an unknown value contributes
        ' nothing.
        If column.IsNullable.HasValue Then
            parts.Add(If(column.IsNullable.Value, "nullable", "not nullable"))
        End If
        If column.MaxLength.HasValue Then
            parts.Add($"max length {column.MaxLength.Value}")
        End If
        ' Scale is printed only alongside precision; a scale without precision is never shown.
        If column.Precision.HasValue Then
            If column.Scale.HasValue Then
                parts.Add($"precision {column.Precision.Value}, scale {column.Scale.Value}")
            Else
                parts.Add($"precision {column.Precision.Value}")
            End If
        End If
        ' Index status is the one fact always reported: an unknown value is written as "index
        ' status unknown" rather than omitted.
        If column.IsIndexed.HasValue Then
            parts.Add(If(column.IsIndexed.Value, "indexed", "not indexed"))
        Else
            parts.Add("index status unknown")
        End If
        If column.IsUnique.HasValue Then
            parts.Add(If(column.IsUnique.Value, "unique index", "not uniquely indexed"))
        End If
        If column.IndexNames IsNot Nothing AndAlso column.IndexNames.Count > 0 Then
            parts.Add($"indexes {String.Join(", ", column.IndexNames)}")
        End If

        ' Blank parts are filtered before joining, so an empty data type never yields a leading ";
        ' ".
        Return String.Join("; ", parts.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    ''' <summary>
    ''' Returns " - " plus the column description, length-limited, or an empty string when the
    ''' column or its description is null or whitespace.
    ''' </summary>
    Friend Shared Function BuildColumnDescriptionSuffix(column As ReportBuilderSchemaColumnMetadata, maxDescriptionCharacters As Integer) As String
        If column Is Nothing Then
            Return ""
        End If

        Dim description = (If(column.Description, "")).Trim()
        If String.IsNullOrWhiteSpace(description) Then
            Return ""
        End If

        ' Length limiting is delegated to the shared knowledge-context renderer through
        ' TrimForPrompt.
        Return $" - {TrimForPrompt(description, maxDescriptionCharacters)}"
    End Function

    ''' <summary>
    ''' Renders the token-ranked column matches grouped by table, and tells the reader whether the
    ''' whole catalog or only a planner-chosen table scope was searched. Match descriptions are
    ''' written in full here rather than through the description limit.
    ''' </summary>
    Friend Shared Function BuildResultPrompt(context As ReportBuilderRequestContext, effectiveTaskRequest As String, catalog As ReportBuilderSchemaCatalog, candidateCount As Integer, matches As List(Of SchemaLookupResolvedMatch), maxDescriptionCharacters As Integer) As String
        Dim sb As New StringBuilder()
        ' The catalog column total is the baseline against which candidateCount is compared.
        Dim totalColumnCount = If(catalog?.Tables, New List(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(table) table IsNot Nothing).
            Sum(Function(table) If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Count)
        ' A search counts as full-catalog when it covered at least as many columns as the catalog
        ' holds. For example, 1200 catalog columns with candidateCount 300 prints "300 of 1200
        ' catalog columns", while candidateCount 1200 prints the full-catalog line. An empty
        ' catalog (total 0) always counts as full.
        Dim searchedFullCatalog = candidateCount >= totalColumnCount
        sb.AppendLine($"Connection profile: {If(context?.ConnectionName, "")}")
        sb.AppendLine("Schema delivery mode: local token-ranked schema metadata lookup.")
        If searchedFullCatalog Then
            sb.AppendLine($"Full catalog searched: {If(catalog?.Tables?.Count, 0)} tables / {candidateCount} columns.")
        Else
            sb.AppendLine($"Planner-declared table scope searched: {candidateCount} of {totalColumnCount} catalog columns.")
        End If
        sb.AppendLine("The schema lookup searched tokenized live Discovery SQL metadata locally and selected the matched table/column subset below for the answer agent.")
        sb.AppendLine("Schema result scope: focused selected subset. Missing matches in this prompt are not proof that related schema objects or columns do not exist elsewhere in the local catalog.")
        sb.AppendLine("If the user pushes back or provides a more exact table, field, alias, or business term, treat that as a request for a broader or more targeted local schema lookup rather than as a contradiction to resolve from this subset alone.")
        sb.AppendLine()
        sb.AppendLine("Latest user schema lookup request:")
        sb.AppendLine((If(effectiveTaskRequest, "")).Trim())
        sb.AppendLine()
        sb.AppendLine("Matched tables and columns:")
        ' The empty-result message depends on search scope: a full search suggests a field
        ' inventory, and a scoped search suggests broadening.
        If matches Is Nothing OrElse matches.Count = 0 Then
            If searchedFullCatalog Then
                sb.AppendLine("- No matching columns were found in the full live schema catalog. Offer a complete field inventory for a user-selected table as a continuation.")
            Else
                sb.AppendLine("- No matching columns were found in the planner-declared table scope. Offer to broaden the lookup across the full catalog or show the complete fields for the selected table scope.")
            End If
            Return sb.ToString().Trim()
        End If

        ' GroupBy uses default ordinal string equality, so table names that differ only in case
        ' become separate groups, even though the groups are then sorted ignoring case.
        For Each tableGroup In matches.GroupBy(Function(item) item.Candidate.TableName).OrderBy(Function(itemGroup) itemGroup.Key, StringComparer.OrdinalIgnoreCase)
            sb.AppendLine($"- {tableGroup.Key}")
            ' Within a table, the strongest matches come first, and ties are broken alphabetically
            ' by column name, ignoring case.
            For Each match In tableGroup.OrderByDescending(Function(item) item.Confidence).ThenBy(Function(item) item.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase)
                Dim description = (If(match.Candidate.Description, "")).Trim()
                Dim descriptionSuffix = If(String.IsNullOrWhiteSpace(description), "", $" - {description}")
                Dim reasonSuffix = If(String.IsNullOrWhiteSpace(match.Reason), "", $" Reason: {match.Reason}")
                Dim sourceSuffix = If(String.IsNullOrWhiteSpace(match.Source), "", $" source={match.Source}")
                ' The data type is printed as stored on the candidate; this prompt does not use
                ' the fuller type summary.
                sb.AppendLine($"  - {match.Candidate.ColumnName} ({match.Candidate.DataType}) confidence={match.Confidence}{sourceSuffix}{descriptionSuffix}{reasonSuffix}")
            Next
        Next

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Builds the owner-table answer from context.WorkingContext.LastSchemaResultSet rather than
    ''' from the matches argument, so that result set must already be populated. Columns are split
    ''' into exact/variant and related sections, each grouped by owning table.
    ''' </summary>
    Friend Shared Function BuildOwnerTableResultPrompt(context As ReportBuilderRequestContext, effectiveTaskRequest As String, catalog As ReportBuilderSchemaCatalog, candidateCount As Integer, matches As List(Of SchemaLookupResolvedMatch), maxDescriptionCharacters As Integer) As String
        Dim resultSet = context?.WorkingContext?.LastSchemaResultSet
        Dim allColumns = If(resultSet?.Columns, New List(Of ReportBuilderSchemaResultColumn)())
        ' Caps the payload at 300 columns taken in result-set order. For example, 450 retained
        ' columns give 300 shown and 150 omitted. The cap is applied before the section split, so
        ' which section loses columns depends on that order.
        Dim promptColumns = allColumns.Take(300).ToList()
        Dim omitted = Math.Max(0, allColumns.Count - promptColumns.Count)
        Dim sb As New StringBuilder()
        sb.AppendLine($"Connection profile: {If(context?.ConnectionName, "")}")
        sb.AppendLine("Schema delivery mode: matched owner tables with complete local column metadata.")
        sb.AppendLine($"Catalog searched: {If(catalog?.Tables?.Count, 0)} tables / {candidateCount} columns.")
        ' The table count is distinct table keys ignoring case, and it is computed over all
        ' columns, not only the capped ones.
        sb.AppendLine($"Complete local result retained: {allColumns.Count} columns across {allColumns.Select(Function(column) column.TableKey).Distinct(StringComparer.OrdinalIgnoreCase).Count()} matched owner table(s).")
        sb.AppendLine($"Prompt payload retained {promptColumns.Count} column(s) and omitted {omitted} column(s) only for prompt size. If any columns were omitted here, do not describe this prompt payload as exhaustive; the complete local LastSchemaResultSet remains authoritative.")
        sb.AppendLine("A table or directly matched column owns the match reason. Columns labeled schema contents are included because their table matched and are not individual term matches.")
        sb.AppendLine()
        sb.AppendLine("Latest user schema lookup request:")
        sb.AppendLine((If(effectiveTaskRequest, "")).Trim())

        ' The non-related section is written first, so exact and identifier-variant owners always
        ' precede related-concept owners.
        AppendOwnerTableResultSection(sb, "Exact and identifier-variant owner tables", promptColumns, includeRelated:=False)
        AppendOwnerTableResultSection(sb, "Related concept owner tables", promptColumns, includeRelated:=True)
        ' The "no owners" line appears only when nothing survived the cap; it is not shown when
        ' one of the two sections is merely empty.
        If promptColumns.Count = 0 Then
            sb.AppendLine()
            sb.AppendLine("No matching owner tables were found in the searched live schema catalog.")
        End If
        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Appends one titled section holding either the related columns or all the others, grouped by
    ''' table. Nothing is written, not even the title, when the section has no columns.
    ''' </summary>
    Private Shared Sub AppendOwnerTableResultSection(builder As StringBuilder, title As String, columns As IEnumerable(Of ReportBuilderSchemaResultColumn), includeRelated As Boolean)
        ' Match classes are normalised through the matching service before comparison, so
        ' "related" membership depends on that normalisation rather than on the raw text.
        Dim filtered = If(columns, Enumerable.Empty(Of ReportBuilderSchemaResultColumn)()).
            Where(Function(column) String.Equals(ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchClass(column.MatchClass), "related", StringComparison.OrdinalIgnoreCase) = includeRelated).
            ToList()
        If filtered.Count = 0 Then
            Return
        End If

        builder.AppendLine()
        builder.AppendLine($"{title}:")
        ' Groups by table key ignoring case and keeps first-appearance order; tables are not
        ' sorted here.
        For Each tableGroup In filtered.GroupBy(Function(column) column.TableKey, StringComparer.OrdinalIgnoreCase)
            ' Attribution prefers the first column that matched the term itself. Only when every
            ' column is "schema_content" does it fall back to the first column's reason.
            Dim directMatch = tableGroup.FirstOrDefault(Function(column) Not String.Equals(column.MatchType, "schema_content", StringComparison.OrdinalIgnoreCase))
            Dim tableReason = If(directMatch Is Nothing, tableGroup.First().SourceReason, directMatch.SourceReason)
            ' The table's class label comes from its first column, so a table whose columns carry
            ' mixed classes shows only that first class.
            builder.AppendLine($"- {tableGroup.Key} [{ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchClass(tableGroup.First().MatchClass)}]")
            If Not String.IsNullOrWhiteSpace(tableReason) Then
                builder.AppendLine($"  Match attribution: {NormalizeLookupLine(tableReason)}")
            End If
            For Each column In tableGroup.OrderBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase)
                Dim metadata = BuildResultColumnMetadataSummary(column)
                Dim descriptionSuffix = If(String.IsNullOrWhiteSpace(column.Description), "", $" - {NormalizeLookupLine(column.Description)}")
                ' Columns present only because their table matched are labelled as contents;
                ' direct hits carry their own class and normalised reason.
                Dim matchKind = If(String.Equals(column.MatchType, "schema_content", StringComparison.OrdinalIgnoreCase),
                    "schema contents; not an individual term match",
                    $"direct {ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchClass(column.MatchClass)} match: {NormalizeLookupLine(column.SourceReason)}")
                ' Reason and description text pass through NormalizeLookupLine, so each column
                ' stays on a single line.
                builder.AppendLine($"  - {column.ColumnName} ({metadata}){descriptionSuffix} [{matchKind}]")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Mirrors BuildColumnTypeSummary for result-set columns but tolerates a null column through
    ''' the null-conditional checks. A null column evaluates each check as false and yields just
    ''' "index status unknown".
    ''' </summary>
    Private Shared Function BuildResultColumnMetadataSummary(column As ReportBuilderSchemaResultColumn) As String
        Dim parts As New List(Of String)
        parts.Add(If(column?.DataType, ""))
        If column?.IsPrimaryKey Then
            parts.Add("primary key")
        End If
        If column?.IsNullable.HasValue Then
            parts.Add(If(column.IsNullable.Value, "nullable", "not nullable"))
        End If
        If column?.MaxLength.HasValue Then
            parts.Add($"max length {column.MaxLength.Value}")
        End If
        If column?.Precision.HasValue Then
            parts.Add(If(column.Scale.HasValue,
                $"precision {column.Precision.Value}, scale {column.Scale.Value}",
                $"precision {column.Precision.Value}"))
        End If
        ' As in the catalog summary, unknown index status is reported explicitly rather than
        ' omitted.
        If column?.IsIndexed.HasValue Then
            parts.Add(If(column.IsIndexed.Value, "indexed", "not indexed"))
        Else
            parts.Add("index status unknown")
        End If
        If column?.IsUnique.HasValue Then
            parts.Add(If(column.IsUnique.Value, "unique index", "not uniquely indexed"))
        End If
        If column?.IndexNames IsNot Nothing AndAlso column.IndexNames.Count > 0 Then
            parts.Add($"indexes {String.Join(", ", column.IndexNames)}")
        End If
        ' Blank parts, such as a missing data type, are dropped before joining with "; ".
        Return String.Join("; ", parts.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    ''' <summary>
    ''' Collapses any whitespace run, including line breaks, to one space, replaces "|" with "/" and
    ''' trims. For example, "Order\r\n  total | net" becomes "Order total / net", and Nothing
    ''' becomes an empty string.
    ''' </summary>
    Friend Shared Function NormalizeLookupLine(value As String) As String
        Return Regex.Replace(If(value, ""), "\s+", " ").Replace("|", "/").Trim()
    End Function

    ''' <summary>
    ''' Returns fixed instructions for the concept-extraction step, joined with CRLF. They name the
    ''' per-term fields matchScope, matchClass and required, and the ordering of exact, variant and
    ''' related terms that the owner-table sections later rely on.
    ''' </summary>
    Friend Shared Function BuildConceptBootstrap() As String
        Return String.Join(vbCrLf, {
            "Extract the user's schema lookup concept into normalized search terms.",
            "Return terms that represent the business concept the user wants to find in table names, column names, and descriptions.",
            "For each term, set matchScope to one of: description, column_name, table_name, or any.",
            "For each term, set matchClass to exact, variant, or related. Preserve the user's literal concept as exact; use variant only for identifier forms, abbreviations, spelling variants, and inflections of that same concept; use related only for a genuinely adjacent concept.",
            "Return exact and variant terms before related terms. Related terms are optional expansion evidence and must never be presented as exact matches.",
            "Set required = true only for concept terms that must be present for a schema row to satisfy the user's request.",
            "Set required = false for related terms.",
            "For schema metadata searches that include quoted or literal text, preserve only the requested text as a required term and variant.",
            "When the request asks for descriptions containing text, make the requested text required with matchScope = description; do not return generic metadata words such as description, field, column, property, or metadata as independent search terms.",
            "For business concepts, include identifier variants, abbreviations, or alternate spellings that may appear in database metadata.",
            "When the user provides compact field codes or legacy mnemonics, search both column names and descriptions. Do not restrict those terms to column_name only.",
            "For a list of separate field codes, each code is independently required for the overall answer, not jointly required on one schema row.",
            "Do not use any specific database schema rows. Do not invent table or column names. Do not answer the user."
        })
    End Function

    ''' <summary>
    ''' Builds the per-request input for concept extraction: the connection, the trimmed request
    ''' and, when present, planner table names that did not resolve.
    ''' </summary>
    Friend Shared Function BuildConceptInput(context As ReportBuilderRequestContext, effectiveTaskRequest As String, unresolvedPlannedTableNames As List(Of String), maxFinalMatches As Integer) As String
        Dim lines As New List(Of String) From {
            $"Connection profile: {If(context?.ConnectionName, "")}",
            "Latest user schema lookup request:",
            (If(effectiveTaskRequest, "")).Trim()
        }
        ' The planner-context block is added only for a non-empty list, and it tells the extractor
        ' to treat those names as general metadata search terms rather than table-name-only terms.
        If unresolvedPlannedTableNames IsNot Nothing AndAlso unresolvedPlannedTableNames.Count > 0 Then
            lines.Add("")
            lines.Add("Schema planner context:")
            lines.Add("The retrieval planner proposed the following table identifiers, but none resolved to a live catalog table.")
            lines.Add("Treat these unresolved identifiers as schema metadata search terms. Search across column names, table names, and descriptions; do not restrict them to table_name scope unless a live table has been resolved.")
            For Each tableName In unresolvedPlannedTableNames
                lines.Add($"- {tableName}")
            Next
        End If
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Returns fixed instructions for the retrieval-planning step. The retrievalMode,
    ''' requestedResultKind and columnSelectionMode values named here are the same ones
    ''' NormalizeRetrievalPlan accepts, so a new value must be added in both places.
    ''' </summary>
    Friend Shared Function BuildRetrievalPlanBootstrap() As String
        Return String.Join(vbCrLf, {
            "Decide what live schema context should be retrieved for the latest ReportBuilder schema question.",
            "Set requestedResultKind to table_names when the user asks which table/object/view names contain or match a term.",
            "Set requestedResultKind to table_owners only when the user asks for tables that have columns, fields, descriptions, aliases, or metadata containing a term.",
            "Set requestedResultKind to columns when the user asks for field or column names, descriptions, aliases, field codes, or SQL table/field mappings.",
            "Set requestedResultKind to relationships when the user asks for joins or relationships. Use mixed only when more than one result kind is genuinely requested.",
            "Return retrievalMode = concept when the user is looking for fields, columns, names, aliases, or metadata by business concept.",
            "Return retrievalMode = table_inventory when the user is asking for the available tables as a schema inventory, with no specific table names.",
            "Return retrievalMode = table_columns when the user is asking what fields, columns, descriptions, or contents are in one or more specific tables.",
            "Set columnSelectionMode = matching_terms when the user asks for only fields in a specific table that match business concepts, names, aliases, or descriptions. Set columnSelectionMode = all only when the user wants the complete field inventory for the resolved table scope.",
            "A specific table and concept narrowing may be combined: keep retrievalMode = table_columns, put the resolved table in tableNames, and set columnSelectionMode = matching_terms. Do not drop narrowing terms merely because the table is known.",
            "Return retrievalMode = table_columns when the user asks whether a specific object/table/view exists or asks if you see a named schema object.",
            "Return retrievalMode = relationships when the user is asking how one or more specific tables join or relate to other tables.",
            "Return retrievalMode = table_and_relationships when the user asks for both table columns and joins/relationships.",
            "When the user says a prior schema answer missed something, says an object or field should be there, or pushes back on a not-found result, broaden the local schema lookup using the user's exact object, field, alias, or business term. Do not reuse a prior focused subset as definitive.",
            "For schema-wide searches of table descriptions, field descriptions, column descriptions, names, aliases, or quoted metadata text, use retrievalMode = concept and includeColumns = true.",
            "For schema-wide searches of table names containing a term, use retrievalMode = concept, requestedResultKind = table_names, and do not satisfy the request with column-owner matches.",
            "For schema-wide searches of tables with fields or columns containing a term, use retrievalMode = concept, requestedResultKind = table_owners, and includeColumns = true.",
            "When the user provides database field codes, column aliases, legacy mnemonics, or short identifiers and asks for their SQL table/field names, use retrievalMode = concept with includeColumns = true. Do not put those field codes in tableNames.",
            "Use the recent conversation to resolve pronouns such as this table, that table, or it.",
            "Use ReportBuilder working context as structured state. When it contains a recent resolved table scope and the latest schema request asks for fields, columns, schema, or relationships for a prior/current/that table without naming a different table, return the appropriate table-based retrieval mode and include those table identifiers in tableNames.",
            "Put only concrete schema table identifiers in tableNames. Do not invent table names. Do not answer the user."
        })
    End Function

    ''' <summary>
    ''' Builds the planner's per-request input from the request, optional current SQL,
    ''' working-context text and the previous user and assistant turns, each block added only when
    ''' present.
    ''' </summary>
    Friend Shared Function BuildRetrievalPlanInput(context As ReportBuilderRequestContext, effectiveTaskRequest As String, currentSql As String, currentSqlIsReadOnly As Boolean, workingContext As String) As String
        Dim lines As New List(Of String) From {
            $"Connection profile: {If(context?.ConnectionName, "")}",
            "Latest effective schema request:",
            (If(effectiveTaskRequest, "")).Trim()
        }

        ' The current SQL is included only when the caller marks it read-only, and it is wrapped
        ' in an sql code fence so its line breaks survive.
        If currentSqlIsReadOnly Then
            lines.Add("")
            lines.Add("Current SQL context:")
            lines.Add("Use these current-query tables first when the user asks about fields in the current query or in here.")
            lines.Add("```sql")
            lines.Add((If(currentSql, "")).Trim())
            lines.Add("```")
        End If

        ' Working-context text is inserted verbatim, followed by a hint that favours the most
        ' recent resolved table scope for follow-up requests.
        If Not String.IsNullOrWhiteSpace(workingContext) Then
            lines.Add("")
            lines.Add(workingContext)
            lines.Add("- For follow-up schema requests, prefer the most recent resolved table scope over broad concept lookup unless the latest request names a different target.")
        End If

        ' Prior messages are trimmed and added under their own labels; null or blank messages are
        ' skipped.
        If Not String.IsNullOrWhiteSpace(context?.PriorSubstantiveUserMessage) Then
            lines.Add("")
            lines.Add("Prior substantive user request:")
            lines.Add(context.PriorSubstantiveUserMessage.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(context?.PriorAssistantMessage) Then
            lines.Add("")
            lines.Add("Most recent assistant message:")
            lines.Add(context.PriorAssistantMessage.Trim())
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Rewrites a model-produced plan in place into a consistent shape: known lower-case mode and
    ''' kind values, a deduplicated table list, and include flags implied by the mode. Two optional
    ''' overrides then apply, keyed on the request text. A null plan is left as is.
    ''' </summary>
    Friend Shared Sub NormalizeRetrievalPlan(plan As SchemaLookupRetrievalPlanPayload, Optional effectiveTaskRequest As String = "", Optional allowSemanticCompatibilityFallbacks As Boolean = True)
        If plan Is Nothing Then
            Return
        End If

        ' Values are trimmed and lower-cased before matching. For example, " Table_Columns "
        ' becomes "table_columns", and any unrecognised or missing mode becomes "concept".
        Dim mode = If(plan.retrievalMode, "").Trim().ToLowerInvariant()
        Select Case mode
            Case "table_inventory", "table_columns", "relationships", "table_and_relationships", "concept"
                plan.retrievalMode = mode
            Case Else
                plan.retrievalMode = "concept"
        End Select

        ' An unknown result kind is derived from the already-normalised mode: inventory gives
        ' table_names, relationships gives relationships, table_columns gives columns, and
        ' everything else, including concept, gives mixed.
        Dim resultKind = If(plan.requestedResultKind, "").Trim().ToLowerInvariant()
        Select Case resultKind
            Case "table_names", "table_owners", "columns", "relationships", "mixed"
                plan.requestedResultKind = resultKind
            Case Else
                If String.Equals(plan.retrievalMode, "table_inventory", StringComparison.OrdinalIgnoreCase) Then
                    plan.requestedResultKind = "table_names"
                ElseIf String.Equals(plan.retrievalMode, "relationships", StringComparison.OrdinalIgnoreCase) Then
                    plan.requestedResultKind = "relationships"
                ElseIf String.Equals(plan.retrievalMode, "table_columns", StringComparison.OrdinalIgnoreCase) Then
                    plan.requestedResultKind = "columns"
                ElseIf String.Equals(plan.retrievalMode, "table_and_relationships", StringComparison.OrdinalIgnoreCase) Then
                    plan.requestedResultKind = "mixed"
                Else
                    plan.requestedResultKind = "mixed"
                End If
        End Select

        ' A null table list is replaced with an empty one so the filtering below and the later
        ' Clear cannot fail.
        If plan.tableNames Is Nothing Then
            plan.tableNames = New List(Of String)()
        End If
        ' Blank entries are removed, names trimmed and case-insensitive duplicates dropped,
        ' keeping the first spelling seen.
        plan.tableNames = plan.tableNames.
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Select(Function(item) item.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        ' Only "all" and "matching_terms" survive; anything else becomes an empty string rather
        ' than a default mode.
        Dim selectionMode = If(plan.columnSelectionMode, "").Trim().ToLowerInvariant()
        Select Case selectionMode
            Case "all", "matching_terms"
                plan.columnSelectionMode = selectionMode
            Case Else
                plan.columnSelectionMode = ""
        End Select

        ' Mode-specific rules override model output. Inventory turns relationships off and forces
        ' the "all" column selection, and relationships mode forces its result kind even if the
        ' model chose another.
        Dim inventoryMode = String.Equals(plan.retrievalMode, "table_inventory", StringComparison.OrdinalIgnoreCase)
        If inventoryMode Then
            plan.includeRelationships = False
            plan.columnSelectionMode = "all"
        ElseIf String.Equals(plan.retrievalMode, "relationships", StringComparison.OrdinalIgnoreCase) Then
            plan.requestedResultKind = "relationships"
            plan.includeRelationships = True
        ElseIf String.Equals(plan.retrievalMode, "table_columns", StringComparison.OrdinalIgnoreCase) Then
            plan.includeColumns = True
        ElseIf String.Equals(plan.retrievalMode, "table_and_relationships", StringComparison.OrdinalIgnoreCase) Then
            plan.includeColumns = True
            plan.includeRelationships = True
        ElseIf String.Equals(plan.retrievalMode, "concept", StringComparison.OrdinalIgnoreCase) AndAlso
            Not plan.includeColumns AndAlso Not plan.includeRelationships Then
            ' A concept plan with both flags off gets columns turned on, so it never asks for
            ' nothing; a plan that already set either flag is left alone.
            plan.includeColumns = True
        End If

        ' When the request looks like a list of identifiers (decided by the resolution service),
        ' any non-inventory plan becomes a column concept search and its table names are cleared.
        ' This runs before the coercion below, and since it sets the kind to columns, that
        ' coercion cannot then apply.
        If allowSemanticCompatibilityFallbacks AndAlso Not inventoryMode AndAlso ReportBuilderSchemaLookupResolutionService.LooksLikeIdentifierListSchemaLookup(effectiveTaskRequest) Then
            plan.retrievalMode = "concept"
            plan.requestedResultKind = "columns"
            plan.includeColumns = True
            plan.includeRelationships = False
            plan.tableNames.Clear()
        End If

        ' A table_owners request phrased as a plain table search is narrowed to table names, with
        ' both include flags turned off.
        If allowSemanticCompatibilityFallbacks AndAlso ShouldCoercePlainTableSearchToTableNames(plan, effectiveTaskRequest) Then
            plan.requestedResultKind = "table_names"
            plan.includeColumns = False
            plan.includeRelationships = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a table_owners plan whose request mentions a table-like word (table,
    ''' view, object, source) and no column or ownership word. For example, "which tables mention
    ''' invoice" qualifies, while "which tables have invoice fields" does not because of "have" and
    ''' "fields".
    ''' </summary>
    Friend Shared Function ShouldCoercePlainTableSearchToTableNames(plan As SchemaLookupRetrievalPlanPayload, effectiveTaskRequest As String) As Boolean
        If plan Is Nothing OrElse Not String.Equals(plan.requestedResultKind, "table_owners", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Tokens are identifier-shaped runs that start with a letter and may contain underscores,
        ' so "table_name" is one token and does not count as "table".
        Dim tokens = Regex.Matches(If(effectiveTaskRequest, ""), "[A-Za-z][A-Za-z0-9_]*").
            Cast(Of Match)().
            Select(Function(match) match.Value.Trim().ToLowerInvariant()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToHashSet(StringComparer.OrdinalIgnoreCase)
        ' With no tokens, or no table-like word, the plan is left as table_owners.
        If tokens.Count = 0 OrElse Not tokens.Overlaps({"table", "tables", "view", "views", "object", "objects", "source", "sources"}) Then
            Return False
        End If

        ' Any column, description, code or ownership word keeps the owner interpretation, because
        ' the request is then about what the tables contain.
        Return Not tokens.Overlaps({
            "column", "columns", "field", "fields", "description", "descriptions", "metadata",
            "alias", "aliases", "mnemonic", "mnemonics", "code", "codes",
            "own", "owns", "owner", "owners", "having", "has", "have"
        })
    End Function

    ''' <summary>
    ''' Delegates length limiting to the shared knowledge-context renderer, so description limits
    ''' here behave the same way as there.
    ''' </summary>
    Private Shared Function TrimForPrompt(text As String, maxLength As Integer) As String
        Return ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(text, maxLength)
    End Function
End Class
