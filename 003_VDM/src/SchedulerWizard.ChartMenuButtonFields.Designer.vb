Imports DevExpress.XtraBars

Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnDetailsMHTFilePath As BarButtonItem
    Friend WithEvents BtnDetailsMHTFileName As BarButtonItem
    Friend WithEvents BarStaticItem1 As BarStaticItem
    Friend WithEvents ChartXLSMenu As BarSubItem
    Friend WithEvents BtnChartPDFFullName As BarButtonItem
    Friend WithEvents BtnChartPDFFilePath As BarButtonItem
    Friend WithEvents BtnChartPDFFileName As BarButtonItem
    Friend WithEvents BtnChartHTMLFullName As BarButtonItem
    Friend WithEvents BtnChartHTMLFilePath As BarButtonItem
    Friend WithEvents BtnChartHTMLFileName As BarButtonItem
    Friend WithEvents BtnChartMHTFullName As BarButtonItem
    Friend WithEvents BtnChartMHTFilePath As BarButtonItem
    Friend WithEvents BtnChartMHTFileName As BarButtonItem
    Friend WithEvents BtnChartRTFFullName As BarButtonItem
    Friend WithEvents BtnChartRTFFilePath As BarButtonItem
    Friend WithEvents BtnChartDOCXFullName As BarButtonItem
    Friend WithEvents BtnChartDOCXFilePath As BarButtonItem
    Friend WithEvents BtnChartDOCXFileName As BarButtonItem
    Friend WithEvents BtnChartCSVFullName As BarButtonItem
    Friend WithEvents BtnChartCSVFilePath As BarButtonItem
    Friend WithEvents BtnChartCSVFileName As BarButtonItem
    Friend WithEvents BtnChartTextFullName As BarButtonItem
    Friend WithEvents BtnChartImageFullName As BarButtonItem
    Friend WithEvents BtnChartImageFilePath As BarButtonItem
    Friend WithEvents BtnChartImageFileName As BarButtonItem
    Friend WithEvents BtnChartRTFFileName As BarButtonItem
    Friend WithEvents BtnChartXLSXFullName As BarButtonItem
    Friend WithEvents BtnChartXLSXFilePath As BarButtonItem
    Friend WithEvents BtnChartXLSXFileName As BarButtonItem
    Friend WithEvents BtnChartXLSFullName As BarButtonItem
    Friend WithEvents BtnChartXLSFilePath As BarButtonItem
    Friend WithEvents BtnChartXLSFileName As BarButtonItem
    Friend WithEvents BtnChartTextFilePath As BarButtonItem
End Class
