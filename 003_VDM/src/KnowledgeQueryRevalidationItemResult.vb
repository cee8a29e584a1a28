''' <summary>
''' The outcome for one saved query: Disposition is "passed", "quarantined" or "unchanged".
''' </summary>
Public Class KnowledgeQueryRevalidationItemResult
    Public Property QueryId As String = ""
    Public Property DisplayName As String = ""
    Public Property Disposition As String = ""
    Public Property Explanation As String = ""
End Class
