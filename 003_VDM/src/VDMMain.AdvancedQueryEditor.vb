' Runs the advanced query editor on the main form, together with the ribbon and list commands for
' filter statements, variable filters, view parameters and pivot date formats. Dragging a node
' from tvAdvQueryFiles onto the rich-text editor moves the caret to the drop point and inserts
' either the node's value or a comma-separated list of its qualified child names. Caret moves,
' edits and clicks refresh the line/column status label and call GlobalVars.ChangesMade. Keys and
' double-clicks in tvAdvQueryFields go to advancedQueryAutocompleteController, and clicks
' elsewhere close the popup. SetAndCreateStatement fills the two filter editors, and
' CreateStatement writes the statements into a connection and GlobalVars. Option Compare Text
' makes the = and <> string comparisons here ignore case.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports System.Runtime.InteropServices
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.Office.Utils
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Utils.Menu

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub TxtSQLAdvancedDetails_DragOver(sender As System.Object,
                                           e As System.Windows.Forms.DragEventArgs) Handles txtSQLAdvancedDetails.DragOver
        ' The mouse position is converted to client pixels and then to document units, because
        ' GetPositionFromPoint works in document units. MousePosition is used rather than the
        ' event's screen coordinates.
        Dim dropPoint As Point =
            Units.PixelsToDocuments(txtSQLAdvancedDetails.PointToClient(
                MousePosition), txtSQLAdvancedDetails.DpiX, txtSQLAdvancedDetails.DpiY)

        Dim position As DocumentPosition = txtSQLAdvancedDetails.GetPositionFromPoint(dropPoint)
        ' When the point is over no text, the caret and the drop marker stay as they were.
        If position IsNot Nothing Then
            Dim rect As Rectangle =
                Units.DocumentsToPixels(txtSQLAdvancedDetails.GetBoundsFromPosition(position), txtSQLAdvancedDetails.DpiX, txtSQLAdvancedDetails.DpiY)

            ' Set the document position where the drop will be performed:  
            txtSQLAdvancedDetails.Document.CaretPosition = position

            ' Draw the drag caret to indicate the drop position:  
            If richEditGraphics Is Nothing Then
                ' The Graphics object is created once and kept in richEditGraphics, so later
                ' DragOver events reuse it.
                richEditGraphics = txtSQLAdvancedDetails.CreateGraphics()
            End If
            ' The character bounds are narrowed to a vertical bar. Its width is 2 pixels scaled by
            ' GlobalVars.widthscale, so a scale of 1.5 gives a 3-pixel bar.
            rect.Width = 2 * GlobalVars.widthscale
            ' The control is repainted before the bar is drawn, which erases the bar from the
            ' previous DragOver. Without this, old markers would pile up as the mouse moves.
            txtSQLAdvancedDetails.Refresh()
            richEditGraphics.FillRectangle(Brushes.Blue, rect)

            ' Ensure the drop position is visible:  
            txtSQLAdvancedDetails.ScrollToCaret()
        End If
    End Sub

    Private Sub TxtSQLAdvancedDetails_DragEnter(sender As System.Object,
                                                e As System.Windows.Forms.DragEventArgs) Handles txtSQLAdvancedDetails.DragEnter
        ' Determine if the drag data format can be accepted by the control:  
        Try
            ' Every drag is accepted whatever its data format. The drop handler takes its text
            ' from the tree selection, not from e.Data.
            e.Effect = DragDropEffects.All
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ChkAutoComplete_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkAutoComplete.CheckedChanged
        ' Mirrors the ribbon checkbox into the settings object.
        If chkAutoComplete.Checked = True Then
            GlobalVars.VDMSettings.AutoComplete = True
        Else
            GlobalVars.VDMSettings.AutoComplete = False
        End If
        ' The options file is written only when LoadingOptions is False, so setting the checkbox
        ' while options are being loaded does not rewrite the file.
        If GlobalVars.VDMSettings.LoadingOptions = False Then
            UpdateOptionsFile.WriteOptions()
        End If
    End Sub

    Private Sub ChkAdvQueryWordWrap_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkAdvQueryWordWrap.CheckedChanged
        ApplyAdvancedQueryWordWrap()
    End Sub

    Private Sub TxtSQLAdvancedDetails_DragDrop(sender As System.Object,
                                               e As System.Windows.Forms.DragEventArgs) Handles txtSQLAdvancedDetails.DragDrop
        Try
            ' The inserted text comes from the first selected node of tvAdvQueryFiles. A node with
            ' children yields every child qualified by the node's value: a node "Orders" with
            ' children "Id" and "Date" gives "Orders.Id, Orders.Date". Any failure, such as having
            ' no selection, is swallowed and nothing is inserted.
            If tvAdvQueryFiles.Selection(0).HasChildren Then
                '   Retrieve the string data to drop:  
                Dim tName As String = tvAdvQueryFiles.Selection(0).GetValue(0)
                Dim s As String = ""
                For i As Integer = 0 To tvAdvQueryFiles.Selection(0).Nodes.Count - 1
                    ' Only the last child is added without the trailing ", " separator.
                    If i = tvAdvQueryFiles.Selection(0).Nodes.Count - 1 Then
                        s = s & tName & "." & tvAdvQueryFiles.Selection(0).Nodes(i).GetValue(0)
                    Else
                        Dim Q As String = tvAdvQueryFiles.Selection(0).GetValue(0)
                        s = s & tName & "." & tvAdvQueryFiles.Selection(0).Nodes(i).GetValue(0) & ", "
                    End If
                Next

                txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, s)
            Else
                ' A leaf node inserts just its own first-column value.
                Dim s As String = tvAdvQueryFiles.Selection(0).GetValue(0)

                txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, s)
            End If
            ' Two line breaks are inserted at the caret position. The editor is then focused and
            ' scrolled to the caret so the dropped text is visible.
            txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, vbNewLine & vbNewLine)
            Me.ActiveControl = txtSQLAdvancedDetails
            txtSQLAdvancedDetails.ScrollToCaret()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub TvAdvQueryFields_KeyDown(sender As Object, e As KeyEventArgs) Handles tvAdvQueryFields.KeyDown
        Try
            ' Keys in the popup tree go to the controller only when one exists. The change flag is
            ' raised for every key, including pure navigation keys.
            If advancedQueryAutocompleteController IsNot Nothing Then
                advancedQueryAutocompleteController.HandlePopupKeyDown(e)
            End If
            GlobalVars.ChangesMade()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAdvQueryUndo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryUndo.ItemClick
        ' The CanUndo check makes an empty history a no-op. The status label is refreshed only
        ' when an undo actually ran.
        If txtSQLAdvancedDetails.CanUndo Then
            txtSQLAdvancedDetails.Undo()
            UpdateAdvancedQueryCursorStatus()
        End If
    End Sub

    Private Sub BtnAdvQueryRedo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryRedo.ItemClick
        Try
            If txtSQLAdvancedDetails.CanRedo Then
                txtSQLAdvancedDetails.Redo()
                UpdateAdvancedQueryCursorStatus()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAdvQueryCopy_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryCopy.ItemClick
        ' Copying changes neither the text nor the caret, so the status is not refreshed here.
        txtSQLAdvancedDetails.Copy()
    End Sub

    Private Sub BtnAdvQueryPaste_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryPaste.ItemClick
        txtSQLAdvancedDetails.Paste()
        ' Paste and Cut move the caret, so the line/column label is recomputed afterwards.
        UpdateAdvancedQueryCursorStatus()
    End Sub

    Private Sub BtnAdvQueryCut_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryCut.ItemClick
        txtSQLAdvancedDetails.Cut()
        UpdateAdvancedQueryCursorStatus()
    End Sub

    Private Sub TxtSQLAdvancedDetails_LostFocus(sender As Object, e As EventArgs) Handles txtSQLAdvancedDetails.LostFocus
    End Sub

    Private Sub TxtSQLAdvancedDetails_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtSQLAdvancedDetails.KeyPress
        ' SelectionChanged also refreshes the status. This handler additionally flags unsaved
        ' changes on each typed character.
        UpdateAdvancedQueryCursorStatus()
        GlobalVars.ChangesMade()
    End Sub

    Private Sub TxtSQLAdvancedDetails_MouseClick(sender As Object, e As MouseEventArgs) Handles txtSQLAdvancedDetails.MouseClick
        ' A click inside the editor dismisses any open autocomplete popup before the status is
        ' updated.
        CloseAdvancedQueryAutocomplete()
        UpdateAdvancedQueryCursorStatus()
        GlobalVars.ChangesMade()
    End Sub

    Private Sub CloseAdvancedQueryAutocompleteOnShellMouseDown(sender As Object,
        e As MouseEventArgs) Handles NavBarMain.MouseDown,
                                     l.MouseDown,
                                     NavBarControlMain.MouseDown,
                                     NavigationFrameMain.MouseDown,
                                     Me.MouseDown
        ' A mouse-down on the form or on its surrounding navigation containers closes the popup,
        ' so it does not stay open after the user clicks away from the editor.
        CloseAdvancedQueryAutocomplete()
    End Sub

    Private Sub ChkAutoCompleteFilterStartsWith_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkAutoCompleteFilterStartsWith.CheckedChanged
        ' The two filter-type checkboxes form a pair: checking one unchecks the other, and
        ' unchecking one checks the other, so one always stays checked. Setting the partner raises
        ' its own CheckedChanged, which stores AdvQueryFilterType for that choice. Saving to disk
        ' happens in the ItemClick handlers.
        If chkAutoCompleteFilterStartsWith.Checked Then
            GlobalVars.VDMSettings.AdvQueryFilterType = "StartsWith"
            chkAutoCompleteFilterContains.Checked = False
        Else
            chkAutoCompleteFilterContains.Checked = True
        End If
    End Sub

    Private Sub ChkAutoCompleteFilterContains_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkAutoCompleteFilterContains.CheckedChanged
        ' Same pairing rule as the StartsWith handler, with the roles swapped.
        If chkAutoCompleteFilterContains.Checked Then
            GlobalVars.VDMSettings.AdvQueryFilterType = "Contains"
            chkAutoCompleteFilterStartsWith.Checked = False
        Else
            chkAutoCompleteFilterStartsWith.Checked = True
        End If
    End Sub

    Private Sub TxtSQLAdvancedDetails_SelectionChanged(sender As Object, e As EventArgs) Handles txtSQLAdvancedDetails.SelectionChanged
        UpdateAdvancedQueryCursorStatus()
    End Sub

    Private Sub UpdateAdvancedQueryCursorStatus()
        ' The status is computed only when the label, the editor and its document all exist.
        If lblAdvQueryStatus IsNot Nothing AndAlso txtSQLAdvancedDetails IsNot Nothing AndAlso txtSQLAdvancedDetails.Document IsNot Nothing Then
            Try
                Dim caretPosition As Integer = txtSQLAdvancedDetails.Document.CaretPosition.ToInt()
                Dim lineNumber As Integer = 1
                Dim columnNumber As Integer = 1

                For Each para As Paragraph In txtSQLAdvancedDetails.Document.Paragraphs
                    Dim startPosition As Integer = para.Range.Start.ToInt()
                    Dim endPosition As Integer = para.Range.End.ToInt()
                    If caretPosition >= startPosition AndAlso caretPosition <= endPosition Then
                        columnNumber = Math.Max(1, caretPosition - startPosition + 1)
                        Exit For
                    End If
                    lineNumber += 1
                Next

                ' Position is the raw offset returned by CaretPosition.ToInt, while line and
                ' column are one-based.
                lblAdvQueryStatus.Text = $"Line: {lineNumber}  Column: {columnNumber}  Position: {caretPosition}"
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub ChkAutoCompleteFilterContains_ItemClick(sender As Object, e As ItemClickEventArgs) Handles chkAutoCompleteFilterContains.ItemClick
        ' The options are written on the user's click. CheckedChanged only updates the setting in
        ' memory.
        UpdateOptionsFile.WriteOptions()
    End Sub

    Private Sub ChkAutoCompleteFilterStartsWith_ItemClick(sender As Object, e As ItemClickEventArgs) Handles chkAutoCompleteFilterStartsWith.ItemClick
        UpdateOptionsFile.WriteOptions()
    End Sub

    Private Sub TvAdvQueryFields_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles tvAdvQueryFields.MouseDoubleClick
        Try
            ' Only left-button double-clicks can commit a suggestion.
            If e.Button <> Windows.Forms.MouseButtons.Left Then
                Exit Sub
            End If

            Dim info As TreeListHitInfo = tvAdvQueryFields.CalcHitInfo(e.Location)
            ' A node is committed only when the hit test lands on one and
            ' IsAdvancedQueryAutocompleteCommitClick accepts the hit. When no controller exists,
            ' the ?. operator skips the call.
            If info IsNot Nothing AndAlso info.Node IsNot Nothing AndAlso
               IsAdvancedQueryAutocompleteCommitClick(info) Then
                advancedQueryAutocompleteController?.CommitNode(info.Node)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub TvAdvQueryFields_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tvAdvQueryFields.KeyPress
        Try
            If advancedQueryAutocompleteController IsNot Nothing Then
                advancedQueryAutocompleteController.HandlePopupKeyPress(e)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtTodayXYearsAgo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtTodayXYearsAgo.ItemClick
        Try
            ' Writes the "@TodayXYearsAgo" token into the column at index 2 of the focused filter
            ' row. With no focused node the call throws, and the exception is swallowed.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@TodayXYearsAgo")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnViewSqlQuery_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnViewSqlQuery.ItemClick
        ' For a single view, the ViewSQLQuery flag is set before the statements are built and the
        ' search runs. The data type images are then applied again to both filtered tables. For a
        ' VoV, only a message is shown.
        If GlobalVars.RunInfo.IsVoV = False Then
            GlobalVars.ViewSQLQuery = True
            SetAndCreateStatement()
            VDMInitiateSearch()
            ApplyDetailDataTypeImages(GlobalVars.AppConnections.BindingTableFiltered)
            ApplySummaryDataTypeImages(GlobalVars.dtSummaryFiltered)
        Else
            XtraMessageBox.Show($"The SQL Query can only be previewed for each individual View in the VoV.")
        End If
    End Sub

    ''' <summary>
    ''' Builds the filter statements and shows them in the two editors: txtFilterStatement gets the
    ''' CreateFilterStatement(True, True, ...) form and txtDataSetFilter the (False, False, ...)
    ''' form. ParametersWithTypes and ExcludedExpression are reset before generation.
    ''' BeginUpdate/EndUpdate bracket the changes. In advanced filtering mode the texts typed by the
    ''' user are left untouched.
    ''' </summary>
    Public Sub SetAndCreateStatement()
        Try
            Dim Con As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            If GlobalVars.RunInfo.View.AdvancedFilteringOption = False Then
                Me.txtFilterStatement.BeginUpdate()
                Me.txtDataSetFilter.BeginUpdate()
                GlobalVars.ParametersWithTypes = New List(Of GlobalVars.ParameterOperator)
                GlobalVars.ExcludedExpression = False
                '   Retrieve the filter statement for each connection
                If GlobalVars.VDMSettings.MultipleDatabase Then
                    ' With more than one report connection, each one gets a header line "<name>
                    ' Filter:" followed by its own statement, joined one after another. With one
                    ' connection or none, the statement is built from Con, the selected
                    ' connection, not from the list.
                    Dim Connections As List(Of String) = RetrieveReportConnections()
                    Dim FilterStatement As String = ""
                    If Connections.Count > 1 Then
                        For i As Integer = 0 To Connections.Count - 1
                            Dim Con2 As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(Connections(i))
                            Dim SingleFilterStatement As String = Connections(i) & " Filter: " & vbNewLine & CreateFilterStatement(True, True, Con2, True) & vbNewLine
                            FilterStatement = FilterStatement & SingleFilterStatement
                        Next
                    Else
                        FilterStatement = CreateFilterStatement(True, True, Con, True)
                    End If
                    txtFilterStatement.Text = FilterStatement
                    If Connections.Count > 1 Then
                        ' For multiple connections the dataset filter is built from a new, empty
                        ' ConnectionSchema, with the last argument False. ExcludedExpression is
                        ' set to True first.
                        GlobalVars.ExcludedExpression = True
                        txtDataSetFilter.Text = CreateFilterStatement(True, True, New ConnectionSchema, False)
                    Else
                        txtDataSetFilter.Text = CreateFilterStatement(False, False, Con, True)
                    End If
                Else
                    txtFilterStatement.Text = CreateFilterStatement(True, True, Con, True)
                    txtDataSetFilter.Text = CreateFilterStatement(False, False, Con, True)
                End If

                ' The expression panel is hidden when ExcludedExpression is False after
                ' generation. When it is True, the panel is shown only if the dataset filter has
                ' text; otherwise its visibility is left unchanged.
                If GlobalVars.ExcludedExpression = False Then
                    PanelExpressionFilter.Visible = False
                Else
                    '   We only want to display the Expression Filter if it contains elements
                    If txtDataSetFilter.Text <> "" Then
                        PanelExpressionFilter.Visible = True
                    End If
                End If
                Me.txtFilterStatement.EndUpdate()
                Me.txtDataSetFilter.EndUpdate()
            Else
                ' In advanced mode the expression panel is always shown, and the dataset filter
                ' editor takes one third of the height of tbFSGS.
                PanelExpressionFilter.Visible = True
                txtDataSetFilter.Height = tbFSGS.Height / 3
            End If
        Catch ex As Exception
            ' Releases the update lock on both editors when generation throws, so they go on
            ' repainting.
            Me.txtFilterStatement.EndUpdate()
            Me.txtDataSetFilter.EndUpdate()
        End Try
    End Sub


    ''' <summary>
    ''' Stores the statements for one connection: the filter statement goes into Con.FilterStatement
    ''' and the expression filter into GlobalVars.ExpressionFilterStatement. In advanced mode both
    ''' are copied from the editors as the user typed them, instead of being generated. Errors are
    ''' swallowed, which leaves the previous values in place.
    ''' </summary>
    Private Sub CreateStatement(Con As ConnectionSchema, ExcludeConnection As Boolean)
        Try
            If GlobalVars.RunInfo.View.AdvancedFilteringOption = False Then
                GlobalVars.ParametersWithTypes = New List(Of GlobalVars.ParameterOperator)
                Con.FilterStatement = CreateFilterStatement(True, True, Con, ExcludeConnection)
                GlobalVars.ExpressionFilterStatement = CreateFilterStatement(False, False, Con, ExcludeConnection)
            Else
                Con.FilterStatement = txtFilterStatement.Text
                GlobalVars.ExpressionFilterStatement = txtDataSetFilter.Text
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDateOption3_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPivotDateOption3.ItemClick
        Try
            ' The format is applied to the data field of the cell last hit-tested into
            ' PivotHitInfo. If that field is missing, the exception is swallowed and nothing
            ' changes. This option shows the full month name, the day and the year.
            Dim f As PivotGridField = PivotHitInfo.CellInfo.DataField
            f.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            f.CellFormat.FormatString = "MMMM dd yyyy"
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDateOption4_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPivotDateOption4.ItemClick
        Try
            ' This option shows the full month name and the year only.
            Dim f As PivotGridField = PivotHitInfo.CellInfo.DataField
            f.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            f.CellFormat.FormatString = "MMMM yyyy"
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDateOption5_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPivotDateOption5.ItemClick
        Try
            ' This option gives eight digits (year, month, day) with no separators.
            Dim f As PivotGridField = PivotHitInfo.CellInfo.DataField
            f.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            f.CellFormat.FormatString = "yyyyMMdd"
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDateOption6_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPivotDateOption6.ItemClick
        Try
            ' This option gives eight digits (month, day, year) with no separators.
            Dim f As PivotGridField = PivotHitInfo.CellInfo.DataField
            f.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            f.CellFormat.FormatString = "MMddyyyy"
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnNewVariableFilter_Click(sender As System.Object, e As System.EventArgs) Handles btnNewVariableFilter.Click
        Try
            ' The new name takes the number one above the largest numeric suffix among the names
            ' that contain FILTER. With Filter1 and Filter3 present the new filter is Filter4;
            ' with none it is Filter1. Text is removed by upper-casing the name and replacing
            ' FILTER, so only names that become purely numeric count.
            Dim VF As New VDMVariableFilter
            Dim LargestNumberVariable As Integer = 1
            For Filter As Integer = 0 To GlobalVars.RunInfo.View.VariableFilters.Count - 1
                If GlobalVars.RunInfo.View.VariableFilters(Filter).Name.ToUpper.Contains("FILTER") Then
                    If IsNumeric(GlobalVars.RunInfo.View.VariableFilters(Filter).Name.ToUpper.Replace("FILTER", "")) Then
                        Dim VariableNum As Integer = CType(GlobalVars.RunInfo.View.VariableFilters(Filter).Name.ToUpper.Replace("FILTER", ""), Integer)
                        If VariableNum >= LargestNumberVariable Then
                            LargestNumberVariable = VariableNum + 1
                        End If
                    End If
                End If
            Next

            VF.Name = "Filter" & LargestNumberVariable
            ' Setting SelectedItem raises SelectedValueChanged before VF is in the view's
            ' collection, so that handler finds no match. The assignments that follow set the
            ' property grid and the selection state directly.
            lstVariableFilters.Items.Add(VF.Name)

            Me.PropertyGridVariableFilters.SelectedObject = VF
            lstVariableFilters.SelectedItem = VF.Name
            Me.SelectedVariableFilterName = VF.Name
            GlobalVars.SelectedVariableFilter = VF
            GlobalVars.RunInfo.View.VariableFilters.Add(VF)
            GlobalVars.ChangesMade()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnRemoveVariableFilter_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveVariableFilter.Click
        Try
            ' The filter is matched by name, ignoring case under Option Compare Text. Only the
            ' first match is removed, from both the list box and the view's collection.
            If lstVariableFilters.SelectedItem IsNot Nothing Then
                For i As Integer = 0 To GlobalVars.RunInfo.View.VariableFilters.Count - 1
                    If GlobalVars.RunInfo.View.VariableFilters(i).Name = lstVariableFilters.SelectedItem.ToString Then
                        lstVariableFilters.Items.Remove(lstVariableFilters.SelectedItem)
                        GlobalVars.RunInfo.View.VariableFilters.RemoveAt(i)
                        Exit For
                    End If
                Next
            End If
            '   If there are no more filters to show we need to get rid of the last view in the property grid
            If lstVariableFilters.Items.Count = 0 Then
                ' The property grid is cleared only when the list becomes empty.
                PropertyGridVariableFilters.SelectedObject = Nothing
            End If
            GlobalVars.ChangesMade()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LstVariableFilters_SelectedValueChanged(sender As Object, e As System.EventArgs) Handles lstVariableFilters.SelectedValueChanged
        ' Selection changes are ignored while updatingBeltalorParameterSettings is set.
        If updatingBeltalorParameterSettings Then
            Exit Sub
        End If
        Try
            ' The library node selection is cleared on every list change that is not suppressed.
            ' The view filter whose name matches the selected item then becomes the selected
            ' filter and is shown in the grid.
            selectedVariableFilterLibraryNode = Nothing
            For i As Integer = 0 To GlobalVars.RunInfo.View.VariableFilters.Count - 1
                If lstVariableFilters.SelectedItem IsNot Nothing AndAlso GlobalVars.RunInfo.View.VariableFilters(i).Name = lstVariableFilters.SelectedItem.ToString Then
                    GlobalVars.SelectedVariableFilter = GlobalVars.RunInfo.View.VariableFilters(i)
                    SelectedVariableFilterName = GlobalVars.SelectedVariableFilter.Name
                    Me.PropertyGridVariableFilters.SelectedObject = GlobalVars.RunInfo.View.VariableFilters(i)
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LstVariableFilters_MouseUp(sender As Object, e As MouseEventArgs) Handles lstVariableFilters.MouseUp
        If e.Button <> MouseButtons.Right Then
            Exit Sub
        End If
        Try
            ' A right-click first selects the item under the pointer, so the menu acts on that
            ' item. A click away from any item gives index -1 and does nothing.
            Dim itemIndex As Integer = lstVariableFilters.IndexFromPoint(e.Location)
            If itemIndex < 0 Then
                Exit Sub
            End If

            lstVariableFilters.SelectedIndex = itemIndex
            Dim vdmFilter As VDMVariableFilter = GetSelectedViewVariableFilter()
            If vdmFilter Is Nothing Then
                Exit Sub
            End If


            ' A new menu is built for each right-click. Disposal is posted with BeginInvoke so it
            ' runs after the Closed event has finished, not inside it.
            Dim menu As New ContextMenuStrip()
            Dim saveLibraryItem As New ToolStripMenuItem("Save to Library", GetParameterSaveMenuImage())
            AddHandler saveLibraryItem.Click, AddressOf CopyVariableFilterToLibrary
            menu.Items.Add(saveLibraryItem)
            AddHandler menu.Closed, Sub(s, args) Me.BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
            menu.Show(lstVariableFilters, e.Location)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub TxtSQLAdvancedDetails_Leave(sender As Object, e As EventArgs) Handles txtSQLAdvancedDetails.Leave
        Try
            ' The caret is saved in LastAdvQueryLocation. The popup stays open only when focus
            ' moves into tvAdvQueryFields, so moving into the suggestion list does not close it.
            GlobalVars.LastAdvQueryLocation = txtSQLAdvancedDetails.Document.CaretPosition
            If Me.ActiveControl IsNot tvAdvQueryFields Then
                CloseAdvancedQueryAutocomplete()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnAddParameter_Click(sender As System.Object, e As System.EventArgs) Handles btnAddParameter.Click
        Try
            ' Parameter names have the form "?ParameterN?"; the question marks are stripped for
            ' number matching and for display. With ?Parameter2? present, the new parameter is
            ' ?Parameter3?. Order is the list box count plus one, which places the new parameter
            ' last.
            Dim P As New ViewParameter
            Dim LargestNumberParameter As Integer = 1
            Dim v As ViewInfo = GlobalVars.RunInfo.ReturnView()
            For Parameter As Integer = 0 To v.Parameters.Count - 1
                If v.Parameters(Parameter).Name.ToUpper.Contains("PARAMETER") Then
                    Dim ParameterReplace As String = v.Parameters(Parameter).Name.ToUpper.Replace("?", "")
                    If IsNumeric(ParameterReplace.ToUpper.Replace("PARAMETER", "")) Then
                        Dim ParameterNum As Integer = ParameterReplace.ToUpper.Replace("PARAMETER", "")
                        If ParameterNum >= LargestNumberParameter Then
                            LargestNumberParameter = ParameterNum + 1
                        End If
                    End If
                End If
            Next

            P.Name = "?Parameter" & LargestNumberParameter & "?"
            P.Order = ViewParameterListbox.Items.Count + 1
            ViewParameterListbox.Items.Add(P.Name.Replace("?", ""))
            v.Parameters.Add(P)
            ParameterGrid.SelectedObject = P
            ViewParameterListbox.SelectedItem = P.Name.Replace("?", "")
            GlobalVars.ChangesMade()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnRemoveParameter_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveParameter.Click
        ' The parameter is found by comparing the selected item with its name stripped of question
        ' marks. With no selection, SelectedItem.ToString throws (when at least one parameter
        ' exists), the exception is swallowed and ChangesMade is not called.
        Try
            Dim v As ViewInfo = GlobalVars.RunInfo.ReturnView()
            For Parameter As Integer = 0 To v.Parameters.Count - 1
                Dim p As ViewParameter = v.Parameters(Parameter)
                If ViewParameterListbox.SelectedItem.ToString = p.Name.Replace("?", "") Then
                    ViewParameterListbox.Items.Remove(p.Name.Replace("?", ""))

                    '   Retrieve the order number
                    Dim rOrder As Integer = 0
                    ' The entry is removed by its full name, and its Order is kept for
                    ' renumbering.
                    For Params As Integer = 0 To v.Parameters.Count - 1
                        If v.Parameters(Params).Name = p.Name Then
                            rOrder = v.Parameters(Params).Order
                            v.Parameters.RemoveAt(Params)
                            Exit For
                        End If
                    Next

                    '   In order to keep the ordering of the parameters in sync we decrement the Order number of the Parameters after the one we just deleted
                    For ParamsOrder As Integer = 0 To v.Parameters.Count - 1
                        ' Later parameters move up one place so Order stays continuous. Removing
                        ' Order 2 from 1, 2, 3 leaves 1, 2.
                        If v.Parameters(ParamsOrder).Order > rOrder Then
                            v.Parameters(ParamsOrder).Order = v.Parameters(ParamsOrder).Order - 1
                        End If
                    Next

                    ' The outer loop must stop here because the Parameters collection was changed
                    ' inside it.
                    Exit For
                End If
            Next
            ' The property grid is cleared only when no parameters remain in the list box.
            If ViewParameterListbox.Items.Count = 0 Then
                ParameterGrid.SelectedObject = Nothing
            End If
            GlobalVars.ChangesMade() 'param remove
        Catch ex As Exception
        End Try
    End Sub


End Class
