Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Commands

Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Friend WithEvents btnAdvQueryPaste As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAdvQueryCut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PanelControl12 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents lblAdvQueryStatus As DevExpress.XtraEditors.LabelControl
    Friend WithEvents chkAutoCompleteFilterContains As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkAutoCompleteFilterStartsWith As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents btnAtTodayXYearsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnViewSqlQuery As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SplitContainerControl8 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents lstVariableFilters As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents PanelControl13 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents btnNewVariableFilter As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnRemoveVariableFilter As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PropertyGridVariableFilters As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents btnAddParameter As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnRemoveParameter As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PanelLinking As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents SplitContainerControl12 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents PropertyGridTable As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents btnAddTable As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnAtFirstDayThisMonth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtLastDayThisMonth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtLastDayXMonthsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtLastDayXMonthsOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents tvFiles As DevExpress.XtraTreeList.TreeList
    Friend WithEvents tbFSGS As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents tbPageFilter As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage3 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents txtHaving As DevExpress.XtraEditors.TextEdit
    Friend WithEvents treeListBand1 As TreeListBand
    Friend WithEvents RepositoryItemPopupContainerEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemPopupContainerEdit
    Friend WithEvents treeListBand2 As TreeListBand
    Friend WithEvents TLFilter As TreeList
    Friend WithEvents colFilter As TreeListColumn
    Friend WithEvents BehaviorManager1 As DevExpress.Utils.Behaviors.BehaviorManager
    Friend WithEvents ColOp As TreeListColumn
End Class
