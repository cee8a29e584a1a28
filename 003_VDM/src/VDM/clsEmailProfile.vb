' Two plain data holders: mail server, login and addressing settings for email, and a name paired
' with an in-memory stream.
Namespace VDM
Public Class EmailProfile
    Public Property [From] As String
    Public Property SSL As Boolean
    Public Property Recipient As String
    Public Property UserName As String
    Public Property Port As String
    Public Property Password As String
    Public Property MailServer As String
End Class

Public Class AlternateDVG
    Public Property Name As String = ""
    ''' <summary>
    ''' Each instance gets its own new empty stream.
    ''' </summary>
    Public Property MemStream As New IO.MemoryStream
End Class
End Namespace
