''' <summary>
''' A Visualize Designer reply asking for more context (responseKind request_context): the
''' capabilities and flags it names, and why.
''' </summary>
Public Class VisualizeDesignerCapabilityRequestContract
    Inherits VisualizeDesignerAssistantContract

    ''' <summary>The stand-down reason, else its code.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property reason As String
        Get
            Return If(String.IsNullOrWhiteSpace(standDownReason), If(standDownReasonCode, ""), standDownReason)
        End Get
    End Property
End Class
