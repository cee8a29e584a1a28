''' <summary>
''' Plain data holders describe a report-builder evaluation scenario: the scenario wraps an initial
''' context, a sequence of turns, expected SQL and actions, plus input, observed and expectation
''' objects. Each turn carries its own user message, canned agent responses and expectation. The
''' input object is a flat snapshot of conversation and pending-query state. The classes have no
''' behaviour or shared state, and nothing here enforces an order. Strings default to empty and
''' collections to new empty instances, but several reference-typed state properties start as
''' Nothing.
''' </summary>
Public NotInheritable Class ReportBuilderEvalScenario
    Public Property Id As String = ""
    Public Property Category As String = ""
    Public Property Description As String = ""
    ''' <summary>
    ''' Starts at 1, so without an explicit value a scenario allows a single attempt.
    ''' </summary>
    Public Property LiveModelMaxAttempts As Integer = 1
    Public Property InitialContext As New ReportBuilderEvalInput
    ''' <summary>
    ''' Turns and ConversationTurns are separate lists of the same element type, and both start
    ''' empty rather than Nothing.
    ''' </summary>
    Public Property Turns As New List(Of ReportBuilderEvalTurn)
    Public Property ConversationTurns As New List(Of ReportBuilderEvalTurn)
    Public Property ExpectedFinalSql As String = ""
    Public Property ExpectedActions As New List(Of String)
    Public Property Input As New ReportBuilderEvalInput
    Public Property Observed As New ReportBuilderEvalObserved
    Public Property Expectation As New ReportBuilderEvalExpectation
End Class

''' <summary>
''' One scenario step, with the same canned-response pair of dictionaries that the input object also
''' carries.
''' </summary>
Public NotInheritable Class ReportBuilderEvalTurn
    Public Property UserMessage As String = ""
    Public Property PriorAssistantMessage As String = ""
    ''' <summary>
    ''' Keys compare case-insensitively, so "Planner" and "planner" address one entry, and adding
    ''' both throws a duplicate-key error.
    ''' </summary>
    Public Property CannedAgentResponses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Each key maps to a list, so one key can hold several responses kept in insertion order,
    ''' unlike the single-string dictionary above.
    ''' </summary>
    Public Property CannedAgentResponseQueues As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Public Property Expectation As New ReportBuilderEvalExpectation
End Class

''' <summary>
''' The Boolean properties default to False and the Integer properties to 0 unless a scenario sets
''' them.
''' </summary>
Public NotInheritable Class ReportBuilderEvalInput
    Public Property UsePipeline As Boolean
    Public Property LogicCase As String = ""
    Public Property LogicInput As String = ""
    Public Property LogicInput2 As String = ""
    Public Property ConnectionName As String = ""
    Public Property LatestUserMessage As String = ""
    Public Property PriorUserMessage As String = ""
    Public Property PriorAssistantMessage As String = ""
    Public Property CurrentSql As String = ""
    Public Property LastGeneratedSql As String = ""
    Public Property CurrentReportContext As String = ""
    Public Property CurrentSqlSource As String = ""
    Public Property OpenedReportUsesAdvancedQuery As Boolean
    Public Property OpenedReportHasEnabledParameters As Boolean
    Public Property OpenedReportEnabledParameterNames As New List(Of String)
    Public Property OpenedReportRunMode As String = ""
    Public Property SkipDbPreview As Boolean
    Public Property LastSavedExampleReferences As New List(Of ReportBuilderSavedExampleReference)
    Public Property LastRetrievedSavedExampleSourceKind As String = ""
    Public Property LastRetrievedSavedExampleName As String = ""
    Public Property LastRetrievedSavedExampleSql As String = ""
    Public Property PendingRetrievedSavedExampleRunRequested As Boolean
    Public Property LastApprovedUnboundedSql As String = ""
    Public Property PendingUnboundedSql As String = ""
    Public Property PendingUnboundedExplanation As String = ""
    Public Property PendingUnboundedUserRequest As String = ""
    Public Property PendingUnboundedQueryAction As String = ""
    Public Property PendingQueryClarificationQuestion As String = ""
    Public Property PendingQueryClarificationEffectiveRequest As String = ""
    Public Property PendingQueryClarificationAction As String = ""
    Public Property PendingQueryClarificationPlannerSummary As String = ""
    Public Property PendingCorrectionRejectedSql As String = ""
    Public Property PendingCorrectionOriginalRequest As String = ""
    Public Property PendingCorrectionBuilderExplanation As String = ""
    Public Property PendingCorrectionValidationState As String = ""
    ''' <summary>
    ''' A count left unset reads as 0, which cannot be told apart from an explicit zero rows.
    ''' </summary>
    Public Property PendingCorrectionResultRowCount As Integer
    Public Property PendingSuccessfulQuerySql As String = ""
    Public Property PendingSuccessfulQueryUserRequest As String = ""
    Public Property PendingSuccessfulQueryExplanation As String = ""
    Public Property PendingSuccessfulQueryResultRowCount As Integer
    ''' <summary>
    ''' This property has no New, so it is Nothing until assigned, as are ConversationState,
    ''' KnowledgeProfile and SchemaCatalog.
    ''' </summary>
    Public Property LastSchemaResultSet As ReportBuilderSchemaResultSet
    Public Property ResolvedSchemaMappings As New List(Of ReportBuilderResolvedSchemaMapping)
    Public Property ResolvedTableScope As New List(Of ReportBuilderResolvedTableScope)
    Public Property ConversationState As ReportBuilderConversationTaskFrame
    Public Property KnowledgeTags As New List(Of String)
    Public Property KnowledgeProfile As ConnectionKnowledgeProfile
    Public Property SchemaCatalog As ReportBuilderEvalSchemaCatalog
    Public Property CannedAgentResponses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property CannedAgentResponseQueues As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Lookup is case-insensitive, and a missing key differs from a stored False only when
    ''' ContainsKey or TryGetValue is used.
    ''' </summary>
    Public Property FeatureFlags As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
End Class
