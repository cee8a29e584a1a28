Namespace VDM
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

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
    Friend WithEvents TxtJobName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtDetailsExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtDetailsFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtSummaryExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtSummaryFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtPivotExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtPivotFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtGaugeExportLocation As DevExpress.XtraEditors.ComboBoxEdit
End Class
End Namespace
