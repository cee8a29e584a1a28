''' <summary>What a Visualize Designer contract is checked against: the chat, the request, the planned revision and how complete the context was.</summary>
Friend NotInheritable Class VisualizeDesignerValidationContext
    Public Property ChatId As String = ""
    Public Property UserRequest As String = ""
    Public Property PlannedRevision As String = ""
    ''' <summary>False once context broadening is exhausted without the complete selection.</summary>
    Public Property ContextComplete As Boolean
    Public Property ContextExpansionCount As Integer
    Public Property HasContextSnapshot As Boolean

    Public Shared Function Create(chatId As String, userRequest As String, plannedRevision As String, contextComplete As Boolean, contextExpansionCount As Integer, hasContextSnapshot As Boolean) As VisualizeDesignerValidationContext
        Return New VisualizeDesignerValidationContext With {
            .ChatId = If(chatId, ""), .UserRequest = If(userRequest, ""), .PlannedRevision = If(plannedRevision, ""),
            .ContextComplete = contextComplete, .ContextExpansionCount = contextExpansionCount, .HasContextSnapshot = hasContextSnapshot}
    End Function
End Class
