''' <summary>
''' Describes one SQL projection by its raw alias and expression, each next to a normalized form.
''' </summary>
Friend NotInheritable Class SqlProjectionInfo
    Public Property AliasName As String = ""
    Public Property Expression As String = ""
    Public Property NormalizedAlias As String = ""
    Public Property NormalizedExpression As String = ""
End Class

Friend NotInheritable Class OutputShapeValidationResult
    ''' <summary>
    ''' Starts as "skipped", so a result that no check fills in reports itself as skipped.
    ''' </summary>
    Public Property Outcome As String = "skipped"
    Public Property RequiredCompositeOutputs As List(Of String) = New List(Of String)()
    Public Property ForbiddenOutputAliases As List(Of String) = New List(Of String)()
    Public Property ActualAliases As List(Of String) = New List(Of String)()
    Public Property Issues As List(Of String) = New List(Of String)()
End Class
