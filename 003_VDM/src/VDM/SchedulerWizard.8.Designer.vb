Namespace VDM
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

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
    Friend WithEvents LblCombinedFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnCombinedDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCombinedExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl25 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkCombinedAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkCombinedAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl26 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl27 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedFileName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkCombinedExport As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents BarSubItem7 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnCombinedExportFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ChkAttachFile As DevExpress.XtraEditors.CheckEdit
End Class
End Namespace
