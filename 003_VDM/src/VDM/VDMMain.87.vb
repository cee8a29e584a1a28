' Handles ribbon buttons and editor events on the main form. It builds SQL filter text into the
' filter editors or onto a connection schema, and sets date display formats on a pivot grid data
' field chosen through stored hit info. It also keeps the variable-filter and parameter list boxes
' in step with the view's collections, and carries a table alias rename into the linking panel and
' every link record. Matching is by name, so the fields oldname and oldTable hold the last known
' name and must be updated after each rename. The Text compare option makes every = and <> string
' test in this file case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports System.IO.File
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraCharts
Imports System.Collections.Generic
Imports DevExpress.DataAccess.ConnectionParameters
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports DevExpress.Data.PivotGrid


Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Fields"

    ''' <summary>
    ''' Hit info whose CellInfo.DataField the pivot date-format buttons reformat; when it is
    ''' Nothing, the handlers' Catch absorbs the resulting error and nothing changes.
    ''' </summary>
    Private _PivotGridHitInfo As DevExpress.XtraPivotGrid.PivotGridHitInfo

#End Region

#Region "Main Ribbon Buttons"

    ''' <summary>
    ''' Puts a prompt into the third column (index 2) of the focused filter node, then focuses the
    ''' tree so the user can type over it; with no focused node the Catch swallows the error.
    ''' </summary>
    Private Sub btnAtTodayXYearsAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtTodayXYearsAgo.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "Enter # of years to search back from today for records.")
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The search runs only outside View of View mode, and the statements are built before
    ''' VDMInitiateSearch runs. Data type images are applied last, to the detail binding table and
    ''' the summary binding table.
    ''' </summary>
    Private Sub btnViewSqlQuery_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewSqlQuery.ItemClick
        If VDMView.TotalView.IsVoV = False Then
            VDMView.MainSearch = True
            SetAndCreateStatement()
            VDMInitiateSearch()
            ApplyDetailDataTypeImages(VDMView.UserControl.BindingTableFiltered)
            ApplySummaryDataTypeImages(VDMView.TotalViewBuildBindingTable)
        Else
            Dim result As DialogResult = XtraMessageBox.Show("This option is not available in the View of View mode.")
        End If
    End Sub

    ''' <summary>
    ''' Regenerates both filter editors from VDMInitiateSQLScript unless advanced filtering is on,
    ''' in which case the editors keep the user's own text. BeginUpdate and EndUpdate are paired,
    ''' and the Catch repeats EndUpdate so a failed build does not leave the editors frozen.
    ''' </summary>
    Public Sub SetAndCreateStatement()
        Try
            Dim ConnectSchema As ConnectionSchema = VDMView.UserControl.ReturnConnection(VDMView.UserControl.SelectedConnection)
            If VDMView.TotalView.View.AdvancedFilteringOption = False Then
                txtFilterStatement.BeginUpdate()
                txtDataSetFilter.BeginUpdate()
                FilterStatements = New List(Of FilterStatementItem)
                BuildDataSetsInLineWithFilter = False

                ' With several databases, one script per connection is concatenated under a
                ' header. For connections A and B the result is "A Filtered Result", A's script, a
                ' blank line, then "B Filtered Result", B's script, a blank line.
                If ViewMapOfMaps.MultipleDatabase = True Then
                    Dim Conns As List(Of String) = GetAllConnectionsfromFiltering()
                    Dim FilterString As String = ""
                    If Conns.Count > 1 Then
                        For i1 = 0 To Conns.Count - 1
                            Dim additionalstring As String = Conns(i1) & " Filtered Result" & ControlChars.NewLine & VDMInitiateSQLScript(True, True, VDMView.UserControl.ReturnConnection(Conns(i1)), True) & ControlChars.NewLine & ControlChars.NewLine
                            FilterString = FilterString + additionalstring
                        Next
                    Else
                        FilterString = VDMInitiateSQLScript(True, True, ConnectSchema, True)
                    End If
                    txtFilterStatement.Text = FilterString
                    ' For more than one connection, the dataset filter is built against an empty
                    ' ConnectionSchema with the last argument False, and the in-line flag is
                    ' raised. For a single connection it matches the single-database path.
                    If Conns.Count > 1 Then
                        BuildDataSetsInLineWithFilter = True
                        txtDataSetFilter.Text = VDMInitiateSQLScript(True, True, New ConnectionSchema(), False)
                    Else
                        txtDataSetFilter.Text = VDMInitiateSQLScript(False, False, ConnectSchema, True)
                    End If
                Else
                    txtFilterStatement.Text = VDMInitiateSQLScript(True, True, ConnectSchema, True)
                    txtDataSetFilter.Text = VDMInitiateSQLScript(False, False, ConnectSchema, True)
                End If
                ' The expression panel is hidden when the in-line flag is off. It is shown only
                ' when the flag is on and the dataset filter has text; when the flag is on and the
                ' text is empty, the visibility is left as it was.
                If BuildDataSetsInLineWithFilter = False Then
                    PanelExpressionFilter.Visible = False
                Else
                    If txtDataSetFilter.Text <> "" Then
                        PanelExpressionFilter.Visible = True
                    End If
                End If

                txtFilterStatement.EndUpdate()
                txtDataSetFilter.EndUpdate()
            Else
                ' Advanced mode always shows the panel and sizes the dataset filter editor to a
                ' third of tbFSGS's height.
                PanelExpressionFilter.Visible = True
                txtDataSetFilter.Height = tbFSGS.Height / 3
            End If
        Catch ex As Exception
            txtFilterStatement.EndUpdate()
            txtDataSetFilter.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same pair of scripts as SetAndCreateStatement without touching the editors. The
    ''' filter script is stored on the given schema and the dataset script in DataFilterStatement.
    ''' In advanced mode the editors' current text is copied instead.
    ''' </summary>
    Private Sub SetAndCreateStatementV2(ByVal ViewConnectionSchema As ConnectionSchema, ByVal BuildDataSetsInLineWithFilters As Boolean)
        Try
            If VDMView.TotalView.View.AdvancedFilteringOption = False Then
                FilterStatements = New List(Of FilterStatementItem)
                ViewConnectionSchema.FilterStatement = VDMInitiateSQLScript(True, True, ViewConnectionSchema, BuildDataSetsInLineWithFilters)
                DataFilterStatement = VDMInitiateSQLScript(False, False, ViewConnectionSchema, BuildDataSetsInLineWithFilters)
            Else
                ViewConnectionSchema.FilterStatement = txtFilterStatement.Text
                DataFilterStatement = txtDataSetFilter.Text
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Pivot Table Date Option Buttons"

    ''' <summary>
    ''' Formats the clicked data field as a date using the long date pattern returned by
    ''' GetRegionalInfoLongDateFormat.
    ''' </summary>
    Private Sub btnPivotDateOption3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotDateOption3.ItemClick
        Try
            Dim opField As DevExpress.XtraPivotGrid.PivotGridField = _PivotGridHitInfo.CellInfo.DataField
            opField.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            opField.CellFormat.FormatString = GetRegionalInfoLongDateFormat()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub btnPivotDateOption4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotDateOption4.ItemClick
        Try
            Dim opField As DevExpress.XtraPivotGrid.PivotGridField = _PivotGridHitInfo.CellInfo.DataField
            opField.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            ' "D" is the .NET standard long date pattern of the current culture.
            opField.CellFormat.FormatString = "D"
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnPivotDateOption5_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotDateOption5.ItemClick
        Try
            Dim opField As DevExpress.XtraPivotGrid.PivotGridField = _PivotGridHitInfo.CellInfo.DataField
            opField.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            ' "d" is the .NET standard short date pattern of the current culture.
            opField.CellFormat.FormatString = "d"
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnPivotDateOption6_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPivotDateOption6.ItemClick
        Try
            Dim opField As DevExpress.XtraPivotGrid.PivotGridField = _PivotGridHitInfo.CellInfo.DataField
            opField.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            ' Shows only the four-digit year followed by the separator from DateSeperator.
            opField.CellFormat.FormatString = "yyyy" & DateSeperator()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Variable Filtering"

    ''' <summary>
    ''' Name of the selected variable filter as last seen; a difference from the current name tells
    ''' the grid handler that a rename happened.
    ''' </summary>
    Dim oldname As String

    ''' <summary>
    ''' The new number is one above the highest numeric suffix among existing "Variable Filter"
    ''' names, so gaps are never reused. For "Variable Filter 2" and "Variable Filter 5", the
    ''' remainders " 2" and " 5" are numeric, numbervar becomes 6, and the name is "Variable Filter
    ''' 6".
    ''' </summary>
    Private Sub btnNewVariableFilter_Click(sender As Object, e As EventArgs) Handles btnNewVariableFilter.Click
        Try
            Dim newvariablefilter As New VDMVariableFilter()
            Dim numbervar As Integer = 1
            For i = 0 To TotalView.View.VariableFilters.Count - 1
                If TotalView.View.VariableFilters(i).Name.ToUpper.Contains("VARIABLE FILTER") Then
                    If IsNumeric(TotalView.View.VariableFilters(i).Name.ToUpper.Replace("VARIABLE FILTER", "")) Then
                        Dim variable As Integer = TotalView.View.VariableFilters(i).Name.ToUpper.Replace("VARIABLE FILTER", "")
                        If variable >= numbervar Then
                            numbervar = variable + 1
                        End If
                    End If
                End If
            Next
            newvariablefilter.Name = "Variable Filter " & numbervar
            lstVariableFilters.Items.Add(newvariablefilter.Name)
            PropertyGridVariableFilters.SelectedObject = newvariablefilter
            ' Selecting the list item happens before the filter joins the collection, so the
            ' selection handler's name lookup cannot find it yet; that is why
            ' SelectedVariableFilter and oldname are set directly here.
            lstVariableFilters.SelectedItem = newvariablefilter.Name
            oldname = newvariablefilter.Name
            SelectedVariableFilter = newvariablefilter
            TotalView.View.VariableFilters.Add(newvariablefilter)
            SetRibbonStateByREadingDataViews()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first filter whose name equals the selected list text, with case ignored. Exit
    ''' For is needed because RemoveAt shifts the later indices.
    ''' </summary>
    Private Sub btnRemoveVariableFilter_Click(sender As Object, e As EventArgs) Handles btnRemoveVariableFilter.Click
        Try
            If lstVariableFilters.SelectedItem IsNot Nothing Then
                For i = 0 To TotalView.View.VariableFilters.Count - 1
                    If TotalView.View.VariableFilters(i).Name = lstVariableFilters.SelectedItem.ToString Then
                        lstVariableFilters.Items.Remove(lstVariableFilters.SelectedItem)
                        TotalView.View.VariableFilters.RemoveAt(i)
                        Exit For
                    End If
                Next
            End If
            ' Once the list is empty, the property grid is cleared so it does not keep editing a
            ' removed filter.
            If lstVariableFilters.Items.Count = 0 Then
                PropertyGridVariableFilters.SelectedObject = Nothing
            End If
            SetRibbonStateByREadingDataViews()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps the selected list text back to its filter object by name, with the first match winning.
    ''' It also records the name in oldname for rename detection.
    ''' </summary>
    Private Sub lstVariableFilters_SelectedValueChanged(sender As Object, e As EventArgs) Handles lstVariableFilters.SelectedValueChanged
        Try
            For i = 0 To TotalView.View.VariableFilters.Count - 1
                If lstVariableFilters.SelectedItem IsNot Nothing Then
                    If TotalView.View.VariableFilters(i).Name = lstVariableFilters.SelectedItem.ToString Then
                        SelectedVariableFilter = TotalView.View.VariableFilters(i)
                        oldname = SelectedVariableFilter.Name
                        PropertyGridVariableFilters.SelectedObject = TotalView.View.VariableFilters(i)
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Advanced Filtering"

    Private Sub txtSQLAdvancedDetails_Leave(sender As Object, e As EventArgs) Handles txtSQLAdvancedDetails.Leave
        Try
            ' The caret position is saved on leaving the editor. The field tree stays visible only
            ' when focus moved into the tree itself.
            LastCarrotLocation = txtSQLAdvancedDetails.Document.CaretPosition
            If Me.ActiveControl IsNot tvAdvQueryFields Then
                tvAdvQueryFields.Visible = False
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Parameters"

    Private Sub btnAddParameter_Click(sender As Object, e As EventArgs) Handles btnAddParameter.Click
        Try
            Dim newParameter As New ViewParameter()
            Dim numbervar As Integer = 1
            Dim ViewInfo As ViewInfo = TotalView.ReturnView()
            For i = 0 To ViewInfo.Parameters.Count - 1
                If ViewInfo.Parameters(i).Name.ToUpper.Contains("PARAMETER") Then
                    Dim Something As String = ViewInfo.Parameters(i).Name.ToUpper.Replace("@", "")
                    If IsNumeric(Something.ToUpper.Replace("PARAMETER", "")) Then
                        Dim variable As Integer = Something.ToUpper.Replace("PARAMETER", "")
                        If variable >= numbervar Then
                            numbervar = variable + 1
                        End If
                    End If
                End If
            Next
            newParameter.Name = "@Parameter" & numbervar & "@"
            ' Order is 1-based and equals the list position the new parameter is about to take.
            newParameter.Order = ViewParameterListbox.Items.Count + 1
            Dim order As Integer = ViewParameterListbox.Items.Add(newParameter.Name.Replace("@", ""))
            ViewInfo.Parameters.Add(newParameter)
            ParameterGrid.SelectedObject = newParameter

            ViewParameterListbox.SelectedItem = newParameter.Name.Replace("@", "")
            SetRibbonStateByREadingDataViews()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Finds the parameter shown by the selected list entry, removes its list item, then removes
    ''' the first collection entry with that name and remembers its Order.
    ''' </summary>
    Private Sub btnRemoveParameter_Click(sender As Object, e As EventArgs) Handles btnRemoveParameter.Click
        Try
            Dim ViewInfo As ViewInfo = TotalView.ReturnView()
            For i = 0 To ViewInfo.Parameters.Count - 1
                Dim selparam As ViewParameter = ViewInfo.Parameters.Item(i)
                If ViewParameterListbox.SelectedItem.ToString = selparam.Name.Replace("@", "") Then
                    ViewParameterListbox.Items.Remove(selparam.Name.Replace("@", ""))
                    Dim orderr As Integer = 0
                    For j = 0 To ViewInfo.Parameters.Count - 1
                        If ViewInfo.Parameters(j).Name = selparam.Name Then
                            orderr = ViewInfo.Parameters(j).Order
                            ViewInfo.Parameters.RemoveAt(j)
                            Exit For
                        End If
                    Next
                    ' Later parameters move down one place so the orders stay contiguous; removing
                    ' order 2 from orders 1, 2, 3 leaves 1, 2.
                    For p1 = 0 To ViewInfo.Parameters.Count - 1
                        If ViewInfo.Parameters(p1).Order > orderr Then
                            ViewInfo.Parameters(p1).Order = ViewInfo.Parameters(p1).Order - 1
                        End If
                    Next
                    Exit For
                End If
            Next
            ' With no parameters left, the grid is cleared so it does not point at a removed
            ' parameter.
            If ViewParameterListbox.Items.Count = 0 Then
                ParameterGrid.SelectedObject = Nothing
            End If
            SetRibbonStateByREadingDataViews()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PropertyGridVariableFilters_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridVariableFilters.CellValueChanged
        Try
            ' A name edited in the grid is copied to the selected list entry, since the list is
            ' matched to filters by name text.
            If SelectedVariableFilter.Name <> oldname Then
                lstVariableFilters.Items(lstVariableFilters.SelectedIndex) = SelectedVariableFilter.Name
                oldname = SelectedVariableFilter.Name
            End If
            SetRibbonStateByREadingDataViews()
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Linking"

    ''' <summary>
    ''' Alias of the selected table before the current edit. It is also the Name of that table's
    ''' control inside PanelLinking.
    ''' </summary>
    Dim oldTable As String

    ''' <summary>
    ''' A table alias rename is carried into the linking panel and the link records. The control is
    ''' found under the old alias and renamed first, so the lookup by the new alias afterwards can
    ''' reach its label.
    ''' </summary>
    Private Sub PropertyGridTable_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridTable.CellValueChanged
        Try
            If selectedTable.TableAlias <> oldTable Then
                PanelLinking.Controls(oldTable).Tag = selectedTable.TableAlias
                PanelLinking.Controls(oldTable).Name = selectedTable.TableAlias
                For i = 0 To PanelLinking.Controls(selectedTable.TableAlias).Controls.Count - 1
                    If TypeOf PanelLinking.Controls(selectedTable.TableAlias).Controls(i) Is LabelControl Then
                        PanelLinking.Controls(selectedTable.TableAlias).Controls(i).Text = selectedTable.TableAlias
                        Exit For
                    End If
                Next

                ' Every link, whether it names the table as source or destination, is redirected
                ' from the old alias to the new one so no link points at a stale name.
                For i = 0 To TotalView.View.VDMSourceTables.Count - 1
                    For x = 0 To TotalView.View.VDMSourceTables(i).Links.Count - 1
                        If TotalView.View.VDMSourceTables(i).Links(x).DestinationTable = oldTable Then
                            TotalView.View.VDMSourceTables(i).Links(x).DestinationTable = selectedTable.TableAlias
                        End If
                        If TotalView.View.VDMSourceTables(i).Links(x).SourceTable = oldTable Then
                            TotalView.View.VDMSourceTables(i).Links(x).SourceTable = selectedTable.TableAlias
                        End If
                    Next
                Next

                ' oldTable must be updated before the next edit, or the next rename would look up
                ' a control name that no longer exists.
                oldTable = selectedTable.TableAlias
                ReDrawTable(selectedTable)
                PanelLinking.Invalidate()
            End If
            SetRibbonStateByREadingDataViews()
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
End Namespace
