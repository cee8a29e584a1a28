Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnSummaryXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFileName As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents TxtCC As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblCC As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtMailTo As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblTo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents WizardPageCombinedExport As DevExpress.XtraWizard.WizardPage
    Friend WithEvents LstControls As DevExpress.XtraEditors.CheckedListBoxControl

End Class
