Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents RepositoryItemRadioGroup2 As DevExpress.XtraEditors.Repository.RepositoryItemRadioGroup
    Friend WithEvents chkDefaultDetails As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkDefaultSummary As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkDefaultPivot As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkDefaultTotals As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkDefaultCharting As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkDefaultGauges As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkDefaultMaps As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkDefaultVisualize As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkDefaultFinishedReporting As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents nbiFinishedReportingViewer As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiFinishedReportingDesigner As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents ImageCollection1 As DevExpress.Utils.ImageCollection
    Friend WithEvents txtSQLAdvancedDetails As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents SplitContainerControl11 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents tvAdvQueryFiles As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TreeListColumn2 As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents tvAdvQueryFields As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TreeListColumn3 As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents AdvancedQueryCategory As DevExpress.XtraBars.Ribbon.RibbonPageCategory
    Friend WithEvents chkAutoComplete As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents rbnPageAdvQueryOptions As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents rbnPageGroupQueryOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnAdvQueryUndo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAdvQueryRedo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rbnPageGroupAdvTextOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnAdvQueryCopy As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAdvQueryPaste As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAdvQueryCut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PanelControl12 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents lblAdvQueryStatus As DevExpress.XtraEditors.LabelControl
    Friend WithEvents chkAutoCompleteFilterContains As DevExpress.XtraBars.BarCheckItem

End Class
End Namespace
