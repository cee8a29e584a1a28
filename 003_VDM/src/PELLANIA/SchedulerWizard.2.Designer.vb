Namespace PELLANIA
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents PropertyGridSummaryText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents WizardPagePivot As DevExpress.XtraWizard.WizardPage
    Friend WithEvents ChkPivotRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl13 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPivotDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkPivotAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkPivotAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl14 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPivotExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl15 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPivotFileName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TabControlPivot As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPagePivotPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents WizardPageChart As DevExpress.XtraWizard.WizardPage
    Friend WithEvents ChkChartRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartDOCX As DevExpress.XtraEditors.CheckButton
End Class
End Namespace
