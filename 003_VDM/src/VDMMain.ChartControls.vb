' Drives the parameter controls of a view: it scales preview-parameter fonts by `heightscale`,
' moves values between a candidate grid and a selection list, lets the user drag to reorder the
' view's parameter list, and saves a chosen view parameter into a parameter library under a
' category. The list handlers find their sibling controls by name through the sender's parent, so
' each button must share a container with controls named SelectedList, ValueList or
' IndividualValue. A reorder runs in this order: MouseMove starts the drag with the source index
' as text, DragOver highlights the target, and DragDrop moves the item and renumbers `Order` on
' `RunInfo.ReturnView.Parameters`. A right-click opens a menu that flows through
' `GetSelectedViewParameter`, the category prompt and the library save. `Option Compare Text`
' makes the `=` and `<>` string tests here case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Picks extra points by screen height scale. At 1.75 or more it adds 2 (large) or 1.5; at 1.25
    ''' or more it adds 1 or 0.5; below that it adds 0. For example, `heightscale` 1.5 with `large`
    ''' False gives 0.5, so a 9 pt form font becomes 9.5 pt.
    ''' </summary>
    Private Function GetPreviewParameterFontPointDelta(large As Boolean) As Single
        If heightscale >= 1.75 Then
            Return If(large, 2.0F, 1.5F)
        ElseIf heightscale >= 1.25 Then
            Return If(large, 1.0F, 0.5F)
        Else
            Return 0.0F
        End If
    End Function

    ''' <summary>
    ''' Builds a new Font on every call from the form's own family and style, enlarged by the delta
    ''' above.
    ''' </summary>
    Private Function GetScaledPreviewParameterFont(Optional large As Boolean = False) As Font
        Return New Font(Me.Font.FontFamily, Me.Font.Size + GetPreviewParameterFontPointDelta(large), Me.Font.Style)
    End Function

    Private Sub ApplyPreviewParameterEditorFont(editor As BaseEdit, Optional large As Boolean = False)
        Dim previewFont = GetScaledPreviewParameterFont(large)
        ' UseFont must be set, or the editor ignores Appearance.Font and keeps its inherited font.
        editor.Properties.Appearance.Options.UseFont = True
        editor.Properties.Appearance.Font = previewFont
    End Sub

    Private Sub ApplyPreviewParameterLabelFont(label As LabelControl, Optional large As Boolean = False)
        Dim previewFont = GetScaledPreviewParameterFont(large)
        label.Appearance.Options.UseFont = True
        label.Appearance.Font = previewFont
    End Sub

    ''' <summary>
    ''' Empties the SelectedList that sits beside the sender. The members of `sender` are late-bound
    ''' because it is typed as Object.
    ''' </summary>
    Private Sub RemoveAllListboxItem(sender As Object, e As EventArgs)

        CType(sender.parent.Controls("SelectedList"), ListBoxControl).Items.Clear()

    End Sub
    ''' <summary>
    ''' Selects every grid row and collects the DataRows behind the non-negative handles, since
    ''' negative handles are not data rows. It then appends column 0 of each row to the list. No
    ''' duplicate check is made, so pressing it twice lists every value twice. Any exception is
    ''' swallowed, so a missing control simply does nothing.
    ''' </summary>
    Private Sub AddAllListBoxItem(sender As Object, e As EventArgs)

        Try
            Dim listbox = CType(sender.Parent.Controls("SelectedList"), ListBoxControl)

            Dim gv = CType(CType(sender.Parent.Controls("ValueList"), GridControl).MainView, ColumnView)
            gv.SelectAll()
            Dim cars As New ArrayList()
            For i = 0 To gv.SelectedRowsCount - 1
                If gv.GetSelectedRows()(i) >= 0 Then
                    cars.Add(gv.GetDataRow(gv.GetSelectedRows()(i)))
                End If
            Next

            Try
                ' Try/Finally pairs BeginUpdate with EndUpdate so the grid resumes painting even
                ' if an add fails.
                gv.BeginUpdate()
                For i = 0 To cars.Count - 1
                    Dim row As DataRow = CType(cars(i), DataRow)

                    listbox.Items.Add(row.Item(0))
                Next i
            Finally
                gv.EndUpdate()
            End Try
            ' Clears the selection made by SelectAll so the grid does not stay fully highlighted.
            gv.ClearSelection()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Runs exactly the same steps as AddAllListBoxItem.
    ''' </summary>
    Private Sub AddAllListBoxItemBound(sender As Object, e As EventArgs)

        Try
            Dim listbox = CType(sender.Parent.Controls("SelectedList"), ListBoxControl)

            Dim gv = CType(CType(sender.Parent.Controls("ValueList"), GridControl).MainView, ColumnView)
            gv.SelectAll()
            Dim cars As New ArrayList()
            For i = 0 To gv.SelectedRowsCount - 1
                If gv.GetSelectedRows()(i) >= 0 Then
                    cars.Add(gv.GetDataRow(gv.GetSelectedRows()(i)))
                End If
            Next

            Try
                gv.BeginUpdate()
                For i = 0 To cars.Count - 1
                    Dim row As DataRow = CType(cars(i), DataRow)

                    listbox.Items.Add(row.Item(0))
                Next i
            Finally
                gv.EndUpdate()
            End Try
            gv.ClearSelection()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Adds the column-0 value of the first selected grid row unless it is already listed. It then
    ''' moves focus and selection one handle down, so repeated clicks walk the grid: adding row 3
    ''' leaves row 4 selected. With no selected row, First() throws and the handler silently does
    ''' nothing.
    ''' </summary>
    Private Sub AddListBoxItemBound(sender As Object, e As EventArgs)

        Try
            Dim listbox = CType(sender.Parent.Controls("SelectedList"), ListBoxControl)
            Dim gv = CType(CType(sender.Parent.Controls("ValueList"), GridControl).MainView, ColumnView)
            Dim str As String = gv.GetRowCellValue(gv.GetSelectedRows().First(), gv.Columns(0))
            Dim data_row As Integer = gv.GetSelectedRows()(0) + 1
            If Not listbox.Items.Contains(str) Then
                listbox.Items.Add(str)
            End If
            gv.ClearSelection()
            gv.FocusedRowHandle = data_row
            gv.SelectRow(data_row)
            ' Selects the last list entry, which is the new value, or just the last existing one
            ' when the value was a duplicate.
            listbox.SelectedIndex = listbox.Items.Count - 1
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Same steps as AddListBoxItemBound. The value is added only if absent, and selection advances
    ''' to the next grid row handle.
    ''' </summary>
    Private Sub AddListBoxItem(sender As Object, e As EventArgs)

        Try
            Dim listbox = CType(sender.Parent.Controls("SelectedList"), ListBoxControl)
            Dim gv = CType(CType(sender.Parent.Controls("ValueList"), GridControl).MainView, ColumnView)
            Dim str As String = gv.GetRowCellValue(gv.GetSelectedRows().First(), gv.Columns(0))
            Dim data_row As Integer = gv.GetSelectedRows()(0) + 1
            If Not listbox.Items.Contains(str) Then
                listbox.Items.Add(str)
            End If
            gv.ClearSelection()
            gv.FocusedRowHandle = data_row
            gv.SelectRow(data_row)
            listbox.SelectedIndex = listbox.Items.Count - 1
        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Adds free-typed text from IndividualValue. Empty text, or text already in the list, only
    ''' refocuses the box.
    ''' </summary>
    Private Sub AddIndividualItem(sender As Object, e As EventArgs)


        Dim listbox = CType(sender.Parent.Controls("SelectedList"), ListBoxControl)
        Dim textedit1 = CType(sender.Parent.Controls("IndividualValue"), TextEdit)
        ' `Or` evaluates both sides; the empty test is case-insensitive under Option Compare Text,
        ' which does not matter for "".
        If listbox.Items.Contains(textedit1.Text) Or textedit1.Text = "" Then
            textedit1.Focus()

            Exit Sub
        End If

        listbox.Items.Add(textedit1.Text)
        ' Clears and refocuses the box so the next value can be typed at once.
        textedit1.Text = ""
        textedit1.Focus()

    End Sub
    Private Sub RemoveListboxItem(sender As Object, e As EventArgs)
        Dim listbox = CType(sender.parent.Controls("SelectedList"), ListBoxControl)

        ' Walks backwards because each Remove shrinks SelectedItems, so a forward index would skip
        ' entries or run past the end.
        For i = listbox.SelectedItems.Count - 1 To 0 Step -1
            listbox.Items.Remove(listbox.SelectedItems(i))
        Next i


    End Sub

    ''' <summary>
    ''' The payload is the source index written as text by MouseMove. The target is the item under
    ''' the drop point.
    ''' </summary>
    Private Sub ViewParameterListbox_DragDrop(sender As Object, e As DragEventArgs) Handles ViewParameterListbox.DragDrop
        Try

            Dim theVR = RunInfo.ReturnView

            If (e.Data.GetDataPresent(DataFormats.Text)) Then

                Dim selectedIndex As Integer = CType(e.Data.GetData(DataFormats.Text), Integer)
                Dim selectedIndex2 As Integer = ViewParameterListbox.IndexFromPoint(ViewParameterListbox.PointToClient(New Point(e.X, e.Y)))

                ' -1 means the drop landed on empty space: nothing moves, but the renumbering
                ' below still runs.
                If (selectedIndex2 <> -1) Then
                    Dim dragDropItem As Object = ViewParameterListbox.Items(selectedIndex)
                    ViewParameterListbox.Items.Remove(dragDropItem)
                    ' Remove then Insert at the target index. For A,B,C with A dropped on C,
                    ' removing A gives B,C and inserting at 2 gives B,C,A.
                    ViewParameterListbox.Items.Insert(selectedIndex2, dragDropItem)
                    ViewParameterListbox.SetSelected(selectedIndex2, True)
                End If

                ' Sets each parameter's Order to its 1-based list position, matching list text to
                ' the name with "?" removed (case-insensitive here). B,C,A gives B=1, C=2, A=3;
                ' parameters with no listed name keep their Order.
                For i = 0 To ViewParameterListbox.Items.Count - 1
                    For ii = 0 To theVR.Parameters.Count - 1
                        Dim theVP = theVR.Parameters(ii)
                        If ViewParameterListbox.Items.Item(i).ToString = theVP.Name.Replace("?", "") Then
                            theVP.Order = i + 1
                            Exit For
                        End If
                    Next ii

                Next
            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Accepts every drag as a move, whatever the payload.
    ''' </summary>
    Private Sub ViewParameterListbox_DragEnter(sender As Object, e As DragEventArgs) Handles ViewParameterListbox.DragEnter
        Try
            e.Effect = DragDropEffects.Move

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For text payloads, selects the item under the pointer so the user sees where the drop will
    ''' land.
    ''' </summary>
    Private Sub ViewParameterListbox_DragOver(sender As Object, e As DragEventArgs) Handles ViewParameterListbox.DragOver
        Try
            Dim selectedIndex2 As Integer
            If (e.Data.GetDataPresent(DataFormats.Text)) Then

                e.Effect = DragDropEffects.Move
                Dim selectedIndex As Integer = CType(e.Data.GetData(DataFormats.Text), Integer)
                selectedIndex2 = ViewParameterListbox.IndexFromPoint(ViewParameterListbox.PointToClient(New Point(e.X, e.Y)))

                If (selectedIndex2 <> -1) Then
                    ViewParameterListbox.SetSelected(selectedIndex2, True)
                End If

            End If


        Catch ex As Exception

        End Try
    End Sub

    Private Sub ViewParameterListbox_MouseMove(sender As Object, e As MouseEventArgs) Handles ViewParameterListbox.MouseMove

        ' Only start once the LeftMouseButton is pressed
        If e.Button <> MouseButtons.Left Then Exit Sub

        ' Only start when position differs a certain threshold
        Dim diffX As Integer: diffX = e.X - MouseDownPos.X
        Dim diffY As Integer: diffY = e.Y - MouseDownPos.Y
        ' Movement under one pixel on both axes is ignored, so any move of one pixel or more with
        ' the left button down starts a drag.
        Dim isXBelowTh As Boolean: isXBelowTh = Math.Abs(diffX) < 1
        Dim isYBelowTh As Boolean: isYBelowTh = Math.Abs(diffY) < 1
        If isXBelowTh AndAlso isYBelowTh Then Exit Sub

        ' Actually kick off drag and drop, to detect move
        Dim index As Integer: index = ViewParameterListbox.IndexFromPoint(e.Location)
        If index <> -1 Then
            ' DoDragDrop blocks until the drag ends, so ChangesMade runs after the drop. It runs
            ' even when the drop was cancelled or hit empty space.
            ViewParameterListbox.DoDragDrop(index.ToString(), DragDropEffects.Move)
            ChangesMade()
        End If

    End Sub

    Private Sub ViewParameterListbox_MouseUp(sender As Object, e As MouseEventArgs) Handles ViewParameterListbox.MouseUp
        ' Determine if it was the right mouse button then display the menu.
        If e.Button = MouseButtons.Right Then
            Try

                Dim clickedIndex As Integer = ViewParameterListbox.IndexFromPoint(e.Location)

                ' Make sure the user clicked an items and not empty space.
                If clickedIndex < 0 Then Return

                ' Select the item the user clicked.
                ViewParameterListbox.SelectedIndex = clickedIndex
                ' The menu appears only when the clicked text maps to a parameter of the current
                ' view.
                If GetSelectedViewParameter() Is Nothing Then Return

                Dim popupMenu As New ContextMenuStrip()
                Dim addToLibraryMenuItem As New ToolStripMenuItem("Save to Library", GetParameterSaveMenuImage())

                AddHandler addToLibraryMenuItem.Click, Sub()

                                                           AddSelectedViewParameterToParameterLibrary()
                                                       End Sub
                popupMenu.Items.Add(addToLibraryMenuItem)
                ' Disposal is posted with BeginInvoke so the menu is released after its Closed
                ' handling finishes, not while it is still raising events.
                AddHandler popupMenu.Closed, Sub(s, args) Me.BeginInvoke(New MethodInvoker(AddressOf popupMenu.Dispose))

                popupMenu.Show(ViewParameterListbox, e.Location)

            Catch ex As Exception

            End Try

        End If


    End Sub

    ''' <summary>
    ''' Returns the first view parameter whose normalized name equals the selected list text,
    ''' ignoring case. It returns Nothing when RunInfo, the view, its parameters or the selection is
    ''' missing, or when no name matches.
    ''' </summary>
    Private Function GetSelectedViewParameter() As ViewParameter
        If RunInfo Is Nothing OrElse RunInfo.ReturnView Is Nothing OrElse RunInfo.ReturnView.Parameters Is Nothing Then Return Nothing
        If ViewParameterListbox Is Nothing OrElse ViewParameterListbox.SelectedItem Is Nothing Then Return Nothing

        Dim parameterName = Convert.ToString(ViewParameterListbox.SelectedItem)
        For Each parameterItem In RunInfo.ReturnView.Parameters
            If parameterItem IsNot Nothing AndAlso String.Equals(NormalizeAdvancedQueryParameterName(parameterItem.Name), parameterName, StringComparison.OrdinalIgnoreCase) Then
                Return parameterItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Flow: choose a category, load the library, insert or replace the clone by normalized name,
    ''' then save, record the category and reload. Any error is shown in a message box instead of
    ''' propagating.
    ''' </summary>
    Private Sub AddSelectedViewParameterToParameterLibrary()
        Try

            Dim theParameter = GetSelectedViewParameter()
            If theParameter Is Nothing Then Return

            Dim parameterName = NormalizeAdvancedQueryParameterName(theParameter.Name)
            ' Falls back to the raw name when normalizing leaves nothing, so the dialog never
            ' shows a blank name.
            If parameterName = "" Then parameterName = theParameter.Name
            Dim selectedCategory = PromptForParameterLibrarySaveCategory(parameterName)
            ' A cancelled or blank choice ends here before the library is read, so nothing is
            ' written.
            If String.IsNullOrWhiteSpace(selectedCategory) Then Return

            Dim parameterLibrary = ReadParameterLibraryDocument()
            Dim libraryParameters = parameterLibrary.Parameters
            If Not libraryParameters.ContainsKey(selectedCategory) Then
                libraryParameters(selectedCategory) = New List(Of ViewParameter)()
            End If

            ' A clone is stored, not the view's own parameter object.
            Dim libraryParameter = theParameter.Clone()
            parameterName = NormalizeAdvancedQueryParameterName(libraryParameter.Name)
            If parameterName = "" Then parameterName = libraryParameter.Name
            Dim parameterList = libraryParameters(selectedCategory)
            ' Existing entries count as the same parameter when their normalized names match,
            ' ignoring case.
            Dim existingIndex As Integer = parameterList.FindIndex(Function(existingParameter) As Boolean
                                                                       Return String.Equals(NormalizeAdvancedQueryParameterName(existingParameter.Name), parameterName, StringComparison.OrdinalIgnoreCase)
                                                                   End Function)

            If existingIndex >= 0 Then
                ' Answering No leaves the library unchanged.
                If DevExpress.XtraEditors.XtraMessageBox.Show($"A parameter named '{parameterName}' already exists in the '{selectedCategory}' category. Replace it?", "Parameter Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    Return
                End If

                parameterList(existingIndex) = libraryParameter
            Else
                parameterList.Add(libraryParameter)
            End If

            ' Passes back the Revision that came with the document read above, along with the
            ' updated dictionary.
            SaveParameterLibraryParameters(libraryParameters, parameterLibrary.Revision)
            EnsureParameterLibraryCategorySaved(selectedCategory)
            RefreshParameterLibraryFromStorage()

        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "Parameter Library", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Offers known categories plus the current default, normalized, with blanks dropped and
    ''' case-duplicates merged. The library default name is listed first and the rest
    ''' alphabetically. For example, "Zeta","alpha","ZETA" become default, "alpha", "Zeta", since
    ''' Distinct keeps the first spelling. It returns "" on cancel, otherwise the normalized choice.
    ''' </summary>
    Private Function PromptForParameterLibrarySaveCategory(parameterName As String) As String
        Dim categoryPaths = GetParameterLibraryCategoryPaths()
        Dim defaultCategory = GetDefaultParameterLibrarySaveCategory()
        If Not categoryPaths.Any(Function(categoryPath) String.Equals(categoryPath, defaultCategory, StringComparison.OrdinalIgnoreCase)) Then
            categoryPaths.Add(defaultCategory)
        End If

        categoryPaths = categoryPaths.
            Select(Function(category) NormalizeParameterLibraryCategoryPath(category)).
            Where(Function(category) category <> "").
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(category) If(String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase), 0, 1)).
            ThenBy(Function(category) category).
            ToList()

        Using dialog As New DevExpress.XtraEditors.XtraForm()
            dialog.Text = "Save to Library"
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = New Size(360, 134)

            Dim parameterLabel As New DevExpress.XtraEditors.LabelControl() With {
                .Text = $"Parameter: {parameterName}",
                .AutoSizeMode = LabelAutoSizeMode.None,
                .Location = New Point(12, 14),
                .Size = New Size(336, 20)
            }

            Dim categoryLabel As New DevExpress.XtraEditors.LabelControl() With {
                .Text = "Category",
                .Location = New Point(12, 48)
            }

            Dim categoryComboBox As New DevExpress.XtraEditors.ComboBoxEdit() With {
                .Location = New Point(80, 44),
                .Size = New Size(268, 22)
            }
            ' HideTextEditor stops typing, so only a listed category can be chosen.
            categoryComboBox.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
            For Each categoryPath In categoryPaths
                categoryComboBox.Properties.Items.Add(categoryPath)
            Next
            ' Preselects the default category if it survived normalization; otherwise it falls
            ' back to the library default name.
            Dim initialCategory = categoryPaths.FirstOrDefault(Function(category) String.Equals(category, defaultCategory, StringComparison.OrdinalIgnoreCase))
            If String.IsNullOrWhiteSpace(initialCategory) Then initialCategory = ParameterLibraryDefaultCategoryName
            categoryComboBox.EditValue = initialCategory

            Dim saveButton As New DevExpress.XtraEditors.SimpleButton() With {
                .Text = "Save",
                .DialogResult = DialogResult.OK,
                .Location = New Point(192, 92),
                .Size = New Size(75, 26)
            }

            Dim cancelDialogButton As New DevExpress.XtraEditors.SimpleButton() With {
                .Text = "Cancel",
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(273, 92),
                .Size = New Size(75, 26)
            }

            dialog.Controls.Add(parameterLabel)
            dialog.Controls.Add(categoryLabel)
            dialog.Controls.Add(categoryComboBox)
            dialog.Controls.Add(saveButton)
            dialog.Controls.Add(cancelDialogButton)
            ' Enter acts as Save and Esc as Cancel.
            dialog.AcceptButton = saveButton
            dialog.CancelButton = cancelDialogButton

            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return ""

            Return NormalizeParameterLibraryCategoryPath(Convert.ToString(categoryComboBox.EditValue))
        End Using
    End Function

    ''' <summary>
    ''' Merges stored category names with the keys of stored parameters, so a category that only has
    ''' parameters still appears. Both lists are deduplicated ignoring case. The library default
    ''' name is inserted at the front when absent.
    ''' </summary>
    Private Function GetParameterLibraryCategoryPaths() As List(Of String)
        Dim categoryPaths = ReadParameterLibraryCategories()
        Dim libraryParameters = ReadParameterLibraryParameters()

        For Each categoryPath In libraryParameters.Keys
            If Not categoryPaths.Any(Function(existingCategoryPath) String.Equals(existingCategoryPath, categoryPath, StringComparison.OrdinalIgnoreCase)) Then
                categoryPaths.Add(categoryPath)
            End If
        Next

        If Not categoryPaths.Any(Function(category) String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)) Then
            categoryPaths.Insert(0, ParameterLibraryDefaultCategoryName)
        End If

        Return categoryPaths
    End Function

    Private Function GetDefaultParameterLibrarySaveCategory() As String
        ' The focused node is used only while the library tree exists and is not disposed.
        Dim selectedNode = If(parameterLibraryTree Is Nothing OrElse parameterLibraryTree.IsDisposed, Nothing, parameterLibraryTree.FocusedNode)
        If selectedNode IsNot Nothing Then
            Dim categoryName = GetParameterLibraryCategoryNameForNode(selectedNode)
            If Not String.IsNullOrWhiteSpace(categoryName) Then
                Return categoryName
            End If
        End If

        ' Used when no node is focused or the focused node yields no category name.
        Return ParameterLibraryDefaultCategoryName
    End Function
    Private Sub ClearParameters()
        ' ToList takes a snapshot because disposing a control removes it from its parent's
        ' Controls collection, which would break live enumeration.
        For Each item As Control In ParameterScrollableControl.Controls.OfType(Of Control)().ToList()
            item.Dispose()
        Next
    End Sub


End Class
