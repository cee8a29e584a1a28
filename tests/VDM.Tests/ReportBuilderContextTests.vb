' Bridgit's report builder: the context handed between its stages and the search of saved examples, through the program's own services.
Public Class ReportBuilderContextTests

    ' The conversation bridge of a turn whose latest message is unset still names the prior request.
    <Fact>
    Public Sub TheConversationBridgeNamesThePriorRequestWhenTheLatestMessageIsUnset()
        Dim context As New ReportBuilderRequestContext With {.PriorSubstantiveUserMessage = "orders by region", .LatestUserMessage = Nothing}
        Assert.Equal("Prior substantive user request: orders by region", ReportBuilderRuntimeContextService.BuildConversationBridgeContext(context))
    End Sub

End Class
