' Shrinks layout geometry JSON by replacing each control's effectiveAppearance object with a small
' catalogRef. The reference points into a shared appearanceCatalog, so identical appearances are
' stored once. Compact parses the text, Visit walks every object and array, Reference normalizes
' one appearance and deduplicates it by its serialized text, and NameValues turns name/value
' property lists into plain objects. The catalog and the explanatory notice are added to the root
' only when at least one appearance was found. Text that is blank, unparsable or not a JSON object
' is returned unchanged or as Nothing.
Option Compare Text

Imports System.Globalization
Imports System.Text.Json
Imports System.Text.Json.Nodes

Friend NotInheritable Class VdmMcpLayoutGeometry
    ''' <summary>
    ''' Text placed beside the catalog so readers of the compacted output know how catalogRef and
    ''' the appearance values are meant to be used.
    ''' </summary>
    Friend Const AppearanceNotice = "Each control's effectiveAppearance.catalogRef names an entry in appearanceCatalog: the native effective style after parent/table/style inheritance, as property name/value pairs. Allowed enum values are listed in get_finished_report_context capabilities.enumProperties. Effective padding has its own DPI; convert to capabilities.paddingValues.dpi when supplying a Padding operation. Expressions, conditional formatting and odd/even styles can vary by printed row; request component details when needed."

    Private Sub New()
    End Sub

    Friend Shared Function Compact(geometry As JsonElement) As Object
        ' A string element is treated as serialized geometry; any other kind of element is
        ' returned as it stands, without compaction.
        If geometry.ValueKind = JsonValueKind.String Then Return Compact(geometry.GetString())
        Return geometry
    End Function

    Friend Shared Function Compact(geometry As String) As Object
        If String.IsNullOrWhiteSpace(geometry) Then Return Nothing
        Dim document As JsonObject
        Try
            document = TryCast(JsonNode.Parse(geometry), JsonObject)
        Catch ex As JsonException
            Return geometry
        End Try
        If document Is Nothing Then Return geometry

        Dim catalog As New JsonObject()
        ' Keys are the exact serialized JSON of a compacted appearance, compared ordinally.
        ' Appearances that differ only in property order or letter case therefore get separate
        ' entries.
        Dim keys As New Dictionary(Of String, String)(StringComparer.Ordinal)

        Visit(document, catalog, keys)
        If catalog.Count > 0 Then
            ' Any appearanceCatalog or appearanceNotice the document already had is replaced.
            document("appearanceCatalog") = catalog
            document("appearanceNotice") = JsonValue.Create(AppearanceNotice)
        End If
        Return document
    End Function

    Private Shared Sub Visit(node As JsonNode, catalog As JsonObject, keys As Dictionary(Of String, String))
        Dim value = TryCast(node, JsonObject)
        If value IsNot Nothing Then
            Dim appearance = TryCast(value("effectiveAppearance"), JsonObject)
            If appearance IsNot Nothing Then
                ' The appearance is swapped for its reference before the loop below. That loop
                ' skips this key, so the reference object itself is never visited.
                value("effectiveAppearance") = Reference(appearance, catalog, keys)
            End If
            For Each item In value.ToArray()
                If item.Key <> "effectiveAppearance" AndAlso item.Value IsNot Nothing Then
                    Visit(item.Value, catalog, keys)
                End If
            Next
            Return
        End If

        Dim array = TryCast(node, JsonArray)
        If array IsNot Nothing Then
            For Each item In array
                If item IsNot Nothing Then Visit(item, catalog, keys)
            Next
        End If
    End Sub

    Private Shared Function Reference(appearance As JsonObject, catalog As JsonObject, keys As Dictionary(Of String, String)) As JsonObject
        Dim compacted As New JsonObject()
        For Each item In appearance
            Select Case item.Key
                ' The per-control notice is dropped, so appearances that differ only in their
                ' notice share one catalog entry.
                Case "notice"
                    Continue For
                Case "properties", "stylePriority"
                    compacted(item.Key) = NameValues(item.Value)
                Case Else
                    ' Values are cloned because a node that already has a parent cannot be added
                    ' to a second object.
                    compacted(item.Key) = item.Value?.DeepClone()
            End Select
        Next

        Dim key = compacted.ToJsonString()
        Dim entry As String = Nothing
        If Not keys.TryGetValue(key, entry) Then
            ' Entry names count up in first-seen order. The first distinct appearance is "a0", and
            ' the third distinct one is "a2".
            entry = "a" & keys.Count.ToString(CultureInfo.InvariantCulture)
            keys.Add(key, entry)
            catalog(entry) = compacted
        End If
        Return New JsonObject From {{"catalogRef", JsonValue.Create(entry)}}
    End Function

    Private Shared Function NameValues(node As JsonNode) As JsonNode
        Dim properties = TryCast(node, JsonArray)
        ' The original list is kept as a clone when it is not an array or when any element is not
        ' an object with a name.
        If properties Is Nothing OrElse properties.Any(Function(item) TryCast(item, JsonObject)?("name") Is Nothing) Then Return node?.DeepClone()

        Dim values As New JsonObject()
        Dim readOnlyNames As New JsonArray()
        For Each item In properties.OfType(Of JsonObject)()
            Dim name = item("name").ToString()
            ' A repeated name cannot fit in one object, so the whole list falls back to a clone of
            ' the original.
            If values.ContainsKey(name) Then Return node.DeepClone()
            values(name) = item("value")?.DeepClone()
            Dim flag = TryCast(item("readOnly"), JsonValue)
            Dim isReadOnly As Boolean
            ' A name counts as read-only only when its readOnly flag reads as a Boolean true. A
            ' missing flag, a false flag or a non-Boolean flag is ignored.
            If flag IsNot Nothing AndAlso flag.TryGetValue(Of Boolean)(isReadOnly) Then
                If isReadOnly Then
                    readOnlyNames.Add(JsonValue.Create(name))
                End If
            End If
        Next
        ' For example, [{name:"Font",value:"Arial",readOnly:true},{name:"Color",value:"Red"}]
        ' becomes {"Font":"Arial","Color":"Red","_readOnly":["Font"]}.
        If readOnlyNames.Count > 0 Then values("_readOnly") = readOnlyNames
        Return values
    End Function
End Class
