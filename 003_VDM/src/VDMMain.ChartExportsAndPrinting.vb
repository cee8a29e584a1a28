' Handles the ribbon commands for the chart and the result grids: exporting the chart to a file,
' opening print previews, and editing the expression behind a calculated column of the details
' grid. The export handlers share SaveFileDialog1 and reset its filter and file name on each use,
' so one dialog serves every format. Expression editing saves the grid's filter and sort state,
' rebuilds the edited column with the expression's declared type, stores the expression, rebinds
' the grid to fresh copies of the table, and then restores the filter and sorting. Errors are
' written with WriteLog under a separate code per handler, while the print-preview handlers show a
' message box instead. Option Compare Text makes the string "=" tests below, such as the name
' match against embedded expressions, case-insensitive.
Option Compare Text

Imports System.Drawing.Imaging
Imports DevExpress.XtraBars
Imports DevExpress.Data
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPrinting
Imports System.Windows.Forms

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' The dialog's result is not checked. FileName is cleared before the dialog opens, so a
    ''' cancelled dialog leaves it empty and the export is skipped. The other export handlers follow
    ''' the same pattern.
    ''' </summary>
    Private Sub BtnExportChartXLSX_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportChartXLSX.ItemClick
        Try
            Dim FileText As String = ""
            SaveFileDialog1.Filter = "Excel Files (*.xlsx)|*.xlsx"
            SaveFileDialog1.FileName = FileText
            SaveFileDialog1.ShowDialog()
            FileText = SaveFileDialog1.FileName
            If Not FileText = "" Then
                ChartControl1.ExportToXlsx(FileText)
            End If
        Catch ex As Exception
            ' Each export handler logs under its own code, 3123 to 3128, so the log shows which
            ' format failed. The handler does not show the user a message.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error exporting to XLSX (quick export). " & ex.Message,,, "Error", 3123, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    Private Sub BtnExportChartPDF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportChartPDF.ItemClick
        Try
            Dim FileText As String = ""
            SaveFileDialog1.Filter = "PDF Files (*.pdf)|*.pdf"
            SaveFileDialog1.FileName = FileText
            SaveFileDialog1.ShowDialog()
            FileText = SaveFileDialog1.FileName
            If Not FileText = "" Then
                ChartControl1.ExportToPdf(FileText)
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error exporting to PDF (quick export). " & ex.Message,,, "Error", 3124, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    Private Sub BtnExportChartHTML_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportChartHTML.ItemClick
        Try
            Dim FileText As String = ""
            SaveFileDialog1.Filter = "HTML Files (*.html)|*.html"
            SaveFileDialog1.FileName = FileText
            SaveFileDialog1.ShowDialog()
            FileText = SaveFileDialog1.FileName
            If Not FileText = "" Then
                ChartControl1.ExportToHtml(FileText)
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error exporting to HTML (quick export). " & ex.Message,,, "Error", 3125, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Picks the image format from the extension of the chosen name and defaults to Gif when the
    ''' extension is missing or not listed.
    ''' </summary>
    Private Sub BtnExportChartImage_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportChartImage.ItemClick
        Try
            Dim FileText As String = ""
            SaveFileDialog1.Filter = "Image Files (*.Gif; *.bmp; *.emf; *.jpeg; *.png; *.tiff; *.wmf)|*.Gif;*.bmp;*.emf;*.jpeg;*.png;*.tiff;*.wmf"
            SaveFileDialog1.FileName = FileText
            SaveFileDialog1.ShowDialog()
            FileText = SaveFileDialog1.FileName
            Dim format As New System.Drawing.Imaging.ImageFormat(Guid.NewGuid)
            ' This Gif default is what gets written when no case below matches. For example,
            ' "chart.jpg" gives "JPG", which is not listed because only "JPEG" is.
            format = ImageFormat.Gif
            ' The last element after splitting on "." is treated as the extension.
            ' "C:\out\sales.v2.png" gives "png", which selects Png. "C:\my.dir\chart" gives
            ' "dir\chart", which matches no case and so keeps Gif.
            Dim info() As String = Split(SaveFileDialog1.FileName, ".",
                                         -1, CompareMethod.Text)
            If info.Count > 1 Then
                Select Case info(info.Count - 1).ToUpper
                    Case "GIF"
                        format = ImageFormat.Gif
                    Case "BMP"
                        format = ImageFormat.Bmp
                    Case "EMF"
                        format = ImageFormat.Emf
                    Case "JPEG"
                        format = ImageFormat.Jpeg
                    Case "PNG"
                        format = ImageFormat.Png
                    Case "TIFF"
                        format = ImageFormat.Tiff
                    Case "WMF"
                        format = ImageFormat.Wmf
                End Select
            End If
            ' The format is worked out even when the dialog was cancelled, but nothing is written
            ' unless a name was chosen.
            If Not FileText = "" Then
                ChartControl1.ExportToImage(FileText, format)
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error exporting to Image (quick export). " & ex.Message,,, "Error", 3126, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    Private Sub BtnExportChartXLS_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportChartXLS.ItemClick
        Try
            Dim FileText As String = ""
            SaveFileDialog1.Filter = "Excel Files (*.xls)|*.xls"
            SaveFileDialog1.FileName = FileText
            SaveFileDialog1.ShowDialog()
            FileText = SaveFileDialog1.FileName
            If Not FileText = "" Then
                ChartControl1.ExportToXls(FileText)
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error exporting to XLS (quick export). " & ex.Message,,, "Error", 3127, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    Private Sub BtnExportChartRTF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportChartRTF.ItemClick
        Try
            Dim FileText As String = ""
            SaveFileDialog1.Filter = "RTF Files (*.rtf)|*.rtf"
            SaveFileDialog1.FileName = FileText
            SaveFileDialog1.ShowDialog()
            FileText = SaveFileDialog1.FileName
            If Not FileText = "" Then
                ChartControl1.ExportToRtf(FileText)
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error exporting to RTF (quick export). " & ex.Message,,, "Error", 3128, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' The three print handlers open the control's ribbon print preview and report failures only in
    ''' a message box, with nothing logged.
    ''' </summary>
    Private Sub BtnPrintChart_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPrintChart.ItemClick
        Try
            ChartControl1.ShowRibbonPrintPreview()
        Catch ex As Exception
            XtraMessageBox.Show("Error showing chart print preview. " & ex.Message)
        End Try
    End Sub

    Private Sub BtnPrintDetails_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPrintDetails.ItemClick
        Try
            dvgReportResults.ShowRibbonPrintPreview()
        Catch ex As Exception
            XtraMessageBox.Show("Error showing details print preview. " & ex.Message)
        End Try
    End Sub

    Private Sub BtnPrintSummary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPrintSummary.ItemClick
        Try
            dvgSummary.ShowRibbonPrintPreview()
        Catch ex As Exception
            XtraMessageBox.Show("Error showing summary print preview. " & ex.Message)
        End Try
    End Sub

    Private Sub BtnEditExpression_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnEditExpression.ItemClick
        Try
            ' The filter is saved now because PopulateColumns and the later rebinding replace the
            ' grid's columns and data source. It is put back after the rebind.
            Dim tmpFilter As String = DVGReportResultsColumnView.ActiveFilterString
            Dim LGroup As New List(Of VDMGridGroupCollection)
            ' Takes a snapshot of the sort state, since ClearSorting and the rebinding discard it.
            ' A merged sort entry keeps its lead column plus each merged column and its order. A
            ' plain entry keeps one column and its order. The snapshot is replayed after the grid
            ' is bound again.
            For ii As Integer = 0 To DVGReportResultsColumnView.SortInfo.Count - 1
                If TypeOf DVGReportResultsColumnView.SortInfo(ii) Is GridMergedColumnSortInfo Then
                    Dim GC As GridMergedColumnSortInfo = DVGReportResultsColumnView.SortInfo(ii)
                    Dim LGC As New VDMGridGroupCollection
                    LGC.Column = DVGReportResultsColumnView.SortInfo(ii).Column.FieldName
                    LGC.SortOrder = DVGReportResultsColumnView.SortInfo(ii).SortOrder
                    For ki1 As Integer = 0 To GC.Columns.Count - 1
                        Dim LG As New VDMGridGroup
                        LG.Column = GC.Columns(ki1).FieldName
                        LG.SortOrder = GC.Columns(ki1).SortOrder
                        LGC.Columns.Add(LG)
                    Next
                    LGroup.Add(LGC)
                Else
                    Dim LGC As New VDMGridGroupCollection
                    LGC.Column = DVGReportResultsColumnView.SortInfo(ii).Column.FieldName
                    LGC.SortOrder = DVGReportResultsColumnView.SortInfo(ii).SortOrder
                    LGroup.Add(LGC)
                End If

            Next
            ' The name after the prefix is the expression name. "@VDMEX.Margin" splits into "@",
            ' "VDMEX", "Margin", so info(1) is "Margin", and the file name below becomes
            ' "Margin.vdmex".
            If SelectedColumnName.Contains("@VDMEX.") Then
                ' The caption is read before PopulateColumns regenerates the columns and is
                ' reapplied to the rebuilt column afterwards.
                Dim Caption As String = DVGReportResultsColumnView.Columns(SelectedColumnName).Caption

                ' Columns are regenerated from the current data source before Col1 is fetched
                ' below, so Col1 refers to the new column object.
                dvgReportResults.MainView.PopulateColumns()
                DVGReportResultsColumnView.ClearSorting()
                Dim VDE As VDMExpression
                Dim info() As String = Split(SelectedColumnName, ".",
                                             -1, CompareMethod.Text)
                ' The stored expression comes from the view's embedded list only when embedding is
                ' on and that list has entries. Otherwise it is read from
                ' DefaultFormulasDirectory, then the database name, then "\<name>.vdmex". The
                ' settings value is joined directly to the database name, so it must already end
                ' with a path separator.
                If RunInfo.View.EmbedExpressions = True Then
                    If RunInfo.View.EmbededExpressions.Count > 0 Then
                        VDE = ReadExpressionFromView(RunInfo.View, info(1))
                    Else
                        VDE = ReadExpression(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))) & "\" & SelectedColumnName.ToString.Replace("@VDMEX.", "") & ".vdmex", SelectedColumnName.ToString.Replace("@VDMEX.", ""))
                    End If
                Else
                    VDE = ReadExpression(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))) & "\" & SelectedColumnName.ToString.Replace("@VDMEX.", "") & ".vdmex", SelectedColumnName.ToString.Replace("@VDMEX.", ""))
                End If

                ' Making the column an unbound Object column that carries the stored expression
                ' opens the editor with that text already filled in.
                Dim Col1 As GridColumn = DVGReportResultsColumnView.Columns(SelectedColumnName)
                Col1.UnboundType = UnboundColumnType.Object
                Col1.UnboundExpression = VDE.Expression

                ' After this call returns, Col1.UnboundExpression is read as the edited text, both
                ' for saving and for the embedded entry.
                DVGReportResultsColumnView.ShowUnboundExpressionEditor(Col1)

                ' The two branches below differ only in how the table is obtained and in the
                ' prompt wording. A DataTable source is changed in place, while a DataView source
                ' is first copied out with ToTable.
                If TypeOf dvgReportResults.DataSource Is DataTable Then
                    Dim Col2 As New DataColumn
                    Col2.ColumnName = SelectedColumnName
                    ' VDE.DataType is a type name string resolved at run time. The same string is
                    ' written back into the stored expression unchanged.
                    Col2.DataType = Type.GetType(VDE.DataType)
                    Dim dt As DataTable = dvgReportResults.DataSource
                    ' The old data column is dropped. UpdateColumnToTable then receives the grid
                    ' column's AbsoluteIndex together with the new typed column and returns the
                    ' table that is used from here on.
                    dt.Columns.Remove(SelectedColumnName)
                    dt = UpdateColumnToTable(dt, DVGReportResultsColumnView, DVGReportResultsColumnView.Columns(SelectedColumnName).AbsoluteIndex, Col2)
                    DVGReportResultsColumnView.Columns(SelectedColumnName).Caption = Caption
                    ' When embedding is on and the list has entries, the matching embedded entry
                    ' is updated and the user chooses whether to write the library file too. In
                    ' every other case the file is written without asking.
                    If RunInfo.View.EmbedExpressions = True Then
                        If RunInfo.View.EmbededExpressions.Count > 0 Then
                            For ii As Integer = 0 To RunInfo.View.EmbededExpressions.Count - 1
                                Dim VDM As VDMExpression = RunInfo.View.EmbededExpressions.Item(ii)
                                info = Split(SelectedColumnName, ".",
                                             -1, CompareMethod.Text)
                                ' The test is case-insensitive because of Option Compare Text.
                                ' Exit For means that, among embedded expressions sharing a name,
                                ' only the first one is updated.
                                If info(1) = VDM.Name Then
                                    VDM.Expression = Col1.UnboundExpression
                                    VDM.DataType = VDE.DataType
                                    Dim YN As New VDMYesNoMessageBox
                                    YN.LabelControl1.Text = "Would you like to update VDM's Expression library?"
                                    YN.YesNoType = "Update Expression"
                                    YN.ShowDialog()
                                    If YN.Response = "Yes" Then
                                        ' The per-database folder is created first, because the
                                        ' StreamWriter below cannot create missing directories.
                                        If IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1)))) = False Then
                                            IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))))
                                        End If
                                        Dim tmpLine As String = SelectedColumnName.Replace("@VDMEX.", "")
                                        Dim tmpWriter As System.IO.StreamWriter = New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))) & "\" & tmpLine & ".vdmex")
                                        ' The stored layout is "!!True!!False!!" followed by the
                                        ' expression, "!!", the type name and a closing "!!". For
                                        ' example, "!!True!!False![Price] -
                                        ' [Cost]!!System.Decimal!!". Opening a StreamWriter on a
                                        ' path replaces any existing file.
                                        tmpWriter.Write("!!True!!False!!" & Col1.UnboundExpression & "!!" & VDE.DataType & "!!")
                                        tmpWriter.Close()
                                    End If
                                    Exit For
                                End If
                            Next
                        Else
                            ' With embedding on but an empty embedded list, the expression was
                            ' read from the library file, so the file is updated without a prompt.
                            If IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1)))) = False Then
                                IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))))
                            End If
                            Dim tmpLine As String = SelectedColumnName.Replace("@VDMEX.", "")
                            Dim tmpWriter As System.IO.StreamWriter = New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))) & "\" & tmpLine & ".vdmex")
                            tmpWriter.Write("!!True!!False!!" & Col1.UnboundExpression & "!!" & VDE.DataType & "!!")
                            tmpWriter.Close()
                        End If
                    Else
                        ' Without embedding, the library file is the only store, so it is always
                        ' rewritten.
                        If IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1)))) = False Then
                            IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))))
                        End If
                        Dim tmpLine As String = SelectedColumnName.Replace("@VDMEX.", "")
                        Dim tmpWriter As System.IO.StreamWriter = New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))) & "\" & tmpLine & ".vdmex")
                        tmpWriter.Write("!!True!!False!!" & Col1.UnboundExpression & "!!" & VDE.DataType & "!!")
                        tmpWriter.Close()
                    End If
                    ' BindingTable and BindingTableFiltered each get their own Copy, so later
                    ' filtering of one does not change the other's rows. The grid is bound to the
                    ' filtered copy.
                    AppConnections.UpdateResults(dt)
                    AppConnections.BindingTable = dt.Copy
                    AppConnections.BindingTableFiltered = dt.Copy

                    ' The view reference is fetched again from MainView after the columns were
                    ' regenerated, before the data source is replaced.
                    DVGReportResultsColumnView = dvgReportResults.MainView
                    dvgReportResults.DataSource = AppConnections.BindingTableFiltered
                    DVGReportResultsColumnView.ActiveFilterString = tmpFilter
                    ' Replays the snapshot. Merged entries are rebuilt as GridMergedColumnSortInfo
                    ' from the saved member columns, looked up by field name. Plain entries are
                    ' added back as a single column with its order.
                    For ii As Integer = 0 To LGroup.Count - 1
                        If LGroup.Item(ii).Columns.Count > 0 Then
                            Dim colList As New List(Of GridColumn)
                            Dim sortList As New List(Of DevExpress.Data.ColumnSortOrder)
                            For kk As Integer = 0 To LGroup.Item(ii).Columns.Count - 1
                                colList.Add(DVGReportResultsColumnView.Columns(LGroup.Item(ii).Columns(kk).Column))
                                sortList.Add(LGroup.Item(ii).Columns(kk).SortOrder)

                            Next
                            Dim SI As New DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo(colList.ToArray, sortList.ToArray)
                            DVGReportResultsColumnView.SortInfo.Add(SI)
                        Else
                            DVGReportResultsColumnView.SortInfo.Add(DVGReportResultsColumnView.Columns(LGroup.Item(ii).Column), LGroup.Item(ii).SortOrder)
                        End If
                    Next
                    ' Reapplies the view's field formatting, saves the grid layout, rebuilds
                    ' DVDetails over the newly bound table and flags the view as changed, in that
                    ' order.
                    FormatDVGFields(RunInfo.View)
                    SaveDetailsDvgStream()
                    DVDetails = New DataView(AppConnections.BindingTableFiltered)
                    ChangesMade()
                ElseIf TypeOf dvgReportResults.DataSource Is DataView Then
                    Dim Col2 As New DataColumn
                    Col2.ColumnName = SelectedColumnName
                    Col2.DataType = Type.GetType(VDE.DataType)
                    Dim dt As DataTable = dvgReportResults.DataSource.ToTable
                    dt.Columns.Remove(SelectedColumnName)
                    dt = UpdateColumnToTable(dt, DVGReportResultsColumnView, DVGReportResultsColumnView.Columns(SelectedColumnName).AbsoluteIndex, Col2)
                    DVGReportResultsColumnView.Columns(SelectedColumnName).Caption = Caption
                    If RunInfo.View.EmbedExpressions = True Then
                        If RunInfo.View.EmbededExpressions.Count > 0 Then
                            For ii As Integer = 0 To RunInfo.View.EmbededExpressions.Count - 1
                                Dim VDM As VDMExpression = RunInfo.View.EmbededExpressions.Item(ii)
                                info = Split(SelectedColumnName, ".",
                                             -1, CompareMethod.Text)
                                If info(1) = VDM.Name Then
                                    VDM.Expression = Col1.UnboundExpression
                                    VDM.DataType = VDE.DataType
                                    Dim YN As New VDMYesNoMessageBox
                                    ' The wording here differs from the DataTable branch, but a
                                    ' "Yes" answer writes the same library file.
                                    YN.LabelControl1.Text = "Would you like to update the local expression?"
                                    YN.YesNoType = "Update Expression"
                                    YN.ShowDialog()
                                    If YN.Response = "Yes" Then
                                        If IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1)))) = False Then
                                            IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))))
                                        End If
                                        Dim tmpLine As String = SelectedColumnName.Replace("@VDMEX.", "")
                                        Dim tmpWriter As System.IO.StreamWriter = New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))) & "\" & tmpLine & ".vdmex")
                                        tmpWriter.Write("!!True!!False!!" & Col1.UnboundExpression & "!!" & VDE.DataType & "!!")
                                        tmpWriter.Close()
                                    End If
                                    Exit For
                                End If
                            Next
                        Else
                            If IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1)))) = False Then
                                IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))))
                            End If
                            Dim tmpLine As String = SelectedColumnName.Replace("@VDMEX.", "")
                            Dim tmpWriter As System.IO.StreamWriter = New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))) & "\" & tmpLine & ".vdmex")
                            tmpWriter.Write("!!True!!False!!" & Col1.UnboundExpression & "!!" & VDE.DataType & "!!")
                            tmpWriter.Close()
                        End If
                    Else
                        If IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1)))) = False Then
                            IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))))
                        End If
                        Dim tmpLine As String = SelectedColumnName.Replace("@VDMEX.", "")
                        Dim tmpWriter As System.IO.StreamWriter = New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, info(1))) & "\" & tmpLine & ".vdmex")
                        tmpWriter.Write("!!True!!False!!" & Col1.UnboundExpression & "!!" & VDE.DataType & "!!")
                        tmpWriter.Close()
                    End If
                    ' As in the DataTable branch, results are updated and two separate copies
                    ' become the binding tables.
                    AppConnections.UpdateResults(dt)
                    AppConnections.BindingTable = dt.Copy
                    AppConnections.BindingTableFiltered = dt.Copy
                    DVGReportResultsColumnView = dvgReportResults.MainView
                    dvgReportResults.DataSource = AppConnections.BindingTableFiltered
                    DVGReportResultsColumnView.ActiveFilterString = tmpFilter
                    For ii As Integer = 0 To LGroup.Count - 1
                        If LGroup.Item(ii).Columns.Count > 0 Then
                            Dim colList As New List(Of GridColumn)
                            Dim sortList As New List(Of DevExpress.Data.ColumnSortOrder)
                            For kk As Integer = 0 To LGroup.Item(ii).Columns.Count - 1
                                colList.Add(DVGReportResultsColumnView.Columns(LGroup.Item(ii).Columns(kk).Column))
                                sortList.Add(LGroup.Item(ii).Columns(kk).SortOrder)

                            Next
                            Dim SI As New DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo(colList.ToArray, sortList.ToArray)
                            DVGReportResultsColumnView.SortInfo.Add(SI)
                        Else
                            DVGReportResultsColumnView.SortInfo.Add(DVGReportResultsColumnView.Columns(LGroup.Item(ii).Column), LGroup.Item(ii).SortOrder)
                        End If
                    Next
                    FormatDVGFields(RunInfo.View)
                    SaveDetailsDvgStream()
                    DVDetails = New DataView(AppConnections.BindingTableFiltered)
                    ChangesMade()
                End If
                ' Runs after either branch, refreshing the type images and expression parameter
                ' lists from the newly bound filtered table.
                ApplyDetailDataTypeImages(AppConnections.BindingTableFiltered)
                PopulateExpressionAndFormulaParameters(RunInfo.View)
            Else
                ' Any unbound type other than Bound counts as an expression column here. Edits
                ' made this way stay on the grid column and are not written to a file or to the
                ' view.
                If Not DVGReportResultsColumnView.Columns(SelectedColumnName).UnboundType = UnboundColumnType.Bound Then
                    DVGReportResultsColumnView.ShowUnboundExpressionEditor(DVGReportResultsColumnView.Columns(SelectedColumnName))
                Else
                    XtraMessageBox.Show("Can only edit expressions.  The selected column was: " & SelectedColumnName)
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Column not an expression. Could not edit.  Selected column: " & SelectedColumnName,,, "Warning", 19732, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                End If
            End If
            ' Returns focus to the details grid after the editor or message closes.
            dvgReportResults.Focus()
        Catch ex As Exception
            ' Unlike the export handlers, a failure here is both logged and shown to the user.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error editing expression. " & ex.Message,,, "Error", 3129, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            XtraMessageBox.Show("The expression could not be edited: " & ex.Message)
        End Try
    End Sub

End Class
