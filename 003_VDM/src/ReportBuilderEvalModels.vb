''' <summary>
''' Data-only classes with no behavior of their own: ReportBuilderEvalExpectation gathers the
''' expected outcomes of one evaluation case, and ReportBuilderEvalSchemaCatalog describes a schema
''' as tables, each holding its columns, plus a list of relationships. Every String property starts
''' as String.Empty and every List property starts as a new empty list, so a freshly constructed
''' object has no Nothing strings or lists until a caller assigns one. Optional numbers and flags
''' use nullable types, so "not given" stays separate from False or zero.
''' </summary>
Public NotInheritable Class ReportBuilderEvalExpectation
Public Property Intent As String = String.Empty
Public Property QueryAction As String = String.Empty
Public Property Disposition As String = String.Empty
Public Property ReasonCode As String = String.Empty
''' <summary>
''' Nullable, so Nothing is a third state apart from True and False; a plain Boolean could not tell
''' an unset value from False.
''' </summary>
Public Property RequiresClarification As Boolean?
''' <summary>
''' Each list property gets its own new instance at construction, so objects never share a list and
''' items can be added without a Nothing check, unless a caller later assigns Nothing.
''' </summary>
Public Property AnswerContains As List(Of String) = New List(Of String)()
Public Property ForbiddenAnswerFragments As List(Of String) = New List(Of String)()
Public Property RequiredSqlFragments As List(Of String) = New List(Of String)()
Public Property ForbiddenSqlFragments As List(Of String) = New List(Of String)()
Public Property RequiredSelectedTables As List(Of String) = New List(Of String)()
Public Property ForbiddenSelectedTables As List(Of String) = New List(Of String)()
Public Property RequiredSelectedColumns As List(Of String) = New List(Of String)()
Public Property RequiredOmittedTables As List(Of String) = New List(Of String)()
Public Property RequiredOmittedColumns As List(Of String) = New List(Of String)()
Public Property SchemaCoverageGapContains As String = String.Empty
Public Property SchemaBudgetProfile As String = String.Empty
Public Property RequiredKnowledgeLanes As List(Of String) = New List(Of String)()
Public Property RequiredKnowledgeRetrievalPlanSearchLanes As List(Of String) = New List(Of String)()
Public Property KnowledgeRetrievalPlanSchemaRole As String = String.Empty
Public Property KnowledgeRetrievalPlanDecisionSource As String = String.Empty
Public Property KnowledgeCoordinationRole As String = String.Empty
Public Property KnowledgeCoordinationSchemaRole As String = String.Empty
Public Property KnowledgeCoordinationDecisionSource As String = String.Empty
Public Property RequiredSelectedKnowledgeReferences As List(Of String) = New List(Of String)()
Public Property ForbiddenSelectedKnowledgeReferences As List(Of String) = New List(Of String)()
Public Property RoutingReasonCode As String = String.Empty
Public Property RetrievalReasonCode As String = String.Empty
Public Property SchemaReasonCode As String = String.Empty
Public Property PlanningReasonCode As String = String.Empty
Public Property SqlGenerationReasonCode As String = String.Empty
Public Property RepairReasonCode As String = String.Empty
Public Property PayloadOptimizerReasonCode As String = String.Empty
Public Property PayloadOptimizerPolicyName As String = String.Empty
Public Property PayloadOptimizerFallbackReason As String = String.Empty
Public Property FinalReasonCode As String = String.Empty
Public Property RequiredTraceReasonCodes As List(Of String) = New List(Of String)()
''' <summary>
''' Both limits are nullable, so Nothing holds no count at all, which differs from a limit of zero.
''' </summary>
Public Property MaxSemanticModelCalls As Integer?
Public Property MaxConditionalRepairCalls As Integer?
Public Property RequiredAgentStages As List(Of String) = New List(Of String)()
Public Property ForbiddenAgentStages As List(Of String) = New List(Of String)()
Public Property ExpectedActions As List(Of String) = New List(Of String)()
Public Property ForbiddenActions As List(Of String) = New List(Of String)()
Public Property FinalSqlContains As List(Of String) = New List(Of String)()

''' <summary>
''' ExpectedBoolean keeps the nullable pattern, while ExpectedText follows the string pattern and
''' starts as String.Empty.
''' </summary>
Public Property ExpectedBoolean As Boolean?
Public Property ExpectedText As String = String.Empty

End Class

Public NotInheritable Class ReportBuilderEvalSchemaCatalog
Public Property ConnectionName As String = String.Empty
Public Property ProviderName As String = String.Empty
Public Property ProviderKind As String = String.Empty
Public Property SchemaFingerprint As String = String.Empty
''' <summary>
''' Tables and Relationships are separate lists on the catalog, so relationships are not nested
''' inside any single table.
''' </summary>
Public Property Tables As List(Of ReportBuilderEvalSchemaTable) = New List(Of ReportBuilderEvalSchemaTable)()
Public Property Relationships As List(Of ReportBuilderEvalSchemaRelationship) = New List(Of ReportBuilderEvalSchemaRelationship)()

End Class

Public NotInheritable Class ReportBuilderEvalSchemaTable
''' <summary>
''' Key is a plain string and nothing here enforces uniqueness, so this class does not reject
''' duplicate keys in a catalog's Tables list.
''' </summary>
Public Property Key As String = String.Empty
Public Property Description As String = String.Empty
Public Property ObjectType As String = String.Empty
Public Property Aliases As List(Of String) = New List(Of String)()
Public Property Columns As List(Of ReportBuilderEvalSchemaColumn) = New List(Of ReportBuilderEvalSchemaColumn)()

End Class

Public NotInheritable Class ReportBuilderEvalSchemaColumn
Public Property Name As String = String.Empty
Public Property DataType As String = String.Empty
Public Property LogicalType As String = String.Empty
Public Property Description As String = String.Empty
''' <summary>
''' Unlike the flags below it, IsPrimaryKey is non-nullable and defaults to False, so a value that
''' was never set reads the same as "not a primary key".
''' </summary>
Public Property IsPrimaryKey As Boolean
Public Property IsNullable As Boolean?
''' <summary>
''' MaxLength, Precision and Scale are each nullable on their own, so a column can carry any subset
''' of them.
''' </summary>
Public Property MaxLength As Integer?
Public Property Precision As Integer?
Public Property Scale As Integer?
Public Property IsIndexed As Boolean?
Public Property IsUnique As Boolean?
Public Property IndexNames As List(Of String) = New List(Of String)()

End Class
