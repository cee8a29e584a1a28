''' <summary>
''' Carries the filter, time-range and paging values for one log query.
''' </summary>
Friend NotInheritable Class VdmMcpLogRequest

    Public Sub New()
        ' Category and Severity start as "all" and Limit as 50; Offset starts at zero, and every
        ' other property starts as Nothing.
        Category = "all"
        Severity = "all"
        Limit = 50
    End Sub

    Friend Property FileId As String
    Friend Property SnapshotId As String
    Friend Property ConnectionId As String
    Friend Property Category As String
    Friend Property Severity As String
    Friend Property ProcessId As Integer?
    Friend Property Appointment As String
    Friend Property AppointmentWindow As String
    Friend Property Job As String
    Friend Property View As String
    Friend Property Execution As String
    ''' <summary>
    ''' Both ends of the time range are nullable, so either end can be left unset.
    ''' </summary>
    Friend Property FromLocal As Date?
    Friend Property ToLocal As Date?
    Friend Property Offset As Integer
    Friend Property Limit As Integer

End Class
