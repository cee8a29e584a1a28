''' <summary>
''' Holds one model answer's text together with its code-interpreter usage flag, status and
''' container id.
''' </summary>
Friend NotInheritable Class BackendAIInMemoryTextResult
    Public Property Text As String = ""
    Public Property CodeInterpreterUsed As Boolean
    Public Property CodeInterpreterStatus As String = ""
    Public Property CodeInterpreterContainerId As String = ""
End Class
