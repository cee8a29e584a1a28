Partial Friend NotInheritable Class SqlBuilderAgentPayload
    ''' <summary>The user-facing answer that goes with the SQL.</summary>
    Public Property answer As String = ""
End Class
