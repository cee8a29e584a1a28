' Holds two strings, a Value and a QueryValue, with no logic.
Namespace VDM
Public Class VDMDefinedField
    Public Property QueryValue As String
    Public Property Value As String
End Class
End Namespace
