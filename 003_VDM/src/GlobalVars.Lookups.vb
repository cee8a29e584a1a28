Partial Module GlobalVars

    ''' <summary>The view's table of that name (Option Compare Text: any case), or Nothing.</summary>
    Public Function ReturnPELLANIATable(ByVal TableName As String, ByVal Report As ViewInfo) As VDMTable
        If Report Is Nothing OrElse Report.ReportTables Is Nothing Then Return Nothing
        For Each Table In Report.ReportTables
            If String.Equals(Table.TableName, TableName, StringComparison.OrdinalIgnoreCase) Then Return Table
        Next
        Return Nothing
    End Function

    ''' <summary>The table's field of that name (any case), or Nothing.</summary>
    Public Function ReturnPELLANIAField(ByVal Table As VDMTable, ByVal FieldName As String) As VDMField
        If Table Is Nothing OrElse Table.Fields Is Nothing Then Return Nothing
        For Each Field In Table.Fields
            If String.Equals(Field.FieldName, FieldName, StringComparison.OrdinalIgnoreCase) Then Return Field
        Next
        Return Nothing
    End Function

End Module
