''' <summary>Finds the parts of a Visualize Designer prompt the host put there.</summary>
Friend NotInheritable Class VisualizeDesignerPromptEnvelope
    Public Const ContextHeader As String = "# Live Visualize Designer Context"

    Private Sub New()
    End Sub

    ''' <summary>The system message holding the live designer context; Nothing when there is none.</summary>
    Public Shared Function FindContextMessage(messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage)) As Microsoft.Extensions.AI.ChatMessage
        Return If(messages, Enumerable.Empty(Of Microsoft.Extensions.AI.ChatMessage)()).FirstOrDefault(
            Function(message) message IsNot Nothing AndAlso message.Role = Microsoft.Extensions.AI.ChatRole.System AndAlso
                If(message.Text, "").StartsWith(ContextHeader, StringComparison.Ordinal))
    End Function
End Class
