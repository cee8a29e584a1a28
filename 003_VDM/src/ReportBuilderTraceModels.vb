''' <summary>
''' Strings default to "" and lists to a new empty list for each instance, so an unset field reads
''' as empty rather than Nothing.
''' </summary>
Public NotInheritable Class ReportBuilderKnowledgeSearchTrace

    Public Property Lane As String = ""

    Public Property SearchText As String = ""

    Public Property RequiredConcepts As New List(Of String)

    Public Property Purpose As String = ""

End Class

Public NotInheritable Class ReportBuilderOpenedReportEvidenceRequestTrace

    Public Property Section As String = ""

    Public Property ExactReferences As New List(Of String)

    Public Property Purpose As String = ""

End Class

''' <summary>
''' One retrieval plan holds knowledge searches and exact-reference requests into the opened report,
''' with the reason or failure behind them.
''' </summary>
Public NotInheritable Class ReportBuilderKnowledgeRetrievalPlanTrace

    Public Property DecisionSource As String = ""

    Public Property SchemaRole As String = ""

    Public Property Reason As String = ""

    Public Property FailureReason As String = ""

    Public Property Searches As New List(Of ReportBuilderKnowledgeSearchTrace)

    Public Property OpenedReportEvidenceRequests As New List(Of ReportBuilderOpenedReportEvidenceRequestTrace)

End Class

Public NotInheritable Class ReportBuilderKnowledgeCoordinationTrace

    ''' <summary>
    ''' Runtime or explicit user/model decision supplying the coordination.
    ''' User-selected knowledge defines the source; model discretion may only
    ''' follow within that source.
    ''' </summary>
    Public Property DecisionSource As String = ""

    Public Property KnowledgeRole As String = ""

    Public Property SchemaRole As String = ""

    Public Property SelectedKnowledgeReferences As New List(Of String)

    Public Property Reason As String = ""

    Public Property FailureReason As String = ""

End Class

Public NotInheritable Class ReportBuilderStateTransitionTrace

    ''' <summary>
    ''' Individual transition identity. It matters when several classifications
    ''' are recorded; the classifications themselves are grouped by OverallFlow.
    ''' </summary>
    Public Property TransitionId As String = System.Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' The initializer runs when the object is created, so this holds the creation time in UTC
    ''' unless it is assigned later.
    ''' </summary>
    Public Property AppliedAtUtc As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' Overall workflow dimension: FocusedWorkspace, QueryAction,
    ''' OpenedReportAction, PendingUnboundedAction, MemoryAction,
    ''' SuccessfulQueryFeedbackAction, or a future declared workflow area.
    ''' It is a concept id, not a method name and not a state object name.
    ''' </summary>
    Public Property StateArea As String = ""

    ''' <summary>
    ''' Action classification only: Establish, Replace, Continue, Complete,
    ''' Clear, Reject, Invalidate, or Preserve. It deliberately does not encode
    ''' a concrete toolbar, popup, chat, voice, document, or service operation.
    ''' </summary>
    Public Property Action As String = ""

    Public Property ReasonCode As String = ""

    Public Property Summary As String = ""

    ''' <summary>
    ''' Both flags default to False and are set separately from Action, so an unset pair reads as no
    ''' state before and none after.
    ''' </summary>
    Public Property HadStateBefore As Boolean

    Public Property HasStateAfter As Boolean

End Class

''' <summary>
''' This is a snapshot of the request as routing saw it, including which report, result and SQL
''' context were present.
''' </summary>
Public NotInheritable Class ReportBuilderRequestTrace

    Public Property LatestUserMessage As String = ""

    Public Property PriorSubstantiveUserMessage As String = ""

    Public Property PriorAssistantMessage As String = ""

    Public Property InteractionMode As String = ""

    Public Property InputKind As String = ""

    Public Property OriginalUserText As String = ""

    Public Property EffectiveUserRequest As String = ""

    Public Property OriginalSpokenUserRequest As String = ""

    Public Property UserRequestRevision As Long

    Public Property CurrentReportAvailable As Boolean

    Public Property LatestVisibleResultAvailable As Boolean

    Public Property HasCurrentReportContext As Boolean

    Public Property HasCurrentSql As Boolean

    Public Property IsRepairFeedback As Boolean

    Public Property SlashCommand As String = ""

End Class

Public NotInheritable Class ReportBuilderRoutingTrace

    Public Property RequestedIntent As String = ""

    Public Property ResolvedIntent As String = ""

    ''' <summary>
    ''' These five action properties share their names with the StateArea values listed on
    ''' ReportBuilderStateTransitionTrace, giving one classification for each workflow area.
    ''' </summary>
    Public Property QueryAction As String = ""

    Public Property OpenedReportAction As String = ""

    Public Property PendingUnboundedAction As String = ""

    Public Property MemoryAction As String = ""

    Public Property SuccessfulQueryFeedbackAction As String = ""

    ''' <summary>
    ''' The pending target id is model/runtime source truth for compatibility
    ''' with existing validators. It must remain equal to PendingUnboundedAction;
    ''' the action property is the generalized overall-flow classification.
    ''' </summary>
    Public Property PendingStateTarget As String = ""

    Public Property IsReplyToPendingQuestion As Boolean

    Public Property RequiresSchemaLookup As Boolean

    Public Property UserCorrectionTarget As String = ""

    Public Property SavedExampleReferenceKind As String = ""

    Public Property SavedExampleDisposition As String = ""

    Public Property CurrentSqlEditKind As String = ""

    Public Property SafetyDecisionIntent As String = ""

    Public Property WorkflowPath As String = ""

    Public Property UserGoal As String = ""

    Public Property RequestKind As String = ""

    Public Property SavedExampleMode As String = ""

    Public Property SavedExampleSearchText As String = ""

    Public Property SourceReferences As New List(Of String)

    Public Property BlockingReason As String = ""

    Public Property BlockingAlternatives As New List(Of String)

    Public Property DecisionSource As String = ""

    Public Property ReasonCode As String = ""

    Public Property OverrideKind As String = ""

    Public Property OverrideCoverageTag As String = ""

    Public Property Summary As String = ""

End Class
