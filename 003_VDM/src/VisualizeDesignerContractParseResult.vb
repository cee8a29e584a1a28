''' <summary>A Visualize Designer reply read as its contract, and whether the JSON had to be taken out of other text.</summary>
Public NotInheritable Class VisualizeDesignerContractParseResult
    Public Sub New(contract As VisualizeDesignerAssistantContract, normalized As Boolean)
        Me.Contract = contract
        Me.Normalized = normalized
    End Sub

    Public ReadOnly Property Contract As VisualizeDesignerAssistantContract
    Public ReadOnly Property Normalized As Boolean
End Class
