Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents GaugeMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugeRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugeDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugeCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugeTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugeImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem5 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRPDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRXLSMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents FRImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents DetailsMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarStaticItem1 As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents ChartXLSMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnChartPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartMHTFilePath As DevExpress.XtraBars.BarButtonItem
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
End Class
