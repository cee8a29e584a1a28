''' <summary>
''' Category: diagnostics
''' Purpose: Captures compact retrieval-trace data for ReportBuilder diagnostics.
''' Scope: ReportBuilder preview-only diagnostic data.
''' Dependencies: Model export trace only; no runtime service dependency.
''' </summary>
Public NotInheritable Class ReportBuilderRetrievalTrace
    ''' <summary>
    ''' Strings start as empty rather than Nothing, but a caller can still assign Nothing.
    ''' </summary>
    Public Property ReasonCode As String = ""
    ''' <summary>
    ''' Each instance gets its own new list, so items can be appended without a null check and are
    ''' never shared between traces.
    ''' </summary>
    Public Property Diagnostics As New List(Of ReportBuilderRetrievalDiagnosticsTrace)
    Public Property JoinRules As New List(Of ReportBuilderRankedTraceItem)
    Public Property ExampleReports As New List(Of ReportBuilderRankedTraceItem)
    Public Property SuccessfulQueries As New List(Of ReportBuilderRankedTraceItem)
    Public Property RepairLessons As New List(Of ReportBuilderRankedTraceItem)
    Public Property Memories As New List(Of ReportBuilderRankedTraceItem)
End Class

''' <summary>
''' Category: diagnostics
''' Purpose: Captures retrieval execution diagnostics such as cache use, loaded
''' counts, embedding usage, and elapsed timing.
''' Scope: ReportBuilder preview-only diagnostic data.
''' Operational Notes: Optional members remain omitted when unknown.
''' </summary>
Public NotInheritable Class ReportBuilderRetrievalDiagnosticsTrace
    Public Property ReasonCode As String = ""
    ''' <summary>
    ''' Nothing means the count was not recorded. It is not the same as 0, which means the load ran
    ''' and found no entries. The other nullable members below follow the same rule.
    ''' </summary>
    Public Property LoadedIndexEntryCount As Integer?
    Public Property IndexLoadScope As String = ""
    ''' <summary>
    ''' False records a cache miss. Nothing records that cache use was never checked.
    ''' </summary>
    Public Property IndexCacheHit As Boolean?
    Public Property RequestEmbeddingUsed As Boolean?
    Public Property RequestEmbeddingModel As String = ""
    Public Property RequestEmbeddingCacheHit As Boolean?
    Public Property RequestEmbeddingStatus As String = ""
    ''' <summary>
    ''' Elapsed times use Long milliseconds, so long runs cannot overflow an Integer.
    ''' </summary>
    Public Property IndexLoadElapsedMilliseconds As Long?
    Public Property RequestEmbeddingElapsedMilliseconds As Long?
    Public Property RankingElapsedMilliseconds As Long?
End Class

''' <summary>
''' Category: diagnostics
''' Purpose: Captures one ranked retrieval item for export diagnostics.
''' Scope: ReportBuilder preview-only diagnostic data.
''' Dependencies: Shared by join rule, example report, and memory trace lanes.
''' </summary>
Public NotInheritable Class ReportBuilderRankedTraceItem
    Public Property Id As String = ""
    Public Property Name As String = ""
    Public Property Kind As String = ""
    ''' <summary>
    ''' Scores are non-nullable Doubles, so an unscored item reads as 0 and cannot be told from a
    ''' real zero score.
    ''' </summary>
    Public Property Score As Double
    Public Property OutcomeScore As Double
    Public Property ReasonCode As String = ""
End Class

''' <summary>
''' Category: diagnostics
''' Purpose: Captures preview trace information for a deterministic schema selection.
''' Scope: ReportBuilder preview-only diagnostic data.
''' </summary>
Public NotInheritable Class ReportBuilderSchemaSelectionTrace
    Public Property ReasonCode As String = ""
    Public Property DeliveryMode As String = ""
    ''' <summary>
    ''' Counts and budget limits default to 0. No range or relation between them, such as selected
    ''' not exceeding catalog, is enforced here.
    ''' </summary>
    Public Property CatalogTableCount As Integer
    Public Property CatalogColumnCount As Integer
    Public Property SelectedTableCount As Integer
    Public Property SelectedColumnCount As Integer
    Public Property OmittedColumnCount As Integer
    Public Property PromptCharacterCount As Integer
    Public Property BudgetProfile As String = ""
    Public Property BudgetTableLimit As Integer
    Public Property BudgetColumnLimitPerTable As Integer
    Public Property BudgetTotalColumnLimit As Integer
    Public Property BudgetPromptTargetCharacters As Integer
    Public Property RelationshipContextSummary As String = ""
    Public Property RelationshipContextHash As String = ""
    Public Property RelationshipContextCharacterCount As Integer
    Public Property ForcedTableMatches As New List(Of String)
    Public Property SuppressedIdentifiers As New List(Of String)
    Public Property InactiveOnlyTables As New List(Of String)
    Public Property AllowedInactiveOnlyTables As New List(Of String)
    Public Property SelectedTables As New List(Of ReportBuilderSchemaTraceTable)
    Public Property RejectedTables As New List(Of ReportBuilderSchemaTraceTable)
    Public Property JoinPathCandidates As New List(Of String)
    Public Property CoverageGap As String = ""
    Public Property OmittedTables As New List(Of String)
    Public Property OmittedColumns As New List(Of String)
End Class

''' <summary>
''' Category: diagnostics
''' Purpose: Captures the catalog-relative schema-selection decision for a table.
''' Scope: ReportBuilder preview-only diagnostic data.
''' Dependencies: Used by ReportBuilderSchemaSelectionTrace.
''' </summary>
Public NotInheritable Class ReportBuilderSchemaTraceTable
    Public Property TableKey As String = ""
    Public Property ReasonCode As String = ""
    ''' <summary>
    ''' Confidence is a bare Integer with no enforced scale or bounds.
    ''' </summary>
    Public Property Confidence As Integer
    Public Property Columns As New List(Of String)
    Public Property SourceLane As String = ""
    Public Property MatchedNeed As String = ""
    Public Property Disposition As String = ""
    Public Property Required As Boolean
    ''' <summary>
    ''' Column keys ignore case, so "Name" and "name" share one entry. Calling Add twice with such
    ''' keys throws ArgumentException, while the indexer overwrites the entry. Nothing keeps these
    ''' keys in step with Columns.
    ''' </summary>
    Public Property ColumnReasonCodes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property ColumnMatchedNeeds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property ColumnSourceLanes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class

''' <summary>
''' Category: diagnostics
''' Purpose: Captures preview trace information for a ReportBuilder AI stage.
''' Scope: ReportBuilder preview-only diagnostic data.
''' </summary>
Public NotInheritable Class ReportBuilderAgentStageTrace
    Public Property StageName As String = ""
    Public Property Model As String = ""
    Public Property ResponseId As String = ""
    Public Property ReasonCode As String = ""
    Public Property Summary As String = ""
    Public Property ClarificationQuestion As String = ""
End Class

''' <summary>
''' Category: diagnostics
''' Purpose: Captures preview trace information for a ReportBuilder validation stage.
''' Scope: ReportBuilder preview-only diagnostic data.
''' </summary>
Public NotInheritable Class ReportBuilderValidationTrace
    Public Property StageName As String = ""
    Public Property Outcome As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    Public Property Summary As String = ""
    Public Property IssueCount As Integer
End Class
