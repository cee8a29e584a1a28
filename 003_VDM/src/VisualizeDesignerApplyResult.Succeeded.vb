Partial Public Class VisualizeDesignerApplyResult

    ''' <summary>
    ''' A finished native preview: its status, the data evidence it rests on (headed by the product
    ''' and intent it is traced under) and the id of the candidate kept for commit.
    ''' </summary>
    Friend Shared Function Succeeded(statusMarkdown As String, applied As Boolean, product As Product, intent As DashboardTracingIntent, evidence As List(Of VisualizeDesignerAssistantEvidence), candidateId As String, commitOutcomeUnknown As Boolean) As VisualizeDesignerApplyResult
        Dim rows = If(evidence, New List(Of VisualizeDesignerAssistantEvidence)())
        Return New VisualizeDesignerApplyResult With {
            .Success = applied,
            .StatusMarkdown = If(statusMarkdown, ""),
            .CandidateId = If(candidateId, ""),
            .CommitOutcomeUnknown = commitOutcomeUnknown,
            .RenderedEvidence = $"{product} {intent}: {rows.Count} evidence row(s)" & vbCrLf &
                String.Join(vbCrLf, rows.Take(64).Select(Function(row) row.ToString()))}
    End Function

End Class
