' Builds the join graph of a schema semantic catalog. Identifier and foreign-key-candidate columns
' that share a normalized name across tables are paired into edges. Each edge has its table names
' resolved to catalog keys and gets a direction-independent dedupe key before it is stored, both
' in the catalog's flat edge list and in the per-table index for each end. The catalog's
' JoinEdgeKeys set is the shared state that stops repeated calls from adding the same edge twice.
' A separate helper pulls join tokens out of a pipe-delimited signature string.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService
    Private Shared Sub AddInferredSameNameJoinEdges(semanticCatalog As SchemaSemanticCatalog)
        If semanticCatalog Is Nothing Then Return

        ' Names are grouped case-insensitively, and single-member groups are dropped because they
        ' have nothing to join to. Groups are capped at 12 because pairing is quadratic: n columns
        ' yield n(n-1)/2 edges, so 12 give 66.
        Dim sameNameGroups = semanticCatalog.Tables.Values _
            .SelectMany(Function(table) table.Columns.Where(Function(column) column.Role = SchemaColumnRole.Identifier OrElse column.Role = SchemaColumnRole.ForeignKeyCandidate).Select(Function(column) New With {.Normalized = column.Metadata.NormalizedName, .Table = table.Metadata.TableName, .Column = column.Metadata.ColumnName})) _
            .Where(Function(item) Not String.IsNullOrWhiteSpace(item.Normalized)) _
            .GroupBy(Function(item) item.Normalized, StringComparer.OrdinalIgnoreCase) _
            .Where(Function(group) group.Count() > 1 AndAlso group.Count() <= 12)

        For Each group In sameNameGroups
            Dim candidates = group.ToList()
            ' Because j starts after i, each unordered pair is visited once. Three columns A, B, C
            ' give A-B, A-C and B-C, each with source "inferred_same_key" and confidence 50.
            For i As Integer = 0 To candidates.Count - 2
                For j As Integer = i + 1 To candidates.Count - 1
                    AddJoinEdge(semanticCatalog, candidates(i).Table, candidates(i).Column, candidates(j).Table, candidates(j).Column, "inferred_same_key", 50)
                Next
            Next
        Next
    End Sub

    Private Shared Sub AddJoinEdge(semanticCatalog As SchemaSemanticCatalog, fromTable As String, fromColumn As String, toTable As String, toColumn As String, source As String, confidence As Integer)
        If semanticCatalog Is Nothing OrElse String.IsNullOrWhiteSpace(fromTable) OrElse String.IsNullOrWhiteSpace(toTable) Then Return

        ' Both names must resolve to a catalog table. If either does not, nothing is recorded, not
        ' even the dedupe key.
        Dim fromKey = ResolveJoinTableKey(semanticCatalog, fromTable)
        Dim toKey = ResolveJoinTableKey(semanticCatalog, toTable)
        If String.IsNullOrWhiteSpace(fromKey) OrElse String.IsNullOrWhiteSpace(toKey) Then Return

        Dim edgeKey = BuildJoinEdgeKey(fromKey, fromColumn, toKey, toColumn)
        ' Add returning False means this column pair is already present in either direction, so
        ' the method returns before any list is touched.
        If Not semanticCatalog.JoinEdgeKeys.Add(edgeKey) Then Return

        Dim edge As New SchemaJoinEdge() With {
            .FromTable = fromKey,
            .FromColumn = If(fromColumn, "").Trim(),
            .ToTable = toKey,
            .ToColumn = If(toColumn, "").Trim(),
            .Source = source,
            .Confidence = confidence
        }

        semanticCatalog.JoinEdges.Add(edge)
        ' The same edge object is indexed under both tables so it can be found from either end.
        ' For a same-table pair both keys are equal, and the edge lands twice in one list.
        AddJoinEdgeForTable(semanticCatalog, fromKey, edge)
        AddJoinEdgeForTable(semanticCatalog, toKey, edge)
    End Sub

    Private Shared Sub AddJoinEdgeForTable(semanticCatalog As SchemaSemanticCatalog, tableKey As String, edge As SchemaJoinEdge)
        If semanticCatalog Is Nothing OrElse String.IsNullOrWhiteSpace(tableKey) OrElse edge Is Nothing Then Return

        Dim tableEdges As List(Of SchemaJoinEdge) = Nothing
        ' Lists are created lazily, so this method gives a table an entry only once it has an
        ' edge.
        If Not semanticCatalog.JoinEdgesByTable.TryGetValue(tableKey, tableEdges) Then
            tableEdges = New List(Of SchemaJoinEdge)()
            semanticCatalog.JoinEdgesByTable(tableKey) = tableEdges
        End If
        tableEdges.Add(edge)
    End Sub

    Private Shared Function BuildJoinEdgeKey(fromTable As String, fromColumn As String, toTable As String, toColumn As String) As String
        Dim left = $"{If(fromTable, "").Trim()}.{If(fromColumn, "").Trim()}"
        Dim right = $"{If(toTable, "").Trim()}.{If(toColumn, "").Trim()}"

        ' Sorting the endpoints makes the key independent of direction. For example, "b.x" and
        ' "a.y" give "a.y|b.x" whichever side was passed first.
        If StringComparer.OrdinalIgnoreCase.Compare(left, right) <= 0 Then
            Return $"{left}|{right}"
        End If

        Return $"{right}|{left}"
    End Function

    Private Shared Function ResolveJoinTableKey(semanticCatalog As SchemaSemanticCatalog, tableIdentifier As String) As String
        If semanticCatalog Is Nothing OrElse String.IsNullOrWhiteSpace(tableIdentifier) Then Return ""
        Dim normalizedCompositeIdentifier = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(tableIdentifier)
        ' The identifier matches either through its full form against the composite key, or
        ' through its last dot segment against the table name, so "dbo.Orders" can match a table
        ' named Orders. The first table enumerated that matches wins.
        Dim normalizedIdentifier = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tableIdentifier.Split({"."c}, StringSplitOptions.None).Last())
        Dim table = semanticCatalog.Tables.Values.FirstOrDefault(Function(candidate) String.Equals(candidate.Metadata.CompositeKey, normalizedCompositeIdentifier, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(candidate.Metadata.TableName), normalizedIdentifier, StringComparison.OrdinalIgnoreCase))
        ' Returns the catalog's Key rather than the identifier passed in, or an empty string when
        ' no table matches.
        Return If(table?.Metadata?.Key, "")
    End Function

    Private Shared Function ExtractJoinSkeletonJoins(signature As String) As List(Of String)
        Dim result As New List(Of String)()
        If String.IsNullOrWhiteSpace(signature) Then Return result

        ' Takes only the first "joins:" section that sits at the start or after a pipe, up to the
        ' next pipe. For example, "t:a|joins:a.id=b.aid; x" yields only "a.id=b.aid", since blank
        ' tokens and tokens without "=" are skipped.
        Dim joinsMatch = Regex.Match(signature, "(?:^|\|)joins:(?<joins>[^|]+)", RegexOptions.IgnoreCase)
        If Not joinsMatch.Success Then Return result

        For Each joinToken In joinsMatch.Groups("joins").Value.Split({";"c}, StringSplitOptions.None)
            Dim normalizedJoinToken = joinToken.Trim()
            If String.IsNullOrWhiteSpace(normalizedJoinToken) OrElse Not normalizedJoinToken.Contains("=") Then Continue For
            result.Add(normalizedJoinToken)
        Next

        Return result
    End Function

End Class
