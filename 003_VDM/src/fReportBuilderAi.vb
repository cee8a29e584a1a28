' Plain property-bag classes that hold report-builder state: schema search hits for columns, the
' current SQL, validation results with their per-rule issues, requirements still unresolved, the
' query being worked on, and a saved example report. No class has behaviour of its own; they link
' only through collections, as validation evidence holding a list of issue records. String
' properties start as empty strings and collections as fresh empty instances, so a newly built
' object exposes no Nothing there until a caller assigns it.
Option Strict On
Option Explicit On

Public Class ReportBuilderSchemaResultColumn
    Public Property TableKey As String = ""
    Public Property ColumnName As String = ""
    Public Property DataType As String = ""
    Public Property Description As String = ""
    Public Property Confidence As Integer
    Public Property MatchType As String = ""
    Public Property MatchedTerm As String = ""
    Public Property SourceReason As String = ""
    ''' <summary>
    ''' Defaults to "exact", so a column built without setting this reads as an exact match.
    ''' </summary>
    Public Property MatchClass As String = "exact"
    Public Property IsPrimaryKey As Boolean
    ''' <summary>
    ''' The nullable metadata uses Nothing for "not known", which stays distinct from False or 0.
    ''' </summary>
    Public Property IsNullable As Boolean?
    Public Property MaxLength As Integer?
    Public Property Precision As Integer?
    Public Property Scale As Integer?
    Public Property IsIndexed As Boolean?
    Public Property IsUnique As Boolean?
    ''' <summary>
    ''' As New gives each instance its own empty list, so instances never share index names.
    ''' </summary>
    Public Property IndexNames As New List(Of String)
End Class

Public Class ReportBuilderCurrentSqlState
    Public Property OpenedReportSql As String = ""
    Public Property LastGeneratedSql As String = ""
    Public Property LastAppliedSql As String = ""
    Public Property CurrentQueryTables As List(Of String) = New List(Of String)()
    Public Property CurrentQueryProjections As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Stays Nothing until a caller stamps a time, which marks the state as never updated.
    ''' </summary>
    Public Property UpdatedAtUtc As DateTime?
End Class

Public Class ReportBuilderValidationEvidence
    Public Property LastOutcome As String = ""
    ''' <summary>
    ''' Starts as "unavailable" rather than empty, so no validation yet reads as a named scope.
    ''' </summary>
    Public Property LastValidationScope As String = "unavailable"
    Public Property LastValidationSource As String = ""
    Public Property LastValidatedSqlSignature As String = ""
    Public Property LastAcceptedSqlSignature As String = ""
    Public Property LastProviderName As String = ""
    Public Property LastProviderKind As String = ""
    Public Property LastSchemaFingerprint As String = ""
    ''' <summary>
    ''' Holds one record per reported issue, each keeping its rule code, location and hint.
    ''' </summary>
    Public Property Issues As List(Of ReportBuilderValidationIssueEvidence) = New List(Of ReportBuilderValidationIssueEvidence)()
    Public Property UpdatedAtUtc As DateTime?
End Class

Public Class ReportBuilderValidationIssueEvidence
    Public Property RuleCode As String = ""
    Public Property TableKey As String = ""
    Public Property ColumnName As String = ""
    Public Property RawType As String = ""
    Public Property LogicalType As String = ""
    Public Property SqlFragment As String = ""
    Public Property Hint As String = ""
End Class

Public Class ReportBuilderUnresolvedRequirement
    Public Property Requirement As String = ""
    Public Property Reason As String = ""
    Public Property SourceStage As String = ""
    ''' <summary>
    ''' A Long defaulting to 0 when no revision is set.
    ''' </summary>
    Public Property SourceRequestRevision As Long
    Public Property UpdatedAtUtc As DateTime?
End Class

Public Class ReportBuilderActiveQueryArtifact
    Public Property SourceKind As String = ""
    Public Property SourceId As String = ""
    Public Property SourceName As String = ""
    Public Property BaseSql As String = ""
    Public Property CurrentSql As String = ""
    Public Property RequiredParameterNames As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Keys compare case-insensitively, so "Region" and "REGION" address one entry, and Add with
    ''' both throws ArgumentException.
    ''' </summary>
    Public Property ResolvedParameterValues As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Defaults to False, meaning no run is pending.
    ''' </summary>
    Public Property PendingRunRequested As Boolean
    Public Property LastDisposition As String = ""
    Public Property UpdatedAtUtc As DateTime?
End Class

Public Class ReportBuilderSavedExampleArtifact
    Public Property SourceKind As String = ""
    Public Property SourceId As String = ""
    Public Property SourceName As String = ""
    Public Property SourceViewName As String = ""
    Public Property SourceFilePath As String = ""
    Public Property Description As String = ""
    Public Property UserRequest As String = ""
    Public Property Sql As String = ""
    Public Property FinishedReportDescription As String = ""
    Public Property FinishedReportXml As String = ""
    Public Property VisualizeDescription As String = ""
    Public Property VisualizeXml As String = ""
    Public Property EmbeddedExpressions As List(Of KnowledgeEmbeddedExpression) = New List(Of KnowledgeEmbeddedExpression)()
    Public Property StoredParameterNames As List(Of String) = New List(Of String)()
    Public Property UpdatedAtUtc As DateTime?
End Class
