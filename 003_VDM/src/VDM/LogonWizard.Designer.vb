Namespace VDM
Partial Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LogonWizard))
        Me.WizardControl1 = New DevExpress.XtraWizard.WizardControl()
        Me.ConnectionTypePage = New DevExpress.XtraWizard.WelcomeWizardPage()
        Me.LblDataServiceAPIKey = New DevExpress.XtraEditors.LabelControl()
        Me.TxtDataServiceAPIKey = New DevExpress.XtraEditors.TextEdit()
        Me.TxtDataServiceConnector = New DevExpress.XtraEditors.TextEdit()
        Me.ChkUseDataServiceConnector = New DevExpress.XtraEditors.CheckEdit()
        Me.chkPrefix = New DevExpress.XtraEditors.CheckEdit()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.cmbConnectionType = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.WizardPageSQLOracleCache = New DevExpress.XtraWizard.WizardPage()
        Me.ChkTrustServerCertificate = New DevExpress.XtraEditors.CheckEdit()
        Me.ChkSQLEncryptConnection = New DevExpress.XtraEditors.CheckEdit()
        Me.BtnResolveHostIP = New DevExpress.XtraEditors.SimpleButton()
        Me.ChkSSLTLS = New DevExpress.XtraEditors.CheckEdit()
        Me.btnTestConnectionSQLOracleCache = New DevExpress.XtraEditors.SimpleButton()
        Me.chkTrusted = New DevExpress.XtraEditors.CheckEdit()
        Me.txtPasswordSQLOracleCache = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl9 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl8 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUsernameSQLOracleCache = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl7 = New DevExpress.XtraEditors.LabelControl()
        Me.txtDatabaseSQLOracleCache = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl6 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl5 = New DevExpress.XtraEditors.LabelControl()
        Me.txtPortSQLOracleCache = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl4 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl3 = New DevExpress.XtraEditors.LabelControl()
        Me.txtInstanceSQLOracleCache = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.txtServerSQLOracleCache = New DevExpress.XtraEditors.TextEdit()
        Me.CompletionWizardPage1 = New DevExpress.XtraWizard.CompletionWizardPage()
        Me.ChkRoaming = New DevExpress.XtraEditors.CheckEdit()
        Me.LblSelectedSchemas = New DevExpress.XtraEditors.LabelControl()
        Me.CmbSchemas = New DevExpress.XtraEditors.CheckedComboBoxEdit()
        Me.LblAdditionalProfiles = New DevExpress.XtraEditors.LabelControl()
        Me.CmbAdditionalProfiles = New DevExpress.XtraEditors.CheckedComboBoxEdit()
        Me.chkSaveAsConnectionProfile = New DevExpress.XtraEditors.CheckEdit()
        Me.chkQuickLogon = New DevExpress.XtraEditors.CheckEdit()
        Me.WizardPageODBC = New DevExpress.XtraWizard.WizardPage()
        Me.btnTestConnectionODBC = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.btnAddDSN = New DevExpress.XtraEditors.SimpleButton()
        Me.txtPasswordODBC = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl11 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl12 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUsernameODBC = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl10 = New DevExpress.XtraEditors.LabelControl()
        Me.cmbDSN = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.WizardPageSelectPlatform = New DevExpress.XtraWizard.WizardPage()
        Me.btnTestConnectionSelectPlatform = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl17 = New DevExpress.XtraEditors.LabelControl()
        Me.cmbPlatform = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.LabelControl16 = New DevExpress.XtraEditors.LabelControl()
        Me.btnRefreshDSNSelectPlatform = New DevExpress.XtraEditors.SimpleButton()
        Me.btnNewDSNSelectPlatform = New DevExpress.XtraEditors.SimpleButton()
        Me.txtPasswordSelectPlatform = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl13 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl14 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUsernameSelectPlatform = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl15 = New DevExpress.XtraEditors.LabelControl()
        Me.cmbDSNSelectPlatform = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.txtServerNameSelectPlatform = New DevExpress.XtraEditors.TextEdit()
        Me.WizardPageOLEDB = New DevExpress.XtraWizard.WizardPage()
        Me.btnTestConnectionOLEDB = New DevExpress.XtraEditors.SimpleButton()
        Me.btnRefreshOLEDB = New DevExpress.XtraEditors.SimpleButton()
        Me.btnNewProvider = New DevExpress.XtraEditors.SimpleButton()
        Me.txtPasswordOLEDB = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl18 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl19 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUserNameOLEDB = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl20 = New DevExpress.XtraEditors.LabelControl()
        Me.cmbProvider = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.WizardPageAccess = New DevExpress.XtraWizard.WizardPage()
        Me.btnTestConnectionAccess = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl24 = New DevExpress.XtraEditors.LabelControl()
        Me.btnDownloadAccessDatabaseEngine = New DevExpress.XtraEditors.SimpleButton()
        Me.btnOpenAccessDatabase = New DevExpress.XtraEditors.SimpleButton()
        Me.txtPasswordAccess = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl21 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl22 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUsernameAccess = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl23 = New DevExpress.XtraEditors.LabelControl()
        Me.txtDatabaseAccess = New DevExpress.XtraEditors.TextEdit()
        Me.WizardPageADO = New DevExpress.XtraWizard.WizardPage()
        Me.btnTestConnectionADO = New DevExpress.XtraEditors.SimpleButton()
        Me.btnRefreshListADO = New DevExpress.XtraEditors.SimpleButton()
        Me.btnNewDSNAdo = New DevExpress.XtraEditors.SimpleButton()
        Me.txtPasswordADO = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl25 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl26 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUsernameADO = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl27 = New DevExpress.XtraEditors.LabelControl()
        Me.cmbDSNAdo = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.WizardPageRevQ = New DevExpress.XtraWizard.WizardPage()
        Me.LabelControl31 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtRevQServer = New DevExpress.XtraEditors.TextEdit()
        Me.TxtRevQOrganization = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl30 = New DevExpress.XtraEditors.LabelControl()
        Me.BtnTestRevQ = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtRevQPassword = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl28 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl29 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtRevQUsername = New DevExpress.XtraEditors.TextEdit()
        Me.WizardPageDeepSee = New DevExpress.XtraWizard.WizardPage()
        Me.BtnDeepSeeTestConnection = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtDeepSeePassword = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl32 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl33 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtDeepSeeUserName = New DevExpress.XtraEditors.TextEdit()
        Me.lblDeepSeeServer = New DevExpress.XtraEditors.LabelControl()
        Me.TxtDeepSeeServer = New DevExpress.XtraEditors.TextEdit()
        Me.WizardPageACE = New DevExpress.XtraWizard.WizardPage()
        Me.TxtParameter = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl38 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtACEReportName = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl36 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl34 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtACEServer = New DevExpress.XtraEditors.TextEdit()
        Me.TxtACECustomerID = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl35 = New DevExpress.XtraEditors.LabelControl()
        Me.BtnACETestConnection = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl37 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtACEAPIKey = New DevExpress.XtraEditors.TextEdit()
        Me.WizardPageQuaneVo = New DevExpress.XtraWizard.WizardPage()
        Me.ChkWRUseAPIKey = New DevExpress.XtraEditors.CheckEdit()
        Me.ChkWRAD = New DevExpress.XtraEditors.CheckEdit()
        Me.LabelControl43 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtQuaneVoValue = New DevExpress.XtraEditors.TextEdit()
        Me.BtnRefreshWRConnections = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl42 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtWRTestConnection = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtWRPassword = New DevExpress.XtraEditors.TextEdit()
        Me.LblWRPassword = New DevExpress.XtraEditors.LabelControl()
        Me.LblWRUserName = New DevExpress.XtraEditors.LabelControl()
        Me.TxtWRUsername = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl41 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtWRURL = New DevExpress.XtraEditors.TextEdit()
        Me.CmbWRConnections = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.WizardPageKatabat = New DevExpress.XtraWizard.WizardPage()
        Me.btnTestConnectionKatabat = New DevExpress.XtraEditors.SimpleButton()
        Me.txtPasswordKatabat = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl44 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl45 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUsernameKatabat = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl46 = New DevExpress.XtraEditors.LabelControl()
        Me.txtDatabaseKatabat = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl47 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl48 = New DevExpress.XtraEditors.LabelControl()
        Me.txtPortKatabat = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl49 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl50 = New DevExpress.XtraEditors.LabelControl()
        Me.TextEdit5 = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl51 = New DevExpress.XtraEditors.LabelControl()
        Me.txtServerKatabat = New DevExpress.XtraEditors.TextEdit()
        Me.WizardPageSnowflake = New DevExpress.XtraWizard.WizardPage()
        Me.BtnTestConnectionSnowflake = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnRefreshListSnowflake = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnNewDSNSnowflake = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtPasswordSnowflake = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl52 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl53 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtUsernameSnowflake = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl54 = New DevExpress.XtraEditors.LabelControl()
        Me.CmbDSNSnowflake = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.WizardPageRocketU2 = New DevExpress.XtraWizard.WizardPage()
        Me.LabelControl59 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtDatabaseRocketU2 = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl56 = New DevExpress.XtraEditors.LabelControl()
        Me.CmbPlatformRocketU2 = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.LabelControl55 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtServerRocketU2 = New DevExpress.XtraEditors.TextEdit()
        Me.BtnTestConnectionRocketU2 = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtPasswordRocketU2 = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl57 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl58 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtUsernameRocketU2 = New DevExpress.XtraEditors.TextEdit()
        Me.WizardPageOracle = New DevExpress.XtraWizard.WizardPage()
        Me.BtnTestConnectionOracle = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl62 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtDataSourceOracle = New DevExpress.XtraEditors.MemoEdit()
        Me.TxtPasswordOracle = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl60 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl61 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtUserNameOracle = New DevExpress.XtraEditors.TextEdit()
        Me.WizardPageDatasent = New DevExpress.XtraWizard.WizardPage()
        Me.BtnDatasentTestConnection = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtDatasentPassword = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl39 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl40 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtDatasentUsername = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl63 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtDatasentServer = New DevExpress.XtraEditors.TextEdit()
        Me.sfdProfile = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.LblProfileConnectionName = New DevExpress.XtraEditors.LabelControl()
        Me.TxtConnectionProfileName = New DevExpress.XtraEditors.TextEdit()
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardControl1.SuspendLayout()
        Me.ConnectionTypePage.SuspendLayout()
        CType(Me.TxtDataServiceAPIKey.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtDataServiceConnector.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkUseDataServiceConnector.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkPrefix.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbConnectionType.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageSQLOracleCache.SuspendLayout()
        CType(Me.ChkTrustServerCertificate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkSQLEncryptConnection.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkSSLTLS.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkTrusted.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPasswordSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUsernameSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDatabaseSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPortSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtInstanceSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtServerSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CompletionWizardPage1.SuspendLayout()
        CType(Me.ChkRoaming.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CmbSchemas.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CmbAdditionalProfiles.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkSaveAsConnectionProfile.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkQuickLogon.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageODBC.SuspendLayout()
        CType(Me.txtPasswordODBC.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUsernameODBC.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbDSN.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageSelectPlatform.SuspendLayout()
        CType(Me.cmbPlatform.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPasswordSelectPlatform.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUsernameSelectPlatform.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbDSNSelectPlatform.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtServerNameSelectPlatform.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageOLEDB.SuspendLayout()
        CType(Me.txtPasswordOLEDB.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUserNameOLEDB.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbProvider.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageAccess.SuspendLayout()
        CType(Me.txtPasswordAccess.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUsernameAccess.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDatabaseAccess.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageADO.SuspendLayout()
        CType(Me.txtPasswordADO.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUsernameADO.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbDSNAdo.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageRevQ.SuspendLayout()
        CType(Me.TxtRevQServer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtRevQOrganization.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtRevQPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtRevQUsername.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageDeepSee.SuspendLayout()
        CType(Me.TxtDeepSeePassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtDeepSeeUserName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtDeepSeeServer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageACE.SuspendLayout()
        CType(Me.TxtParameter.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtACEReportName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtACEServer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtACECustomerID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtACEAPIKey.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageQuaneVo.SuspendLayout()
        CType(Me.ChkWRUseAPIKey.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkWRAD.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtQuaneVoValue.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtWRPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtWRUsername.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtWRURL.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CmbWRConnections.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageKatabat.SuspendLayout()
        CType(Me.txtPasswordKatabat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUsernameKatabat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDatabaseKatabat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPortKatabat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TextEdit5.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtServerKatabat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageSnowflake.SuspendLayout()
        CType(Me.TxtPasswordSnowflake.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtUsernameSnowflake.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CmbDSNSnowflake.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageRocketU2.SuspendLayout()
        CType(Me.TxtDatabaseRocketU2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CmbPlatformRocketU2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtServerRocketU2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtPasswordRocketU2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtUsernameRocketU2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageOracle.SuspendLayout()
        CType(Me.TxtDataSourceOracle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtPasswordOracle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtUserNameOracle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageDatasent.SuspendLayout()
        CType(Me.TxtDatasentPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtDatasentUsername.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtDatasentServer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtConnectionProfileName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'WizardControl1
        '
        Me.WizardControl1.Controls.Add(Me.ConnectionTypePage)
        Me.WizardControl1.Controls.Add(Me.WizardPageSQLOracleCache)
        Me.WizardControl1.Controls.Add(Me.CompletionWizardPage1)
        Me.WizardControl1.Controls.Add(Me.WizardPageODBC)
        Me.WizardControl1.Controls.Add(Me.WizardPageSelectPlatform)
        Me.WizardControl1.Controls.Add(Me.WizardPageOLEDB)
        Me.WizardControl1.Controls.Add(Me.WizardPageAccess)
        Me.WizardControl1.Controls.Add(Me.WizardPageADO)
        Me.WizardControl1.Controls.Add(Me.WizardPageRevQ)
        Me.WizardControl1.Controls.Add(Me.WizardPageDeepSee)
        Me.WizardControl1.Controls.Add(Me.WizardPageACE)
        Me.WizardControl1.Controls.Add(Me.WizardPageQuaneVo)
        Me.WizardControl1.Controls.Add(Me.WizardPageKatabat)
        Me.WizardControl1.Controls.Add(Me.WizardPageSnowflake)
        Me.WizardControl1.Controls.Add(Me.WizardPageRocketU2)
        Me.WizardControl1.Controls.Add(Me.WizardPageOracle)
        Me.WizardControl1.Controls.Add(Me.WizardPageDatasent)
        Me.WizardControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WizardControl1.Name = "WizardControl1"
        Me.WizardControl1.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {Me.ConnectionTypePage, Me.WizardPageSQLOracleCache, Me.WizardPageODBC, Me.WizardPageSelectPlatform, Me.WizardPageOLEDB, Me.WizardPageAccess, Me.WizardPageADO, Me.WizardPageRevQ, Me.WizardPageACE, Me.WizardPageDeepSee, Me.WizardPageQuaneVo, Me.WizardPageKatabat, Me.WizardPageSnowflake, Me.WizardPageRocketU2, Me.WizardPageOracle, Me.WizardPageDatasent, Me.CompletionWizardPage1})
        Me.WizardControl1.Size = New System.Drawing.Size(543, 387)
        Me.WizardControl1.Text = "Logon to VIP Data Manager"
        Me.WizardControl1.WizardStyle = DevExpress.XtraWizard.WizardStyle.WizardAero
        '
        'ConnectionTypePage
        '
        Me.ConnectionTypePage.AllowNext = False
        Me.ConnectionTypePage.Controls.Add(Me.LblDataServiceAPIKey)
        Me.ConnectionTypePage.Controls.Add(Me.TxtDataServiceAPIKey)
        Me.ConnectionTypePage.Controls.Add(Me.TxtDataServiceConnector)
        Me.ConnectionTypePage.Controls.Add(Me.ChkUseDataServiceConnector)
        Me.ConnectionTypePage.Controls.Add(Me.chkPrefix)
        Me.ConnectionTypePage.Controls.Add(Me.LabelControl1)
        Me.ConnectionTypePage.Controls.Add(Me.cmbConnectionType)
        Me.ConnectionTypePage.IntroductionText = ""
        Me.ConnectionTypePage.Name = "ConnectionTypePage"
        Me.ConnectionTypePage.Size = New System.Drawing.Size(483, 220)
        Me.ConnectionTypePage.Text = "Logon to VIP Data Manager"
        '
        'LblDataServiceAPIKey
        '
        Me.LblDataServiceAPIKey.Location = New System.Drawing.Point(38, 160)
        Me.LblDataServiceAPIKey.Name = "LblDataServiceAPIKey"
        Me.LblDataServiceAPIKey.Size = New System.Drawing.Size(90, 13)
        Me.LblDataServiceAPIKey.TabIndex = 10
        Me.LblDataServiceAPIKey.Text = "Data Service API Key"
        Me.LblDataServiceAPIKey.Visible = False
        '
        'TxtDataServiceAPIKey
        '
        Me.TxtDataServiceAPIKey.Location = New System.Drawing.Point(38, 179)
        Me.TxtDataServiceAPIKey.Name = "TxtDataServiceAPIKey"
        Me.TxtDataServiceAPIKey.Properties.UseSystemPasswordChar = True
        Me.TxtDataServiceAPIKey.Size = New System.Drawing.Size(435, 20)
        Me.TxtDataServiceAPIKey.TabIndex = 9
        Me.TxtDataServiceAPIKey.Visible = False
        '
        'TxtDataServiceConnector
        '
        Me.TxtDataServiceConnector.Location = New System.Drawing.Point(38, 125)
        Me.TxtDataServiceConnector.Name = "TxtDataServiceConnector"
        Me.TxtDataServiceConnector.Size = New System.Drawing.Size(435, 20)
        Me.TxtDataServiceConnector.TabIndex = 8
        Me.TxtDataServiceConnector.Visible = False
        '
        'ChkUseDataServiceConnector
        '
        Me.ChkUseDataServiceConnector.Location = New System.Drawing.Point(38, 101)
        Me.ChkUseDataServiceConnector.Name = "ChkUseDataServiceConnector"
        Me.ChkUseDataServiceConnector.Properties.Caption = "Use VIP Data Service Connector"
        Me.ChkUseDataServiceConnector.Size = New System.Drawing.Size(158, 18)
        Me.ChkUseDataServiceConnector.TabIndex = 3
        Me.ChkUseDataServiceConnector.Visible = False
        '
        'chkPrefix
        '
        Me.chkPrefix.Location = New System.Drawing.Point(38, 68)
        Me.chkPrefix.Name = "chkPrefix"
        Me.chkPrefix.Properties.Caption = "Enable Username Prefix"
        Me.chkPrefix.Size = New System.Drawing.Size(145, 18)
        Me.chkPrefix.TabIndex = 2
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(38, 12)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(81, 13)
        Me.LabelControl1.TabIndex = 1
        Me.LabelControl1.Text = "Connection Type"
        '
        'cmbConnectionType
        '
        Me.cmbConnectionType.Location = New System.Drawing.Point(38, 32)
        Me.cmbConnectionType.Name = "cmbConnectionType"
        Me.cmbConnectionType.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbConnectionType.Properties.Items.AddRange(New Object() {"ADO", "Data Service", "OLEDB", "SQLServer", "Oracle", "Oracle-Cache", "SQLOracleCache", "DD.NET", "DB2.Net", "Mimer (SQLCLI)", "ODBC", "McObject", "RocketU2", "CacheDirect(U2)", "Data Tap (Pervasive)", "RevQ", "DeepSee", "Snowflake"})
        Me.cmbConnectionType.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbConnectionType.Size = New System.Drawing.Size(435, 20)
        Me.cmbConnectionType.TabIndex = 0
        '
        'WizardPageSQLOracleCache
        '
        Me.WizardPageSQLOracleCache.Controls.Add(Me.ChkTrustServerCertificate)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.ChkSQLEncryptConnection)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.BtnResolveHostIP)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.ChkSSLTLS)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.btnTestConnectionSQLOracleCache)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.chkTrusted)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.txtPasswordSQLOracleCache)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.LabelControl9)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.LabelControl8)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.txtUsernameSQLOracleCache)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.LabelControl7)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.txtDatabaseSQLOracleCache)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.LabelControl6)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.LabelControl5)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.txtPortSQLOracleCache)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.LabelControl4)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.LabelControl3)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.txtInstanceSQLOracleCache)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.LabelControl2)
        Me.WizardPageSQLOracleCache.Controls.Add(Me.txtServerSQLOracleCache)
        Me.WizardPageSQLOracleCache.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageSQLOracleCache.Name = "WizardPageSQLOracleCache"
        Me.WizardPageSQLOracleCache.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageSQLOracleCache.Text = "Logon to VIP Data Manager"
        '
        'ChkTrustServerCertificate
        '
        Me.ChkTrustServerCertificate.Location = New System.Drawing.Point(27, 167)
        Me.ChkTrustServerCertificate.Name = "ChkTrustServerCertificate"
        Me.ChkTrustServerCertificate.Properties.Caption = "Trust Server Certificate"
        Me.ChkTrustServerCertificate.Size = New System.Drawing.Size(135, 18)
        Me.ChkTrustServerCertificate.TabIndex = 8
        '
        'ChkSQLEncryptConnection
        '
        Me.ChkSQLEncryptConnection.Location = New System.Drawing.Point(27, 132)
        Me.ChkSQLEncryptConnection.Name = "ChkSQLEncryptConnection"
        Me.ChkSQLEncryptConnection.Properties.Caption = "Encrypt Connection"
        Me.ChkSQLEncryptConnection.Size = New System.Drawing.Size(119, 18)
        Me.ChkSQLEncryptConnection.TabIndex = 6
        '
        'BtnResolveHostIP
        '
        Me.BtnResolveHostIP.Location = New System.Drawing.Point(308, 162)
        Me.BtnResolveHostIP.Name = "BtnResolveHostIP"
        Me.BtnResolveHostIP.Size = New System.Drawing.Size(124, 23)
        Me.BtnResolveHostIP.TabIndex = 11
        Me.BtnResolveHostIP.Text = "Resolve Host IP"
        Me.BtnResolveHostIP.Visible = False
        '
        'ChkSSLTLS
        '
        Me.ChkSSLTLS.Location = New System.Drawing.Point(168, 132)
        Me.ChkSSLTLS.Name = "ChkSSLTLS"
        Me.ChkSSLTLS.Properties.Caption = "SSL/TLS"
        Me.ChkSSLTLS.Size = New System.Drawing.Size(119, 18)
        Me.ChkSSLTLS.TabIndex = 7
        '
        'btnTestConnectionSQLOracleCache
        '
        Me.btnTestConnectionSQLOracleCache.Location = New System.Drawing.Point(308, 129)
        Me.btnTestConnectionSQLOracleCache.Name = "btnTestConnectionSQLOracleCache"
        Me.btnTestConnectionSQLOracleCache.Size = New System.Drawing.Size(124, 23)
        Me.btnTestConnectionSQLOracleCache.TabIndex = 10
        Me.btnTestConnectionSQLOracleCache.Text = "Test Connection"
        '
        'chkTrusted
        '
        Me.chkTrusted.Location = New System.Drawing.Point(168, 166)
        Me.chkTrusted.Name = "chkTrusted"
        Me.chkTrusted.Properties.Caption = "Trusted"
        Me.chkTrusted.Size = New System.Drawing.Size(119, 18)
        Me.chkTrusted.TabIndex = 9
        Me.chkTrusted.Visible = False
        '
        'txtPasswordSQLOracleCache
        '
        Me.txtPasswordSQLOracleCache.Location = New System.Drawing.Point(308, 91)
        Me.txtPasswordSQLOracleCache.Name = "txtPasswordSQLOracleCache"
        Me.txtPasswordSQLOracleCache.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.txtPasswordSQLOracleCache.Properties.UseSystemPasswordChar = True
        Me.txtPasswordSQLOracleCache.Size = New System.Drawing.Size(124, 20)
        Me.txtPasswordSQLOracleCache.TabIndex = 5
        '
        'LabelControl9
        '
        Me.LabelControl9.Location = New System.Drawing.Point(308, 72)
        Me.LabelControl9.Name = "LabelControl9"
        Me.LabelControl9.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl9.TabIndex = 10
        Me.LabelControl9.Text = "Password"
        '
        'LabelControl8
        '
        Me.LabelControl8.Location = New System.Drawing.Point(168, 72)
        Me.LabelControl8.Name = "LabelControl8"
        Me.LabelControl8.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl8.TabIndex = 8
        Me.LabelControl8.Text = "Username"
        '
        'txtUsernameSQLOracleCache
        '
        Me.txtUsernameSQLOracleCache.Location = New System.Drawing.Point(168, 91)
        Me.txtUsernameSQLOracleCache.Name = "txtUsernameSQLOracleCache"
        Me.txtUsernameSQLOracleCache.Size = New System.Drawing.Size(124, 20)
        Me.txtUsernameSQLOracleCache.TabIndex = 4
        '
        'LabelControl7
        '
        Me.LabelControl7.Location = New System.Drawing.Point(27, 72)
        Me.LabelControl7.Name = "LabelControl7"
        Me.LabelControl7.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl7.TabIndex = 6
        Me.LabelControl7.Text = "Database"
        '
        'txtDatabaseSQLOracleCache
        '
        Me.txtDatabaseSQLOracleCache.Location = New System.Drawing.Point(27, 91)
        Me.txtDatabaseSQLOracleCache.Name = "txtDatabaseSQLOracleCache"
        Me.txtDatabaseSQLOracleCache.Size = New System.Drawing.Size(124, 20)
        Me.txtDatabaseSQLOracleCache.TabIndex = 3
        '
        'LabelControl6
        '
        Me.LabelControl6.Location = New System.Drawing.Point(298, 36)
        Me.LabelControl6.Name = "LabelControl6"
        Me.LabelControl6.Size = New System.Drawing.Size(4, 13)
        Me.LabelControl6.TabIndex = 7
        Me.LabelControl6.Text = ":"
        '
        'LabelControl5
        '
        Me.LabelControl5.Location = New System.Drawing.Point(308, 14)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Size = New System.Drawing.Size(90, 13)
        Me.LabelControl5.TabIndex = 4
        Me.LabelControl5.Text = "Optional and Port"
        '
        'txtPortSQLOracleCache
        '
        Me.txtPortSQLOracleCache.Location = New System.Drawing.Point(308, 33)
        Me.txtPortSQLOracleCache.Name = "txtPortSQLOracleCache"
        Me.txtPortSQLOracleCache.Size = New System.Drawing.Size(124, 20)
        Me.txtPortSQLOracleCache.TabIndex = 2
        '
        'LabelControl4
        '
        Me.LabelControl4.Location = New System.Drawing.Point(157, 36)
        Me.LabelControl4.Name = "LabelControl4"
        Me.LabelControl4.Size = New System.Drawing.Size(5, 13)
        Me.LabelControl4.TabIndex = 4
        Me.LabelControl4.Text = "\"
        '
        'LabelControl3
        '
        Me.LabelControl3.Location = New System.Drawing.Point(168, 14)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Size = New System.Drawing.Size(112, 13)
        Me.LabelControl3.TabIndex = 2
        Me.LabelControl3.Text = "Instance or Datasource"
        '
        'txtInstanceSQLOracleCache
        '
        Me.txtInstanceSQLOracleCache.Location = New System.Drawing.Point(168, 33)
        Me.txtInstanceSQLOracleCache.Name = "txtInstanceSQLOracleCache"
        Me.txtInstanceSQLOracleCache.Size = New System.Drawing.Size(124, 20)
        Me.txtInstanceSQLOracleCache.TabIndex = 1
        '
        'LabelControl2
        '
        Me.LabelControl2.Location = New System.Drawing.Point(27, 14)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(32, 13)
        Me.LabelControl2.TabIndex = 0
        Me.LabelControl2.Text = "Server"
        '
        'txtServerSQLOracleCache
        '
        Me.txtServerSQLOracleCache.Location = New System.Drawing.Point(27, 33)
        Me.txtServerSQLOracleCache.Name = "txtServerSQLOracleCache"
        Me.txtServerSQLOracleCache.Size = New System.Drawing.Size(124, 20)
        Me.txtServerSQLOracleCache.TabIndex = 0
        '
        'CompletionWizardPage1
        '
        Me.CompletionWizardPage1.Controls.Add(Me.LblProfileConnectionName)
        Me.CompletionWizardPage1.Controls.Add(Me.TxtConnectionProfileName)
        Me.CompletionWizardPage1.Controls.Add(Me.ChkRoaming)
        Me.CompletionWizardPage1.Controls.Add(Me.LblSelectedSchemas)
        Me.CompletionWizardPage1.Controls.Add(Me.CmbSchemas)
        Me.CompletionWizardPage1.Controls.Add(Me.LblAdditionalProfiles)
        Me.CompletionWizardPage1.Controls.Add(Me.CmbAdditionalProfiles)
        Me.CompletionWizardPage1.Controls.Add(Me.chkSaveAsConnectionProfile)
        Me.CompletionWizardPage1.Controls.Add(Me.chkQuickLogon)
        Me.CompletionWizardPage1.FinishText = ""
        Me.CompletionWizardPage1.Name = "CompletionWizardPage1"
        Me.CompletionWizardPage1.Size = New System.Drawing.Size(483, 220)
        Me.CompletionWizardPage1.Text = "Save Connection Profile"
        '
        'ChkRoaming
        '
        Me.ChkRoaming.Location = New System.Drawing.Point(19, 80)
        Me.ChkRoaming.Name = "ChkRoaming"
        Me.ChkRoaming.Properties.Caption = "Allow Settings to be Roamed"
        Me.ChkRoaming.Size = New System.Drawing.Size(174, 18)
        Me.ChkRoaming.TabIndex = 16
        '
        'LblSelectedSchemas
        '
        Me.LblSelectedSchemas.Location = New System.Drawing.Point(19, 103)
        Me.LblSelectedSchemas.Margin = New System.Windows.Forms.Padding(2)
        Me.LblSelectedSchemas.Name = "LblSelectedSchemas"
        Me.LblSelectedSchemas.Size = New System.Drawing.Size(86, 13)
        Me.LblSelectedSchemas.TabIndex = 19
        Me.LblSelectedSchemas.Text = "Selected Schemas"
        '
        'CmbSchemas
        '
        Me.CmbSchemas.Location = New System.Drawing.Point(19, 120)
        Me.CmbSchemas.Margin = New System.Windows.Forms.Padding(2)
        Me.CmbSchemas.Name = "CmbSchemas"
        Me.CmbSchemas.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbSchemas.Size = New System.Drawing.Size(455, 20)
        Me.CmbSchemas.TabIndex = 17
        '
        'LblAdditionalProfiles
        '
        Me.LblAdditionalProfiles.Location = New System.Drawing.Point(19, 154)
        Me.LblAdditionalProfiles.Margin = New System.Windows.Forms.Padding(2)
        Me.LblAdditionalProfiles.Name = "LblAdditionalProfiles"
        Me.LblAdditionalProfiles.Size = New System.Drawing.Size(113, 13)
        Me.LblAdditionalProfiles.TabIndex = 17
        Me.LblAdditionalProfiles.Text = "Additional Ent Profiles"
        Me.LblAdditionalProfiles.Visible = False
        '
        'CmbAdditionalProfiles
        '
        Me.CmbAdditionalProfiles.Location = New System.Drawing.Point(19, 171)
        Me.CmbAdditionalProfiles.Margin = New System.Windows.Forms.Padding(2)
        Me.CmbAdditionalProfiles.Name = "CmbAdditionalProfiles"
        Me.CmbAdditionalProfiles.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbAdditionalProfiles.Size = New System.Drawing.Size(455, 20)
        Me.CmbAdditionalProfiles.TabIndex = 18
        Me.CmbAdditionalProfiles.Visible = False
        '
        'chkSaveAsConnectionProfile
        '
        Me.chkSaveAsConnectionProfile.EditValue = True
        Me.chkSaveAsConnectionProfile.Location = New System.Drawing.Point(19, 11)
        Me.chkSaveAsConnectionProfile.Name = "chkSaveAsConnectionProfile"
        Me.chkSaveAsConnectionProfile.Properties.Caption = "Save as connection profile"
        Me.chkSaveAsConnectionProfile.Size = New System.Drawing.Size(176, 18)
        Me.chkSaveAsConnectionProfile.TabIndex = 15
        '
        'chkQuickLogon
        '
        Me.chkQuickLogon.EditValue = True
        Me.chkQuickLogon.Location = New System.Drawing.Point(19, 196)
        Me.chkQuickLogon.Name = "chkQuickLogon"
        Me.chkQuickLogon.Properties.Caption = "Enable QuickLogon to VIP DM"
        Me.chkQuickLogon.Size = New System.Drawing.Size(174, 18)
        Me.chkQuickLogon.TabIndex = 19
        Me.chkQuickLogon.Visible = False
        '
        'WizardPageODBC
        '
        Me.WizardPageODBC.Controls.Add(Me.btnTestConnectionODBC)
        Me.WizardPageODBC.Controls.Add(Me.SimpleButton1)
        Me.WizardPageODBC.Controls.Add(Me.btnAddDSN)
        Me.WizardPageODBC.Controls.Add(Me.txtPasswordODBC)
        Me.WizardPageODBC.Controls.Add(Me.LabelControl11)
        Me.WizardPageODBC.Controls.Add(Me.LabelControl12)
        Me.WizardPageODBC.Controls.Add(Me.txtUsernameODBC)
        Me.WizardPageODBC.Controls.Add(Me.LabelControl10)
        Me.WizardPageODBC.Controls.Add(Me.cmbDSN)
        Me.WizardPageODBC.DescriptionText = "Please provide your credentials"
        Me.WizardPageODBC.Name = "WizardPageODBC"
        Me.WizardPageODBC.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageODBC.Text = "Logon to VIP Data Manager"
        '
        'btnTestConnectionODBC
        '
        Me.btnTestConnectionODBC.Location = New System.Drawing.Point(223, 84)
        Me.btnTestConnectionODBC.Name = "btnTestConnectionODBC"
        Me.btnTestConnectionODBC.Size = New System.Drawing.Size(162, 23)
        Me.btnTestConnectionODBC.TabIndex = 8
        Me.btnTestConnectionODBC.Text = "Test Connection"
        '
        'SimpleButton1
        '
        Me.SimpleButton1.Location = New System.Drawing.Point(223, 26)
        Me.SimpleButton1.Name = "SimpleButton1"
        Me.SimpleButton1.Size = New System.Drawing.Size(73, 23)
        Me.SimpleButton1.TabIndex = 2
        Me.SimpleButton1.Text = "Refresh"
        '
        'btnAddDSN
        '
        Me.btnAddDSN.Location = New System.Drawing.Point(312, 26)
        Me.btnAddDSN.Name = "btnAddDSN"
        Me.btnAddDSN.Size = New System.Drawing.Size(73, 23)
        Me.btnAddDSN.TabIndex = 3
        Me.btnAddDSN.Text = "New DSN"
        '
        'txtPasswordODBC
        '
        Me.txtPasswordODBC.Location = New System.Drawing.Point(35, 147)
        Me.txtPasswordODBC.Name = "txtPasswordODBC"
        Me.txtPasswordODBC.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.txtPasswordODBC.Properties.UseSystemPasswordChar = True
        Me.txtPasswordODBC.Size = New System.Drawing.Size(170, 20)
        Me.txtPasswordODBC.TabIndex = 7
        '
        'LabelControl11
        '
        Me.LabelControl11.Location = New System.Drawing.Point(35, 128)
        Me.LabelControl11.Name = "LabelControl11"
        Me.LabelControl11.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl11.TabIndex = 6
        Me.LabelControl11.Text = "Password"
        '
        'LabelControl12
        '
        Me.LabelControl12.Location = New System.Drawing.Point(35, 67)
        Me.LabelControl12.Name = "LabelControl12"
        Me.LabelControl12.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl12.TabIndex = 4
        Me.LabelControl12.Text = "Username"
        '
        'txtUsernameODBC
        '
        Me.txtUsernameODBC.Location = New System.Drawing.Point(35, 86)
        Me.txtUsernameODBC.Name = "txtUsernameODBC"
        Me.txtUsernameODBC.Size = New System.Drawing.Size(170, 20)
        Me.txtUsernameODBC.TabIndex = 5
        '
        'LabelControl10
        '
        Me.LabelControl10.Location = New System.Drawing.Point(35, 9)
        Me.LabelControl10.Name = "LabelControl10"
        Me.LabelControl10.Size = New System.Drawing.Size(20, 13)
        Me.LabelControl10.TabIndex = 0
        Me.LabelControl10.Text = "DSN"
        '
        'cmbDSN
        '
        Me.cmbDSN.Location = New System.Drawing.Point(35, 28)
        Me.cmbDSN.Name = "cmbDSN"
        Me.cmbDSN.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbDSN.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbDSN.Size = New System.Drawing.Size(170, 20)
        Me.cmbDSN.TabIndex = 1
        '
        'WizardPageSelectPlatform
        '
        Me.WizardPageSelectPlatform.Controls.Add(Me.btnTestConnectionSelectPlatform)
        Me.WizardPageSelectPlatform.Controls.Add(Me.LabelControl17)
        Me.WizardPageSelectPlatform.Controls.Add(Me.cmbPlatform)
        Me.WizardPageSelectPlatform.Controls.Add(Me.LabelControl16)
        Me.WizardPageSelectPlatform.Controls.Add(Me.btnRefreshDSNSelectPlatform)
        Me.WizardPageSelectPlatform.Controls.Add(Me.btnNewDSNSelectPlatform)
        Me.WizardPageSelectPlatform.Controls.Add(Me.txtPasswordSelectPlatform)
        Me.WizardPageSelectPlatform.Controls.Add(Me.LabelControl13)
        Me.WizardPageSelectPlatform.Controls.Add(Me.LabelControl14)
        Me.WizardPageSelectPlatform.Controls.Add(Me.txtUsernameSelectPlatform)
        Me.WizardPageSelectPlatform.Controls.Add(Me.LabelControl15)
        Me.WizardPageSelectPlatform.Controls.Add(Me.cmbDSNSelectPlatform)
        Me.WizardPageSelectPlatform.Controls.Add(Me.txtServerNameSelectPlatform)
        Me.WizardPageSelectPlatform.DescriptionText = "Please provide your credentials"
        Me.WizardPageSelectPlatform.Name = "WizardPageSelectPlatform"
        Me.WizardPageSelectPlatform.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageSelectPlatform.Text = "Logon to VIP Data Manager"
        '
        'btnTestConnectionSelectPlatform
        '
        Me.btnTestConnectionSelectPlatform.Location = New System.Drawing.Point(232, 177)
        Me.btnTestConnectionSelectPlatform.Name = "btnTestConnectionSelectPlatform"
        Me.btnTestConnectionSelectPlatform.Size = New System.Drawing.Size(161, 23)
        Me.btnTestConnectionSelectPlatform.TabIndex = 12
        Me.btnTestConnectionSelectPlatform.Text = "Test Connection"
        '
        'LabelControl17
        '
        Me.LabelControl17.Location = New System.Drawing.Point(232, 66)
        Me.LabelControl17.Name = "LabelControl17"
        Me.LabelControl17.Size = New System.Drawing.Size(40, 13)
        Me.LabelControl17.TabIndex = 6
        Me.LabelControl17.Text = "Platform"
        '
        'cmbPlatform
        '
        Me.cmbPlatform.Location = New System.Drawing.Point(232, 84)
        Me.cmbPlatform.Name = "cmbPlatform"
        Me.cmbPlatform.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbPlatform.Properties.Items.AddRange(New Object() {"Other", "Windows", "Sybase", "Mobile"})
        Me.cmbPlatform.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbPlatform.Size = New System.Drawing.Size(161, 20)
        Me.cmbPlatform.TabIndex = 7
        '
        'LabelControl16
        '
        Me.LabelControl16.Location = New System.Drawing.Point(20, 66)
        Me.LabelControl16.Name = "LabelControl16"
        Me.LabelControl16.Size = New System.Drawing.Size(62, 13)
        Me.LabelControl16.TabIndex = 4
        Me.LabelControl16.Text = "Server Name"
        '
        'btnRefreshDSNSelectPlatform
        '
        Me.btnRefreshDSNSelectPlatform.Location = New System.Drawing.Point(232, 24)
        Me.btnRefreshDSNSelectPlatform.Name = "btnRefreshDSNSelectPlatform"
        Me.btnRefreshDSNSelectPlatform.Size = New System.Drawing.Size(73, 23)
        Me.btnRefreshDSNSelectPlatform.TabIndex = 2
        Me.btnRefreshDSNSelectPlatform.Text = "Refresh"
        '
        'btnNewDSNSelectPlatform
        '
        Me.btnNewDSNSelectPlatform.Location = New System.Drawing.Point(320, 24)
        Me.btnNewDSNSelectPlatform.Name = "btnNewDSNSelectPlatform"
        Me.btnNewDSNSelectPlatform.Size = New System.Drawing.Size(73, 23)
        Me.btnNewDSNSelectPlatform.TabIndex = 3
        Me.btnNewDSNSelectPlatform.Text = "New DSN"
        '
        'txtPasswordSelectPlatform
        '
        Me.txtPasswordSelectPlatform.Location = New System.Drawing.Point(232, 142)
        Me.txtPasswordSelectPlatform.Name = "txtPasswordSelectPlatform"
        Me.txtPasswordSelectPlatform.Properties.MaskSettings.Set("mask", "\p{IsLatin-1Supplement}+")
        Me.txtPasswordSelectPlatform.Properties.UseSystemPasswordChar = True
        Me.txtPasswordSelectPlatform.Size = New System.Drawing.Size(161, 20)
        Me.txtPasswordSelectPlatform.TabIndex = 11
        '
        'LabelControl13
        '
        Me.LabelControl13.Location = New System.Drawing.Point(232, 123)
        Me.LabelControl13.Name = "LabelControl13"
        Me.LabelControl13.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl13.TabIndex = 10
        Me.LabelControl13.Text = "Password"
        '
        'LabelControl14
        '
        Me.LabelControl14.Location = New System.Drawing.Point(20, 123)
        Me.LabelControl14.Name = "LabelControl14"
        Me.LabelControl14.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl14.TabIndex = 8
        Me.LabelControl14.Text = "Username"
        '
        'txtUsernameSelectPlatform
        '
        Me.txtUsernameSelectPlatform.Location = New System.Drawing.Point(20, 142)
        Me.txtUsernameSelectPlatform.Name = "txtUsernameSelectPlatform"
        Me.txtUsernameSelectPlatform.Size = New System.Drawing.Size(196, 20)
        Me.txtUsernameSelectPlatform.TabIndex = 9
        '
        'LabelControl15
        '
        Me.LabelControl15.Location = New System.Drawing.Point(20, 8)
        Me.LabelControl15.Name = "LabelControl15"
        Me.LabelControl15.Size = New System.Drawing.Size(20, 13)
        Me.LabelControl15.TabIndex = 0
        Me.LabelControl15.Text = "DSN"
        '
        'cmbDSNSelectPlatform
        '
        Me.cmbDSNSelectPlatform.Location = New System.Drawing.Point(20, 27)
        Me.cmbDSNSelectPlatform.Name = "cmbDSNSelectPlatform"
        Me.cmbDSNSelectPlatform.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbDSNSelectPlatform.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbDSNSelectPlatform.Size = New System.Drawing.Size(196, 20)
        Me.cmbDSNSelectPlatform.TabIndex = 1
        '
        'txtServerNameSelectPlatform
        '
        Me.txtServerNameSelectPlatform.Location = New System.Drawing.Point(20, 85)
        Me.txtServerNameSelectPlatform.Name = "txtServerNameSelectPlatform"
        Me.txtServerNameSelectPlatform.Size = New System.Drawing.Size(196, 20)
        Me.txtServerNameSelectPlatform.TabIndex = 5
        '
        'WizardPageOLEDB
        '
        Me.WizardPageOLEDB.Controls.Add(Me.btnTestConnectionOLEDB)
        Me.WizardPageOLEDB.Controls.Add(Me.btnRefreshOLEDB)
        Me.WizardPageOLEDB.Controls.Add(Me.btnNewProvider)
        Me.WizardPageOLEDB.Controls.Add(Me.txtPasswordOLEDB)
        Me.WizardPageOLEDB.Controls.Add(Me.LabelControl18)
        Me.WizardPageOLEDB.Controls.Add(Me.LabelControl19)
        Me.WizardPageOLEDB.Controls.Add(Me.txtUserNameOLEDB)
        Me.WizardPageOLEDB.Controls.Add(Me.LabelControl20)
        Me.WizardPageOLEDB.Controls.Add(Me.cmbProvider)
        Me.WizardPageOLEDB.DescriptionText = "Please provide your credentials"
        Me.WizardPageOLEDB.Name = "WizardPageOLEDB"
        Me.WizardPageOLEDB.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageOLEDB.Text = "Logon to VIP Data Manager"
        '
        'btnTestConnectionOLEDB
        '
        Me.btnTestConnectionOLEDB.Location = New System.Drawing.Point(218, 84)
        Me.btnTestConnectionOLEDB.Name = "btnTestConnectionOLEDB"
        Me.btnTestConnectionOLEDB.Size = New System.Drawing.Size(165, 23)
        Me.btnTestConnectionOLEDB.TabIndex = 8
        Me.btnTestConnectionOLEDB.Text = "Test Connection"
        '
        'btnRefreshOLEDB
        '
        Me.btnRefreshOLEDB.Location = New System.Drawing.Point(218, 27)
        Me.btnRefreshOLEDB.Name = "btnRefreshOLEDB"
        Me.btnRefreshOLEDB.Size = New System.Drawing.Size(73, 23)
        Me.btnRefreshOLEDB.TabIndex = 2
        Me.btnRefreshOLEDB.Text = "Refresh"
        '
        'btnNewProvider
        '
        Me.btnNewProvider.Location = New System.Drawing.Point(310, 27)
        Me.btnNewProvider.Name = "btnNewProvider"
        Me.btnNewProvider.Size = New System.Drawing.Size(73, 23)
        Me.btnNewProvider.TabIndex = 3
        Me.btnNewProvider.Text = "New DSN"
        '
        'txtPasswordOLEDB
        '
        Me.txtPasswordOLEDB.Location = New System.Drawing.Point(30, 144)
        Me.txtPasswordOLEDB.Name = "txtPasswordOLEDB"
        Me.txtPasswordOLEDB.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.txtPasswordOLEDB.Properties.UseSystemPasswordChar = True
        Me.txtPasswordOLEDB.Size = New System.Drawing.Size(170, 20)
        Me.txtPasswordOLEDB.TabIndex = 7
        '
        'LabelControl18
        '
        Me.LabelControl18.Location = New System.Drawing.Point(30, 125)
        Me.LabelControl18.Name = "LabelControl18"
        Me.LabelControl18.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl18.TabIndex = 6
        Me.LabelControl18.Text = "Password"
        '
        'LabelControl19
        '
        Me.LabelControl19.Location = New System.Drawing.Point(30, 67)
        Me.LabelControl19.Name = "LabelControl19"
        Me.LabelControl19.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl19.TabIndex = 4
        Me.LabelControl19.Text = "Username"
        '
        'txtUserNameOLEDB
        '
        Me.txtUserNameOLEDB.Location = New System.Drawing.Point(30, 86)
        Me.txtUserNameOLEDB.Name = "txtUserNameOLEDB"
        Me.txtUserNameOLEDB.Size = New System.Drawing.Size(170, 20)
        Me.txtUserNameOLEDB.TabIndex = 5
        '
        'LabelControl20
        '
        Me.LabelControl20.Location = New System.Drawing.Point(30, 10)
        Me.LabelControl20.Name = "LabelControl20"
        Me.LabelControl20.Size = New System.Drawing.Size(40, 13)
        Me.LabelControl20.TabIndex = 0
        Me.LabelControl20.Text = "Provider"
        '
        'cmbProvider
        '
        Me.cmbProvider.Location = New System.Drawing.Point(30, 29)
        Me.cmbProvider.Name = "cmbProvider"
        Me.cmbProvider.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbProvider.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbProvider.Size = New System.Drawing.Size(170, 20)
        Me.cmbProvider.TabIndex = 1
        '
        'WizardPageAccess
        '
        Me.WizardPageAccess.Controls.Add(Me.btnTestConnectionAccess)
        Me.WizardPageAccess.Controls.Add(Me.LabelControl24)
        Me.WizardPageAccess.Controls.Add(Me.btnDownloadAccessDatabaseEngine)
        Me.WizardPageAccess.Controls.Add(Me.btnOpenAccessDatabase)
        Me.WizardPageAccess.Controls.Add(Me.txtPasswordAccess)
        Me.WizardPageAccess.Controls.Add(Me.LabelControl21)
        Me.WizardPageAccess.Controls.Add(Me.LabelControl22)
        Me.WizardPageAccess.Controls.Add(Me.txtUsernameAccess)
        Me.WizardPageAccess.Controls.Add(Me.LabelControl23)
        Me.WizardPageAccess.Controls.Add(Me.txtDatabaseAccess)
        Me.WizardPageAccess.DescriptionText = "Please provide your credentials"
        Me.WizardPageAccess.Name = "WizardPageAccess"
        Me.WizardPageAccess.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageAccess.Text = "Logon to VIP Data Manager"
        '
        'btnTestConnectionAccess
        '
        Me.btnTestConnectionAccess.Location = New System.Drawing.Point(270, 83)
        Me.btnTestConnectionAccess.Name = "btnTestConnectionAccess"
        Me.btnTestConnectionAccess.Size = New System.Drawing.Size(199, 23)
        Me.btnTestConnectionAccess.TabIndex = 9
        Me.btnTestConnectionAccess.Text = "Test Connection"
        '
        'LabelControl24
        '
        Me.LabelControl24.Location = New System.Drawing.Point(270, 10)
        Me.LabelControl24.Name = "LabelControl24"
        Me.LabelControl24.Size = New System.Drawing.Size(117, 13)
        Me.LabelControl24.TabIndex = 3
        Me.LabelControl24.Text = "Download Database Engine"
        '
        'btnDownloadAccessDatabaseEngine
        '
        Me.btnDownloadAccessDatabaseEngine.Location = New System.Drawing.Point(270, 26)
        Me.btnDownloadAccessDatabaseEngine.Name = "btnDownloadAccessDatabaseEngine"
        Me.btnDownloadAccessDatabaseEngine.Size = New System.Drawing.Size(199, 23)
        Me.btnDownloadAccessDatabaseEngine.TabIndex = 4
        Me.btnDownloadAccessDatabaseEngine.Text = "Download db AccessDatabaseEngine"
        '
        'btnOpenAccessDatabase
        '
        Me.btnOpenAccessDatabase.Location = New System.Drawing.Point(224, 26)
        Me.btnOpenAccessDatabase.Name = "btnOpenAccessDatabase"
        Me.btnOpenAccessDatabase.Size = New System.Drawing.Size(29, 22)
        Me.btnOpenAccessDatabase.TabIndex = 2
        Me.btnOpenAccessDatabase.Text = "..."
        '
        'txtPasswordAccess
        '
        Me.txtPasswordAccess.Location = New System.Drawing.Point(28, 144)
        Me.txtPasswordAccess.Name = "txtPasswordAccess"
        Me.txtPasswordAccess.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.txtPasswordAccess.Properties.UseSystemPasswordChar = True
        Me.txtPasswordAccess.Size = New System.Drawing.Size(181, 20)
        Me.txtPasswordAccess.TabIndex = 8
        '
        'LabelControl21
        '
        Me.LabelControl21.Location = New System.Drawing.Point(28, 125)
        Me.LabelControl21.Name = "LabelControl21"
        Me.LabelControl21.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl21.TabIndex = 7
        Me.LabelControl21.Text = "Password"
        '
        'LabelControl22
        '
        Me.LabelControl22.Location = New System.Drawing.Point(28, 66)
        Me.LabelControl22.Name = "LabelControl22"
        Me.LabelControl22.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl22.TabIndex = 5
        Me.LabelControl22.Text = "Username"
        '
        'txtUsernameAccess
        '
        Me.txtUsernameAccess.Location = New System.Drawing.Point(28, 85)
        Me.txtUsernameAccess.Name = "txtUsernameAccess"
        Me.txtUsernameAccess.Size = New System.Drawing.Size(181, 20)
        Me.txtUsernameAccess.TabIndex = 6
        '
        'LabelControl23
        '
        Me.LabelControl23.Location = New System.Drawing.Point(28, 8)
        Me.LabelControl23.Name = "LabelControl23"
        Me.LabelControl23.Size = New System.Drawing.Size(98, 13)
        Me.LabelControl23.TabIndex = 0
        Me.LabelControl23.Text = "Access Database"
        '
        'txtDatabaseAccess
        '
        Me.txtDatabaseAccess.Location = New System.Drawing.Point(28, 27)
        Me.txtDatabaseAccess.Name = "txtDatabaseAccess"
        Me.txtDatabaseAccess.Size = New System.Drawing.Size(181, 20)
        Me.txtDatabaseAccess.TabIndex = 1
        '
        'WizardPageADO
        '
        Me.WizardPageADO.Controls.Add(Me.btnTestConnectionADO)
        Me.WizardPageADO.Controls.Add(Me.btnRefreshListADO)
        Me.WizardPageADO.Controls.Add(Me.btnNewDSNAdo)
        Me.WizardPageADO.Controls.Add(Me.txtPasswordADO)
        Me.WizardPageADO.Controls.Add(Me.LabelControl25)
        Me.WizardPageADO.Controls.Add(Me.LabelControl26)
        Me.WizardPageADO.Controls.Add(Me.txtUsernameADO)
        Me.WizardPageADO.Controls.Add(Me.LabelControl27)
        Me.WizardPageADO.Controls.Add(Me.cmbDSNAdo)
        Me.WizardPageADO.DescriptionText = "Please provide your credentials"
        Me.WizardPageADO.Name = "WizardPageADO"
        Me.WizardPageADO.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageADO.Text = "Logon to VIP Data Manager"
        '
        'btnTestConnectionADO
        '
        Me.btnTestConnectionADO.Location = New System.Drawing.Point(219, 80)
        Me.btnTestConnectionADO.Name = "btnTestConnectionADO"
        Me.btnTestConnectionADO.Size = New System.Drawing.Size(152, 23)
        Me.btnTestConnectionADO.TabIndex = 17
        Me.btnTestConnectionADO.Text = "Test Connection"
        '
        'btnRefreshListADO
        '
        Me.btnRefreshListADO.Location = New System.Drawing.Point(219, 25)
        Me.btnRefreshListADO.Name = "btnRefreshListADO"
        Me.btnRefreshListADO.Size = New System.Drawing.Size(73, 23)
        Me.btnRefreshListADO.TabIndex = 11
        Me.btnRefreshListADO.Text = "Refresh"
        '
        'btnNewDSNAdo
        '
        Me.btnNewDSNAdo.Location = New System.Drawing.Point(298, 25)
        Me.btnNewDSNAdo.Name = "btnNewDSNAdo"
        Me.btnNewDSNAdo.Size = New System.Drawing.Size(73, 23)
        Me.btnNewDSNAdo.TabIndex = 12
        Me.btnNewDSNAdo.Text = "New DSN"
        '
        'txtPasswordADO
        '
        Me.txtPasswordADO.Location = New System.Drawing.Point(31, 140)
        Me.txtPasswordADO.Name = "txtPasswordADO"
        Me.txtPasswordADO.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.txtPasswordADO.Properties.UseSystemPasswordChar = True
        Me.txtPasswordADO.Size = New System.Drawing.Size(170, 20)
        Me.txtPasswordADO.TabIndex = 16
        '
        'LabelControl25
        '
        Me.LabelControl25.Location = New System.Drawing.Point(31, 121)
        Me.LabelControl25.Name = "LabelControl25"
        Me.LabelControl25.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl25.TabIndex = 15
        Me.LabelControl25.Text = "Password"
        '
        'LabelControl26
        '
        Me.LabelControl26.Location = New System.Drawing.Point(31, 63)
        Me.LabelControl26.Name = "LabelControl26"
        Me.LabelControl26.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl26.TabIndex = 13
        Me.LabelControl26.Text = "Username"
        '
        'txtUsernameADO
        '
        Me.txtUsernameADO.Location = New System.Drawing.Point(31, 82)
        Me.txtUsernameADO.Name = "txtUsernameADO"
        Me.txtUsernameADO.Size = New System.Drawing.Size(170, 20)
        Me.txtUsernameADO.TabIndex = 14
        '
        'LabelControl27
        '
        Me.LabelControl27.Location = New System.Drawing.Point(31, 8)
        Me.LabelControl27.Name = "LabelControl27"
        Me.LabelControl27.Size = New System.Drawing.Size(20, 13)
        Me.LabelControl27.TabIndex = 9
        Me.LabelControl27.Text = "DSN"
        '
        'cmbDSNAdo
        '
        Me.cmbDSNAdo.Location = New System.Drawing.Point(31, 27)
        Me.cmbDSNAdo.Name = "cmbDSNAdo"
        Me.cmbDSNAdo.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbDSNAdo.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbDSNAdo.Size = New System.Drawing.Size(170, 20)
        Me.cmbDSNAdo.TabIndex = 10
        '
        'WizardPageRevQ
        '
        Me.WizardPageRevQ.Controls.Add(Me.LabelControl31)
        Me.WizardPageRevQ.Controls.Add(Me.TxtRevQServer)
        Me.WizardPageRevQ.Controls.Add(Me.TxtRevQOrganization)
        Me.WizardPageRevQ.Controls.Add(Me.LabelControl30)
        Me.WizardPageRevQ.Controls.Add(Me.BtnTestRevQ)
        Me.WizardPageRevQ.Controls.Add(Me.TxtRevQPassword)
        Me.WizardPageRevQ.Controls.Add(Me.LabelControl28)
        Me.WizardPageRevQ.Controls.Add(Me.LabelControl29)
        Me.WizardPageRevQ.Controls.Add(Me.TxtRevQUsername)
        Me.WizardPageRevQ.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageRevQ.Margin = New System.Windows.Forms.Padding(2)
        Me.WizardPageRevQ.Name = "WizardPageRevQ"
        Me.WizardPageRevQ.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageRevQ.Text = "Logon to VIP Data Manager"
        '
        'LabelControl31
        '
        Me.LabelControl31.Location = New System.Drawing.Point(219, 15)
        Me.LabelControl31.Name = "LabelControl31"
        Me.LabelControl31.Size = New System.Drawing.Size(32, 13)
        Me.LabelControl31.TabIndex = 25
        Me.LabelControl31.Text = "Server"
        '
        'TxtRevQServer
        '
        Me.TxtRevQServer.Location = New System.Drawing.Point(219, 34)
        Me.TxtRevQServer.Name = "TxtRevQServer"
        Me.TxtRevQServer.Size = New System.Drawing.Size(170, 20)
        Me.TxtRevQServer.TabIndex = 3
        '
        'TxtRevQOrganization
        '
        Me.TxtRevQOrganization.Location = New System.Drawing.Point(27, 156)
        Me.TxtRevQOrganization.Name = "TxtRevQOrganization"
        Me.TxtRevQOrganization.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.TxtRevQOrganization.Properties.UseSystemPasswordChar = True
        Me.TxtRevQOrganization.Size = New System.Drawing.Size(170, 20)
        Me.TxtRevQOrganization.TabIndex = 2
        '
        'LabelControl30
        '
        Me.LabelControl30.Location = New System.Drawing.Point(27, 137)
        Me.LabelControl30.Name = "LabelControl30"
        Me.LabelControl30.Size = New System.Drawing.Size(91, 13)
        Me.LabelControl30.TabIndex = 23
        Me.LabelControl30.Text = "Organization Name"
        '
        'BtnTestRevQ
        '
        Me.BtnTestRevQ.Location = New System.Drawing.Point(219, 92)
        Me.BtnTestRevQ.Name = "BtnTestRevQ"
        Me.BtnTestRevQ.Size = New System.Drawing.Size(170, 23)
        Me.BtnTestRevQ.TabIndex = 4
        Me.BtnTestRevQ.Text = "Test Connection"
        '
        'TxtRevQPassword
        '
        Me.TxtRevQPassword.Location = New System.Drawing.Point(27, 94)
        Me.TxtRevQPassword.Name = "TxtRevQPassword"
        Me.TxtRevQPassword.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.TxtRevQPassword.Properties.UseSystemPasswordChar = True
        Me.TxtRevQPassword.Size = New System.Drawing.Size(170, 20)
        Me.TxtRevQPassword.TabIndex = 1
        '
        'LabelControl28
        '
        Me.LabelControl28.Location = New System.Drawing.Point(27, 75)
        Me.LabelControl28.Name = "LabelControl28"
        Me.LabelControl28.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl28.TabIndex = 20
        Me.LabelControl28.Text = "Password"
        '
        'LabelControl29
        '
        Me.LabelControl29.Location = New System.Drawing.Point(27, 15)
        Me.LabelControl29.Name = "LabelControl29"
        Me.LabelControl29.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl29.TabIndex = 18
        Me.LabelControl29.Text = "Username"
        '
        'TxtRevQUsername
        '
        Me.TxtRevQUsername.Location = New System.Drawing.Point(27, 34)
        Me.TxtRevQUsername.Name = "TxtRevQUsername"
        Me.TxtRevQUsername.Size = New System.Drawing.Size(170, 20)
        Me.TxtRevQUsername.TabIndex = 0
        '
        'WizardPageDeepSee
        '
        Me.WizardPageDeepSee.Controls.Add(Me.BtnDeepSeeTestConnection)
        Me.WizardPageDeepSee.Controls.Add(Me.TxtDeepSeePassword)
        Me.WizardPageDeepSee.Controls.Add(Me.LabelControl32)
        Me.WizardPageDeepSee.Controls.Add(Me.LabelControl33)
        Me.WizardPageDeepSee.Controls.Add(Me.TxtDeepSeeUserName)
        Me.WizardPageDeepSee.Controls.Add(Me.lblDeepSeeServer)
        Me.WizardPageDeepSee.Controls.Add(Me.TxtDeepSeeServer)
        Me.WizardPageDeepSee.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageDeepSee.Name = "WizardPageDeepSee"
        Me.WizardPageDeepSee.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageDeepSee.Text = "Logon to VIP Data Manager"
        '
        'BtnDeepSeeTestConnection
        '
        Me.BtnDeepSeeTestConnection.Location = New System.Drawing.Point(204, 76)
        Me.BtnDeepSeeTestConnection.Name = "BtnDeepSeeTestConnection"
        Me.BtnDeepSeeTestConnection.Size = New System.Drawing.Size(170, 23)
        Me.BtnDeepSeeTestConnection.TabIndex = 23
        Me.BtnDeepSeeTestConnection.Text = "Test Connection"
        '
        'TxtDeepSeePassword
        '
        Me.TxtDeepSeePassword.Location = New System.Drawing.Point(17, 137)
        Me.TxtDeepSeePassword.Name = "TxtDeepSeePassword"
        Me.TxtDeepSeePassword.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.TxtDeepSeePassword.Properties.UseSystemPasswordChar = True
        Me.TxtDeepSeePassword.Size = New System.Drawing.Size(170, 20)
        Me.TxtDeepSeePassword.TabIndex = 22
        '
        'LabelControl32
        '
        Me.LabelControl32.Location = New System.Drawing.Point(17, 118)
        Me.LabelControl32.Name = "LabelControl32"
        Me.LabelControl32.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl32.TabIndex = 25
        Me.LabelControl32.Text = "Password"
        '
        'LabelControl33
        '
        Me.LabelControl33.Location = New System.Drawing.Point(17, 59)
        Me.LabelControl33.Name = "LabelControl33"
        Me.LabelControl33.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl33.TabIndex = 24
        Me.LabelControl33.Text = "Username"
        '
        'TxtDeepSeeUserName
        '
        Me.TxtDeepSeeUserName.Location = New System.Drawing.Point(17, 78)
        Me.TxtDeepSeeUserName.Name = "TxtDeepSeeUserName"
        Me.TxtDeepSeeUserName.Size = New System.Drawing.Size(170, 20)
        Me.TxtDeepSeeUserName.TabIndex = 21
        '
        'lblDeepSeeServer
        '
        Me.lblDeepSeeServer.Location = New System.Drawing.Point(17, 5)
        Me.lblDeepSeeServer.Name = "lblDeepSeeServer"
        Me.lblDeepSeeServer.Size = New System.Drawing.Size(32, 13)
        Me.lblDeepSeeServer.TabIndex = 1
        Me.lblDeepSeeServer.Text = "Server"
        '
        'TxtDeepSeeServer
        '
        Me.TxtDeepSeeServer.Location = New System.Drawing.Point(17, 24)
        Me.TxtDeepSeeServer.Name = "TxtDeepSeeServer"
        Me.TxtDeepSeeServer.Size = New System.Drawing.Size(449, 20)
        Me.TxtDeepSeeServer.TabIndex = 0
        '
        'WizardPageACE
        '
        Me.WizardPageACE.Controls.Add(Me.TxtParameter)
        Me.WizardPageACE.Controls.Add(Me.LabelControl38)
        Me.WizardPageACE.Controls.Add(Me.TxtACEReportName)
        Me.WizardPageACE.Controls.Add(Me.LabelControl36)
        Me.WizardPageACE.Controls.Add(Me.LabelControl34)
        Me.WizardPageACE.Controls.Add(Me.TxtACEServer)
        Me.WizardPageACE.Controls.Add(Me.TxtACECustomerID)
        Me.WizardPageACE.Controls.Add(Me.LabelControl35)
        Me.WizardPageACE.Controls.Add(Me.BtnACETestConnection)
        Me.WizardPageACE.Controls.Add(Me.LabelControl37)
        Me.WizardPageACE.Controls.Add(Me.TxtACEAPIKey)
        Me.WizardPageACE.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageACE.Name = "WizardPageACE"
        Me.WizardPageACE.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageACE.Text = "Logon to VIP Data Manager"
        '
        'TxtParameter
        '
        Me.TxtParameter.Location = New System.Drawing.Point(169, 148)
        Me.TxtParameter.Name = "TxtParameter"
        Me.TxtParameter.Size = New System.Drawing.Size(135, 20)
        Me.TxtParameter.TabIndex = 4
        '
        'LabelControl38
        '
        Me.LabelControl38.Location = New System.Drawing.Point(169, 128)
        Me.LabelControl38.Name = "LabelControl38"
        Me.LabelControl38.Size = New System.Drawing.Size(80, 13)
        Me.LabelControl38.TabIndex = 38
        Me.LabelControl38.Text = "Report Parameter"
        '
        'TxtACEReportName
        '
        Me.TxtACEReportName.Location = New System.Drawing.Point(310, 89)
        Me.TxtACEReportName.Name = "TxtACEReportName"
        Me.TxtACEReportName.Size = New System.Drawing.Size(170, 20)
        Me.TxtACEReportName.TabIndex = 2
        '
        'LabelControl36
        '
        Me.LabelControl36.Location = New System.Drawing.Point(310, 68)
        Me.LabelControl36.Name = "LabelControl36"
        Me.LabelControl36.Size = New System.Drawing.Size(63, 13)
        Me.LabelControl36.TabIndex = 36
        Me.LabelControl36.Text = "Report Path"
        '
        'LabelControl34
        '
        Me.LabelControl34.Location = New System.Drawing.Point(18, 70)
        Me.LabelControl34.Name = "LabelControl34"
        Me.LabelControl34.Size = New System.Drawing.Size(32, 13)
        Me.LabelControl34.TabIndex = 34
        Me.LabelControl34.Text = "Server"
        '
        'TxtACEServer
        '
        Me.TxtACEServer.Location = New System.Drawing.Point(18, 89)
        Me.TxtACEServer.Name = "TxtACEServer"
        Me.TxtACEServer.Size = New System.Drawing.Size(286, 20)
        Me.TxtACEServer.TabIndex = 1
        '
        'TxtACECustomerID
        '
        Me.TxtACECustomerID.Location = New System.Drawing.Point(18, 148)
        Me.TxtACECustomerID.Name = "TxtACECustomerID"
        Me.TxtACECustomerID.Size = New System.Drawing.Size(145, 20)
        Me.TxtACECustomerID.TabIndex = 3
        '
        'LabelControl35
        '
        Me.LabelControl35.Location = New System.Drawing.Point(18, 128)
        Me.LabelControl35.Name = "LabelControl35"
        Me.LabelControl35.Size = New System.Drawing.Size(60, 13)
        Me.LabelControl35.TabIndex = 33
        Me.LabelControl35.Text = "Customer ID"
        '
        'BtnACETestConnection
        '
        Me.BtnACETestConnection.Location = New System.Drawing.Point(310, 147)
        Me.BtnACETestConnection.Name = "BtnACETestConnection"
        Me.BtnACETestConnection.Size = New System.Drawing.Size(170, 23)
        Me.BtnACETestConnection.TabIndex = 5
        Me.BtnACETestConnection.Text = "Test Connection"
        '
        'LabelControl37
        '
        Me.LabelControl37.Location = New System.Drawing.Point(18, 14)
        Me.LabelControl37.Name = "LabelControl37"
        Me.LabelControl37.Size = New System.Drawing.Size(38, 13)
        Me.LabelControl37.TabIndex = 31
        Me.LabelControl37.Text = "API Key"
        '
        'TxtACEAPIKey
        '
        Me.TxtACEAPIKey.Location = New System.Drawing.Point(18, 33)
        Me.TxtACEAPIKey.Name = "TxtACEAPIKey"
        Me.TxtACEAPIKey.Properties.Mask.EditMask = "\p{IsLatin-1Supplement}+"
        Me.TxtACEAPIKey.Properties.UseSystemPasswordChar = True
        Me.TxtACEAPIKey.Size = New System.Drawing.Size(462, 20)
        Me.TxtACEAPIKey.TabIndex = 0
        '
        'WizardPageQuaneVo
        '
        Me.WizardPageQuaneVo.Controls.Add(Me.ChkWRUseAPIKey)
        Me.WizardPageQuaneVo.Controls.Add(Me.ChkWRAD)
        Me.WizardPageQuaneVo.Controls.Add(Me.LabelControl43)
        Me.WizardPageQuaneVo.Controls.Add(Me.TxtQuaneVoValue)
        Me.WizardPageQuaneVo.Controls.Add(Me.BtnRefreshWRConnections)
        Me.WizardPageQuaneVo.Controls.Add(Me.LabelControl42)
        Me.WizardPageQuaneVo.Controls.Add(Me.TxtWRTestConnection)
        Me.WizardPageQuaneVo.Controls.Add(Me.TxtWRPassword)
        Me.WizardPageQuaneVo.Controls.Add(Me.LblWRPassword)
        Me.WizardPageQuaneVo.Controls.Add(Me.LblWRUserName)
        Me.WizardPageQuaneVo.Controls.Add(Me.TxtWRUsername)
        Me.WizardPageQuaneVo.Controls.Add(Me.LabelControl41)
        Me.WizardPageQuaneVo.Controls.Add(Me.TxtWRURL)
        Me.WizardPageQuaneVo.Controls.Add(Me.CmbWRConnections)
        Me.WizardPageQuaneVo.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageQuaneVo.Name = "WizardPageQuaneVo"
        Me.WizardPageQuaneVo.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageQuaneVo.Text = "Logon to VIP Data Manager"
        '
        'ChkWRUseAPIKey
        '
        Me.ChkWRUseAPIKey.Location = New System.Drawing.Point(199, 127)
        Me.ChkWRUseAPIKey.Name = "ChkWRUseAPIKey"
        Me.ChkWRUseAPIKey.Properties.Caption = "Use API Key"
        Me.ChkWRUseAPIKey.Size = New System.Drawing.Size(88, 18)
        Me.ChkWRUseAPIKey.TabIndex = 38
        '
        'ChkWRAD
        '
        Me.ChkWRAD.Location = New System.Drawing.Point(200, 151)
        Me.ChkWRAD.Name = "ChkWRAD"
        Me.ChkWRAD.Properties.Caption = "Active Directory"
        Me.ChkWRAD.Size = New System.Drawing.Size(103, 18)
        Me.ChkWRAD.TabIndex = 3
        '
        'LabelControl43
        '
        Me.LabelControl43.Location = New System.Drawing.Point(13, 170)
        Me.LabelControl43.Name = "LabelControl43"
        Me.LabelControl43.Size = New System.Drawing.Size(89, 13)
        Me.LabelControl43.TabIndex = 37
        Me.LabelControl43.Text = "Report Web Path:"
        '
        'TxtQuaneVoValue
        '
        Me.TxtQuaneVoValue.Location = New System.Drawing.Point(13, 188)
        Me.TxtQuaneVoValue.Name = "TxtQuaneVoValue"
        Me.TxtQuaneVoValue.Properties.UseSystemPasswordChar = True
        Me.TxtQuaneVoValue.Size = New System.Drawing.Size(357, 20)
        Me.TxtQuaneVoValue.TabIndex = 4
        '
        'BtnRefreshWRConnections
        '
        Me.BtnRefreshWRConnections.Location = New System.Drawing.Point(387, 79)
        Me.BtnRefreshWRConnections.Name = "BtnRefreshWRConnections"
        Me.BtnRefreshWRConnections.Size = New System.Drawing.Size(84, 23)
        Me.BtnRefreshWRConnections.TabIndex = 5
        Me.BtnRefreshWRConnections.Text = "Refresh"
        '
        'LabelControl42
        '
        Me.LabelControl42.Location = New System.Drawing.Point(200, 64)
        Me.LabelControl42.Margin = New System.Windows.Forms.Padding(2)
        Me.LabelControl42.Name = "LabelControl42"
        Me.LabelControl42.Size = New System.Drawing.Size(87, 13)
        Me.LabelControl42.TabIndex = 34
        Me.LabelControl42.Text = "Connection String"
        '
        'TxtWRTestConnection
        '
        Me.TxtWRTestConnection.Location = New System.Drawing.Point(387, 186)
        Me.TxtWRTestConnection.Name = "TxtWRTestConnection"
        Me.TxtWRTestConnection.Size = New System.Drawing.Size(84, 23)
        Me.TxtWRTestConnection.TabIndex = 7
        Me.TxtWRTestConnection.Text = "Test Connection"
        '
        'TxtWRPassword
        '
        Me.TxtWRPassword.Location = New System.Drawing.Point(13, 135)
        Me.TxtWRPassword.Name = "TxtWRPassword"
        Me.TxtWRPassword.Properties.MaskSettings.Set("mask", "\p{IsLatin-1Supplement}+")
        Me.TxtWRPassword.Properties.UseSystemPasswordChar = True
        Me.TxtWRPassword.Size = New System.Drawing.Size(170, 20)
        Me.TxtWRPassword.TabIndex = 2
        '
        'LblWRPassword
        '
        Me.LblWRPassword.Location = New System.Drawing.Point(13, 116)
        Me.LblWRPassword.Name = "LblWRPassword"
        Me.LblWRPassword.Size = New System.Drawing.Size(46, 13)
        Me.LblWRPassword.TabIndex = 32
        Me.LblWRPassword.Text = "Password"
        '
        'LblWRUserName
        '
        Me.LblWRUserName.Location = New System.Drawing.Point(13, 62)
        Me.LblWRUserName.Name = "LblWRUserName"
        Me.LblWRUserName.Size = New System.Drawing.Size(48, 13)
        Me.LblWRUserName.TabIndex = 31
        Me.LblWRUserName.Text = "Username"
        '
        'TxtWRUsername
        '
        Me.TxtWRUsername.Location = New System.Drawing.Point(13, 81)
        Me.TxtWRUsername.Name = "TxtWRUsername"
        Me.TxtWRUsername.Size = New System.Drawing.Size(170, 20)
        Me.TxtWRUsername.TabIndex = 1
        '
        'LabelControl41
        '
        Me.LabelControl41.Location = New System.Drawing.Point(13, 11)
        Me.LabelControl41.Name = "LabelControl41"
        Me.LabelControl41.Size = New System.Drawing.Size(19, 13)
        Me.LabelControl41.TabIndex = 27
        Me.LabelControl41.Text = "URL"
        '
        'TxtWRURL
        '
        Me.TxtWRURL.Location = New System.Drawing.Point(13, 30)
        Me.TxtWRURL.Name = "TxtWRURL"
        Me.TxtWRURL.Size = New System.Drawing.Size(458, 20)
        Me.TxtWRURL.TabIndex = 0
        '
        'CmbWRConnections
        '
        Me.CmbWRConnections.Location = New System.Drawing.Point(200, 81)
        Me.CmbWRConnections.Margin = New System.Windows.Forms.Padding(2)
        Me.CmbWRConnections.Name = "CmbWRConnections"
        Me.CmbWRConnections.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbWRConnections.Size = New System.Drawing.Size(170, 20)
        Me.CmbWRConnections.TabIndex = 6
        '
        'WizardPageKatabat
        '
        Me.WizardPageKatabat.Controls.Add(Me.btnTestConnectionKatabat)
        Me.WizardPageKatabat.Controls.Add(Me.txtPasswordKatabat)
        Me.WizardPageKatabat.Controls.Add(Me.LabelControl44)
        Me.WizardPageKatabat.Controls.Add(Me.LabelControl45)
        Me.WizardPageKatabat.Controls.Add(Me.txtUsernameKatabat)
        Me.WizardPageKatabat.Controls.Add(Me.LabelControl46)
        Me.WizardPageKatabat.Controls.Add(Me.txtDatabaseKatabat)
        Me.WizardPageKatabat.Controls.Add(Me.LabelControl47)
        Me.WizardPageKatabat.Controls.Add(Me.LabelControl48)
        Me.WizardPageKatabat.Controls.Add(Me.txtPortKatabat)
        Me.WizardPageKatabat.Controls.Add(Me.LabelControl49)
        Me.WizardPageKatabat.Controls.Add(Me.LabelControl50)
        Me.WizardPageKatabat.Controls.Add(Me.TextEdit5)
        Me.WizardPageKatabat.Controls.Add(Me.LabelControl51)
        Me.WizardPageKatabat.Controls.Add(Me.txtServerKatabat)
        Me.WizardPageKatabat.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageKatabat.Name = "WizardPageKatabat"
        Me.WizardPageKatabat.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageKatabat.Text = "Logon to VIP Data Manager"
        '
        'btnTestConnectionKatabat
        '
        Me.btnTestConnectionKatabat.Location = New System.Drawing.Point(322, 122)
        Me.btnTestConnectionKatabat.Name = "btnTestConnectionKatabat"
        Me.btnTestConnectionKatabat.Size = New System.Drawing.Size(124, 23)
        Me.btnTestConnectionKatabat.TabIndex = 31
        Me.btnTestConnectionKatabat.Text = "Test Connection"
        '
        'txtPasswordKatabat
        '
        Me.txtPasswordKatabat.Location = New System.Drawing.Point(322, 88)
        Me.txtPasswordKatabat.Name = "txtPasswordKatabat"
        Me.txtPasswordKatabat.Properties.MaskSettings.Set("mask", "\p{IsLatin-1Supplement}+")
        Me.txtPasswordKatabat.Properties.UseSystemPasswordChar = True
        Me.txtPasswordKatabat.Size = New System.Drawing.Size(124, 20)
        Me.txtPasswordKatabat.TabIndex = 29
        '
        'LabelControl44
        '
        Me.LabelControl44.Location = New System.Drawing.Point(322, 69)
        Me.LabelControl44.Name = "LabelControl44"
        Me.LabelControl44.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl44.TabIndex = 28
        Me.LabelControl44.Text = "Password"
        '
        'LabelControl45
        '
        Me.LabelControl45.Location = New System.Drawing.Point(182, 69)
        Me.LabelControl45.Name = "LabelControl45"
        Me.LabelControl45.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl45.TabIndex = 26
        Me.LabelControl45.Text = "Username"
        '
        'txtUsernameKatabat
        '
        Me.txtUsernameKatabat.Location = New System.Drawing.Point(182, 88)
        Me.txtUsernameKatabat.Name = "txtUsernameKatabat"
        Me.txtUsernameKatabat.Size = New System.Drawing.Size(124, 20)
        Me.txtUsernameKatabat.TabIndex = 27
        '
        'LabelControl46
        '
        Me.LabelControl46.Location = New System.Drawing.Point(41, 69)
        Me.LabelControl46.Name = "LabelControl46"
        Me.LabelControl46.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl46.TabIndex = 23
        Me.LabelControl46.Text = "Database"
        '
        'txtDatabaseKatabat
        '
        Me.txtDatabaseKatabat.Location = New System.Drawing.Point(41, 88)
        Me.txtDatabaseKatabat.Name = "txtDatabaseKatabat"
        Me.txtDatabaseKatabat.Size = New System.Drawing.Size(124, 20)
        Me.txtDatabaseKatabat.TabIndex = 24
        '
        'LabelControl47
        '
        Me.LabelControl47.Location = New System.Drawing.Point(312, 43)
        Me.LabelControl47.Name = "LabelControl47"
        Me.LabelControl47.Size = New System.Drawing.Size(4, 13)
        Me.LabelControl47.TabIndex = 25
        Me.LabelControl47.Text = ":"
        '
        'LabelControl48
        '
        Me.LabelControl48.Location = New System.Drawing.Point(322, 21)
        Me.LabelControl48.Name = "LabelControl48"
        Me.LabelControl48.Size = New System.Drawing.Size(90, 13)
        Me.LabelControl48.TabIndex = 21
        Me.LabelControl48.Text = "Optional and Port"
        '
        'txtPortKatabat
        '
        Me.txtPortKatabat.Location = New System.Drawing.Point(322, 40)
        Me.txtPortKatabat.Name = "txtPortKatabat"
        Me.txtPortKatabat.Size = New System.Drawing.Size(124, 20)
        Me.txtPortKatabat.TabIndex = 22
        '
        'LabelControl49
        '
        Me.LabelControl49.Location = New System.Drawing.Point(171, 43)
        Me.LabelControl49.Name = "LabelControl49"
        Me.LabelControl49.Size = New System.Drawing.Size(5, 13)
        Me.LabelControl49.TabIndex = 20
        Me.LabelControl49.Text = "\"
        '
        'LabelControl50
        '
        Me.LabelControl50.Location = New System.Drawing.Point(182, 21)
        Me.LabelControl50.Name = "LabelControl50"
        Me.LabelControl50.Size = New System.Drawing.Size(112, 13)
        Me.LabelControl50.TabIndex = 18
        Me.LabelControl50.Text = "Instance or Datasource"
        '
        'TextEdit5
        '
        Me.TextEdit5.Location = New System.Drawing.Point(182, 40)
        Me.TextEdit5.Name = "TextEdit5"
        Me.TextEdit5.Size = New System.Drawing.Size(124, 20)
        Me.TextEdit5.TabIndex = 19
        '
        'LabelControl51
        '
        Me.LabelControl51.Location = New System.Drawing.Point(41, 21)
        Me.LabelControl51.Name = "LabelControl51"
        Me.LabelControl51.Size = New System.Drawing.Size(32, 13)
        Me.LabelControl51.TabIndex = 16
        Me.LabelControl51.Text = "Server"
        '
        'txtServerKatabat
        '
        Me.txtServerKatabat.Location = New System.Drawing.Point(41, 40)
        Me.txtServerKatabat.Name = "txtServerKatabat"
        Me.txtServerKatabat.Size = New System.Drawing.Size(124, 20)
        Me.txtServerKatabat.TabIndex = 17
        '
        'WizardPageSnowflake
        '
        Me.WizardPageSnowflake.Controls.Add(Me.BtnTestConnectionSnowflake)
        Me.WizardPageSnowflake.Controls.Add(Me.BtnRefreshListSnowflake)
        Me.WizardPageSnowflake.Controls.Add(Me.BtnNewDSNSnowflake)
        Me.WizardPageSnowflake.Controls.Add(Me.TxtPasswordSnowflake)
        Me.WizardPageSnowflake.Controls.Add(Me.LabelControl52)
        Me.WizardPageSnowflake.Controls.Add(Me.LabelControl53)
        Me.WizardPageSnowflake.Controls.Add(Me.TxtUsernameSnowflake)
        Me.WizardPageSnowflake.Controls.Add(Me.LabelControl54)
        Me.WizardPageSnowflake.Controls.Add(Me.CmbDSNSnowflake)
        Me.WizardPageSnowflake.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageSnowflake.Name = "WizardPageSnowflake"
        Me.WizardPageSnowflake.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageSnowflake.Text = "Logon to VIP Data Manager"
        '
        'BtnTestConnectionSnowflake
        '
        Me.BtnTestConnectionSnowflake.Location = New System.Drawing.Point(226, 85)
        Me.BtnTestConnectionSnowflake.Name = "BtnTestConnectionSnowflake"
        Me.BtnTestConnectionSnowflake.Size = New System.Drawing.Size(152, 23)
        Me.BtnTestConnectionSnowflake.TabIndex = 3
        Me.BtnTestConnectionSnowflake.Text = "Test Connection"
        '
        'BtnRefreshListSnowflake
        '
        Me.BtnRefreshListSnowflake.Location = New System.Drawing.Point(226, 41)
        Me.BtnRefreshListSnowflake.Name = "BtnRefreshListSnowflake"
        Me.BtnRefreshListSnowflake.Size = New System.Drawing.Size(73, 23)
        Me.BtnRefreshListSnowflake.TabIndex = 4
        Me.BtnRefreshListSnowflake.Text = "Refresh"
        '
        'BtnNewDSNSnowflake
        '
        Me.BtnNewDSNSnowflake.Location = New System.Drawing.Point(305, 41)
        Me.BtnNewDSNSnowflake.Name = "BtnNewDSNSnowflake"
        Me.BtnNewDSNSnowflake.Size = New System.Drawing.Size(73, 23)
        Me.BtnNewDSNSnowflake.TabIndex = 5
        Me.BtnNewDSNSnowflake.Text = "New DSN"
        '
        'TxtPasswordSnowflake
        '
        Me.TxtPasswordSnowflake.Location = New System.Drawing.Point(38, 135)
        Me.TxtPasswordSnowflake.Name = "TxtPasswordSnowflake"
        Me.TxtPasswordSnowflake.Properties.MaskSettings.Set("mask", "\p{IsLatin-1Supplement}+")
        Me.TxtPasswordSnowflake.Properties.UseSystemPasswordChar = True
        Me.TxtPasswordSnowflake.Size = New System.Drawing.Size(170, 20)
        Me.TxtPasswordSnowflake.TabIndex = 2
        '
        'LabelControl52
        '
        Me.LabelControl52.Location = New System.Drawing.Point(38, 116)
        Me.LabelControl52.Name = "LabelControl52"
        Me.LabelControl52.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl52.TabIndex = 15
        Me.LabelControl52.Text = "Password"
        '
        'LabelControl53
        '
        Me.LabelControl53.Location = New System.Drawing.Point(38, 68)
        Me.LabelControl53.Name = "LabelControl53"
        Me.LabelControl53.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl53.TabIndex = 13
        Me.LabelControl53.Text = "Username"
        '
        'TxtUsernameSnowflake
        '
        Me.TxtUsernameSnowflake.Location = New System.Drawing.Point(38, 87)
        Me.TxtUsernameSnowflake.Name = "TxtUsernameSnowflake"
        Me.TxtUsernameSnowflake.Size = New System.Drawing.Size(170, 20)
        Me.TxtUsernameSnowflake.TabIndex = 1
        '
        'LabelControl54
        '
        Me.LabelControl54.Location = New System.Drawing.Point(38, 24)
        Me.LabelControl54.Name = "LabelControl54"
        Me.LabelControl54.Size = New System.Drawing.Size(20, 13)
        Me.LabelControl54.TabIndex = 9
        Me.LabelControl54.Text = "DSN"
        '
        'CmbDSNSnowflake
        '
        Me.CmbDSNSnowflake.Location = New System.Drawing.Point(38, 43)
        Me.CmbDSNSnowflake.Name = "CmbDSNSnowflake"
        Me.CmbDSNSnowflake.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbDSNSnowflake.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.CmbDSNSnowflake.Size = New System.Drawing.Size(170, 20)
        Me.CmbDSNSnowflake.TabIndex = 0
        '
        'WizardPageRocketU2
        '
        Me.WizardPageRocketU2.Controls.Add(Me.LabelControl59)
        Me.WizardPageRocketU2.Controls.Add(Me.TxtDatabaseRocketU2)
        Me.WizardPageRocketU2.Controls.Add(Me.LabelControl56)
        Me.WizardPageRocketU2.Controls.Add(Me.CmbPlatformRocketU2)
        Me.WizardPageRocketU2.Controls.Add(Me.LabelControl55)
        Me.WizardPageRocketU2.Controls.Add(Me.TxtServerRocketU2)
        Me.WizardPageRocketU2.Controls.Add(Me.BtnTestConnectionRocketU2)
        Me.WizardPageRocketU2.Controls.Add(Me.TxtPasswordRocketU2)
        Me.WizardPageRocketU2.Controls.Add(Me.LabelControl57)
        Me.WizardPageRocketU2.Controls.Add(Me.LabelControl58)
        Me.WizardPageRocketU2.Controls.Add(Me.TxtUsernameRocketU2)
        Me.WizardPageRocketU2.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageRocketU2.Name = "WizardPageRocketU2"
        Me.WizardPageRocketU2.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageRocketU2.Text = "Logon to VIP Data Manager"
        '
        'LabelControl59
        '
        Me.LabelControl59.Location = New System.Drawing.Point(210, 62)
        Me.LabelControl59.Name = "LabelControl59"
        Me.LabelControl59.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl59.TabIndex = 38
        Me.LabelControl59.Text = "Database"
        '
        'TxtDatabaseRocketU2
        '
        Me.TxtDatabaseRocketU2.Location = New System.Drawing.Point(210, 81)
        Me.TxtDatabaseRocketU2.Name = "TxtDatabaseRocketU2"
        Me.TxtDatabaseRocketU2.Size = New System.Drawing.Size(170, 20)
        Me.TxtDatabaseRocketU2.TabIndex = 3
        '
        'LabelControl56
        '
        Me.LabelControl56.Location = New System.Drawing.Point(18, 111)
        Me.LabelControl56.Name = "LabelControl56"
        Me.LabelControl56.Size = New System.Drawing.Size(40, 13)
        Me.LabelControl56.TabIndex = 35
        Me.LabelControl56.Text = "Platform"
        '
        'CmbPlatformRocketU2
        '
        Me.CmbPlatformRocketU2.Location = New System.Drawing.Point(18, 129)
        Me.CmbPlatformRocketU2.Name = "CmbPlatformRocketU2"
        Me.CmbPlatformRocketU2.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbPlatformRocketU2.Properties.Items.AddRange(New Object() {"Windows", "Mobile", "Sybase"})
        Me.CmbPlatformRocketU2.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.CmbPlatformRocketU2.Size = New System.Drawing.Size(170, 20)
        Me.CmbPlatformRocketU2.TabIndex = 4
        '
        'LabelControl55
        '
        Me.LabelControl55.Location = New System.Drawing.Point(18, 62)
        Me.LabelControl55.Name = "LabelControl55"
        Me.LabelControl55.Size = New System.Drawing.Size(32, 13)
        Me.LabelControl55.TabIndex = 34
        Me.LabelControl55.Text = "Server"
        '
        'TxtServerRocketU2
        '
        Me.TxtServerRocketU2.Location = New System.Drawing.Point(18, 81)
        Me.TxtServerRocketU2.Name = "TxtServerRocketU2"
        Me.TxtServerRocketU2.Size = New System.Drawing.Size(170, 20)
        Me.TxtServerRocketU2.TabIndex = 2
        '
        'BtnTestConnectionRocketU2
        '
        Me.BtnTestConnectionRocketU2.Location = New System.Drawing.Point(210, 127)
        Me.BtnTestConnectionRocketU2.Name = "BtnTestConnectionRocketU2"
        Me.BtnTestConnectionRocketU2.Size = New System.Drawing.Size(170, 23)
        Me.BtnTestConnectionRocketU2.TabIndex = 5
        Me.BtnTestConnectionRocketU2.Text = "Test Connection"
        '
        'TxtPasswordRocketU2
        '
        Me.TxtPasswordRocketU2.Location = New System.Drawing.Point(210, 33)
        Me.TxtPasswordRocketU2.Name = "TxtPasswordRocketU2"
        Me.TxtPasswordRocketU2.Properties.MaskSettings.Set("mask", "\p{IsLatin-1Supplement}+")
        Me.TxtPasswordRocketU2.Properties.UseSystemPasswordChar = True
        Me.TxtPasswordRocketU2.Size = New System.Drawing.Size(170, 20)
        Me.TxtPasswordRocketU2.TabIndex = 1
        '
        'LabelControl57
        '
        Me.LabelControl57.Location = New System.Drawing.Point(210, 14)
        Me.LabelControl57.Name = "LabelControl57"
        Me.LabelControl57.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl57.TabIndex = 32
        Me.LabelControl57.Text = "Password"
        '
        'LabelControl58
        '
        Me.LabelControl58.Location = New System.Drawing.Point(18, 14)
        Me.LabelControl58.Name = "LabelControl58"
        Me.LabelControl58.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl58.TabIndex = 31
        Me.LabelControl58.Text = "Username"
        '
        'TxtUsernameRocketU2
        '
        Me.TxtUsernameRocketU2.Location = New System.Drawing.Point(18, 33)
        Me.TxtUsernameRocketU2.Name = "TxtUsernameRocketU2"
        Me.TxtUsernameRocketU2.Size = New System.Drawing.Size(170, 20)
        Me.TxtUsernameRocketU2.TabIndex = 0
        '
        'WizardPageOracle
        '
        Me.WizardPageOracle.Controls.Add(Me.BtnTestConnectionOracle)
        Me.WizardPageOracle.Controls.Add(Me.LabelControl62)
        Me.WizardPageOracle.Controls.Add(Me.TxtDataSourceOracle)
        Me.WizardPageOracle.Controls.Add(Me.TxtPasswordOracle)
        Me.WizardPageOracle.Controls.Add(Me.LabelControl60)
        Me.WizardPageOracle.Controls.Add(Me.LabelControl61)
        Me.WizardPageOracle.Controls.Add(Me.TxtUserNameOracle)
        Me.WizardPageOracle.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageOracle.Name = "WizardPageOracle"
        Me.WizardPageOracle.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageOracle.Text = "Logon to VIP Data Manager"
        '
        'BtnTestConnectionOracle
        '
        Me.BtnTestConnectionOracle.Location = New System.Drawing.Point(234, 173)
        Me.BtnTestConnectionOracle.Name = "BtnTestConnectionOracle"
        Me.BtnTestConnectionOracle.Size = New System.Drawing.Size(206, 23)
        Me.BtnTestConnectionOracle.TabIndex = 39
        Me.BtnTestConnectionOracle.Text = "Test Connection"
        '
        'LabelControl62
        '
        Me.LabelControl62.Location = New System.Drawing.Point(27, 66)
        Me.LabelControl62.Name = "LabelControl62"
        Me.LabelControl62.Size = New System.Drawing.Size(59, 13)
        Me.LabelControl62.TabIndex = 38
        Me.LabelControl62.Text = "Data Source"
        '
        'TxtDataSourceOracle
        '
        Me.TxtDataSourceOracle.Location = New System.Drawing.Point(27, 85)
        Me.TxtDataSourceOracle.Name = "TxtDataSourceOracle"
        Me.TxtDataSourceOracle.Size = New System.Drawing.Size(413, 82)
        Me.TxtDataSourceOracle.TabIndex = 37
        '
        'TxtPasswordOracle
        '
        Me.TxtPasswordOracle.Location = New System.Drawing.Point(234, 36)
        Me.TxtPasswordOracle.Name = "TxtPasswordOracle"
        Me.TxtPasswordOracle.Properties.MaskSettings.Set("mask", "\p{IsLatin-1Supplement}+")
        Me.TxtPasswordOracle.Properties.UseSystemPasswordChar = True
        Me.TxtPasswordOracle.Size = New System.Drawing.Size(206, 20)
        Me.TxtPasswordOracle.TabIndex = 34
        '
        'LabelControl60
        '
        Me.LabelControl60.Location = New System.Drawing.Point(234, 17)
        Me.LabelControl60.Name = "LabelControl60"
        Me.LabelControl60.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl60.TabIndex = 36
        Me.LabelControl60.Text = "Password"
        '
        'LabelControl61
        '
        Me.LabelControl61.Location = New System.Drawing.Point(27, 17)
        Me.LabelControl61.Name = "LabelControl61"
        Me.LabelControl61.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl61.TabIndex = 35
        Me.LabelControl61.Text = "Username"
        '
        'TxtUserNameOracle
        '
        Me.TxtUserNameOracle.Location = New System.Drawing.Point(27, 36)
        Me.TxtUserNameOracle.Name = "TxtUserNameOracle"
        Me.TxtUserNameOracle.Size = New System.Drawing.Size(201, 20)
        Me.TxtUserNameOracle.TabIndex = 33
        '
        'WizardPageDatasent
        '
        Me.WizardPageDatasent.Controls.Add(Me.BtnDatasentTestConnection)
        Me.WizardPageDatasent.Controls.Add(Me.TxtDatasentPassword)
        Me.WizardPageDatasent.Controls.Add(Me.LabelControl39)
        Me.WizardPageDatasent.Controls.Add(Me.LabelControl40)
        Me.WizardPageDatasent.Controls.Add(Me.TxtDatasentUsername)
        Me.WizardPageDatasent.Controls.Add(Me.LabelControl63)
        Me.WizardPageDatasent.Controls.Add(Me.TxtDatasentServer)
        Me.WizardPageDatasent.DescriptionText = "Logon to VIP Data Manager"
        Me.WizardPageDatasent.Name = "WizardPageDatasent"
        Me.WizardPageDatasent.Size = New System.Drawing.Size(483, 220)
        Me.WizardPageDatasent.Text = "Logon to VIP Data Manager"
        '
        'BtnDatasentTestConnection
        '
        Me.BtnDatasentTestConnection.Location = New System.Drawing.Point(204, 105)
        Me.BtnDatasentTestConnection.Name = "BtnDatasentTestConnection"
        Me.BtnDatasentTestConnection.Size = New System.Drawing.Size(170, 23)
        Me.BtnDatasentTestConnection.TabIndex = 30
        Me.BtnDatasentTestConnection.Text = "Test Connection"
        '
        'TxtDatasentPassword
        '
        Me.TxtDatasentPassword.Location = New System.Drawing.Point(17, 166)
        Me.TxtDatasentPassword.Name = "TxtDatasentPassword"
        Me.TxtDatasentPassword.Properties.MaskSettings.Set("mask", "\p{IsLatin-1Supplement}+")
        Me.TxtDatasentPassword.Properties.UseSystemPasswordChar = True
        Me.TxtDatasentPassword.Size = New System.Drawing.Size(170, 20)
        Me.TxtDatasentPassword.TabIndex = 29
        '
        'LabelControl39
        '
        Me.LabelControl39.Location = New System.Drawing.Point(17, 147)
        Me.LabelControl39.Name = "LabelControl39"
        Me.LabelControl39.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl39.TabIndex = 32
        Me.LabelControl39.Text = "Password"
        '
        'LabelControl40
        '
        Me.LabelControl40.Location = New System.Drawing.Point(17, 88)
        Me.LabelControl40.Name = "LabelControl40"
        Me.LabelControl40.Size = New System.Drawing.Size(48, 13)
        Me.LabelControl40.TabIndex = 31
        Me.LabelControl40.Text = "Username"
        '
        'TxtDatasentUsername
        '
        Me.TxtDatasentUsername.Location = New System.Drawing.Point(17, 107)
        Me.TxtDatasentUsername.Name = "TxtDatasentUsername"
        Me.TxtDatasentUsername.Size = New System.Drawing.Size(170, 20)
        Me.TxtDatasentUsername.TabIndex = 28
        '
        'LabelControl63
        '
        Me.LabelControl63.Location = New System.Drawing.Point(17, 34)
        Me.LabelControl63.Name = "LabelControl63"
        Me.LabelControl63.Size = New System.Drawing.Size(32, 13)
        Me.LabelControl63.TabIndex = 27
        Me.LabelControl63.Text = "Server"
        '
        'TxtDatasentServer
        '
        Me.TxtDatasentServer.Location = New System.Drawing.Point(17, 53)
        Me.TxtDatasentServer.Name = "TxtDatasentServer"
        Me.TxtDatasentServer.Size = New System.Drawing.Size(449, 20)
        Me.TxtDatasentServer.TabIndex = 26
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'LblProfileConnectionName
        '
        Me.LblProfileConnectionName.Location = New System.Drawing.Point(19, 37)
        Me.LblProfileConnectionName.Name = "LblProfileConnectionName"
        Me.LblProfileConnectionName.Size = New System.Drawing.Size(60, 13)
        Me.LblProfileConnectionName.TabIndex = 29
        Me.LblProfileConnectionName.Text = "Premium Log"
        '
        'TxtConnectionProfileName
        '
        Me.TxtConnectionProfileName.Location = New System.Drawing.Point(19, 54)
        Me.TxtConnectionProfileName.Name = "TxtConnectionProfileName"
        Me.TxtConnectionProfileName.Size = New System.Drawing.Size(455, 20)
        Me.TxtConnectionProfileName.TabIndex = 28
        '
        'LogonWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(543, 387)
        Me.Controls.Add(Me.WizardControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.IconOptions.Icon = CType(resources.GetObject("LogonWizard.IconOptions.Icon"), System.Drawing.Icon)
        Me.IconOptions.ShowIcon = False
        Me.Name = "LogonWizard"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Logon to VIP Data Manager"
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControl1.ResumeLayout(False)
        Me.ConnectionTypePage.ResumeLayout(False)
        Me.ConnectionTypePage.PerformLayout()
        CType(Me.TxtDataServiceAPIKey.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtDataServiceConnector.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkUseDataServiceConnector.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkPrefix.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbConnectionType.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageSQLOracleCache.ResumeLayout(False)
        Me.WizardPageSQLOracleCache.PerformLayout()
        CType(Me.ChkTrustServerCertificate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkSQLEncryptConnection.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkSSLTLS.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkTrusted.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPasswordSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUsernameSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDatabaseSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPortSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtInstanceSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtServerSQLOracleCache.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CompletionWizardPage1.ResumeLayout(False)
        Me.CompletionWizardPage1.PerformLayout()
        CType(Me.ChkRoaming.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbSchemas.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbAdditionalProfiles.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkSaveAsConnectionProfile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkQuickLogon.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageODBC.ResumeLayout(False)
        Me.WizardPageODBC.PerformLayout()
        CType(Me.txtPasswordODBC.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUsernameODBC.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbDSN.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageSelectPlatform.ResumeLayout(False)
        Me.WizardPageSelectPlatform.PerformLayout()
        CType(Me.cmbPlatform.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPasswordSelectPlatform.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUsernameSelectPlatform.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbDSNSelectPlatform.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtServerNameSelectPlatform.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageOLEDB.ResumeLayout(False)
        Me.WizardPageOLEDB.PerformLayout()
        CType(Me.txtPasswordOLEDB.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUserNameOLEDB.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbProvider.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageAccess.ResumeLayout(False)
        Me.WizardPageAccess.PerformLayout()
        CType(Me.txtPasswordAccess.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUsernameAccess.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDatabaseAccess.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageADO.ResumeLayout(False)
        Me.WizardPageADO.PerformLayout()
        CType(Me.txtPasswordADO.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUsernameADO.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbDSNAdo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageRevQ.ResumeLayout(False)
        Me.WizardPageRevQ.PerformLayout()
        CType(Me.TxtRevQServer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtRevQOrganization.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtRevQPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtRevQUsername.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageDeepSee.ResumeLayout(False)
        Me.WizardPageDeepSee.PerformLayout()
        CType(Me.TxtDeepSeePassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtDeepSeeUserName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtDeepSeeServer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageACE.ResumeLayout(False)
        Me.WizardPageACE.PerformLayout()
        CType(Me.TxtParameter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtACEReportName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtACEServer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtACECustomerID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtACEAPIKey.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageQuaneVo.ResumeLayout(False)
        Me.WizardPageQuaneVo.PerformLayout()
        CType(Me.ChkWRUseAPIKey.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkWRAD.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtQuaneVoValue.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtWRPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtWRUsername.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtWRURL.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbWRConnections.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageKatabat.ResumeLayout(False)
        Me.WizardPageKatabat.PerformLayout()
        CType(Me.txtPasswordKatabat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUsernameKatabat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDatabaseKatabat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPortKatabat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextEdit5.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtServerKatabat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageSnowflake.ResumeLayout(False)
        Me.WizardPageSnowflake.PerformLayout()
        CType(Me.TxtPasswordSnowflake.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtUsernameSnowflake.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbDSNSnowflake.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageRocketU2.ResumeLayout(False)
        Me.WizardPageRocketU2.PerformLayout()
        CType(Me.TxtDatabaseRocketU2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbPlatformRocketU2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtServerRocketU2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtPasswordRocketU2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtUsernameRocketU2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageOracle.ResumeLayout(False)
        Me.WizardPageOracle.PerformLayout()
        CType(Me.TxtDataSourceOracle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtPasswordOracle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtUserNameOracle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageDatasent.ResumeLayout(False)
        Me.WizardPageDatasent.PerformLayout()
        CType(Me.TxtDatasentPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtDatasentUsername.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtDatasentServer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtConnectionProfileName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
