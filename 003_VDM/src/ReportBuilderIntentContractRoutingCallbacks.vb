''' <summary>
''' Holds routing behaviour as delegates assigned by whoever builds this object. Every property
''' starts as Nothing, and this class does not check that any delegate has been assigned before it
''' is called.
''' </summary>
Friend NotInheritable Class ReportBuilderIntentContractRoutingCallbacks

    ''' <summary>
    ''' Unlike most members below, this one takes a plain string with the payload rather than a
    ''' ReportBuilderRequestContext, and returns a string.
    ''' </summary>
    Friend Property NormalizeStateAction As Func(Of String, IntentAgentPayload, String)
    ''' <summary>
    ''' Needs only the request context, with no payload, and returns the SQL as a String.
    ''' </summary>
    Friend Property ResolvePendingUnboundedRunSql As Func(Of ReportBuilderRequestContext, String)
    ''' <summary>
    ''' This and the next three are Actions that return nothing, so any effect they have must come
    ''' through side effects, such as changes to the context or payload they receive.
    ''' </summary>
    Friend Property ApplyPendingUnboundedRunFullDecision As Action(Of ReportBuilderRequestContext, IntentAgentPayload)
    Friend Property ApplyPendingUnboundedAddFiltersDecision As Action(Of ReportBuilderRequestContext, IntentAgentPayload)
    Friend Property NormalizePendingUnboundedRouting As Action(Of ReportBuilderRequestContext, IntentAgentPayload)
    Friend Property NormalizePendingQueryClarificationRouting As Action(Of ReportBuilderRequestContext, IntentAgentPayload)
    ''' <summary>
    ''' The only Boolean member that takes the context alone, without a payload.
    ''' </summary>
    Friend Property HasActiveSavedExampleSelectionContext As Func(Of ReportBuilderRequestContext, Boolean)
    ''' <summary>
    ''' This and the next six share one signature, context plus payload returning Boolean; this
    ''' class sets no order in which they run.
    ''' </summary>
    Friend Property NormalizeSavedExampleNumberReferenceRouting As Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
    Friend Property NormalizeSavedExampleCollectiveFilterRouting As Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
    Friend Property NormalizeSchemaFieldAddRouting As Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
    Friend Property NormalizeLatestTurnFilterRouting As Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
    Friend Property NormalizeCorrectedSchemaObjectRouting As Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
    Friend Property NormalizeSchemaResultSetRefinementRouting As Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
    Friend Property NormalizeTableFieldSchemaQuestionRouting As Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
    Friend Property ClearPendingAssistantOffer As Action(Of ReportBuilderRequestContext)
    ''' <summary>
    ''' Maps two strings to one; the meaning of each argument is set only by the assigned delegate.
    ''' </summary>
    Friend Property NormalizeSummary As Func(Of String, String, String)

End Class
