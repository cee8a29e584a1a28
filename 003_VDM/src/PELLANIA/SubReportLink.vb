' Holds two strings, SubReport and Report, both Nothing until set.
Namespace PELLANIA
Public Class SubReportLink
    Public Property SubReport As String
    Public Property Report As String
End Class
End Namespace
