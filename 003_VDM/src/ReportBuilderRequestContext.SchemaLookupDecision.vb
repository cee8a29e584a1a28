Partial Friend Class ReportBuilderRequestContext
    ''' <summary>Set once a structured repair has used the turn's schema lookup.</summary>
    Public Property SchemaLookupDecisionApplied As Boolean
End Class
