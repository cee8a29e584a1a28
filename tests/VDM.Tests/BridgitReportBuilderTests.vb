' Bridgit's Report Builder: how it checks and queues the SQL of a chat turn, through the program's own services.
Public Class BridgitReportBuilderTests

    ' A run queued on the Advanced Query path with no SQL to apply keeps the query the chat is working on.
    <Fact>
    Public Sub ARunQueuedWithNoSqlToApplyKeepsTheChatsQuery()
        Dim chat As New BuilderChatContext With {.ChatId = "run-" & Guid.NewGuid().ToString("N"), .ConnectionName = "Sales", .ViewName = "Orders"}
        chat.WorkingContext.ActiveQueryArtifact.CurrentSql = "SELECT OrderId, Total FROM Orders"
        BuilderChatContextRegistry.Upsert(chat)
        Try
            Assert.True(New ReportBuilderOpenedReportRunService(Nothing).QueueRun(chat.ChatId, ""))
            Assert.Equal("SELECT OrderId, Total FROM Orders", chat.WorkingContext.ActiveQueryArtifact.CurrentSql)
        Finally
            BuilderChatContextRegistry.Remove(chat.ChatId)
        End Try
    End Sub

    ' A join condition extended as the user asked is the requested edit, though the new condition holds the old one.
    <Fact>
    Public Sub AJoinConditionExtendedAsAskedPassesTheEditCheck()
        Dim context As New ReportBuilderRequestContext With {
            .LatestUserMessage = "Change the join from o.CustomerId = c.CustomerId to o.CustomerId = c.CustomerId AND o.RegionId = c.RegionId"
        }
        Dim sql = "SELECT o.OrderId, c.Name FROM Orders o JOIN Customers c ON o.CustomerId = c.CustomerId AND o.RegionId = c.RegionId"
        Assert.Equal("", ReportBuilderExplicitSqlEditValidationService.ValidateReplacementRequest(context, sql))
    End Sub
End Class
