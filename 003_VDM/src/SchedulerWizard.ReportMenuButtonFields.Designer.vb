Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnChartTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSXFullPath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFullName As DevExpress.XtraBars.BarButtonItem

End Class
