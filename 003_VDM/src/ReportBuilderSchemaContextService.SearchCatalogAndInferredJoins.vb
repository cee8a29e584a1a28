' Finds the schema catalog that searches use, and turns the relationships a fresh catalog reports
' into saved join rules. CatalogForSearch prefers the in-session cache and falls back to the
' connection's knowledge store. SeedInferredJoinsAsync first rebuilds the catalog through
' BuildCatalogAsync, passing its refresh progress on as prewarm status. It then loads the profile,
' appends only rules that no existing rule matches, and saves the profile once at the end.
Imports System.Threading

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' The catalog searches use for this connection: the one already loaded in this session, else
    ''' the catalog saved for the profile's discovery query; Nothing when neither exists.
    ''' </summary>
    Friend Shared Function CatalogForSearch(connectionName As String) As ReportBuilderSchemaCatalog
        If String.IsNullOrWhiteSpace(connectionName) Then Return Nothing
        Dim cached As CachedCatalogEntry = Nothing
        ' The cache is keyed by the normalized connection name. An entry whose Catalog is Nothing
        ' falls through to the store.
        If CatalogCache.TryGetValue(NormalizeCacheText(connectionName), cached) AndAlso cached?.Catalog IsNot Nothing Then Return cached.Catalog
        Dim store As New ConnectionKnowledgeStore(connectionName)
        ' A missing profile passes Nothing as the discovery query.
        Return store.LoadSchemaCatalog(store.LoadProfile()?.SchemaDiscoveryQuery)
    End Function

    ''' <summary>
    ''' Reloads the connection's schema catalog from the database and saves the relationships it
    ''' reports (foreign keys) as enabled "inferred" join rules the profile does not have yet.
    ''' Returns how many rules were added.
    ''' </summary>
    Friend Shared Async Function SeedInferredJoinsAsync(connectionName As String,
                                                       connection As ConnectionSchema,
                                                       progress As IProgress(Of SchemaPrewarmStatus)) As Task(Of Integer)
        If String.IsNullOrWhiteSpace(connectionName) OrElse connection Is Nothing Then Return 0

        ' Refresh steps are mapped to at most 0.9, which leaves room for the 0.95 save report. For
        ' example, step 3 of 4 gives 0.75 and step 4 of 4 gives 0.9. Without a step count the
        ' status is unweighted at 0.
        Dim refreshProgress As New Progress(Of KnowledgeSchemaRefreshProgress)(
            Sub(status)
                progress?.Report(New SchemaPrewarmStatus With {
                    .Message = If(String.IsNullOrWhiteSpace(status.DetailText), status.StatusText, $"{status.StatusText} {status.DetailText}"),
                    .IsWeighted = status.StepCount > 0,
                    .Progress = If(status.StepCount > 0, Math.Min(0.9R, status.StepNumber / CDbl(status.StepCount)), 0R)
                })
            End Sub)
        ' The rebuild cannot be cancelled. When it yields Nothing, the last catalog diagnostic
        ' becomes the exception message.
        Dim catalog = Await New ReportBuilderSchemaContextService().BuildCatalogAsync(connectionName, CancellationToken.None, True, refreshProgress).ConfigureAwait(False)
        If catalog Is Nothing Then
            Dim diagnostic = GetLastCatalogDiagnostic(connectionName)
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(diagnostic), "The schema catalog could not be loaded.", diagnostic))
        End If

        progress?.Report(New SchemaPrewarmStatus With {.Message = "Saving inferred joins", .IsWeighted = True, .Progress = 0.95R})
        ' Loading, merging and saving the profile run on a thread-pool thread.
        Return Await Task.Run(Function()
                                  Dim store As New ConnectionKnowledgeStore(connectionName)
                                  Dim profile = store.LoadProfile()
                                  If profile.JoinRules Is Nothing Then profile.JoinRules = New List(Of KnowledgeJoinRule)()
                                  Dim added = 0
                                  For Each relationship In If(catalog.Relationships, New List(Of ReportBuilderSchemaRelationshipMetadata)())
                                      If relationship Is Nothing OrElse String.IsNullOrWhiteSpace(relationship.FromTable) OrElse String.IsNullOrWhiteSpace(relationship.FromColumn) OrElse
                                         String.IsNullOrWhiteSpace(relationship.ToTable) OrElse String.IsNullOrWhiteSpace(relationship.ToColumn) Then Continue For
                                      Dim rule = ConnectionKnowledgeStore.CreateJoinRuleForPaths(connectionName, relationship.FromTable, relationship.FromColumn, relationship.ToTable, relationship.ToColumn, "INNER JOIN", False)
                                      rule.Source = "inferred"
                                      rule.DiscoveredAtUtc = DateTime.UtcNow
                                      ' Rules added earlier in this loop are checked too, so a
                                      ' relationship listed twice in the catalog is added once.
                                      If profile.JoinRules.Any(Function(existing) existing IsNot Nothing AndAlso existing.Matches(rule)) Then Continue For
                                      profile.JoinRules.Add(rule)
                                      added += 1
                                  Next
                                  ' The profile is written only when at least one rule was added.
                                  If added > 0 Then store.SaveProfile(profile, True)
                                  Return added
                              End Function).ConfigureAwait(False)
    End Function

End Class
