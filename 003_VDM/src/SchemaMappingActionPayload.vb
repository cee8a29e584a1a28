''' <summary>
''' One mapping change from sourceLabel to targetLabel. Every field defaults to empty, never
''' Nothing.
''' </summary>
Friend NotInheritable Class SchemaMappingActionPayload

    ' The first MVP payload supports one mapping action per prompt.
    Public Property action As String = ""

    Public Property sourceLabel As String = ""

    Public Property targetLabel As String = ""

    Public Property targetTableKey As String = ""

    ' Optional for replace_relationship: empty means use representative or first column.
    Public Property targetColumnName As String = ""

    Public Property reason As String = ""

End Class
