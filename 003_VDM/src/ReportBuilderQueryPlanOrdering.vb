''' <summary>
''' Represents Report Builder Query Plan Ordering.
''' </summary>
Friend NotInheritable Class ReportBuilderQueryPlanOrdering
    Public Property Expression As String = ""
    ''' <summary>
    ''' Defaults to ascending when no direction is assigned.
    ''' </summary>
    Public Property Direction As String = "ASC"
End Class
