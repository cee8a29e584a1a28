Namespace PELLANIA
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents ChkPivotCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl13 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPivotDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkPivotAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkPivotAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl14 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl15 As DevExpress.XtraEditors.LabelControl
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
    Friend WithEvents WizardPageGauge As DevExpress.XtraWizard.WizardPage
    Friend WithEvents WizardPageChart As DevExpress.XtraWizard.WizardPage
    Friend WithEvents ChkChartRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl16 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtChartDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkChartAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkChartAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl17 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl18 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TabControlChart As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageChartPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartXLSX As DevExpress.XtraTab.XtraTabPage
End Class
End Namespace
