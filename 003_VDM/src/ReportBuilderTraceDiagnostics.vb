' Keeps the most recent turn trace for each connection in a process-wide dictionary and renders it
' as a plain-text report. Record overwrites the previous trace stored under the trimmed connection
' name, and TryGetLatest reads it back. FormatLatestForConnection chains that lookup into
' FormatTrace. Traces with a blank connection name are neither stored nor retrievable, and a
' missing trace formats as an empty string.
Imports System.Collections.Concurrent
Imports System.Text

''' <summary>
''' In-memory registry of the latest Ask Bridgit turn trace per connection.
''' Use only for observe/probe/telemetry diagnostics, never as model context.
''' </summary>
Friend Module ReportBuilderTraceDiagnosticsRegistry
    ''' <summary>
    ''' Keys ignore case, so "Sales" and "SALES" share one slot, and each connection holds only one
    ''' trace.
    ''' </summary>
    Private ReadOnly LatestByConnection As New ConcurrentDictionary(Of String, ReportBuilderTurnTrace)(StringComparer.OrdinalIgnoreCase)

    Friend Sub Record(trace As ReportBuilderTurnTrace)
        If trace Is Nothing Then
            Return
        End If

        Dim key = NormalizeConnectionKey(trace.ConnectionName)
        ' A blank or whitespace-only name gives an empty key, so the trace is dropped silently.
        If key.Length = 0 Then
            Return
        End If

        ' The update delegate ignores the existing trace, so whichever trace is recorded last
        ' replaces the stored one, whatever its start time.
        LatestByConnection.AddOrUpdate(key, trace, Function(existingKey, existingTrace) trace)
    End Sub

    Friend Function TryGetLatest(connectionName As String, ByRef trace As ReportBuilderTurnTrace) As Boolean
        ' Resetting the out parameter first means callers see Nothing when a blank name returns
        ' before the lookup.
        trace = Nothing

        Dim key = NormalizeConnectionKey(connectionName)
        If key.Length = 0 Then
            Return False
        End If

        Return LatestByConnection.TryGetValue(key, trace)
    End Function

    Private Function NormalizeConnectionKey(connectionName As String) As String
        ' Trimming here matches Record and TryGetLatest, so " Sales" and "Sales" find the same
        ' entry.
        Return (If(connectionName, "")).Trim()
    End Function
End Module

Friend Module ReportBuilderTraceDiagnosticsFormatter
    Friend Function FormatLatestForConnection(connectionName As String) As String
        Dim trace As ReportBuilderTurnTrace = Nothing
        ' An empty result covers both an unknown connection and a blank name.
        If Not ReportBuilderTraceDiagnosticsRegistry.TryGetLatest(connectionName, trace) OrElse trace Is Nothing Then
            Return ""
        End If

        Return FormatTrace(trace)
    End Function

    Friend Function FormatTrace(trace As ReportBuilderTurnTrace) As String
        If trace Is Nothing Then
            Return ""
        End If

        Dim builder As New StringBuilder()
        builder.AppendLine("Latest Ask Bridgit Turn Trace")
        builder.AppendLine($"Trace Id: {trace.TraceId}")
        builder.AppendLine($"Connection: {trace.ConnectionName}")
        ' The O format writes round-trip timestamps with full fractional seconds.
        builder.AppendLine($"Started UTC: {trace.StartedAtUtc:O}")
        If trace.CompletedAtUtc.HasValue Then
            builder.AppendLine($"Completed UTC: {trace.CompletedAtUtc.Value:O}")
        End If

        builder.AppendLine($"Intent: {trace.Routing.ResolvedIntent} / {trace.Routing.QueryAction} ({trace.Routing.ReasonCode})")
        builder.AppendLine($"Knowledge: examples={trace.Retrieval.ExampleReports.Count}, successful={trace.Retrieval.SuccessfulQueries.Count}, repairs={trace.Retrieval.RepairLessons.Count}, memories={trace.Retrieval.Memories.Count} ({trace.Retrieval.ReasonCode})")
        ' Each pair reads selected over catalog total, so tables=12/40 means 12 of the catalog's
        ' 40 tables were selected.
        builder.AppendLine($"Schema: {trace.SchemaSelection.DeliveryMode}, profile={trace.SchemaSelection.BudgetProfile}, tables={trace.SchemaSelection.SelectedTableCount}/{trace.SchemaSelection.CatalogTableCount}, columns={trace.SchemaSelection.SelectedColumnCount}/{trace.SchemaSelection.CatalogColumnCount}, omittedColumns={trace.SchemaSelection.OmittedColumnCount}")
        ' The optimizer line appears only when an optimization record exists and holds at least
        ' one decision.
        If trace.PayloadOptimization IsNot Nothing AndAlso trace.PayloadOptimization.Decisions.Count > 0 Then
            builder.AppendLine($"Payload Optimizer: {trace.PayloadOptimization.PolicyName} ({trace.PayloadOptimization.ReasonCode}), confidence={trace.PayloadOptimization.ConfidenceScore:0.00}")
        End If
        If trace.SchemaSelection.OmittedTables.Count > 0 Then
            builder.AppendLine("Omitted Tables: " & String.Join(", ", trace.SchemaSelection.OmittedTables))
        End If
        If trace.SchemaSelection.OmittedColumns.Count > 0 Then
            builder.AppendLine("Omitted Columns: " & String.Join(", ", trace.SchemaSelection.OmittedColumns))
        End If
        If Not String.IsNullOrWhiteSpace(trace.SchemaSelection.CoverageGap) Then
            builder.AppendLine("Coverage Gap: " & trace.SchemaSelection.CoverageGap)
        End If
        If trace.Validation.Count > 0 Then
            ' Only the final validation entry is shown, and earlier entries from the same turn are
            ' left out.
            Dim validation = trace.Validation.Last()
            builder.AppendLine($"Validation: {validation.Outcome} ({validation.ReasonCode}) issues={validation.IssueCount}")
        End If
        builder.AppendLine($"Repair: attempted={trace.Repair.Attempted}, attempts={trace.Repair.AttemptCount}, outcome={trace.Repair.Outcome} ({trace.Repair.ReasonCode})")
        builder.AppendLine($"Final: {trace.FinalDisposition.Disposition} ({trace.FinalDisposition.ReasonCode}), hasSql={trace.FinalDisposition.HasSql}, hasAnswer={trace.FinalDisposition.HasAnswer}")

        ' Trim removes the trailing newline left by the last AppendLine.
        Return builder.ToString().Trim()
    End Function
End Module
