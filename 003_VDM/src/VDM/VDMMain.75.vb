' Handles three things on the main ribbon form: opening the master-job page, switching the
' profiles navigation between the e-mail and scheduler-connection pages, and encrypting
' configuration values. Opening the master-job page first checks vdmViewRecord.DataLoaded. If a
' view is loaded, the user is asked whether to save it, and a save writes the connection and then
' the view before the form is reset and master jobs are loaded. The profile handler only retargets
' the shared iOpen/iSave/iSaveAs buttons and their hints. EncodeItem and StoreStatement both
' encrypt through a Simple3Des built from the given password, and StoreStatement then routes the
' result by code into fields.
Option Compare Text


Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' These fields receive only encrypted text, written by StoreStatement according to its code
    ''' argument.
    ''' </summary>
    Dim v_OraUserName As String
    Dim v_OraPassword As String
    Dim v_CacheUserName As String
    Dim v_CachePassword As String

    Dim v_v_OraUserName As String
    Dim v_v_OraPassword As String
    Dim cache_ServerIP As String

    ''' <summary>
    ''' Leaving a loaded view requires a Yes/No/Cancel decision first. Yes and No both end with the
    ''' same reset-and-load sequence, while Cancel leaves the form as it is. When no data is loaded,
    ''' that sequence runs at once without a prompt.
    ''' </summary>
    Private Sub btnMasterJob_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnMasterJob.ItemClick
        If vdmViewRecord.DataLoaded Then 'the form was opened and loaded.
            Dim y As New VDMYesNoMessageBox

            ' An empty caption means the view has never been saved, so the prompt omits the file
            ' name. Otherwise only the file part of the caption is shown, for example "Sales.vdw"
            ' from "C:\Views\Sales.vdw".
            If vdmViewRecord.ViewCaption = "" Then
                y.LabelControl1.Text = rm.GetString("msg_DoYouWantSaveChanges")
            Else
                y.LabelControl1.Text = rm.GetString("msg_DoYouWantSaveChanges") & Path.GetFileName(vdmViewRecord.ViewCaption) & rm.GetString("txt_caption")
            End If
            y.YesNoType = rm.GetString("txt_YesNoCancel")
            y.ShowDialog()


            Dim xx As String = y.Response
            ' Under Option Compare Text the response is matched to the localized strings without
            ' regard to case.
            Select Case xx
                Case rm.GetString("txt_YesNoCancel_Yes")
                    'Save File Here
                    vdmViewRecord.iCancel = False
                    Dim myView As ViewInfo = vdmViewRecord.DesignControl.ReturnView
                    ' Captions ending in .XML or .VWX skip saving and only show the read-only
                    ' message. Because iCancel stays False, the form is still reset and the master
                    ' jobs loaded afterwards.
                    If Not vdmViewRecord.ViewCaption.ToUpper.EndsWith(".XML") And Not vdmViewRecord.ViewCaption.ToUpper.EndsWith(".VWX") Then
                        Dim Version As VDMLicensingService.VDMUsage
                        ' A non-empty caption is an existing file path, so the view is saved in
                        ' place without a dialog. An empty caption falls to the Else branch, which
                        ' asks for a file name.
                        If Not vdmViewRecord.ViewCaption = "" Then
                            SaveFileDialog1.Filter = vdmViewRecord.cFileFilter & rm.GetString("txt_standardFileFilterXML")
                            SaveFileDialog1.InitialDirectory = vdmViewRecord.VDMApplicationInfo1.DefaultViewDirectory
                            vdmViewRecord.cSavedFileName = vdmViewRecord.ViewCaption
                            'add the view to the backup view before saving.
                            CreateViewBackup(vdmViewRecord.ViewCaption)
                            If Path.GetExtension(vdmViewRecord.ViewCaption).ToUpper = ".VWX" Then
                                myViewStaticFunctions.iJoinDesignTables(vdmViewRecord.DesignControl.View)
                            Else
                                ' Example: for "Sales.vdw", GetExtension gives ".vdw", ToUpper
                                ' turns it into ".VDW", and the view's design tables are joined
                                ' before saving.
                                If Path.GetExtension(vdmViewRecord.cSavedFileName).ToUpper = ".VDW" Then
                                    myViewStaticFunctions.iJoinViewDesignTables(myView, False)
                                End If
                            End If
                            'update the view version
                            myView.Version = New Version(Application.ProductVersion)
                            'Save the connection First
                            vdmViewRecord.SaveConnection(vdmViewRecord.conn_Editor.ReturnConnection(vdmViewRecord.conn_Editor.SelectedConnection), False)
                            SaveView(myView)
                            ' Clearing DataLoaded marks the view as saved, so a later prompt is
                            ' not raised for the same changes.
                            vdmViewRecord.DataLoaded = False
                            Me.Text = GetFormText(vdmViewRecord.ViewCaption)
                            ' The variable named Version holds the Usage value from vdmViewRecord,
                            ' and its ViewsSaved count goes up by one per save.
                            Version = vdmViewRecord.Usage
                            Version.ViewsSaved = Version.ViewsSaved + 1
                            iOpen.Enabled = True
                            ResetToolStripMenuItem.Enabled = True
                        Else
                            SaveFileDialog1.Filter = vdmViewRecord.cFileFilter & rm.GetString("txt_standardFileFilterXML")
                            SaveFileDialog1.InitialDirectory = vdmViewRecord.VDMApplicationInfo1.DefaultViewDirectory
                            SaveFileDialog1.DefaultExt = "vdw"
                            vdmViewRecord.cSavedFileName = vdmViewRecord.ViewCaption
                            SaveFileDialog1.FileName = vdmViewRecord.ViewCaption
                            ' The caption is replaced by the dialog's FileName before the result
                            ' is checked. The extension tests below therefore use the name the
                            ' user chose.
                            Dim t As DialogResult = SaveFileDialog1.ShowDialog
                            vdmViewRecord.ViewCaption = SaveFileDialog1.FileName
                            If t = Windows.Forms.DialogResult.Cancel Then
                                'user changed mind about closing the form.
                                vdmViewRecord.iCancel = True
                            Else
                                vdmViewRecord.cSavedFileName = vdmViewRecord.ViewCaption
                                ' Unlike the in-place branch, a newly chosen name can end in .vwx,
                                ' so this join applies here.
                                If Path.GetExtension(vdmViewRecord.ViewCaption).ToUpper = ".VWX" Then
                                    myViewStaticFunctions.iJoinDesignTables(vdmViewRecord.DesignControl.View)
                                Else
                                    If Path.GetExtension(vdmViewRecord.cSavedFileName).ToUpper = ".VDW" Then
                                        myViewStaticFunctions.iJoinViewDesignTables(myView, False)
                                    End If
                                End If
                                SaveView(myView)
                                vdmViewRecord.DataLoaded = False
                                Me.Text = GetFormText(vdmViewRecord.ViewCaption)
                                Version = vdmViewRecord.Usage
                                Version.ViewsSaved = Version.ViewsSaved + 1
                                'update the view version
                                myView.Version = New Version(Application.ProductVersion)
                                iOpen.Enabled = True
                                ResetToolStripMenuItem.Enabled = True
                            End If
                        End If
                    Else
                        DevExpress.XtraEditors.XtraMessageBox.Show(rm.GetString("msg_vwxvdwReadOnly"))
                    End If

                    ' The reset runs only when the Save dialog was not cancelled. Cancelling there
                    ' keeps the loaded view and the current page.
                    If vdmViewRecord.iCancel = False Then
                        ' The form is reset and stored items re-added before the master-job page
                        ' is selected, so LoadMasterJobs runs against a cleared form.
                        ResetForm()
                        AddVDMViewStoredItems()

                        NavBarMain.SelectedItem = Me.NavBarItemAutomation
                        NavigationFrameMain.SelectedPage = NavPageMasterJob

                        Me.lblSelectedPage.Text = rm.GetString("txt_MasterJob")
                        LoadMasterJobs()
                        ' The master-job nav item is bolded by creating a new Font from its
                        ' current one, which keeps its family and size.
                        nbiMasterJob.Appearance.Font = New Drawing.Font(nbiMasterJob.Appearance.Font, FontStyle.Bold)
                        btnAddItems.Visible = True
                        iSave.Enabled = True
                        iSaveAs.Enabled = True
                        iOpen.Hint = rm.GetString("hint_openView")
                        iSave.Hint = rm.GetString("hint_saveView")
                        iSaveAs.Hint = rm.GetString("hint_savenewView")
                        ResetToolStripMenuItem.Hint = rm.GetString("hint_resetToolStripMenuItem")
                        btnSearch.Caption = rm.GetString("hint_SearchtoolStripMenuItem")
                        iOpen.Enabled = True
                        ResetToolStripMenuItem.Enabled = True
                    End If

                ' No discards changes and goes straight to the same reset-and-load sequence,
                ' without saving or changing DataLoaded.
                Case rm.GetString("txt_YesNoCancel_No")
                    ResetForm()
                    AddVDMViewStoredItems()
                    NavBarMain.SelectedItem = Me.NavBarItemAutomation
                    NavigationFrameMain.SelectedPage = NavPageMasterJob

                    Me.lblSelectedPage.Text = rm.GetString("txt_MasterJob")
                    LoadMasterJobs()
                    nbiMasterJob.Appearance.Font = New Drawing.Font(nbiMasterJob.Appearance.Font, FontStyle.Bold)
                    btnAddItems.Visible = True
                    iSave.Enabled = True
                    iSaveAs.Enabled = True
                    iOpen.Hint = rm.GetString("hint_openView")
                    iSave.Hint = rm.GetString("hint_saveView")
                    iSaveAs.Hint = rm.GetString("hint_savenewView")
                    ResetToolStripMenuItem.Hint = rm.GetString("hint_resetToolStripMenuItem")
                    btnSearch.Caption = rm.GetString("hint_SearchtoolStripMenuItem")
                    iOpen.Enabled = True
                    ResetToolStripMenuItem.Enabled = True
                Case rm.GetString("txt_YesNoCancel_Cancel")
                    'cancel whatever is about to happen (close/save/save major version/save minor version).

            End Select
        Else
            ' With no loaded data there is nothing to lose, so the master-job page is opened
            ' directly.
            ResetForm()
            AddVDMViewStoredItems()
            NavBarMain.SelectedItem = Me.NavBarItemAutomation
            NavigationFrameMain.SelectedPage = NavPageMasterJob

            Me.lblSelectedPage.Text = rm.GetString("txt_MasterJob")
            LoadMasterJobs()
            nbiMasterJob.Appearance.Font = New Drawing.Font(nbiMasterJob.Appearance.Font, FontStyle.Bold)
            btnAddItems.Visible = True
            iSave.Enabled = True
            iSaveAs.Enabled = True

            iOpen.Hint = rm.GetString("hint_openView")
            iSave.Hint = rm.GetString("hint_saveView")
            iSaveAs.Hint = rm.GetString("hint_savenewView")
            ResetToolStripMenuItem.Hint = rm.GetString("hint_resetToolStripMenuItem")
            btnSearch.Caption = rm.GetString("hint_SearchtoolStripMenuItem")
            iOpen.Enabled = True
            ResetToolStripMenuItem.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' The ribbon's Open, Save and Save As buttons are shared, so their hints are retargeted to
    ''' whichever profile page is selected. If the selected item is neither the e-mail nor the
    ''' scheduler item, nothing changes.
    ''' </summary>
    Private Sub NavBarProfiles_SelectedItemChanged(sender As Object, e As DevExpress.XtraBars.Navigation.NavigationBarItemEventArgs) Handles NavBarProfiles.SelectedItemChanged
        If NavBarProfiles.SelectedItem Is Me.NavBarItemEmail Then
            iSave.Enabled = True
            iOpen.Enabled = True
            iSaveAs.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            NavFrameProfiles.SelectedPage = NavPageEmail
            iOpen.Hint = rm.GetString("hint_openEMailProfile")
            iSave.Hint = rm.GetString("hint_saveEMailProfile")
            iSaveAs.Hint = rm.GetString("hint_savenewEMailProfile")
            ResetToolStripMenuItem.Hint = rm.GetString("hint_ResetCurrentEMailProfile")
            btnSearch.Caption = rm.GetString("msg_SearchEmail")
        ElseIf NavBarProfiles.SelectedItem Is Me.NavBarItemSchedulerSQL Then
            iSave.Enabled = True
            iOpen.Enabled = True
            iSaveAs.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            NavFrameProfiles.SelectedPage = NavPageSchedulerConnection
            iOpen.Hint = rm.GetString("hint_openSchedulerConnection")
            iSave.Hint = rm.GetString("hint_saveSchedulerConnection")
            iSaveAs.Hint = rm.GetString("hint_savenewSchedulerConnection")
            ResetToolStripMenuItem.Hint = rm.GetString("hint_ResetCurrentSchedulerConnection")
            btnSearch.Caption = rm.GetString("msg_SearchEmail")
        End If
    End Sub

    ''' <summary>
    ''' The plain text is encrypted with a Simple3Des built from Password and the encrypted string
    ''' is returned. It stores nothing, unlike StoreStatement.
    ''' </summary>
    Public Function EncodeItem(ByVal PlainText As String, ByVal Password As String) As String
        Dim strEnc As String
        Dim s As New Simple3Des(Password)

        strEnc = s.EncryptData(PlainText)
        Return strEnc
    End Function
    ''' <summary>
    ''' PlainText is always encrypted first. vdmCode then chooses where the result goes: a form
    ''' field or a vdmViewRecord.ServerBackupSettings property. A code that matches no case stores
    ''' nothing.
    ''' </summary>
    Private Sub StoreStatement(ByVal PlainText As String, ByVal EncryptWith As String, ByVal vdmCode As String)
        Dim strEnc As String
        Dim s As New Simple3Des(EncryptWith)

        strEnc = s.EncryptData(PlainText)
        Dim sCode As String = vdmCode
        ' Under Option Compare Text these code matches ignore case, so "mel0030" selects the same
        ' branch as "MEL0030".
        Select Case sCode
            Case "MEL0030"
                v_OraUserName = strEnc
            Case "MEL0031"
                v_OraPassword = strEnc
            Case "MEL0033"
                v_CacheUserName = strEnc
            Case "MEL0034"
                v_CachePassword = strEnc
            Case "consts9"
                cache_ServerIP = strEnc
            Case "com_value"
                v_v_OraUserName = strEnc
            Case "MEL0032"
                v_v_OraPassword = strEnc
            Case "MEL0035"
                vdmViewRecord.ServerBackupSettings.LoginServer = strEnc
            Case "MEL0036"
                vdmViewRecord.ServerBackupSettings.LoginDatabase = strEnc
            Case "DEM0009"
                vdmViewRecord.ServerBackupSettings.LoginUserName = strEnc
            Case "DEM0010"
                vdmViewRecord.ServerBackupSettings.LoginPassword = strEnc
            Case "MEL0037"
                ' Flag settings store CBool(PlainText) rather than the encrypted text. "True" or
                ' "1" gives True and "0" gives False, while text such as "yes" makes CBool throw
                ' InvalidCastException.
                vdmViewRecord.ServerBackupSettings.LoginTrustedConnection = CBool(PlainText)
            Case "MEL0038"
                vdmViewRecord.ServerBackupSettings.LoginConnectionType = strEnc
            Case "MEL0039"
                vdmViewRecord.ServerBackupSettings.LoginDSN = strEnc
            Case "AUT0010"
                vdmViewRecord.ServerBackupSettings.LoginSelectProduct = strEnc
            Case "MEL0040"
                ' Like the trusted-connection flag, this keeps the plain Boolean. The encrypted
                ' string computed above is simply not used for this code.
                vdmViewRecord.ServerBackupSettings.LoginPrefixSchema = CBool(PlainText)
            Case "DEM0022"
                vdmViewRecord.ServerBackupSettings.LoginQuickLogon = CBool(PlainText)
        End Select

    End Sub

End Class
End Namespace
