''' <summary>What applying a checkpoint gave: the designer's result, the revision it left, and the verification outcomes.</summary>
Friend NotInheritable Class FinishedReportDesignerCheckpointApplication
    Public Property Contract As FinishedReportDesignerAssistantContract
    Public Property Result As FinishedReportDesignerApplyResult
    Public Property Revision As String = ""
    Public Property Succeeded As Boolean
    Public Property VerificationMessages As New List(Of FinishedReportDesignerVerificationMessage)()
    Public Property ResultMessages As New List(Of String)()
    ''' <summary>A widget plan the designer hands back instead of applying; empty when it applied.</summary>
    Public Property CandidateWidgetPlanJson As String = ""
End Class
