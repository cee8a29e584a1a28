' Converts a saved discovery catalog into MCP object snapshots. Each keyed table becomes one
' snapshot with its columns and, when requested, every relationship that names it at either end.
' Null tables, blank-keyed tables and null columns or links are skipped instead of causing
' failures.
Partial Friend Module VdmMcpSnapshotBuilder

    ''' <summary>
    ''' The tables of a saved discovery catalog as MCP schema objects, the way Capture maps a
    ''' saved catalog, with each table's relationships when includeRelationships is set.
    ''' </summary>
    Friend Function CatalogObjects(catalog As ReportBuilderSchemaCatalog, includeRelationships As Boolean) As List(Of VdmMcpObjectSnapshot)
        ' A missing catalog or table list returns an empty list rather than Nothing, so callers
        ' can always enumerate the result.
        If catalog Is Nothing OrElse catalog.Tables Is Nothing Then Return New List(Of VdmMcpObjectSnapshot)
        ' When relationships are not requested, links is empty, so each snapshot gets an empty
        ' Relationships list rather than Nothing.
        Dim links = If(includeRelationships, If(catalog.Relationships, New List(Of ReportBuilderSchemaRelationshipMetadata)),
                       New List(Of ReportBuilderSchemaRelationshipMetadata)).Where(Function(link) link IsNot Nothing).ToList()
        ' Links match either end case-insensitively, so a link from Orders to Customers appears
        ' under both tables. A blank ObjectType becomes Kind "unknown", and IsPrimaryKey is either
        ' True or Nothing, never False.
        Return catalog.Tables.Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).
            Select(Function(table) New VdmMcpObjectSnapshot With {
                .ObjectId = VdmMcpSchemaMapper.ObjectId("", "", table.Key, table.ObjectType),
                .Name = table.Key,
                .Kind = If(String.IsNullOrWhiteSpace(table.ObjectType), "unknown", table.ObjectType),
                .Description = If(table.Description, ""),
                .Columns = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)).Where(Function(column) column IsNot Nothing).
                    Select(Function(column) New VdmMcpColumnSnapshot With {
                        .Name = column.Name, .DataType = column.DataType, .Description = If(column.Description, ""),
                        .IsNullable = column.IsNullable, .IsPrimaryKey = If(column.IsPrimaryKey, New Boolean?(True), Nothing)}).ToList(),
                .Relationships = links.Where(Function(link) String.Equals(link.FromTable, table.Key, StringComparison.OrdinalIgnoreCase) OrElse
                                                           String.Equals(link.ToTable, table.Key, StringComparison.OrdinalIgnoreCase)).
                    Select(Function(link) New VdmMcpRelationshipSnapshot With {
                        .FromObject = link.FromTable, .FromColumn = link.FromColumn, .ToObject = link.ToTable, .ToColumn = link.ToColumn,
                        .Kind = link.RelationshipType, .Source = link.Source, .Confidence = link.Confidence}).ToList()}).ToList()
    End Function

End Module
