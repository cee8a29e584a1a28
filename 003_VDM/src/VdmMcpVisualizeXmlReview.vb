' Compares a requested dashboard XML string with the XML that was actually produced, and reports
' what the request asked for but the result dropped or changed. Compare parses both strings and
' then walks the requested tree recursively. Each requested child is paired with an unused actual
' child of the same name, and each difference is recorded with a path-like location. Only the
' requested side drives the walk, so extra attributes or elements in the actual XML are never
' reported. The output is capped at 200 diagnostics plus one truncation notice.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq

Friend NotInheritable Class VdmMcpVisualizeXmlReview
    Friend Shared Function Compare(ByVal requested As String, ByVal actual As String) As List(Of VdmMcpVisualizeXmlDiagnostic)
        Dim result As New List(Of VdmMcpVisualizeXmlDiagnostic)()
        ' Root element names are not compared, and every path starts at "/Dashboard". Malformed
        ' input makes Read throw, so no list is returned.
        CompareElement(Read(requested).Root, Read(actual).Root, "/Dashboard", result)
        ' For example, 250 differences keep the first 200 in walk order and add one notice quoting
        ' 250, giving 201 entries.
        If result.Count > 200 Then
            Dim total As Integer = result.Count
            result = result.Take(200).ToList()
            result.Add(New VdmMcpVisualizeXmlDiagnostic() With {.code = "diagnostics_truncated", .path = "/Dashboard", .message = "Showing the first 200 of " & total.ToString(CultureInfo.InvariantCulture) & " XML differences. Remaining differences are unreviewed; simplify the design and inspect returned XML."})
        End If
        Return result
    End Function

    Private Shared Function Read(ByVal xml As String) As XDocument
        Dim reader As New StringReader(xml)
        ' DTDs are rejected, no external resolver is used, and input longer than 48000 characters
        ' fails to load.
        Dim settings As New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing, .MaxCharactersInDocument = 48000L}
        Using documentReader As XmlReader = XmlReader.Create(reader, settings)
            Return XDocument.Load(documentReader)
        End Using
    End Function

    Private Shared Sub CompareElement(ByVal requested As XElement, ByVal actual As XElement, ByVal path As String, ByVal result As List(Of VdmMcpVisualizeXmlDiagnostic))
        For Each attribute In requested.Attributes()
            Dim actualAttribute = actual.Attribute(attribute.Name)
            If actualAttribute Is Nothing Then
                result.Add(New VdmMcpVisualizeXmlDiagnostic() With {.code = "omitted_attribute", .path = path & "/@" & attribute.Name.LocalName, .message = "The SDK did not serialize this explicit attribute. It may be an omitted native default or an unsupported/misplaced setting; review its native meaning before saving."})
            ElseIf Not String.Equals(attribute.Value, actualAttribute.Value, StringComparison.Ordinal) Then
                result.Add(New VdmMcpVisualizeXmlDiagnostic() With {.code = "normalized_attribute", .path = path & "/@" & attribute.Name.LocalName, .message = "The SDK changed this explicit attribute value. Inspect returned dashboard_xml and rendered evidence against the requested setting."})
            End If
        Next

        ' Text is only compared on leaf elements, because a parent's Value concatenates all of its
        ' descendants' text and would repeat their differences.
        If Not requested.HasElements AndAlso Not String.Equals(requested.Value, actual.Value, StringComparison.Ordinal) Then
            result.Add(New VdmMcpVisualizeXmlDiagnostic() With {.code = "normalized_text", .path = path, .message = "The SDK changed this element's text. Inspect returned dashboard_xml before saving."})
        End If

        ' The set is local to this call, so an actual sibling can pair with at most one requested
        ' sibling.
        Dim matched As New HashSet(Of XElement)()
        For Each requestedChild In requested.Elements()
            Dim candidates = actual.Elements(requestedChild.Name).Where(Function(item) Not matched.Contains(item)).ToArray()
            ' The first of ComponentName, DefaultId and Name that is present becomes the identity.
            ' Without one, the first unused same-name candidate in document order is taken.
            Dim identityAttribute = {"ComponentName", "DefaultId", "Name"}.Select(Function(name) requestedChild.Attribute(name)).FirstOrDefault(Function(value) value IsNot Nothing)
            Dim actualChild = If(identityAttribute Is Nothing, candidates.FirstOrDefault(), candidates.FirstOrDefault(Function(item) String.Equals(CStr(item.Attribute(identityAttribute.Name)), identityAttribute.Value, StringComparison.Ordinal)))
            ' The position counts earlier requested siblings of the same name, so a third Item is
            ' written as Item[3] even if its match sits elsewhere.
            Dim position = requestedChild.ElementsBeforeSelf(requestedChild.Name).Count() + 1
            Dim childPath = path & "/" & requestedChild.Name.LocalName & "[" & position.ToString(CultureInfo.InvariantCulture) & "]"
            If actualChild Is Nothing Then
                result.Add(New VdmMcpVisualizeXmlDiagnostic() With {.code = "omitted_element", .path = childPath, .message = "The SDK did not serialize this requested element. It may be an empty/default object or an unsupported/misplaced setting; review the normalized XML before saving."})
                ' Skipping recursion keeps a missing subtree down to a single diagnostic.
                Continue For
            End If
            matched.Add(actualChild)
            CompareElement(requestedChild, actualChild, childPath, result)
        Next
    End Sub
End Class

Friend NotInheritable Class VdmMcpVisualizeXmlDiagnostic
    Public Property code As String
    Public Property path As String
    Public Property message As String
End Class
