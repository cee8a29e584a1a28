''' <summary>
''' Hands each numbered stage of an MCP schema refresh to the callback its creator supplied.
''' </summary>
Friend NotInheritable Class VdmMcpSchemaRefreshProgress
    Private ReadOnly report As Action(Of Integer, String)

    Friend Sub New(report As Action(Of Integer, String))
        Me.report = report
    End Sub

    Friend Sub Stage(stepNumber As Integer, message As String)
        report?.Invoke(stepNumber, message)
    End Sub
End Class
