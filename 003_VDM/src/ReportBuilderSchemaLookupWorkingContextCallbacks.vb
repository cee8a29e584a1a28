''' <summary>
''' Groups three settable delegates that receive a ReportBuilderRequestContext; each stays Nothing
''' until a caller assigns it.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaLookupWorkingContextCallbacks
    Friend Property EnsureWorkingContext As Action(Of ReportBuilderRequestContext)
    Friend Property PersistWorkingContext As Action(Of ReportBuilderRequestContext)
    Friend Property LogWorkingContextUpdated As Action(Of ReportBuilderRequestContext, String)
End Class
