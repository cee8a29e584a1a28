''' <summary>
''' Plain data holders for a report builder's working state, with no behaviour of their own.
''' ReportBuilderWorkingContext groups resolved column mappings, table scope, the last schema result
''' set, SQL and artifact state, validation evidence, unresolved requirements, uploaded file
''' extracts and expected output aliases. Every collection and nested object starts non-null and
''' every string starts as "", while timestamps are nullable and stay Nothing until assigned. The
''' mapping, table-scope and result-set records each carry SourceStage, SourceRequestRevision and
''' SchemaFingerprint alongside their data.
''' </summary>
Public Class ReportBuilderWorkingContext
    Public Property ResolvedSchemaMappings As New List(Of ReportBuilderResolvedSchemaMapping)()
    Public Property ResolvedTableScope As New List(Of ReportBuilderResolvedTableScope)()
    Public Property LastSchemaResultSet As New ReportBuilderSchemaResultSet()
    Public Property CurrentSqlState As New ReportBuilderCurrentSqlState()
    Public Property ActiveQueryArtifact As New ReportBuilderActiveQueryArtifact()
    Public Property ActiveSavedExampleArtifact As New ReportBuilderSavedExampleArtifact()
    Public Property ValidationEvidence As New ReportBuilderValidationEvidence()
    Public Property UnresolvedRequirements As New List(Of ReportBuilderUnresolvedRequirement)()
    Public Property UploadedFileExtracts As New List(Of ReportBuilderUploadedFileExtract)()
    ''' <summary>
    ''' This is the context-level alias list, held apart from the per-file lists on each uploaded
    ''' extract; nothing here merges the two.
    ''' </summary>
    Public Property ExpectedOutputAliases As New List(Of String)()
End Class

Public Class ReportBuilderUploadedFileExtract
    Public Property FileName As String = ""
    Public Property MediaType As String = ""
    Public Property FileKind As String = ""
    ''' <summary>
    ''' This stays Nothing until a value is assigned, unlike the string properties, which default to
    ''' "".
    ''' </summary>
    Public Property ExtractedAtUtc As Date?
    Public Property Summary As String = ""
    Public Property TabularText As String = ""
    Public Property ExpectedOutputAliases As New List(Of String)()
End Class

Public Class ReportBuilderResolvedSchemaMapping
    Public Property UserLabel As String = ""
    Public Property NormalizedLabel As String = ""
    Public Property TableKey As String = ""
    Public Property ColumnName As String = ""
    Public Property DataType As String = ""
    Public Property Description As String = ""
    ''' <summary>
    ''' Defaults to 0 and has no range enforced here.
    ''' </summary>
    Public Property Confidence As Integer = 0
    Public Property MappingStatus As String = ""
    ''' <summary>
    ''' The four Superseded fields stay "" unless a value is assigned to them.
    ''' </summary>
    Public Property SupersededByLabel As String = ""
    Public Property SupersededByTableKey As String = ""
    Public Property SupersededByColumnName As String = ""
    Public Property SupersededReason As String = ""
    Public Property SourceStage As String = ""
    Public Property SourceRequestRevision As Long = 0
    Public Property SchemaFingerprint As String = ""
    ''' <summary>
    ''' The record starts undated; it is Nothing until a value is assigned.
    ''' </summary>
    Public Property UpdatedAtUtc As Date?
End Class

Public Class ReportBuilderResolvedTableScope
    Public Property TableKey As String = ""
    Public Property ScopeStatus As String = ""
    Public Property SourceStage As String = ""
    Public Property SourceReason As String = ""
    Public Property SourceRequestRevision As Long = 0
    Public Property SchemaFingerprint As String = ""
    Public Property UpdatedAtUtc As Date?
End Class

Public Class ReportBuilderSchemaResultSet
    Public Property SourceStage As String = ""
    Public Property RequestText As String = ""
    Public Property SearchBasis As String = ""
    Public Property ScopeSummary As String = ""
    ''' <summary>
    ''' Defaults to False, and nothing here ties this flag to the two column counts below.
    ''' </summary>
    Public Property IsComplete As Boolean = False
    Public Property ReturnedColumnCount As Integer = 0
    Public Property CatalogColumnCount As Integer = 0
    Public Property SourceRequestRevision As Long = 0
    Public Property SchemaFingerprint As String = ""
    Public Property ColumnSelectionMode As String = ""
    Public Property UpdatedAtUtc As Date?
    ''' <summary>
    ''' The list starts empty, and no code here keeps its size in step with ReturnedColumnCount.
    ''' </summary>
    Public Property Columns As New List(Of ReportBuilderSchemaResultColumn)()
End Class
