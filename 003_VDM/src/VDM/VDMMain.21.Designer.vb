Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ChkUseNLQQuery As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkTransposeDetail As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ChkTransposeSummary As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents RepositoryItemCheckEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents CmbTransposedSummary As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents CmbTransposedDetails As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents DTPLogEndDate As DevExpress.XtraEditors.DateEdit
    Friend WithEvents DTPLogStartDate As DevExpress.XtraEditors.DateEdit
    Friend WithEvents LblLogsTo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CmbMultiQuery As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents BtnEditMultiQuerySplitter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MainMenuSubGroupingSorting As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuSubQuery As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuSubEmbed As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuSubPostQuery As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuSubDelete As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SkinPaletteRibbonGalleryBarItem1 As DevExpress.XtraBars.SkinPaletteRibbonGalleryBarItem
    Friend WithEvents SVGCollectionDatatypes As DevExpress.Utils.SvgImageCollection
    Friend WithEvents SVGOperatorImageCollection As DevExpress.Utils.SvgImageCollection
    Friend WithEvents SVGParametersImageCollection As DevExpress.Utils.SvgImageCollection
    Friend WithEvents BtnEditMultiQueryNameSplitter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents TabControlParameters As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageParameters As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageVariableFilters As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents NbiBridgitAI As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents BtnAskBridgitAI_Logs As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMLogs As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnAskBridgit_Detail_Summary As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAskBridgit_Summary As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SpellChecker1 As DevExpress.XtraSpellChecker.SpellChecker
    Friend WithEvents BtnAskBridgitAI_LogsService As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMServiceLogs As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnDeleteExpression As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMExpressions As DevExpress.XtraBars.PopupMenu
    Friend WithEvents PropertyGridLink As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents BtnDeleteDBF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMDBFs As DevExpress.XtraBars.PopupMenu
    Friend WithEvents ChkDataWarehouseDetails As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents RbnPageGroupDataWarehouse As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ChkDatawarehouseSummary As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ChkDataWarehouseAppendDetails As DevExpress.XtraBars.BarCheckItem
End Class
End Namespace
