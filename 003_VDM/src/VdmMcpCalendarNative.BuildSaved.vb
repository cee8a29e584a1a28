Imports DevExpress.XtraScheduler

Partial Friend NotInheritable Class VdmMcpCalendarNative

    ''' <summary>
    ''' Builds an already saved appointment again from its definition, with every rule of Build
    ''' except the future-start rule: a saved series may have started in the past. Used to
    ''' compare the recurrence a patch would generate with the saved one.
    ''' </summary>
    Friend Shared Function BuildSaved(storage As SchedulerDataStorage, draft As VdmMcpCalendarDraft, jobs As String()) As Appointment
        Return Build(storage, draft, jobs, True)
    End Function

End Class
