Namespace VDM
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnGaugeHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFilePath As DevExpress.XtraBars.BarButtonItem
End Class
End Namespace
