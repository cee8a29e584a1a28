' Connects the knowledge editor's ribbon buttons to asynchronous work on repair lessons, learning
' candidates, memory and join rules. Every click handler passes a status message and a
' task-producing lambda to one shared wrapper. The wrapper enters the busy state, awaits the work,
' and shows any exception's message instead of letting it escape the Async Sub handler. It then
' always leaves the busy state.
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Partial Public Class KnowledgeEditorForm
    Inherits RibbonForm

    ''' <summary>
    ''' Runs one knowledge operation while a busy message is shown. Failures are reported through
    ''' ShowError and are not rethrown, so callers never see them.
    ''' </summary>
    Private Async Function RunKnowledgeOperationAsync(message As String, operation As Func(Of Task)) As Task
        BeginKnowledgeBusyState(message)
        Try
            ' ConfigureAwait(True) resumes on the captured UI context, so ShowError and
            ' EndKnowledgeBusyState run back on the form's thread.
            Await operation().ConfigureAwait(True)
        Catch ex As Exception
            ShowError(ex.Message)
        Finally
            ' Runs after both success and failure, so the form never stays stuck in the busy
            ' state.
            EndKnowledgeBusyState()
        End Try
    End Function

    ''' <summary>
    ''' Each handler only supplies its message and operation; the wrapper handles busy-state and
    ''' error logic for all of them.
    ''' </summary>
    Private Async Sub RibbonBtnViewRepairLessons_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Refreshing repair lessons...",
            Function() RefreshRepairLessons()
        )
    End Sub

    Private Async Sub WRepairLessonRemove_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Removing repair lesson...",
            Function() DeleteRepairLessonAsync()
        )
    End Sub

    Private Async Sub WRepairLessonSetState_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Updating repair lesson state...",
            Function() ToggleDisableRepairLessonAsync()
        )
    End Sub

    Private Async Sub RibbonBtnLearningRefresh_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Refreshing learning candidates...",
            Function() RefreshLearningCandidates()
        )
    End Sub

    Private Async Sub RibbonBtnLearningPromote_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Promoting learning candidate...",
            Function() PromoteLearningCandidateAsync()
        )
    End Sub

    Private Async Sub RibbonBtnLearningDismiss_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Dismissing learning candidate...",
            Function() DismissLearningCandidateAsync()
        )
    End Sub

    Private Async Sub WLearningRemove_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Removing learning candidate...",
            Function() DeleteLearningCandidateAsync()
        )
    End Sub

    Private Async Sub RibbonBtnMemorySave_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Saving memory...",
            Function() SaveMemoryAsync()
        )
    End Sub

    Private Async Sub WMemoryRemove_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Removing memory...",
            Function() DeleteMemoryAsync()
        )
    End Sub

    Private Async Sub RibbonBtnRefreshJoinRules_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Refreshing discovered join rules...",
            Function() RefreshDiscoveredJoinsAsync()
        )
    End Sub

    ''' <summary>
    ''' The join-rule handlers use the same wrapper and never read their EventArgs parameter.
    ''' </summary>
    Private Async Sub WJoinRuleRemove_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Removing join rule...",
            Function() DeleteJoinRuleAsync()
        )
    End Sub
End Class
