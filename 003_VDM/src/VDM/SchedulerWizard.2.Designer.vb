Namespace VDM
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents ChkFinishedReportAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkFinishedReportAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl23 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl24 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportFileName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TabControlFinishedReport As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageFinishedReportPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents ChkExportFinishedReport As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkExportPivot As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkExportSummary As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkExportChart As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkInsights As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents BtnDetailExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnSummaryExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnPivotExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnChartExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnFRExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents FBDExportLocation As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents BtnDetailsDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnSummaryDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnPivotDateFormat As DevExpress.XtraEditors.SimpleButton
End Class
End Namespace
