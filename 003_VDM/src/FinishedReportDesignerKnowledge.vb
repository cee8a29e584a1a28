' Turns a connection's saved finished-report examples into headed JSON text blocks. Examples loads
' and filters the knowledge profile. Inventory summarizes that list, and Expand returns full
' entries for chosen ids. Both read each example's report XML through CalculationCatalog, and
' Expand also uses DesignPatterns. Under Option Compare Text, the "=" string comparisons in this
' file ignore letter case.
Option Compare Text

Imports System.Xml
Imports System.Text.Json
Imports System.Collections.Generic

''' <summary>Saved presentation references from a connection's editable knowledge.</summary>
Friend NotInheritable Class FinishedReportDesignerKnowledge
    ''' <summary>
    ''' Returns an empty list without opening the store when either the connection name or the
    ''' knowledge directory is blank. Otherwise it keeps only examples that have report XML or a
    ''' description.
    ''' </summary>
    Private Shared Function Examples(ByVal connectionName As String) As List(Of KnowledgeExampleReport)
        If String.IsNullOrWhiteSpace(connectionName) OrElse String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.KnowledgeDirectory) Then Return New List(Of KnowledgeExampleReport)
        Return New ConnectionKnowledgeStore(connectionName).LoadProfile().ExampleReports.Where(Function(example) Not String.IsNullOrWhiteSpace(example.FinishedReportXml) OrElse Not String.IsNullOrWhiteSpace(example.FinishedReportDescription)).ToList()
    End Function

    Friend Shared Function Inventory(ByVal connectionName As String) As String
        Dim savedExamples As List(Of KnowledgeExampleReport)
        ' Profile loading failures are reported inside the returned text instead of being thrown.
        ' Expand has no such catch.
        Try
            savedExamples = Examples(connectionName)
        Catch ex As Exception
            Return "# Saved Finished Report Examples Unavailable" & vbCrLf & JsonSerializer.Serialize(New With {.Message = ex.Message, .Guidance = "Continue from the live report and supplied references; do not invent saved examples."})
        End Try
        ' Count covers every filtered example, but only the first 100 are listed. For example, 150
        ' saved examples give Count 150 and 100 entries. Each entry shows at most twelve of the
        ' catalog's up to 100 calculations.
        Return "# Available Saved Finished Report Examples" & vbCrLf & JsonSerializer.Serialize(New With {connectionName, .Count = savedExamples.Count, .Examples = savedExamples.Take(100).Select(Function(example) New With {example.Id, example.Name, example.FinishedReportDescription, .HasFinishedReportXml = Not String.IsNullOrWhiteSpace(example.FinishedReportXml), .Calculations = CalculationCatalog(example.FinishedReportXml).Take(12).ToArray()}).ToArray(), .Guidance = "These are references from the current profile's saved knowledge, not independent proof of business approval. The model selects relevant examples by exact id and confirms uncertain business mappings with the user; their SQL, fields, parameters, filters, and business rules do not replace the current query. At most 100 example summaries and twelve calculation previews per example are listed; retrieve selected examples for their fuller catalog."}, FinishedReportDesignerBridgitRegistry.JsonOptions)
    End Function

    Friend Shared Function Expand(ByVal connectionName As String, ByVal exampleIds As IEnumerable(Of String)) As String
        ' Duplicates are removed ordinally, yet the lookup below ignores case. So "R1" and "r1"
        ' both survive here and both select the same example, which then appears twice in the
        ' output.
        Dim selectedIds = exampleIds.Distinct(StringComparer.Ordinal).ToArray()
        Dim savedExamples = Examples(connectionName)
        Dim selected As New List(Of Object)
        For Each id In selectedIds
            Dim example = savedExamples.FirstOrDefault(Function(item) item.Id = id)
            ' One unknown id aborts the whole call, so no partial selection is returned.
            If example Is Nothing Then Throw New InvalidOperationException("A requested saved report example is unavailable in the current connection. Use an exact id from the example inventory.")
            selected.Add(New With {example.Id, example.Name, example.FinishedReportDescription, .Calculations = CalculationCatalog(example.FinishedReportXml), .DesignPatterns = DesignPatterns(example.FinishedReportXml), example.FinishedReportXml, .Guidance = "Saved examples belong to the active connection's editable knowledge. The model must map every formula dependency to the live schema and existing report parameters and preserve its documented scope, null handling and denominator. Present uncertain business mappings to the user. Native validation checks referenced fields before applying. Example SQL, data sources and arbitrary script source are never executed or copied by this workflow."})
        Next
        Return "# Selected Saved Report Presentation References" & vbCrLf & JsonSerializer.Serialize(selected, FinishedReportDesignerBridgitRegistry.JsonOptions)
    End Function

    Private Shared Function CalculationCatalog(ByVal xml As String) As Object()
        If String.IsNullOrWhiteSpace(xml) Then Return Array.Empty(Of Object)()
        Try
            ' Matches any element nested at any depth under a CalculatedFields element, provided
            ' it carries an Expression attribute. CStr of a missing attribute gives Nothing for
            ' that property.
            Return XDocument.Parse(xml).Descendants().Where(Function(node) node.Ancestors().Any(Function(parent) parent.Name.LocalName = "CalculatedFields") AndAlso node.Attribute("Expression") IsNot Nothing).Select(Function(node) CObj(New With {.Name = CStr(node.Attribute("Name")), .Expression = CStr(node.Attribute("Expression")), .DataMember = CStr(node.Attribute("DataMember")), .FieldType = CStr(node.Attribute("FieldType"))})).Take(100).ToArray()
        Catch
            ' A parse failure yields a single notice entry, so Inventory's twelve-item preview
            ' shows just that notice.
            Return New Object() {New With {.Notice = "This example's calculation catalog could not be read; retrieve the selected example or use live references."}}
        End Try
    End Function

    Private Shared Function DesignPatterns(ByVal xml As String) As Object()
        If String.IsNullOrWhiteSpace(xml) Then Return Array.Empty(Of Object)()
        Try
            ' Selects elements that have an Expression, TextFormatString or Font attribute, or
            ' that are named Summary. Parent is the parent element's Name attribute. Properties
            ' keeps every other attribute by local name, minus DataSource, Ref and ObjectType. If
            ' two attributes share a local name, ToDictionary throws.
            Return XDocument.Parse(xml).Descendants().Where(Function(node) node.Attribute("Expression") IsNot Nothing OrElse node.Attribute("TextFormatString") IsNot Nothing OrElse node.Attribute("Font") IsNot Nothing OrElse node.Name.LocalName = "Summary").Select(Function(node) CObj(New With {.Kind = node.Name.LocalName, .Parent = CStr(node.Parent?.Attribute("Name")), .Properties = node.Attributes().Where(Function(attribute) Not {"DataSource", "Ref", "ObjectType"}.Contains(attribute.Name.LocalName)).ToDictionary(Function(attribute) attribute.Name.LocalName, Function(attribute) attribute.Value)})).Take(300).ToArray()
        Catch
            ' Unlike the calculation catalog, any failure here gives an empty list with no notice.
            Return Array.Empty(Of Object)()
        End Try
    End Function
End Class
