''' <summary>
''' A named piece of schema text (a file name and what it holds) that the Report Builder can offer
''' its agent; GetAgentSchemaText is the part that goes into the agent's schema prompt.
''' </summary>
Friend Class SqlSchemaSource

    Friend Sub New(name As String, text As String)
        Me.Name = If(name, "")
        Me.Text = If(text, "")
    End Sub

    Friend ReadOnly Property Name As String

    Friend ReadOnly Property Text As String

    ''' <summary>The whole text, unless a source says otherwise.</summary>
    Friend Overridable Function GetAgentSchemaText() As String
        Return Text
    End Function

End Class
