' The disposition BeltalorDisposition_Form edits in its property grid; its Name is the phone number the form checks.
Namespace PELLANIA
    Public Class BeltalorDisposition
        <System.ComponentModel.Description("Phone number, as ###-###-####")>
        Public Property Name As String
    End Class
End Namespace
