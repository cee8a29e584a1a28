' Handles the view editor's sort, group and summary tree lists, the filter value shortcuts, saving
' an encrypted copy of a view file, and rebuilding a view of views. Most editor events change the
' focused tree list node and then call ChangesMade, and the combo and text handlers act only when
' ViewOpening is False, so loading a view does not flag changes. Encrypted saving first makes sure
' CQVFileName names a file on disk, saving it normally where needed. SaveEncrypted then writes an
' encrypted copy of that file, with a key and IV built from the entered company ID. The VoV
' rebuild reloads every job listed in CurrentVoVBuilder and refills VoVJobs and VDMViewArray; on
' success it replaces the sub-panels, and on failure it calls ReOpenVoVProc.
Option Compare Text
Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraPivotGrid
Imports System.Drawing.Printing
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports
Imports DevExpress.XtraBars
Imports System.Linq.Expressions

Partial Public Class VDMMain
  Inherits DevExpress.XtraBars.Ribbon.RibbonForm
  Implements IAdvancedQueryAutocompleteHost

  ''' <summary>
  ''' Paths of the views in the rebuilt VoV, in job order; each rebuild branch starts it as a new
  ''' empty list before refilling it.
  ''' </summary>
  Dim VDMViewArray As New ArrayList
  ''' <summary>
  ''' Reset to False at the start of each rebuild pass and again before each job is loaded.
  ''' </summary>
  Dim VoVChecked As Boolean

  ''' <summary>
  ''' Handles the sort editor's Plus (add), Minus (remove), Up (move left) and Down (move right)
  ''' buttons, always working on the focused row. Any exception is swallowed, including the one
  ''' raised when no row is focused and FocusedNode is Nothing.
  ''' </summary>
  Private Sub BtnAddRemoveSort_ButtonClick(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnAddRemoveSort.ButtonClick
    'Add/Remove sort field
    Try
      Dim ThisEditor As DevExpress.XtraEditors.ButtonEdit = DirectCast(sender, DevExpress.XtraEditors.ButtonEdit)
      Select Case e.Button.Kind
        Case DevExpress.XtraEditors.Controls.ButtonPredefines.Plus 'Add
          Dim NewNode As TreeListNode
          ' BeginUpdate and EndUpdate wrap each change so the tree list repaints once after the
          ' node has reached its final place.
          TLSorting.BeginUpdate()
          Dim NodeToInsertAfter As TreeListNode = Nothing
          ' Using the focused row's parent makes the new row a sibling of the focused row; at top
          ' level the parent stays Nothing and AppendNode adds the row at the root.
          If Not TLSorting.FocusedNode.ParentNode Is Nothing Then 'add to the end of the list
            NodeToInsertAfter = TLSorting.FocusedNode.ParentNode
          Else
          End If
          ' The new row has an empty field, which CustomDrawNodeCell shows as <select field>, and
          ' an ascending direction.
          NewNode = TLSorting.AppendNode(New Object() {"", "ASC"}, NodeToInsertAfter) 'Add the node
          ' AppendNode puts the row at the end of its level, so it is moved right after the
          ' focused row: with focus on index 2, the new row takes index 3 and the rows after it
          ' shift down.
          TLSorting.SetNodeIndex(NewNode, TLSorting.GetNodeIndex(TLSorting.FocusedNode) + 1)
          TLSorting.EndUpdate()
          ChangesMade()
        Case DevExpress.XtraEditors.Controls.ButtonPredefines.Minus 'Remove
          TLSorting.BeginUpdate()
          TLSorting.DeleteNode(TLSorting.FocusedNode)
          TLSorting.EndUpdate()
          ' Removing the last row hands off to ResetTLSort(False) instead of ChangesMade.
          If TLSorting.Nodes.Count = 0 Then
            ResetTLSort(False)
          Else
            ChangesMade()
          End If
        Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up  'Move left
          TLSorting.BeginUpdate()
          ' Moving left re-parents the row to its grandparent, one level up; a second-level row
          ' whose parent sits at the root gets Nothing and moves to the root. A root row has no
          ' parent and does not move.
          If Not TLSorting.FocusedNode.ParentNode Is Nothing Then
            TLSorting.MoveNode(TLSorting.FocusedNode, TLSorting.FocusedNode.ParentNode.ParentNode)
          End If
          TLSorting.EndUpdate()
        Case DevExpress.XtraEditors.Controls.ButtonPredefines.Down  'Move right
          TLSorting.BeginUpdate()
          Dim PreviousNode As TreeListNode = TLSorting.FocusedNode.PrevNode
          ' Makes the focused row a child of the row just before it, one level deeper; the first
          ' row of its level has none and stays where it is.
          If PreviousNode IsNot Nothing Then TLSorting.MoveNode(TLSorting.FocusedNode, PreviousNode)
          TLSorting.EndUpdate()
      End Select

    Catch ex As Exception

    End Try

  End Sub

  'Show the prompt <select field> in the TL sort grid
  Private Sub TLSorting_CustomDrawNodeCell(ByVal sender As Object, ByVal e As DevExpress.XtraTreeList.CustomDrawNodeCellEventArgs) Handles TLSorting.CustomDrawNodeCell
    ' Only the drawn text changes and the node value stays empty. Option Compare Text makes both
    ' the caption test and the empty test case-insensitive.
    If e.Column.Caption = "Sort Field" And e.CellText = "" Then e.CellText = "<select field>"
  End Sub

  'Group field
  Private Sub CmbGroup_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbGroup.SelectedValueChanged
    ' Moving the focused column to the other column and back ends the in-place edit, so the chosen
    ' group field is written to the node before ChangesMade runs. RestoreSummaryGridLayout is
    ' cleared because the grouping changed.
    If ViewOpening = False Then
      TLGrouping.BeginSelection()
      TLGrouping.FocusedColumn = TLGrouping.Columns.Item(1)
      TLGrouping.FocusedColumn = TLGrouping.Columns.Item(0)
      TLGrouping.EndSelection()
      ChangesMade()
      RestoreSummaryGridLayout = False
    End If
  End Sub

  ''' <summary>
  ''' Same as the group field handler, but this editor sits in column 1, so focus goes to column 0
  ''' first and then back.
  ''' </summary>
  Private Sub CmbGroupOption_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbGroupOption.SelectedValueChanged
    If ViewOpening = False Then
      TLGrouping.BeginSelection()
      TLGrouping.FocusedColumn = TLGrouping.Columns.Item(0)
      TLGrouping.FocusedColumn = TLGrouping.Columns.Item(1)
      TLGrouping.EndSelection()
      ChangesMade()
      RestoreSummaryGridLayout = False
    End If
  End Sub

  'Summary
  Private Sub CmbSummaryField_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmbSummaryField.SelectedValueChanged
    ' Summary field editor in column 0: flipping focus to column 1 and back commits the value. The
    ' summary layout flag is cleared like the grouping handlers.
    If ViewOpening = False Then
      TLSummary.BeginSelection()
      TLSummary.FocusedColumn = TLSummary.Columns.Item(1)
      TLSummary.FocusedColumn = TLSummary.Columns.Item(0)
      TLSummary.EndSelection()
      ChangesMade()
      RestoreSummaryGridLayout = False
    End If
  End Sub

  ''' <summary>
  ''' Function editor in column 1, so the flip goes through column 0 before returning.
  ''' </summary>
  Private Sub CmbFunction_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmbFunction.SelectedValueChanged
    If ViewOpening = False Then
      TLSummary.BeginSelection()
      TLSummary.FocusedColumn = TLSummary.Columns.Item(0)
      TLSummary.FocusedColumn = TLSummary.Columns.Item(1)
      TLSummary.EndSelection()
      ChangesMade()
      RestoreSummaryGridLayout = False
    End If
  End Sub

  'Sorting
  Private Sub CmbSortFields_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSortFields.SelectedValueChanged
    ' Sort field editor in column 0. Unlike the group and summary handlers, sort changes leave
    ' RestoreSummaryGridLayout alone.
    If ViewOpening = False Then
      TLSorting.BeginSelection()
      TLSorting.FocusedColumn = TLSorting.Columns.Item(1)
      TLSorting.FocusedColumn = TLSorting.Columns.Item(0)
      TLSorting.EndSelection()
      ChangesMade()
    End If
  End Sub

  ''' <summary>
  ''' Sort direction editor in column 1, committed by the same focus flip.
  ''' </summary>
  Private Sub CmbSortTypes_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSortTypes.SelectedValueChanged
    If ViewOpening = False Then
      TLSorting.BeginSelection()
      TLSorting.FocusedColumn = TLSorting.Columns.Item(0)
      TLSorting.FocusedColumn = TLSorting.Columns.Item(1)
      TLSorting.EndSelection()
      ChangesMade()
    End If
  End Sub

  ''' <summary>
  ''' The returned-name text boxes have no tree list cell to commit, so they only clear the layout
  ''' flag and flag the change.
  ''' </summary>
  Private Sub TxtReturnedNameSummary_EditValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtReturnedNameSummary.EditValueChanged
    If ViewOpening = False Then
      RestoreSummaryGridLayout = False
      ChangesMade()
    End If
  End Sub

  Private Sub TxtReturnedNameGroup_EditValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtReturnedNameGroup.EditValueChanged
    If ViewOpening = False Then
      RestoreSummaryGridLayout = False
      ChangesMade()
    End If
  End Sub


  ''' <summary>
  ''' Copies the check state into RunInfo.View.ReplaceNumericNulls; ChangesMade is not called here.
  ''' </summary>
  Private Sub ChkReplaceNumericNulls_CheckedChanged(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkReplaceNumericNulls.CheckedChanged
    If chkReplaceNumericNulls.Checked Then
      RunInfo.View.ReplaceNumericNulls = True
    Else
      RunInfo.View.ReplaceNumericNulls = False
    End If
  End Sub

  Private Sub BtnNoSQL_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)
    NoSQL.Show()
  End Sub

  'Show the edit value list item
  Private Sub BtnCreateEditValueList_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCreateEditValueList.ItemClick
    ' The filter row keeps its field in column 0 as table.field or schema.table.field, and its
    ' value in column 2, which seeds the list dialog.
    Dim frm As New CustomList
    frm.ListValue = CStr(TLFilter.FocusedNode.GetValue(TLFilter.Columns(2))) 'Set the focused value
    Dim TableDotField As String = CStr(TLFilter.FocusedNode.GetValue(TLFilter.Columns(0)))
    Dim TableName As String = ""
    Dim FieldName As String = ""
    'Get the data type of the field if it is stored in the view.
    'If a table has been added without a MEMO, return the datatype of the field. 
    If TableDotField = "" Then
      TableDotField = "<select field>"
    Else
      Dim TableDot = Split(TableDotField, ".")

      'Get the table and field
      Select Case TableDot.Count
        Case 2
          TableName = TableDot(0)
          FieldName = TableDot(1)
        Case 3
          TableName = TableDot(0) & "." & TableDot(1)
          FieldName = TableDot(2)
      End Select

    End If

    ' When the field is not found, data type index 0 is passed to the dialog; otherwise the
    ' field's DataTypeIndex is passed.
    If GlobalVars.ReturnVDMField(ReturnVDMTable(RunInfo.View, TableName), FieldName) Is Nothing Then
      frm.FieldDataType = 0
    Else
      frm.FieldDataType = CInt(GlobalVars.ReturnVDMField(ReturnVDMTable(RunInfo.View, TableName), FieldName).DataTypeIndex)
    End If

    frm.ShowDialog()
    ' A non-empty result is wrapped in parentheses, for example 1,2,3 becomes (1,2,3); an empty
    ' result clears the value cell.
    If Not frm.ListValue = "" Then
      TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "(" & frm.ListValue & ")")

    Else
      TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "")
    End If
    ' The same focus flip as the combo handlers commits the new cell value, and
    ' SetAndCreateStatement runs only after the cell holds it.
    TLFilter.FocusedColumn = TLFilter.Columns(0)
    TLFilter.FocusedColumn = TLFilter.Columns(2)
    frm.Dispose()
    SetAndCreateStatement()
  End Sub

  Private Sub TvFiles_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvFiles.MouseClick
    Try
      ' CalcHitInfo tests the click point in the tree list's own coordinates, which is what
      ' MouseEventArgs gives.
      Dim info As TreeListHitInfo = tvFiles.CalcHitInfo(New Point(e.X, e.Y))
      ' A click on empty space clears the selection but keeps the list's scroll position.
      If info.HitInfoType = HitInfoType.Empty OrElse info.HitInfoType = HitInfoType.None OrElse info.HitInfoType = HitInfoType.BehindColumn Then
        tvFiles.BeginUpdate() 'Start update
        Dim TopVisibleIndex As Integer = tvFiles.TopVisibleNodeIndex

        tvFiles.FocusedNode = Nothing
        tvFiles.TopVisibleNodeIndex = TopVisibleIndex
        tvFiles.EndUpdate()
      End If
    Catch ex As Exception

    End Try
  End Sub


  Private Sub TvFiles_PopupMenuShowing(ByVal sender As Object, ByVal e As DevExpress.XtraTreeList.PopupMenuShowingEventArgs) Handles tvFiles.PopupMenuShowing
    Try
      ' Suppresses the tree list's built-in context menu for every right-click on the file list.
      e.Allow = False
    Catch ex As Exception

    End Try
  End Sub

  Private Sub BtnAtTodayXYearsOut_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtTodayXYearsOut.ItemClick
    Try
      ' Writes the placeholder token as literal text into the focused filter row's value column,
      ' then returns focus to the filter list. Without a focused row the exception is ignored and
      ' nothing changes.
      TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@TodayXYearsOut")
      TLFilter.Focus()
    Catch ex As Exception

    End Try
  End Sub

  Private Sub BtnAtTodayXMonthsAgo_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtTodayXMonthsAgo.ItemClick
    Try
      TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@TodayXMonthsAgo")
      TLFilter.Focus()
    Catch ex As Exception

    End Try
  End Sub

  Private Sub BtnAtTodayXMonthsOut_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtTodayXMonthsOut.ItemClick
    Try
      TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@TodayXMonthsOut")
      TLFilter.Focus()
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Builds an encrypted copy of the current view file for a given company ID. Every path below
  ''' makes sure CQVFileName names a file on disk before SaveEncrypted runs, because SaveEncrypted
  ''' encrypts that file rather than the view in memory.
  ''' </summary>
  Private Sub BtnSaveEncrypted_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSaveEncrypted.ItemClick
    Try

      ' When CheckVersion returns True the user is told to re-save first, and nothing is prompted
      ' or written.
      If CheckVersion() Then
        XtraMessageBox.Show("Encrypting a view requires that the view is saved in v7.1.0.0 or higher.  Please save the view and try again.")
        Exit Sub
      End If


      ' Files that already carry an encrypted extension, .vdme or .vdmve in any letter case, are
      ' refused.
      If Path.GetExtension(CQVFileName).ToUpper = ".VDME" Or Path.GetExtension(CQVFileName).ToUpper = ".VDMVE" Then
        XtraMessageBox.Show("View already encrypted.")
        Exit Sub
      End If


      Dim frm As New VDMInputBox
      frm.InputQuestion = "Please enter the Company ID allowed to access the encrypted view. Your Company ID is " & VDMSettings.CompanyID & ":"
      frm.InputType = "Company ID"
      frm.ShowDialog()

      'Get the CompanyID that the user entered:
      If Not frm.InputValue = "" Then

        Dim CompanyToOpen As String = frm.InputValue


        'Prompt for save if changes were made:
        If ViewChangesMade Then
          ' Yes saves the edits first, No encrypts the file as last saved so unsaved edits are
          ' left out, and Cancel does nothing.
          Select Case ShowSaveChangesPrompt(False)
            Case Windows.Forms.DialogResult.Cancel
            Case Windows.Forms.DialogResult.Yes

              ' Runs the normal save command; SaveFileDialogCanceled reports whether the user
              ' backed out of its dialog.
              iSave.PerformClick()

              'If they cancel out of the save dialog, don't encrypt the view
              If SaveFileDialogCanceled Then Exit Sub
              SaveFileDialogCanceled = False


              If Not CQVFileName = "" Then
                ' A backup of the saved file is made before it is saved again and encrypted.
                CreateViewBackup(CQVFileName)
                'Saves the current view normally then encrypts the current view. 
                If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then

                  RunInfo.View.ViewName = CQVFileName
                  CustomView.SaveCustomQuery(RunInfo.View, False)
                  SaveEncrypted(CompanyToOpen)

                ElseIf Path.GetExtension(LastCQVFileName).ToUpper = ".VDMV" Then
                  RunInfo.VoV.ViewName = CQVFileName
                  CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
                  SaveEncrypted(CompanyToOpen)
                End If


              Else

                ' Without a file name the user picks a plain view name first. The old name is kept
                ' in LastCQVFileName, and CQVFileName takes the dialog's name even before the
                ' result is checked.
                SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
                SaveFileDialog1.FileName = GlobalVars.CQVFileName
                Dim result As DialogResult = SaveFileDialog1.ShowDialog
                CQVFileName = SaveFileDialog1.FileName
                ' Cancelling here sets the flag and skips encryption; the flag is what the Yes
                ' path checks after iSave.
                If result = Windows.Forms.DialogResult.Cancel Then
                  SaveFileDialogCanceled = True

                Else

                  'Saves the current view normally then encrypts the current view. 
                  If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                    RunInfo.View.ViewName = CQVFileName
                    CustomView.SaveCustomQuery(RunInfo.View, False)
                    SaveEncrypted(CompanyToOpen)

                  ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                    RunInfo.VoV.ViewName = CQVFileName
                    CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
                    SaveEncrypted(CompanyToOpen)
                  End If
                End If
              End If

            Case Windows.Forms.DialogResult.No
              SaveFileDialogCanceled = False


              If Not CQVFileName = "" Then
                SaveEncrypted(CompanyToOpen)
              Else

                SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
                SaveFileDialog1.FileName = GlobalVars.CQVFileName
                Dim result As DialogResult = SaveFileDialog1.ShowDialog
                CQVFileName = SaveFileDialog1.FileName
                If result = Windows.Forms.DialogResult.Cancel Then
                  SaveFileDialogCanceled = True
                Else
                  SaveEncrypted(CompanyToOpen)
                End If
              End If

            Case Else
          End Select


        Else
          ' With no unsaved changes an existing file is encrypted as is, while a newly chosen name
          ' is saved normally before encryption.
          SaveFileDialogCanceled = False

          If Not CQVFileName = "" Then
            SaveEncrypted(CompanyToOpen)
          Else

            SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
            SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
            GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
            SaveFileDialog1.FileName = GlobalVars.CQVFileName
            Dim result As DialogResult = SaveFileDialog1.ShowDialog
            CQVFileName = SaveFileDialog1.FileName
            If result = Windows.Forms.DialogResult.Cancel Then
              SaveFileDialogCanceled = True

            Else
              If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                RunInfo.View.ViewName = CQVFileName
                CustomView.SaveCustomQuery(RunInfo.View, False)
              ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                RunInfo.VoV.ViewName = CQVFileName
                CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
              End If
              SaveEncrypted(CompanyToOpen)
            End If
          End If
        End If


      End If

    Catch ex As Exception
      ' Errors are logged with code 3155 against the current connection and shown to the user.
      WriteLog(GlobalVars.ProcessID, RunInfo.View.ViewName, "Error encrypting view. " & ex.Message, False, "", "Error", 3155, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
      XtraMessageBox.Show("Error encrypting view. " & ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' Asks where to write the encrypted copy and suggests the current path with a .vdme extension.
  ''' The source file's extension chooses the output extension, .vdme for .vdm and .vdmve for .vdmv,
  ''' and ChangeExtension forces it on whatever name is typed: Report.txt becomes Report.vdme.
  ''' </summary>
  Private Sub SaveEncrypted(ByVal CompanyToOpen As String)

    SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdme; *.vdmve)|*.vdme; *.vdmve"
    SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory


    'look for a filename with .vdme extension
    SaveFileDialog1.FileName = Path.ChangeExtension(CQVFileName, ".vdme")


    Dim result As DialogResult = SaveFileDialog1.ShowDialog

    ' Cancelling leaves the change flag, window title and usage count untouched.
    If result = Windows.Forms.DialogResult.Cancel Then
      Exit Sub
    End If

    If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
      Dim objEncrypt As New FileEncrypt
      ' Key and IV both come from the company ID, so the same ID yields the same pair for every
      ' file.
      Dim baseKey As Byte() = objEncrypt.CreateKey(CompanyToOpen)
      Dim baseIV As Byte() = objEncrypt.CreateIV(CompanyToOpen)
      objEncrypt.Encrypt(CQVFileName, Path.ChangeExtension(SaveFileDialog1.FileName, ".vdme"), baseKey, baseIV)
    ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
      Dim objEncrypt As New FileEncrypt
      Dim baseKey As Byte() = objEncrypt.CreateKey(CompanyToOpen)
      Dim baseIV As Byte() = objEncrypt.CreateIV(CompanyToOpen)
      objEncrypt.Encrypt(GlobalVars.CQVFileName, Path.ChangeExtension(SaveFileDialog1.FileName, ".vdmve"), baseKey, baseIV)
    Else
      ' Any other source extension is refused and no state is changed.
      XtraMessageBox.Show("Only view files can be encrypted.")
      Exit Sub
    End If
    ' Only a completed encryption clears the change flag, refreshes the window title and counts a
    ' saved view.
    GlobalVars.ViewChangesMade = False
    Me.Text = GetFormText(CQVFileName)
    GlobalVars.Usage.ViewsSaved += 1
  End Sub

  ''' <summary>
  ''' Reloads every job of the current VoV from disk. A failed load or an exception sends the user
  ''' back through ReOpenVoVProc.
  ''' </summary>
  Private Sub BtnRebuildVoV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRebuildVoV.Click
    Try
      Dim i, RowIndex As Integer

      ' SingleSummary reloads each view only to pass it to GetGroupsAndSumColumns and does not add
      ' it back to VoVJobs here. VoVRebuilt is set True without checking whether each load opened.
      If GlobalVars.CurrentVoVBuilder.VoVSettings.VoVOption = "SingleSummary" Then
        Dim VoVJobs As New List(Of String)
        VoVChecked = False

        ' The job names are copied out first because the job list is cleared before the reload.
        For i = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Count - 1
          VoVJobs.Add(GlobalVars.CurrentVoVBuilder.VoVJobs.Item(i).ViewName)
        Next

        GlobalVars.CurrentVoVBuilder.VoVJobs.Clear()
        GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Clear()

        VDMViewArray = New ArrayList

        'Add the view to viewarray
        For RowIndex = 0 To VoVJobs.Count - 1
          VDMViewArray.Add(VoVJobs.Item(RowIndex))
          ' Open the Custom Query for the current row
          Dim thisView As ViewInfo = CustomView.LoadView(VoVJobs.Item(RowIndex), False, False, Nothing)
          GetGroupsAndSumColumns(thisView)
        Next

        GlobalVars.VoVRebuilt = True

      Else
        Dim VoVJobs As New List(Of String)
        Dim VoVSummaryType As New List(Of String)
        VoVChecked = False

        ' Names and summary types go into parallel lists, so index RowIndex refers to the same job
        ' in both.
        For i = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Count - 1
          VoVJobs.Add(GlobalVars.CurrentVoVBuilder.VoVJobs.Item(i).ViewName)
          VoVSummaryType.Add(GlobalVars.CurrentVoVBuilder.VoVJobs.Item(i).VoVSummaryType)
        Next

        GlobalVars.CurrentVoVBuilder.VoVJobs.Clear()
        GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Clear()

        VDMViewArray = New ArrayList

        For RowIndex = 0 To VoVJobs.Count - 1


          ' Every recognised summary type switches VoVOption to BuildDataSet and stores the
          ' reloaded view with its type and original path. Option Compare Text makes these case
          ' tests case-insensitive.
          Select Case VoVSummaryType.Item(RowIndex)
            Case "DetailsAndSummary"

              VoVChecked = False
              GlobalVars.CurrentVoVBuilder.VoVOption = "BuildDataSet"

              'Add the file's full path to the array
              VDMViewArray.Add(VoVJobs.Item(RowIndex))

              ' Open the Custom Query for the current row
              Dim thisView As ViewInfo
              'If the file cannot open return false and let the user do something.
              thisView = CustomView.LoadView(VoVJobs.Item(RowIndex), False, False, Nothing)
              ' A job that fails to open marks the rebuild as failed and Exit For stops the loop.
              ' VoVJobs then holds only the jobs loaded before it.
              If thisView.ViewOpenend = False Then
                GlobalVars.VoVRebuilt = False
                Exit For
              End If

              thisView.VoVSummaryType = "DetailsAndSummary"
              thisView.ViewName = VoVJobs.Item(RowIndex)
              GlobalVars.CurrentVoVBuilder.VoVJobs.Add(thisView)

            ' Details jobs load the job path with its extension changed to .vdm, while ViewName
            ' keeps the original job path.
            Case "Details"
              VoVChecked = False
              GlobalVars.CurrentVoVBuilder.VoVOption = "BuildDataSet"

              'Add the file's full path to the array
              VDMViewArray.Add(VoVJobs.Item(RowIndex))

              ' Open the Custom Query for the current row

              Dim thisView As ViewInfo = CustomView.LoadView(Path.ChangeExtension(VoVJobs.Item(RowIndex), ".vdm"), False, False, Nothing)
              'If the file cannot open return false and let the user do something.
              If thisView.ViewOpenend = False Then
                GlobalVars.VoVRebuilt = False
                Exit For
              End If
              thisView.VoVSummaryType = "Details"
              thisView.ViewName = VoVJobs.Item(RowIndex)
              GlobalVars.CurrentVoVBuilder.VoVJobs.Add(thisView)

            Case "Summary"
              VoVChecked = False
              GlobalVars.CurrentVoVBuilder.VoVOption = "BuildDataSet"

              'Add the file's full path to the array
              VDMViewArray.Add(VoVJobs.Item(RowIndex))
              ' Open the Custom Query for the current row
              Dim thisView As ViewInfo = CustomView.LoadView(VoVJobs.Item(RowIndex), False, False, Nothing)
              'If the file cannot open return false and let the user do something.
              If thisView.ViewOpenend = False Then
                GlobalVars.VoVRebuilt = False
                Exit For
              End If
              thisView.VoVSummaryType = "Summary"
              thisView.ViewName = VoVJobs.Item(RowIndex)
              GlobalVars.CurrentVoVBuilder.VoVJobs.Add(thisView)
          End Select
          ' Set after each row, including a summary type that matched no Case. With no jobs the
          ' loop body never runs and VoVRebuilt keeps its previous value.
          GlobalVars.VoVRebuilt = True
        Next
      End If

      If GlobalVars.VoVRebuilt Then

        CheckVoVConditions()

        ' The sweep runs six times; each pass removes and disposes every PanelControl it reaches
        ' whose name is not Panel1.
        For counter As Integer = 0 To 5
          For Each SubPanel As Control In PanelVoVs.Controls
            If TypeOf SubPanel Is DevExpress.XtraEditors.PanelControl And SubPanel.Name <> "Panel1" Then
              PanelVoVs.Controls.Remove(SubPanel)
              SubPanel.Dispose()
            End If
          Next
        Next

        PanelVoVs.Invalidate()

        ' The form is rebuilt from the refreshed VoVJobs only after the old panels are gone.
        PopulateViewOfViewsForm()
        ChangesMade()
        XtraMessageBox.Show("Rebuild VoV was successful", "VoV Rebuild")

      Else
        ' On failure the user is told, and ReOpenVoVProc runs with VoVJobs possibly only partly
        ' refilled.
        XtraMessageBox.Show("Error rebuilding VoV.", "VoV Rebuild")
        ReOpenVoVProc()
      End If
    Catch ex As Exception
      XtraMessageBox.Show("Error rebuilding VoV. " & ex.Message, "VoV Rebuild")
      ReOpenVoVProc()
    End Try
  End Sub

  Private Sub ChkINORDER_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkINORDER.CheckedChanged
    ' Copies the check state into RunInfo.View.INORDER without calling ChangesMade.
    If chkINORDER.Checked Then
      RunInfo.View.INORDER = True
    Else
      RunInfo.View.INORDER = False
    End If
  End Sub

  Private Sub BtnAtWREmail_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtWREmail.ItemClick
    Try
      ' Same placeholder pattern as the date shortcuts: literal token in the value column, focus
      ' back to the filter list, errors ignored.
      TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@WREmail")
      TLFilter.Focus()
    Catch ex As Exception

    End Try
  End Sub

  Private Sub BtnAtWRRole_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtWRRole.ItemClick
    Try
      TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@WRRole")
      TLFilter.Focus()
    Catch ex As Exception

    End Try
  End Sub

End Class
