' Data models for per-connection knowledge: a profile that gathers join rules, learned join
' evidence, examples, successful queries, repair lessons, user memories, vocabulary, context
' limits, optimization and retrieval records, and learning candidates. Nearly every property has
' an initializer, so a newly constructed object holds empty strings, empty lists and default
' limits rather than Nothing. The classes hold no logic; Newtonsoft.Json attributes control which
' members are serialized.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Public Class KnowledgeLearningCandidate
    ''' <summary>
    ''' Each new instance gets a fresh GUID in "N" format (32 hex digits, no hyphens); deserializing
    ''' a stored candidate replaces it with the saved value.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Both timestamps default to construction time in UTC, so they start out equal.
    ''' </summary>
    Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
    Public Property LastObservedAtUtc As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Starts at 1 rather than 0.
    ''' </summary>
    Public Property EvidenceCount As Integer = 1

    Public Property CandidateKind As String = "repair_lesson"
    ''' <summary>
    ''' A new candidate starts as a "repair_lesson" in the "pending_review" state unless these
    ''' defaults are overwritten.
    ''' </summary>
    Public Property State As String = "pending_review"

    Public Property SourceEventType As String = ""
    Public Property SourceChatId As String = ""
    Public Property ConversationInstanceId As String = ""
    Public Property UserRequest As String = ""
    Public Property EffectiveUserRequest As String = ""
    Public Property QueryAction As String = ""
    Public Property ReasonCode As String = ""
    Public Property ValidationSource As String = ""
    Public Property IssueSummary As String = ""
    Public Property FailedSql As String = ""
    Public Property CorrectedSql As String = ""
    Public Property Sql As String = ""
    Public Property AssistantExplanation As String = ""
    Public Property ProviderKind As String = ""
    Public Property ProviderVersion As String = ""
    Public Property SchemaFingerprint As String = ""
    ''' <summary>
    ''' No initializer, so this is 0 until assigned; ConfidenceScore below likewise starts at 0.0.
    ''' </summary>
    Public Property ResultRowCount As Integer

    Public Property PromotionTargetKind As String = ""
    Public Property PromotionTargetId As String = ""
    Public Property SuggestedFixtureJson As String = ""
    Public Property Notes As String = ""
    Public Property ConfidenceScore As Double
    Public Property IncidentKey As String = ""
    Public Property ArchivedReason As String = ""
End Class

''' <summary>
''' Default caps only; nothing in this class checks that the values are positive or consistent with
''' one another.
''' </summary>
Public Class KnowledgeContextLimits
    Public Property MaxSchemaTables As Integer = 30
    Public Property MaxFieldsPerTable As Integer = 40
    Public Property MaxTotalSchemaFields As Integer = 600
    Public Property MaxSchemaPromptCharacters As Integer = 60000
    Public Property MaxJoinRules As Integer = 30
    Public Property MaxExampleReports As Integer = 8
    Public Property MaxSuccessfulQueries As Integer = 8
    Public Property MaxSuccessfulQuerySummaries As Integer = 8
    Public Property MaxJoinEvidence As Integer = 20
    Public Property MaxMemories As Integer = 12
    Public Property MaxRepairLessons As Integer = 8
End Class

Public Class ConnectionKnowledgeProfile
    ''' <summary>
    ''' Excluded from JSON, so it is never saved and reads False on every freshly loaded profile.
    ''' </summary>
    <JsonIgnore>
    Friend Property ConcurrentChangesMerged As Boolean

    Public Property ConnectionName As String = ""
    Public Property ReportBuilderPrompt As String = ""
    ''' <summary>
    ''' Nullable; Nothing means no update time is recorded.
    ''' </summary>
    Public Property ReportBuilderPromptUpdatedOn As DateTime?
    Public Property AgentInstructions As String = ""
    Public Property SchemaDiscoveryInstructions As String = ""
    Public Property SchemaDiscoveryQuery As String = ""
    Public Property PreferredJoinDiscoveryQuery As String = ""
    Public Property PreferredJoinRulesSourceQuery As String = ""
    Public Property PreferredJoinRulesLastRefreshedAtUtc As DateTime?
    ''' <summary>
    ''' Each collection is created at construction, so it can be added to without a null check.
    ''' </summary>
    Public Property JoinRules As New List(Of KnowledgeJoinRule)
    Public Property LearnedJoinEvidence As New List(Of KnowledgeLearnedJoinEvidence)
    Public Property ExampleReports As New List(Of KnowledgeExampleReport)
    Public Property SuccessfulQueries As New List(Of KnowledgeSuccessfulQuery)
    Public Property RepairLessons As New List(Of KnowledgeRepairLesson)
    Public Property UserMemories As New List(Of KnowledgeUserMemory)
    Public Property SchemaVocabulary As New List(Of KnowledgeSchemaVocabularyEntry)
    Public Property ContextLimits As New KnowledgeContextLimits()
    Public Property PayloadOptimizationRecords As New List(Of KnowledgePayloadOptimizationRecord)
    Public Property RetrievalOutcomeRecords As New List(Of KnowledgeRetrievalOutcomeRecord)
    Public Property LearningCandidates As New List(Of KnowledgeLearningCandidate)
End Class
