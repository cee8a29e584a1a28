' Handles the ribbon buttons that remove unbound columns from the detail and summary grid views
' and that add a new summary expression column. Adding works in stages: it saves the summary
' view's filter and sort entries, asks for a name and connection, adds an unbound column and opens
' the expression editor. If an expression was entered, it stores the expression, registers it as a
' report field, rebuilds the summary table, restores the filter and sorting and refreshes the
' expression tree. Option Compare Text makes string comparisons such as "Yes" and "@VDMEX"
' case-insensitive.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Table the summary grid is rebound to once a new expression column has been added to the
    ''' data.
    ''' </summary>
    Public SummaryBindingTable As DataTable
    ''' <summary>
    ''' Field name of the column the two remove handlers act on; it is read in this file but never
    ''' assigned here, so it must be set before either button is used.
    ''' </summary>
    Dim SelectedColumnName As String

    ''' <summary>
    ''' Only columns whose UnboundType is not Bound are removed, because bound columns come from the
    ''' data source itself. SelectedColumnName must match a column in the detail view.
    ''' </summary>
    Private Sub BtnRemoveUnboundColumn_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRemoveUnboundColumn.ItemClick
        If GlobalVars.DvgReportResultsColumnView.Columns(SelectedColumnName).UnboundType <> DevExpress.Data.UnboundColumnType.Bound Then
            Dim OldColumn = GlobalVars.DvgReportResultsColumnView.Columns(SelectedColumnName)
            GlobalVars.DvgReportResultsColumnView.Columns.Remove(OldColumn)
        Else
            DevExpress.XtraEditors.XtraMessageBox.Show("The selected column is not an unbound column.")
        End If
    End Sub

    ''' <summary>
    ''' Same check as the detail handler, applied to the summary view; SelectedColumnName must match
    ''' a column in that view.
    ''' </summary>
    Private Sub BtnSummaryRemoveUnboundColumn_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSummaryRemoveUnboundColumn.ItemClick
        If GlobalVars.DvgSummaryView.Columns(SelectedColumnName).UnboundType <> DevExpress.Data.UnboundColumnType.Bound Then
            Dim OldColumn = GlobalVars.DvgSummaryView.Columns(SelectedColumnName)
            GlobalVars.DvgSummaryView.Columns.Remove(OldColumn)
        Else
            DevExpress.XtraEditors.XtraMessageBox.Show("The selected column is not an unbound column.")
        End If
    End Sub

    Private Sub BtnAddColumnSummary_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAddColumnSummary.ItemClick
        Try
            Dim InputWindow As New VDMExpressionInputBox
            InputWindow.HeaderTitle = "Enter Expression Name"
            Dim ConnectionList As List(Of String) = RetrieveReportConnections()
            ' The filter is saved now because the steps that re-create the columns and clear
            ' sorting would otherwise lose it.
            Dim FilterString As String = GlobalVars.DvgSummaryView.ActiveFilterString
            Dim SaveGroupings As List(Of GlobalVars.VDMGridGroupCollection) = New List(Of GlobalVars.VDMGridGroupCollection)
            ' Each sort entry is saved by field name, not by column object, because
            ' PopulateColumns later re-creates the columns. A merged entry becomes one collection
            ' whose Columns list holds each linked field and its order. A plain entry leaves
            ' Columns empty, and the restore loops test for exactly that.
            For i = 0 To GlobalVars.DvgSummaryView.SortInfo.Count - 1
                If TypeOf GlobalVars.DvgSummaryView.SortInfo(i) Is DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo Then
                    Dim MultipleColumn As DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo = GlobalVars.DvgSummaryView.SortInfo(i)
                    Dim MainGroup As GlobalVars.VDMGridGroupCollection = New GlobalVars.VDMGridGroupCollection
                    MainGroup.Column = GlobalVars.DvgSummaryView.SortInfo(i).Column.FieldName
                    MainGroup.SortOrder = GlobalVars.DvgSummaryView.SortInfo(i).SortOrder
                    For x = 0 To MultipleColumn.Columns.Count - 1
                        Dim LinkedColumns As GlobalVars.VDMGridGroup = New GlobalVars.VDMGridGroup
                        LinkedColumns.Column = MultipleColumn.Columns(x).FieldName
                        LinkedColumns.SortOrder = MultipleColumn.Columns(x).SortOrder
                        MainGroup.Columns.Add(LinkedColumns)
                    Next
                    SaveGroupings.Add(MainGroup)
                Else
                    Dim SingleColumnGroup As GlobalVars.VDMGridGroupCollection = New GlobalVars.VDMGridGroupCollection
                    SingleColumnGroup.Column = GlobalVars.DvgSummaryView.SortInfo(i).Column.FieldName
                    SingleColumnGroup.SortOrder = GlobalVars.DvgSummaryView.SortInfo(i).SortOrder
                    SaveGroupings.Add(SingleColumnGroup)
                End If
            Next
            ' The profile list shows every connection only when there is more than one and
            ' MultipleDatabase is on. Otherwise it holds just the selected connection, which is
            ' preselected in both cases.
            If ConnectionList.Count > 1 AndAlso GlobalVars.VDMSettings.MultipleDatabase = True Then
                For i = 0 To ConnectionList.Count - 1
                    InputWindow.cmbProfiles.Properties.Items.Add(ConnectionList(i))
                Next
            Else
                InputWindow.cmbProfiles.Properties.Items.Add(GlobalVars.AppConnections.SelectedConnection)
            End If
            InputWindow.cmbProfiles.EditValue = GlobalVars.AppConnections.SelectedConnection
            InputWindow.ShowDialog()
            ' An empty name ends the handler without touching the grid.
            If InputWindow.InputValue <> "" Then
                Dim FieldName As New ReportField
                Dim ConnectionSelected As String = InputWindow.cmbProfiles.SelectedItem.ToString
                ' The columns are rebuilt and sorting is cleared, then the global view reference
                ' is pointed back at the grid's MainView so the code below works on the current
                ' view.
                dvgSummary.MainView.PopulateColumns()
                GlobalVars.DvgSummaryView.ClearSorting()
                GlobalVars.DvgSummaryView = dvgSummary.MainView
                ' The column's field name and caption carry the "@VDMEX." prefix, so a name of
                ' Margin gives "@VDMEX.Margin". The width is 50 scaled by widthscale.
                Dim SumColumn As DevExpress.XtraGrid.Columns.GridColumn = New DevExpress.XtraGrid.Columns.GridColumn() With {.FieldName = "@VDMEX." & InputWindow.InputValue, .UnboundType = DevExpress.Data.UnboundColumnType.Object, .Visible = True}
                SumColumn.Caption = SumColumn.FieldName.ToString
                SumColumn.Width = 50 * GlobalVars.widthscale
                GlobalVars.DvgSummaryView.Columns.Add(SumColumn)
                dvgSummary.DataSource = GlobalVars.DvgSummaryView.DataSource
                ' An UnboundExpression that is still empty after the editor closes counts as a
                ' cancel and goes to the removal branch below.
                GlobalVars.DvgSummaryView.ShowUnboundExpressionEditor(SumColumn)
                If SumColumn.UnboundExpression <> "" Then
                    Dim ExpressionName As String = InputWindow.InputValue
                    Dim NewSummaryField As VDMExpression = New VDMExpression
                    NewSummaryField.Name = ExpressionName
                    NewSummaryField.DetailExpression = False
                    NewSummaryField.SummaryExpression = True
                    NewSummaryField.DataType = InputWindow.DataType
                    NewSummaryField.Expression = SumColumn.UnboundExpression
                    ' With embedding on, the expression is stored in the view and written to a
                    ' local file only if the user answers Yes. With embedding off, it is always
                    ' written to a file.
                    If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                        GlobalVars.RunInfo.View.EmbededExpressions.Add(NewSummaryField)
                        Dim addToLocal = New VDMYesNoMessageBox
                        addToLocal.LabelControl1.Text = "Would you like to add to the local expressions?"
                        addToLocal.YesNoType = "Add Expression"
                        addToLocal.ShowDialog()
                        If addToLocal.Response = "Yes" Then
                            If System.IO.Directory.Exists(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(ConnectionSelected)) = False Then
                                System.IO.Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(ConnectionSelected))
                            End If
                            ' The file path is DefaultFormulasDirectory joined directly to the
                            ' database name, then "\" and the expression name with ".vdmex". The
                            ' writer replaces any existing file of the same name.
                            Dim ReportFormula As System.IO.StreamWriter = New System.IO.StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(ConnectionSelected) & "\" & ExpressionName & ".vdmex")
                            ' The fields are separated by "!!" in this order: detail flag False,
                            ' summary flag True, expression text, data type. This matches the
                            ' DetailExpression and SummaryExpression values set above.
                            ReportFormula.Write("!!False!!True!!" & SumColumn.UnboundExpression & "!!" & InputWindow.DataType & "!!")
                            ReportFormula.Close()
                        End If
                    Else
                        If System.IO.Directory.Exists(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(ConnectionSelected)) = False Then
                            System.IO.Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(ConnectionSelected))
                        End If
                        Dim ReportFormula As System.IO.StreamWriter = New System.IO.StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(ConnectionSelected) & "\" & ExpressionName & ".vdmex")
                        ReportFormula.Write("!!False!!True!!" & SumColumn.UnboundExpression & "!!" & InputWindow.DataType & "!!")
                        ReportFormula.Close()
                    End If
                    ' Whichever storage branch ran, the expression is registered in
                    ' ViewExpressions, in ExpressionFields under its prefixed name and in
                    ' ReportFields.
                    GlobalVars.RunInfo.View.ViewExpressions.Add(NewSummaryField)
                    GlobalVars.ExpressionFields.Add("@VDMEX." & ExpressionName)
                    FieldName.Field = ExpressionName
                    FieldName.Table = "@VDMEX"
                    ' The connection is stored on the field only in multi-database mode with more
                    ' than one connection. Otherwise it is left blank.
                    If ConnectionList.Count > 1 AndAlso GlobalVars.VDMSettings.MultipleDatabase = True Then
                        FieldName.Connection = ConnectionSelected
                    Else
                        FieldName.Connection = ""

                    End If
                    FieldName.Type = "Expression"
                    GlobalVars.RunInfo.View.ReportFields.Add(FieldName)
                    Call FieldName.InsertToList(True, GlobalVars.RunInfo.View)
                    ' Type.GetType must be able to resolve the chosen data type name, for example
                    ' System.Decimal, for the new data column to get its type.
                    Dim newColumn As New DataColumn With {
                            .ColumnName = "@VDMEX." & ExpressionName,
                            .DataType = Type.GetType(InputWindow.DataType)
                        }
                    ' A DataTable source is used as it is, while a DataView is first copied with
                    ' ToTable. Count - 1 is the index of the column just added. Any other kind of
                    ' source leaves dtSummary unchanged.
                    If TypeOf dvgSummary.DataSource Is DataTable Then
                        Dim sourceDataTable As DataTable = DirectCast(dvgSummary.DataSource, DataTable)
                        GlobalVars.dtSummary = AddColumnToTable(sourceDataTable, GlobalVars.DvgSummaryView, GlobalVars.DvgSummaryView.Columns.Count - 1, newColumn)
                    ElseIf TypeOf dvgSummary.DataSource Is DataView Then
                        Dim sourceDataTable As DataTable = dvgSummary.DataSource.ToTable
                        GlobalVars.dtSummary = AddColumnToTable(sourceDataTable, GlobalVars.DvgSummaryView, GlobalVars.DvgSummaryView.Columns.Count - 1, newColumn)
                    End If
                    Me.SummaryBindingTable = Nothing
                    Me.SummaryBindingTable = GlobalVars.dtSummary

                    ' The saved filter and sort entries are applied again by looking up each saved
                    ' field name in the re-created column collection.
                    GlobalVars.DvgSummaryView.ActiveFilterString = FilterString
                    For i = 0 To SaveGroupings.Count - 1
                        If SaveGroupings(i).Columns.Count > 0 Then
                            Dim ColumnList As List(Of DevExpress.XtraGrid.Columns.GridColumn) = New List(Of DevExpress.XtraGrid.Columns.GridColumn)
                            Dim SortByList As List(Of DevExpress.Data.ColumnSortOrder) = New List(Of DevExpress.Data.ColumnSortOrder)
                            For x = 0 To SaveGroupings(i).Columns.Count - 1
                                ColumnList.Add(GlobalVars.DvgSummaryView.Columns(SaveGroupings(i).Columns(x).Column))
                                SortByList.Add(SaveGroupings(i).Columns(x).SortOrder)
                            Next
                            Dim NewMergeInfo As DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo = New DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo(ColumnList.ToArray, SortByList.ToArray)
                            GlobalVars.DvgSummaryView.SortInfo.Add(NewMergeInfo)
                        Else
                            GlobalVars.DvgSummaryView.SortInfo.Add(GlobalVars.DvgSummaryView.Columns(SaveGroupings(i).Column), SaveGroupings(i).SortOrder)
                        End If
                    Next
                    ' After formatting and saving the layout stream, the global view reference is
                    ' refreshed and the grid is rebound to the new table before changes are
                    ' flagged.
                    Call FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                    Call SaveSummaryDvgStream()
                    GlobalVars.DvgSummaryView = dvgSummary.MainView
                    dvgSummary.DataSource = Me.SummaryBindingTable
                    GlobalVars.ChangesMade()
                    ' In multi-database mode, the "@VDMEX" child under the chosen connection's
                    ' tree node is cleared and reloaded. In single mode, the "@VDMEX" node is
                    ' found directly and reloaded from the selected connection.
                    Dim ExpressionNode As TreeListNode = tvFiles.FindNodeByFieldValue("Tables", ConnectionSelected)
                    If GlobalVars.VDMSettings.MultipleDatabase = True Then
                        If ExpressionNode IsNot Nothing Then
                            For j = 0 To ExpressionNode.Nodes.Count - 1
                                If ExpressionNode.Nodes(j).GetDisplayText(0) = "@VDMEX" Then
                                    Dim ExpressionNodeText As TreeListNode = ExpressionNode.Nodes(j)
                                    ExpressionNodeText.Nodes.Clear()
                                    Call PopulateTables.UpdateLoadExpressions(GlobalVars.AppConnections.ReturnConnection(ConnectionSelected), ExpressionNodeText)

                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        Dim ExpressionNodeText As TreeListNode = tvFiles.FindNodeByFieldValue("Tables", "@VDMEX")
                        ExpressionNodeText.Nodes.Clear()
                        Call PopulateTables.UpdateLoadExpressions(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), ExpressionNodeText)
                    End If
                Else
                    ' On cancel, the temporary column is removed and the saved filter and sorting
                    ' are restored, so the grid returns to how it was before the handler ran.
                    GlobalVars.DvgSummaryView.Columns.Remove(SumColumn)
                    GlobalVars.DvgSummaryView.ActiveFilterString = FilterString
                    For i = 0 To SaveGroupings.Count - 1
                        If SaveGroupings(i).Columns.Count > 0 Then
                            Dim ColumnList As List(Of DevExpress.XtraGrid.Columns.GridColumn) = New List(Of DevExpress.XtraGrid.Columns.GridColumn)
                            Dim SortByList As List(Of DevExpress.Data.ColumnSortOrder) = New List(Of DevExpress.Data.ColumnSortOrder)
                            For x = 0 To SaveGroupings(i).Columns.Count - 1
                                ColumnList.Add(GlobalVars.DvgSummaryView.Columns(SaveGroupings(i).Columns(x).Column))
                                SortByList.Add(SaveGroupings(i).Columns(x).SortOrder)
                            Next
                            Dim NewMergeInfo As DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo = New DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo(ColumnList.ToArray, SortByList.ToArray)
                            GlobalVars.DvgSummaryView.SortInfo.Add(NewMergeInfo)
                        Else
                            GlobalVars.DvgSummaryView.SortInfo.Add(GlobalVars.DvgSummaryView.Columns(SaveGroupings(i).Column), SaveGroupings(i).SortOrder)
                        End If
                    Next
                    Call FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                    Call SaveSummaryDvgStream()
                End If
                ' Both the saved and the cancelled path refresh the expression and formula
                ' parameters and the data type images from SummaryBindingTable.
                PopulateExpressionAndFormulaParameters(GlobalVars.RunInfo.View)
                ApplySummaryDataTypeImages(Me.SummaryBindingTable)
            End If
        Catch ex As Exception
            ' Any exception is logged with code 3130 and shown to the user. Steps that finished
            ' before the failure, such as files written or fields added, stay in place.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error editing expression. " & ex.Message, False, "", "Error", 3130, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            DevExpress.XtraEditors.XtraMessageBox.Show("Error creating expression.  " & ex.Message)
        End Try
    End Sub

End Class
