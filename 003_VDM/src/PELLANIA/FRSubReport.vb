' Pairs a Name with an untyped ArrayList that starts empty, not Nothing.
Namespace PELLANIA
Public Class FRSubReport
    Public Property Name As String
    Public Property Report As New System.Collections.ArrayList
End Class
End Namespace
