Namespace PELLANIA
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnChartMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartImageFilePath As DevExpress.XtraBars.BarButtonItem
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

End Class
End Namespace
