' Builds an MCP connection snapshot from cached schema DataTables. Table and view rows become
' objects keyed by a hash-derived id, and each column row is then attached to the single object
' that its name, schema and catalog identify. ReadText and ReadBoolean take the first usable value
' among several alternative column names, so metadata from providers with different column names
' fills the same fields. Option Compare Text makes plain = string comparisons case-insensitive,
' while the explicit Ordinal comparers used for names stay case-sensitive.
Option Compare Text

Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text
Imports System

''' <summary>
''' Converts persisted VDM cache metadata DataTables into MCP snapshots.
''' </summary>
Friend Module VdmMcpSchemaMapper
    ''' <summary>
    ''' The id is the hex text of Net48.HashData over the UTF-8 JSON array of the four parts. JSON
    ''' quoting keeps the parts apart: ("a","b.c") and ("a.b","c") serialize differently even though
    ''' their dotted joins match. Kind is part of the input, so a table and a view with the same
    ''' catalog, schema and name get different ids.
    ''' </summary>
    Friend Function ObjectId(ByVal catalog As String, ByVal schema As String, ByVal name As String, ByVal kind As String) As String
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(New String() {catalog, schema, name, kind}))))
    End Function

    Friend Function FromCachedMetadata(ByVal connectionId As String, ByVal tables As DataTable, ByVal views As DataTable, ByVal columns As DataTable) As VdmMcpConnectionSnapshot
        Dim result As New VdmMcpConnectionSnapshot() With {.ConnectionId = connectionId}
        ' With all three tables Nothing, only ConnectionId is set; Source and Objects keep
        ' whatever the snapshot type initializes them to.
        If tables Is Nothing AndAlso views Is Nothing AndAlso columns Is Nothing Then Return result
        result.Source = "vdm_loaded_schema_cache"
        ' Keyed by ObjectId, so a repeated catalog/schema/name/kind row replaces the earlier
        ' object. Views are added after tables and win such collisions.
        Dim objects As New Dictionary(Of String, VdmMcpObjectSnapshot)(StringComparer.Ordinal)
        AddObjects(objects, tables, "table")
        AddObjects(objects, views, "view")
        ' Groups by exact, case-sensitive name, so each column row only searches objects with its
        ' own name.
        Dim byName = objects.Values.GroupBy(Function(i) i.Name, StringComparer.Ordinal).ToDictionary(Function(g) g.Key, Function(g) g.ToArray(), StringComparer.Ordinal)
        If columns IsNot Nothing Then
            For Each row As DataRow In columns.Rows
                Dim objectName = ReadText(row, "TABLE_NAME", "VIEW_NAME")
                Dim schema = ReadText(row, "TABLE_SCHEMA", "TABLE_SCHEM", "OWNER", "TABLE_OWNER")
                Dim catalog = ReadText(row, "TABLE_CATALOG", "TABLE_CAT", "TABLE_QUALIFIER")
                Dim columnName = ReadText(row, "COLUMN_NAME", "NAME")
                If objectName.Length = 0 OrElse columnName.Length = 0 Then Continue For
                Dim candidates As VdmMcpObjectSnapshot() = Nothing
                If Not byName.TryGetValue(objectName, candidates) Then Continue For
                ' An empty schema or catalog on the column row acts as a wildcard. Example: with
                ' objects Orders in dbo and Orders in sales, a column row naming Orders with no
                ' schema gives two matches, and the next line skips the row rather than guess.
                Dim matches = candidates.Where(Function(item) (schema.Length = 0 OrElse String.Equals(item.Schema, schema, StringComparison.Ordinal)) AndAlso (catalog.Length = 0 OrElse String.Equals(item.Catalog, catalog, StringComparison.Ordinal))).ToArray()
                If matches.Length <> 1 Then Continue For
                Dim column = matches(0)
                ' matches(0) is the owning object, not a column. A column name already present on
                ' it is skipped, so the first row for a name wins.
                If column.Columns.Any(Function(item) String.Equals(item.Name, columnName, StringComparison.Ordinal)) Then Continue For
                ' DataType and Description become an empty string when no candidate column has a
                ' value. IsNullable stays Nothing when the text isn't recognized.
                column.Columns.Add(New VdmMcpColumnSnapshot() With {.Name = columnName, .DataType = ReadText(row, "TYPE_NAME", "DATA_TYPE", "DATATYPE"), .Description = ReadText(row, "DESCRIPTION", "COMMENTS", "REMARKS"), .IsNullable = ReadBoolean(row, "IS_NULLABLE", "NULLABLE")})
            Next
        End If
        ' When only columns was supplied, this is an empty list because no objects were added.
        result.Objects = objects.Values.ToList()
        Return result
    End Function

    Private Sub AddObjects(ByVal objects As Dictionary(Of String, VdmMcpObjectSnapshot), ByVal table As DataTable, ByVal defaultKind As String)
        If table Is Nothing Then Return
        For Each row As DataRow In table.Rows
            Dim name = ReadText(row, "TABLE_NAME", "VIEW_NAME", "NAME")
            If name.Length = 0 Then Continue For
            Dim kind = defaultKind
            ' A row from tables whose TABLE_TYPE contains VIEW in any case, such as SYSTEM VIEW,
            ' is filed as a view, which also changes its ObjectId.
            If ReadText(row, "TABLE_TYPE").IndexOf("VIEW", StringComparison.OrdinalIgnoreCase) >= 0 Then kind = "view"
            Dim schema = ReadText(row, "TABLE_SCHEMA", "TABLE_SCHEM", "OWNER", "TABLE_OWNER")
            Dim catalog = ReadText(row, "TABLE_CATALOG", "TABLE_CAT", "TABLE_QUALIFIER")
            Dim id = ObjectId(catalog, schema, name, kind)
            objects(id) = New VdmMcpObjectSnapshot() With {.ObjectId = id, .Catalog = catalog, .Schema = schema, .Name = name, .Kind = kind, .Description = ReadText(row, "DESCRIPTION", "COMMENTS", "REMARKS")}
        Next
    End Sub

    Private Function ReadText(ByVal row As DataRow, ByVal ParamArray names As String()) As String
        For Each name In names
            ' Names are tried in order. A missing column, a DBNull or a value whose text is empty
            ' moves on to the next name.
            If row.Table.Columns.Contains(name) AndAlso Not row.IsNull(name) Then
                ' Invariant culture gives numbers and dates the same text on every machine.
                Dim value = Convert.ToString(row(name), CultureInfo.InvariantCulture)
                If Not String.IsNullOrEmpty(value) Then Return value
            End If
        Next
        ' Returns an empty string rather than Nothing; callers rely on this when they test Length.
        Return ""
    End Function

    Private Function ReadBoolean(ByVal row As DataRow, ByVal ParamArray names As String()) As Boolean?
        ' Example: "yes" becomes "YES" and yields True, "0" yields False, and "2" or an absent
        ' column (empty text) yields Nothing.
        Dim value = ReadText(row, names).ToUpperInvariant()
        If value = "TRUE" OrElse value = "YES" OrElse value = "Y" OrElse value = "1" Then Return True
        If value = "FALSE" OrElse value = "NO" OrElse value = "N" OrElse value = "0" Then Return False
        Return Nothing
    End Function
End Module
