Namespace VDM
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm


    Friend WithEvents LabelControl7 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDetailsFileName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkDetailsRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents WizardPageSummary As DevExpress.XtraWizard.WizardPage
    Friend WithEvents ChkSummaryRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl10 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSummaryDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkSummaryAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkSummaryAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl11 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSummaryExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl12 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSummaryFileName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TabControlSummary As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageSummaryPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
End Class
End Namespace
