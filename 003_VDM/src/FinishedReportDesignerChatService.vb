''' <summary>The Finished Report Designer's chat texts and the review it runs on candidates.</summary>
Friend NotInheritable Class FinishedReportDesignerChatService

    Public Shared ReadOnly Property Current As New FinishedReportDesignerChatService()

    Private Sub New()
    End Sub

    ''' <summary>The reply shown when the final review passes: the criteria the design met, one a line.</summary>
    Public Shared Function ReviewApprovedContent(criteria As IEnumerable(Of String)) As String
        Dim met = If(criteria, Enumerable.Empty(Of String)()).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).ToList()
        If met.Count = 0 Then Return "The report passed its final review and has been applied."
        Return "The report passed its final review and has been applied. It meets:" & vbCrLf & String.Join(vbCrLf, met.Select(Function(item) "- " & item.Trim()))
    End Function

End Class
