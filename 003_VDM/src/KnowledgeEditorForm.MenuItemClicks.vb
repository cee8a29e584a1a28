' Turns ribbon clicks and editor changes in the knowledge editor into asynchronous knowledge
' operations. Most handlers pass a progress caption and a method delegate to
' RunKnowledgeOperationAsync, so the shared behaviour around each operation sits in that one
' helper. The validation, quarantine and health-action handlers skip that helper and await their
' own methods directly. Each handler is an Async Sub, so it yields back to the UI thread at its
' first Await, and nothing is returned for a caller to observe.
Imports DevExpress.Utils
Imports DevExpress.XtraWaitForm
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Alerter


Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Caption and delegate are paired here; the caption describes the work the delegate performs.
    ''' </summary>
    Private Async Sub miRefreshMemories_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Refreshing memories...", AddressOf RefreshMemoriesAsync)
    End Sub

    Private Async Sub miSaveSchemaVocabulary_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Saving schema vocabulary...", AddressOf SaveSchemaVocabularyAsync)
    End Sub

    Private Async Sub miRemoveSchemaVocabulary_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Removing schema vocabulary...", AddressOf DeleteSchemaVocabularyAsync)
    End Sub

    Private Async Sub miRefreshSchemaVocabulary_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Refreshing schema vocabulary...", AddressOf RefreshSchemaVocabularyAsync)
    End Sub

    ''' <summary>
    ''' False is passed to RevalidateKnowledgeQueriesAsync; that method decides what the flag
    ''' changes.
    ''' </summary>
    Private Async Sub miValidateAllKnowledgeRevalidate_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RevalidateKnowledgeQueriesAsync(False)
    End Sub

    Private Async Sub miValidateAllKnowledgeQuarantine_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await QuarantineAllInvalidKnowledgeAsync()
    End Sub

    Private Async Sub miApplyKnowledgeHealthAction_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await ApplySelectedKnowledgeHealthActionAsync()
    End Sub

    ''' <summary>
    ''' Triggered by a Changed event rather than a click, so every change raised by this control
    ''' starts a save.
    ''' </summary>
    Private Async Sub ribbonReportEx_Changed(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Saving example report...", AddressOf SaveExampleReportAsync)
    End Sub

    ''' <summary>
    ''' These handlers take plain EventArgs, so they can be attached to any EventHandler-shaped
    ''' event, not only ItemClick.
    ''' </summary>
    Private Async Sub miRemoveReportEx_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Removing example report...", AddressOf DeleteSelectedExampleReport)
    End Sub

    Private Async Sub miImportReportExVDM_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Importing VDM example reports...", AddressOf ImportVdmExampleReports)
    End Sub

    Private Async Sub miRefreshSuccessfulQueryHistory_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Refreshing successful query history...", AddressOf RefreshSuccessfulQueries)
    End Sub

    Private Async Sub btnRemoveSuccessfulQuery_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Removing successful query...", AddressOf DeleteSelectedSuccessfulQuery)
    End Sub

    Private Async Sub btnPromoteSuccessfulQuery_ItemClick(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Promoting successful query...", AddressOf PromoteSelectedSuccessfulQueryToExampleReport)
    End Sub

    ''' <summary>
    ''' Fires on each value change of the reuse editor, so every toggle starts an update of the
    ''' selected query.
    ''' </summary>
    Private Async Sub cleSuccessfulQueryReuseEnabled_EditValueChanged(sender As Object, e As EventArgs)
        Await RunKnowledgeOperationAsync("Updating successful query reuse state...", AddressOf DisableOrEnableSelectedSuccessfulQuery)
    End Sub

End Class
