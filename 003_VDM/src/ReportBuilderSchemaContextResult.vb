''' <summary>
''' Holds the result of assembling schema context for a prompt: the prompt text, the catalog it used
''' with cache and in-flight flags, counts of selected versus omitted tables and columns, the budget
''' limits in force, and lists naming tables, columns and identifiers involved in selection. It only
''' carries data, and every list property starts as an empty list so callers can append or iterate
''' without a Nothing check.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaContextResult
    Public Property Prompt As String = ""
    Public Property DeliveryMode As String = "none"
    ''' <summary>
    ''' Starts as Nothing, unlike the lists, so check it before dereferencing.
    ''' </summary>
    Public Property Catalog As ReportBuilderSchemaCatalog = Nothing
    Public Property CatalogCacheHit As Boolean
    Public Property CatalogSharedInFlight As Boolean
    Public Property CatalogTableCount As Integer
    Public Property CatalogColumnCount As Integer
    Public Property SelectedTableCount As Integer
    Public Property SelectedColumnCount As Integer
    Public Property OmittedColumnCount As Integer
    Public Property PromptCharacterCount As Integer
    Public Property CoverageGap As String = ""
    Public Property BudgetProfile As String = ""
    ''' <summary>
    ''' The budget limits sit beside the selected and omitted counts, so one result shows both the
    ''' caps and what was actually chosen.
    ''' </summary>
    Public Property BudgetTableLimit As Integer
    Public Property BudgetColumnLimitPerTable As Integer
    Public Property BudgetTotalColumnLimit As Integer
    Public Property BudgetPromptTargetCharacters As Integer
    Public Property OmittedTables As List(Of String) = New List(Of String)()
    Public Property OmittedColumns As List(Of String) = New List(Of String)()
    Public Property SelectedTraceTables As List(Of ReportBuilderSchemaTraceTable) = New List(Of ReportBuilderSchemaTraceTable)()
    Public Property ForcedTableMatches As List(Of String) = New List(Of String)()
    Public Property RequiredTableMatches As List(Of String) = New List(Of String)()
    Public Property SuppressedIdentifiers As List(Of String) = New List(Of String)()
    Public Property InactiveOnlyTables As List(Of String) = New List(Of String)()
    Public Property AllowedInactiveOnlyTables As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' SelectionTrace and SelectionPlan are typed Object with no initializer, so they start as
    ''' Nothing and readers must cast them.
    ''' </summary>
    Public Property SelectionTrace As Object
    Public Property SelectionPlan As Object
    Public Property ModelDeclaredSchemaIdentifiers As List(Of String) = New List(Of String)()
    Public Property EvidenceColumnMappings As List(Of ReportBuilderSchemaEvidenceColumnMapping) = New List(Of ReportBuilderSchemaEvidenceColumnMapping)()
    Public Property PayloadOptimizationDecision As ReportBuilderPayloadOptimizationDecision
    Public Property ContextSelectionContract As ReportBuilderContextSelectionContract
    Public Property RelationshipContextSummary As String = ""
    Public Property RelationshipContextHash As String = ""
    Public Property RelationshipContextCharacterCount As Integer
End Class

''' <summary>
''' Links one evidence token to a table column, keeping normalized forms next to the raw token and
''' column name, along with a reason.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaEvidenceColumnMapping
    Public Property EvidenceToken As String = ""
    Public Property NormalizedEvidenceToken As String = ""
    Public Property TableKey As String = ""
    Public Property ColumnName As String = ""
    Public Property NormalizedColumnName As String = ""
    Public Property Reason As String = ""
    ''' <summary>
    ''' An Integer, so it reads 0 until a value is assigned.
    ''' </summary>
    Public Property Confidence As Integer
End Class
