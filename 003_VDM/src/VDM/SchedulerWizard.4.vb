Option Compare Text

Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

#Region " Private Data Members "
    Private m_pageList As List(Of WizardPageInfo)
    Private mo_viewInfo As ViewInfo
#End Region


#Region " Private Functions & Subs "

    ''' <summary>
    ''' Late binding (sender.Parent) requires the button to share a parent with controls named
    ''' "m_memoListBox" and "m_lookupGrid". Every failure lands in the empty Catch.
    ''' </summary>
    Private Sub m_btnAddSelectedRecords_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            'grab the pointer to the needed objects
            Dim listbox As ListBoxControl = sender.Parent.Controls("m_memoListBox")
            Dim lookupGrid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("m_lookupGrid")
            Dim lookupGridView As DevExpress.XtraGrid.Views.Base.ColumnView = lookupGrid.MainView

            'cleanup some before we kick off
            Dim selectedRows() As Integer = lookupGridView.GetSelectedRows
            ' Focus goes to the row after the first selected one, so repeated clicks walk down the
            ' grid. With nothing selected, index 0 throws and the list is left unchanged.
            Dim FocusedRowHandle As Integer = lookupGridView.GetSelectedRows(0) + 1

            'add all the currently selected values to the list
            For selRowCount As Integer = 0 To selectedRows.Count - 1

                ' Only column 0 is copied. The Object cell value is converted to String
                ' implicitly.
                Dim valData As String = lookupGridView.GetRowCellValue(lookupGridView.GetSelectedRows(selRowCount),
                                                        lookupGridView.Columns(0))
                'if the item already exists do nothing
                If listbox.Items.Contains(valData) Then
                Else
                    'add the selected item to the list
                    Dim entryExists As Integer = listbox.Items.Add(valData)
                End If
            Next

            'clean up after ourselves
            lookupGridView.ClearSelection()
            lookupGridView.FocusedRowHandle = FocusedRowHandle
            lookupGridView.SelectRow(FocusedRowHandle)
            ' This selects the last list entry, which is the new item unless every pick was a
            ' duplicate.
            listbox.SelectedIndex = listbox.Items.Count - 1

        Catch ex As Exception

        End Try
    End Sub
    Private Sub m_btnAddSingleRecord_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            'grab the pointer to the needed objects
            Dim listbox As ListBoxControl = sender.Parent.Controls("m_memoListBox")
            Dim lookupGrid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("m_lookupGrid")
            Dim lookupGridView As DevExpress.XtraGrid.Views.Base.ColumnView = lookupGrid.MainView

            'cleanup some before we kick off
            Dim selectedRows() As Integer = lookupGridView.GetSelectedRows
            ' Same step as the other handler: focus moves to the row below the first selected row.
            Dim FocusedRowHandle As Integer = lookupGridView.GetSelectedRows(0) + 1

            'add all the currently selected values to the list
            For selRowCount As Integer = 0 To selectedRows.Count - 1

                Dim valData As String = lookupGridView.GetRowCellValue(lookupGridView.GetSelectedRows(selRowCount),
                                                        lookupGridView.Columns(0))
                'if the item already exists do nothing
                If listbox.Items.Contains(valData) Then
                Else
                    'add the selected item to the list
                    listbox.Items.Add(valData)
                End If
            Next

            'clean up after ourselves
            lookupGridView.ClearSelection()
            lookupGridView.FocusedRowHandle = FocusedRowHandle
            lookupGridView.SelectRow(FocusedRowHandle)
            listbox.SelectedIndex = listbox.Items.Count - 1

        Catch ex As Exception

        End Try
    End Sub
    Private Sub m_btnAddAllRecords_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            'grab the pointer to the needed objects
            Dim listbox As ListBoxControl = sender.Parent.Controls("m_memoListBox")
            Dim lookupGrid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("m_lookupGrid")
            Dim lookupGridView As DevExpress.XtraGrid.Views.Base.ColumnView = lookupGrid.MainView

            'cleanup some before we kick off
            lookupGridView.SelectAll()
            ' Rows are collected first, after SelectAll. Negative handles are not data rows and
            ' are skipped so GetDataRow only sees real rows.
            Dim selctedRows As New ArrayList

            'iterate thru all the items
            For selRowCount As Integer = 0 To lookupGridView.SelectedRowsCount - 1

                'clean out the negative values
                If lookupGridView.GetSelectedRows(selRowCount) >= 0 Then

                    'get the current row
                    Dim selrow As DataRow = lookupGridView.GetDataRow(lookupGridView.GetSelectedRows(selRowCount))
                    'add it to the list
                    selctedRows.Add(selrow)

                End If

            Next

            'iterate thru the selected values
            Try

                ' EndUpdate sits in Finally so the view is released even if an Add throws.
                lookupGridView.BeginUpdate()
                Dim totalRows As Integer = selctedRows.Count - 1

                'loop thru the selected rows
                For selRowCount As Integer = 0 To totalRows

                    'add the data to the list
                    Dim dr As DataRow = selctedRows.Item(selRowCount)
                    ' Duplicates are checked with the value's Equals, which is case-sensitive
                    ' regardless of Option Compare Text.
                    If listbox.Items.Contains(dr.Item(0)) Then
                    Else
                        listbox.Items.Add(dr.Item(0))
                    End If

                Next

            Finally
                lookupGridView.EndUpdate()
            End Try

            'clean up after ourselves

            lookupGridView.ClearSelection()

        Catch ex As Exception

        End Try
    End Sub
    Private Sub m_btnRemoveAllRecords_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            'grab the pointer to the needed objects
            Dim listbox As ListBoxControl = sender.Parent.Controls("m_memoListBox")
            Dim lookupGrid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("m_lookupGrid")
            Dim lookupGridView As DevExpress.XtraGrid.Views.Base.ColumnView = lookupGrid.MainView

            'cleanup some before we kick off
            lookupGridView.SelectAll()
            ' Rows are collected first, after SelectAll. Negative handles are skipped.
            Dim selctedRows As New ArrayList

            'iterate thru all the items
            For selRowCount As Integer = 0 To lookupGridView.SelectedRowsCount - 1

                'clean out the negative values
                If lookupGridView.GetSelectedRows(selRowCount) >= 0 Then

                    'get the current row
                    Dim selrow As DataRow = lookupGridView.GetDataRow(lookupGridView.GetSelectedRows(selRowCount))
                    'add it to the list
                    selctedRows.Add(selrow)

                End If

            Next

            'iterate thru the selected values
            Try

                lookupGridView.BeginUpdate()
                Dim totalRows As Integer = selctedRows.Count - 1

                'loop thru the selected rows
                For selRowCount As Integer = 0 To totalRows

                    'remove the data from the list
                    Dim dr As DataRow = selctedRows.Item(selRowCount)
                    If listbox.Items.Contains(dr.Item(0)) Then
                        listbox.Items.Remove(dr.Item(0))
                    Else

                    End If

                Next

            Finally
                ' EndUpdate runs in Finally so the view is always released.
                lookupGridView.EndUpdate()
            End Try

            'clean up after ourselves

            lookupGridView.ClearSelection()

        Catch ex As Exception

        End Try
    End Sub
    Private Sub m_btnSetSelectedRecs_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            'grab the pointer to the needed objects
            Dim listbox As ListBoxControl = sender.Parent.Controls("m_memoListBox")
            Dim lookupGrid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("m_lookupGrid")
            Dim lookupGridView As DevExpress.XtraGrid.Views.Base.ColumnView = lookupGrid.MainView
            ' First() throws when no row is selected, and the Catch then leaves the list
            ' unchanged.
            Dim valData As String = lookupGridView.GetRowCellValue(lookupGridView.GetSelectedRows().First(), lookupGridView.Columns(0))

            ' A Nothing cell value is skipped so no empty entry is added.
            If valData Is Nothing Then
            Else

                'if the item already exists do nothing
                If listbox.Items.Contains(valData) Then
                Else
                    'add the selected item to the list
                    Dim entryExists As Integer = listbox.Items.Add(valData)
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub GetXtraOpenDialog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            'get the data for the parameters
            For Each currParam As ViewParameter In mo_viewInfo.Parameters

                'edit the values to create the ID of the object
                If currParam.Name.Replace("m_edit", "") = CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("m_button", "") Then

                    Select Case currParam.DialogType
                        Case "File"

                            'grab the new value
                            Dim XtraOpenDialog1 As New DevExpress.XtraEditors.XtraOpenFileDialog
                            ' Cancelling is detected by an empty FileName, not by rslt, so the
                            ' name is cleared first to keep the old text on cancel.
                            XtraOpenDialog1.FileName = ""
                            Dim rslt As DialogResult = XtraOpenDialog1.ShowDialog()

                            'if no value is selected then just use the old value
                            If XtraOpenDialog1.FileName = "" Then
                            Else
                                ' The target MemoEdit is looked up in the button's parent by the
                                ' bare ID ("Path"), not by the parameter's "m_edit" name.
                                CType(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls.Item(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("m_button", "")), DevExpress.XtraEditors.MemoEdit).Text = XtraOpenDialog1.FileName
                            End If
                            XtraOpenDialog1.Dispose()

                        Case "Files"

                            'grab the new value
                            Dim XtraOpenDialog1 As New DevExpress.XtraEditors.XtraOpenFileDialog
                            XtraOpenDialog1.FileName = ""
                            XtraOpenDialog1.Multiselect = True
                            Dim rslt As DialogResult = XtraOpenDialog1.ShowDialog()

                            'if no value is selected then just use the old value
                            If XtraOpenDialog1.FileName = "" Then
                            Else

                                'build the new file listing
                                Dim newFileList As String = ""
                                ' Files are joined with ";" and no trailing separator. For
                                ' example, two picks give "a.txt;b.txt".
                                For fileCnt As Integer = 0 To XtraOpenDialog1.FileNames.Count - 1
                                    If fileCnt = 0 Then
                                        newFileList = XtraOpenDialog1.FileNames(fileCnt)
                                    Else
                                        newFileList = newFileList & ";" & XtraOpenDialog1.FileNames(fileCnt)
                                    End If
                                Next

                                'save the data to the memo box
                                CType(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls.Item(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("m_button", "")), DevExpress.XtraEditors.MemoEdit).Text = newFileList

                            End If
                            XtraOpenDialog1.Dispose()

                        Case "Folder"

                            'grab the new value
                            Dim FolderBrowserDialog1 As New FolderBrowserDialog
                            FolderBrowserDialog1.SelectedPath = ""
                            Dim rslt As DialogResult = FolderBrowserDialog1.ShowDialog()

                            'if no value is selected then just use the old value
                            If FolderBrowserDialog1.SelectedPath = "" Then
                            Else
                                CType(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls.Item(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("m_button", "")), DevExpress.XtraEditors.MemoEdit).Text = FolderBrowserDialog1.SelectedPath
                            End If
                            FolderBrowserDialog1.Dispose()

                    End Select

                    ' Only the first parameter whose ID matches is handled.
                    Exit For

                End If
            Next

            ' The MemoEdit is looked up in the button's parent by the bare ID and resized to fit its
            ' text. If it is missing, the error is swallowed by the empty Catch.
            Dim memoEdit As DevExpress.XtraEditors.MemoEdit = CType(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls.Item(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("m_button", "")), DevExpress.XtraEditors.MemoEdit)
            memoEdit.Height = memoEdit.CalcAutoHeight()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub m_btnXliDelRecord_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim listbox As ListBoxControl = sender.Parent.Controls("m_memoListBox")

        ' The loop walks backwards because each Remove shrinks SelectedItems, which would shift
        ' the indexes still ahead.
        For index As Integer = listbox.SelectedItems.Count - 1 To 0 Step -1
            listbox.Items.Remove(listbox.SelectedItems(index))
        Next

    End Sub
    Private Sub m_btnXliDelAllRecords_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim listbox As ListBoxControl = sender.Parent.Controls("m_memoListBox")
        ' Every entry is cleared, whatever is selected.
        listbox.Items.Clear()

    End Sub
    Private Sub m_btnSetDelRecord_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim listbox As ListBoxControl = sender.Parent.Controls("m_memoListBox")

        ' The loop walks backwards so removing items does not shift the indexes still to visit.
        For index As Integer = listbox.SelectedItems.Count - 1 To 0 Step -1
            listbox.Items.Remove(listbox.SelectedItems(index))
        Next

    End Sub
    ''' <summary>
    ''' Builds the list by Order 1 to Count, taking the first parameter with each Order. A duplicate
    ''' Order, or one outside 1..Count, is dropped. For example, Orders {2,1,5} give [Order 1, Order
    ''' 2].
    ''' </summary>
    Private Function GetOrderedParameterList(ByVal mo_viewParms As List(Of ViewParameter)) As List(Of ViewParameter)
        Dim lo_reorderParms As New List(Of ViewParameter)

        For listCount As Integer = 0 To mo_viewParms.Count - 1

            For ordercount As Integer = 0 To mo_viewParms.Count - 1
                'find the current order parm
                Dim currParm As ViewParameter = mo_viewParms.Item(ordercount)
                If currParm.Order = listCount + 1 Then
                    If currParm.ResetOnSearch Then
                    End If
                    lo_reorderParms.Add(currParm)
                    Exit For
                End If
            Next

        Next
        Return lo_reorderParms
    End Function

#End Region
    Private Function GetPageInfo(ByVal p_page As DevExpress.XtraWizard.WizardPage) As WizardPageInfo
        For i As Integer = 0 To m_pageList.Count - 1
            Dim pageInfo As WizardPageInfo = m_pageList(i)
            ' Pages are matched by reference, not by name.
            If pageInfo.Page Is p_page Then
                Return pageInfo
            End If
        Next
        ' When no page matches, this returns a new WizardPageInfo that is not in m_pageList, never
        ' Nothing.
        Return New WizardPageInfo
    End Function

    Private Function GetScrollableControl(ByVal p_page As DevExpress.XtraWizard.WizardPage) As DevExpress.XtraEditors.XtraScrollableControl

        For Each cnt As Control In p_page.Controls
            ' Only direct children are searched. The name test ignores case under Option Compare
            ' Text.
            If cnt.Name = "m_Panel1" Then
                Return CType(cnt, DevExpress.XtraEditors.XtraScrollableControl)
            End If
        Next
        ' The fallback control is new and has no parent, so anything added to it is not shown on
        ' the page.
        Return New DevExpress.XtraEditors.XtraScrollableControl

    End Function

End Class
End Namespace
