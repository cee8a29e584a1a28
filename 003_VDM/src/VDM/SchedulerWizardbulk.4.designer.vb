Namespace VDM
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents TabPageGaugeDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageGaugeCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageGaugeText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageGaugeImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents ChkFinishedReportRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl22 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkFinishedReportAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkFinishedReportAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl23 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl24 As DevExpress.XtraEditors.LabelControl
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
End Class
End Namespace
