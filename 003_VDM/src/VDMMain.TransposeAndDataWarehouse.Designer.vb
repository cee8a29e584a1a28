Imports CoreWCF.Channels
Imports DevExpress.Charts.Model
Imports DevExpress.CodeParser
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors.Mask
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows

Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ChkTransposeSummary As BarCheckItem
    Friend WithEvents RepositoryItemCheckEdit2 As RepositoryItemCheckEdit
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
    Friend WithEvents SkinPaletteRibbonGalleryBarItem1 As SkinPaletteRibbonGalleryBarItem
    Friend WithEvents SVGCollectionDatatypes As DevExpress.Utils.SvgImageCollection
    Friend WithEvents SVGOperatorImageCollection As DevExpress.Utils.SvgImageCollection
    Friend WithEvents SVGParametersImageCollection As DevExpress.Utils.SvgImageCollection
    Friend WithEvents BtnEditMultiQueryNameSplitter As BarButtonItem
    Friend WithEvents TabControlParameters As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageParameters As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageVariableFilters As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents NbiBridgitAI As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents BtnAskBridgitAI_Logs As BarButtonItem
    Friend WithEvents PMLogs As PopupMenu
    Friend WithEvents BtnAskBridgit_Detail_Summary As BarButtonItem
    Friend WithEvents BtnAskBridgit_Summary As BarButtonItem
    Friend WithEvents SpellChecker1 As DevExpress.XtraSpellChecker.SpellChecker
    Friend WithEvents BtnAskBridgitAI_LogsService As BarButtonItem
    Friend WithEvents PMServiceLogs As PopupMenu
    Friend WithEvents BtnDeleteExpression As BarButtonItem
    Friend WithEvents PMExpressions As PopupMenu
    Friend WithEvents PropertyGridLink As PropertyGridControl
    Friend WithEvents BtnDeleteDBF As BarButtonItem
    Friend WithEvents PMDBFs As PopupMenu
    Friend WithEvents ChkDataWarehouseDetails As BarCheckItem
    Friend WithEvents RbnPageGroupDataWarehouse As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ChkDatawarehouseSummary As BarCheckItem
    Friend WithEvents ChkDataWarehouseAppendDetails As BarCheckItem
    Friend WithEvents ChkDatawarehouseAppendSummary As BarCheckItem
    Friend WithEvents EditItemDataWarehouseDetailsConnection As DevExpress.XtraBars.BarEditItem
    Friend WithEvents CmbDatawarehouseDetailsConnection As RepositoryItemComboBox
    Friend WithEvents EditItemDatawarehouseDetailsTable As DevExpress.XtraBars.BarEditItem
End Class
