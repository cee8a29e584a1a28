Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents FBDExportLocation As FolderBrowserDialog
    Friend WithEvents BtnDetailsDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnSummaryDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnPivotDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnGaugeDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnChartDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnFRDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LblDetailsFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblSummaryFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblPivotFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblGaugeFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblChartFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblFinishedReportFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPowerShellText As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents ChkEnablePowerShellPostProcess As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents TxtCommandText As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents ChkEnableCommandPostProcessing As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents PMCommand As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BarManager1 As DevExpress.XtraBars.BarManager
    Friend WithEvents barDockControlTop As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlBottom As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlLeft As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlRight As DevExpress.XtraBars.BarDockControl
    Friend WithEvents BarSubItem1 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents DetailsPDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsPDFFullPath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsXLSMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsRTFFilePath As DevExpress.XtraBars.BarButtonItem

End Class
