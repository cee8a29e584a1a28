' Supplies shared helpers for schema discovery: reading provider schema collections, splitting
' catalog table keys, parsing index-name lists, normalizing object types, and joining metadata
' text. Its heavier helpers then pick which columns of a table to include for a request, remove
' duplicate columns, and decide whether relationship context is needed. SelectRelevantColumns uses
' SplitProviderCatalogTableKey to pass each table's qualifier and name to ScoreColumn. The methods
' are stateless shared functions, so they need no call order. Option Compare Text makes plain =
' string comparisons here case-insensitive.
Option Compare Text

Imports Newtonsoft.Json

Partial Friend NotInheritable Class ReportBuilderSchemaContextService
    Private Shared Function TryGetProviderSchemaCollection(ByVal connection As ConnectionSchema, ByVal collectionName As String) As DataTable
        ' Any failure, including a null connection chain, is caught and returns Nothing, so
        ' callers must treat Nothing as "collection unavailable" rather than as an empty table.
        Try
            Return CType(connection.DConnection.Connection.GetSchema(collectionName), DataTable)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function SplitProviderCatalogTableKey(ByVal tableKey As String) As Tuple(Of String, String)
        Dim value As String = If(tableKey, "").Trim()
        ' LastIndexOf splits on the final dot, so "db.dbo.Orders" yields ("db.dbo", "Orders").
        Dim separatorIndex As Integer = value.LastIndexOf("."c)
        ' A key with no dot, a leading dot or a trailing dot comes back whole as the name with an
        ' empty qualifier: "Orders" gives ("", "Orders") and "dbo." gives ("", "dbo.").
        If separatorIndex <= 0 OrElse separatorIndex >= value.Length - 1 Then Return Tuple.Create("", value)
        Return Tuple.Create(value.Substring(0, separatorIndex), value.Substring(separatorIndex + 1))
    End Function

    Private Shared Function ParseIndexNames(ByVal value As String) As List(Of String)
        Dim text As String = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return New List(Of String)
        ' A value starting with "[" is tried as a JSON string array first; if parsing throws or
        ' yields Nothing, it falls through to the delimiter split below.
        If text.StartsWith("[", StringComparison.Ordinal) Then
            Try
                Dim jsonValues As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(text)
                If jsonValues IsNot Nothing Then
                    Return jsonValues.
                        Where(Function(name) Not String.IsNullOrWhiteSpace(name)).
                        Select(Function(name) name.Trim()).
                        Distinct(StringComparer.OrdinalIgnoreCase).
                        ToList()
                End If
            Catch
            End Try
        End If
        ' Splits on comma, semicolon or pipe, trims, drops blanks and removes case-insensitive
        ' duplicates keeping the first spelling: "IX_A; ix_a|IX_B" gives ["IX_A", "IX_B"].
        Return text.Split(New Char() {","c, ";"c, "|"c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(name) name.Trim()).
            Where(Function(name) Not String.IsNullOrWhiteSpace(name)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    Private Shared Function NormalizeDiscoveryObjectType(ByVal value As String) As String
        Dim objectType As String = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(objectType) Then Return ""
        Dim normalizedType As String = objectType.ToUpperInvariant()
        ' Provider-specific spellings of tables ("BASE TABLE", "USER_TABLE") and views ("V")
        ' collapse to "TABLE" or "VIEW"; any other type, e.g. "synonym", is returned uppercased as
        ' "SYNONYM".
        If normalizedType = "BASE TABLE" OrElse normalizedType = "USER_TABLE" OrElse normalizedType = "TABLE" Then Return "TABLE"
        If normalizedType = "VIEW" OrElse normalizedType = "V" Then Return "VIEW"
        Return objectType.ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Joins the trimmed, non-blank values with " - ", keeping only the first of case-insensitive
    ''' repeats: ("dbo", " DBO ", "", "Orders") gives "dbo - Orders"; a null array gives "".
    ''' </summary>
    Private Shared Function CombineDiscoveryMetadata(ParamArray values() As String) As String
        Dim parts As New List(Of String)
        For Each rawValue As String In If(values, Array.Empty(Of String)())
            Dim normalized As String = If(rawValue, "").Trim()
            If String.IsNullOrWhiteSpace(normalized) Then Continue For
            If parts.Any(Function(existing) String.Equals(existing, normalized, StringComparison.OrdinalIgnoreCase)) Then Continue For
            parts.Add(normalized)
        Next
        Return String.Join(" - ", parts)
    End Function

    Private Shared Function SelectRelevantColumns(ByVal table As ReportBuilderSchemaTableMetadata, ByVal requestText As String, ByVal supportIdentifiers As System.Collections.Generic.HashSet(Of String), ByVal broadMode As Boolean, ByVal maxColumns As Integer, ByVal forceIncludeTable As Boolean, ByVal forcedColumnNames As System.Collections.Generic.HashSet(Of String), ByVal vocabulary As Dictionary(Of String, HashSet(Of String))) As List(Of ReportBuilderSchemaColumnMetadata)
        If table Is Nothing OrElse table.Columns Is Nothing OrElse table.Columns.Count = 0 Then Return New List(Of ReportBuilderSchemaColumnMetadata)
        ' A temporal cue in the request lifts every temporal column by 1000 in RankScore, putting
        ' date columns ahead of any column that is not boosted.
        Dim hasTemporalCue As Boolean = ContainsTemporalSchemaCue(requestText)
        Dim scored = table.Columns.Where(Function(column) column IsNot Nothing).Select(Function(column)
                                                                                          ' The table key is split into qualifier and name so
                                                                                          ' ScoreColumn can weigh matches against the owning
                                                                                          ' table as well as the column.
                                                                                          Dim attachedValues As Tuple(Of String, String) = SplitProviderCatalogTableKey(table.Key)
                                                                                          Return New With {.Column = column,
                                                                                                           .ColumnScore = ScoreColumn(requestText, attachedValues.Item1, attachedValues.Item2, column, supportIdentifiers, vocabulary),
                                                                                                           .TemporalMatch = IsTemporalColumn(column),
                                                                                                           .IsSoftDeleteMatch = ColumnIsSoftDeleteIndicator(column, vocabulary),
                                                                                                           .ForcedColumnMatch = IsForcedColumnMatch(column, forcedColumnNames),
                                                                                                           .RankScore = ScoreColumn(requestText, attachedValues.Item1, attachedValues.Item2, column, supportIdentifiers, vocabulary) + If(hasTemporalCue AndAlso IsTemporalColumn(column), 1000, 0)}
                                                                                      End Function).
                                OrderByDescending(Function(item) item.RankScore).
                                ThenByDescending(Function(item) item.ForcedColumnMatch).
                                ThenByDescending(Function(item) item.TemporalMatch).
                                ThenByDescending(Function(item) item.Column.IsPrimaryKey).
                                ThenBy(Function(item) item.Column.Name, StringComparer.OrdinalIgnoreCase).
                                ToList()
        ' Forced columns keep their rank order and are always placed first in the result.
        Dim forced = scored.Where(Function(item) item.ForcedColumnMatch).Select(Function(item) item.Column).ToList()
        If broadMode Then
            ' When the forced columns alone reach maxColumns, all of them are returned, even
            ' beyond the limit.
            If forced.Count >= maxColumns Then Return forced
            ' Broad mode fills the remaining slots with the highest-ranked non-forced columns
            ' whatever their score: maxColumns 5 with 2 forced takes the top 3 others.
            Return forced.Concat(scored.Where(Function(item) Not item.ForcedColumnMatch).Take(maxColumns - forced.Count).Select(Function(item) item.Column)).ToList()
        End If
        ' Outside broad mode a non-forced column qualifies only with a positive score, a temporal
        ' match or primary-key status, so the result can be shorter than maxColumns.
        Dim matched = scored.Where(Function(item) Not item.ForcedColumnMatch AndAlso (item.ColumnScore > 0 OrElse item.TemporalMatch OrElse item.Column.IsPrimaryKey)).
            Select(Function(item) item.Column).
            ToList()
        Dim selected As List(Of ReportBuilderSchemaColumnMetadata) = forced.ToList()
        If forced.Count < maxColumns Then selected.AddRange(matched.Take(maxColumns - forced.Count))
        Return selected
    End Function

    ''' <summary>
    ''' Columns whose names normalize to the same identifier collapse to one, preferring the
    ''' primary-key entry, then the alphabetically first name. Groups keep the order in which each
    ''' name first appears.
    ''' </summary>
    Private Shared Function DeduplicateSchemaColumns(ByVal columns As IEnumerable(Of ReportBuilderSchemaColumnMetadata)) As List(Of ReportBuilderSchemaColumnMetadata)
        Return If(columns, Enumerable.Empty(Of ReportBuilderSchemaColumnMetadata)()).
            Where(Function(column) column IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(column.Name)).
            GroupBy(Function(column) NormalizeIdentifier(column.Name), StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.OrderByDescending(Function(column) column.IsPrimaryKey).ThenBy(Function(column) column.Name, StringComparer.OrdinalIgnoreCase).First()).
            ToList()
    End Function

    ''' <summary>
    ''' Returns True when any signal points to multiple tables: two or more distinct selected keys,
    ''' any relationship hint, any join evidence, or two or more current SQL or protected target
    ''' keys. Null arguments count as no signal.
    ''' </summary>
    Private Shared Function ShouldIncludeSelectedTableRelationshipContext(ByVal selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata), ByVal relationshipHintIdentifiers As System.Collections.Generic.HashSet(Of String), ByVal evidenceNeeds As ReportBuilderEvidenceNeeds, ByVal currentSqlTableKeys As System.Collections.Generic.HashSet(Of String), ByVal protectedTargetTableKeys As System.Collections.Generic.HashSet(Of String)) As Boolean
        Dim selectedTableKeys = If(selectedTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).
            Select(Function(table) table.Key).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Count()

        If selectedTableKeys >= 2 Then Return True
        If Not relationshipHintIdentifiers Is Nothing AndAlso relationshipHintIdentifiers.Count > 0 Then Return True
        If Not evidenceNeeds Is Nothing AndAlso HasAnyEvidenceValues(evidenceNeeds.Joins) Then Return True
        If Not currentSqlTableKeys Is Nothing AndAlso currentSqlTableKeys.Count >= 2 Then Return True
        If Not protectedTargetTableKeys Is Nothing AndAlso protectedTargetTableKeys.Count >= 2 Then Return True
        Return False
    End Function
End Class
