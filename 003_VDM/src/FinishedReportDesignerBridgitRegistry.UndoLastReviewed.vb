Partial Friend Module FinishedReportDesignerBridgitRegistry

    ''' <summary>
    ''' Drops the chat's last reviewed checkpoint and returns the reviewed revision now in force.
    ''' Only the latest reviewed checkpoint is kept per chat, so none remains: Nothing.
    ''' </summary>
    Friend Function UndoLastReviewed(chatId As String) As String
        ClearCheckpoint(chatId)
        Return Nothing
    End Function

End Module
