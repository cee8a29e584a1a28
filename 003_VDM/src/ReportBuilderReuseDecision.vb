''' <summary>
''' Records whether a stored successful query can be reused as is, the reason code and message, and
''' the provider, version and schema fingerprint it was judged against.
''' </summary>
Friend NotInheritable Class ReportBuilderReuseDecision
    Public Property CanReuseDirectly As Boolean
    Public Property ReasonCode As String = ""
    Public Property Message As String = ""
    Public Property SuccessfulQueryId As String = ""
    Public Property ProviderKind As String = ""
    Public Property ProviderVersion As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property SuccessfulQuery As KnowledgeSuccessfulQuery
End Class
