' Holds the private model classes this service passes around and the two steps that load a schema
' catalog. SchemaSelectionDecision gets a SourcePhrase property here, and the other nested classes
' are plain property bags whose text fields start as empty strings. LoadCatalogForConnectionAsync
' hands the load to BuildCatalogLoadAsync and returns only its catalog. LoadCatalogFromSourceAsync
' runs one schema query through a new ConnectionKnowledgeStore on the thread pool.
Imports System.Threading
Imports System.Threading.Tasks

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    Partial Private NotInheritable Class SchemaSelectionDecision
        ''' <summary>
        ''' Has no initializer, so SourcePhrase reads as Nothing until it is set, unlike the
        ''' empty-string defaults of the sibling classes.
        ''' </summary>
        Private _SourcePhrase As String

        Public Property SourcePhrase As String
            Get
                Return _SourcePhrase
            End Get
            Set(value As String)
                _SourcePhrase = value
            End Set
        End Property
    End Class

    Private NotInheritable Class SchemaJoinEdge
        ''' <summary>
        ''' Text fields default to "" rather than Nothing, and Confidence defaults to zero.
        ''' </summary>
        Public Property FromTable As String = ""
        Public Property FromColumn As String = ""
        Public Property ToTable As String = ""
        Public Property ToColumn As String = ""
        Public Property Source As String = ""
        Public Property Confidence As Integer
    End Class

    Private NotInheritable Class KnowledgeSqlSource
        Public Property Sql As String = ""
        Public Property PatternSignature As String = ""
        Public Property Score As Integer
        Public Property SourcePriority As Integer
    End Class

    Private NotInheritable Class SchemaContextBudget
        ''' <summary>
        ''' A new budget names the "focused" profile but has every numeric limit at zero until the
        ''' caller sets them.
        ''' </summary>
        Public Property ProfileName As String = "focused"
        Public Property TableLimit As Integer
        Public Property ColumnLimitPerTable As Integer
        Public Property TotalColumnLimit As Integer
        Public Property PromptTargetCharacters As Integer
    End Class

    Private NotInheritable Class ProviderTableMetadata
        Public Property ObjectType As String = ""
        Public Property Description As String = ""
    End Class

    Private NotInheritable Class ProviderIndexColumnMetadata
        ''' <summary>
        ''' Being nullable lets this stay Nothing when uniqueness was never set, which is distinct
        ''' from False.
        ''' </summary>
        Public Property IsUnique As Boolean?
        ''' <summary>
        ''' Index names are compared case-insensitively, so names differing only in case count as
        ''' one.
        ''' </summary>
        Public Property IndexNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private NotInheritable Class SelectedSharedKeyGroup
        Public Property ColumnName As String = ""
        ''' <summary>
        ''' Tables and Members start as empty lists. TableCount is a separate value that nothing in
        ''' this class keeps in step with Tables.
        ''' </summary>
        Public Property Tables As New List(Of String)()
        Public Property Members As New List(Of String)()
        Public Property TableCount As Integer
        Public Property HasPrimaryKey As Boolean
    End Class

    Private Async Function LoadCatalogForConnectionAsync(
        connectionString As String,
        cancellationToken As CancellationToken,
        forceRefresh As Boolean,
        progress As IProgress(Of KnowledgeSchemaRefreshProgress)
    ) As Task(Of ReportBuilderSchemaCatalog)
        ' The cache-hit and shared-load flags are dropped here; only the catalog reaches the
        ' caller.
        Dim loadOutcome = Await BuildCatalogLoadAsync(connectionString, cancellationToken, forceRefresh, progress).ConfigureAwait(False)
        Return loadOutcome.Catalog
    End Function

    Private Shared Async Function LoadCatalogFromSourceAsync(
        connectionString As String,
        schemaQuery As String,
        cancellationToken As CancellationToken,
        progress As IProgress(Of KnowledgeSchemaRefreshProgress)
    ) As Task(Of ReportBuilderSchemaCatalog)

        ' A null or blank query returns Nothing without touching the store. The token only
        ' prevents the background work from starting.
        Dim normalizedSchemaQuery = If(schemaQuery, "").Trim()

        If String.IsNullOrWhiteSpace(normalizedSchemaQuery) Then
            Return Nothing
        End If

        ' The store load is synchronous, so Task.Run keeps it off the caller's thread. If the
        ' token is already cancelled, awaiting throws OperationCanceledException. Exceptions from
        ' LoadSchemaCatalog also surface at this await.
        Return Await Task.Run(
            Function()
                Dim knowledgeStore = New ConnectionKnowledgeStore(connectionString)
                Return knowledgeStore.LoadSchemaCatalog(normalizedSchemaQuery)
            End Function,
            cancellationToken).ConfigureAwait(False)

    End Function

End Class
