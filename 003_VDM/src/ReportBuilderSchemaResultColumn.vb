Partial Public Class ReportBuilderSchemaResultColumn
    ''' <summary>
    ''' A resolved mapping names this column when table key and column name agree, ignoring case
    ''' and padding.
    ''' </summary>
    Public Function Matches(mapping As ReportBuilderResolvedSchemaMapping) As Boolean
        If mapping Is Nothing Then Return False
        Return String.Equals(If(TableKey, "").Trim(), If(mapping.TableKey, "").Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(ColumnName, "").Trim(), If(mapping.ColumnName, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function
End Class
