Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnGaugeTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryPDFFileName As DevExpress.XtraBars.BarButtonItem

End Class
