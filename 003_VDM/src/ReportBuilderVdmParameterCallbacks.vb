''' <summary>
''' Holds three caller-supplied delegates for parameter handling: a bypass test, a read-only SQL
''' test and a lookup of existing conversation SQL.
''' </summary>
Friend NotInheritable Class ReportBuilderVdmParameterCallbacks

    Friend Property ShouldBypassParameterizedValueRequest As Func(Of ReportBuilderRequestContext, String, Boolean)
    Friend Property LooksLikeReadOnlySql As Func(Of String, Boolean)
    Friend Property ResolveExistingConversationSql As Func(Of ReportBuilderRequestContext, String)

End Class
