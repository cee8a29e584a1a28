' Runs a data refresh after a design was committed and, if it throws, overwrites the result's
' warning, decides whether that warning is spoken, appends it to the status text and logs the
' failure.
Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Async Function RefreshCommittedVisualizeDesignerAsync(result As VisualizeDesignerApplyResult, refresh As Func(Of Task)) As Task
        Try
            Await refresh.Invoke()
        Catch ex As Exception
            ' Read before the next line overwrites the warning, since the overwrite would hide
            ' whether one was already going to be spoken.
            Dim hadSpokenWarning As Boolean = Not String.IsNullOrWhiteSpace(result.PostCommitWarning) AndAlso Not result.SuppressPostCommitWarningSpeech
            result.PostCommitWarning = "The design was applied, but its data refresh could not finish. Check the Designer and refresh its data before continuing."
            ' If an earlier warning was spoken, this stays False, so the new one is spoken too;
            ' otherwise silent-classified exceptions mute it.
            result.SuppressPostCommitWarningSpeech = Not hadSpokenWarning AndAlso IsSilentVisualizeDesignerRefreshException(ex)
            result.StatusMarkdown &= vbCrLf & vbCrLf & result.PostCommitWarning
            ' The exception is swallowed here, so callers see the failure only through the result.
            BridgitChatLogger.LogEvent(designerChatId, "visualize_designer.post_commit_refresh_failed", New With {
                result.StateRevision,
                .ExceptionType = ex.GetType().FullName,
                .Exception = ex.ToString(),
                result.SuppressPostCommitWarningSpeech
            }, "", "")
        End Try
    End Function

End Class
