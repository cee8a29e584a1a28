' Builds a connection snapshot from cached schema tables: table and view rows become objects keyed
' by a hash of catalog, schema, name and kind, and column rows are then attached to their owning
' object. Objects must be registered before columns are matched, because columns are looked up by
' object name. Each field is read from the first of several alternative column names that holds a
' value.
Option Compare Text

Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Module VdmMcpSchemaMapper
    Friend Function ObjectId(catalog As String, schema As String, name As String, kind As String) As String
        ' The four parts are JSON-serialized as an array before hashing, so ("a","bc") and
        ' ("ab","c") give different ids. The same four values always give the same id.
        Return Net48.ToHexString(
            Net48.HashData(
                Encoding.UTF8.GetBytes(
                    System.Text.Json.JsonSerializer.Serialize(New String() {catalog, schema, name, kind}))))
    End Function

    Friend Function FromCachedMetadata(connectionId As String,
                                       tables As DataTable,
                                       views As DataTable,
                                       columns As DataTable) As VdmMcpConnectionSnapshot
        Dim snapshot As New VdmMcpConnectionSnapshot With {.ConnectionId = connectionId}
        ' With no input tables, the snapshot carries only ConnectionId. Source and Objects are
        ' left unset.
        If tables Is Nothing AndAlso views Is Nothing AndAlso columns Is Nothing Then Return snapshot
        snapshot.Source = "vdm_loaded_schema_cache"
        Dim objects As New Dictionary(Of String, VdmMcpObjectSnapshot)(StringComparer.Ordinal)
        AddObjects(objects, tables, "table")
        AddObjects(objects, views, "view")
        ' The arrays hold the same snapshot instances that are stored in objects. Columns added
        ' through them therefore appear in the final list.
        Dim objectsByName = objects.Values.GroupBy(Function(item) item.Name, StringComparer.Ordinal).ToDictionary(Function(grp) grp.Key, Function(grp) grp.ToArray(), StringComparer.Ordinal)
        If columns IsNot Nothing Then
            For Each row As DataRow In columns.Rows
                Dim objectName = ReadText(row, "TABLE_NAME", "VIEW_NAME")
                Dim schemaName = ReadText(row, "TABLE_SCHEMA", "TABLE_SCHEM", "OWNER", "TABLE_OWNER")
                Dim catalogName = ReadText(row, "TABLE_CATALOG", "TABLE_CAT", "TABLE_QUALIFIER")
                Dim columnName = ReadText(row, "COLUMN_NAME", "NAME")
                If objectName.Length = 0 OrElse columnName.Length = 0 Then Continue For
                Dim candidates As VdmMcpObjectSnapshot() = Nothing
                If Not objectsByName.TryGetValue(objectName, candidates) Then Continue For
                ' An empty schema or catalog on a column row acts as a wildcard. For example, a
                ' row with only TABLE_NAME "T" matches both dbo.T and sales.T.
                Dim matches As VdmMcpObjectSnapshot() = candidates.Where(Function(item) (schemaName.Length = 0 OrElse String.Equals(item.Schema, schemaName, StringComparison.Ordinal)) AndAlso (catalogName.Length = 0 OrElse String.Equals(item.Catalog, catalogName, StringComparison.Ordinal))).ToArray()
                ' Ambiguous rows (two or more matches) and rows with no match are dropped rather
                ' than guessed.
                If matches.Length <> 1 Then Continue For
                Dim owner As VdmMcpObjectSnapshot = matches(0)
                ' For a repeated column name, the first row wins.
                If owner.Columns.Any(Function(item) String.Equals(item.Name, columnName, StringComparison.Ordinal)) Then Continue For
                owner.Columns.Add(New VdmMcpColumnSnapshot With {
                    .Name = columnName,
                    .DataType = ReadText(row, "TYPE_NAME", "DATA_TYPE", "DATATYPE"),
                    .Description = ReadText(row, "DESCRIPTION", "COMMENTS", "REMARKS"),
                    .IsNullable = ReadBoolean(row, "IS_NULLABLE", "NULLABLE")})
            Next
        End If
        snapshot.Objects = objects.Values.ToList()
        Return snapshot
    End Function

    Private Sub AddObjects(objects As Dictionary(Of String, VdmMcpObjectSnapshot), table As DataTable, defaultKind As String)
        If table Is Nothing Then Return
        For Each row As DataRow In table.Rows
            Dim name = ReadText(row, "TABLE_NAME", "VIEW_NAME", "NAME")
            If name.Length = 0 Then Continue For
            Dim kind = defaultKind
            ' A TABLE_TYPE such as "SYSTEM VIEW" marks the row as a view even in the tables input.
            ' Because kind is part of the id, a table and a view with the same name stay separate
            ' objects.
            If ReadText(row, "TABLE_TYPE").IndexOf("VIEW", StringComparison.OrdinalIgnoreCase) >= 0 Then kind = "view"
            Dim schema = ReadText(row, "TABLE_SCHEMA", "TABLE_SCHEM", "OWNER", "TABLE_OWNER")
            Dim catalog = ReadText(row, "TABLE_CATALOG", "TABLE_CAT", "TABLE_QUALIFIER")
            Dim id = ObjectId(catalog, schema, name, kind)
            ' A later row with the same id replaces an earlier one. Views are added after tables,
            ' so a view row wins over a table row with the same id.
            objects(id) = New VdmMcpObjectSnapshot With {
                .ObjectId = id,
                .Catalog = catalog,
                .Schema = schema,
                .Name = name,
                .Kind = kind,
                .Description = ReadText(row, "DESCRIPTION", "COMMENTS", "REMARKS")}
        Next
    End Sub

    ''' <summary>
    ''' Returns the first listed column that exists and has a non-empty value, or "" otherwise. For
    ''' example, if TABLE_SCHEM is "" and OWNER is "dbo", the result is "dbo".
    ''' </summary>
    Private Function ReadText(row As DataRow, ParamArray names() As String) As String
        For Each name In names
            If row.Table.Columns.Contains(name) AndAlso Not row.IsNull(name) Then
                Dim value = Convert.ToString(row(name), CultureInfo.InvariantCulture)
                If Not String.IsNullOrEmpty(value) Then Return value
            End If
        Next
        Return ""
    End Function

    Private Function ReadBoolean(row As DataRow, ParamArray names() As String) As Boolean?
        ' A missing or unrecognized value, such as "2", gives Nothing rather than False.
        Select Case ReadText(row, names).ToUpperInvariant()
            Case "TRUE", "YES", "Y", "1" : Return True
            Case "FALSE", "NO", "N", "0" : Return False
            Case Else : Return Nothing
        End Select
    End Function
End Module
