''' <summary>
''' Pairs one parameter name with its string values, both starting empty rather than null.
''' </summary>
Friend NotInheritable Class VdmParameterValuePayload

    Public Property parameterName As String = ""

    Public Property values As List(Of String) = New List(Of String)

End Class
