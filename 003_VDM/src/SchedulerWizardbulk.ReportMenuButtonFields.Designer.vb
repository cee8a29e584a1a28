Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnChartImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartTextFilePath As DevExpress.XtraBars.BarButtonItem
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
End Class
