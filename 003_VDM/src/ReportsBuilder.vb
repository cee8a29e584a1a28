' Declares the shared data shapes for the report builder: enums that choose a query mode, a schema
' object kind and an AI assist mode, and property bags that carry payload budgets,
' context-selection results, coverage audits, and tool and repair traces. None of these types
' holds logic; each only stores values with defaults, so all behaviour lives in the code that
' fills and reads them. String members start as empty strings and list members start as new empty
' lists, so readers can enumerate or append without a Nothing check, except where noted.
Imports System.ComponentModel
Imports System.Text.Json
Imports DevExpress.Utils
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraCharts.Designer
Imports DevExpress.XtraCharts.Wizard
Imports System.ComponentModel.Design
Imports DevExpress.XtraReports.Wizards
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Serialization
Imports DevExpress.Charts.Native

''' <summary>
''' Select is bracketed because it is a Visual Basic keyword. Members take the implicit values 0, 1
''' and 2 in declaration order, so an unassigned variable of this type is Select, and reordering the
''' members changes any stored numeric value.
''' </summary>
Public Enum ReportBuilderTableMode
    [Select]
    InnerJoin
    CustomSql
End Enum

''' <summary>
''' TableOrView is 0 and is therefore the value of an uninitialized variable; StoredProcedure is 1.
''' </summary>
Public Enum ReportBuilderSchemaKind
    TableOrView
    StoredProcedure
End Enum

''' <summary>
''' Generate is 0 and is the default; Repair is 1.
''' </summary>
Public Enum ReportBuilderAiAssistMode
    Generate
    Repair
End Enum

Public Class ReportBuilderSkillPromptItem
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Content As String = ""
End Class

Public Class ReportBuilderPayloadOptimizationContext

    ''' <summary>
    ''' These are public fields rather than properties, so property-based tools such as data binding
    ''' or System.Text.Json with default options do not see them.
    ''' </summary>
    Public FallbackModel As String = ""
    Public RunId As String = ""
    Public RequestComplexity As String = ""
End Class

Partial Public Class ReportBuilderPayloadOptimizationDecision
    Public Property ShouldExpandContext As Boolean
    Public Property ShouldFallbackToFullSchema As Boolean
    ''' <summary>
    ''' The four limits are nullable, so Nothing means no value was decided, which stays distinct
    ''' from an explicit zero. ReportBuilderPayloadBudgetSnapshot's plain Integer limits default to
    ''' 0 instead.
    ''' </summary>
    Public Property SchemaTableLimitValue As Integer?
    Public Property SchemaColumnLimitPerTableValue As Integer?
    Public Property SchemaTotalColumnLimitValue As Integer?
    Public Property SchemaPromptTargetCharactersValue As Integer?
    Public Property ExpandedLaneNames As New List(Of String)
    Public Property ProtectedLaneNames As New List(Of String)
    ''' <summary>
    ''' Unlike the lists above, these four object properties have no initializer and stay Nothing
    ''' until assigned, so readers must check before dereferencing them.
    ''' </summary>
    Public Property EvidenceNeeds As ReportBuilderEvidenceNeeds
    Public Property ContextSelection As ReportBuilderContextSelectionContract
    Public Property CoverageAudit As ReportBuilderContextCoverageAudit
    Public Property ContextManifest As ReportBuilderContextManifestTrace
End Class

Public Class ReportBuilderPayloadBudgetSnapshot
    ''' <summary>
    ''' An unassigned limit here reads as 0, not as missing.
    ''' </summary>
    Public Property SchemaTableLimit As Integer
    Public Property SchemaColumnLimitPerTable As Integer
    Public Property SchemaTotalColumnLimit As Integer
    Public Property SchemaPromptTargetCharacters As Integer
End Class

Public Class ReportBuilderToolTraceEntry
    Public Property SequenceNumber As Integer
    Public Property ToolName As String = ""
    Public Property Status As String = ""
    Public Property ArgumentsJson As String = ""
    Public Property ResultJson As String = ""
    Public Property TablesReadCount As Integer
    Public Property ColumnsReadCount As Integer
End Class

''' <summary>
''' NotInheritable, like the trace and context types below, so these shapes cannot be extended by
''' subclassing.
''' </summary>
Public NotInheritable Class ReportBuilderRepairTrace
    Public Property Attempted As Boolean
    Public Property AttemptCount As Integer
    Public Property Outcome As String = ""
    Public Property ReasonCode As String = ""
    Public Property Summary As String = ""
End Class

Public NotInheritable Class ReportBuilderPayloadOptimizationTrace
    Public Property ReasonCode As String = ""
    Public Property PolicyName As String = ""
    Public Property ConfidenceScore As Double
    Public Property FallbackReason As String = ""
    Public Property ExpandedLanes As New List(Of String)
    Public Property ProtectedLanes As New List(Of String)
    Public Property Decisions As New List(Of ReportBuilderPayloadOptimizationDecisionTrace)
    ''' <summary>
    ''' Created eagerly here, whereas ReportBuilderPayloadOptimizationDecision leaves its
    ''' ContextManifest as Nothing until assigned.
    ''' </summary>
    Public Property ContextManifest As New ReportBuilderContextManifestTrace
End Class

Public NotInheritable Class ReportBuilderContextSelectionContract
    Public Property StageName As String = ""
    Public Property EvidenceNeeds As New ReportBuilderEvidenceNeeds
    Public Property ProtectedItems As New List(Of ReportBuilderContextSelectionItem)
    Public Property IncludedItems As New List(Of ReportBuilderContextSelectionItem)
    Public Property ExcludedItems As New List(Of ReportBuilderContextSelectionItem)
    ''' <summary>
    ''' Coverage starts as a new audit whose Outcome is "covered", so a contract that is never
    ''' audited reports full coverage.
    ''' </summary>
    Public Property Coverage As New ReportBuilderContextCoverageAudit
End Class

Public NotInheritable Class ReportBuilderEvidenceNeeds
    Public Property Fields As New List(Of String)
    Public Property Tables As New List(Of String)
    Public Property RequiredSqlTables As New List(Of String)
    Public Property Filters As New List(Of String)
    Public Property Outputs As New List(Of String)
    Public Property Joins As New List(Of String)
    Public Property CurrentSqlDependencies As New List(Of String)
    Public Property SelectedExamples As New List(Of String)
    Public Property RepairNeeds As New List(Of String)
End Class

Public NotInheritable Class ReportBuilderContextSelectionItem
    Public Property ItemId As String = ""
    Public Property ItemName As String = ""
    Public Property SourceLane As String = ""
    Public Property ReasonCode As String = ""
    Public Property MatchedNeed As String = ""
    Public Property Score As Double
    Public Property Disposition As String = ""
    Public Property Required As Boolean
End Class

Public NotInheritable Class ReportBuilderContextCoverageAudit
    ''' <summary>
    ''' Outcome defaults to "covered" even when the lists below are empty. Nothing here derives
    ''' Outcome from those lists, so code that records a missing need must also set Outcome itself.
    ''' </summary>
    Public Property Outcome As String = "covered"
    Public Property MissingRequiredNeeds As New List(Of String)
    Public Property NeedsClarification As New List(Of String)
    Public Property NeedsRetrievalSubstep As New List(Of String)
    Public Property NotFound As New List(Of String)
    Public Property Notes As New List(Of String)
End Class

Public NotInheritable Class ReportBuilderContextManifestTrace
    Public Property IncludedSources As New List(Of ReportBuilderContextManifestSourceTrace)
    Public Property ExcludedSources As New List(Of ReportBuilderContextManifestSourceTrace)
    Public Property CompressionReason As String = ""
    Public Property ApproximateCharacters As Integer
    Public Property TopRelevanceSignals As New List(Of String)
End Class

Public NotInheritable Class ReportBuilderContextManifestSourceTrace
    Public Property SourceName As String = ""
    Public Property Lane As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    Public Property ApproximateCharacters As Integer
    Public Property RelevanceSignals As New List(Of String)
End Class

Public NotInheritable Class ReportBuilderPayloadOptimizationDecisionTrace
    Public Property StageName As String = ""
    Public Property ReasonCode As String = ""
    Public Property PolicyName As String = ""
    Public Property ConfidenceScore As Double
    Public Property FallbackReason As String = ""
    ''' <summary>
    ''' BaselineBudget and OptimizedBudget are separate instances, each with all four limits at 0,
    ''' so before and after values can be compared without sharing state.
    ''' </summary>
    Public Property BaselineBudget As New ReportBuilderPayloadBudgetTrace
    Public Property OptimizedBudget As New ReportBuilderPayloadBudgetTrace
    Public Property ExpandedLanes As New List(Of String)
    Public Property ProtectedLanes As New List(Of String)
    Public Property IncludedContextSources As New List(Of String)
    Public Property ExcludedContextSources As New List(Of String)
    Public Property ContextCompressionReason As String = ""
    Public Property ContextRelevanceSignals As New List(Of String)
End Class

''' <summary>
''' Has the same four fields as ReportBuilderPayloadBudgetSnapshot but is a distinct type, so values
''' must be copied member by member between the two.
''' </summary>
Public NotInheritable Class ReportBuilderPayloadBudgetTrace
    Public Property SchemaTableLimit As Integer
    Public Property SchemaColumnLimitPerTable As Integer
    Public Property SchemaTotalColumnLimit As Integer
    Public Property SchemaPromptTargetCharacters As Integer
End Class

Public Class ReportBuilderDirectSqlFilterSpec

End Class

Partial Class ReportsBuilder
    Inherits BaseForm
End Class
