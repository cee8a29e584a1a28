''' <summary>
''' The repair path's schema lookup: one fresh build for the request, kept on the coordinator so
''' the repair prompt and the generation trace can read what it found.
''' </summary>
Partial Friend NotInheritable Class ReportBuilderSchemaLookupCoordinator

    Friend NotInheritable Class SchemaLookupDecision
        ''' <summary>How the schema went out: "broad", "focused" or "none".</summary>
        Public Property Scope As String = ""
        ''' <summary>The budget profile the selection used.</summary>
        Public Property ProfileId As String = ""
    End Class

    Friend NotInheritable Class SchemaLookupSelectedSchema
        Public Property TableCount As Integer
        Public Property TotalFieldCount As Integer
    End Class

    Friend NotInheritable Class SchemaLookupSelectionResult
        ''' <summary>Nothing when no table was selected.</summary>
        Public Property SelectedSchema As SchemaLookupSelectedSchema
    End Class

    Friend Property LastLookupSummary As String = ""
    Friend Property NormalizedSchemaContextPayload As String = ""
    Friend Property LastSchemaContextGuidance As String = ""
    Friend Property Decision As SchemaLookupDecision
    Friend Property SelectionResult As SchemaLookupSelectionResult

    ''' <summary>
    ''' Builds and traces the schema context for the request being repaired, reading the request
    ''' and the SQL that is open, then keeps its summary, prompt and coverage guidance.
    ''' </summary>
    Friend Async Function RunForManualRepairAsync(context As ReportBuilderRequestContext,
                                                  cancellationToken As Threading.CancellationToken) As Task
        Dim latestRequest = If(context?.EffectiveUserRequest, "")
        If String.IsNullOrWhiteSpace(latestRequest) Then latestRequest = If(context?.LatestUserMessage, "")
        Dim schemaResult = Await BuildAndTraceAsync(context, "manual_repair", latestRequest, If(context?.CurrentOpenedReportSql, ""), "", cancellationToken).ConfigureAwait(False)

        If schemaResult Is Nothing Then
            LastLookupSummary = "Schema lookup returned no context."
            NormalizedSchemaContextPayload = ""
            LastSchemaContextGuidance = ""
            Decision = Nothing
            SelectionResult = Nothing
            Return
        End If

        LastLookupSummary = $"Schema lookup ({schemaResult.DeliveryMode}): {schemaResult.SelectedTableCount:N0} of {schemaResult.CatalogTableCount:N0} tables and {schemaResult.SelectedColumnCount:N0} columns selected."
        NormalizedSchemaContextPayload = If(schemaResult.Prompt, "").Trim()
        LastSchemaContextGuidance = If(String.IsNullOrWhiteSpace(schemaResult.CoverageGap), "", "Schema coverage gap: " & schemaResult.CoverageGap.Trim())
        Decision = New SchemaLookupDecision With {.Scope = If(schemaResult.DeliveryMode, ""), .ProfileId = If(schemaResult.BudgetProfile, "")}
        SelectionResult = New SchemaLookupSelectionResult With {
            .SelectedSchema = If(schemaResult.SelectedTableCount > 0,
                                 New SchemaLookupSelectedSchema With {.TableCount = schemaResult.SelectedTableCount, .TotalFieldCount = schemaResult.SelectedColumnCount},
                                 Nothing)
        }
    End Function

End Class
