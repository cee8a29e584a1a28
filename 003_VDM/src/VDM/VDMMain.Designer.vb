Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents InsertMasterDeskListMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents StandardFilterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SummaryToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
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

End Class
End Namespace
