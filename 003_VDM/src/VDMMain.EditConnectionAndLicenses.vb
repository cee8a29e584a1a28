' Handlers on the main ribbon form for editing a saved connection, loading every table's columns
' in the tree, managing licenses and editing the visualize settings, plus a weekday-counting
' helper. ShowEditConnection matches a DatabaseConnection's type to one of the wizard's field
' groups, copies the stored values into it and opens the wizard modally. The Edit Connection
' button passes it the connection named by the tree's selected node. On success, the deactivate,
' reactivate and convert license handlers clear the bad-license flag, re-verify, write options and
' re-enable the UI, in that order. Option Compare Text makes the string = and Select Case
' comparisons below case-insensitive.
Option Compare Text
Imports MelteTix.Models
Imports DevExpress.AIIntegration
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports System.Net.Mail
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Data.Filtering
Imports VDM.Agent
Imports VDM.classes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on the slide show handlers below can bind to
    ''' their CheckedChanged events.
    ''' </summary>
    Friend WithEvents ChkEnableSlideShow As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ChkRestoreBetweenSlides As DevExpress.XtraBars.BarCheckItem

    ''' <summary>
    ''' Fills a LogonWizard from a saved connection and shows it modally. Each type keeps its values
    ''' in the shared fields, and some reuse fields for other purposes. For example, ACE keeps its
    ''' API key in UserName and its customer ID in DSN. The matching wizard controls must be chosen
    ''' per type. SaveAsVisible decides whether the save-as-profile option is offered.
    ''' </summary>
    Private Sub ShowEditConnection(ByVal Con As DatabaseConnection, ByVal Name As String, ByVal SaveAsVisible As Boolean)
        Dim Wizard As New LogonWizard()
        ' The log entry carries the currently selected app connection, not the one being edited.
        GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Prepping edit connection wizard.", False, "ShowEditConnection", "Info", 50889, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        Wizard.Prep()
        Wizard.ConnectionName = Name

        ' The Edit Connection button passes True, so the checkbox stays visible on that path.
        If SaveAsVisible = False Then
            Wizard.chkSaveAsConnectionProfile.Visible = False
        End If

        ' Appending "" turns a Nothing Type into an empty string so Replace cannot throw. "Cache
        ' Client" is replaced before "Cache"; in the other order "Cache Client" would become
        ' "InterSystems Caché Client" and match no case below. String.Replace is ordinal, so only
        ' these exact spellings are rewritten.
        Dim ConnectionType = (Con.Type & "").Replace("Cache Client", "InterSystems Caché").Replace("Cache", "InterSystems Caché") _
            .Replace("Cach�", "Caché").Replace("CachÃ©", "Caché") _
            .Replace("Cachï¿½", "Caché")
        ' Matching is case-insensitive under Option Compare Text. A type that matches no case gets
        ' only the profile, schema and roaming values set after the Select, so the wizard opens on
        ' whatever Prep left.
        Select Case ConnectionType
            ' This branch selects the normalized label rather than Con.Type, because the stored
            ' type may be one of the older spellings rewritten above that the combo might not
            ' list.
            Case "InterSystems Caché"
                Wizard.cmbConnectionType.SelectedItem = "InterSystems Caché"
                ' A server kept as "host\instance" is split into its two fields. For example,
                ' "db01\PROD" gives server "db01" and instance "PROD". Any text after a second
                ' backslash is not shown.
                If Con.Server.Contains("\") = True Then
                    Dim Servers() = Split(Con.Server, "\")
                    Wizard.txtServerSQLOracleCache.Text = Servers(0)
                    Wizard.txtInstanceSQLOracleCache.Text = Servers(1)
                Else
                    Wizard.txtServerSQLOracleCache.Text = Con.Server
                End If
                Wizard.txtDatabaseSQLOracleCache.Text = Con.Database
                Wizard.txtPortSQLOracleCache.Text = Con.Port
                Wizard.txtUsernameSQLOracleCache.Text = Con.UserName
                Wizard.txtPasswordSQLOracleCache.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.chkTrusted.Visible = False
                Wizard.ChkSSLTLS.Checked = Con.TLSSSL
            Case "InterSystems Caché"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                If Con.Server.Contains("\") = True Then
                    Dim Servers() = Split(Con.Server, "\")
                    Wizard.txtServerSQLOracleCache.Text = Servers(0)
                    Wizard.txtInstanceSQLOracleCache.Text = Servers(1)
                Else
                    Wizard.txtServerSQLOracleCache.Text = Con.Server
                End If
                Wizard.txtDatabaseSQLOracleCache.Text = Con.Database
                Wizard.txtPortSQLOracleCache.Text = Con.Port
                Wizard.txtUsernameSQLOracleCache.Text = Con.UserName
                Wizard.txtPasswordSQLOracleCache.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.chkTrusted.Visible = False
                Wizard.ChkSSLTLS.Checked = Con.TLSSSL
            Case "InterSystems Cach�"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                If Con.Server.Contains("\") = True Then
                    Dim Servers() = Split(Con.Server, "\")
                    Wizard.txtServerSQLOracleCache.Text = Servers(0)
                    Wizard.txtInstanceSQLOracleCache.Text = Servers(1)
                Else
                    Wizard.txtServerSQLOracleCache.Text = Con.Server
                End If
                Wizard.txtDatabaseSQLOracleCache.Text = Con.Database
                Wizard.txtPortSQLOracleCache.Text = Con.Port
                Wizard.txtUsernameSQLOracleCache.Text = Con.UserName
                Wizard.txtPasswordSQLOracleCache.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.chkTrusted.Visible = False
                Wizard.ChkSSLTLS.Checked = Con.TLSSSL
            ' Datasent uses only server, username and password. Port, database and the checkbox
            ' options are left as Prep set them.
            Case "Datasent"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.TxtDatasentServer.Text = Con.Server
                Wizard.TxtDatasentUsername.Text = Con.UserName
                Wizard.TxtDatasentPassword.Text = Con.Password
            Case "InterSystems IRIS"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                If Con.Server.Contains("\") = True Then
                    Dim Servers() = Split(Con.Server, "\")
                    Wizard.txtServerSQLOracleCache.Text = Servers(0)
                    Wizard.txtInstanceSQLOracleCache.Text = Servers(1)
                Else
                    Wizard.txtServerSQLOracleCache.Text = Con.Server
                End If
                Wizard.txtDatabaseSQLOracleCache.Text = Con.Database
                Wizard.txtPortSQLOracleCache.Text = Con.Port
                Wizard.txtUsernameSQLOracleCache.Text = Con.UserName
                Wizard.txtPasswordSQLOracleCache.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.chkTrusted.Visible = False
                Wizard.ChkSSLTLS.Checked = Con.TLSSSL
            Case "InterSystems IRIS for Health"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                If Con.Server.Contains("\") = True Then
                    Dim Servers() = Split(Con.Server, "\")
                    Wizard.txtServerSQLOracleCache.Text = Servers(0)
                    Wizard.txtInstanceSQLOracleCache.Text = Servers(1)
                Else
                    Wizard.txtServerSQLOracleCache.Text = Con.Server
                End If
                Wizard.txtDatabaseSQLOracleCache.Text = Con.Database
                Wizard.txtPortSQLOracleCache.Text = Con.Port
                Wizard.txtUsernameSQLOracleCache.Text = Con.UserName
                Wizard.txtPasswordSQLOracleCache.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.chkTrusted.Visible = False
                Wizard.ChkSSLTLS.Checked = Con.TLSSSL
            ' SQL Client is the only type that shows the Trusted checkbox and loads the encrypt
            ' and trust-server-certificate options. The Caché and IRIS branches hide Trusted and
            ' load TLS/SSL instead.
            Case "SQL Client"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                If Con.Server.Contains("\") = True Then
                    Dim Servers() = Split(Con.Server, "\")
                    Wizard.txtServerSQLOracleCache.Text = Servers(0)
                    Wizard.txtInstanceSQLOracleCache.Text = Servers(1)
                Else
                    Wizard.txtServerSQLOracleCache.Text = Con.Server
                End If
                Wizard.txtDatabaseSQLOracleCache.Text = Con.Database
                Wizard.txtPortSQLOracleCache.Text = Con.Port
                Wizard.txtUsernameSQLOracleCache.Text = Con.UserName
                Wizard.txtPasswordSQLOracleCache.Text = Con.Password
                Wizard.chkTrusted.Checked = Con.Trusted
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.chkTrusted.Visible = True
                Wizard.ChkSQLEncryptConnection.Checked = Con.Encrypted
                Wizard.ChkTrustServerCertificate.Checked = Con.TrustServerCertificate
            ' The RevQ organization is kept in the DSN field.
            Case "RevQ SaaS"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.TxtRevQServer.Text = Con.Server
                Wizard.TxtRevQUsername.Text = Con.UserName
                Wizard.TxtRevQPassword.Text = Con.Password
                Wizard.chkTrusted.Checked = Con.Trusted
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.TxtRevQOrganization.Text = Con.DSN
            ' ACE reuses fields: the parameter is in SelectedProduct, the API key in UserName, the
            ' report name in Password and the customer ID in DSN.
            Case "InterProse ACE"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.TxtACEServer.Text = Con.Server
                Wizard.TxtParameter.Text = Con.SelectedProduct
                Wizard.TxtACEAPIKey.Text = Con.UserName
                Wizard.TxtACEReportName.Text = Con.Password
                Wizard.chkTrusted.Checked = Con.Trusted
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.TxtACECustomerID.Text = Con.DSN
            Case "InterSystems DeepSee"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.TxtDeepSeeServer.Text = Con.Server
                Wizard.TxtDeepSeePassword.Text = Con.Password
                Wizard.TxtDeepSeeUserName.Text = Con.UserName
            ' IRIS BI fills the same DeepSee controls as the DeepSee type.
            Case "InterSystems IRIS BI"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.TxtDeepSeeServer.Text = Con.Server
                Wizard.TxtDeepSeePassword.Text = Con.Password
                Wizard.TxtDeepSeeUserName.Text = Con.UserName
            ' QuaneVo keeps the chosen connection in Database. It keeps the "use API key" flag
            ' as text in SelectedProduct.
            Case "QuaneVo"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.TxtWRURL.Text = Con.Server
                Wizard.TxtWRPassword.Text = Con.Password
                Wizard.TxtWRUsername.Text = Con.UserName
                Wizard.CmbWRConnections.EditValue = Con.Database
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.TxtQuaneVoValue.EditValue = Con.APIKey
                Wizard.ChkWRAD.Checked = Con.Trusted
                ' The empty case is handled apart because converting "" to Boolean would throw.
                ' Text such as "True" or "False" converts implicitly on the Else branch.
                If Con.SelectedProduct = "" Then
                    Wizard.ChkWRUseAPIKey.Checked = False
                Else
                    Wizard.ChkWRUseAPIKey.Checked = Con.SelectedProduct
                End If
            ' Standard ODBC and Standard OLEDB fill the same DSN, username and password controls.
            Case "Standard ODBC"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.cmbDSN.SelectedItem = Con.DSN
                Wizard.txtUsernameODBC.Text = Con.UserName
                Wizard.txtPasswordODBC.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
            Case "Oracle"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.TxtUserNameOracle.Text = Con.UserName
                Wizard.TxtPasswordOracle.Text = Con.Password
                Wizard.TxtDataSourceOracle.Text = Con.Server
            ' The Rocket U2 platform is kept in SelectedProduct. The DSN goes to the same combo
            ' the ODBC types use.
            Case "Rocket U2"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.cmbDSN.SelectedItem = Con.DSN
                Wizard.TxtUsernameRocketU2.Text = Con.UserName
                Wizard.TxtPasswordRocketU2.Text = Con.Password
                Wizard.TxtServerRocketU2.Text = Con.Server
                Wizard.TxtDatabaseRocketU2.Text = Con.Database
                Wizard.CmbPlatformRocketU2.Text = Con.SelectedProduct
                Wizard.chkPrefix.Checked = Con.PrefixSchema
            Case "Snowflake"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.CmbDSNSnowflake.SelectedItem = Con.DSN
                Wizard.TxtUsernameSnowflake.Text = Con.UserName
                Wizard.TxtPasswordSnowflake.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
            ' The platform choice is kept in SelectedProduct and the DSN in DSN.
            Case "Select Platform"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.cmbPlatform.SelectedItem = Con.SelectedProduct
                Wizard.cmbDSNSelectPlatform.SelectedItem = Con.DSN
                Wizard.txtUsernameSelectPlatform.Text = Con.UserName
                Wizard.txtPasswordSelectPlatform.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.txtServerNameSelectPlatform.Text = Con.Server
            Case "Standard OLEDB"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.cmbDSN.SelectedItem = Con.DSN
                Wizard.txtUsernameODBC.Text = Con.UserName
                Wizard.txtPasswordODBC.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
            ' Access reuses the ODBC username and password controls and takes its file from
            ' Database.
            Case "MS Access"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.txtUsernameODBC.Text = Con.UserName
                Wizard.txtPasswordODBC.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.txtDatabaseAccess.Text = Con.Database
            Case "Microsoft OLE DB for ODBC"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.cmbDSNAdo.SelectedItem = Con.DSN
                Wizard.txtUsernameADO.Text = Con.UserName
                Wizard.txtPasswordADO.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
            ' MySQL values go into the controls named Katabat, including server, port and
            ' database.
            Case "MySQL"
                Wizard.cmbConnectionType.SelectedItem = Con.Type
                Wizard.txtUsernameKatabat.Text = Con.UserName
                Wizard.txtPasswordKatabat.Text = Con.Password
                Wizard.chkPrefix.Checked = Con.PrefixSchema
                Wizard.txtServerKatabat.Text = Con.Server
                Wizard.txtPortKatabat.Text = Con.Port
                Wizard.txtDatabaseKatabat.Text = Con.Database
        End Select

        ' Profiles, schemas and roaming are copied for every type, including unmatched ones.
        Wizard.CheckedProfiles = Con.Profiles
        Wizard.CheckedSchemas = Con.Schemas
        Wizard.ChkRoaming.Checked = Con.Roaming
        ' The wizard is modal and is disposed right after it closes, so nothing reads its controls
        ' after this point.
        Wizard.ShowDialog()
        Wizard.Dispose()
    End Sub

    Private Sub BtnEditConnection_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnEditConnection.ItemClick
        Try
            ' With nothing selected, Selection(0) is Nothing and GetValue throws. The empty Catch
            ' then turns the click into a no-op.
            Dim Connection = GlobalVars.AppConnections.ReturnDBConnection(tvFiles.Selection(0).GetValue(0))
            ' The first column of the selected node is both the key used to look up the connection
            ' and the name shown in the wizard.
            ShowEditConnection(Connection, tvFiles.Selection(0).GetValue(0), True)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Opens the knowledge editor for the connection held in knowledgeEditorConnectionName and
    ''' refreshes the builder chat only if the editor saved something.
    ''' </summary>
    Private Sub BtnEditKnowledge_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)
        Try
            ' With no connection name there is nothing to edit, so the click does nothing.
            If String.IsNullOrWhiteSpace(knowledgeEditorConnectionName) Then Exit Sub
            ' The default pipeline instructions are passed as a function, so they are built only
            ' when the editor invokes it, and always for the same connection name.
            Using KnowledgeEditorForm As New KnowledgeEditorForm(knowledgeEditorConnectionName,
                                                                 Function() BuildDefaultReportBuilderPipelineInstructions(knowledgeEditorConnectionName))
                KnowledgeEditorForm.ConfigureInitialWindowBounds(Me)
                KnowledgeEditorForm.ShowDialog(Me)
                ' forceReset False refreshes the chat for the changed report builder context
                ' without requesting a reset.
                If KnowledgeEditorForm.HasPersistedChanges Then RefreshBuilderChatForCurrentContext(forceReset:=False, boundaryReason:="reportbuilder_context_changed")
            End Using
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show("Error opening knowledge editor. " & ex.Message, "Knowledge")
        End Try
    End Sub

    ''' <summary>
    ''' Leaving the MDS-only checkbox rebuilds the statement so it reflects the checkbox's final
    ''' state.
    ''' </summary>
    Private Sub ChkMDSOnly_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkMDSOnly.Leave
        SetAndCreateStatement()
    End Sub

    Private Sub BtnChangeViewConnections_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChangeViewConnections.ItemClick
        Dim rehome As New RehomeMDS
        rehome.ShowDialog()
        rehome.Dispose()
    End Sub

    ''' <summary>
    ''' Focus moves to column 0 first and then to column 6, so setting column 6 is a real change
    ''' even when that column already had focus. Each move is wrapped in Begin/EndSelection.
    ''' </summary>
    Private Sub ChkMDSOnly_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkMDSOnly.CheckStateChanged
        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(0)
        TLFilter.EndSelection()

        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(6)
        TLFilter.EndSelection()
    End Sub

    ''' <summary>
    ''' Fills in the columns of every table node that has no children yet under the current tree,
    ''' behind a progress panel. Tables that already have child nodes are skipped, so a second run
    ''' only loads what is still missing.
    ''' </summary>
    Private Sub BtnLoadAllTables_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnLoadAllTables.ItemClick
        Try
            Using ProgressHandle = ShowProgressPanel()
                ' In multiple-database mode the loop below reads NodeClicked right after this
                ' call.
                NodeLevel(tvFiles.Selection(0), 0)
                ' The flag stays True for the whole loop and is reset on both the normal and the
                ' exception path.
                GlobalVars.LoadingAllTables = True

                If GlobalVars.VDMSettings.MultipleDatabase = True Then
                    For Each D As TreeListNode In NodeClicked.Nodes
                        ' With PrefixSchema the tree is schema over table, and each table gets its
                        ' schema name. For example, table "Orders" under "dbo" is populated with
                        ' ("dbo", "Orders"). Without it the child nodes are the tables themselves
                        ' and the schema passed is "".
                        If GlobalVars.AppConnections.PrefixSchema = True Then
                            For Each T As TreeListNode In D.Nodes
                                If T.Nodes.Count = 0 Then PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), T, D.GetValue(0), T.GetValue(0))
                            Next
                        Else
                            If D.Nodes.Count = 0 Then PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), D, "", D.GetValue(0))
                        End If
                    Next
                Else
                    ' In single-database mode the top-level nodes of the tree are the schemas or
                    ' tables.
                    For Each D As TreeListNode In tvFiles.Nodes
                        If GlobalVars.AppConnections.PrefixSchema = True Then
                            For Each T As TreeListNode In D.Nodes
                                If T.Nodes.Count = 0 Then PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), T, D.GetValue(0), T.GetValue(0))
                            Next
                        Else
                            If D.Nodes.Count = 0 Then PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), D, "", D.GetValue(0))
                        End If
                    Next
                End If
                GlobalVars.LoadingAllTables = False
            End Using
        Catch ex As Exception
            GlobalVars.LoadingAllTables = False
            ' The progress panel is already closed by the Using block when this message appears.
            XtraMessageBox.Show("Error Occurred. " & ex.Message)
        End Try
    End Sub

    Private Sub TmrUsage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrUsage.Tick
        ' Each tick of the usage timer sends usage data.
        GlobalVars.SendUsage()
    End Sub

    Private Sub ChkAutoRefreshVisualize_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkAutoRefreshVisualize.CheckedChanged
        ' This and the two handlers below write a checkbox state straight into the view that
        ' ReturnView gives.
        GlobalVars.RunInfo.ReturnView().VisualizeAutoRefresh = ChkAutoRefreshVisualize.Checked
    End Sub

    Private Sub ChkEnableSlideShow_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkEnableSlideShow.CheckedChanged
        GlobalVars.RunInfo.ReturnView().VisualizeSlideShow = ChkEnableSlideShow.Checked
    End Sub

    Private Sub ChkRestoreBetweenSlides_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkRestoreBetweenSlides.CheckedChanged
        GlobalVars.RunInfo.ReturnView().RestoreBetweenSlides = ChkRestoreBetweenSlides.Checked
    End Sub

    ''' <summary>
    ''' Counts the days from startDate to endDate, both ends included, minus Saturdays and Sundays.
    ''' For example, a Friday-to-Monday span gives Days 4 with 2 weekend days, so it returns 2. If
    ''' endDate comes before startDate, Days is 0 or less, the loop does not run and Days is
    ''' returned as is.
    ''' </summary>
    Public Shared Function Weekdays(ByRef startDate As Date, ByRef endDate As Date) As Integer
        ' DateDiff with the Day interval counts day boundaries crossed, and the + 1 makes the
        ' count include both ends.
        Dim Days As Integer = DateDiff(DateInterval.Day, startDate, endDate, FirstDayOfWeek.Sunday) + 1
        Dim WeekEnds As Integer

        For count As Integer = 1 To Days
            ' With Sunday as the first day of the week, DatePart returns 1 for Sunday and 7 for
            ' Saturday, which match vbSunday and vbSaturday.
            If DatePart(DateInterval.Weekday, startDate, FirstDayOfWeek.Sunday) = vbSunday Then
                WeekEnds = WeekEnds + 1
            End If
            If DatePart(DateInterval.Weekday, startDate, FirstDayOfWeek.Sunday) = vbSaturday Then
                WeekEnds = WeekEnds + 1
            End If
            ' startDate is ByRef, so the caller's variable also advances and ends one day past
            ' endDate.
            startDate = DateAdd("d", 1, startDate)
        Next

        Return Days - WeekEnds

    End Function

    ''' <summary>
    ''' The flag is cleared before VerifyLic runs, and options are written after it, so the saved
    ''' file holds whatever VerifyLic leaves. The UI is re-enabled last. A failure response shows
    ''' the service message and changes nothing.
    ''' </summary>
    Private Sub BtnDeactivateLicense_Click(sender As Object, e As EventArgs) Handles BtnDeactivateLicense.Click
        Try
            Dim regresponse As RegistrationResponse = GlobalVars.LicenseService.DeactivateLicense()
            If regresponse.Success = True Then
                XtraMessageBox.Show(regresponse.Message, "Success")
                GlobalVars.VDMSettings.VDMLicense.BadLicense = False
                GlobalVars.VerifyLic()
                UpdateOptionsFile.WriteOptions()
                EnableContents()
                EnableLicButtons()
            Else
                XtraMessageBox.Show(regresponse.Message, "Error")
            End If
        Catch ex As Exception
            XtraMessageBox.Show("Error deactivating license. Please contact your local administrator. " & ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same success sequence as deactivation, using ActivateLicense.
    ''' </summary>
    Private Sub BtnReactivate_Click(sender As Object, e As EventArgs) Handles BtnReactivate.Click
        Try
            Dim regresponse As RegistrationResponse = GlobalVars.LicenseService.ActivateLicense()
            If regresponse.Success = True Then
                XtraMessageBox.Show(regresponse.Message, "Success")
                GlobalVars.VDMSettings.VDMLicense.BadLicense = False
                GlobalVars.VerifyLic()
                UpdateOptionsFile.WriteOptions()
                EnableContents()
                EnableLicButtons()
            Else
                XtraMessageBox.Show(regresponse.Message, "Error")
            End If
        Catch ex As Exception
            XtraMessageBox.Show("Error activating license. Please contact your local administrator. " & ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the registration password and sends it with the stored registration and its key to
    ''' ChangeLicense. Cancelling the prompt does nothing; a success follows the same flag, verify,
    ''' save and enable sequence as the other license buttons.
    ''' </summary>
    Private Sub BtnConvertLicense_Click(sender As Object, e As EventArgs) Handles BtnConvertLicense.Click
        Try
            Dim Pass As New VDMInputBox
            Pass.InputQuestion = "Please Enter your Registration Password"
            Pass.InputType = "Password"
            Pass.txtInput.Properties.PasswordChar = "*"
            Pass.ShowDialog()
            If Pass.Canceled = False Then
                ' The registration is looked up by the ID in the app settings, and its Key becomes
                ' the license key in the request.
                Dim info As Registration = GlobalVars.LicenseService.GetRegistration(GlobalVars.VDMSettings.ID)
                Dim reg As New RegisterPost
                reg.LicKey = info.Key
                reg.Pwd = Pass.InputValue
                reg.RegInfo = info
                Dim regresponse As RegistrationResponse = GlobalVars.LicenseService.ChangeLicense(reg)
                If regresponse.Success = True Then
                    XtraMessageBox.Show(regresponse.Message, "Success")
                    GlobalVars.VDMSettings.VDMLicense.BadLicense = False
                    GlobalVars.VerifyLic()
                    UpdateOptionsFile.WriteOptions()
                    EnableContents()
                    EnableLicButtons()
                Else
                    XtraMessageBox.Show(regresponse.Message, "Error")
                End If
            End If
        Catch ex As Exception
            XtraMessageBox.Show("Error converting license. Please contact your local administrator. " & ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the registration password and shows the licenses the service returns in a grid. No
    ''' settings change here, so nothing is written back.
    ''' </summary>
    Private Sub BtnViewLicenses_Click(sender As Object, e As EventArgs) Handles BtnViewLicenses.Click
        Try
            Dim Pass As New VDMInputBox
            Pass.InputQuestion = "Please Enter your Registration Password"
            Pass.InputType = "Password"
            Pass.txtInput.Properties.PasswordChar = "*"
            Pass.ShowDialog()
            If Pass.Canceled = False Then
                Dim request As New ViewLicensesResponse
                request.Pwd = Pass.InputValue
                Dim regresponse As ViewLicensesResponse = GlobalVars.LicenseService.ViewLicenses(request)
                If regresponse.Success = True Then
                    Using LicenseFrm As New Licenses
                        LicenseFrm.dvgLicenseResults.DataSource = regresponse.Licenses
                        ' Columns are fitted after the data is bound and before the form opens, so
                        ' their widths follow the returned rows.
                        LicenseFrm.GridView1.BestFitColumns()
                        LicenseFrm.ShowDialog(Me)
                    End Using
                Else
                    XtraMessageBox.Show(regresponse.Message, "Error")
                End If
            End If
        Catch ex As Exception
            XtraMessageBox.Show("Error retrieving license information. Please contact your local administrator. " & ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the typed refresh interval into the current view, with 1 as the floor for empty
    ''' input. Typing "0" compares equal to 0, so both the view and the editor get 1. Typing "15"
    ''' stores 15. Empty text sets the view to 1 but leaves the editor empty. A value that cannot be
    ''' compared or converted throws inside the Try and is swallowed, which leaves the view
    ''' unchanged while the edit still goes through.
    ''' </summary>
    Private Sub TxtRefreshInterval_EditValueChanging(sender As Object, e As ChangingEventArgs) Handles TxtRefreshInterval.EditValueChanging
        Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()
        Try
            If e.NewValue = "" Then
                view.VisualizeInterval = 1
            ElseIf e.NewValue = 0 Then
                view.VisualizeInterval = 1
                e.NewValue = 1
            Else
                view.VisualizeInterval = e.NewValue
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Applies the same rules to the slide show interval: empty text gives 1 in the view only, 0
    ''' becomes 1 in both places, and a value that fails conversion leaves the view unchanged.
    ''' </summary>
    Private Sub TxtSlideShowInterval_EditValueChanging(sender As Object, e As ChangingEventArgs) Handles TxtSlideShowInterval.EditValueChanging
        Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()
        Try
            If e.NewValue = "" Then
                view.VisualizeSlideShowInterval = 1
            ElseIf e.NewValue = 0 Then
                view.VisualizeSlideShowInterval = 1
                e.NewValue = 1
            Else
                view.VisualizeSlideShowInterval = e.NewValue
            End If
        Catch ex As Exception

        End Try

    End Sub


End Class
