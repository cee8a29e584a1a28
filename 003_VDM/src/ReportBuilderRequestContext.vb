''' <summary>
''' Carries the state of one report-builder request as settable auto-properties and has no logic of
''' its own, so other code fills and reads it. Every String property starts as an empty string, not
''' Nothing. Each list and helper object created with New is a separate instance for each context
''' object, so readers can enumerate or append without a null check unless a caller assigns Nothing.
''' Properties with no initializer keep their type's default until they are assigned, which is
''' Nothing for a class type.
''' </summary>
Friend Class ReportBuilderRequestContext
    Public Property ChatId As String = ""
    Public Property WorkspaceId As String = ""
    Public Property ConnectionName As String = ""
    Public Property ViewName As String = ""
    Public Property SystemPrompt As String = ""
    Public Property CurrentReportContext As String = ""
    Public Property OpenedReportEvidenceCatalog As String = ""
    Public Property SelectedOpenedReportEvidence As String = ""
    Public Property CurrentOpenedReportSql As String = ""
    Public Property CurrentOpenedReportSqlSource As String = ""
    ''' <summary>
    ''' These flags and the other Boolean properties start as False, so a context nobody has filled
    ''' reports none of these conditions.
    ''' </summary>
    Public Property OpenedReportUsesAdvancedQuery As Boolean
    Public Property OpenedReportHasEnabledParameters As Boolean
    ''' <summary>
    ''' The New initializer runs once per context object, so two contexts never share this list, but
    ''' assigning the property replaces the list outright.
    ''' </summary>
    Public Property OpenedReportEnabledParameterNames As New List(Of String)()
    Public Property OpenedReportRunMode As String = ""
    Public Property ReportBuilderComposerOptionsAvailable As Boolean
    Public Property ReportBuilderAutoRunEnabled As Boolean
    Public Property ReportBuilderPreviewChangesEnabled As Boolean
    ''' <summary>
    ''' This and the next property have no initializer, so callers must test them before use.
    ''' </summary>
    Public Property LastResultObservation As BridgitResultObservation
    Public Property PendingWorkspaceHandoff As BridgitWorkspaceHandoff
    Public Property OpenedReportRunRequested As Boolean
    Public Property QueryAction As String = ""
    Public Property PendingUnboundedAction As String = ""
    Public Property SafetyDecisionIntent As String = ""
    ''' <summary>
    ''' Starts at 0 and this class places no range on it.
    ''' </summary>
    Public Property PreviewRowCount As Integer
    Public Property CurrentSqlEditKind As String = ""
    Public Property EffectiveUserRequest As String = ""
    Public Property RequestKind As String = ""
    Public Property SavedExampleMode As String = ""
    Public Property SavedExampleDisposition As String = ""
    Public Property SavedExampleReferenceKind As String = ""
    Public Property SavedExampleSourceKind As String = ""
    Public Property SavedExampleSearchText As String = ""
    Public Property PendingQueryClarificationQuestion As String = ""
    Public Property PendingQueryClarificationEffectiveRequest As String = ""
    Public Property PendingQueryClarificationAction As String = ""
    Public Property PendingQueryClarificationPlannerSummary As String = ""
    Public Property PendingAssistantOfferAction As String = ""
    Public Property PendingAssistantOfferTarget As String = ""
    Public Property PendingAssistantOfferEffectiveRequest As String = ""
    ''' <summary>
    ''' Starts at 0, like RepairSourceUserRequestRevision; this class never compares or updates the
    ''' two.
    ''' </summary>
    Public Property PendingAssistantOfferSourceUserRequestRevision As Long
    ''' <summary>
    ''' Each context gets its own empty list, which stays empty until code outside this class adds
    ''' parameter payloads.
    ''' </summary>
    Public Property SuppliedVdmParameterValues As New List(Of VdmParameterValuePayload)()
    Public Property ConversationTranscript As String = ""
    Public Property LatestUserMessage As String = ""
    Public Property IsVoiceWorkflowHandoff As Boolean
    Public Property IsRepairFeedback As Boolean
    Public Property IsRejectedSqlCorrectionFeedback As Boolean
    Public Property PendingRejectedSqlCorrectionExists As Boolean
    Public Property RepairFeedback As String = ""
    ''' <summary>
    ''' This and RepairAutomaticAttemptCount start at 0, and nothing here increments, caps or checks
    ''' them against each other.
    ''' </summary>
    Public Property RepairAttemptCount As Integer
    Public Property RepairChainId As String = ""
    Public Property RepairSourceConversationInstanceId As String = ""
    Public Property RepairSourceUserRequestRevision As Long
    Public Property RepairAutomaticAttemptCount As Integer
    Public Property RepairContinuationChoiceRequired As Boolean
    Public Property SuppressedRuntimeRepairFeedback As Boolean
    Public Property SuppressedRuntimeRepairFeedbackSummary As String = ""
    Public Property ContinueAfterSuppressedRuntimeRepairFeedback As Boolean
    Public Property PriorAssistantMessage As String = ""
    Public Property PriorSubstantiveUserMessage As String = ""
    ''' <summary>
    ''' Created empty for each context, so code that reads the directive gets an object even when no
    ''' command was parsed.
    ''' </summary>
    Public Property SlashCommand As New ReportBuilderSlashCommandDirective()
    ''' <summary>
    ''' This property and the three after it have no initializer and stay at their default until
    ''' retrieval or planning code assigns them.
    ''' </summary>
    Public Property CachedKnowledgeSelection As KnowledgeRetrievalSelection
    Public Property ReportKnowledgeRetrievalPlan As ReportKnowledgeRetrievalPlanPayload
    Public Property ReportKnowledgeCoordination As ReportKnowledgeAgentPayload
    Public Property TaskDecision As IntentAgentPayload
    ''' <summary>
    ''' From here to Trace, every property except the KnowledgeRetrievalExpansionApplied flag is
    ''' built per context, so later steps can write into it directly.
    ''' </summary>
    Public Property DeclaredEvidenceNeeds As New ReportBuilderEvidenceNeeds()
    Public Property KnowledgeRetrievalExpansionApplied As Boolean
    Public Property WorkingContext As New ReportBuilderWorkingContext()
    Public Property ConversationState As New ReportBuilderConversationTaskFrame()
    Public Property TurnEnvelope As New ReportBuilderWorkflowTurnEnvelope()
    Public Property IntentSchemaMappingActions As New List(Of SchemaMappingActionPayload)()
    Public Property ActiveCurrentOutputDecisions As New List(Of CurrentOutputDecisionPayload)()
    Public Property Trace As New ReportBuilderTurnTrace()
End Class
