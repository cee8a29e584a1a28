''' <summary>
''' Plain data classes with no behaviour. They record a successful query, each validation event for
''' it, a repair lesson and a user memory. KnowledgeSuccessfulQuery links to its events through
''' ValidationHistory. Every instance gets its defaults at construction: a fresh hyphen-free GUID
''' Id, UTC timestamps, counters starting at one, empty strings and instantiated lists. Code reading
''' a new object therefore never meets Nothing except in the nullable dates.
''' </summary>
Public Class KnowledgeSuccessfulQuery
    ''' <summary>
    ''' The "N" format gives 32 hex digits with no hyphens or braces, so the Id is a compact unique
    ''' key.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property CreatedAtUtc As Date = Date.UtcNow
    ''' <summary>
    ''' This is a separate Date.UtcNow call, so it can differ from CreatedAtUtc by a few ticks on a
    ''' new instance.
    ''' </summary>
    Public Property LastUsedAtUtc As Date = Date.UtcNow
    ''' <summary>
    ''' Both counters start at 1, so the new record counts as its first occurrence.
    ''' </summary>
    Public Property UseCount As Integer = 1
    Public Property VariantCount As Integer = 1
    Public Property UserRequest As String = ""
    Public Property RequestSignature As String = ""
    Public Property ProviderKind As String = ""
    Public Property ProviderVersion As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property OutputShapeSignature As String = ""
    Public Property JoinSkeletonSignature As String = ""
    Public Property ValidationSource As String = ""
    ''' <summary>
    ''' This has no initializer, so it is 0 until assigned.
    ''' </summary>
    Public Property ResultRowCount As Integer
    ''' <summary>
    ''' The list is created per instance, so callers can Add without a null check.
    ''' </summary>
    Public Property ValidationHistory As New List(Of KnowledgeSuccessfulQueryValidationEvent)
    Public Property ConfidenceScore As Double
    Public Property RepairLineage As String = ""
    ''' <summary>
    ''' Date? stays Nothing until assigned, unlike the other dates, which are set at construction.
    ''' </summary>
    Public Property DisabledAtUtc As Date?
    Public Property DisabledReason As String = ""

    Public Property Title As String = ""
    Public Property Description As String = ""
    Public Property SearchPhrases As New List(Of String)
    Public Property OutputSummary As String = ""
    Public Property FilterSummary As String = ""
    Public Property Explanation As String = ""
    Public Property Sql As String = ""
    Public Property ResultColumns As New List(Of String)
    Public Property PatternSignature As String = ""
    Public Property LastSeenFilterSummary As String = ""
    Public Property Parameters As New List(Of ViewParameter)
    Public Property VariableFilters As New List(Of VDMVariableFilter)
    ''' <summary>
    ''' Defaults to False, while the related Id and name strings start empty.
    ''' </summary>
    Public Property IsPromotedToExampleReport As Boolean
    Public Property PromotedExampleReportId As String = ""
    Public Property PromotedExampleReportName As String = ""
    Public Property ExamplePromotionPromptedAtUtc As Date?
    Public Property ExamplePromotionDeclinedAtUtc As Date?
End Class

Public Class KnowledgeSuccessfulQueryValidationEvent
    ''' <summary>
    ''' Each event stamps its own UTC creation time unless the caller overwrites it.
    ''' </summary>
    Public Property ValidatedAtUtc As Date = Date.UtcNow
    Public Property ValidationSource As String = ""
    Public Property ProviderKind As String = ""
    Public Property ProviderVersion As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property Outcome As String = ""
    Public Property IssueSummary As String = ""
    Public Property RepairAttemptCount As Integer
    Public Property ResultRowCount As Integer
End Class

Public Class KnowledgeRepairLesson
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property ConnectionName As String = ""
    Public Property ProfileName As String = ""
    ''' <summary>
    ''' DateTime is the same type as Date in the other classes, so timestamps compare directly.
    ''' </summary>
    Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
    Public Property LastUsedAtUtc As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Starts at 1, counting the instance itself.
    ''' </summary>
    Public Property EvidenceCount As Integer = 1
    Public Property LessonKind As String = ""
    Public Property Guidance As String = ""
    Public Property FailedSql As String = ""
    Public Property FailedSqlFragment As String = ""
    Public Property CorrectedSql As String = ""
    Public Property CorrectedSqlFragment As String = ""
    Public Property ValidatorIssueSummary As String = ""
    Public Property AffectedTable As String = ""
    Public Property AffectedColumn As String = ""
    Public Property ProviderKind As String = ""
    Public Property ProviderVersion As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property SourceRequestSignature As String = ""
    Public Property ValidationSource As String = ""
    ''' <summary>
    ''' Nullable and unset by default, unlike CreatedAtUtc and LastUsedAtUtc.
    ''' </summary>
    Public Property ValidatedAtUtc As DateTime?
    Public Property ValidationResultRowCount As Integer
    Public Property ConfidenceScore As Double
    Public Property DisabledAtUtc As DateTime?
    Public Property DisabledReason As String = ""
End Class

Public Class KnowledgeUserMemory
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
    Public Property Content As String = ""
    ''' <summary>
    ''' These string defaults apply whenever a caller sets no value.
    ''' </summary>
    Public Property Kind As String = "instruction"
    Public Property Importance As String = "normal"
    Public Property Scope As String = "profile"
End Class
