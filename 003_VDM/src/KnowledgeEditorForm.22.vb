Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports Microsoft.Data.SqlClient
Imports Newtonsoft.Json
Imports DevExpress.Data.Filtering

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Async Sub AddRepairLessonButton_ItemClick()
        Await RunKnowledgeOperationAsync("Refreshing repair lessons...", AddressOf LoadRepairLessonsAsync)
    End Sub

    ''' <summary>
    ''' Each handler is Async Sub because the ItemClick event needs a Sub. The Await resumes on the
    ''' UI thread, and an exception that escapes RunKnowledgeOperationAsync is raised on the UI
    ''' synchronization context, not returned to any caller.
    ''' </summary>
    Private Async Sub RemoveRepairLessonButton_ItemClick(sender As Object, e As EventArgs) Handles RemoveRepairLessonButton.ItemClick
        Await RunKnowledgeOperationAsync("Removing repair lesson...", AddressOf RemoveSelectedRepairLessonAsync)
    End Sub

    Private Async Sub ToggleRepairLessonActiveButton_ItemClick(sender As Object, e As EventArgs) Handles ToggleRepairLessonActiveButton.ItemClick
        Await RunKnowledgeOperationAsync("Updating repair lesson state...", AddressOf ToggleSelectedRepairLessonActivationAsync)
    End Sub

    Private Async Sub RefreshLearningCandidatesButton_ItemClick(sender As Object, e As EventArgs) Handles RefreshLearningCandidatesButton.ItemClick
        Await RunKnowledgeOperationAsync("Refreshing learning candidates...", AddressOf LoadLearningCandidatesAsync)
    End Sub

    Private Async Sub PromoteLearningCandidateButton_ItemClick(sender As Object, e As EventArgs) Handles PromoteLearningCandidateButton.ItemClick
        Await RunKnowledgeOperationAsync("Promoting learning candidate...", AddressOf PromoteSelectedLearningCandidateAsync)
    End Sub

    Private Async Sub DismissLearningCandidateButton_ItemClick(sender As Object, e As EventArgs) Handles DismissLearningCandidateButton.ItemClick
        Await RunKnowledgeOperationAsync("Dismissing learning candidate...", AddressOf DismissSelectedLearningCandidateAsync)
    End Sub

    Private Async Sub RemoveMemoryButton_ItemClick(sender As Object, e As EventArgs) Handles RemoveMemoryButton.ItemClick
        Await RunKnowledgeOperationAsync("Removing learning candidate...", AddressOf RemoveSelectedLearningCandidateAsync)
    End Sub

    Private Async Sub SaveMemoryButton_ItemClick(sender As Object, e As EventArgs) Handles SaveMemoryButton.ItemClick
        Await RunKnowledgeOperationAsync("Saving memory...", AddressOf SaveMemoryAsync)
    End Sub

    ''' <summary>
    ''' Memory removal is wired to RemoveMemoryButtonNotes, while RemoveMemoryButton runs the
    ''' learning-candidate removal.
    ''' </summary>
    Private Async Sub RemoveMemoryButtonNotes_ItemClick(sender As Object, e As EventArgs) Handles RemoveMemoryButtonNotes.ItemClick
        Await RunKnowledgeOperationAsync("Removing memory...", AddressOf RemoveSelectedMemoryAsync)
    End Sub

    Private Async Sub RefreshMemoriesButton_ItemClick(sender As Object, e As EventArgs) Handles RefreshMemoriesButton.ItemClick
        Await RunKnowledgeOperationAsync("Refreshing memories...", AddressOf LoadMemoriesAsync)
    End Sub

    Private Async Sub SaveSchemaVocabularyButton_ItemClick(sender As Object, e As EventArgs) Handles SaveSchemaVocabularyButton.ItemClick
        Await RunKnowledgeOperationAsync("Saving schema vocabulary...", AddressOf SaveSelectedSchemaVocabularyAsync)
    End Sub

    Private Async Sub RemoveSchemaVocabularyButton_ItemClick(sender As Object, e As EventArgs) Handles RemoveSchemaVocabularyButton.ItemClick
        Await RunKnowledgeOperationAsync("Removing schema vocabulary...", AddressOf RemoveSelectedSchemaVocabularyAsync)
    End Sub

    Private Async Sub RefreshSchemaVocabularyButton_ItemClick(sender As Object, e As EventArgs) Handles RefreshSchemaVocabularyButton.ItemClick
        Await RunKnowledgeOperationAsync("Refreshing schema vocabulary...", AddressOf LoadSchemaVocabularyAsync)
    End Sub

    ''' <summary>
    ''' This handler calls RefreshCurrentSectionAsync directly instead of going through
    ''' RunKnowledgeOperationAsync, so no progress message or tracking is added at this level.
    ''' </summary>
    Private Async Sub RefreshSectionButton_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RefreshSectionButton.ItemClick
        Await RefreshCurrentSectionAsync()
    End Sub

End Class
