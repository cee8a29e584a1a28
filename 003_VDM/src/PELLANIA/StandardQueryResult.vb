' Pairs a message string with a result string, both freely settable.
Namespace PELLANIA
Public Class StandardQueryResult

    Public Property Message As String
    Public Property Result As String

End Class
End Namespace
