Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents btnExportPivotXLSX As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportPivotXLS As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportPivotRTF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents menuChartExport As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btnEditExpression As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAddColumnSummary As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnEditExpressionSummary As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents chkEnableGroupFooterDetails As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents btnExportGauge As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnDecimalType As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents msExpressionDataType As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btnIntegerType As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnBooleanType As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnDateTimeType As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnClearGridMemory As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnQuickAutoScheduleSetup As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnRemoveUnboundColumn As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnSummaryRemoveUnboundColumn As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MenuFormatColumnPivot As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btnPivotDateOption3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotDateOption4 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotDateOption5 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotDateOption6 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotAlignOption1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotAlignOption2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotSum As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotCount As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotAVG As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotMax As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotMIN As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPivotPreview As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnHidePivotFilter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAddUnboundField As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnEditFields As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnReloadFields As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnEnableGroupFooterSummary As DevExpress.XtraBars.BarCheckItem
End Class
