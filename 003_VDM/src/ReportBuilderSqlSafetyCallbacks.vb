''' <summary>
''' Groups swappable routines as settable delegate properties so callers can supply each check or
''' message builder separately. Most take String input, some with a ReportBuilderRequestContext, and
''' return a String, a count or a ReportBuilderSqlSafetyDecision. Each property starts as Nothing,
''' so invoking one never assigned throws NullReferenceException.
''' </summary>
Friend NotInheritable Class ReportBuilderSqlSafetyCallbacks
    Friend Property ClearPendingQueryClarification As Action(Of ReportBuilderRequestContext)
    Friend Property BuildBlockedSqlPreviewAnswer As Func(Of String, String)
    Friend Property BuildBlockedSqlPreviewExplanation As Func(Of String, String, String)
    Friend Property DescribeUnsafeConstantJoinPredicate As Func(Of String, String)
    Friend Property CountUnsafeConstantJoinPredicates As Func(Of String, Integer)
    Friend Property DetectConflictingDuplicateProjectionAliases As Func(Of String, String)
    Friend Property DetectRetainedOutputAliasLineageChange As Func(Of ReportBuilderRequestContext, String, String)
    Friend Property DetectRequestedMonthGrainDateFieldIssue As Func(Of ReportBuilderRequestContext, String, String)
    Friend Property ResolveGroundedProjectionForRepair As Func(Of ReportBuilderRequestContext, String, String)
    Friend Property EvaluateUnboundedQuery As Func(Of ReportBuilderRequestContext, String, String, ReportBuilderSqlSafetyDecision)
End Class
