Namespace VDM
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents WizardControl1 As DevExpress.XtraWizard.WizardControl
    Friend WithEvents ConnectionTypePage As DevExpress.XtraWizard.WelcomeWizardPage
    Friend WithEvents WizardPageSQLOracleCache As DevExpress.XtraWizard.WizardPage
    Friend WithEvents CompletionWizardPage1 As DevExpress.XtraWizard.CompletionWizardPage
    Friend WithEvents cmbConnectionType As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents chkPrefix As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtServerSQLOracleCache As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl3 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtInstanceSQLOracleCache As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl4 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl5 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtPortSQLOracleCache As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl6 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl7 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtDatabaseSQLOracleCache As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl9 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl8 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtUsernameSQLOracleCache As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtPasswordSQLOracleCache As DevExpress.XtraEditors.TextEdit
    Friend WithEvents chkTrusted As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkQuickLogon As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkSaveAsConnectionProfile As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents sfdProfile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents WizardPageODBC As DevExpress.XtraWizard.WizardPage
    Friend WithEvents btnAddDSN As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents txtPasswordODBC As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl11 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl12 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtUsernameODBC As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl10 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cmbDSN As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents SimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents WizardPageSelectPlatform As DevExpress.XtraWizard.WizardPage
    Friend WithEvents LabelControl17 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cmbPlatform As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LabelControl16 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnRefreshDSNSelectPlatform As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnNewDSNSelectPlatform As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents txtPasswordSelectPlatform As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl13 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl14 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtUsernameSelectPlatform As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl15 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cmbDSNSelectPlatform As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents txtServerNameSelectPlatform As DevExpress.XtraEditors.TextEdit
    Friend WithEvents WizardPageOLEDB As DevExpress.XtraWizard.WizardPage
    Friend WithEvents btnRefreshOLEDB As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnNewProvider As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents txtPasswordOLEDB As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl18 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl19 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtUserNameOLEDB As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl20 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cmbProvider As DevExpress.XtraEditors.ComboBoxEdit
End Class
End Namespace
