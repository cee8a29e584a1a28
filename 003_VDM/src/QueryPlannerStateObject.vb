''' <summary>
''' The query planner's running state for one request: what it is asked for (intent), how the rows
''' are grouped and which condition filters them. SummarizeQueryPlannerStateObject turns it into
''' one line.
''' </summary>
Friend NotInheritable Class QueryPlannerStateObject
    Public Property intentText As String = ""
    Public Property groupByText As String = ""
    Public Property conditionText As String = ""
End Class
