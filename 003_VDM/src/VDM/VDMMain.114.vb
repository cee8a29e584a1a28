' Ribbon command handlers for the main form: renaming and re-describing command tables, deleting a
' connection profile, loading a multi-connection selection, importing command table files, and
' starting a new scheduler job. Command tables live as one file per table in a per-connection
' folder under the command tables directory, named from the selected tree node, and every handler
' that changes them rebuilds the table tree through PopulateTables afterwards. Option Compare Text
' makes every string comparison here case-insensitive, including the record tags and the dialog
' responses.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
#Disable Warning
    ''' <summary>
    ''' Shows the dialog and, on valid non-cancelled input, renames the selected table's file to the
    ''' new name. Invalid input changes the prompt and calls itself again, so the user is asked
    ''' until they cancel, clear the input or enter a valid name. Empty input ends the loop silently
    ''' before the pattern is tested.
    ''' </summary>
    Private Sub EditCommandTableDescription(ByVal InputBox As VDMInputBox)
        Dim result As DialogResult = InputBox.ShowDialog()
        If InputBox.InputValue <> "" Then
            If Not InputBox.Canceled Then
                ' The character class admits letters, digits, spaces and the listed punctuation
                ' only, so backslash, slash, colon, asterisk, question mark, double quote and pipe
                ' make the whole name fail.
                Dim Reg As New System.Text.RegularExpressions.Regex("^[a-zA-Z0-9\-\!\@\#\$\%\^\&\(\)_\+\=\{\[ \]\}\;\'\,\<\.\>\^\`\~\-\ ]*$")
                If Reg.IsMatch(InputBox.InputValue) Then
                    Try
                        ' Any rename failure, such as a target that already exists, is swallowed,
                        ' and the tree is still refreshed below.
                        Rename(_appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\" & ActiveNode.GetValue(0) & ".xml", _appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\" & InputBox.InputValue & ".xml")
                    Catch ex As Exception
                    End Try
                    ' Refreshing from the parent node is needed because the renamed table is a
                    ' child of it.
                    PopulateTables(_connselectionManager.ReturnConnection(_connselectionManager.SelectedConnection), ActiveNode.ParentNode)
                Else
                    InputBox.InputQuestion = "Valid characters are A - Z, 0 - 9, a - z. Please retype."
                    EditCommandTableDescription(InputBox)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Changes the description that is stored inside the table file, not its file name, by reading
    ''' every record and writing the whole file back with a new CommandName line.
    ''' </summary>
    Private Sub BtnEditCommandTableDescription_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnEditCommandTableDescription.ItemClick
        Try
            Dim vdmi As New VDMInputBox
            vdmi.InputQuestion = "Enter new description for Command Table '" & ActiveNode.GetValue(0) & "':"
            vdmi.InputType = "Letters"
            Dim result As DialogResult = vdmi.ShowDialog()
            If Not vdmi.Canceled Then
                CurrentCommandTable = New CommandTable
                CurrentCommandTable.TableName = ActiveNode.GetValue(0)
                ' The file is read completely before the writer below opens it. A malformed line
                ' throws here into the outer Catch, which leaves the file untouched.
                Dim lines As String() = File.ReadAllLines(_appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\" & CurrentCommandTable.TableName.Replace(".xml", "") & ".xml")
                Dim values = New List(Of CommandValue)
                For j As Integer = 0 To lines.Count - 1
                    ' Each line is split on SystemConstants. Element 1 is the record tag and
                    ' element 2 is its payload. A line without the separator makes tmp(1) throw.
                    Dim tmp = Split(lines(j), SystemConstants)
                    ' Any existing CommandName record falls through every case, so the old
                    ' description is dropped and only the new one is written.
                    Select Case tmp(1)
                        Case "CommandValue"
                            ' A value record holds five CrLf-separated fields in a fixed order:
                            ' name, description, field name, data type and end character. Fewer
                            ' fields throw.
                            Dim cval As String() = Split(tmp(2), CrLf)
                            Dim cm As New CommandValue
                            cm.Name = cval(0)
                            cm.Description = cval(1)
                            cm.FieldName = cval(2)
                            cm.DataType = cval(3)
                            cm.FieldEndCharacter = cval(4)
                            CurrentCommandTable.Values.Add(cm)
                            CurrentCommandTable.LstValues.Items.Add(cm.Name)
                            ' The rich edit is initialised only when the very first line of the
                            ' file is a value record.
                            If j = 0 Then
                                CurrentCommandTable.InitializeRichedit(cm.FieldName)
                            End If
                        Case "CommandText"
                            ' Stored text keeps its line breaks encoded as CrLf so that it fits on
                            ' one file line. They are decoded here and encoded again on write.
                            CurrentCommandTable.TxtCommandText.Text = tmp(2).Replace(CrLf, vbNewLine)
                        Case "CreateCscFile"
                            CurrentCommandTable.ChkReplaceFieldNames.Checked = CType(tmp(2), Boolean)
                            ' Because of Option Compare Text, "false" in any case also enables the
                            ' checkbox.
                            If tmp(2) = "False" Then
                                CurrentCommandTable.ChkReplaceFieldNames.Enabled = True
                            End If
                    End Select
                Next
                ' Opening the StreamWriter truncates the file. The Replace call strips a trailing
                ' extension from the node text so the path ends in exactly one ".xml".
                Dim ctf = New StreamWriter(_appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\" & CurrentCommandTable.TableName.Replace(".xml", "") & ".xml")
                For Each f As CommandValue In CurrentCommandTable.Values
                    ctf.Write("<CommandValue>" + f.Name + CrLf + f.Description + CrLf + f.FieldName + CrLf + f.DataType + CrLf + f.FieldEndCharacter + vbNewLine)
                Next
                ' Records are written as values first, then the flag, the new description and the
                ' text, one line per tag.
                ctf.Write("<CreateCscFile>" & CurrentCommandTable.ChkReplaceFieldNames.Checked & vbNewLine)
                ctf.Write("<CommandName>" & vdmi.InputValue & vbNewLine)
                ctf.Write("<CommandText>" + CurrentCommandTable.TxtCommandText.Text.Replace(vbNewLine, CrLf) + vbNewLine)
                ctf.Close()
                PopulateTables(_connselectionManager.ReturnConnection(_connselectionManager.SelectedConnection), ActiveNode.ParentNode)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the connection's profile file and its tree node only on an explicit Yes. No or
    ''' closing the dialog leaves both in place.
    ''' </summary>
    Private Sub BtnDeleteDatabase_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteDatabase.ItemClick
        Dim VDMYesNo As New VDMYesNoCancel
        VDMYesNo.LabelControl1.Text = "Are you sure you want to DELETE the Connection '" & ActiveNode.GetValue(0) & "'?"
        VDMYesNo.YesNoType = "YesNo"
        VDMYesNo.btnYes.Text = "&Yes"
        VDMYesNo.btnNo.Text = "&No"
        Dim result As DialogResult = VDMYesNo.ShowDialog()
        Select Case VDMYesNo.Response
            Case "&Yes"
                ' No separator is inserted, so ProfilesDirectory must already end with one.
                File.Delete(_appSettings.ProfilesDirectory & "" & ActiveNode.GetValue(0) & ".xml")
                tvFiles.Nodes.Remove(ActiveNode)
        End Select
    End Sub
    ''' <summary>
    ''' Switches the form into multi-database mode with the connections chosen in the dialog.
    ''' Nothing changes unless the dialog reports Loaded.
    ''' </summary>
    Private Sub BtnLoadSelection_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnLoadSelection.ItemClick
        Dim loadSelectionForm = New LoadSelection
        loadSelectionForm.Connections = _connselectionManager.LoadSelected
        loadSelectionForm.ShowDialog()
        If loadSelectionForm.Loaded Then
            _connselectionManager.LoadSelected = loadSelectionForm.Connections
            _connselectionManager.LoadSelection = True
            FilterToSelectedConnection = False
            _connselectionManager.DeepSeeEngaged = False
            lstReportFields.Visible = True
            nbiLinking.Enabled = True
            nbiFSGS.Enabled = True
            SplitContainerDeepSee.Visible = False
            TLMDXFields.Visible = False
            _appSettings.MultipleDatabase = True
            lblConnected.Visibility = BarItemVisibility.Never
            lblConnecting.Visibility = BarItemVisibility.Never
            lblDisconnected.Visibility = BarItemVisibility.Never
            ' The manager and all three trees are cleared before PrepareToPopulateTablesAndFields,
            ' so the rebuild starts from empty state rather than merging with the previous
            ' connection.
            _connselectionManager.Clear()
            tvFiles.Nodes.Clear()
            tvAdvQueryFiles.Nodes.Clear()
            tvAdvQueryFields.Nodes.Clear()
            PrepareToPopulateTablesAndFields()
            rcMain.SelectedPage = homeRibbonPage
            RibbonPageGroupTablesAndFields.Visible = False
            Text = GetFormText(_scphases.ReturnView.ViewName)
            _connselectionManager.DeepSeeEngaged = False
            TLMDXFields.Nodes.Clear()
            LoadCommandTableLookups()
        End If
    End Sub
    ''' <summary>
    ''' Copies the chosen files into the selected connection's command table folder. The folder is
    ''' created on demand, existing files of the same name are overwritten, and every copy is forced
    ''' to an ".xml" extension.
    ''' </summary>
    Private Sub BtnImportCommandTable_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnImportCommandTable.ItemClick
        Try
            OpenFileDialogAS.Multiselect = True
            OpenFileDialogAS.Filter = CommandTableFileFilter & "|*.xml"
            OpenFileDialogAS.InitialDirectory = _appSettings.CommandTablesDirectory
            OpenFileDialogAS.FileName = ""
            OpenFileDialogAS.ShowDialog()
            ' Both branches perform the same copy per file. If the dialog is cancelled, FileNames
            ' is empty, nothing is copied, and only the refresh below runs.
            If OpenFileDialogAS.FileNames.Count > 1 Then
                For Each fileName As String In OpenFileDialogAS.FileNames
                    If fileName <> "" Then
                        If Not Directory.Exists(_appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\") Then
                            Directory.CreateDirectory(_appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\")
                        End If
                        File.Copy(fileName, _appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\" & Path.GetFileNameWithoutExtension(fileName) & ".xml", True)
                    End If
                Next
            Else
                For Each fileName As String In OpenFileDialogAS.FileNames
                    If fileName <> "" Then
                        If Not Directory.Exists(_appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\") Then Directory.CreateDirectory(_appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\")
                        File.Copy(fileName, _appSettings.CommandTablesDirectory & SystemConstants & _connselectionManager.SelectedConnection & "\" & Path.GetFileNameWithoutExtension(fileName) & ".xml", True)
                    End If
                Next
            End If
            ' A failure partway through keeps the files already copied. Here the refresh uses the
            ' active node itself, not its parent.
            PopulateTables(_connselectionManager.ReturnConnection(_connselectionManager.SelectedConnection), ActiveNode)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Every character key press flags the notes as modified, even if the text ends up unchanged.
    ''' </summary>
    Private Sub TxtNotes_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtNotes.KeyPress
        SetNotesModified()
    End Sub
    Private Sub SchedulerControl1_PopupMenuShowing(ByVal sender As Object, ByVal e As DevExpress.XtraScheduler.PopupMenuShowingEventArgs)
    End Sub
    ''' <summary>
    ''' Replaces the current scheduler job with an empty one and clears the lists, property grids
    ''' and form caption. ASJobInstantiated is reset so the next New does not prompt to save.
    ''' </summary>
    Private Sub NewASJob()
        CurrentASJob = New SchedulerJob()
        LstSchedulerViews.Items.Clear()
        LstExecutions.Items.Clear()
        PropertyGridAll.SelectedObject = Nothing
        PropertyGridASJob.SelectedObject = Nothing
        Me.Text = ""
        ASJobInstantiated = False
        ' With the view list just emptied, the execution buttons end up disabled until views are
        ' added.
        If LstSchedulerViews.Items.Count = 0 Then
            BtnAddSchedulerExecution.Enabled = False
            BtnAddSchedulerExecutionWizard.Enabled = False
            BtnCopySchedulerExecution.Enabled = False
            BtnRemoveSchedulerExecution.Enabled = False
            BtnEditExecutionWizard.Enabled = False
            BtnBulkExecutionCreation.Enabled = False
        Else
            BtnAddSchedulerExecution.Enabled = True
            BtnAddSchedulerExecutionWizard.Enabled = True
            BtnCopySchedulerExecution.Enabled = True
            BtnRemoveSchedulerExecution.Enabled = True
            BtnEditExecutionWizard.Enabled = True
            BtnBulkExecutionCreation.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Prompts to save only when a job has been instantiated. Yes saves through SaveASJobAs before
    ''' resetting, No resets without saving, and Cancel or any other response keeps the current job.
    ''' </summary>
    Private Sub BtnNewASJob_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNewASJob.ItemClick
        If ASJobInstantiated Then
            Dim VDMYesNo As New VDMYesNoCancel
            VDMYesNo.LabelControl1.Text = "Do you want to save the current job?"
            VDMYesNo.YesNoType = "YesNoCancel"
            VDMYesNo.ShowDialog()
            Select Case VDMYesNo.Response
                Case "&Yes"
                    SaveASJobAs()
                    NewASJob()
                Case "&No"
                    NewASJob()
                Case "&Cancel"
            End Select
        Else
            NewASJob()
        End If
    End Sub
    ''' <summary>
    ''' Counts every appointment held in the scheduler's data storage, whatever view is currently
    ''' shown.
    ''' </summary>
    Public Function GetTotalAppointments() As Integer
        Return SchedulerDataStorage1.Appointments.Count
    End Function
#Enable Warning
End Class
End Namespace
