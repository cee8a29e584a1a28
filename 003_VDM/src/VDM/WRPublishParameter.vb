' Serializable holder pairing a view name with its view info text.
Namespace VDM
<Serializable()> Public Class WRPublishParameter

    Public Property ViewName As String
    Public Property ViewInfo As String

End Class
End Namespace
