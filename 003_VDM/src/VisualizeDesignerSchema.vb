' Builds the structured-output format for the Visualize Designer chat response from the
' VisualizeDesignerAssistantContract type. CreateFormat generates a JSON schema for that type and
' copies it with each $ref replaced by the definition it points to. It then wraps the copy in a
' new ChatResponseFormat. InlineReferences walks the tree recursively, and ResolveReference
' follows a JSON Pointer fragment from the schema root. Both throw InvalidOperationException on
' references they cannot handle.
Imports System.Globalization
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Microsoft.Extensions.AI

Friend NotInheritable Class VisualizeDesignerSchema
    ' Inline same-document definitions so the response schema carries no references.
    Friend Shared Function CreateFormat() As ChatResponseFormat
        Dim rawSchema = ChatResponseFormat.ForJsonSchema(
            GetType(VisualizeDesignerAssistantContract),
            Nothing,
            "visualize_designer_response",
            "Structured Visualize Designer dashboard result").Schema.Value
        ' Parsed into a JsonNode tree, which also serves as the root that every #/ pointer is
        ' resolved against.
        Dim schemaNode = JsonNode.Parse(rawSchema.GetRawText()).AsObject()
        Dim inlinedSchema = InlineReferences(
            schemaNode,
            schemaNode,
            New HashSet(Of String)(StringComparer.Ordinal))

        Return ChatResponseFormat.ForJsonSchema(
            JsonSerializer.SerializeToElement(inlinedSchema),
            "visualize_designer_response",
            "Structured Visualize Designer dashboard result")
    End Function

    ''' <summary>
    ''' Returns a deep copy of node and leaves the source tree untouched; activeReferences holds the
    ''' references being expanded along the current path.
    ''' </summary>
    Private Shared Function InlineReferences(node As JsonNode, root As JsonObject, activeReferences As HashSet(Of String)) As JsonNode
        Dim sourceObject = TryCast(node, JsonObject)
        If sourceObject IsNot Nothing Then
            Dim referenceNode As JsonNode = Nothing
            If sourceObject.TryGetPropertyValue("$ref", referenceNode) Then
                Dim reference = referenceNode.GetValue(Of String)()
                ' A $ref with sibling keywords is rejected, since replacing the whole object would
                ' silently drop them.
                If sourceObject.Count <> 1 Then
                    Throw New InvalidOperationException("Unexpected Visualize schema reference constraints.")
                End If
                ' A reference already being expanded higher up would recurse forever. A reference
                ' reused in separate branches is still allowed because Finally removes it once its
                ' expansion ends.
                If Not activeReferences.Add(reference) Then
                    Throw New InvalidOperationException("The Visualize schema is unexpectedly recursive.")
                End If
                Try
                    Return InlineReferences(ResolveReference(root, reference), root, activeReferences)
                Finally
                    activeReferences.Remove(reference)
                End Try
            End If

            Dim inlinedObject As New JsonObject()
            For Each entry In sourceObject
                inlinedObject(entry.Key) = InlineReferences(entry.Value, root, activeReferences)
            Next
            Return inlinedObject
        End If

        Dim sourceArray = TryCast(node, JsonArray)
        If sourceArray IsNot Nothing Then
            Dim inlinedArray As New JsonArray()
            Dim items = sourceArray.Select(Function(item) InlineReferences(item, root, activeReferences)).ToArray()
            For Each item In items
                inlinedArray.Add(item)
            Next
            Return inlinedArray
        End If

        ' Leaf values are deep-cloned so the result shares no nodes with the source; a null node
        ' stays Nothing.
        Return node?.DeepClone()
    End Function

    Private Shared Function ResolveReference(root As JsonObject, pointer As String) As JsonNode
        If Not pointer.StartsWith("#/", StringComparison.Ordinal) Then
            Throw New InvalidOperationException("Unsupported Visualize schema reference: " & pointer)
        End If

        Dim current As JsonNode = root
        ' Example: #/$defs/Item/properties/a~1b walks $defs, Item, properties, then the key a/b.
        For Each encodedSegment In pointer.Substring(2).Split("/"c)
            ' Decoding ~1 before ~0 makes ~01 become ~1 rather than /.
            Dim segment = encodedSegment.Replace("~1", "/").Replace("~0", "~")
            Dim currentObject = TryCast(current, JsonObject)
            If currentObject IsNot Nothing Then
                ' A missing key gives Nothing. A following segment then fails as invalid, or the
                ' check after the loop reports it as missing.
                current = currentObject(segment)
            Else
                Dim currentArray = TryCast(current, JsonArray)
                Dim index As Integer
                ' NumberStyles.None rejects signs and whitespace, so only plain digits within
                ' range can index an array.
                If currentArray Is Nothing OrElse
                        Not Integer.TryParse(segment, NumberStyles.None, CultureInfo.InvariantCulture, index) OrElse
                        index < 0 OrElse index >= currentArray.Count Then
                    Throw New InvalidOperationException("Invalid Visualize schema reference: " & pointer)
                Else
                    current = currentArray(index)
                End If
            End If
        Next

        If current Is Nothing Then
            Throw New InvalidOperationException("Missing Visualize schema reference: " & pointer)
        End If

        Return current
    End Function
End Class
