' Builds relationship diagnostics from schema table metadata. Candidate key columns in the
' selected tables are grouped by a loosely normalized name, and only names found in at least two
' distinct tables are kept. Join edges are ranked and compared by their source tag.
' BuildRelationshipContextSummary removes duplicate tables by key, then passes them to the
' grouping to produce a one-line diagnostic string. Table keys, column names and source tags are
' compared case-insensitively throughout.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    Private Shared Function BuildSelectedSharedKeyGroups(selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata)) As List(Of SelectedSharedKeyGroup)
        ' A null input gives an empty list, so callers can count the result without a null check.
        If selectedTables Is Nothing Then
            Return New List(Of SelectedSharedKeyGroup)()
        End If
        ' A column takes part only if it is non-null, has a non-blank group key, and passes
        ' IsRelationshipCandidateColumn. Groups whose items all come from one table are dropped.
        ' For example, orders.CustomerId and customers.CustomerId (primary key) that resolve to
        ' the same key form one group with Tables [customers, orders] and TableCount 2.
        Return selectedTables _
            .SelectMany(Function(table)
                            Return If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()) _
                                .Where(Function(column) column IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ResolveRelationshipColumnGroupKey(column)) AndAlso IsRelationshipCandidateColumn(column)) _
                                .Select(Function(column) (ColumnName:=column.Name, NormalizedName:=ResolveRelationshipColumnGroupKey(column), TableKey:=table.Key, IsPrimaryKey:=column.IsPrimaryKey))
                        End Function) _
            .GroupBy(Function(item) item.NormalizedName, StringComparer.OrdinalIgnoreCase) _
            .Where(Function(group) group.Select(Function(item) item.TableKey).Distinct(StringComparer.OrdinalIgnoreCase).Count() > 1) _
            .Select(Function(group)
                        ' ColumnName prefers a member that is a primary key, with ties broken
                        ' alphabetically. The final ordering puts groups containing a primary key
                        ' first, then groups spanning more tables, then groups by name.
                        Return New SelectedSharedKeyGroup With {
                            .ColumnName = group.OrderByDescending(Function(item) item.IsPrimaryKey).ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase).First().ColumnName,
                            .Tables = group.Select(Function(item) item.TableKey).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(table) table, StringComparer.OrdinalIgnoreCase).ToList(),
                            .Members = group.Select(Function(item) $"{item.TableKey}.{item.ColumnName}").Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase).ToList(),
                            .TableCount = group.Select(Function(item) item.TableKey).Distinct(StringComparer.OrdinalIgnoreCase).Count(),
                            .HasPrimaryKey = group.Any(Function(item) item.IsPrimaryKey)
                        }
                    End Function) _
            .OrderByDescending(Function(group) group.HasPrimaryKey) _
            .ThenByDescending(Function(group) group.TableCount) _
            .ThenBy(Function(group) group.ColumnName, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    Private Shared Function ResolveRelationshipColumnGroupKey(column As ReportBuilderSchemaColumnMetadata) As String
        If column Is Nothing Then
            Return ""
        End If
        ' When NormalizedName is blank, Name is used instead.
        Dim normalizedName As String = NormalizeIdentifierLoose(If(String.IsNullOrWhiteSpace(column.NormalizedName), column.Name, column.NormalizedName))
        ' If the chosen value normalizes to blank, the code retries with Name. This way a
        ' NormalizedName that normalizes to nothing does not hide a usable Name.
        If Not String.IsNullOrWhiteSpace(normalizedName) Then
            Return normalizedName
        End If
        Return NormalizeIdentifierLoose(column.Name)
    End Function

    ''' <summary>
    ''' The source tag is matched case-insensitively, and a null edge returns False.
    ''' </summary>
    Private Shared Function IsSavedJoinRuleEdge(edge As SchemaJoinEdge) As Boolean
        Return edge IsNot Nothing AndAlso String.Equals(edge.Source, "join_rule", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsInferredSameKeyEdge(edge As SchemaJoinEdge) As Boolean
        Return edge IsNot Nothing AndAlso String.Equals(edge.Source, "inferred_same_key", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' When relationshipContext is blank, the result is an empty string. Otherwise the text itself
    ''' is not read. Example output: "selectedTables=3;primaryKeyTables=2;sharedIdentifierGroups=1".
    ''' </summary>
    Private Shared Function BuildRelationshipContextSummary(selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata), relationshipContext As String) As String
        If String.IsNullOrWhiteSpace(relationshipContext) Then
            Return ""
        End If
        ' When tables share a key, only the first is kept, so the counts do not include
        ' duplicates.
        Dim diagnosticTables As List(Of ReportBuilderSchemaTableMetadata) =
            If(selectedTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)()) _
            .Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)) _
            .GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .ToList()
        ' Counts the tables that have at least one primary-key column.
        Dim selectedPrimaryKeyTables As Integer = diagnosticTables.AsEnumerable().Count(Function(table) _
            If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()) _
                .Any(Function(column) column IsNot Nothing AndAlso column.IsPrimaryKey))
        Dim selectedSharedGroups As Integer = BuildSelectedSharedKeyGroups(diagnosticTables).Count
        Return $"selectedTables={diagnosticTables.Count};primaryKeyTables={selectedPrimaryKeyTables};sharedIdentifierGroups={selectedSharedGroups}"
    End Function

    ''' <summary>
    ''' A primary key qualifies without classification. Any other column qualifies only if
    ''' ClassifyColumnRole reports Identifier or ForeignKeyCandidate.
    ''' </summary>
    Private Shared Function IsRelationshipCandidateColumn(column As ReportBuilderSchemaColumnMetadata) As Boolean
        If column Is Nothing Then
            Return False
        End If
        If column.IsPrimaryKey Then
            Return True
        End If
        Dim columnRole As SchemaColumnRole = ClassifyColumnRole(column)
        Return columnRole = SchemaColumnRole.Identifier OrElse columnRole = SchemaColumnRole.ForeignKeyCandidate
    End Function

    ''' <summary>
    ''' The tag checks run in this order: "join_rule" gives 50, "successful_query" gives 40, any tag
    ''' containing "relationship" gives 30, and "inferred_same_key" gives 10. Every other tag gets
    ''' 20, including blank or null ones, because String.Equals with null is False.
    ''' </summary>
    Private Shared Function EdgeSourcePriority(source As String) As Integer
        If String.Equals(source, "join_rule", StringComparison.OrdinalIgnoreCase) Then
            Return 50
        End If
        If String.Equals(source, "successful_query", StringComparison.OrdinalIgnoreCase) Then
            Return 40
        End If
        If Not String.IsNullOrWhiteSpace(source) AndAlso source.IndexOf("relationship", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return 30
        End If
        If String.Equals(source, "inferred_same_key", StringComparison.OrdinalIgnoreCase) Then
            Return 10
        End If
        Return 20
    End Function

    ''' <summary>
    ''' Edges count as the same in either direction, so A.x→B.y matches B.y→A.x. If either edge is
    ''' null, including both, the result is False.
    ''' </summary>
    Private Shared Function SameJoinEdge(left As SchemaJoinEdge, right As SchemaJoinEdge) As Boolean
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If
        Dim sameDirection As Boolean =
            String.Equals(left.FromTable, right.FromTable, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(left.ToTable, right.ToTable, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(left.FromColumn, right.FromColumn, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(left.ToColumn, right.ToColumn, StringComparison.OrdinalIgnoreCase)
        Dim reverseDirection As Boolean =
            String.Equals(left.FromTable, right.ToTable, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(left.ToTable, right.FromTable, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(left.FromColumn, right.ToColumn, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(left.ToColumn, right.FromColumn, StringComparison.OrdinalIgnoreCase)
        Return sameDirection OrElse reverseDirection
    End Function

End Class
