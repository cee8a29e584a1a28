Option Compare Text

Partial Friend NotInheritable Class VdmMcpRuntimeConfiguration

    ''' <summary>
    ''' Publishes refreshed non-secret email-profile metadata to this session.
    ''' </summary>
    Friend Sub ApplySchedulerEmailProfiles(profiles As List(Of VdmMcpSchedulerEmailProfile))
        SyncLock SchedulerEmailProfiles
            SchedulerEmailProfiles.Clear()
            If profiles IsNot Nothing Then SchedulerEmailProfiles.AddRange(profiles)
            EmailProfilesRefreshedUtc = DateTime.UtcNow
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs a change to the email-profile files, then reads the profiles' metadata again so the
    ''' session sees the change.
    ''' </summary>
    Friend Sub ApplyEmailProfilesAfterMutation(commit As Action)
        commit()
        ApplySchedulerEmailProfiles(VdmMcpSchedulerEmailProfiles.CaptureEmailDirectory(EmailProfileRoot))
    End Sub

    ''' <summary>
    ''' Commit guard of the saved-calendar tools: an appointment change can name email profiles,
    ''' so the profiles are read again after it.
    ''' </summary>
    Friend Sub ApplyEmailProfileMutation(commit As Action)
        ApplyEmailProfilesAfterMutation(commit)
    End Sub

    ''' <summary>
    ''' Checks one query of a saved view that a job or subscription runs (with its parameters
    ''' bound to NULL) with the read-only policy of the profile's own provider.
    ''' </summary>
    Friend Sub ApplySubscriptionEmailProfileChange(profile As String, sql As String)
        Dim factory As Func(Of Data.Common.DbConnection) = Nothing
        If Not ConnectionFactories.TryGetValue(profile, factory) Then _
            Throw New ModelContextProtocol.McpException("No independent provider is configured for " & profile)
        Using independent = factory()
            VdmMcpSqlPolicy.Validate(independent.GetType(), sql, VdmMcpAccessLevel.ReadOnlyQueries)
        End Using
    End Sub

End Class
