Namespace VDM
Partial Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnACETestConnection As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl37 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtACEAPIKey As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtACEReportName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl36 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtParameter As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl38 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDataServiceConnector As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkUseDataServiceConnector As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LblDataServiceAPIKey As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDataServiceAPIKey As DevExpress.XtraEditors.TextEdit
    Friend WithEvents BtnResolveHostIP As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents WizardPageQuaneVo As DevExpress.XtraWizard.WizardPage
    Friend WithEvents TxtWRTestConnection As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TxtWRPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblWRPassword As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblWRUserName As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtWRUsername As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl41 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtWRURL As DevExpress.XtraEditors.TextEdit
    Friend WithEvents BtnRefreshWRConnections As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl42 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CmbWRConnections As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LabelControl43 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtQuaneVoValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkWRAD As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents WizardPageKatabat As DevExpress.XtraWizard.WizardPage
    Friend WithEvents btnTestConnectionKatabat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents txtPasswordKatabat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl44 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl45 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtUsernameKatabat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl46 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtDatabaseKatabat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl47 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl48 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtPortKatabat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl49 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl50 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TextEdit5 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl51 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtServerKatabat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents WizardPageSnowflake As DevExpress.XtraWizard.WizardPage
    Friend WithEvents BtnTestConnectionSnowflake As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnRefreshListSnowflake As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnNewDSNSnowflake As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TxtPasswordSnowflake As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl52 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl53 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtUsernameSnowflake As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl54 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CmbDSNSnowflake As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents WizardPageRocketU2 As DevExpress.XtraWizard.WizardPage
    Friend WithEvents LabelControl56 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CmbPlatformRocketU2 As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LabelControl55 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtServerRocketU2 As DevExpress.XtraEditors.TextEdit
End Class
End Namespace
