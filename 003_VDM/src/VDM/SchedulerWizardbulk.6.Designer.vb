Namespace VDM
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnDetailsXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsRTFLFileName As DevExpress.XtraBars.BarButtonItem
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

End Class
End Namespace
