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
End Class
