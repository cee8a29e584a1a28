' Loads a saved database connection profile into a LogonWizard dialog so the user can edit it, and
' handles a few related ribbon and checkbox events on the main form. EditConnection picks the
' dialog controls to fill from the profile's Type, shows the dialog modally, then disposes it.
' BtnEditConnection_ItemClick feeds it the name of the first selected tree node. Option Compare
' Text makes the string comparisons with = in this file ignore case.
Option Compare Text

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Copies the profile into a new LogonWizard, shows it modally and disposes it when it closes.
    ''' The Select Case fills only the controls for the profile's Type. A Type with no Case leaves
    ''' every type-specific control as Prep left it, but still receives the profiles, schemas and
    ''' roaming settings below.
    ''' </summary>
    Private Sub EditConnection(ConnectionProfile As DatabaseConnection, ConnectionName As String, ShowingSavePopup As Boolean)
        Dim Connection As New LogonWizard
        ' The logged connection comes from ConnectionManager.SelectedConnection, not from the
        ' ConnectionProfile argument, so the two can differ if the selection has moved.
        LogEvent(LogContext, "", "", False, "", "", 50889, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        ' Prep runs before any field is filled; calling it after the assignments would let
        ' anything it sets overwrite the profile's values.
        Connection.Prep()
        Connection.ConnectionName = ConnectionName
        ' The checkbox is only ever hidden here; when ShowingSavePopup is True its visibility is
        ' left as the dialog already has it.
        If ShowingSavePopup = False Then Connection.chkSaveAsConnectionProfile.Visible = False
        Select Case ConnectionProfile.Type
            Case VDM.Hydration.Enums.DatabaseTypes.SQLServer
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                ' A server in HOST\INSTANCE form is split across two boxes, e.g. "db01\SQLEXPRESS"
                ' gives server "db01" and instance "SQLEXPRESS". For "a\b\c" only "a" and "b" are
                ' shown and "c" is dropped. Without a backslash the instance box is not touched.
                If ConnectionProfile.Server.Contains("\") Then
                    Dim Items = Split(ConnectionProfile.Server, "\")
                    Connection.txtServerSQLOracleCache.Text = Items(0)
                    Connection.txtInstanceSQLOracleCache.Text = Items(1)
                Else
                    Connection.txtServerSQLOracleCache.Text = ConnectionProfile.Server
                End If
                Connection.txtDatabaseSQLOracleCache.Text = ConnectionProfile.Database
                Connection.txtPortSQLOracleCache.Text = ConnectionProfile.Port
                Connection.txtUsernameSQLOracleCache.Text = ConnectionProfile.UserName
                Connection.txtPasswordSQLOracleCache.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                ' chkTrusted visibility is set only in the SQLServer, Sassi, BBNS and Synergetic
                ' cases; every other type keeps whatever visibility the dialog already had.
                Connection.chkTrusted.Visible = False
                Connection.ChkSSLTLS.Checked = ConnectionProfile.TLSSSL
                Connection.ChkUseDataServiceConnector.Checked = ConnectionProfile.UseDataServiceConnector
                Connection.TxtDataServiceConnector.Text = ConnectionProfile.DataServiceConnector
                Connection.TxtDataServiceAPIKey.Text = ConnectionProfile.APIKey
            ' Datasentral uses its own server, user and password boxes and sets none of the schema
            ' or connector options.
            Case VDM.Hydration.Enums.DatabaseTypes.Datasentral
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.TxtDatasentServer.Text = ConnectionProfile.Server
                Connection.TxtDatasentUsername.Text = ConnectionProfile.UserName
                Connection.TxtDatasentPassword.Text = ConnectionProfile.Password
            ' Sassi fills exactly the same controls as SQLServer, including the data service
            ' connector fields.
            Case VDM.Hydration.Enums.DatabaseTypes.Sassi
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                If ConnectionProfile.Server.Contains("\") Then
                    Dim Items = Split(ConnectionProfile.Server, "\")
                    Connection.txtServerSQLOracleCache.Text = Items(0)
                    Connection.txtInstanceSQLOracleCache.Text = Items(1)
                Else
                    Connection.txtServerSQLOracleCache.Text = ConnectionProfile.Server
                End If
                Connection.txtDatabaseSQLOracleCache.Text = ConnectionProfile.Database
                Connection.txtPortSQLOracleCache.Text = ConnectionProfile.Port
                Connection.txtUsernameSQLOracleCache.Text = ConnectionProfile.UserName
                Connection.txtPasswordSQLOracleCache.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.chkTrusted.Visible = False
                Connection.ChkSSLTLS.Checked = ConnectionProfile.TLSSSL
                Connection.ChkUseDataServiceConnector.Checked = ConnectionProfile.UseDataServiceConnector
                Connection.TxtDataServiceConnector.Text = ConnectionProfile.DataServiceConnector
                Connection.TxtDataServiceAPIKey.Text = ConnectionProfile.APIKey
            ' BBNS is handled identically to SQLServer and Sassi.
            Case VDM.Hydration.Enums.DatabaseTypes.BBNS
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                If ConnectionProfile.Server.Contains("\") Then
                    Dim Items = Split(ConnectionProfile.Server, "\")
                    Connection.txtServerSQLOracleCache.Text = Items(0)
                    Connection.txtInstanceSQLOracleCache.Text = Items(1)
                Else
                    Connection.txtServerSQLOracleCache.Text = ConnectionProfile.Server
                End If
                Connection.txtDatabaseSQLOracleCache.Text = ConnectionProfile.Database
                Connection.txtPortSQLOracleCache.Text = ConnectionProfile.Port
                Connection.txtUsernameSQLOracleCache.Text = ConnectionProfile.UserName
                Connection.txtPasswordSQLOracleCache.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.chkTrusted.Visible = False
                Connection.ChkSSLTLS.Checked = ConnectionProfile.TLSSSL
                Connection.ChkUseDataServiceConnector.Checked = ConnectionProfile.UseDataServiceConnector
                Connection.TxtDataServiceConnector.Text = ConnectionProfile.DataServiceConnector
                Connection.TxtDataServiceAPIKey.Text = ConnectionProfile.APIKey
            ' Synergetic shares the SQL-style boxes but shows and fills the trusted checkbox and
            ' the encrypt and trust-certificate options. It does not touch the data service
            ' connector controls.
            Case VDM.Hydration.Enums.DatabaseTypes.Synergetic
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                If ConnectionProfile.Server.Contains("\") Then
                    Dim Items = Split(ConnectionProfile.Server, "\")
                    Connection.txtServerSQLOracleCache.Text = Items(0)
                    Connection.txtInstanceSQLOracleCache.Text = Items(1)
                Else
                    Connection.txtServerSQLOracleCache.Text = ConnectionProfile.Server
                End If
                Connection.txtDatabaseSQLOracleCache.Text = ConnectionProfile.Database
                Connection.txtPortSQLOracleCache.Text = ConnectionProfile.Port
                Connection.txtUsernameSQLOracleCache.Text = ConnectionProfile.UserName
                Connection.txtPasswordSQLOracleCache.Text = ConnectionProfile.Password
                Connection.chkTrusted.Checked = ConnectionProfile.Trusted
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.chkTrusted.Visible = True
                Connection.ChkSQLEncryptConnection.Checked = ConnectionProfile.Encrypted
                Connection.ChkTrustServerCertificate.Checked = ConnectionProfile.TrustServerCertificate
            ' REVQ keeps its organization in the profile's DSN field.
            Case VDM.Hydration.Enums.DatabaseTypes.REVQ
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.TxtRevQServer.Text = ConnectionProfile.Server
                Connection.TxtRevQUsername.Text = ConnectionProfile.UserName
                Connection.TxtRevQPassword.Text = ConnectionProfile.Password
                Connection.chkTrusted.Checked = ConnectionProfile.Trusted
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.TxtRevQOrganization.Text = ConnectionProfile.DSN
            ' ACEAPI reuses generic profile fields: SelectedProduct becomes the parameter,
            ' UserName the API key, Password the report name and DSN the customer ID. Anything
            ' reading or writing these profiles must keep the same mapping.
            Case VDM.Hydration.Enums.DatabaseTypes.ACEAPI
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.TxtACEServer.Text = ConnectionProfile.Server
                Connection.TxtParameter.Text = ConnectionProfile.SelectedProduct
                Connection.TxtACEAPIKey.Text = ConnectionProfile.UserName
                Connection.TxtACEReportName.Text = ConnectionProfile.Password
                Connection.chkTrusted.Checked = ConnectionProfile.Trusted
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.TxtACECustomerID.Text = ConnectionProfile.DSN
            ' CacheCUBE and CacheDeepSee fill the same three DeepSee boxes, so only the combo
            ' selection tells them apart.
            Case VDM.Hydration.Enums.DatabaseTypes.CacheCUBE
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.TxtDeepSeeServer.Text = ConnectionProfile.Server
                Connection.TxtDeepSeePassword.Text = ConnectionProfile.Password
                Connection.TxtDeepSeeUserName.Text = ConnectionProfile.UserName
            Case VDM.Hydration.Enums.DatabaseTypes.CacheDeepSee
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.TxtDeepSeeServer.Text = ConnectionProfile.Server
                Connection.TxtDeepSeePassword.Text = ConnectionProfile.Password
                Connection.TxtDeepSeeUserName.Text = ConnectionProfile.UserName
            ' QuaneVo keeps its URL in Server, its chosen connection in Database and its value in
            ' APIKey, and uses Trusted for the ChkWRAD option.
            Case VDM.Hydration.Enums.DatabaseTypes.QuaneVo
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.TxtWRURL.Text = ConnectionProfile.Server
                Connection.TxtWRPassword.Text = ConnectionProfile.Password
                Connection.TxtWRUsername.Text = ConnectionProfile.UserName
                Connection.CmbWRConnections.EditValue = ConnectionProfile.Database
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.TxtQuaneVoValue.EditValue = ConnectionProfile.APIKey
                Connection.ChkWRAD.Checked = ConnectionProfile.Trusted
                ' For QuaneVo, SelectedProduct holds the use-API-key flag as text. Empty text
                ' means False; otherwise CBool needs "True", "False" or a number ("0" gives False,
                ' "1" gives True), and any other text throws InvalidCastException.
                If ConnectionProfile.SelectedProduct = "" Then
                    ' A SelectedProduct of Nothing also takes this branch, because VB's = treats
                    ' Nothing as equal to an empty string.
                    Connection.ChkWRUseAPIKey.Checked = False
                Else
                    Connection.ChkWRUseAPIKey.Checked = CBool(ConnectionProfile.SelectedProduct)
                End If
            ' ODBC and Pervasive fill the same DSN combo and ODBC credential boxes. RocketU2
            ' shares cmbDSN as well.
            Case VDM.Hydration.Enums.DatabaseTypes.ODBC
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.cmbDSN.SelectedItem = ConnectionProfile.DSN
                Connection.txtUsernameODBC.Text = ConnectionProfile.UserName
                Connection.txtPasswordODBC.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
            Case VDM.Hydration.Enums.DatabaseTypes.Oracle12
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.TxtUserNameOracle.Text = ConnectionProfile.UserName
                Connection.TxtPasswordOracle.Text = ConnectionProfile.Password
                Connection.TxtDataSourceOracle.Text = ConnectionProfile.Server
            Case VDM.Hydration.Enums.DatabaseTypes.RocketU2
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.cmbDSN.SelectedItem = ConnectionProfile.DSN
                Connection.TxtUsernameRocketU2.Text = ConnectionProfile.UserName
                Connection.TxtPasswordRocketU2.Text = ConnectionProfile.Password
                Connection.TxtServerRocketU2.Text = ConnectionProfile.Server
                Connection.TxtDatabaseRocketU2.Text = ConnectionProfile.Database
                ' The platform is set through Text rather than SelectedItem, so a value that is
                ' not in the list still appears.
                Connection.CmbPlatformRocketU2.Text = ConnectionProfile.SelectedProduct
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
            ' Snowflake has its own DSN combo, separate from the shared cmbDSN.
            Case VDM.Hydration.Enums.DatabaseTypes.Snowflake
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.CmbDSNSnowflake.SelectedItem = ConnectionProfile.DSN
                Connection.TxtUsernameSnowflake.Text = ConnectionProfile.UserName
                Connection.TxtPasswordSnowflake.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
            ' SelectPlatform stores its platform choice in SelectedProduct, alongside its own DSN,
            ' credential and server controls.
            Case VDM.Hydration.Enums.DatabaseTypes.SelectPlatform
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.cmbPlatform.SelectedItem = ConnectionProfile.SelectedProduct
                Connection.cmbDSNSelectPlatform.SelectedItem = ConnectionProfile.DSN
                Connection.txtUsernameSelectPlatform.Text = ConnectionProfile.UserName
                Connection.txtPasswordSelectPlatform.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.txtServerNameSelectPlatform.Text = ConnectionProfile.Server
            Case VDM.Hydration.Enums.DatabaseTypes.Pervasive
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.cmbDSN.SelectedItem = ConnectionProfile.DSN
                Connection.txtUsernameODBC.Text = ConnectionProfile.UserName
                Connection.txtPasswordODBC.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
            ' ACCESS has no DSN. It reuses the ODBC credential boxes and adds a database box
            ' filled from Database.
            Case VDM.Hydration.Enums.DatabaseTypes.ACCESS
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.txtUsernameODBC.Text = ConnectionProfile.UserName
                Connection.txtPasswordODBC.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.txtDatabaseAccess.Text = ConnectionProfile.Database
            ' ADO fills its own DSN combo and credential boxes.
            Case VDM.Hydration.Enums.DatabaseTypes.ADO
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.cmbDSNAdo.SelectedItem = ConnectionProfile.DSN
                Connection.txtUsernameADO.Text = ConnectionProfile.UserName
                Connection.txtPasswordADO.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
            ' Katabat has its own server, port and database boxes but shares the data service
            ' connector controls with the SQL-style types.
            Case VDM.Hydration.Enums.DatabaseTypes.Katabat
                Connection.cmbConnectionType.SelectedItem = ConnectionProfile.Type
                Connection.txtUsernameKatabat.Text = ConnectionProfile.UserName
                Connection.txtPasswordKatabat.Text = ConnectionProfile.Password
                Connection.chkPrefix.Checked = ConnectionProfile.PrefixSchema
                Connection.txtServerKatabat.Text = ConnectionProfile.Server
                Connection.txtPortKatabat.Text = ConnectionProfile.Port
                Connection.txtDatabaseKatabat.Text = ConnectionProfile.Database
                Connection.ChkUseDataServiceConnector.Checked = ConnectionProfile.UseDataServiceConnector
                Connection.TxtDataServiceConnector.Text = ConnectionProfile.DataServiceConnector
                Connection.TxtDataServiceAPIKey.Text = ConnectionProfile.APIKey

        End Select
        ' These run after the Select for every Type, including types with no Case.
        Connection.CheckedProfiles = ConnectionProfile.Profiles
        Connection.CheckedSchemas = ConnectionProfile.Schemas
        Connection.ChkRoaming.Checked = ConnectionProfile.Roaming
        ' The dialog is modal, so Dispose runs only after the user closes it. Any change to the
        ' profile happens inside LogonWizard.
        Connection.ShowDialog()
        Connection.Dispose()
    End Sub

    ''' <summary>
    ''' The usage counter is incremented before anything else, so the click is counted even when no
    ''' edit happens. With no selected node, Item(0) throws. That exception, and any raised inside
    ''' EditConnection (such as the CBool conversion), is caught by the empty Catch, so the click
    ''' silently does nothing.
    ''' </summary>
    Private Sub BtnEditConnection_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnEditConnection.ItemClick
        Try
            Usage.DBConnectionEdit += 1
            ' The first selected node's column 0 text is used both to look up the profile and as
            ' the dialog's ConnectionName, with the save-as-profile option left visible.
            Dim ConnectionProfile As DatabaseConnection = ConnectionManager.ReturnDBConnection(CStr(tvFiles.Selection.Item(0).GetValue(0)))
            EditConnection(ConnectionProfile, CStr(tvFiles.Selection.Item(0).GetValue(0)), True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Leaving the checkbox rebuilds the statement through SetAndCreateStatement, so the statement
    ''' reflects the checkbox's final state.
    ''' </summary>
    Private Sub ChkMDSOnly_Leave(sender As Object, e As EventArgs) Handles ChkMDSOnly.Leave
        SetAndCreateStatement()
    End Sub

    ''' <summary>
    ''' Opens RehomeMDS modally and disposes it once it closes.
    ''' </summary>
    Private Sub BtnChangeViewConnections_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChangeViewConnections.ItemClick
        Dim W As New RehomeMDS
        W.ShowDialog()
        W.Dispose()

    End Sub

    ''' <summary>
    ''' Focus is moved to column 0 and then to column 6, each in its own BeginSelection/EndSelection
    ''' pair. The grid ends with column 6 focused, and setting focus on 6 is a real change even when
    ''' 6 was already the focused column.
    ''' </summary>
    Private Sub ChkMDSOnly_CheckStateChanged(sender As Object, e As EventArgs) Handles ChkMDSOnly.CheckStateChanged
        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(0)
        TLFilter.EndSelection()
        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(6)
        TLFilter.EndSelection()
    End Sub
End Class
End Namespace
