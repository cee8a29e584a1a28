' Handles ribbon button clicks for join rules, example reports and successful query history. Each
' handler passes a progress message and a reference to the method doing the work to the shared
' RunKnowledgeOperationAsync, so every action goes through that one wrapper. None of these
' handlers holds state or logic of its own.
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Makes the same call as the join-rule add handler but takes no event arguments, so code
    ''' outside a ribbon click can start a save.
    ''' </summary>
    Private Async Sub SaveJoinRule()
        Await RunKnowledgeOperationAsync("Saving join rule...", AddressOf SaveJoinRuleAsync)
    End Sub

    ''' <summary>
    ''' Because the handler is Async Sub, the ribbon's click event returns at the first Await and
    ''' does not wait for the save to finish.
    ''' </summary>
    Private Async Sub biJoinRuleAdd_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Saving join rule...", AddressOf SaveJoinRuleAsync)
    End Sub

    Private Async Sub biJoinRuleRemove_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Removing join rule...", AddressOf DeleteJoinRuleAsync)
    End Sub

    Private Async Sub biJoinRuleRefresh_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Refreshing discovered join rules...", AddressOf RefreshDiscoveredJoinsAsync)
    End Sub

    Private Async Sub biExampleReportSave_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Saving example report...", AddressOf AddExampleReportFromEditor)
    End Sub

    Private Async Sub biExampleReportRemove_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Removing example report...", AddressOf DeleteSelectedExampleReport)
    End Sub

    Private Async Sub biExampleReportImportVDM_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Importing VDM example reports...", AddressOf ImportVdmExampleReports)
    End Sub

    Private Async Sub biSuccessfulQueryRefresh_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Refreshing successful query history...", AddressOf RefreshSuccessfulQueries)
    End Sub

    Private Async Sub biSuccessfulQueryRemove_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Removing successful query...", AddressOf DeleteSelectedSuccessfulQuery)
    End Sub

    Private Async Sub biSuccessfulQueryPromote_ItemClick(sender As Object, e As ItemClickEventArgs)
        Await RunKnowledgeOperationAsync("Promoting successful query...", AddressOf PromoteSelectedSuccessfulQueryToExampleReport)
    End Sub

    Private Async Sub biSuccessfulQueryReuse_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' The same handler covers both disabling and enabling the selected query's reuse, so its
        ' progress message names neither.
        Await RunKnowledgeOperationAsync("Updating successful query reuse state...", AddressOf DisableOrEnableSelectedSuccessfulQuery)
    End Sub

End Class
