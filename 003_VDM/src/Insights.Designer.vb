Partial Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    Friend WithEvents RibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroupPages As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonStatusBar As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents BtnAddPage As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavigationPage1 As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents PopupMenuPages As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnRenamePage As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddDetailGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddSummaryGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddPivotGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddChart As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddGauge As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddVisualization As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddFinishedReport As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroupControls As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents LstTemplates As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnTemplate1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTemplate2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTemplate3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTemplate4 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTemplate5 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents OpenFileDialogInsights As OpenFileDialog
    Friend WithEvents BtnDeletePage As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavBarControlInsights As DevExpress.XtraNavBar.NavBarControl
    Friend WithEvents NavigationPaneInsights As DevExpress.XtraBars.Navigation.NavigationFrame
    Friend WithEvents BtnAddGroup As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRenameGroup As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroups As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents TxtStatus As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents BtnDeleteGroup As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SvgImageCollection1 As DevExpress.Utils.SvgImageCollection
    Friend WithEvents BtnSelectData As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSave As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnOpen As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageGroupInsightsOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnSaveAs As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnReturnToMain As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPrintPreview As DevExpress.XtraBars.BarButtonItem
End Class
