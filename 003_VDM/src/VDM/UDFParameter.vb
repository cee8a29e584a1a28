' Plain settable properties for one defined field, with its value, user, query identifier and an
' enabled flag that defaults to False.
Namespace VDM
Public Class UDFParameter

    Public Property definedFieldName As String
    Public Property definedFieldValue As String
    Public Property definedFieldDesc As String
    Public Property user As String
    Public Property value As String
    Public Property queryIdentifier As String
    Public Property enabled As Boolean


End Class
End Namespace
