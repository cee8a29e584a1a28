' Fills the connection wizard's pick lists and reacts to its load and trusted-login events. On
' load, a fresh LoadContext is made and Prep runs: Prep fills the DSN, platform, provider and
' additional-profile lists, then re-checks the profiles in CheckedProfiles. DSN and platform names
' come from the ODBC.INI registry keys, provider names from config files under the app data
' folder. FillComboBoxes instead asks the ODBC driver manager for data sources and records each
' driver in dnsnames. Option Compare Text makes the file's string comparisons ignore case.
Option Compare Text
Imports System.IO
Imports Microsoft.Win32
Imports InterSystems.Data.CacheClient
Imports Rocket.UniBasic
Imports U2.Data.Client
Imports DevExpress.XtraEditors
Imports DevExpress.XtraWizard
Imports System.Runtime.InteropServices
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraSpellChecker.Parser
Imports DevExpress.Data.Helpers

Namespace VDM
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' WithEvents lets Handles clauses attach handlers to these page controls for the RocketU2,
    ''' Oracle and Datasent connection pages and the profile name.
    ''' </summary>
    Friend WithEvents BtnTestConnectionRocketU2 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TxtPasswordRocketU2 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl57 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl58 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtUsernameRocketU2 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl59 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDatabaseRocketU2 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents WizardPageOracle As DevExpress.XtraWizard.WizardPage
    Friend WithEvents LabelControl62 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDataSourceOracle As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents TxtPasswordOracle As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl60 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl61 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtUserNameOracle As DevExpress.XtraEditors.TextEdit
    Friend WithEvents BtnTestConnectionOracle As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents ChkTrustServerCertificate As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkSQLEncryptConnection As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkWRUseAPIKey As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkRoaming As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents WizardPageDatasent As DevExpress.XtraWizard.WizardPage
    Friend WithEvents BtnDatasentTestConnection As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TxtDatasentPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl39 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl40 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDatasentUsername As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl63 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDatasentServer As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblProfileConnectionName As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtConnectionProfileName As DevExpress.XtraEditors.TextEdit

    ''' <summary>
    ''' A checked trusted login disables the shared username and password boxes, and unchecking
    ''' enables them again; their text is kept either way.
    ''' </summary>
    Private Sub chkTrusted_CheckedChanged(sender As Object, e As EventArgs) Handles chkTrusted.CheckedChanged
        If chkTrusted.Checked = False Then
            txtUsernameSQLOracleCache.Enabled = True
            txtPasswordSQLOracleCache.Enabled = True
        Else
            txtUsernameSQLOracleCache.Enabled = False
            txtPasswordSQLOracleCache.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Any exception from Prep or from the profile-name setup is caught here and reported through
    ''' ShowMsg, so the form still opens.
    ''' </summary>
    Private Sub LogonWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadContext = New LoadContextInfo()
        Try
            Prep()
            ' A non-empty ConnectionName clears the save-as check and fixes the profile name field
            ' to that name, so the user cannot rename it.
            If ConnectionName <> "" Then
                chkSaveAsConnectionProfile.Checked = False
                TxtConnectionProfileName.Text = ConnectionName
                TxtConnectionProfileName.Enabled = False
            End If

        Catch ex As Exception
            ShowMsg(Taxonomy, "", "Load Error:  " & ex.Message, False, "Information", "Information", 50890, reg.ReturnConnection(reg.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Prep clears and refills its combos, so it can run again. Registry errors from GetDNS or
    ''' GetPlatforms propagate to the caller; GetProviders swallows its own.
    ''' </summary>
    Public Sub Prep()
        GetDNS()
        GetPlatforms()
        GetProviders()
        Dim additionalCrossDataSourceARs As ArrayList
        additionalCrossDataSourceARs = GetAdditionalCrossDataSourceARs()

        CmbAdditionalProfiles.Properties.Items.Clear()
        Dim tmp As String
        For profileCount As Integer = 0 To additionalCrossDataSourceARs.Count - 1
            Dim profileIndex As Integer = CmbAdditionalProfiles.Properties.Items.Add(additionalCrossDataSourceARs.Item(profileCount))
        Next
        tmp = ""
        ' The separator is set before SetEditValue so that the joined string below is split on the
        ' same character into checked items.
        CmbAdditionalProfiles.Properties.SeparatorChar = ";"c
        ' This joins the checked profiles with semicolons, so {"A","B"} gives "A;B". An empty list
        ' gives "".
        For i = 0 To CheckedProfiles.Count - 1
            If i = CheckedProfiles.Count - 1 Then
                tmp = tmp & CheckedProfiles(i)
            Else
                tmp = tmp & CheckedProfiles(i) & ";"
            End If


        Next
        ' For CheckedProfiles {"A","B"}, the value "A;B" checks items A and B in the list just
        ' filled.
        CmbAdditionalProfiles.SetEditValue(tmp)
    End Sub

    ''' <summary>
    ''' Gathers DSN names from the machine-wide hive first, then the per-user hive. A name present
    ''' in both hives is listed twice.
    ''' </summary>
    Private Sub GetDNS()

        cmbDSN.Properties.Items.Clear()
        CmbDSNSnowflake.Properties.Items.Clear()

        Dim list As New List(Of String)

        ' OpenSubKey returns Nothing when the key is absent, so either hive may be missing. The
        ' key is opened read-only and closed after its names are read.
        Dim sk1 As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI\")

        If Not sk1 Is Nothing Then
            For Each skName As String In sk1.GetSubKeyNames()
                list.Add(skName)
            Next
            sk1.Close()
        End If
        Dim sk2 As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\ODBC\ODBC.INI\")

        If Not sk2 Is Nothing Then
            For Each skName As String In sk2.GetSubKeyNames()
                list.Add(skName)
            Next
            sk2.Close()
        End If
        ' Each name goes to the ODBC, ADO and Snowflake DSN combos; only the ODBC and Snowflake
        ' combos were cleared above.
        For Each kvp As String In list

            Dim item As Integer = cmbDSN.Properties.Items.Add(kvp)
            Dim item2 As Integer = cmbDSNAdo.Properties.Items.Add(kvp)
            Dim item1 As Integer = CmbDSNSnowflake.Properties.Items.Add(kvp)

        Next

    End Sub

    ''' <summary>
    ''' Uses the same two-hive enumeration as GetDNS, but feeds only the platform selector.
    ''' </summary>
    Private Sub GetPlatforms()
        cmbDSNSelectPlatform.Properties.Items.Clear()

        Dim list As New List(Of String)

        Dim sk1 As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI\")

        If Not sk1 Is Nothing Then
            For Each skName As String In sk1.GetSubKeyNames()
                list.Add(skName)
            Next
            sk1.Close()
        End If
        Dim sk2 As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\ODBC\ODBC.INI\")

        If Not sk2 Is Nothing Then
            For Each skName As String In sk2.GetSubKeyNames()
                list.Add(skName)
            Next
            sk2.Close()
        End If
        For Each kvp As String In list

            Dim item As Integer = cmbDSNSelectPlatform.Properties.Items.Add(kvp)

        Next
    End Sub

    ''' <summary>
    ''' Every file in AppData\data becomes a provider entry named without its folder and ".config".
    ''' Any failure, such as a missing folder, is swallowed and leaves the list as far as it got.
    ''' </summary>
    Private Sub GetProviders()

        Try

            cmbProvider.Properties.Items.Clear()

            Dim DataFiles() As String = System.IO.Directory.GetFiles(pro.AppData & "\data\")

            For Each FilePath As String In DataFiles


                Dim SafeName As String = FilePath

                SafeName = SafeName.Replace(pro.AppData & "\data\", "")

                ' Replace removes ".config" anywhere in the name, so "a.config.bak" becomes
                ' "a.bak".
                SafeName = SafeName.Replace(".config", "")

                cmbProvider.Properties.Items.Add(SafeName)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Repeated SQLDataSources calls with SQL_FETCH_NEXT walk the driver manager's data sources
    ''' until a call returns anything other than success. Names are sorted into the combo, and
    ''' driver descriptions go to dnsnames in fetch order.
    ''' </summary>
    Private Sub FillComboBoxes(ByVal cmb As DevExpress.XtraEditors.ComboBoxEdit)
        Dim nSources As Int32
        Dim nResult As Int16 = 0
        Dim sDSN As String
        Dim sDriver As String
        Dim nDSNLen As Int16
        Dim nDriverLen As Int16
        Dim Array As New ArrayList
        cmb.Properties.Items.Clear()
        Dim ret As Int32
        ret = SQLAllocEnv(nSources)
        If ret = SQL_SUCCESS Or ret = SQL_SUCCESS_WITH_INFO Then
            ' nResult starts at 0, the ODBC SQL_SUCCESS value, so the loop always runs at least
            ' once.
            Do While (nResult = SQL_SUCCESS) Or (nResult = SQL_SUCCESS_WITH_INFO)
                ' Each call gets fresh 1024-character buffers. nDSNLen reports the real name
                ' length, so Substring drops the padding, while the driver text is trimmed
                ' instead.
                sDSN = Space(1024)
                sDriver = Space(1024)
                nResult = SQLDataSources(nSources, SQL_FETCH_NEXT, sDSN, 1024, nDSNLen, sDriver, 1024, nDriverLen)
                If (nResult = SQL_SUCCESS) Or (nResult = SQL_SUCCESS_WITH_INFO) Then
                    Dim valueToAdd As String = sDSN.Substring(0, nDSNLen)
                    dnsnames.Add(Trim(sDriver))
                    Dim addIndex As Integer = Array.Add(valueToAdd)
                    ' Sorting after every add keeps Array ordered, but dnsnames stays in fetch
                    ' order, so indexes in the two lists do not match.
                    Array.Sort()
                End If
            Loop
            ' Handle type 1 is the ODBC environment handle, released once enumeration ends.
            Dim tt As Int16 = SQLFreeHandle(1, nSources)
            nSources = 0
        End If

        For i As Integer = 0 To Array.Count - 1

            Dim itemIndex As Integer = cmb.Properties.Items.Add(Array(i))

        Next
    End Sub

End Class
End Namespace
