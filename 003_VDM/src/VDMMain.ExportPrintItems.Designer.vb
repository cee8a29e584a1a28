Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents btnResetSize As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnFilterGreaterThan As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnFilterGreaterThanOrEqual As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnFilterLessThan As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnFilterLessThanOrEqual As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFilterNotEqual As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnFilterEqual As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnEditFilter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAdvancedFiltering As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAddColumnDetails As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportDetailsXLSX As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportDetailsXLS As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportDetailsRTF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportSummaryPDF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportSummaryHTML As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportSummaryCSV As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportSummaryXLSX As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportSummaryXLS As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportSummaryRTF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportChartXLSX As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportChartPDF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportChartHTML As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportChartImage As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportChartXLS As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportChartRTF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnMainPrintList As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPrintDetails As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPrintSummary As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPrintChart As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents menuDetailsExport As DevExpress.XtraBars.BarSubItem
    Friend WithEvents menuSummaryExport As DevExpress.XtraBars.BarSubItem
    Friend WithEvents menuPivotExport As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btnExportPivotPDF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportPivotHTML As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportPivotCSV As DevExpress.XtraBars.BarButtonItem
End Class
