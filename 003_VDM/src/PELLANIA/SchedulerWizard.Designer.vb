Namespace PELLANIA
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents WizardControl1 As DevExpress.XtraWizard.WizardControl
    Friend WithEvents WelcomePage As DevExpress.XtraWizard.WelcomeWizardPage
    Friend WithEvents PageEmailAndAlerts As DevExpress.XtraWizard.WizardPage
    Friend WithEvents CompletionWizardPage1 As DevExpress.XtraWizard.CompletionWizardPage
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtJobName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkSeparateSession As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkNoDataNoExport As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl5 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CmbSuccessAlertProfile As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents ChkSuccessAlert As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl4 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CmbFailureAlertProfile As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents ChkFailureAlert As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl3 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CmbEmailDeliveryProfile As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents ChkEnableEmailDelivery As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents WizardPageDetails As DevExpress.XtraWizard.WizardPage
    Friend WithEvents TabControlDetails As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageDetailsPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageDetailsImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionDetailsPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionDetailsImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridDetailsImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents CmbConnection As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LabelControl6 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents ChkExportDetails As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl9 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDetailsDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkDetailsAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkDetailsAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl8 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDetailsExportLocation As DevExpress.XtraEditors.TextEdit
End Class
End Namespace
