''' <summary>One named piece of the context a Visualize Designer turn was given.</summary>
Public NotInheritable Class VisualizeDesignerContextBlock
    Public Sub New(name As String, content As String)
        Me.Name = If(name, "")
        Me.Content = If(content, "")
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Content As String
End Class
