Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnFRCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFilePath As DevExpress.XtraBars.BarButtonItem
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

End Class
