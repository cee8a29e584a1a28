''' <summary>
''' Loads a connection's knowledge profile and repairs it once per process, then persists it only
''' when something changed. The once-per-session guard is keyed by persistence scope and connection.
''' LoadProfile reads the profile, pulls the schema catalog via the profile's discovery query and
''' runs safe-repair maintenance. Only a changed profile is saved, and its retrieval index is
''' refreshed. The catalog provider forwards to the schema context service, and the remaining
''' classes are plain result and health-report shapes.
''' </summary>
Public Class KnowledgeMaintenanceResult
    Public Property Changed As Boolean
    Public Property BootstrappedNewKnowledge As Boolean
    Public Property AppliedActions As New List(Of String)
    Public Property Warnings As New List(Of String)
    Public Property ValidatedAtUtc As System.Nullable(Of Date)
End Class

Friend NotInheritable Class ConnectionKnowledgeRepository
    Implements IReportBuilderKnowledgeRepository

    ''' <summary>
    ''' Shared by every repository instance, so the guard holds process-wide; only key presence
    ''' matters, the Boolean is never read, and keys ignore case.
    ''' </summary>
    Private Shared ReadOnly MaintainedSessions As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    Public Function LoadProfile(connectionName As String) As ConnectionKnowledgeProfile Implements IReportBuilderKnowledgeRepository.LoadProfile
        Dim store As New ConnectionKnowledgeStore(connectionName)
        Dim profile = store.LoadProfile()

        ' Mode and overlay are part of the key, so a different scope gets its own maintenance
        ' pass; the name is trimmed and Nothing becomes empty, so " Sales " and "sales" share a
        ' key.
        Dim sessionKey As String = $"{ConnectionKnowledgePersistenceScope.Mode}|{ConnectionKnowledgePersistenceScope.OverlayIdentifier}|{(If(connectionName, "")).Trim()}"
        ' TryAdd claims the key before any catalog work, so concurrent loads for one key run
        ' maintenance at most once; later loads skip straight to returning the profile.
        If MaintainedSessions.TryAdd(sessionKey, True) Then
            Dim catalog = store.LoadSchemaCatalog(profile.SchemaDiscoveryQuery)
            Dim result = New ConnectionKnowledgeMaintenanceService().Maintain(profile, catalog, KnowledgeMaintenanceMode.ApplySafeRepairs)
            ' Writing back only on a reported change avoids needless saves, and True rebuilds the
            ' retrieval index with the profile.
            If result.Changed Then
                store.SaveProfile(profile, True)
            End If
        End If

        Return profile
    End Function

    Public Sub SaveProfile(connectionName As String, profile As ConnectionKnowledgeProfile, Optional updateRetrievalIndex As Boolean = True) Implements IReportBuilderKnowledgeRepository.SaveProfile
        Dim store As New ConnectionKnowledgeStore(connectionName)
        ' A fresh store is built per call; pass False to save without refreshing the retrieval
        ' index.
        store.SaveProfile(profile, updateRetrievalIndex)
    End Sub
End Class

Friend NotInheritable Class ReportBuilderSchemaCatalogProvider
    Implements IReportBuilderSchemaCatalogProvider

    Public Async Function LoadCatalogAsync(connectionName As String, cancellationToken As System.Threading.CancellationToken, Optional forceRefresh As Boolean = False) As System.Threading.Tasks.Task(Of ReportBuilderSchemaCatalog) Implements IReportBuilderSchemaCatalogProvider.LoadCatalogAsync
        Dim service As New ReportBuilderSchemaContextService()
        ' The force-refresh flag passes straight through, and the fourth argument is always
        ' Nothing here.
        Return Await service.BuildCatalogAsync(connectionName, cancellationToken, forceRefresh, Nothing).ConfigureAwait(False)
    End Function
End Class

Public NotInheritable Class ReportBuilderKnowledgeHealthReport
    Public Property ConnectionName As String = ""
    Public Property HasDiscoverySql As Boolean
    Public Property HasStoredSchemaCatalog As Boolean
    Public Property HasRetrievalIndex As Boolean
    Public Property RetrievalEntryCount As Integer
    Public Property MissingEmbeddingCount As Integer
    Public Property StaleEmbeddingCount As Integer
    Public Property ExampleReportCount As Integer
    Public Property SuccessfulQueryCount As Integer
    Public Property DisabledSuccessfulQueryCount As Integer
    Public Property StaleSuccessfulQueryCount As Integer
    Public Property JoinRuleCount As Integer
    Public Property RepairLessonCount As Integer
    Public Property DisabledRepairLessonCount As Integer
    Public Property MemoryCount As Integer
    Public Property SchemaVocabularyCount As Integer
    Public Property WarningMessages As New List(Of String)
    Public Property Issues As New List(Of ReportBuilderKnowledgeHealthIssue)
End Class

Public NotInheritable Class ReportBuilderKnowledgeHealthIssue
    ''' <summary>
    ''' Unless the producer sets them, issues default to severity info with an open_item action, and
    ''' CanApply starts False.
    ''' </summary>
    Public Property Severity As String = "info"
    Public Property Area As String = ""
    Public Property ItemId As String = ""
    Public Property ItemName As String = ""
    Public Property ReasonCode As String = ""
    Public Property ActionText As String = ""
    Public Property ActionKind As String = "open_item"
    Public Property CanApply As Boolean
    Public Property LastValidatedUtc As System.Nullable(Of Date)
    Public Property SchemaFingerprint As String = ""
End Class
