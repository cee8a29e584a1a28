' Re-checks a chosen subset of a profile's saved successful queries against a validator and
' updates each query object in place according to the verdict. Revalidate filters the profile's
' queries by id, asks the validator about each query's SQL, and marks it passed (refreshing its
' schema fingerprint), quarantined (stamping a disabled time and reason) or unchanged, appending a
' history event only for the first two. The batch result gathers one item per processed query and
' sets Changed when any query was modified, so the caller knows the profile needs saving.
' ReportBuilderKnowledgeCompatibilityValidator adapts the report-builder database check to the
' validator interface Revalidate consumes.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading

Public NotInheritable Class ConnectionKnowledgeRevalidationService

    Public Function Revalidate(profile As ConnectionKnowledgeProfile,
                               queryIds As IEnumerable(Of String),
                               connectionName As String,
                               currentSchemaFingerprint As String,
                               validator As IKnowledgeCompatibilityValidator,
                               cancellationToken As CancellationToken,
                               Optional progress As Action(Of Integer, Integer, KnowledgeSuccessfulQuery) = Nothing) As KnowledgeQueryRevalidationBatchResult

        Dim result As New KnowledgeQueryRevalidationBatchResult()
        ' Without a profile or validator nothing can be checked, so a result with no items comes
        ' back.
        If profile Is Nothing OrElse validator Is Nothing Then
            Return result
        End If

        ' Ids match case-insensitively and duplicates collapse; a Nothing list selects no queries.
        ' Processing order follows the profile's list, not the order of queryIds.
        Dim selected = New HashSet(Of String)(If(queryIds, Enumerable.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)
        Dim queries = If(profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)()).
            Where(Function(query) query IsNot Nothing AndAlso selected.Contains(query.Id)).ToList()
        For index As Integer = 0 To queries.Count - 1
            ' Cancellation is checked before and again after the progress callback, so a cancel
            ' raised inside the callback stops the loop before that query is validated; queries
            ' already processed keep their changes and items.
            If cancellationToken.IsCancellationRequested Then
                result.Cancelled = True
                Exit For
            End If

            Dim query = queries(index)
            ' Progress is 1-based: for three selected queries the calls are (1,3,q1), (2,3,q2),
            ' (3,3,q3).
            progress?.Invoke(index + 1, queries.Count, query)
            If cancellationToken.IsCancellationRequested Then
                result.Cancelled = True
                Exit For
            End If
            Dim validation = validator.Validate(connectionName, query.Sql)
            Dim item = New KnowledgeQueryRevalidationItemResult With {
                .QueryId = query.Id,
                .DisplayName = FirstNonEmpty(query.Description, query.UserRequest, query.Id),
                .Explanation = If(validation?.Summary, "").Trim()}

            ' A pass counts only when the validator checked the full result shape; a pass under
            ' any other scope falls through to unchanged.
            If validation IsNot Nothing AndAlso validation.Outcome = KnowledgeCompatibilityValidationOutcome.Passed AndAlso
               String.Equals(validation.ValidationScope, "full_result_shape", StringComparison.OrdinalIgnoreCase) Then
                query.SchemaFingerprint = If(currentSchemaFingerprint, "").Trim()
                query.ValidationSource = "knowledge_health_revalidation"
                AddValidationHistory(query, validation, currentSchemaFingerprint, "passed")
                item.Disposition = "passed"
                result.Changed = True
            ElseIf validation IsNot Nothing AndAlso validation.Outcome = KnowledgeCompatibilityValidationOutcome.Failed Then
                query.DisabledAtUtc = DateTime.UtcNow
                query.DisabledReason = $"Health revalidation failed: {item.Explanation}"
                AddValidationHistory(query, validation, currentSchemaFingerprint, "failed")
                item.Disposition = "quarantined"
                result.Changed = True
            Else
                item.Disposition = "unchanged"
                If String.IsNullOrWhiteSpace(item.Explanation) Then
                    item.Explanation = "Normal execution is required to validate this query."
                End If
            End If
            result.Items.Add(item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Creates the history list on first use, then appends one event stamped with the current UTC
    ''' time, the trimmed fingerprint and summary, and a row count of zero.
    ''' </summary>
    Private Shared Sub AddValidationHistory(query As KnowledgeSuccessfulQuery,
                                            validation As KnowledgeCompatibilityValidationResult,
                                            schemaFingerprint As String,
                                            outcome As String)
        If query.ValidationHistory Is Nothing Then
            query.ValidationHistory = New List(Of KnowledgeSuccessfulQueryValidationEvent)()
        End If
        query.ValidationHistory.Add(New KnowledgeSuccessfulQueryValidationEvent With {
            .ValidatedAtUtc = DateTime.UtcNow,
            .ValidationSource = "knowledge_health_revalidation",
            .ProviderKind = FirstNonEmpty(validation?.ProviderKind, query.ProviderKind),
            .ProviderVersion = query.ProviderVersion,
            .SchemaFingerprint = If(schemaFingerprint, "").Trim(),
            .Outcome = outcome,
            .IssueSummary = If(validation?.Summary, "").Trim(),
            .ResultRowCount = 0})
    End Sub

    ''' <summary>
    ''' Returns the first value that is not blank, trimmed, or "" when none qualifies; for example
    ''' ("  ", Nothing, " q7 ") gives "q7".
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values As String()) As String
        If values Is Nothing Then
            Return ""
        End If
        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Next
        Return ""
    End Function

End Class

''' <summary>
''' Maps the report-builder validation into the knowledge validator interface used by Revalidate.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeCompatibilityValidator
    Implements IKnowledgeCompatibilityValidator

    Public Function Validate(connectionName As String, sql As String) As KnowledgeCompatibilityValidationResult Implements IKnowledgeCompatibilityValidator.Validate
        Dim validation = New ReportBuilderDatabaseValidationService().Validate(connectionName, sql, "knowledge-health", 3)
        ' Any report-builder outcome other than Passed or Failed becomes Unchanged, which
        ' Revalidate reports as unchanged.
        Dim outcome As KnowledgeCompatibilityValidationOutcome = KnowledgeCompatibilityValidationOutcome.Unchanged
        If validation.Outcome = ReportBuilderTypeValidationOutcome.Passed Then
            outcome = KnowledgeCompatibilityValidationOutcome.Passed
        ElseIf validation.Outcome = ReportBuilderTypeValidationOutcome.Failed Then
            outcome = KnowledgeCompatibilityValidationOutcome.Failed
        End If
        Return New KnowledgeCompatibilityValidationResult With {
            .Outcome = outcome,
            .ProviderKind = validation.ProviderKind,
            .ValidationScope = validation.ValidationScope,
            .Summary = validation.Summary}
    End Function

End Class
