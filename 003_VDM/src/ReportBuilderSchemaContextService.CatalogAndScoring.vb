Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    Partial Private NotInheritable Class CachedCatalogEntry
        Public Property ExpiresAtUtc As Date
    End Class

    Partial Private NotInheritable Class CatalogLoadResult
        Public Sub New()
        End Sub

        Public Sub New(catalog As ReportBuilderSchemaCatalog, sharedInFlight As Boolean)
            Me.Catalog = catalog
            Me.SharedInFlight = sharedInFlight
        End Sub
    End Class

    Partial Private NotInheritable Class SchemaSemanticCatalog
        ''' <summary>Nothing when the key is blank or not in the catalog.</summary>
        Public Function FindTable(tableKey As String) As ReportBuilderSchemaTableMetadata
            Dim table As SchemaSemanticTable = Nothing
            If String.IsNullOrWhiteSpace(tableKey) OrElse Not Tables.TryGetValue(tableKey, table) Then Return Nothing
            Return table?.Metadata
        End Function
    End Class

    Private Shared Function SameText(left As String, right As String) As Boolean
        Return String.Equals(If(left, "").Trim(), If(right, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function GetConnectionFromName(connectionName As String) As ConnectionSchema
        If String.IsNullOrWhiteSpace(connectionName) Then Return Nothing
        Return GlobalVars.AppConnections.ReturnConnection(connectionName)
    End Function

    ''' <summary>
    ''' The shared single-flight load runs the discovery SQL against the named connection.
    ''' </summary>
    Private Shared Function LoadCatalogSingleFlightAsync(connectionName As String,
                                                         discoverySql As String,
                                                         cancellationToken As CancellationToken,
                                                         progress As IProgress(Of KnowledgeSchemaRefreshProgress)) As Task(Of ReportBuilderSchemaCatalog)
        Return BuildSchemaCatalogAsync(connectionName, discoverySql, progress, cancellationToken)
    End Function

    ''' <summary>
    ''' Reads a serialized catalog back, dropping blank tables and columns and stamping the
    ''' connection name, the same way a catalog mapped from discovery rows comes out.
    ''' </summary>
    Private Shared Function DeserializeCatalogForSchemaContext(catalogText As String, connectionName As String) As CatalogLoadResult
        If String.IsNullOrWhiteSpace(catalogText) Then Return New CatalogLoadResult(Nothing, False)
        Dim catalog = JsonSerializer.Deserialize(Of ReportBuilderSchemaCatalog)(catalogText)
        If catalog Is Nothing Then Return New CatalogLoadResult(Nothing, False)
        catalog.ConnectionName = If(connectionName, "")
        catalog.Tables = If(catalog.Tables, New List(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).ToList()
        For Each table As ReportBuilderSchemaTableMetadata In catalog.Tables
            table.Columns = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).
                Where(Function(column) column IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(column.Name)).ToList()
        Next
        Return New CatalogLoadResult(catalog, False)
    End Function

    ''' <summary>
    ''' A value matches when it, its normalized identifier or its normalized composite form is in
    ''' the set. Blank values never match.
    ''' </summary>
    Private Shared Function IdentifierMatchesSchemaIdentifierSet(value As String, identifiers As HashSet(Of String)) As Boolean
        If String.IsNullOrWhiteSpace(value) OrElse identifiers Is Nothing OrElse identifiers.Count = 0 Then Return False
        Return identifiers.Contains(value.Trim()) OrElse
               identifiers.Contains(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)) OrElse
               identifiers.Contains(ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(value))
    End Function

    ''' <summary>
    ''' Two decisions name the same schema reference when table key and column name agree,
    ''' ignoring case.
    ''' </summary>
    Private Shared Function SchemaMappingReferenceMatches(existing As SchemaSelectionDecision, tableKey As String, columnName As String) As Boolean
        If existing Is Nothing Then Return False
        Return SameText(existing.TableKey, tableKey) AndAlso SameText(existing.ColumnName, columnName)
    End Function

    ''' <summary>
    ''' The table's own words (key, description, aliases) count twice as much as its column names.
    ''' </summary>
    Private Shared Function ScoreSchemaTable(table As ReportBuilderSchemaTableMetadata, requestText As String) As Integer
        If table Is Nothing Then Return 0
        Dim tableText = String.Join(" ", {table.Key, table.Description}.Concat(If(table.Aliases, New List(Of String)())))
        Dim columnText = String.Join(" ", If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).
                                             Where(Function(column) column IsNot Nothing).Select(Function(column) column.Name))
        Return ScoreCandidate(requestText, tableText) * 2 + ScoreCandidate(requestText, columnText)
    End Function

    ''' <summary>
    ''' Counts the columns whose name is made only of common key words (id, name, date, status...),
    ''' which on their own say nothing about what the table holds.
    ''' </summary>
    Private Shared Function ScoreWeakOnlySchemaMatch(table As ReportBuilderSchemaTableMetadata) As Integer
        If table Is Nothing OrElse table.Columns Is Nothing Then Return 0
        Dim weakTokens = GetWeakSchemaMatchTokens()
        Return table.Columns.Where(Function(column) column IsNot Nothing).
            Select(Function(column) Regex.Split(NormalizeIdentifier(column.Name), "_+").Where(Function(part) part.Length > 0).ToList()).
            Where(Function(parts) parts.Count > 0 AndAlso parts.All(Function(part) weakTokens.Contains(part))).
            Count()
    End Function

    ''' <summary>
    ''' Request overlap with the column's name and description, plus 25 when saved knowledge names
    ''' the column, 50 when the request names it qualified by its table, and 5 for a primary key.
    ''' </summary>
    Private Shared Function ScoreColumn(requestText As String,
                                        schemaName As String,
                                        tableName As String,
                                        column As ReportBuilderSchemaColumnMetadata,
                                        supportIdentifiers As HashSet(Of String),
                                        vocabulary As Dictionary(Of String, HashSet(Of String))) As Integer
        If column Is Nothing Then Return 0
        Dim score = ScoreCandidate(requestText, $"{column.Name} {column.Description}", vocabulary)
        If IsSupportedByKnowledge(column, supportIdentifiers) Then score += 25
        If Not String.IsNullOrWhiteSpace(tableName) AndAlso
           If(requestText, "").IndexOf($"{tableName}.{column.Name}", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 50
        If column.IsPrimaryKey Then score += 5
        Return score
    End Function

    ''' <summary>
    ''' Flags such as IS_DELETED, INACTIVE, VOID_FLAG or DELETED_AT, including any vocabulary
    ''' variants of "deleted".
    ''' </summary>
    Private Shared Function ColumnIsSoftDeleteIndicator(column As ReportBuilderSchemaColumnMetadata,
                                                        vocabulary As Dictionary(Of String, HashSet(Of String))) As Boolean
        If column Is Nothing Then Return False
        Dim name = NormalizeIdentifier(column.Name)
        If String.IsNullOrWhiteSpace(name) Then Return False
        If Regex.IsMatch(name, "^(is_?)?(deleted|inactive|archived|voided|void|removed|disabled|obsolete)(_?(flag|ind|yn|at|on|date|dt))?$") OrElse
           Regex.IsMatch(name, "^(del|delete|void|active|inactive)_?(flag|ind|yn)$") Then Return True
        Dim variants As HashSet(Of String) = Nothing
        If vocabulary IsNot Nothing AndAlso vocabulary.TryGetValue("deleted", variants) AndAlso variants IsNot Nothing Then
            Return variants.Any(Function(item) Not String.IsNullOrWhiteSpace(item) AndAlso name.Contains(NormalizeIdentifier(item)))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Subject tokens score 20 each, direct domain tokens 30 and table subject signals 10; a table
    ''' that scores at all gets 10 more when it is entity-like.
    ''' </summary>
    Private Shared Function ScoreSubjectTable(table As SchemaSemanticTable, concepts As SchemaRequestConcepts) As Integer
        If table Is Nothing OrElse concepts Is Nothing Then Return 0
        Dim score = table.DomainTokens.Intersect(concepts.SubjectTokens, StringComparer.OrdinalIgnoreCase).Count() * 20 +
                    table.DomainTokens.Intersect(concepts.DirectDomainTokens, StringComparer.OrdinalIgnoreCase).Count() * 30 +
                    table.DomainTokens.Intersect(concepts.TableSubjectSignals, StringComparer.OrdinalIgnoreCase).Count() * 10
        If score > 0 AndAlso RoleSelectionPriority(table.Role) = 0 Then score += 10
        Return score
    End Function

End Class
