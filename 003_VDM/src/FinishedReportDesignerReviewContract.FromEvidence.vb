' Builds a review of a rendered candidate only from the candidate's own evidence and the
' contract's design brief and operations; the chat service, client, messages and system-card flag
' are accepted but not read. Findings go into two lists: issues for what went wrong and
' missingEvidence for what was asked for but not shown. The only early return is for a missing
' candidate, so every other check can add entries. Approval is worked out last and holds only when
' both lists are empty.
Partial Public Class FinishedReportDesignerReviewContract

    ''' <summary>
    ''' Reviews a rendered candidate from the evidence its render gathered: failures and runtime
    ''' issues are issues; requested calculations, exports and scripts without evidence, or a draft
    ''' with no pages, are missing evidence. Approved when neither list has entries.
    ''' </summary>
    Friend Shared Function Create(service As FinishedReportDesignerChatService, client As Microsoft.Extensions.AI.IChatClient, messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage), contract As FinishedReportDesignerAssistantContract, candidate As FinishedReportDesignerApplyResult, hasSystemCardMetadata As Boolean) As FinishedReportDesignerReviewContract
        ' Both lists start empty, so a review that gains no entries below ends up approved.
        Dim review As New FinishedReportDesignerReviewContract()
        If candidate Is Nothing Then
            review.issues.Add("No rendered candidate was supplied for review.")
            Return review
        End If
        ' The candidate's own error text is preferred; the generic sentence is used only when that
        ' text is blank.
        If Not candidate.Success Then review.issues.Add(If(String.IsNullOrWhiteSpace(candidate.ErrorMessage), "The candidate did not render.", candidate.ErrorMessage))
        If candidate.RenderFailure IsNot Nothing Then review.issues.Add($"{candidate.RenderFailure.Phase} failed in {candidate.RenderFailure.Component}: {candidate.RenderFailure.Message}")
        review.issues.AddRange(candidate.RuntimeCompatibilityIssues)
        ' An empty draft counts only after a successful render, so a failed render is not reported
        ' both as an issue and as missing pages.
        If candidate.Success AndAlso candidate.PageCount = 0 Then review.missingEvidence.Add("The draft rendered no pages.")
        Dim brief = contract?.designBrief
        ' A null brief or list counts as zero requests, so no evidence is demanded. For example,
        ' two calculations with no arithmetic evidence add one entry.
        If If(brief?.calculations?.Count, 0) > 0 AndAlso candidate.ArithmeticEvidence.Count = 0 Then review.missingEvidence.Add("No arithmetic evidence for the requested calculations.")
        If If(brief?.exportTargets?.Count, 0) > 0 AndAlso candidate.ExportEvidence.Count = 0 Then review.missingEvidence.Add("No export evidence for: " & String.Join(", ", brief.exportTargets))
        ' Any operation with non-blank script source demands script evidence, however many scripts
        ' there are.
        If If(contract?.operations, New List(Of FinishedReportDesignerOperation)()).Any(Function(op) Not String.IsNullOrWhiteSpace(op.scriptSource)) AndAlso candidate.ScriptEvidence.Count = 0 Then review.missingEvidence.Add("No script evidence for the report scripts.")
        ' Observations are for information only. For example, 3 pages, 5 operations and 2 areas
        ' give "3 page(s) rendered, 5 operation(s) applied, 2 preview area(s) covered." and do not
        ' affect approval.
        review.observations = $"{candidate.PageCount} page(s) rendered, {candidate.AppliedOperationCount} operation(s) applied, {candidate.PreviewCoverage.Count} preview area(s) covered."
        review.approved = review.issues.Count = 0 AndAlso review.missingEvidence.Count = 0
        Return review
    End Function

End Class
