Partial Friend NotInheritable Class VdmMcpSchedulerEmailProfiles

    ''' <summary>
    ''' Reads the profiles from the Email folder itself (the session's EmailProfileRoot is
    ''' profiles\Email), the same way Capture reads them from the profiles folder.
    ''' </summary>
    Friend Shared Function CaptureEmailDirectory(emailDirectory As String) As List(Of VdmMcpSchedulerEmailProfile)
        If String.IsNullOrWhiteSpace(emailDirectory) Then Return New List(Of VdmMcpSchedulerEmailProfile)
        Return Capture(IO.Path.GetDirectoryName(emailDirectory.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)))
    End Function

End Class
