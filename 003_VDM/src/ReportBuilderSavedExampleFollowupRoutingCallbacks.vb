''' <summary>
''' Holds delegates used to route saved-example follow-ups: checking selection context, resolving
''' SQL to modify, and normalizing search text.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleFollowupRoutingCallbacks
    Friend Property HasActiveSavedExampleSelectionContext As Func(Of ReportBuilderRequestContext, Boolean)
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property NormalizeSearchText As Func(Of String, String)
End Class
