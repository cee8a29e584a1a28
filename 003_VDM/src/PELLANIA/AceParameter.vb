' Holds one name and one value, both plain settable strings.
Namespace PELLANIA
Public Class AceParameter
    Public Property name As String
    Public Property value As String
End Class
End Namespace
