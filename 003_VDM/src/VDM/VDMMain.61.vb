' Option Compare Text makes every string comparison in this part of VDMMain ignore case, including
' "<Separator>", "Yes", "Expressions" and the empty-name checks. The file handles three events on
' the main form: adding a user expression column to the results grid, drawing separator items in
' the filter field list, and exporting the grid to xlsx. Adding an expression first saves the
' grid's filter and sort. It then asks for a name and profile, lets the user write the expression,
' records it on the master view and in a formulas file, and rebinds the grid to a rebuilt table.
' Finally it restores the filter and sort and reloads the Expressions tree node.
Option Compare Text

Imports VDMSharedDB
Imports DevExpress.XtraExport
Imports VDMDashboards
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraEditors.Spell
Imports DevExpress.XtraPrinting
Imports DevExpress.Export
Imports DevExpress.Utils
Imports System.Windows.Forms
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.PivotGrid
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraNavBar
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DevExpress.XtraBars
Imports System.Buffers
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraBars.Ribbon.ViewInfo
Imports DevExpress.XtraEditors
Imports DevExpress.Skins

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private cNewFilterValue As String
    ''' <summary>
    ''' The sequence matters: the filter and sort are captured first because PopulateColumns and
    ''' ClearSorting below throw them away, and they are reapplied only after the rebind, on the new
    ''' column objects.
    ''' </summary>
    Private Sub btnAddColumnDetails_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAddColumnDetails.ItemClick
        Try
            Dim frmExpression As New VDMExpressionInputBox()
            frmExpression.HeaderTitle = "Expression Name"
            Dim cProfiles As List(Of String) = GetConnectionProfiles()
            ' This is saved as text and reassigned on both the success and cancel paths.
            Dim cFilter As String = DvgReportResultsColumnView.ActiveFilterString

            ' Sort columns are stored by field name, not as column objects, because the columns
            ' are recreated before the sort is restored. For example, a sort on A ascending and
            ' then merged (B descending, C ascending) gives two SortCriteria, and the second one
            ' holds two SortCriteriaMerged entries.
            Dim SortList As New List(Of SortCriteria)
            For i = 0 To DvgReportResultsColumnView.SortInfo.Count - 1
                If TypeOf (DvgReportResultsColumnView.SortInfo(i)) Is GridMergedColumnSortInfo Then
                    Dim msg As GridMergedColumnSortInfo = DirectCast(DvgReportResultsColumnView.SortInfo(i), GridMergedColumnSortInfo)
                    Dim _SortCriteria As New SortCriteria()
                    _SortCriteria.Column = DvgReportResultsColumnView.SortInfo(i).Column.FieldName
                    _SortCriteria.SortOrder = DvgReportResultsColumnView.SortInfo(i).SortOrder
                    For c = 0 To msg.Columns.Count - 1
                        Dim _SortCriteria2 As New SortCriteriaMerged
                        _SortCriteria2.Column = msg.Columns(c).FieldName
                        _SortCriteria2.SortOrder = msg.Columns(c).SortOrder
                        _SortCriteria.Columns.Add(_SortCriteria2)
                    Next
                    SortList.Add(_SortCriteria)
                Else
                    Dim _SortCriteria As New SortCriteria()
                    _SortCriteria.Column = DvgReportResultsColumnView.SortInfo(i).Column.FieldName
                    _SortCriteria.SortOrder = DvgReportResultsColumnView.SortInfo(i).SortOrder
                    SortList.Add(_SortCriteria)
                End If
            Next

            ' All profiles are offered only when multiple-database mode is on and more than one
            ' profile exists. Otherwise the list holds only the selected connection, which is
            ' preselected in both cases.
            If cProfiles.Count > 1 AndAlso MultipleDatabase Then
                For i = 0 To cProfiles.Count - 1
                    frmExpression.cmbProfiles.Properties.Items.Add(cProfiles(i))
                Next
            Else
                frmExpression.cmbProfiles.Properties.Items.Add(VDMDatabaseProfiles.SelectedConnection)
            End If
            frmExpression.cmbProfiles.EditValue = VDMDatabaseProfiles.SelectedConnection
            Dim frmResult = frmExpression.ShowDialog()
            ' The dialog result is not checked. Only a non-empty name moves on to the expression
            ' editor.
            If frmExpression.InputValue <> "" Then
                VDMUsageData.ExpressionsCreated += 1
                Dim rf = New ReportField
                ' The chosen profile decides which database folder the formula is saved in and
                ' which tree node is reloaded.
                Dim cSelectedConnection As String = frmExpression.cmbProfiles.SelectedItem.ToString

                ' PopulateColumns rebuilds the columns from the data source. Any existing sort is
                ' cleared so it can be replayed from SortList later.
                dvgReportResults.MainView.PopulateColumns()
                DvgReportResultsColumnView.ClearSorting()
                DvgReportResultsColumnView = dvgReportResults.MainView
                ' The field name is the input prefixed with "Unbound_", so "Margin" becomes
                ' "Unbound_Margin". The same string is used later for the DataColumn and the
                ' filter field entry, so all three match.
                Dim Col As New DevExpress.XtraGrid.Columns.GridColumn() With {.FieldName = "Unbound_" & frmExpression.InputValue, .UnboundType = DevExpress.Data.UnboundColumnType.Object, .Visible = True}
                Col.Caption = Col.FieldName.ToString
                Col.Width = 50 * IconWidth
                DvgReportResultsColumnView.Columns.Add(Col)
                dvgReportResults.DataSource = DvgReportResultsColumnView.DataSource
                ' When the editor closes with an empty UnboundExpression, the else branch treats
                ' this as a cancel and removes the temporary column.
                DvgReportResultsColumnView.ShowUnboundExpressionEditor(Col)
                If Col.UnboundExpression <> "" Then
                    Dim cName As String = frmExpression.InputValue
                    Dim cView As New VDMExpression
                    Dim parts As String() = Split(cNewFilterValue, " ")
                    cView.Name = cName
                    cView.DetailExpression = True
                    cView.SummaryExpression = False
                    cView.DataType = frmExpression.DataType
                    cView.Expression = Col.UnboundExpression
                    ' In embed mode the expression is added to EmbededExpressions, and it is
                    ' written to the file only if the user answers "Yes". Without embed mode it is
                    ' always written to the file.
                    If VDMMasterView.View.EmbedExpressions Then
                        Dim iLInt As Integer = VDMMasterView.View.EmbededExpressions.Add(cView)

                        Dim msg As New VDMYesNoMessageBox
                        msg.LabelControl1.Text = "Do you want your changes to be permanently saved to the database definition?"
                        msg.YesNoType = "Save Changes"
                        msg.ShowDialog()
                        Dim cResult As String = msg.Response
                        If cResult = "Yes" Then
                            ' The folder is created first because StreamWriter cannot create a
                            ' missing directory. The path is DefaultFormulasDirectory plus the
                            ' database name, and the file is "<name>.txt", which overwrites any
                            ' earlier formula with the same name.
                            If Not System.IO.Directory.Exists(DefaultFormulasDirectory & VDMDatabaseProfiles.ReturnDatabase(cSelectedConnection)) Then
                                Dim di As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(DefaultFormulasDirectory & VDMDatabaseProfiles.ReturnDatabase(cSelectedConnection))
                            End If
                            Dim sfile As New System.IO.StreamWriter(DefaultFormulasDirectory & VDMDatabaseProfiles.ReturnDatabase(cSelectedConnection) & "\" & cName & ".txt")
                            ' The file content is "Unbound_Expression:" followed by the
                            ' expression, a pipe, the data type name and a trailing pipe.
                            sfile.Write("Unbound_Expression:" & Col.UnboundExpression & "|" & frmExpression.DataType & "|")
                            sfile.Close()
                        End If
                    Else
                        If Not System.IO.Directory.Exists(DefaultFormulasDirectory & VDMDatabaseProfiles.ReturnDatabase(cSelectedConnection)) Then
                            Dim di As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(DefaultFormulasDirectory & VDMDatabaseProfiles.ReturnDatabase(cSelectedConnection))
                        End If
                        Dim sfile As New System.IO.StreamWriter(DefaultFormulasDirectory & VDMDatabaseProfiles.ReturnDatabase(cSelectedConnection) & "\" & cName & ".txt")
                        sfile.Write("Unbound_Expression:" & Col.UnboundExpression & "|" & frmExpression.DataType & "|")
                        sfile.Close()
                    End If
                    ' The expression is added to ViewExpressions in both branches, whether or not
                    ' it was saved to a file.
                    VDMMasterView.View.ViewExpressions.Add(cView)

                    Dim someValue As Integer = cFilterFields.Add("Unbound_" & cName)
                    rf.Field = cName
                    rf.Table = "Expressions"
                    ' The connection is stored only in the same multi-profile case that filled the
                    ' combo. Otherwise it is an empty string.
                    If cProfiles.Count > 1 AndAlso MultipleDatabase Then
                        rf.Connection = cSelectedConnection
                    Else
                        rf.Connection = ""
                    End If

                    rf.Type = "Unbound"
                    VDMMasterView.View.ReportFields.Add(rf)
                    rf.InsertToList(True, VDMMasterView.View)
                    Dim newColumn As New DataColumn
                    newColumn.ColumnName = "Unbound_" & cName
                    ' DataType has to be a type name that Type.GetType can resolve, such as
                    ' "System.Decimal", for the new column to get a usable type.
                    newColumn.DataType = Type.GetType(frmExpression.DataType)

                    ' The grid source may be a DataTable or a DataView; for a DataView its
                    ' underlying table is used. GetFilteredData receives the index of the last
                    ' column, which is the unbound column just added. If the source is neither
                    ' type, the BindingTableFiltered that already exists is bound again.
                    If TypeOf (dvgReportResults.DataSource) Is DataTable = True Then
                        Dim dt As DataTable = dvgReportResults.DataSource
                        VDMDatabaseProfiles.BindingTableFiltered = GetFilteredData(dt, DvgReportResultsColumnView, DvgReportResultsColumnView.Columns.Count - 1, newColumn)
                    ElseIf TypeOf (dvgReportResults.DataSource) Is DataView = True Then
                        Dim dt As DataTable = dvgReportResults.DataSource.table
                        VDMDatabaseProfiles.BindingTableFiltered = GetFilteredData(dt, DvgReportResultsColumnView, DvgReportResultsColumnView.Columns.Count - 1, newColumn)
                    End If
                    DvgReportResultsColumnView = dvgReportResults.MainView
                    dvgReportResults.DataSource = VDMDatabaseProfiles.BindingTableFiltered

                    ' The filter and sort are reapplied by looking columns up by field name on the
                    ' rebuilt view. Merged entries are rebuilt as GridMergedColumnSortInfo from
                    ' parallel column and order arrays.
                    DvgReportResultsColumnView.ActiveFilterString = cFilter
                    For i = 0 To SortList.Count - 1
                        If SortList(i).Columns.Count > 0 Then
                            Dim _C As New List(Of DevExpress.XtraGrid.Columns.GridColumn)
                            Dim _O As New List(Of DevExpress.Data.ColumnSortOrder)
                            For c = 0 To SortList(i).Columns.Count - 1
                                _C.Add(DvgReportResultsColumnView.Columns(SortList(i).Columns(c).Column))
                                _O.Add(SortList(i).Columns(c).SortOrder)
                            Next
                            Dim _M As New GridMergedColumnSortInfo(_C.ToArray, _O.ToArray)
                            Dim x = DvgReportResultsColumnView.SortInfo.Add(_M)

                        Else
                            Dim x = DvgReportResultsColumnView.SortInfo.Add(DvgReportResultsColumnView.Columns(SortList(i).Column), SortList(i).SortOrder)
                        End If
                    Next
                    ResultsTable(VDMMasterView.View)
                    PopulateResultsView()

                    ' ResultsDataView is recreated so it wraps the new table rather than the old
                    ' one.
                    ResultsDataView = (New DataView(VDMDatabaseProfiles.BindingTableFiltered))

                    RefreshTreeListTargetNode()
                    ' In multiple-database mode the Expressions child is found under the chosen
                    ' connection's node. In single mode the Expressions node is looked up
                    ' directly. In both cases its children are cleared and reloaded from that
                    ' connection.
                    Dim node As TreeListNode = tvFiles.FindNodeByFieldValue("0", cSelectedConnection)
                    If MultipleDatabase Then
                        If node IsNot Nothing Then
                            For i As Integer = 0 To node.Nodes.Count - 1
                                If (node.Nodes(i).GetDisplayText(0) = "Expressions") Then
                                    Dim currNode As TreeListNode = node.Nodes(i)
                                    currNode.Nodes.Clear()
                                    TvFilesLoadUserExpressions(VDMDatabaseProfiles.ReturnConnection(cSelectedConnection), currNode)
                                    Exit For
                                End If

                            Next
                        End If
                    Else
                        Dim node2 As TreeListNode = tvFiles.FindNodeByFieldValue("0", "Expressions")
                        node2.Nodes.Clear()
                        TvFilesLoadUserExpressions(VDMDatabaseProfiles.ReturnConnection(VDMDatabaseProfiles.SelectedConnection), node2)
                    End If
                Else
                    ' This is the cancel path. It removes the column and replays the saved filter
                    ' and sort, because PopulateColumns already cleared them.
                    DvgReportResultsColumnView.Columns.Remove(Col)

                    DvgReportResultsColumnView.ActiveFilterString = cFilter
                    For i = 0 To SortList.Count - 1
                        If SortList(i).Columns.Count > 0 Then
                            Dim _C As New List(Of DevExpress.XtraGrid.Columns.GridColumn)
                            Dim _O As New List(Of DevExpress.Data.ColumnSortOrder)
                            For c = 0 To SortList(i).Columns.Count - 1
                                _C.Add(DvgReportResultsColumnView.Columns(SortList(i).Columns(c).Column))
                                _O.Add(SortList(i).Columns(c).SortOrder)
                            Next
                            Dim _M As New GridMergedColumnSortInfo(_C.ToArray, _O.ToArray)
                            Dim x = DvgReportResultsColumnView.SortInfo.Add(_M)

                        Else
                            DvgReportResultsColumnView.SortInfo.Add(DvgReportResultsColumnView.Columns(SortList(i).Column), SortList(i).SortOrder)
                        End If
                    Next
                    ResultsTable(VDMMasterView.View)
                    PopulateResultsView()
                End If
                ' This runs on both the success and cancel paths, once a name was entered.
                ApplyDetailDataTypeImages(VDMDatabaseProfiles.BindingTableFiltered)
            End If
            ' This runs even when no name was entered.
            PopulateExpressionAndFormulaParameters(VDMMasterView.View)
        Catch ex As Exception
            ' The error is logged under code 3113 against the current view and connection, then
            ' shown to the user.
            VDMViews.WriteErrorFile(mLogFile, VDMMasterView.View.ViewName, "ELMETIX: Error on executing results: " & ex.Message, False, "", "ELMETIX: Error in modResultsLayout.vb: Class:btnExportDetailsXLSX.Property:Select.ButtonClicked", 3113, VDMDatabaseProfiles.ReturnConnection(VDMDatabaseProfiles.SelectedConnection))
            Dim D = DevExpress.XtraEditors.XtraMessageBox.Show("An internal exception has occurred. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A list item whose text is "&lt;Separator&gt;" is drawn as a horizontal line instead of text.
    ''' Setting Handled stops the default text drawing.
    ''' </summary>
    Private Sub cmbFilterFields_DrawItem(sender As Object, e As DevExpress.XtraEditors.ListBoxDrawItemEventArgs) Handles cmbFilterFields.DrawItem
        If e.Item.ToString = "<Separator>" Then
            e.Handled = True
            Dim r As System.Drawing.Rectangle
            If cmbFilterFields.LookAndFeel.ActiveStyle = DevExpress.LookAndFeel.ActiveLookAndFeelStyle.Skin Then
                ' With skins, the skin's popup-menu separator image is centred vertically. For
                ' example, a bounds height of 20 with a 4-pixel image gives a Y offset of 8.
                Dim si As New SkinElementInfo(BarSkins.GetSkin(cmbFilterFields.LookAndFeel)(BarSkins.SkinPopupMenuSeparator), Rectangle.Empty)
                Dim lineHeight As Integer = si.Element.Image.Image.Height
                si.Bounds = New Rectangle(e.Bounds.X, CInt(e.Bounds.Y + (e.Bounds.Height - lineHeight) / 2), e.Bounds.Width, lineHeight)
                ObjectPainter.DrawObject(e.Cache, SkinElementPainter.Default, si)
            Else
                ' Without skins, a 2-pixel black bar is centred. For example, a bounds height of
                ' 20 gives a Y offset of (20-2)/2 = 9.
                r = New Rectangle(e.Bounds.X, e.Bounds.Y + (e.Bounds.Height - 2) / 2, e.Bounds.Width, 2)
                e.Graphics.FillRectangle(Brushes.Black, r)
            End If


        End If
    End Sub

    ''' <summary>
    ''' The results grid's main view is exported to an xlsx file that the user picks.
    ''' </summary>
    Private Sub btnExportDetailsXLSX_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportDetailsXLSX.ItemClick
        Try
            DvgReportResultsColumnView = dvgReportResults.MainView
            Dim SelectedFileName As String = ""
            SaveFileDialog1.Filter = "Excel Files (*.xlsx)|*.xlsx"
            ' FileName is reset to empty before the dialog opens, so a cancelled dialog leaves it
            ' empty and the export is skipped.
            SaveFileDialog1.FileName = SelectedFileName
            Dim result As DialogResult = SaveFileDialog1.ShowDialog()
            SelectedFileName = SaveFileDialog1.FileName
            If SelectedFileName <> "" Then
                ' Case Else means the export runs for any dialog result once a file name is
                ' present.
                Select Case result
                    Case Else
                        Dim SF As New XlsxExportOptionsEx
                        SF.ShowGridLines = True
                        SF.SheetName = "Results"
                        With SF

                            ' Expandable groups use data-aware export, which keeps the grid
                            ' grouping. Otherwise the export is WYSIWYG in raw data mode.
                            If VDMMasterView.View.ExpandableGroups Then
                                .ExportType = DevExpress.Export.ExportType.DataAware
                            Else
                                .ExportType = DevExpress.Export.ExportType.WYSIWYG
                                .RawDataMode = True
                            End If
                        End With
                        DvgReportResultsColumnView.ExportToXlsx(SelectedFileName, SF)
                        VDMUsageData.ExportNoPreview += 1
                End Select

            End If
        Catch ex As Exception
            ' Export failures are logged under code 3114 and shown to the user.
            VDMViews.WriteErrorFile(mLogFile, VDMMasterView.View.ViewName, "An error occurred when attempting to export results to excel. " & ex.Message, False, "Results", "ELMETIX: Error in modResultsLayout.vb: Class:btnExportDetailsXLSX.Property:Select.ButtonClicked", 3114, VDMDatabaseProfiles.ReturnConnection(VDMDatabaseProfiles.SelectedConnection))
            Dim D = DevExpress.XtraEditors.XtraMessageBox.Show("An error occurred when attempting to export results to excel. " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
