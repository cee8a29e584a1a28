' Serializable holder for a user name and password as plain strings.
Namespace VDM
<Serializable()> Public Class WROpenParameter

    Public Property UserName As String
    Public Property Password As String

End Class
End Namespace
