''' <summary>
''' Holds the structured result of a report-discovery turn: user reply, restated request, objective,
''' grain, lists of fields, filters, groupings and sorting, assumptions, open questions, schema
''' interests, next action and confidence. Lists start empty and strings start as empty, "unknown"
''' or "none", so a new instance holds no null collections.
''' </summary>
Friend NotInheritable Class ReportBuilderDiscoveryPayload

    Public Property userFacingReply As String = ""
    Public Property effectiveUserRequest As String = ""
    Public Property reportObjective As String = ""
    Public Property reportGrain As String = "unknown"
    Public Property outputFields As List(Of String) = New List(Of String)()
    Public Property filters As List(Of String) = New List(Of String)()
    Public Property groupings As List(Of String) = New List(Of String)()
    Public Property sorting As List(Of String) = New List(Of String)()
    Public Property assumptions As List(Of String) = New List(Of String)()
    Public Property unresolvedQuestions As List(Of String) = New List(Of String)()
    Public Property schemaInterests As List(Of String) = New List(Of String)()
    Public Property suggestedNextAction As String = "none"
    Public Property confidence As Integer

End Class
