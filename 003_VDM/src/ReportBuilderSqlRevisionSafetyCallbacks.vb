''' <summary>
''' Callbacks used by the standalone ReportBuilderSqlRevisionSafety helper.
''' </summary>
Friend NotInheritable Class ReportBuilderSqlRevisionSafetyCallbacks
    ''' <summary>
    ''' Each property holds a delegate that callers assign; none is set here, so an unassigned
    ''' property stays Nothing, and invoking it throws a NullReferenceException.
    ''' </summary>
    Friend Property ResolveApprovedUnboundedSql As Func(Of ReportBuilderRequestContext, String)
    Friend Property LooksLikeReadOnlySql As Func(Of String, Boolean)
    Friend Property ExtractTopLevelFromAndTail As Func(Of String, String)
    ''' <summary>
    ''' The Func type lists the return type last, so this takes two strings and an Integer and
    ''' returns an Integer.
    ''' </summary>
    Friend Property FindTopLevelKeyword As Func(Of String, String, Integer, Integer)
    Friend Property ExtractTopLevelSelectClause As Func(Of String, String)
    Friend Property ExtractSqlProjections As Func(Of String, List(Of SqlProjectionInfo))
    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    ''' <summary>
    ''' Takes the request context plus a string and returns a Boolean.
    ''' </summary>
    Friend Property IsSuppliedParameterValueRevision As Func(Of ReportBuilderRequestContext, String, Boolean)
    Friend Property NormalizeSqlProjectionText As Func(Of String, String)
    Friend Property ExtractKnowledgeFieldTokens As Func(Of String, HashSet(Of String))
End Class
