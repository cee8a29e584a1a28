' Handles three ribbon actions of the main form: writing an encrypted copy of the open view,
' rebuilding the current VoV from its job list, and copying the INORDER check box into the current
' view. Encryption runs in two stages. First the click handler checks the version and file type,
' takes a pass phrase, and settles any unsaved edits by saving or asking for a file name. Then
' EncryptView asks for the target file and writes it. Both stages share globals such as
' gCurrentOpenView, gCurrentWorkingFile, gCurrentViewEditted and SkipSaveEdit, so the order in
' which the handler sets them decides which file EncryptView reads. Option Compare Text makes
' every = string test here ignore case, including the dialog responses and the VoV option and
' summary-type codes.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Names of the VoV jobs in the order the last rebuild reopened them; it is replaced with a new
    ''' list on each rebuild, and the index returned by Add is not used.
    ''' </summary>
    Private MyAL As ArrayList
    ''' <summary>
    ''' Set to False at the start of each rebuild and again before each job is reopened; nothing in
    ''' this file sets it True.
    ''' </summary>
    Private BeingSaved As Boolean

    ''' <summary>
    ''' The pass phrase is asked for before any saving, and an empty entry ends the action with no
    ''' file written and no global changed.
    ''' </summary>
    Private Sub BtnSaveEncrypted_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSaveEncrypted.ItemClick
        Try
            ' A True result from CheckVersion blocks encryption entirely.
            If CheckVersion() = True Then
                Dim res As DialogResult = XtraMessageBox.Show("You cannot save a view with an expired version of VDM. Please contact System Administrator.")
                Exit Sub
            End If
            ' VoV working files (.VOV or .WOV) are refused here, before the pass phrase prompt.
            If Path.GetExtension(gCurrentWorkingFile).ToUpper = ".VOV" Or Path.GetExtension(gCurrentWorkingFile).ToUpper = ".WOV" Then
                XtraMessageBox.Show("You cannot encrypt a VoV file.")
                Exit Sub
            End If
            Dim frmDialog As New VDMInputBox
            With frmDialog
                .InputQuestion = "Enter pass phrase for " + gCurrentConnection.CompanyID + " ?"
                .InputType = "password"
            End With
            Dim rtnval As DialogResult = frmDialog.ShowDialog()
            If Not (frmDialog.InputValue = "") Then
                Dim Pass As String = frmDialog.InputValue
                ' With unsaved edits the user chooses to save first, skip saving, or cancel;
                ' CANCEL falls through the Select and ends the handler with nothing encrypted.
                If gCurrentViewEditted = True Then
                    'save first
                    Dim YesNoFrm As New VDMYesNoCancel
                    If gCurrentOpenView = "" Then
                        YesNoFrm.LabelControl1.Text = "Current view is not saved. Save now?"
                    Else
                        YesNoFrm.LabelControl1.Text = "Do you want to save changes to " & Path.GetFileName(gCurrentOpenView) & " ?"
                    End If

                    YesNoFrm.YesNoType = "SAVE"
                    Dim YesNoRes As DialogResult = YesNoFrm.ShowDialog()

                    Select Case YesNoFrm.Response
                        Case "YES"
                            ' Runs the normal Save command; a True SkipSaveEdit afterwards stops
                            ' encryption here.
                            Me.iSave.PerformClick()
                            If SkipSaveEdit = True Then
                                Exit Sub
                            End If

                            SkipSaveEdit = False
                            If Not (gCurrentOpenView = "") Then
                                ' The saved file is backed up before encryption, and the view name
                                ' is set to the open path so EncryptView reads the file just
                                ' saved.
                                CreateViewBackup(gCurrentOpenView)
                                If Path.GetExtension(gCurrentOpenView).ToUpper = ".VIW" Then
                                    gCurrentCView.View.ViewName = gCurrentOpenView
                                    ActivateControls(gCurrentCView.View)
                                    EncryptView(Pass)
                                ElseIf Path.GetExtension(gCurrentWorkingFile).ToUpper = ".VOV" Then
                                    gCurrentCView.VoV.ViewName = gCurrentOpenView
                                    ActivateControls(gCurrentCView.ReturnView, False)
                                    EncryptView(Pass)
                                End If

                            Else
                                ' Unnamed view: a file name is asked for first; on Cancel
                                ' SkipSaveEdit is set True and the handler ends.
                                SaveFileDialog1.Filter = c_FilenameFilterView + "All files (*.*)|*.*"
                                SaveFileDialog1.InitialDirectory = gCurrentConnection.DefaultViewDirectory
                                gCurrentWorkingFile = gCurrentOpenView
                                SaveFileDialog1.FileName = gCurrentOpenView
                                Dim result As DialogResult = SaveFileDialog1.ShowDialog()
                                gCurrentOpenView = SaveFileDialog1.FileName
                                If result = Windows.Forms.DialogResult.Cancel Then
                                    SkipSaveEdit = True
                                    Exit Sub
                                End If

                                If Path.GetExtension(gCurrentOpenView).ToUpper = ".VIW" Then
                                    ' A plain .viw pick keeps its name so that EncryptView reads it
                                    ' as the source.
                                    gCurrentCView.View.ViewName = gCurrentOpenView
                                    ActivateControls(gCurrentCView.View)
                                    EncryptView(Pass)
                                ElseIf Path.GetExtension(gCurrentWorkingFile).ToUpper = ".VOV" Then
                                    gCurrentOpenView = Path.ChangeExtension(gCurrentOpenView, ".VDMVOV")
                                    gCurrentCView.VoV.ViewName = gCurrentOpenView
                                    ActivateControls(gCurrentCView.ReturnView, False)
                                    EncryptView(Pass)
                                End If
                            End If
                        ' NO encrypts the file as it is on disk, without the unsaved edits; an
                        ' unnamed view still needs a file name picked first.
                        Case "NO"
                            SkipSaveEdit = False
                            If Not (gCurrentOpenView = "") Then
                                EncryptView(Pass)
                            Else
                                SaveFileDialog1.Filter = c_FilenameFilterView + "All files (*.*)|*.*"
                                SaveFileDialog1.InitialDirectory = gCurrentConnection.DefaultViewDirectory
                                gCurrentWorkingFile = gCurrentOpenView
                                SaveFileDialog1.FileName = gCurrentOpenView
                                Dim result As DialogResult = SaveFileDialog1.ShowDialog()
                                gCurrentOpenView = SaveFileDialog1.FileName
                                If result = Windows.Forms.DialogResult.Cancel Then
                                    SkipSaveEdit = True
                                    Exit Sub
                                End If

                                EncryptView(Pass)
                            End If
                        Case "CANCEL"

                    End Select
                Else
                    ' No pending edits: the disk file already matches the view, so it is encrypted
                    ' directly, or after a name is picked if the view has none.
                    SkipSaveEdit = False
                    'currently no changes to file so save as new file name
                    If Not (gCurrentOpenView = "") Then
                        EncryptView(Pass)
                    Else
                        SaveFileDialog1.Filter = c_FilenameFilterView + "All files (*.*)|*.*"
                        SaveFileDialog1.InitialDirectory = gCurrentConnection.DefaultViewDirectory
                        gCurrentWorkingFile = gCurrentOpenView
                        SaveFileDialog1.FileName = gCurrentOpenView
                        Dim result As DialogResult = SaveFileDialog1.ShowDialog()
                        gCurrentOpenView = SaveFileDialog1.FileName
                        If result = Windows.Forms.DialogResult.Cancel Then
                            SkipSaveEdit = True
                            Exit Sub
                        End If

                        EncryptView(Pass)
                    End If

                End If
            End If
        Catch ex As Exception
            ' Errors are logged with the current view's name and then shown to the user; the
            ' handler returns without encrypting.
            WriteToErrorLogFile_SP(ErrorTitleDesc, gCurrentCView.View.ViewName, "VDMMAIN BtnSaveEncrypted_ItemClick Error: " & ex.Message, False, "", seMeth, 3155, gLicensingService.ReturnConnection(gLicensingService.SelectedConnection))
            XtraMessageBox.Show("VDMMAIN BtnSaveEncrypted_ItemClick Error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Reads the file named by gCurrentOpenView, so callers must point it at the saved source
    ''' first. Whatever target name is picked gets its extension replaced: .vdmv for a .VIW source,
    ''' .VDMVOV for a .VOV source. For example, sales.viw saved as report.txt is written as
    ''' report.vdmv.
    ''' </summary>
    Private Sub EncryptView(ByVal Pass As String)
        SaveFileDialog1.Filter = c_FilenameFilterView & "All files (*.*)|*.*"
        SaveFileDialog1.InitialDirectory = gCurrentConnection.DefaultViewDirectory
        SaveFileDialog1.FileName = Path.ChangeExtension(gCurrentOpenView, ".vdmv")

        Dim result As DialogResult = SaveFileDialog1.ShowDialog()
        ' Cancel leaves the edited flag, the title and the save count unchanged.
        If result = Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        Else
            ' Only .VIW and .VOV sources are encrypted. Any other extension writes no file and
            ' ends here.
            If Path.GetExtension(gCurrentOpenView).ToUpper = ".VIW" Then
                Dim encryptor As New FileEncrypt
                Dim key As Byte()
                Dim iv As Byte()
                ' FileEncrypt derives both the key and the IV from the pass phrase alone.
                key = encryptor.CreateKey(Pass)
                iv = encryptor.CreateIV(Pass)
                encryptor.Encrypt(gCurrentOpenView, Path.ChangeExtension(SaveFileDialog1.FileName, ".vdmv"), key, iv)
            ElseIf Path.GetExtension(gCurrentOpenView).ToUpper = ".VOV" Then
                Dim encryptor As New FileEncrypt
                Dim key As Byte()
                Dim iv As Byte()
                key = encryptor.CreateKey(Pass)
                iv = encryptor.CreateIV(Pass)
                encryptor.Encrypt(gCurrentOpenView, Path.ChangeExtension(SaveFileDialog1.FileName, ".VDMVOV"), key, iv)
            Else
                XtraMessageBox.Show("Only view files can be encrypted.")
                Exit Sub
            End If
        End If

        ' Reached only after a file is written: the view counts as saved, the title is refreshed
        ' from the source path, and the license usage save count goes up by one.
        gCurrentViewEditted = False
        Me.Text = GetFormText(gCurrentOpenView)
        gCurrentLicenseUsage.ViewsSaved += 1
    End Sub


    ''' <summary>
    ''' Rebuilds the current VoV by reopening every view in its job list. The job names are copied
    ''' out before the job list and column order are cleared, since the loops below refill them.
    ''' </summary>
    Private Sub BtnRebuildVoV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRebuildVoV.Click
        Try
            ' AL option: each view is reopened and passed to CreateVoV with no check on whether it
            ' opened, and the rebuild always goes on to redraw and save.
            If gCurrentVoV.VoVSettings.VoVOption = "AL" Then
                Dim j As Integer

                BeingSaved = False
                Dim al_VoVs As New List(Of String)
                For j = 0 To gCurrentVoV.VoVJobs.Count - 1
                    al_VoVs.Add(gCurrentVoV.VoVJobs(j).ViewName)
                Next

                gCurrentVoV.VoVJobs.Clear()
                gCurrentVoV.VoVColumnOrder.Clear()

                MyAL = New ArrayList
                Dim i As Integer

                For i = 0 To al_VoVs.Count - 1
                    Dim i2 As Integer = MyAL.Add(al_VoVs(i))

                    Dim c As ViewInfo = ReturnViewInfo(al_VoVs(i), False, False, Nothing)

                    CreateVoV(c)
                Next

                gSkipVoVChanges = True

            Else
                ' Other options: the names, summary types and original job objects are kept so the
                ' old job list can be restored if any view fails to reopen.
                BeingSaved = False

                Dim al_VoVs As New List(Of String)
                Dim al_VoVSummaryType As New List(Of String)
                Dim al_VoVJobs As New List(Of ViewInfo)
                Dim b As ViewInfo
                Dim j As Integer
                For j = 0 To gCurrentVoV.VoVJobs.Count - 1
                    al_VoVs.Add(gCurrentVoV.VoVJobs(j).ViewName)
                    al_VoVSummaryType.Add(gCurrentVoV.VoVJobs(j).VoVSummaryType)
                    al_VoVJobs.Add(gCurrentVoV.VoVJobs(j))
                Next
                gCurrentVoV.VoVJobs.Clear()
                gCurrentVoV.VoVColumnOrder.Clear()
                MyAL = New ArrayList
                Dim i As Integer
                For i = 0 To al_VoVs.Count - 1
                    ' The summary type decides how the job is reopened; a type other than VOV,
                    ' CROSSTAB or CHART is dropped from the rebuilt list but still counts as
                    ' success.
                    Select Case al_VoVSummaryType(i)
                        Case "VOV"
                            BeingSaved = False
                            ' Sets the VoV-level option to OL, a different property from the
                            ' VoVSettings.VoVOption tested above, before each reopen.
                            gCurrentVoV.VoVOption = "OL"
                            Dim i2 As Integer = MyAL.Add(al_VoVs(i))
                            b = ReturnViewInfo(al_VoVs(i), False, False, Nothing)
                            ' A view that fails to open stops the loop and leaves gSkipVoVChanges
                            ' False. The earlier job list is put back after the loop and the panel
                            ' is not rebuilt.
                            If b.ViewOpenend = False Then
                                gSkipVoVChanges = False
                                Exit For
                            Else
                                b.VoVSummaryType = "VOV"
                                b.ViewName = al_VoVs(i)
                                gCurrentVoV.VoVJobs.Add(b)
                            End If
                        Case "CROSSTAB"
                            BeingSaved = False
                            gCurrentVoV.VoVOption = "OL"
                            Dim i2 As Integer = MyAL.Add(al_VoVs(i))
                            ' A crosstab's layout is read from the .vdmct file beside the view,
                            ' while the job keeps the original view name.
                            Dim oCrossTab As ViewInfo = ReturnViewInfo(Path.ChangeExtension(al_VoVs(i), ".vdmct"), False, False, Nothing)
                            If oCrossTab.ViewOpenend = False Then
                                gSkipVoVChanges = False
                                Exit For
                            Else
                                oCrossTab.VoVSummaryType = "CROSSTAB"
                                oCrossTab.ViewName = al_VoVs(i)
                                gCurrentVoV.VoVJobs.Add(oCrossTab)
                            End If
                        Case "CHART"
                            BeingSaved = False
                            gCurrentVoV.VoVOption = "OL"
                            Dim i2 As Integer = MyAL.Add(al_VoVs(i))
                            Dim c As ViewInfo = ReturnViewInfo(al_VoVs(i), False, False, Nothing)
                            If c.ViewOpenend = False Then
                                gSkipVoVChanges = False
                                Exit For
                            Else
                                c.VoVSummaryType = "CHART"
                                c.ViewName = al_VoVs(i)
                                gCurrentVoV.VoVJobs.Add(c)
                            End If
                    End Select
                    ' Marks success after each job; with an empty job list the loop never runs and
                    ' the flag keeps whatever value it had before.
                    gSkipVoVChanges = True
                Next
                ' On failure the kept job objects replace any partly rebuilt list, in their old
                ' order.
                If gSkipVoVChanges = False Then
                    gCurrentVoV.VoVJobs.Clear()
                    For Each oJob As ViewInfo In al_VoVJobs
                        gCurrentVoV.VoVJobs.Add(oJob)
                    Next
                End If
            End If
            If gSkipVoVChanges = True Then
                RefreshVoV()
                ' Removes every PanelControl from PanelVoVs except gPnlVoV. Removing items from
                ' the collection while it is being enumerated can pass over some of them, so the
                ' scan runs six times to catch those.
                For k = 0 To 5
                    For Each c As Control In Me.PanelVoVs.Controls
                        If TypeOf c Is PanelControl And c.Name <> "gPnlVoV" Then
                            Me.PanelVoVs.Controls.Remove(c)
                            c.Dispose()
                        End If
                    Next
                Next
                Me.PanelVoVs.Invalidate()
                ' With the old panels gone, the tab is recreated from the rebuilt jobs and the VoV
                ' is saved.
                CreateVoVTab()
                SaveVoV()
                Dim res As DialogResult = XtraMessageBox.Show("Current VoV saved.", "VDM")

            Else
                ' On failure nothing is saved, and the existing tabs are shown again from the
                ' restored job list.
                XtraMessageBox.Show("View not saved.  VoV not created.", "VDM")
                DisplayVoVTabs()
            End If

        Catch ex As Exception
            XtraMessageBox.Show("VDMMAIN BtnRebuildVoV_Click Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the check box state into the current view's INORDER flag on every change.
    ''' </summary>
    Private Sub chkINORDER_CheckedChanged(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkINORDER.CheckedChanged

        If Me.chkINORDER.Checked = True Then
            gCurrentCView.View.INORDER = True
        Else
            gCurrentCView.View.INORDER = False
        End If

    End Sub

End Class
End Namespace
