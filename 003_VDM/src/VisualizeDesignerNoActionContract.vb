''' <summary>A Visualize Designer reply that answers without changing the dashboard (responseKind answer_only).</summary>
Public Class VisualizeDesignerNoActionContract
    Inherits VisualizeDesignerAssistantContract
End Class
