Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnPivotTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotTextFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnPivotImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotImageFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryPDFFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSXFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryHTMLFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryMHTFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryRTFFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryDOCXFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryCSVFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents BtnSummaryTextFullName As DevExpress.XtraBars.BarButtonItem
End Class
