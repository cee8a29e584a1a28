''' <summary>A Visualize Designer reply that asks the user to clarify the request before anything is changed.</summary>
Public Class VisualizeDesignerClarificationContract
    Inherits VisualizeDesignerAssistantContract
End Class
