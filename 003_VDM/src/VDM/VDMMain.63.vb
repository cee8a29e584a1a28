' Option Compare Text makes every "=" string test in this file case-insensitive, including the
' match of holdarray(1) against embedded expression names. The handler edits the expression behind
' the results-grid column whose key is held in holdingobject. It first copies out the grid's
' filter and sort state. For keys containing "#", it loads the stored expression, opens the grid's
' unbound expression editor, rebuilds that column in the bound table, and writes the edited
' expression back to the view and/or a formulas text file. It then rebinds the grid, reapplies the
' saved filter and sorts, and refreshes dependent panels; other keys only get the editor when
' their column is unbound.
Option Compare Text

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "EditExpression"
    ''' <summary>
    ''' Runs on a click of btnEditExpression and works only from holdingobject, which must name an
    ''' existing grid column before the click. Nothing is rethrown: any exception ends in the Catch
    ''' block, and changes made before the failing step stay in place.
    ''' </summary>
    Private Sub btnEditExpression_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnEditExpression.ItemClick
        Try
            With BRATAREX.VDMMain.CurrentUsage
                ' The usage counter goes up on every click, before any check, so refused edits of
                ' bound columns are counted too.
                .ExpressionsEdited += 1
            End With
            ' PopulateColumns, ClearSorting and the DataSource swap further down discard the
            ' grid's filter and sorting. Both are therefore copied out here and reapplied once the
            ' new table is bound.
            Dim Filter = BRATAREX.VDMMain.DvgReportResultsColumnView.ActiveFilterString
            Dim SortInfo As New List(Of BRATAREX.VDMMain.SortSave)
            ' Builds one SortSave per SortInfo entry, in the grid's order, so the restore loop can
            ' add them back with the same sort priority.
            For i = 0 To BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo.Count - 1
                ' A merged entry sorts several columns as one unit. It is saved with a nested
                ' SortColumn list: for example, a merged sort on A ascending and B descending
                ' becomes a SortSave whose Columns holds [A asc, B desc], and the restore loop
                ' rebuilds it as a single GridMergedColumnSortInfo.
                If TypeOf BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo(i) Is DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo Then
                    Dim CSI As DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo = BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo(i)
                    ' The outer Column and SortOrder come from the merged entry itself. The
                    ' restore loop ignores them whenever the nested Columns list is non-empty.
                    Dim MergedSavedColumnInfo As New BRATAREX.VDMMain.SortSave With {.Column = BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo(i).Column.FieldName, .SortOrder = BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo(i).SortOrder}
                    For z = 0 To CSI.Columns.Count - 1
                        Dim MergedSortInfo As New BRATAREX.VDMMain.SortColumn With {.Column = CSI.Columns(z).FieldName, .SortOrder = CSI.Columns(z).SortOrder}
                        MergedSavedColumnInfo.Columns.Add(MergedSortInfo)
                    Next
                    SortInfo.Add(MergedSavedColumnInfo)
                Else
                    ' Plain sorts add nothing to Columns, and the restore loop relies on
                    ' Columns.Count being 0 to treat them as single-column sorts.
                    Dim SI As New BRATAREX.VDMMain.SortSave With {.Column = BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo(i).Column.FieldName, .SortOrder = BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo(i).SortOrder}
                    SortInfo.Add(SI)
                End If
            Next
            ' Only keys containing "#" take the rebuild-and-save path. Any other key falls through
            ' to the plain editor branch at the end.
            If holdingobject.Contains("#") Then
                ' The caption is read before PopulateColumns regenerates the columns, and is put
                ' back on the new column after the table is rebuilt.
                Dim holdcaption As String = BRATAREX.VDMMain.DvgReportResultsColumnView.Columns(holdingobject).Caption
                dvgReportResults.MainView.PopulateColumns()
                ' Sorting is cleared so that the saved SortInfo list can later be applied to a
                ' clean grid without stacking on old entries.
                BRATAREX.VDMMain.DvgReportResultsColumnView.ClearSorting()
                Dim holdexpression As VDMExpression
                ' holdarray(1) is the text after the first ":" in the key. It serves as the
                ' expression name and selects the connection. A key without ":" makes this index
                ' fail, and the Catch block logs the error.
                Dim holdarray() As String = Split(holdingobject, ":")
                ' The expression comes from the view's embedded list only when the view embeds
                ' expressions and that list is non-empty. In every other case it is read from the
                ' formulas file.
                If BRATAREX.VDMMain.CurrentView.View.EmbedExpressions Then
                    If BRATAREX.VDMMain.CurrentView.View.EmbededExpressions.Count > 0 Then
                        holdexpression = BRATAREX.VDMMain.GetExpressionAsVDMExpression(BRATAREX.VDMMain.CurrentView.View, holdarray(1))
                    Else
                        ' The file path is DefaultFormulasDirectory, then the database name of the
                        ' connection chosen by holdarray(1), then "\", then the key with every "#"
                        ' removed, then ".txt". The write-back code below builds exactly the same
                        ' path.
                        holdexpression = BRATAREX.VDMMain.ReturnVDMExpression(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))) & "\" & holdingobject.ToString.Replace("#", "") & ".txt", holdingobject.ToString.Replace("#", ""))
                    End If
                Else
                    holdexpression = BRATAREX.VDMMain.ReturnVDMExpression(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))) & "\" & holdingobject.ToString.Replace("#", "") & ".txt", holdingobject.ToString.Replace("#", ""))
                End If
                ' The column is fetched after PopulateColumns, so it is the regenerated grid
                ' column, not the one from before the click.
                Dim currentcolumn As DevExpress.XtraGrid.Columns.GridColumn = BRATAREX.VDMMain.DvgReportResultsColumnView.Columns(holdingobject)
                ' The stored expression is loaded into the column as an Object unbound expression
                ' so that the editor opens with it. After the editor returns,
                ' currentcolumn.UnboundExpression is read as the edited text.
                currentcolumn.UnboundType = DevExpress.Data.UnboundColumnType.Object
                currentcolumn.UnboundExpression = holdexpression.Expression
                BRATAREX.VDMMain.DvgReportResultsColumnView.ShowUnboundExpressionEditor(currentcolumn)
                ' The DataTable branch and the DataView branch below run the same steps and differ
                ' only in where the table comes from and in the prompt text. A change to one
                ' normally has to be repeated in the other. With any other data source, only the
                ' images and parameters are refreshed.
                If TypeOf (dvgReportResults.DataSource) Is DataTable Then
                    ' The replacement column reuses the key as its name. Its type comes from
                    ' holdexpression.DataType, which must be a full type name that Type.GetType
                    ' can resolve, for example System.Decimal.
                    Dim hc As New DataColumn() With {.ColumnName = holdingobject, .DataType = Type.GetType(holdexpression.DataType)}
                    Dim bt As DataTable = dvgReportResults.DataSource
                    ' The old column is removed first because a DataTable rejects a second column
                    ' with the same name. DataTableNewColumn then receives the grid column's
                    ' AbsoluteIndex along with hc.
                    bt.Columns.Remove(holdingobject)
                    bt = DataTableNewColumn(bt, BRATAREX.VDMMain.DvgReportResultsColumnView, BRATAREX.VDMMain.DvgReportResultsColumnView.Columns(holdingobject).AbsoluteIndex, hc)
                    BRATAREX.VDMMain.DvgReportResultsColumnView.Columns(holdingobject).Caption = holdcaption
                    ' Embedded views with entries update the matching embedded expression and only
                    ' ask before writing the file. Embedded views with an empty list, and
                    ' non-embedded views, always write the file.
                    If BRATAREX.VDMMain.CurrentView.View.EmbedExpressions Then
                        If BRATAREX.VDMMain.CurrentView.View.EmbededExpressions.Count > 0 Then
                            For i = 0 To BRATAREX.VDMMain.CurrentView.View.EmbededExpressions.Count - 1
                                Dim cvi As VDMExpression = BRATAREX.VDMMain.CurrentView.View.EmbededExpressions(i)
                                holdarray = Split(holdingobject, ":")
                                ' Only the first embedded entry whose name matches is updated;
                                ' Exit For stops the search there. If no entry matches, nothing is
                                ' updated and no file is written.
                                If holdarray(1) = cvi.Name Then
                                    ' The embedded entry takes the edited text together with the
                                    ' data type that was loaded before the edit.
                                    cvi.Expression = currentcolumn.UnboundExpression
                                    cvi.DataType = holdexpression.DataType
                                    ' Only a response of exactly "Y" leads to the file write. Any
                                    ' other answer keeps the change in the view alone.
                                    Dim Message As New VDMYesNoMessageBox
                                    Message.LabelControl1.Text = "Do you wish to update the source?"
                                    Message.YesNoType = "YN"
                                    Dim s = Message.ShowDialog
                                    Dim response = Message.Response
                                    If response = "Y" Then
                                        ' The per-database folder is created when missing, because
                                        ' StreamWriter does not create directories.
                                        If Not (IO.Directory.Exists(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))) Then
                                            Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))
                                        End If
                                        Dim newholdingobject As String = holdingobject.Replace("#", "")
                                        ' StreamWriter opened on a path replaces any existing
                                        ' file.
                                        Dim ewWriter As New IO.StreamWriter(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))) & "\" & newholdingobject & ".txt")
                                        ' The file has two lines: the expression with its prefix,
                                        ' then the type name. For example, [A]+[B] of type
                                        ' System.Decimal is written as "Expression := [A]+[B]"
                                        ' CRLF "System.Decimal" CRLF, the same layout the
                                        ' formulas-file branch reads back.
                                        ewWriter.Write("Expression := " & currentcolumn.UnboundExpression & vbCrLf & holdexpression.DataType & vbCrLf)
                                        ewWriter.Close()
                                    End If
                                    Exit For
                                End If
                            Next
                        Else
                            If Not (IO.Directory.Exists(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))) Then
                                Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))
                            End If
                            Dim newholdingobject As String = holdingobject.Replace("#", "")
                            Dim ewWriter As New IO.StreamWriter(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))) & "\" & newholdingobject & ".txt")
                            ewWriter.Write("Expression := " & currentcolumn.UnboundExpression & vbCrLf & holdexpression.DataType & vbCrLf)
                            ewWriter.Close()
                        End If
                    Else
                        If Not (IO.Directory.Exists(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))) Then
                            IO.Directory.CreateDirectory(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))
                        End If
                        Dim newholdingobject As String = holdingobject.Replace("#", "")
                        Dim ewWriter As New IO.StreamWriter(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))) & "\" & newholdingobject & ".txt")
                        ewWriter.Write("Expression := " & currentcolumn.UnboundExpression & vbCrLf & holdexpression.DataType & vbCrLf)
                        ewWriter.Close()
                    End If
                    ' BindingTable and BindingTableFiltered each get their own DataTable.Copy, so
                    ' they share no rows with bt or with each other.
                    BRATAREX.VDMMain.DataHandler.UpdateResults(bt)
                    BRATAREX.VDMMain.DataHandler.BindingTable = bt.Copy
                    BRATAREX.VDMMain.DataHandler.BindingTableFiltered = bt.Copy
                    ' The cached view reference is refreshed before the filtered copy is bound.
                    ' The saved filter string is then reapplied to that view.
                    BRATAREX.VDMMain.DvgReportResultsColumnView = dvgReportResults.MainView
                    dvgReportResults.DataSource = BRATAREX.VDMMain.DataHandler.BindingTableFiltered
                    BRATAREX.VDMMain.DvgReportResultsColumnView.ActiveFilterString = Filter
                    ' Saved sorts are re-added in their original order, and each column is looked
                    ' up by field name in the regenerated grid.
                    For s = 0 To SortInfo.Count - 1
                        If SortInfo(s).Columns.Count > 0 Then
                            Dim gC As New List(Of DevExpress.XtraGrid.Columns.GridColumn)
                            Dim sO As New List(Of DevExpress.Data.ColumnSortOrder)
                            For c = 0 To SortInfo(s).Columns.Count - 1
                                gC.Add(BRATAREX.VDMMain.DvgReportResultsColumnView.Columns.Item(SortInfo(s).Columns(c).Column))
                                sO.Add(SortInfo(s).Columns(c).SortOrder)
                            Next
                            ' The column and order lists are filled in step, so element n of each
                            ' describes the same column of the merged sort.
                            Dim MultiSort As New DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo(gC.ToArray, sO.ToArray)
                            BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo.Add(MultiSort)
                        Else
                            BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo.Add(BRATAREX.VDMMain.DvgReportResultsColumnView.Columns.Item(SortInfo(s).Column), SortInfo(s).SortOrder)
                        End If
                    Next
                    ' Format rules, column checks, the ViewForDVG view and the properties panel
                    ' are refreshed only after rebinding. ViewForDVG is built here so that it
                    ' wraps the newly assigned filtered table.
                    GridFormatRules.SetGroupFormatRules(BRATAREX.VDMMain.CurrentView.View)
                    CheckAllColumns()
                    BRATAREX.VDMMain.ViewForDVG = New DataView(BRATAREX.VDMMain.DataHandler.BindingTableFiltered)
                    BRATAREX.VDMMain.UpdatePropertiesDataVisualGrid()
                Else
                    ' The DataView case repeats the DataTable case, but it edits the table beneath
                    ' the view.
                    If TypeOf (dvgReportResults.DataSource) Is DataView Then
                        Dim hc As New DataColumn() With {.ColumnName = holdingobject, .DataType = Type.GetType(holdexpression.DataType)}
                        ' The column is removed from the view's underlying table itself, so the
                        ' view loses that column as well.
                        Dim bt As DataTable = dvgReportResults.DataSource.Table
                        bt.Columns.Remove(holdingobject)
                        bt = DataTableNewColumn(bt, BRATAREX.VDMMain.DvgReportResultsColumnView, BRATAREX.VDMMain.DvgReportResultsColumnView.Columns(holdingobject).AbsoluteIndex, hc)
                        BRATAREX.VDMMain.DvgReportResultsColumnView.Columns(holdingobject).Caption = holdcaption
                        If BRATAREX.VDMMain.CurrentView.View.EmbedExpressions Then
                            If BRATAREX.VDMMain.CurrentView.View.EmbededExpressions.Count > 0 Then
                                For i = 0 To BRATAREX.VDMMain.CurrentView.View.EmbededExpressions.Count - 1
                                    Dim cvi As VDMExpression = BRATAREX.VDMMain.CurrentView.View.EmbededExpressions(i)
                                    holdarray = Split(holdingobject, ":")
                                    If holdarray(1) = cvi.Name Then
                                        cvi.Expression = currentcolumn.UnboundExpression
                                        cvi.DataType = holdexpression.DataType
                                        Dim Message As New VDMYesNoMessageBox
                                        ' Same decision as in the DataTable branch: "Y" writes the
                                        ' formula file, and anything else keeps the edit in the
                                        ' view only.
                                        Message.LabelControl1.Text = "Do you also wish to save this formula into the formulas directory?"
                                        Message.YesNoType = "YN"
                                        Message.ShowDialog()
                                        Dim response = Message.Response
                                        If response = "Y" Then
                                            If Not (IO.Directory.Exists(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))) Then
                                                IO.Directory.CreateDirectory(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))
                                            End If
                                            Dim newholdingobject As String = holdingobject.Replace("#", "")
                                            Dim ewWriter As New IO.StreamWriter(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))) & "\" & newholdingobject & ".txt")
                                            ewWriter.Write("Expression := " & currentcolumn.UnboundExpression & vbCrLf & holdexpression.DataType & vbCrLf)
                                            ewWriter.Close()
                                        End If
                                        Exit For
                                    End If
                                Next
                            Else
                                If Not (IO.Directory.Exists(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))) Then
                                    Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))
                                End If
                                Dim newholdingobject As String = holdingobject.Replace("#", "")
                                Dim ewWriter As New IO.StreamWriter(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))) & "\" & newholdingobject & ".txt")
                                ewWriter.Write("Expression := " & currentcolumn.UnboundExpression & vbCrLf & holdexpression.DataType & vbCrLf)
                                ewWriter.Close()
                            End If
                        Else
                            ' As in the DataTable branch, non-embedded views always write the
                            ' formula file.
                            If Not (IO.Directory.Exists(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))) Then
                                Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))))
                            End If
                            Dim newholdingobject As String = holdingobject.Replace("#", "")
                            Dim ewWriter As New IO.StreamWriter(BRATAREX.VDMMain.Preferences.DefaultFormulasDirectory & BRATAREX.VDMMain.DataHandler.ReturnDatabase(BRATAREX.VDMMain.ReturnConnectionFromView(BRATAREX.VDMMain.CurrentView.View, holdarray(1))) & "\" & newholdingobject & ".txt")
                            ewWriter.Write("Expression := " & currentcolumn.UnboundExpression & vbCrLf & holdexpression.DataType & vbCrLf)
                            ewWriter.Close()
                        End If
                        ' From here on the steps match the DataTable branch: store results, make
                        ' two independent copies, rebind, then restore filter, sorts and dependent
                        ' panels.
                        BRATAREX.VDMMain.DataHandler.UpdateResults(bt)
                        BRATAREX.VDMMain.DataHandler.BindingTable = bt.Copy
                        BRATAREX.VDMMain.DataHandler.BindingTableFiltered = bt.Copy
                        BRATAREX.VDMMain.DvgReportResultsColumnView = dvgReportResults.MainView
                        dvgReportResults.DataSource = BRATAREX.VDMMain.DataHandler.BindingTableFiltered
                        BRATAREX.VDMMain.DvgReportResultsColumnView.ActiveFilterString = Filter
                        For s = 0 To SortInfo.Count - 1
                            If SortInfo(s).Columns.Count > 0 Then
                                Dim gC As New List(Of DevExpress.XtraGrid.Columns.GridColumn)
                                Dim sO As New List(Of DevExpress.Data.ColumnSortOrder)
                                For c = 0 To SortInfo(s).Columns.Count - 1
                                    gC.Add(BRATAREX.VDMMain.DvgReportResultsColumnView.Columns.Item(SortInfo(s).Columns(c).Column))
                                    sO.Add(SortInfo(s).Columns(c).SortOrder)
                                Next
                                Dim MultiSort As New DevExpress.XtraGrid.Columns.GridMergedColumnSortInfo(gC.ToArray, sO.ToArray)
                                BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo.Add(MultiSort)
                            Else
                                BRATAREX.VDMMain.DvgReportResultsColumnView.SortInfo.Add(BRATAREX.VDMMain.DvgReportResultsColumnView.Columns.Item(SortInfo(s).Column), SortInfo(s).SortOrder)
                            End If
                        Next
                        GridFormatRules.SetGroupFormatRules(BRATAREX.VDMMain.CurrentView.View)
                        CheckAllColumns()
                        BRATAREX.VDMMain.ViewForDVG = New DataView(BRATAREX.VDMMain.DataHandler.BindingTableFiltered)
                        BRATAREX.VDMMain.UpdatePropertiesDataVisualGrid()
                    End If
                End If
                ' Data type images and expression parameters are refreshed for every "#" key, even
                ' when neither data source branch ran.
                ApplyDetailDataTypeImages(BRATAREX.VDMMain.DataHandler.BindingTableFiltered)
                PopulateExpressionAndFormulaParameters(BRATAREX.VDMMain.CurrentView.View)
            Else
                ' Keys without "#" get no reload, rebind or file write. Unbound columns simply
                ' open the editor on the live grid column.
                If BRATAREX.VDMMain.DvgReportResultsColumnView.Columns(holdingobject).UnboundType <> DevExpress.Data.UnboundColumnType.Bound Then
                    BRATAREX.VDMMain.DvgReportResultsColumnView.ShowUnboundExpressionEditor(BRATAREX.VDMMain.DvgReportResultsColumnView.Columns(holdingobject))
                Else
                    ' Bound columns hold plain data rather than an expression, so the user is told
                    ' they cannot be edited.
                    Dim Response = DevExpress.XtraEditors.XtraMessageBox.Show("Sorry but this is not an expression and therefore cannot be edited: " & holdingobject)
                    ' The refusal is also written to the log as a Warning with code 19732,
                    ' together with the selected connection.
                    BRATAREX.VDMMain.AppendWriteError(BRATAREX.VDMMain.VDMLogFile, BRATAREX.VDMMain.CurrentView.View.ViewName, "Not an expression, cannot be edited: " & holdingobject, False, "", "Warning", 19732, BRATAREX.VDMMain.DataHandler.ReturnConnection(BRATAREX.VDMMain.DataHandler.SelectedConnection))
                End If
            End If
            ' Focus goes back to the grid after every path that did not throw.
            dvgReportResults.Focus()
        Catch ex As Exception
            ' Failures are logged as an Error with code 3129 and the exception message.
            BRATAREX.VDMMain.AppendWriteError(BRATAREX.VDMMain.VDMLogFile, BRATAREX.VDMMain.CurrentView.View.ViewName, "Check the console for errors in edit, sorry but there may be an issue with the last item performed!" & vbCrLf & ex.Message, False, "", "Error", 3129, BRATAREX.VDMMain.DataHandler.ReturnConnection(BRATAREX.VDMMain.DataHandler.SelectedConnection))
        End Try
    End Sub
#End Region
End Class
End Namespace
