' Saves the user's work when the Save ribbon item is clicked, and the page shown in
' NavigationFrameMain decides what gets saved: a formula definition, a view of views, a master job
' list, an email or scheduler profile, or, for any other page, the open view. Paths are held in
' form fields such as cViewName, cViewOfViewNameFullPath and cMasterJobsFolderPath. When one of
' these is already set the save goes straight through; otherwise a save dialog asks for a path,
' and Cancel leaves without writing. Several branches also bump a counter in LicensingUsage.
' Because of Option Compare Text, every = and Select Case string test below ignores case, so
' extension checks match the resource values in any casing.
Option Compare Text
Option Explicit On

Imports System.IO
Imports Microsoft.Win32
Imports System.Drawing.Text
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Imports System.Runtime.InteropServices

Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraReports.ReportDesigner
Imports DevExpress.DataAccess
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraGrid.Views.Tile
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.Utils.Menu

Imports VDM
Imports System.ServiceProcess

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    ''' <summary>
    ''' Only one branch runs per click; the And in the master job tests does not short-circuit, so
    ''' both operands are evaluated, which has no side effects here.
    ''' </summary>
    Private Sub iSave_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles iSave.ItemClick

        If NavigationFrameMain.SelectedPage Is NavPageFormulas Then

            Try

                ' A formula with no chosen function is saved with the default function from
                ' resources, and the combo keeps that default afterwards.
                If cmbFormulaFunction.EditValue = "" Then
                    cmbFormulaFunction.EditValue = My.Resources.DefaultFormulaFuntion
                End If

                Dim Type As String = ""
                Dim strFormulaName As String = ""

                ' The summary check runs second, so when both boxes are ticked the summary
                ' directory wins; with neither ticked the type field is written as an empty
                ' string.
                If chkDetailFormula.Checked = True Then
                    Type = My.Resources.DetailFormulaDirectory
                End If

                If chkSummaryFormula.Checked = True Then
                    Type = My.Resources.SummaryFormulaDirectory
                End If

                ' The name written as the fifth field comes from a resource string, not from
                ' txtFormulaName; the typed name is used only for the file path and the first
                ' field.
                strFormulaName = My.Resources.FormulaNameText

                ' Mid with a 1-based start of 2 drops only the leading symbol; asking for the full
                ' length runs past the end, which Mid allows, returning the rest of the string.
                If strFormulaName.StartsWith(My.Resources.NegitiveSymbol) Then

                    strFormulaName = Mid(strFormulaName, 2, strFormulaName.Length)

                End If

                ' The path joins the formulas directory, the selected connection's database name,
                ' a separator and the typed name, so formulas are grouped per database; an
                ' existing file of that name is overwritten.
                Dim oStreamWriter As New StreamWriter(oVDMSettings.DefaultFormulasDirectory & oVDM.ReturnDatabase(oVDM.SelectedConnection) & My.Resources.BackwardForwardSlash & txtFormulaName.Text)

                ' One line holds six fields in a fixed order, each pair joined by the
                ' QT_EscapeQuotes resource: typed name after the FormulaNameEqualQuote prefix,
                ' function, formula text, data type, resource name and type directory; whatever
                ' reads these files depends on that order.
                oStreamWriter.WriteLine(My.Resources.FormulaNameEqualQuote & txtFormulaName.Text & My.Resources.QT_EscapeQuotes & _
                                        cmbFormulaFunction.EditValue & My.Resources.QT_EscapeQuotes & _
                                        txtFormula.Text & My.Resources.QT_EscapeQuotes & _
                                        cmbDataType.EditValue & My.Resources.QT_EscapeQuotes & _
                                        strFormulaName & My.Resources.QT_EscapeQuotes & _
                                        Type)

                oStreamWriter.Close()

                Dim result As DialogResult = XtraMessageBox.Show(My.Resources.FormulaSuccesfullSaved, My.Resources.Formulas)

                ' The formula list is unloaded only after the user dismisses the success message;
                ' on any exception the list is left alone and the message includes ex.Message.
                UnloadFormulas()

            Catch ex As Exception

                Dim result As DialogResult = XtraMessageBox.Show(My.Resources.FormulaError & ex.Message, My.Resources.FormulasError)

            End Try

        ElseIf NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then

            CheckVoVSelectedDatabase()

            ' Nothing is saved, and no message is shown, unless the Crystal Report connection flag
            ' is set once CheckVoVSelectedDatabase has run.
            If bIsCrystalReportConnected Then

                Dim result As Windows.Forms.DialogResult
                Dim strViewOfViewsFileName As String

                strViewOfViewsFileName = ""

                oViewOfViews.VoVSummaryType = oViewOfViews.VoVSettings.VoVOption

                ' The connection list is rebuilt from scratch on each save, so repeated saves
                ' don't pile up duplicates; jobs without a connection are left out, and a job for
                ' C:\V\a.view on connection X adds a.view, the Arrow resource, then X.
                oViewOfViews.ViewConnectionList.Clear()

                For i = 0 To oViewOfViews.VoVJobs.Count - 1

                    ' Each job's summary type is refreshed from its own view settings before the
                    ' list is used.
                    oViewOfViews.VoVJobs(i).VoVSummaryType = oViewOfViews.VoVJobs(i).VoVViewSettings.Type
                    If Not oViewOfViews.VoVJobs(i).VoVViewSettings.Connection = "" Then
                        oViewOfViews.ViewConnectionList.Add(Path.GetFileName(oViewOfViews.VoVJobs(i).ViewName) & My.Resources.Arrow & oViewOfViews.VoVJobs(i).VoVViewSettings.Connection)
                    End If

                Next

                ' A known path skips the dialog and reuses the current toggle state; a new file
                ' runs CheckFolder and then ViewToggleSwitch with True. Both paths mark the report
                ' unsaved and enable Save As.
                If Not cViewOfViewNameFullPath = "" Then

                    ViewToggleSwitch(oViewOfViews, bViewOfViewsToggle)

                    Me.Text = GetFormText(cViewName)

                    IsReportSaved = False

                    iSaveAs.Enabled = True

                Else

                    sfdVoV.Filter = My.Resources.VoVFilesCheckbook & My.Resources.StarDotVoV

                    sfdVoV.InitialDirectory = oVDMSettings.DefaultViewDirectory

                    ' cViewOfViewNameFullPath is empty in this branch, so the dialog opens without
                    ' a suggested name.
                    sfdVoV.FileName = cViewOfViewNameFullPath

                    result = sfdVoV.ShowDialog

                    If result = DialogResult.Cancel Then

                        Exit Sub

                    Else

                        oViewOfViews.ViewName = sfdVoV.FileName
                        CheckFolder()
                        ViewToggleSwitch(oViewOfViews, True)
                        ' The title shows the name without extension, while the full path is kept
                        ' so the next save skips the dialog.
                        cViewName = Path.GetFileNameWithoutExtension(sfdVoV.FileName)
                        Me.Text = GetFormText(cViewName)
                        IsReportSaved = False
                        cViewOfViewNameFullPath = sfdVoV.FileName

                        iSaveAs.Enabled = True

                    End If

                End If

            End If

        ElseIf NavigationFrameMain.SelectedPage Is NavPageMasterJob And cMasterJobsFolderPath <> "" Then

            Dim MasterJobListToSave As String = ""
            ' Each job name is prefixed with the Quote resource and followed by the
            ' AutoSchdueler_lstProfiles separator, except the last, so jobs A and B give Quote A
            ' separator Quote B; an empty list writes only a line break.
            For j = 0 To lstJobNames.Items.Count - 1
                If j = lstJobNames.Items.Count - 1 Then
                    MasterJobListToSave = MasterJobListToSave & My.Resources.Quote & lstJobNames.Items(j).ToString
                Else
                    MasterJobListToSave = MasterJobListToSave & My.Resources.Quote & lstJobNames.Items(j).ToString & My.Resources.AutoSchdueler_lstProfiles
                End If
            Next

            Try

                ' Passing False overwrites the file rather than appending to it.
                Dim sw As New System.IO.StreamWriter(cMasterJobsFolderPath, False)
                sw.WriteLine(MasterJobListToSave)
                sw.Close()
                LicensingUsage.MasterJobsSaved += 1

                ' Enable the Search button
                btnSearch.Enabled = True
                ' Only this branch re-enables Search and clears the dirty flag; the first save
                ' through the dialog below does neither.
                cMasterJobFileIsDirty = False

            Catch ex As Exception
                ' The failure is logged against the open view's name and the selected connection
                ' before the message box is shown.
                LogOldViewEvents(oViewLog, oView.View.ViewName, My.Resources.MasterJobJobsErrorSaving & ex.Message, False, _
                                My.Resources.CrystalReportError, My.Resources.VDM, VDMEventLog.EventNumber.CrystalReportError, oVDM.ReturnConnection(oVDM.SelectedConnection))

                Dim result As System.Windows.Forms.DialogResult = XtraMessageBox.Show(My.Resources.MasterJob_Save, My.Resources.VDM)
            End Try

        ElseIf NavigationFrameMain.SelectedPage Is NavPageMasterJob And cMasterJobsFolderPath = "" Then

            sfdMasterJob.Filter = ViewFilesCheckbook & My.Resources.StarDotAS

            sfdMasterJob.InitialDirectory = oVDMSettings.AutoSchedulerDirectory

            sfdMasterJob.FileName = cMasterJobsFolderPath

            Dim result As DialogResult = sfdMasterJob.ShowDialog

            cMasterJobsFolderPath = sfdMasterJob.FileName

            If result = DialogResult.Cancel Then

                Exit Sub

            Else

                ' An OK with an empty file name falls through to the NoFiles message instead of
                ' writing anything.
                If cMasterJobsFolderPath <> "" Then

                    Dim MasterJobListToSave As String = ""
                    ' The list is built in the same format as the direct save above.
                    For j = 0 To lstJobNames.Items.Count - 1
                        If j = lstJobNames.Items.Count - 1 Then
                            MasterJobListToSave = MasterJobListToSave & My.Resources.Quote & lstJobNames.Items(j).ToString
                        Else
                            MasterJobListToSave = MasterJobListToSave & My.Resources.Quote & lstJobNames.Items(j).ToString & My.Resources.AutoSchdueler_lstProfiles
                        End If
                    Next

                    Try

                        Dim sw As New System.IO.StreamWriter(sfdMasterJob.FileName)

                        sw.WriteLine(MasterJobListToSave)

                        sw.Close()

                        LicensingUsage.MasterJobsSaved += 1

                    Catch ex As Exception
                        ' Logged the same way as the direct save, but under the
                        ' CrystalReportErrorSaveAs event number.
                        LogOldViewEvents(oViewLog, oView.View.ViewName, My.Resources.MasterJobJobsErrorSaving & ex.Message, False, _
                                            My.Resources.CrystalReportError, My.Resources.VDM, VDMEventLog.EventNumber.CrystalReportErrorSaveAs, oVDM.ReturnConnection(oVDM.SelectedConnection))

                        Dim resultError As DialogResult = XtraMessageBox.Show(My.Resources.MasterJob_Save, My.Resources.VDM)
                    End Try

                Else
                    Dim NofileResult As DialogResult = XtraMessageBox.Show(My.Resources.NoFiles, My.Resources.NoFilesExist)
                End If

            End If

        ElseIf NavigationFrameMain.SelectedPage Is NavPageProfiles Then

            If NavFrameProfiles.SelectedPage Is NavPageEmail Then

                ' Each email field goes through PasswordCheck with the same ProfileExists text and
                ' its own resource key before savefiles runs; the SSL flag is passed as its
                ' Boolean string.
                PasswordCheck(txtProfileMailServerPassword.Text, My.Resources.ProfileExists, My.Resources.MAIL_PW)

                PasswordCheck(txtProfileMailServerPort.Text, My.Resources.ProfileExists, My.Resources.MAIL_PO)

                PasswordCheck(txtProfileMailServerUserName.Text, My.Resources.ProfileExists, My.Resources.MAIL_USN)

                PasswordCheck(txtProfileMailServer.Text, My.Resources.ProfileExists, My.Resources.MAIL_Server)

                PasswordCheck(txtProfileRecipient.Text, My.Resources.ProfileExists, My.Resources.MAIL_Recepient)

                PasswordCheck(txtProfileFrom.Text, My.Resources.ProfileExists, My.Resources.MAIL_From)

                PasswordCheck(CStr(chkEmailProfileSSL.Checked), My.Resources.ProfileExists, My.Resources.LogEmailProfileSSL)

                savefiles(My.Resources.blankString)

                LicensingUsage.EmailProfileSaved += 1

            ElseIf NavFrameProfiles.SelectedPage Is NavPageSchedulerConnection Then

                ' The scheduler connection goes through a fresh SchedulerModel built from the form
                ' fields; no usage counter is bumped for it.
                Dim oModel As New SchedulerModel
                oModel.SetCon(txtServerSQLScheduler.Text, txtDatabaseSQLScheduler.Text, chkTrustedScheduler.Checked, txtUsernameSQLScheduler.Text, txtPasswordSQLScheduler.Text, txtPortSQLScheduler.Text, ChkSSLTLSScheduler.Checked, ChkSQLEncryptConnectionScheduler.Checked, ChkTrustServerCertificateScheduler.Checked)
                oModel.SaveCon("")

            End If

        Else

#Region "Save View"
            ' Autosave is turned off for the manual save, and within this method it is switched
            ' back on only when the user cancels the dialog below.
            mbIsAutoSave = False

            Dim ocurrentView As ViewInfo
            ocurrentView = oView.ReturnView

            ' The name is uppercased before the test, so names ending in the QVT or QVW_lower
            ' resource are refused with an error message whatever their case.
            If Not cViewName.ToUpper.EndsWith(My.Resources.QVT) And Not cViewName.ToUpper.EndsWith(My.Resources.QVW_lower) Then

                Dim result As Windows.Forms.DialogResult

                If Not cViewName = "" Then

                    ' The filter and folder are set, but no dialog is shown in this branch; the
                    ' view is written back under its current name.
                    Me.SaveFileDialog1.Filter = ViewFilesCheckbook & My.Resources.StarDotView
                    Me.SaveFileDialog1.InitialDirectory = oVDMSettings.DefaultViewDirectory
                    DefaultViewBackup = cViewName

                    ' CreateViewBackup runs before ViewToggleSwitch and SaveTree touch the view.
                    CreateViewBackup(cViewName)
                    If (Path.GetExtension(cViewName)).ToUpper() = My.Resources.CRdotView Then
                        ViewToggleSwitch(oView.View)
                    ElseIf (Path.GetExtension(DefaultViewBackup)).ToUpper() = My.Resources.CRQVT Then
                        ViewToggleSwitch(oView.ReturnView, False)
                    End If

                    ' The view is stamped with the running product version before SaveTree is
                    ' called with the selected connection.
                    ocurrentView.Version = New Version(Application.ProductVersion)

                    SaveTree(oVDM.ReturnConnection(oVDM.SelectedConnection), False)

                    IsReportSaved = False

                    Me.Text = GetFormText(cViewName)

                    LicensingUsage.ViewsSaved += 1

                Else

                    Me.SaveFileDialog1.Filter = ViewFilesCheckbook & My.Resources.StarDotQVW & _
                                            ViewFilesCheckbook & My.Resources.StarDotView

                    Me.SaveFileDialog1.InitialDirectory = oVDMSettings.DefaultViewDirectory

                    ' The default extension and filter follow the open view's file type; a view
                    ' with no file name keeps the vvcrdot default.
                    Me.SaveFileDialog1.DefaultExt = My.Resources.vvcrdot

                    DefaultViewBackup = cViewName

                    Me.SaveFileDialog1.FileName = cViewName
                    Dim CachedActiveViewFile As String = ocurrentView.ViewName
                    Dim ChangeExtension As Boolean = False
                    If CachedActiveViewFile <> "" Then
                        Dim ExtensionProcessor = Path.GetExtension(CachedActiveViewFile).ToUpper()
                        Select Case ExtensionProcessor
                            Case My.Resources.CRdotView
                                Me.SaveFileDialog1.DefaultExt = My.Resources.vvcrdot
                                Exit Select
                            ' For a view opened from a file matching CRQVT, ChangeExtension
                            ' records that the view may need renaming to the file the user picks.
                            Case My.Resources.CRQVT
                                Me.SaveFileDialog1.DefaultExt = My.Resources.vvqvw
                                Me.SaveFileDialog1.Filter = ViewFilesCheckbook & My.Resources.starQVWAND & ViewFilesCheckbook & My.Resources.starViewFiles
                                ChangeExtension = True
                                Exit Select
                        End Select
                        Me.SaveFileDialog1.FileName = ocurrentView.ViewName
                        DefaultViewBackup = ocurrentView.ViewName
                    End If
                    result = Me.SaveFileDialog1.ShowDialog

                    If result = Windows.Forms.DialogResult.Cancel Then

                        mbIsAutoSave = True
                        Exit Sub

                    Else

                        cViewName = Me.SaveFileDialog1.FileName
                        Dim ExtensionOfFile As String = Path.GetExtension(cViewName).ToUpper()
                        Dim ExtensionDecide As String
                        ExtensionDecide = ExtensionOfFile
                        If ExtensionDecide = My.Resources.CRdotView Then
                            ViewToggleSwitch(oView.View)
                        ElseIf Path.GetExtension(DefaultViewBackup).ToUpper() = My.Resources.CRQVT Then
                            If ChangeExtension Then
                                oView.View.ViewName = cViewName
                            End If
                            ViewToggleSwitch(oView.ReturnView, False)
                        End If

                        IsReportSaved = False

                        Me.Text = GetFormText(cViewName)

                        LicensingUsage.ViewsSaved += 1

                        ' Unlike the named path above, the version and view name are set only
                        ' after ViewToggleSwitch has run.
                        ocurrentView.Version = New Version(Application.ProductVersion)

                        ' ViewName is rewritten only when it is empty or differs from the chosen
                        ' file.
                        If ocurrentView.ViewName = "" Or ocurrentView.ViewName <> cViewName Then

                            ocurrentView.ViewName = cViewName

                        End If

                    End If

                End If

            Else

                Dim result As Windows.Forms.DialogResult = XtraMessageBox.Show(My.Resources.Error_SaveViewFromOldVie & vbNewLine & _
                       My.Resources.Error_SaveViewFromOldVie2)

                Exit Sub

            End If
#End Region

        End If

    End Sub

End Class
End Namespace
