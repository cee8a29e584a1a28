Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents btnPivotMax As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotMIN As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotPreview As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnHidePivotFilter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAddUnboundField As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnEditFields As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnReloadFields As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnEnableGroupFooterSummary As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkUseSummaryTotals As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents btnEditGridExpressions As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MainMenuHome As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuFile As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarStaticItem1 As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents MainMenuRunQuery As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuAdvanced As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuAutoScheduler As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuOptions As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuSystem As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuTablesOrViews As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuMMOptions As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuViewOptions As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuExportPrint As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem34 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem35 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItemLegacyExport As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuHelp As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MainMenuSkins As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btneditexpressiondatatype As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SummaryMenuDataType As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btnSummaryDecimalType As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnSummaryIntegerType As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnSummaryBooleanType As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnSummaryDateTimeType As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents tssMasterJobName As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents btnReleaseNotes As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnUpdateNow As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents chkExpandableExcelGroups As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents BarButtonItem2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents editItemArgument As DevExpress.XtraBars.BarEditItem
    Friend WithEvents cmbArgument As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents editItemValue As DevExpress.XtraBars.BarEditItem
    Friend WithEvents cmbValue As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents btnApplyToolTipFormat As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents editItemSeries As DevExpress.XtraBars.BarEditItem
    Friend WithEvents cmbSeries As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
End Class
End Namespace
