' Parses each report's late-bound Version text into a System.Version and returns True when it is
' older than a fixed threshold.
Partial Module CustomView

    Public Function CheckVoVVersion(ByVal Report As Object) As Boolean
        Dim ReportVersion As New Version(Report.Version.ToString)
        If ReportVersion < New Version(9, 1, 1, 0) Then
            Return True
        End If
        Return False
    End Function

    Public Function CheckVersion(ByVal Report As Object) As Boolean
        Dim ReportVersion As New Version(Report.Version.ToString)
        If ReportVersion < New Version(7, 1, 0, 0) Then
            Return True
        End If
        Return False
    End Function

    Public Function CheckVersionForAlias(ByVal Report As Object) As Boolean
        Dim ReportVersion As New Version(Report.Version.ToString)
        If ReportVersion <= New Version(8, 0, 1, 2) Then
            Return True
        End If
        Return False
    End Function

End Module
