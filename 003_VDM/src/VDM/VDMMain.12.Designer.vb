Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents BarEditItemCmbGrid As DevExpress.XtraBars.BarEditItem
    Friend WithEvents CmbGrids As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents BtnExpandAllGroups As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageGridGrouping As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnClearAllGroups As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCollapseAllGroups As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnShowFindPanel As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnHideFindPanel As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnShowFilterEditor As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageGridFilter As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnBestFitAllColumns As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnBestFitColumn As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnShowColumnChooser As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageGridColumns As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnShowAutoFilter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnHideAutoFilter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnClearFilter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents GridCurrencyMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents RbnPageGridFormat As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BarSubItem1 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnC0 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnC2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MenuGridDate As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDate1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDate2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDate3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDate4 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDate5 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDate6 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDate7 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MenuGridNumeric As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnNumeric1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnNumeric2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnNumeric3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnNumeric4 As DevExpress.XtraBars.BarButtonItem
End Class
End Namespace
