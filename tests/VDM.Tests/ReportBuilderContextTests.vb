' Bridgit's report builder: the context handed between its stages and the search of saved examples, through the program's own services.
Public Class ReportBuilderContextTests

    ' The conversation bridge of a turn whose latest message is unset still names the prior request.
    <Fact>
    Public Sub TheConversationBridgeNamesThePriorRequestWhenTheLatestMessageIsUnset()
        Dim context As New ReportBuilderRequestContext With {.PriorSubstantiveUserMessage = "orders by region", .LatestUserMessage = Nothing}
        Assert.Equal("Prior substantive user request: orders by region", ReportBuilderRuntimeContextService.BuildConversationBridgeContext(context))
    End Sub

    ' A saved example is found by a search that names its single-digit number.
    <Fact>
    Public Sub ASearchForTopFiveCustomersFindsTheTopFiveExample()
        Dim search As New ReportBuilderSavedExampleSearchService(New ReportBuilderSavedExampleSearchCallbacks() With {.NormalizeSearchText = AddressOf ReportBuilderKnowledgeTextScoringService.NormalizeSearchText})
        Dim topFive As New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Name = "Top 5 customers", .Sql = "SELECT name FROM customers LIMIT 5"}
        Dim regions As New SavedExampleQueryCandidate With {.SourceKind = "example_report", .Name = "Orders by region", .Sql = "SELECT region FROM orders"}
        Assert.Equal({topFive}, search.SearchCandidates("top 5 customers", {topFive, regions}))
    End Sub

End Class
