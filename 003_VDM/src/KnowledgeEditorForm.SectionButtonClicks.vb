' Routes ribbon clicks for the knowledge editor's repair-lesson, learning-candidate, memory and
' schema-vocabulary actions to their operations. Every handler except the section refresh does the
' same thing: it passes a status message and a method reference to RunKnowledgeOperationAsync and
' awaits it. The busy message, tracking and error reporting for each action therefore live in that
' one method. The handlers keep no state of their own.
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

    ''' <summary>
    ''' This handler takes no parameters and has no Handles clause. VB's relaxed delegate conversion
    ''' still lets AddHandler attach it to an ItemClick event.
    ''' </summary>
    Private Async Sub AddRepairLessonButton_ItemClick()
        ' AddressOf only wraps RefreshRepairLessons in a delegate. RunKnowledgeOperationAsync
        ' decides when it runs, and the message text is independent of that target, so each can
        ' change without the other.
        Await RunKnowledgeOperationAsync("Refreshing repair lessons...", AddressOf RefreshRepairLessons)
    End Sub

    ''' <summary>
    ''' Each handler is Async Sub because the ItemClick event needs a Sub. The Await resumes on the
    ''' UI thread, and an exception that escapes RunKnowledgeOperationAsync is raised on the UI
    ''' synchronization context, not returned to any caller.
    ''' </summary>
    Private Async Sub RemoveRepairLessonButton_ItemClick(sender As Object, e As EventArgs) Handles RemoveRepairLessonButton.ItemClick
        ' The Handles clause attaches this handler whenever the form's WithEvents field
        ' RemoveRepairLessonButton is assigned, so it is wired without any AddHandler call.
        Await RunKnowledgeOperationAsync("Removing repair lesson...", AddressOf DeleteRepairLessonAsync)
    End Sub

    Private Async Sub ToggleRepairLessonActiveButton_ItemClick(sender As Object, e As EventArgs) Handles ToggleRepairLessonActiveButton.ItemClick
        Await RunKnowledgeOperationAsync("Updating repair lesson state...", AddressOf ToggleDisableRepairLessonAsync)
    End Sub

    ''' <summary>
    ''' A handler without a Handles clause, like this one and several below, runs only once it is
    ''' attached with AddHandler. A matching button alone does not call it.
    ''' </summary>
    Private Async Sub RefreshLearningCandidatesButton_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Refreshing learning candidates...", AddressOf RefreshLearningCandidates)
    End Sub

    Private Async Sub PromoteLearningCandidateButton_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Promoting learning candidate...", AddressOf PromoteLearningCandidateAsync)
    End Sub

    Private Async Sub DismissLearningCandidateButton_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Dismissing learning candidate...", AddressOf DismissLearningCandidateAsync)
    End Sub

    Private Async Sub RemoveMemoryButton_ItemClick(sender As Object, e As EventArgs) Handles RemoveMemoryButton.ItemClick
        Await RunKnowledgeOperationAsync("Removing learning candidate...", AddressOf DeleteLearningCandidateAsync)
    End Sub

    Private Async Sub SaveMemoryButton_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Saving memory...", AddressOf SaveMemoryAsync)
    End Sub

    ''' <summary>
    ''' Memory removal is wired to RemoveMemoryButtonNotes, while RemoveMemoryButton runs the
    ''' learning-candidate removal.
    ''' </summary>
    Private Async Sub RemoveMemoryButtonNotes_ItemClick(sender As Object, e As EventArgs) Handles RemoveMemoryButtonNotes.ItemClick
        ' The status message says memory, matching DeleteMemoryAsync. This differs from
        ' RemoveMemoryButton, whose message refers to learning candidates.
        Await RunKnowledgeOperationAsync("Removing memory...", AddressOf DeleteMemoryAsync)
    End Sub

    Private Async Sub RefreshMemoriesButton_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Refreshing memories...", AddressOf RefreshMemoriesAsync)
    End Sub

    Private Async Sub SaveSchemaVocabularyButton_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Saving schema vocabulary...", AddressOf SaveSchemaVocabularyAsync)
    End Sub

    Private Async Sub RemoveSchemaVocabularyButton_ItemClick(sender As Object, e As EventArgs) Handles RemoveSchemaVocabularyButton.ItemClick
        Await RunKnowledgeOperationAsync("Removing schema vocabulary...", AddressOf DeleteSchemaVocabularyAsync)
    End Sub

    Private Async Sub RefreshSchemaVocabularyButton_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Refreshing schema vocabulary...", AddressOf RefreshSchemaVocabularyAsync)
    End Sub

    ''' <summary>
    ''' This handler calls RefreshCurrentSectionAsync directly instead of going through
    ''' RunKnowledgeOperationAsync, so no progress message or tracking is added at this level.
    ''' </summary>
    Private Async Sub RefreshSectionButton_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RefreshSectionButton.ItemClick
        Await RefreshCurrentSectionAsync()
    End Sub

End Class
