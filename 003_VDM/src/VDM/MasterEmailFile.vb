' Holds the recipients, subject, body and export list for one job's email; ExportList starts as
' Nothing.
Namespace VDM
Public Class MasterEmailFile
    Public AsJobName As String
    Public Email As String = ""
    Public EmailTo As String = ""
    Public EmailCC As String = ""
    Public EmailSubject As String = ""
    Public EmailBody As String = ""
    Public Property ExportList As List(Of String)
End Class
End Namespace
