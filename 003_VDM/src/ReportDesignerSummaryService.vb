''' <summary>Shows what the Finished Reports Designer's assistant is doing, stage by stage, in the designer's progress line.</summary>
Friend Module ReportDesignerSummaryService

    Friend Function PublishAssistantSummary(chatId As String, requestId As String, stage As String) As Task
        Return FinishedReportDesignerBridgitRegistry.ReportProgressAsync(chatId, stage, requestId)
    End Function

End Module
