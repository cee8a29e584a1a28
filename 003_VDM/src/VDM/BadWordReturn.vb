' Pairs a Detected flag with a string Value as one return result.
Namespace VDM
Public Class BadWordReturn
    Public Property Detected As Boolean
    Public Property Value As String

End Class
End Namespace
