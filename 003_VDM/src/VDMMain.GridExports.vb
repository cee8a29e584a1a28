' Adds user-built expression columns to the details grid, exports the details and summary grids to
' files, and draws separator entries in the filter-field list. The expression handler first saves
' the details view's filter and sort. It then lets the user build an unbound expression, records
' it in the view's lists and, where applicable, in a .vdmex file, and rebuilds the bound table
' with a real column. Finally it restores the filter and sort and reloads the expression node in
' the file tree. Each export handler re-reads the shared GlobalVars view reference from its grid,
' asks for a path through the shared SaveFileDialog1, and exports only when a path came back.
' Option Compare Text makes string comparisons here case-insensitive, so "yes" matches "Yes" and
' "@vdmex" matches "@VDMEX".
Option Compare Text

Imports System.IO
Imports DevExpress.Data
Imports DevExpress.Skins
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Creates a detail expression column in two stages: a name dialog, then the grid's unbound
    ''' expression editor. An empty name skips both stages. An empty expression removes the
    ''' temporary column and puts back the filter and sort. A non-empty expression is recorded and
    ''' turned into a DataColumn of the bound table. Any exception is logged with code 3113 and
    ''' shown to the user.
    ''' </summary>
    Private Sub BtnAddColumnDetails_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAddColumnDetails.ItemClick
        Try
            Dim ee As New VDMExpressionInputBox
            ee.HeaderTitle = "Enter Expression Name"

            Dim Connections As List(Of String) = RetrieveReportConnections()

            ' The filter string and sort state are captured now because PopulateColumns and
            ' ClearSorting below discard them, and both branches reapply them afterwards.
            Dim CurrentFilter As String = GlobalVars.DvgReportResultsColumnView.ActiveFilterString

            Dim SortList As New List(Of GlobalVars.VDMGridGroupCollection)
            ' Sort entries are stored as field names and orders, not GridColumn objects, because
            ' the view's columns are regenerated and are looked up again by FieldName later.
            For z = 0 To GlobalVars.DvgReportResultsColumnView.SortInfo.Count - 1
                ' A merged sort entry keeps its own column plus each member column in Columns. A
                ' plain entry adds nothing to Columns, which is how the restore loops tell the two
                ' apart.
                If TypeOf GlobalVars.DvgReportResultsColumnView.SortInfo(z) Is GridMergedColumnSortInfo Then
                    Dim SortInfo As GridMergedColumnSortInfo = GlobalVars.DvgReportResultsColumnView.SortInfo(z)
                    Dim MergedSort As New GlobalVars.VDMGridGroupCollection With {.Column = GlobalVars.DvgReportResultsColumnView.SortInfo(z).Column.FieldName, .SortOrder = GlobalVars.DvgReportResultsColumnView.SortInfo(z).SortOrder}
                    For y = 0 To SortInfo.Columns.Count - 1
                        Dim MergedSortItem As New GlobalVars.VDMGridGroup With {.Column = SortInfo.Columns(y).FieldName, .SortOrder = SortInfo.Columns(y).SortOrder}
                        MergedSort.Columns.Add(MergedSortItem)
                    Next
                    SortList.Add(MergedSort)
                Else
                    Dim SortItem As New GlobalVars.VDMGridGroupCollection With {.Column = GlobalVars.DvgReportResultsColumnView.SortInfo(z).Column.FieldName, .SortOrder = GlobalVars.DvgReportResultsColumnView.SortInfo(z).SortOrder}
                    SortList.Add(SortItem)
                End If
            Next

            ' Every report connection is offered only when there is more than one and
            ' multiple-database mode is on; otherwise the selected connection is the only choice.
            ' In both cases it is preselected.
            If Connections.Count > 1 AndAlso GlobalVars.VDMSettings.MultipleDatabase Then
                For m = 0 To Connections.Count - 1
                    ee.cmbProfiles.Properties.Items.Add(Connections(m))
                Next
            Else
                ee.cmbProfiles.Properties.Items.Add(GlobalVars.AppConnections.SelectedConnection)
            End If
            ee.cmbProfiles.EditValue = GlobalVars.AppConnections.SelectedConnection
            ee.ShowDialog()

            If ee.InputValue <> "" Then
                Dim GGE As New ReportField
                ' SelectedProfile decides the folder the .vdmex file is written to, the connection
                ' stored on the ReportField, and which tree node is reloaded.
                Dim SelectedProfile As String = ee.cmbProfiles.SelectedItem.ToString
                ' Columns are rebuilt from the data source and sorting is cleared before the
                ' shared view reference is re-read from the grid, so the following steps work on
                ' the live main view.
                dvgReportResults.MainView.PopulateColumns()
                GlobalVars.DvgReportResultsColumnView.ClearSorting()
                GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView

                ' The field name is the entered name prefixed with "@VDMEX.", so the name Margin
                ' gives "@VDMEX.Margin". The same key is later used for the DataColumn,
                ' ExpressionFields and the tree's "@VDMEX" table. The width is 50 times
                ' widthscale, for example 100 at a scale of 2.
                Dim VDMCol As New GridColumn With {.FieldName = "@VDMEX." & ee.InputValue, .UnboundType = UnboundColumnType.Object, .Visible = True}
                VDMCol.Caption = VDMCol.FieldName.ToString
                VDMCol.Width = 50 * GlobalVars.widthscale
                GlobalVars.DvgReportResultsColumnView.Columns.Add(VDMCol)
                dvgReportResults.DataSource = DirectCast(GlobalVars.DvgReportResultsColumnView, DevExpress.XtraGrid.Views.Base.BaseView).DataSource
                ' The editor writes into VDMCol.UnboundExpression. If it is still empty
                ' afterwards, that is treated as a cancel.
                GlobalVars.DvgReportResultsColumnView.ShowUnboundExpressionEditor(VDMCol)
                If VDMCol.UnboundExpression <> "" Then
                    Dim NewExpression As New VDMExpression
                    Dim UnboundColumn As String = ee.InputValue

                    Dim origsplit() As String
                    origsplit = Split(SelectedColumnName, ".")

                    NewExpression.Name = UnboundColumn
                    ' The expression is marked as detail, not summary, matching the True and False
                    ' flags written at the start of the .vdmex text.
                    NewExpression.DetailExpression = True
                    NewExpression.SummaryExpression = False
                    NewExpression.DataType = ee.DataType
                    NewExpression.Expression = VDMCol.UnboundExpression

                    ' When the view embeds expressions, the expression is stored with the view and
                    ' the local file is written only if the user answers Yes. Otherwise the file
                    ' is written without asking.
                    If GlobalVars.RunInfo.View.EmbedExpressions Then
                        GlobalVars.RunInfo.View.EmbededExpressions.Add(NewExpression)
                        Dim yn As New VDMYesNoMessageBox
                        yn.LabelControl1.Text = "Would you like to add to the local expressions?"
                        yn.YesNoType = "Add Expression"
                        yn.ShowDialog()
                        If yn.Response = "Yes" Then
                            If Not Directory.Exists(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(SelectedProfile)) Then
                                Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(SelectedProfile))
                            End If
                            ' The file is named after the expression with a .vdmex extension, in a
                            ' per-database folder under DefaultFormulasDirectory that is created
                            ' if missing. StreamWriter replaces an existing file of the same name.
                            ' The content is delimited by "!!", so [Qty]*[Price] typed
                            ' System.Decimal gives
                            ' "!!True!!False!![Qty]*[Price]!!System.Decimal!!".
                            Dim EXF As New StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(SelectedProfile) & "\" & UnboundColumn & ".vdmex")
                            EXF.Write("!!True!!False!!" & VDMCol.UnboundExpression & "!!" & ee.DataType & "!!")
                            EXF.Close()
                        End If
                    Else
                        If Not Directory.Exists(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(SelectedProfile)) Then
                            Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(SelectedProfile))
                        End If
                        Dim EXF As New StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(SelectedProfile) & "\" & UnboundColumn & ".vdmex")
                        EXF.Write("!!True!!False!!" & VDMCol.UnboundExpression & "!!" & ee.DataType & "!!")
                        EXF.Close()
                    End If
                    ' Whichever branch ran, the expression joins ViewExpressions, its prefixed
                    ' name joins ExpressionFields, and a ReportField with table "@VDMEX" and type
                    ' "Expression" joins the view's ReportFields.
                    GlobalVars.RunInfo.View.ViewExpressions.Add(NewExpression)
                    GlobalVars.ExpressionFields.Add("@VDMEX." & UnboundColumn)
                    GGE.Field = UnboundColumn
                    GGE.Table = "@VDMEX"
                    ' The connection is stored under the same condition that filled the profile
                    ' list; otherwise it is left empty.
                    If Connections.Count > 1 AndAlso GlobalVars.VDMSettings.MultipleDatabase Then
                        GGE.Connection = SelectedProfile
                    Else
                        GGE.Connection = ""
                    End If
                    GGE.Type = "Expression"
                    GlobalVars.RunInfo.View.ReportFields.Add(GGE)
                    GGE.InsertToList(True, GlobalVars.RunInfo.View)

                    ' Type.GetType resolves ee.DataType by name, for example System.Decimal. The
                    ' column is passed with index Columns.Count - 1, the position of VDMCol, since
                    ' it was the last column added.
                    Dim NewDColumn As New DataColumn With {.ColumnName = "@VDMEX." & UnboundColumn, .DataType = Type.GetType(ee.DataType)}

                    ' A DataTable source is extended directly, while a DataView is first copied to
                    ' a new table with ToTable. In both cases the result becomes
                    ' BindingTableFiltered. Any other source type leaves BindingTableFiltered as
                    ' it was.
                    If TypeOf dvgReportResults.DataSource Is DataTable Then
                        Dim dt As DataTable = dvgReportResults.DataSource
                        GlobalVars.AppConnections.BindingTableFiltered = AddColumnToTable(dt, GlobalVars.DvgReportResultsColumnView, GlobalVars.DvgReportResultsColumnView.Columns.Count - 1, NewDColumn)
                    ElseIf TypeOf dvgReportResults.DataSource Is DataView Then
                        Dim dv As DataTable = dvgReportResults.DataSource.ToTable()
                        GlobalVars.AppConnections.BindingTableFiltered = AddColumnToTable(dv, GlobalVars.DvgReportResultsColumnView, GlobalVars.DvgReportResultsColumnView.Columns.Count - 1, NewDColumn)
                    End If

                    ' The view reference is re-read and the grid is rebound to the extended table
                    ' before the saved filter is applied, so the filter lands on the rebound view.
                    GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView

                    dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                    GlobalVars.DvgReportResultsColumnView.ActiveFilterString = CurrentFilter

                    ' Merged entries are rebuilt as a GridMergedColumnSortInfo from the stored
                    ' field names and orders; plain entries are added back by field name. Each
                    ' lookup goes by FieldName in the new view.
                    For z = 0 To SortList.Count - 1
                        If SortList(z).Columns.Count > 0 Then
                            Dim lstCols As New List(Of GridColumn)
                            Dim lstOrder As New List(Of DevExpress.Data.ColumnSortOrder)
                            For j = 0 To SortList(z).Columns.Count - 1
                                lstCols.Add(GlobalVars.DvgReportResultsColumnView.Columns(SortList(z).Columns(j).Column))
                                lstOrder.Add(SortList(z).Columns(j).SortOrder)
                            Next
                            Dim info As New GridMergedColumnSortInfo(lstCols.ToArray(), lstOrder.ToArray())
                            GlobalVars.DvgReportResultsColumnView.SortInfo.Add(info)
                        Else
                            GlobalVars.DvgReportResultsColumnView.SortInfo.Add(GlobalVars.DvgReportResultsColumnView.Columns(SortList(z).Column), SortList(z).SortOrder)
                        End If
                    Next
                    ' Formatting, saving the details layout and the new DVDetails view all run
                    ' after the rebind, so each of them sees the added column.
                    FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                    SaveDetailsDvgStream()
                    GlobalVars.DVDetails = New DataView(GlobalVars.AppConnections.BindingTableFiltered)

                    GlobalVars.ChangesMade()
                    ' In multi-database mode the "@VDMEX" node sits under the node of the profile
                    ' picked in the dialog; otherwise it is looked up by itself. Its children are
                    ' cleared and reloaded so the new expression appears.
                    Dim fld As TreeListNode = tvFiles.FindNodeByFieldValue("Tables", SelectedProfile)
                    If GlobalVars.VDMSettings.MultipleDatabase Then
                        If fld IsNot Nothing Then
                            ' Only the first child whose display text is "@VDMEX" is cleared and
                            ' reloaded. If the profile node is not found, nothing is reloaded.
                            For z = 0 To fld.Nodes.Count - 1
                                If fld.Nodes.Item(z).GetDisplayText(0) = "@VDMEX" Then
                                    Dim nd As TreeListNode = fld.Nodes.Item(z)
                                    nd.Nodes.Clear()
                                    PopulateTables.UpdateLoadExpressions(GlobalVars.AppConnections.ReturnConnection(SelectedProfile), nd)
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        ' Outside multi-database mode the "@VDMEX" node is found directly and
                        ' reloaded from the selected connection, not from SelectedProfile.
                        Dim node As TreeListNode = tvFiles.FindNodeByFieldValue("Tables", "@VDMEX")
                        node.Nodes.Clear()

                        PopulateTables.UpdateLoadExpressions(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), node)
                    End If
                Else
                    ' On a cancelled expression the temporary column is dropped and the filter and
                    ' sort saved earlier are reapplied, since the column rebuild has already
                    ' cleared them. No file, expression list or tree node is touched.
                    GlobalVars.DvgReportResultsColumnView.Columns.Remove(VDMCol)
                    GlobalVars.DvgReportResultsColumnView.ActiveFilterString = CurrentFilter
                    For z = 0 To SortList.Count - 1
                        If SortList(z).Columns.Count > 0 Then
                            Dim lstCols As New List(Of GridColumn)
                            Dim lstOrder As New List(Of DevExpress.Data.ColumnSortOrder)
                            For j = 0 To SortList(z).Columns.Count - 1
                                lstCols.Add(GlobalVars.DvgReportResultsColumnView.Columns(SortList(z).Columns(j).Column))
                                lstOrder.Add(SortList(z).Columns(j).SortOrder)
                            Next
                            Dim info As New GridMergedColumnSortInfo(lstCols.ToArray(), lstOrder.ToArray())
                            GlobalVars.DvgReportResultsColumnView.SortInfo.Add(info)
                        Else
                            GlobalVars.DvgReportResultsColumnView.SortInfo.Add(GlobalVars.DvgReportResultsColumnView.Columns(SortList(z).Column), SortList(z).SortOrder)
                        End If
                    Next
                    FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                    SaveDetailsDvgStream()
                End If
                ' Data-type images are refreshed from BindingTableFiltered in both outcomes of the
                ' editor.
                ApplyDetailDataTypeImages(GlobalVars.AppConnections.BindingTableFiltered)
            End If
            ' Expression and formula parameters are refreshed even when the name dialog returned
            ' no name.
            PopulateExpressionAndFormulaParameters(GlobalVars.RunInfo.View)

        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Creating Expression. " & ex.Message, False, "", "Error", 3113, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error creating expression.  " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only items whose text is "-" are custom drawn; every other item keeps default drawing.
    ''' Handled is set first so the default painter does not also draw the "-" text.
    ''' </summary>
    Private Sub CmbFilterFields_DrawItem(sender As Object, e As ListBoxDrawItemEventArgs) Handles cmbFilterFields.DrawItem
        If e.Item.ToString = "-" Then
            e.Handled = True
            Dim rect As Rectangle

            If cmbFilterFields.LookAndFeel.ActiveStyle = DevExpress.LookAndFeel.ActiveLookAndFeelStyle.Skin Then
                Dim info As New SkinElementInfo(BarSkins.GetSkin(cmbFilterFields.LookAndFeel)(BarSkins.SkinPopupMenuSeparator), Rectangle.Empty)
                Dim height As Integer = info.Element.Image.Image.Height
                ' The separator is centred vertically. For an item 20 pixels high at Y=100 and a
                ' skin image 4 pixels high, Y is 100 + (20 - 4) / 2 = 108.
                info.Bounds = New Rectangle(e.Bounds.X, CInt(e.Bounds.Y + (e.Bounds.Height - height) / 2), e.Bounds.Width, height)

                ObjectPainter.DrawObject(e.Cache, SkinElementPainter.Default, info)
                ' Leaving here keeps the fallback line from being drawn over the skin element.
                Exit Sub
            End If
            'both MDI parent and child comboedit
            rect = New Rectangle(e.Bounds.X, CInt(e.Bounds.Y + (e.Bounds.Height - 2) / 2), e.Bounds.Width, 2)
            e.Graphics.FillRectangle(Brushes.Black, rect)
        End If
    End Sub

    ''' <summary>
    ''' Exports the details grid to .xlsx with grid lines and a sheet named Details; a failure is
    ''' logged and also shown in a message box.
    ''' </summary>
    Private Sub BtnExportDetailsXLSX_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsXLSX.ItemClick
        'Export to Excel XLSX
        Try
            ' The shared view reference is read again from the grid before exporting, so the view
            ' currently shown is exported.
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Excel Files (*.xlsx)|*.xlsx"
            SaveFileDialog1.FileName = strFile
            ' The dialog result is not checked. FileName is set to "" just before the dialog
            ' opens, so a cancel leaves it empty and the export is skipped.
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                Dim ExpoptionsXL As New XlsxExportOptionsEx()
                ExpoptionsXL.ShowGridLines = True
                ExpoptionsXL.SheetName = "Details"
                ' With expandable groups the data-aware export is used. Otherwise a WYSIWYG export
                ' runs with RawDataMode switched on.
                If GlobalVars.RunInfo.View.ExpandableGroups Then
                    ExpoptionsXL.ExportType = DevExpress.Export.ExportType.DataAware
                Else
                    ExpoptionsXL.ExportType = DevExpress.Export.ExportType.WYSIWYG
                    ExpoptionsXL.RawDataMode = True
                End If

                GlobalVars.DvgReportResultsColumnView.ExportToXlsx(strFile, ExpoptionsXL)
            End If

        Catch ex As Exception
            ' Export errors are logged with codes 3114 to 3122, one per button; this one is
            ' also shown.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to XLSX (quick export). " & ex.Message, False, "Details", "Error", 3114, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error exporting to XLSX. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the details grid to .xls with default options; a failure is logged with code 3115
    ''' and is not shown to the user.
    ''' </summary>
    Private Sub BtnExportDetailsXLS_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsXLS.ItemClick
        'Export to Excel XLS
        Try
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Excel Files (*.xls)|*.xls"
            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                GlobalVars.DvgReportResultsColumnView.ExportToXls(strFile)
            End If

        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to XLS (quick export). " & ex.Message, False, "", "Error", 3115, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The summary exports follow the details pattern, but they use dvgSummary's main view through
    ''' GlobalVars.DvgSummaryView. Each sets its own file filter and log code.
    ''' </summary>
    Private Sub BtnExportSummaryPDF_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryPDF.ItemClick
        'Export to PDF
        Try
            GlobalVars.DvgSummaryView = dvgSummary.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "PDF Files (*.pdf)|*.pdf"
            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                GlobalVars.DvgSummaryView.ExportToPdf(strFile)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to PDF (quick export). " & ex.Message, False, "", "Error", 3116, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Summary HTML export; a failure is logged with code 3117 only.
    ''' </summary>
    Private Sub BtnExportSummaryHTML_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryHTML.ItemClick
        'Export to HTML
        Try
            GlobalVars.DvgSummaryView = dvgSummary.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "HTML Files (*.html)|*.html"
            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                GlobalVars.DvgSummaryView.ExportToHtml(strFile)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to HTML (quick export). " & ex.Message, False, "", "Error", 3117, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Summary CSV export; a failure is logged with code 3118 only.
    ''' </summary>
    Private Sub BtnExportSummaryCSV_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryCSV.ItemClick
        'Export to CSV
        Try
            GlobalVars.DvgSummaryView = dvgSummary.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "CSV Files (*.csv)|*.csv"
            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                GlobalVars.DvgSummaryView.ExportToCsv(strFile)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to CSV (quick export). " & ex.Message, False, "", "Error", 3118, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same option choices as the details XLSX export, except that the sheet is named
    ''' Summary. A failure is logged but not shown.
    ''' </summary>
    Private Sub BtnExportSummaryXLSX_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryXLSX.ItemClick
        'Export to XLSX
        Try
            GlobalVars.DvgSummaryView = dvgSummary.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Excel Files (*.xlsx)|*.xlsx"
            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                Dim ExpoptionsXL As New XlsxExportOptionsEx()

                ExpoptionsXL.ShowGridLines = True
                ExpoptionsXL.SheetName = "Summary"
                If GlobalVars.RunInfo.View.ExpandableGroups Then
                    ExpoptionsXL.ExportType = DevExpress.Export.ExportType.DataAware
                Else
                    ExpoptionsXL.ExportType = DevExpress.Export.ExportType.WYSIWYG
                    ExpoptionsXL.RawDataMode = True
                End If
                GlobalVars.DvgSummaryView.ExportToXlsx(strFile, ExpoptionsXL)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to XLSX (quick export). " & ex.Message, False, "", "Error", 3119, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Summary XLS export with default options; a failure is logged with code 3120 only.
    ''' </summary>
    Private Sub BtnExportSummaryXLS_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryXLS.ItemClick
        'Export to XLS
        Try
            GlobalVars.DvgSummaryView = dvgSummary.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Excel Files (*.xls)|*.xls"
            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                GlobalVars.DvgSummaryView.ExportToXls(strFile)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to XLS (quick export). " & ex.Message, False, "", "Error", 3120, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Summary RTF export; a failure is logged with code 3121 only.
    ''' </summary>
    Private Sub BtnExportSummaryRTF_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryRTF.ItemClick
        'Export to RTF
        Try
            GlobalVars.DvgSummaryView = dvgSummary.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "RTF Files (*.rtf)|*.rtf"
            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                GlobalVars.DvgSummaryView.ExportToRtf(strFile)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to RTF (quick export). " & ex.Message, False, "", "Error", 3121, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Details RTF export, with the shared details view read again first; a failure is logged with
    ''' code 3122 only.
    ''' </summary>
    Private Sub BtnExportDetailsRTF_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsRTF.ItemClick
        'Export to RTF
        Try
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView

            Dim strFile As String = ""
            SaveFileDialog1.Filter = "RTF Files (*.rtf)|*.rtf"
            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName

            If strFile <> "" Then
                GlobalVars.DvgReportResultsColumnView.ExportToRtf(strFile)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to RTF (quick export). " & ex.Message, False, "", "Error", 3122, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

End Class
