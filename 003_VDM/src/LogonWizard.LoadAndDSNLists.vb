' Fills the logon wizard's pickers when the form loads. The Load handler creates a fresh
' GlobalVars.LogonConnection and then calls Prep. Prep fills the DSN combos from the registry, the
' provider combo from the files in the VDMUDL folder, and the additional-profiles checked combo.
' When ConnectionName is already set, the profile name is locked to it. LoadDSNList offers a
' second way to list DSNs through the ODBC driver manager, sorting the names as it goes. Option
' Compare Text makes VB string comparisons such as ConnectionName <> "" case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32

Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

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
    ''' Shows Yes/No/Cancel with a warning icon, owned by this form so the box stays in front of the
    ''' wizard.
    ''' </summary>
    Private Function ShowDevExpressYesNoCancelPrompt(message As String, caption As String) As DialogResult
        Return DevExpress.XtraEditors.XtraMessageBox.Show(Me, message, caption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
    End Function
    ''' <summary>
    ''' Integrated security needs no credentials, so the username and password boxes are enabled
    ''' only while Trusted is unchecked.
    ''' </summary>
    Private Sub ChkTrusted_CheckedChanged(sender As Object, e As EventArgs) Handles chkTrusted.CheckedChanged
        If chkTrusted.Checked = False Then
            txtUsernameSQLOracleCache.Enabled = True
            txtPasswordSQLOracleCache.Enabled = True
        Else
            txtUsernameSQLOracleCache.Enabled = False
            txtPasswordSQLOracleCache.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' The new LogonConnection is created before Prep so the wizard always starts from an empty
    ''' connection. A failure in Prep is logged at Info level with code 50890 rather than raised.
    ''' </summary>
    Private Sub LogonWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        GlobalVars.LogonConnection = New GlobalVars.VDMConnection()
        Try
            Prep()

            ' A non-empty ConnectionName means an existing connection is being edited. Saving as a
            ' new profile is switched off and the name box is fixed to that name.
            If ConnectionName <> "" Then
                chkSaveAsConnectionProfile.Checked = False
                TxtConnectionProfileName.Text = ConnectionName
                TxtConnectionProfileName.Enabled = False
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", $"Error editing connection: {ex.Message}", False, "WizardLoad", "Info", 50890, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Must run after the form's controls exist. It fills the DSN and provider lists, then all
    ''' profiles, then marks the ones in CheckedProfiles as checked.
    ''' </summary>
    Public Sub Prep()
        DsnLookup()
        DsnLookupPlatform()
        LoadProviderList()
        Dim profiles As ArrayList
        profiles = GlobalVars.GetConnectionProfiles
        CmbAdditionalProfiles.Properties.Items.Clear()
        For i As Integer = 0 To profiles.Count - 1 Step 1
            CmbAdditionalProfiles.Properties.Items.Add(profiles(i))
        Next
        'Set Checked Items and List
        Dim ProfileList As String = ""
        ' The separator is set before SetEditValue so that the combo splits "A;B" back into the
        ' items A and B.
        CmbAdditionalProfiles.Properties.SeparatorChar = CChar(";")
        ' Joins CheckedProfiles with no trailing separator, for example ["A","B"] gives "A;B". An
        ' empty list gives "", so nothing is checked.
        For i As Integer = 0 To CheckedProfiles.Count - 1 Step 1
            If i = CheckedProfiles.Count - 1 Then
                ProfileList = ProfileList & CheckedProfiles(i)
            Else
                ProfileList = ProfileList & CheckedProfiles(i) & ";"
            End If

        Next
        CmbAdditionalProfiles.SetEditValue(ProfileList)
    End Sub
    ''' <summary>
    ''' Machine DSNs are read first, then user DSNs not already listed are appended. For example,
    ''' HKLM {A,B} and HKCU {B,C} give A, B, C. The combined list feeds the live, ADO and Snowflake
    ''' combos.
    ''' </summary>
    Private Sub DsnLookup()
        cmbDSN.Properties.Items.Clear()
        CmbDSNSnowflake.Properties.Items.Clear()

        ' List to hold the unique subkey names (DSN names)
        Dim uniqueKeys As New List(Of String)

        ' Open the standard ODBC.INI registry key in HKEY_LOCAL_MACHINE
        Dim regKeyLocalMachine As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI")

        ' Add subkeys from HKEY_LOCAL_MACHINE to the list
        If Not regKeyLocalMachine Is Nothing Then
            Dim subKeys As String() = regKeyLocalMachine.GetSubKeyNames()
            For Each subKey As String In subKeys
                uniqueKeys.Add(subKey)
            Next
            ' Each key is closed once its names are copied. A missing key returns Nothing and is
            ' skipped.
            regKeyLocalMachine.Close()
        End If

        ' Open the standard ODBC.INI registry key in HKEY_CURRENT_USER
        Dim regKeyCurrentUser As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\ODBC\ODBC.INI")

        ' Add subkeys from HKEY_CURRENT_USER to the list
        If Not regKeyCurrentUser Is Nothing Then
            Dim additionalSubKeys As String() = regKeyCurrentUser.GetSubKeyNames()
            For Each subKey As String In additionalSubKeys
                ' List.Contains uses the default string equality, so only exact-case duplicates
                ' from HKCU are dropped.
                If Not uniqueKeys.Contains(subKey) Then
                    uniqueKeys.Add(subKey)
                End If
            Next
            regKeyCurrentUser.Close()
        End If

        ' Add all unique DSN names to the ComboBoxEdit control
        For Each dsn As String In uniqueKeys
            cmbDSN.Properties.Items.Add(dsn) ' LIVE
            cmbDSNAdo.Properties.Items.Add(dsn) 'ADO
            CmbDSNSnowflake.Properties.Items.Add(dsn) 'Snowflake '2025 04 03
        Next
    End Sub

    ''' <summary>
    ''' Uses the same HKLM-then-HKCU merge as DsnLookup, but fills only the platform DSN combo.
    ''' </summary>
    Private Sub DsnLookupPlatform()
        cmbDSNSelectPlatform.Properties.Items.Clear()

        ' List to hold the unique subkey names (DSN names)
        Dim uniqueKeys As New List(Of String)

        ' Open the standard ODBC.INI registry key in HKEY_LOCAL_MACHINE
        Dim regKeyLocalMachine As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI")

        ' Add subkeys from HKEY_LOCAL_MACHINE to the list
        If Not regKeyLocalMachine Is Nothing Then
            Dim subKeys As String() = regKeyLocalMachine.GetSubKeyNames()
            For Each subKey As String In subKeys
                uniqueKeys.Add(subKey)
            Next
            regKeyLocalMachine.Close()
        End If

        ' Open the standard ODBC.INI registry key in HKEY_CURRENT_USER
        Dim regKeyCurrentUser As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\ODBC\ODBC.INI")

        ' Add subkeys from HKEY_CURRENT_USER to the list
        If Not regKeyCurrentUser Is Nothing Then
            Dim additionalSubKeys As String() = regKeyCurrentUser.GetSubKeyNames()
            For Each subKey As String In additionalSubKeys
                If Not uniqueKeys.Contains(subKey) Then
                    uniqueKeys.Add(subKey)
                End If
            Next
            regKeyCurrentUser.Close()
        End If

        ' Add all unique DSN names to the ComboBoxEdit control
        For Each dsn As String In uniqueKeys
            cmbDSNSelectPlatform.Properties.Items.Add(dsn)
        Next
    End Sub
    ''' <summary>
    ''' Each file in AppData\VDMUDL becomes an item named by its file name without folder or ".udl".
    ''' For example, ...\VDMUDL\Oracle.udl gives "Oracle". Any error, such as a missing folder, is
    ''' swallowed and leaves the list empty.
    ''' </summary>
    Private Sub LoadProviderList()
        Try
            cmbProvider.Properties.Items.Clear()
            For Each filename As String In Directory.GetFiles(GlobalVars.VDMSettings.AppData & "\VDMUDL\")
                filename = filename.Replace(GlobalVars.VDMSettings.AppData & "\VDMUDL\", "")
                filename = filename.Replace(".udl", "")
                cmbProvider.Properties.Items.Add(filename)
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Walks the ODBC driver manager's data sources with SQL_FETCH_NEXT until the call stops
    ''' returning success. direction starts at 0, which is SQL_SUCCESS in ODBC, so the loop is
    ''' entered.
    ''' </summary>
    Private Sub LoadDSNList(cmbDSN As DevExpress.XtraEditors.ComboBoxEdit)
        Dim henv As IntPtr, rc As Integer
        Dim direction As Short = 0
        Dim servername, DESCription As String
        Dim svrNLen, desNLen As Short
        Dim Dsns As New ArrayList
        cmbDSN.Properties.Items.Clear()
        rc = SQLAllocEnv(henv)
        If rc = SQL_SUCCESS Or rc = SQL_SUCCESS_WITH_INFO Then

            Do While (direction = SQL_SUCCESS) Or (direction = SQL_SUCCESS_WITH_INFO)
                ' Fresh 1024-character buffers match the lengths passed to SQLDataSources.
                servername = Space(1024)
                DESCription = Space(1024)

                direction = SQLDataSources(henv, SQL_FETCH_NEXT, servername, 1024, svrNLen, DESCription, 1024, desNLen)
                If direction = SQL_SUCCESS Or direction = SQL_SUCCESS_WITH_INFO Then
                    ' svrNLen holds the length of the returned name, so Substring drops the space
                    ' padding. The description is trimmed instead.
                    Dim Server As String = servername.Substring(0, CInt(svrNLen))

                    GlobalVars.DatabaseType.Add(Trim$(DESCription))
                    Dsns.Add(Server)
                    ' Sorting after each add keeps Dsns in order, while GlobalVars.DatabaseType
                    ' keeps fetch order.
                    Dsns.Sort()
                End If
            Loop

            ' The environment handle is freed only when allocation succeeded. Zeroing it keeps the
            ' freed handle from being reused.
            SQLFreeHandle(SQL_HANDLE_ENV, henv)
            henv = 0
        End If
        For i As Integer = 0 To Dsns.Count - 1 Step 1
            cmbDSN.Properties.Items.Add(Dsns(i))
        Next
    End Sub
End Class
