Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents btnAddItems As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents nbiParameters As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents PanelControl10 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents txtNumberOfParameterPages As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl17 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents ParameterScrollableControl As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents PanelJob As DevExpress.XtraEditors.PanelControl
    Friend WithEvents cmbDefaultControls As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents RepositoryItemTextEdit3 As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents baritemDefaultControl As DevExpress.XtraBars.BarLinkContainerItem
    Friend WithEvents RepositoryItemCheckEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents RepositoryItemRadioGroup1 As DevExpress.XtraEditors.Repository.RepositoryItemRadioGroup
    Friend WithEvents RepositoryItemTextEdit4 As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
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
    Friend WithEvents tvAdvQueryFields As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TreeListColumn3 As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents AdvancedQueryCategory As DevExpress.XtraBars.Ribbon.RibbonPageCategory
    Friend WithEvents chkAutoComplete As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkAdvQueryWordWrap As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents rbnPageAdvQueryOptions As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents rbnPageGroupQueryOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnAdvQueryUndo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAdvQueryRedo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rbnPageGroupAdvTextOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnAdvQueryCopy As DevExpress.XtraBars.BarButtonItem
End Class
