Imports DevExpress.DashboardCommon

''' <summary>
''' Resolves field references written in a Visualize Designer filter ([Field] or Field) to the
''' data items of the dashboard item, and writes them as the bracketed UniqueId the dashboard
''' filter engine reads.
''' </summary>
Friend NotInheritable Class VisualizeDesignerDimensionReferenceParser
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The first data item whose UniqueId, DataMember or Name is the given name, ignoring case;
    ''' Nothing when none is.
    ''' </summary>
    Friend Shared Function FindByDataMemberOrName(fields As IEnumerable(Of DataItem), name As String) As DataItem
        Dim wanted = If(name, "").Trim()
        If fields Is Nothing OrElse wanted.Length = 0 Then Return Nothing
        Return If(fields.FirstOrDefault(Function(field) String.Equals(field.UniqueId, wanted, StringComparison.OrdinalIgnoreCase)),
               If(fields.FirstOrDefault(Function(field) String.Equals(field.DataMember, wanted, StringComparison.OrdinalIgnoreCase)),
                  fields.FirstOrDefault(Function(field) String.Equals(field.Name, wanted, StringComparison.OrdinalIgnoreCase))))
    End Function

    ''' <summary>
    ''' Returns "[UniqueId]" for the referenced item. A reference with brackets has them removed
    ''' first. Dimensions met are added to dateFields (the caller checks their grouping). A
    ''' reference that names no item is returned as written.
    ''' </summary>
    Friend Shared Function ResolveAndQuoteReference(reference As String, find As Func(Of String, DataItem), Optional bracketed As Boolean = False, Optional dateFields As List(Of DataItem) = Nothing) As String
        Dim name = If(reference, "").Trim()
        If bracketed AndAlso name.StartsWith("[", StringComparison.Ordinal) AndAlso name.EndsWith("]", StringComparison.Ordinal) Then name = name.Substring(1, name.Length - 2).Trim()
        Dim item = find(name)
        If item Is Nothing Then Return If(bracketed, reference, "[" & name & "]")
        If dateFields IsNot Nothing AndAlso TypeOf item Is Dimension AndAlso Not dateFields.Contains(item) Then dateFields.Add(item)
        Return "[" & item.UniqueId & "]"
    End Function
End Class
