''' <summary>
''' Holds the filters and paging for a log query. It carries optional identifiers, text filters and
''' a local-time range. Category and Severity default to "all", Offset starts at zero and Limit
''' defaults to 50 entries.
''' </summary>
Friend NotInheritable Class VdmMcpLogRequest
    Friend Property FileId As String
    Friend Property SnapshotId As String
    Friend Property ConnectionId As String
    Friend Property Category As String = "all"
    Friend Property Severity As String = "all"
    Friend Property ProcessId As Integer?
    Friend Property Appointment As String
    Friend Property AppointmentWindow As String
    Friend Property Job As String
    Friend Property View As String
    Friend Property Execution As String
    Friend Property FromLocal As Date?
    Friend Property ToLocal As Date?
    Friend Property Offset As Integer
    Friend Property Limit As Integer = 50
End Class
