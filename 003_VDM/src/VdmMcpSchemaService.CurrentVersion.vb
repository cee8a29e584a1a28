Partial Friend NotInheritable Class VdmMcpSchemaService

    ''' <summary>
    ''' The current approval version of an approved profile, or -1 once the profile is no longer
    ''' shared. Unlike RequireApproval it never throws, so a guard can compare versions.
    ''' </summary>
    Friend Function CurrentVersion(connectionId As String) As Long
        SyncLock syncRoot
            If connectionId Is Nothing OrElse Not connections.ContainsKey(connectionId) Then Return -1
            Return approvalVersion
        End SyncLock
    End Function

End Class
