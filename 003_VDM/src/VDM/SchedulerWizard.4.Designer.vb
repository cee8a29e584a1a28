Namespace VDM
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents DetailsDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarSubItem2 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryPDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryXLSMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem3 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotPDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotXLSMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem4 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartPDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem6 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugePDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugeXLSXMenu As DevExpress.XtraBars.BarSubItem
End Class
End Namespace
