Partial Public Class FinishedReportDesignerAssistantContract

    ''' <summary>How the turn talks to the user: a proposal, an edit or a plain answer.</summary>
    Public Property interaction As String = ""

    ''' <summary>The report draft the turn proposes, as the model describes it.</summary>
    Public Property proposal As String = ""

    ''' <summary>The retained candidate the turn applies or verifies.</summary>
    Public Property checkpointId As String = ""

    ''' <summary>Checks the host is asked to run on the candidate before it is applied.</summary>
    Public Property verificationRequests As New List(Of FinishedReportDesignerVerificationRequest)()

    ''' <summary>Set when the turn approves a reviewed checkpoint as the final design.</summary>
    Public Property finalForRevision As FinishedReportDesignerFinalRevision

End Class

''' <summary>One check the host runs on a candidate: its id and what to verify.</summary>
Public Class FinishedReportDesignerVerificationRequest
    Public Property requestId As String = ""
    Public Property componentName As String = ""
    Public Property description As String = ""
End Class

''' <summary>The checkpoint approved as the final design, the proposal revision it answers, and the criteria it met.</summary>
Public Class FinishedReportDesignerFinalRevision
    Public Property checkpointId As String = ""
    Public Property proposalRevision As String = ""
    Public Property criteria As New List(Of String)()
End Class
