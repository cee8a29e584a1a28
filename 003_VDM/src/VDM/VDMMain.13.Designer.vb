Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents MenuGridPercentage As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnP1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnP2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnP3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MenuGridTextAlign As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnAlignLeft As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAlignRight As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MenuGridTime As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnTime1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTime2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTime3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnText As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnNone As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MenuFormatColumnSummary As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MenuFormatColumnDetails As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnRenameGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents lblSelectedGrid As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents BtnAlignCenter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents nbiViewOfViews As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NavPageViewOfViews As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents PnlVoVGrids As DevExpress.XtraEditors.PanelControl
    Friend WithEvents PropertyGridDescView As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridView As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyGridDescVoV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridVoV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents BtnAddVoVView As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PanelVoVs As DevExpress.XtraEditors.PanelControl
    Friend WithEvents BtnClearVoVLinks As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PropertyDescriptionSettings As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSettings As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents ChkAlternateRowColors As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents CpEvenRows As DevExpress.XtraBars.BarEditItem
    Friend WithEvents RepositoryItemColorPickEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemColorPickEdit
    Friend WithEvents CpOddRows As DevExpress.XtraBars.BarEditItem
    Friend WithEvents RepositoryItemColorPickEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemColorPickEdit
    Friend WithEvents RbnPageGridRows As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnOpenConnection As DevExpress.XtraBars.BarButtonItem
End Class
End Namespace
