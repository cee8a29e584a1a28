''' <summary>
''' Hands each numbered stage of an MCP schema refresh to the callback its creator supplied.
''' </summary>
Friend NotInheritable Class VdmMcpSchemaRefreshProgress
    Implements IProgress(Of KnowledgeSchemaRefreshProgress)
    Private ReadOnly report As Action(Of Integer, String)

    Friend Sub New(report As Action(Of Integer, String))
        Me.report = report
    End Sub

    Friend Sub Stage(stepNumber As Integer, message As String)
        report?.Invoke(stepNumber, message)
    End Sub

    ' The retrieval index builder reports its steps (7 to 14 of the refresh) through IProgress.
    Private Sub ReportStep(value As KnowledgeSchemaRefreshProgress) Implements IProgress(Of KnowledgeSchemaRefreshProgress).Report
        Stage(value.StepNumber, value.StatusText & If(value.DetailText = "", "", ": " & value.DetailText))
    End Sub
End Class
