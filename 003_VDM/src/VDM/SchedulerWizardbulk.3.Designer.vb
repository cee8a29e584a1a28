Namespace VDM
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents PropertyDescriptionChartXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents WizardPageFinishedReport As DevExpress.XtraWizard.WizardPage
    Friend WithEvents ChkGaugeRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugeXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugeImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugeDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugeText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugeMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugeXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugeHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugeCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkGaugePDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl19 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtGaugeDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkGaugeAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkGaugeAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl20 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl21 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TabControlGauge As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageGaugePDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugePDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugePDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageGaugeXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageGaugeXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageGaugeHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageGaugeMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageGaugeRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionGaugeRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridGaugeRTF As DevExpress.XtraVerticalGrid.PropertyGridControl

End Class
End Namespace
