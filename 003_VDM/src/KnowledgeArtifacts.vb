' Plain data classes for stored knowledge: example reports with their SQL templates, embedded
' expressions, parameters and filters; join rules between table columns; and evidence gathered for
' learned joins, with the sources that reported it. The classes hold no logic. Their string and
' list properties start from non-null defaults, so a newly built object has empty strings and
' empty lists rather than Nothing.
#Region "Imports"

Imports System
Imports System.Collections.Generic

#End Region

Public Class KnowledgeExampleReport

    ''' <summary>
    ''' Id gets a fresh GUID, written as 32 hex digits without hyphens, on each construction.
    ''' Records built without an explicit Id therefore never share one, and assigning a loaded value
    ''' replaces it.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property UserRequest As String = ""
    Public Property SqlTemplate As String = ""
    Public Property SourceSqlTemplate As String = ""
    Public Property SourceSqlSha256 As String = ""
    Public Property SourceKind As String = ""
    Public Property SourceViewName As String = ""
    Public Property SourceFilePath As String = ""
    Public Property FinishedReportDescription As String = ""
    Public Property FinishedReportXml As String = ""
    Public Property VisualizeDescription As String = ""
    Public Property VisualizeXml As String = ""
    ''' <summary>
    ''' Collections start empty rather than Nothing, so callers can add to them or loop over them
    ''' straight after construction.
    ''' </summary>
    Public Property EmbeddedExpressions As List(Of KnowledgeEmbeddedExpression) = New List(Of KnowledgeEmbeddedExpression)()
    Public Property Parameters As List(Of ViewParameter) = New List(Of ViewParameter)()
    Public Property VariableFilters As List(Of VDMVariableFilter) = New List(Of VDMVariableFilter)()

End Class

Public Class KnowledgeEmbeddedExpression

    Public Property Source As String = ""
    Public Property Name As String = ""
    Public Property DetailExpression As Boolean
    Public Property SummaryExpression As Boolean
    Public Property Expression As String = ""
    Public Property DataType As String = ""

End Class

Public Class KnowledgeJoinRule

    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Source As String = "manual"
    Public Property FromTable As String = ""
    Public Property FromColumn As String = ""
    Public Property JoinType As String = "INNER JOIN"
    Public Property ToTable As String = ""
    Public Property ToColumn As String = ""
    Public Property AppliesWhen As String = ""
    Public Property Notes As String = ""
    Public Property JoinStatement As String = ""
    ''' <summary>
    ''' New rules start enabled and not preferred, because IsPreferred takes the Boolean default of
    ''' False.
    ''' </summary>
    Public Property IsEnabled As Boolean = True
    Public Property IsPreferred As Boolean
    ''' <summary>
    ''' These nullable timestamps stay Nothing until they are assigned, which marks that no time was
    ''' recorded.
    ''' </summary>
    Public Property DiscoveredAtUtc As DateTime?
    Public Property QuarantinedAtUtc As DateTime?
    Public Property QuarantineReason As String = ""
    Public Property QuarantineSchemaFingerprint As String = ""

End Class

Public Class KnowledgeLearnedJoinSource

    Public Property SourceKind As String = ""
    Public Property SourceName As String = ""
    Public Property SourceId As String = ""
    ''' <summary>
    ''' The default is the UTC time at which the object was constructed, not the time it was stored.
    ''' </summary>
    Public Property ObservedAtUtc As DateTime = DateTime.UtcNow

End Class

Public Class KnowledgeLearnedJoinEvidence

    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Signature As String = ""
    Public Property FromTable As String = ""
    Public Property FromColumn As String = ""
    Public Property JoinType As String = "INNER JOIN"
    Public Property ToTable As String = ""
    Public Property ToColumn As String = ""
    ''' <summary>
    ''' Both timestamps read DateTime.UtcNow separately when the object is created, so they can
    ''' differ by a few ticks.
    ''' </summary>
    Public Property FirstSeenAtUtc As DateTime = DateTime.UtcNow
    Public Property LastSeenAtUtc As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' The three counters and ConfidenceScore start at zero, while State starts as "observed".
    ''' </summary>
    Public Property ImportedVdmEvidenceCount As Integer
    Public Property SuccessfulQueryEvidenceCount As Integer
    Public Property RepairEvidenceCount As Integer
    Public Property ConfidenceScore As Double
    Public Property State As String = "observed"
    Public Property PromotedJoinRuleId As String = ""
    Public Property LastSourceKind As String = ""
    Public Property LastSourceName As String = ""
    Public Property Sources As List(Of KnowledgeLearnedJoinSource) = New List(Of KnowledgeLearnedJoinSource)()

End Class
