''' <summary>
''' Holds the mutable state of one builder chat as a flat set of auto-implemented properties, with
''' no methods and no validation, so any caller may set any member in any order. String members
''' start as empty strings and collection members start as new empty instances, so reading them
''' yields no Nothing until someone assigns Nothing. Timestamp members are nullable and start unset,
''' while Boolean, Integer and Long members start at False or zero. Apart from the concurrent queue,
''' no member is synchronized, so sharing one instance across threads needs coordination outside the
''' class.
''' </summary>
Public Class BuilderChatContext
    ''' <summary>
    ''' Identifiers and other strings start as "", so an unset value is recognised with
    ''' String.IsNullOrEmpty or a comparison to "", which in Visual Basic also matches Nothing if
    ''' one is assigned later.
    ''' </summary>
    Public Property ChatId As String = ""
    Public Property WorkspaceId As String = ""
    Public Property ConversationInstanceId As String = ""
    Public Property ConnectionName As String = ""
    Public Property ViewName As String = ""
    Public Property CurrentSection As String = ""
    Public Property CurrentReportContext As String = ""
    Public Property OpenedReportEvidenceCatalog As String = ""
    Public Property CurrentReportQuerySql As String = ""
    Public Property CurrentReportQuerySqlSource As String = ""
    Public Property OpenedReportUsesAdvancedQuery As Boolean
    Public Property OpenedReportHasEnabledParameters As Boolean
    ''' <summary>
    ''' The list is created with the instance, but the setter can replace it whole, so code holding
    ''' an earlier reference keeps reading the old list.
    ''' </summary>
    Public Property OpenedReportEnabledParameterNames As New List(Of String)()
    Public Property OpenedReportRunMode As String = ""
    Public Property ReportBuilderComposerOptionsAvailable As Boolean
    Public Property ReportBuilderAutoRunEnabled As Boolean
    Public Property ReportBuilderPreviewChangesEnabled As Boolean
    ''' <summary>
    ''' Friend limits access to this assembly, and with no initializer the value is Nothing on a
    ''' fresh instance, so readers must check for that before use.
    ''' </summary>
    Friend Property PendingWorkspaceHandoff As BridgitWorkspaceHandoff
    Public Property LatestUserRequest As String = ""
    ''' <summary>
    ''' A fresh instance reports 0 here and in every other revision member, which cannot be told
    ''' apart from an explicitly stored revision of 0.
    ''' </summary>
    Public Property LatestUserRequestRevision As Long
    Public Property LatestUserRequestTurnCount As Integer
    ''' <summary>
    ''' Nullable, so an unset time (HasValue False) differs from any real timestamp; the other
    ''' created, started and updated times follow the same pattern, and nothing here checks the Kind
    ''' of an assigned Date.
    ''' </summary>
    Public Property LatestUserRequestUpdatedAtUtc As Date?
    Public Property PendingVoicePasteTask As String = ""
    Public Property PendingVoicePasteSpokenTranscript As String = ""
    Public Property PendingVoicePasteMode As String = ""
    Public Property PendingVoicePasteCreatedAtUtc As Date?
    Public Property PendingVoiceOwnedVisibleResponseMode As String = ""
    Public Property PendingVoiceOwnedVisibleResponseRequestRevision As Long
    Public Property PendingVoiceOwnedVisibleResponseCreatedAtUtc As Date?
    Public Property LastQueryAction As String = ""
    Public Property LastPendingUnboundedAction As String = ""
    Public Property LastCurrentSqlEditKind As String = ""
    Public Property LastEffectiveUserRequest As String = ""
    Public Property PendingQueryClarificationQuestion As String = ""
    Public Property PendingQueryClarificationEffectiveRequest As String = ""
    Public Property PendingQueryClarificationAction As String = ""
    Public Property PendingQueryClarificationPlannerSummary As String = ""
    Public Property PendingAssistantOfferAction As String = ""
    Public Property PendingAssistantOfferTarget As String = ""
    Public Property PendingAssistantOfferEffectiveRequest As String = ""
    Public Property PendingAssistantOfferSourceUserRequestRevision As Long
    Public Property PendingAssistantOfferCreatedAtUtc As Date?
    Public Property LastGeneratedSql As String = ""
    Public Property LastGeneratedExplanation As String = ""
    Public Property LastWorkflowResultUserRequest As String = ""
    Public Property LastWorkflowResultUserRequestRevision As Long
    Public Property LastWorkflowResultText As String = ""
    Public Property LastWorkflowResultSql As String = ""
    Public Property LastWorkflowResultDisposition As String = ""
    Public Property LastWorkflowResultUpdatedAtUtc As Date?
    Public Property LastWorkflowStatusKind As String = ""
    Public Property LastWorkflowStatusMessage As String = ""
    Public Property LastWorkflowRunId As String = ""
    Public Property LastWorkflowErrorText As String = ""
    Public Property LastWorkflowParameterNames As New List(Of String)()
    Public Property LastWorkflowRequiresUserAction As Boolean
    ''' <summary>
    ''' With no initializer this is Nothing until assigned, unlike the collection and context
    ''' members, which are constructed up front.
    ''' </summary>
    Public Property LastResultObservation As BridgitResultObservation
    Public Property LastVisibleWorkflowStatusKind As String = ""
    Public Property LastVisibleWorkflowRunId As String = ""
    Public Property LastVisibleWorkflowStatusMessage As String = ""
    Public Property WorkflowResultInFlight As Boolean
    Public Property WorkflowResultInFlightUserRequestRevision As Long
    Public Property WorkflowResultInFlightStartedAtUtc As Date?
    ''' <summary>
    ''' A ConcurrentQueue lets one thread Enqueue while another calls TryDequeue without locks,
    ''' keeping first-in, first-out order, which the plain lists in this class do not offer.
    ''' </summary>
    Public Property PendingVoiceWorkflowMessages As New Collections.Concurrent.ConcurrentQueue(Of String)
    Public Property LastFailedSql As String = ""
    Public Property LastFailureFeedback As String = ""
    Public Property LastFailureValidationSource As String = ""
    Public Property LastFailureUpdatedAtUtc As Date?
    Public Property PendingRepairFailedSql As String = ""
    Public Property PendingRepairFeedback As String = ""
    Public Property PendingRepairValidationSource As String = ""
    Public Property PendingRepairConnectionName As String = ""
    ''' <summary>
    ''' Plain Integer counters with no bounds or reset logic here; with Visual Basic's default
    ''' integer overflow checks, incrementing past Integer.MaxValue throws OverflowException.
    ''' </summary>
    Public Property PendingRepairAttemptCount As Integer
    Public Property PendingRepairChainId As String = ""
    Public Property PendingRepairConversationInstanceId As String = ""
    Public Property PendingRepairSourceUserRequestRevision As Long
    Public Property PendingRepairRootSqlSignature As String = ""
    Public Property PendingRepairLastReturnedSqlSignature As String = ""
    Public Property PendingRepairAutomaticAttemptCount As Integer
    Public Property PendingRepairCreatedAtUtc As Date?
    Public Property PendingRepairIssueRuleCode As String = ""
    Public Property PendingRepairIssueTableKey As String = ""
    Public Property PendingRepairIssueColumnName As String = ""
    Public Property PendingRepairIssueRawType As String = ""
    Public Property PendingRepairIssueLogicalType As String = ""
    Public Property PendingRepairIssueSqlFragment As String = ""
    Public Property PendingRepairIssueHint As String = ""
    Public Property PendingCorrectionRejectedSql As String = ""
    Public Property PendingCorrectionOriginalRequest As String = ""
    Public Property PendingCorrectionBuilderExplanation As String = ""
    Public Property PendingCorrectionSqlSignature As String = ""
    Public Property PendingCorrectionValidationState As String = ""
    ''' <summary>
    ''' Starts at 0, so a fresh instance reports zero rows until a count is stored.
    ''' </summary>
    Public Property PendingCorrectionResultRowCount As Integer
    Public Property PendingCorrectionCreatedAtUtc As Date?
    Public Property LastApprovedUnboundedSql As String = ""
    Public Property PendingUnboundedSql As String = ""
    Public Property PendingUnboundedExplanation As String = ""
    Public Property PendingUnboundedUserRequest As String = ""
    Public Property PendingUnboundedUserRequestRevision As Long
    Public Property PendingUnboundedQueryAction As String = ""
    Public Property PendingOpenedReportRunRequested As Boolean
    Public Property PendingOpenedReportRunSql As String = ""
    Public Property PendingCurrentSqlRevisionRunRequested As Boolean
    Public Property PendingCurrentSqlRevisionRunRequestRevision As Long
    Public Property LastSuccessfulQueryId As String = ""
    Public Property VectorStoreId As String = ""
    Public Property VectorStoreName As String = ""
    Public Property SchemaVectorStoreFileId As String = ""
    Public Property SchemaKnowledgeFileName As String = ""
    Public Property SystemCardVectorStoreFileId As String = ""
    Public Property SystemCardKnowledgeFileName As String = ""
    Public Property UseVectorStore As Boolean
    Public Property LastSavedExampleReferences As New List(Of ReportBuilderSavedExampleReference)()
    Public Property LastSavedExampleCategoryReferences As New List(Of ReportBuilderSavedExampleCategoryReference)()
    Public Property LastSavedExampleDisplayKind As String = ""
    Public Property LastSavedExampleDisplayVersion As Long
    Public Property LastSavedExampleDisplaySourceUserRequestRevision As Long
    Public Property LastRetrievedSavedExampleSourceKind As String = ""
    Public Property LastRetrievedSavedExampleName As String = ""
    Public Property LastRetrievedSavedExampleSql As String = ""
    ''' <summary>
    ''' The OrdinalIgnoreCase comparer maps keys that differ only in letter case to one entry, so
    ''' "Region" and "REGION" collide: Add with the second throws ArgumentException, while assigning
    ''' through the indexer overwrites the first entry's list.
    ''' </summary>
    Public Property PendingRetrievedSavedExampleParameterValues As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Public Property PendingRetrievedSavedExampleRunRequested As Boolean
    ''' <summary>
    ''' Constructed eagerly, as is ConversationState below, so both exist on a new instance without
    ''' extra setup; replacing either through its setter discards everything the previous object
    ''' held.
    ''' </summary>
    Public Property WorkingContext As New ReportBuilderWorkingContext()
    Public Property ConversationState As New ReportBuilderConversationTaskFrame()
End Class
