' Lets the user edit and retype the calculated "@VDMEX." expression columns of the summary and
' report grids, and stores each expression either in the view's embedded expression list or as a
' .vdmex file under VDMSettings.DefaultFormulasDirectory, in a folder named for the database of
' the expression's connection. Editing a summary expression saves the grid's filter and sort,
' opens the DevExpress expression editor, rebuilds the column in the backing DataTable, stores the
' result, and then restores the filter and sort and saves the grid layout. The data-type buttons
' change the display format, record the new type, and then ask the user to search again. All of
' this works through the shared fields SelectedColumnName, RunInfo.View and the grid view
' references. Option Compare Text makes every = string comparison here case-insensitive, such as
' the matching of embedded expression names and of "Yes" answers; .NET methods like Contains,
' StartsWith and Replace are not affected.
Option Compare Text

Imports System.Data.SqlClient
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub BtnEditExpressionSummary_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnEditExpressionSummary.ItemClick
        DvgSummaryView = dvgSummary.MainView

        Try
            ' Saved now because the grid is rebuilt and rebound below, and the filter is put back
            ' afterwards.
            Dim FilterString As String = DvgSummaryView.ActiveFilterString
            ' Each entry records one sort level. Merged levels also fill Columns; plain levels
            ' leave it empty. The restore loops below tell the two kinds apart by that count.
            Dim sortInfo As New List(Of VDMGridGroupCollection)
            For sortIndex As Integer = 0 To DvgSummaryView.SortInfo.Count - 1
                ' A merged sort level sorts several columns as one, so each of its columns is
                ' stored with its own sort order.
                If TypeOf DvgSummaryView.SortInfo(sortIndex) Is GridMergedColumnSortInfo Then
                    Dim mergedSortInfo As GridMergedColumnSortInfo = CType(DvgSummaryView.SortInfo(sortIndex), GridMergedColumnSortInfo)

                    'Storing values in the serializable class instance
                    Dim gridGroupCollection As New VDMGridGroupCollection() With {
                        .Column = DvgSummaryView.SortInfo(sortIndex).Column.FieldName,
                        .SortOrder = DvgSummaryView.SortInfo(sortIndex).SortOrder
                    }
                    ' Records each merged member by field name, so it can be found again after
                    ' PopulateColumns has recreated the GridColumn objects.
                    For columnInfoIndex As Integer = 0 To mergedSortInfo.Columns.Count - 1
                        Dim gridGroup As New VDMGridGroup() With {
                            .Column = mergedSortInfo.Columns(columnInfoIndex).FieldName,
                            .SortOrder = mergedSortInfo.Columns(columnInfoIndex).SortOrder
                        }
                        gridGroupCollection.Columns.Add(gridGroup)
                    Next
                    sortInfo.Add(gridGroupCollection)
                Else
                    ' A plain sort level needs only the field name and the order.
                    Dim gridGroupCollection As New VDMGridGroupCollection() With {
                        .Column = DvgSummaryView.SortInfo(sortIndex).Column.FieldName,
                        .SortOrder = DvgSummaryView.SortInfo(sortIndex).SortOrder
                    }
                    sortInfo.Add(gridGroupCollection)
                End If
                'Creating an instance of the serializable class filled with data
                'Putting GridGroup into a collection
            Next sortIndex

            ' Contains is a case-sensitive .NET call, so only the exact prefix "@VDMEX." takes
            ' this path.
            If SelectedColumnName.Contains("@VDMEX.") Then
                Dim ColumnCaption As String = DvgSummaryView.Columns(SelectedColumnName).Caption
                ' Recreates the grid columns from the data source. The later lookups by
                ' SelectedColumnName depend on the data source still having a column of that name.
                dvgSummary.MainView.PopulateColumns()

                ' The sort levels are cleared here and added back from sortInfo after the rebind,
                ' so no level is added twice.
                DvgSummaryView.ClearSorting()
                Dim CurrentExpression As VDMExpression
                ' Items(1) is the text between the first and second dot. For "@VDMEX.Margin" it is
                ' "Margin".
                Dim Items() As String = Split(SelectedColumnName, ".")
                ' Uses the view's embedded copy only when the view embeds expressions and the list
                ' has entries. Otherwise the expression is read from its .vdmex file.
                If RunInfo.View.EmbedExpressions Then
                    If RunInfo.View.EmbededExpressions.Count > 0 Then
                        CurrentExpression = ReadExpressionFromView(RunInfo.View, Items(1))
                    Else
                        ' The path is the formulas directory, then the database name of the
                        ' expression's connection, then a backslash and the column name without
                        ' its prefix plus ".vdmex". For "@VDMEX.Margin" the file is Margin.vdmex.
                        CurrentExpression = ReadExpression(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & SelectedColumnName.ToString.Replace("@VDMEX.", "") & ".vdmex", SelectedColumnName.ToString.Replace("@VDMEX.", ""))
                    End If
                Else
                    CurrentExpression = ReadExpression(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & SelectedColumnName.ToString.Replace("@VDMEX.", "") & ".vdmex", SelectedColumnName.ToString.Replace("@VDMEX.", ""))
                End If

                ' The column becomes an unbound Object column that holds the stored expression, so
                ' the editor opens with that text.
                Dim newColumn = DvgSummaryView.Columns(SelectedColumnName)
                newColumn.UnboundType = UnboundColumnType.Object
                newColumn.UnboundExpression = CurrentExpression.Expression
                ' The editor is a modal dialog. After it closes, the edited text is read back from
                ' newColumn.UnboundExpression.
                DvgSummaryView.ShowUnboundExpressionEditor(newColumn)

                ' The DataTable and DataView branches do the same work. The DataView branch first
                ' copies its rows into a table with ToTable.
                If TypeOf dvgSummary.DataSource Is DataTable Then
                    Dim col As New DataColumn
                    col.ColumnName = SelectedColumnName
                    ' The stored type name, for example "System.Decimal", is turned into the type
                    ' of the new column.
                    col.DataType = Type.GetType(CurrentExpression.DataType)

                    Dim ds As DataTable = dvgSummary.DataSource
                    ' The old untyped column is removed first. The table returned by
                    ' UpdateColumnToTable, which is given the grid column's AbsoluteIndex, then
                    ' replaces ds.
                    ds.Columns.Remove(SelectedColumnName)
                    ds = UpdateColumnToTable(ds, DvgSummaryView, DvgSummaryView.Columns(SelectedColumnName).AbsoluteIndex, col)
                    newColumn.FieldName = SelectedColumnName
                    ' With embedded expressions, the matching entry is updated in memory and the
                    ' user decides whether to write the file too. When nothing is embedded, or the
                    ' list is empty, the file is always written.
                    If RunInfo.View.EmbedExpressions Then
                        If RunInfo.View.EmbededExpressions.Count > 0 Then
                            For eidx As Integer = 0 To RunInfo.View.EmbededExpressions.Count - 1
                                Dim CurrentVDMEx As VDMExpression = RunInfo.View.EmbededExpressions(eidx)
                                Items = Split(SelectedColumnName, ".")
                                ' The match is case-insensitive because of Option Compare Text.
                                ' Exit For stops at the first entry with that name.
                                If Items(1) = CurrentVDMEx.Name Then
                                    CurrentVDMEx.Expression = newColumn.UnboundExpression
                                    CurrentVDMEx.DataType = CurrentExpression.DataType

                                    Dim msg As New VDMYesNoMessageBox()
                                    msg.LabelControl1.Text = "Would you like to update the local expression?"
                                    msg.YesNoType = "Update Expression"
                                    msg.ShowDialog()

                                    ' Only a "Yes" answer writes the file. The in-memory change
                                    ' above is kept either way.
                                    If msg.Response = "Yes" Then
                                        ' The folder is created first because a StreamWriter
                                        ' cannot open a file in a folder that does not exist.
                                        If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                                            IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
                                        End If
                                        Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
                                        Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
                                        ' The writer overwrites any earlier file. Booleans join as
                                        ' text, so a saved line looks like "!!False!!True!![Price]
                                        ' * [Qty]!!System.Decimal!!". The edit path writes False
                                        ' then True, while ChangeExpressonDataType writes them the
                                        ' other way round.
                                        sWrite.Write("!!" & False & "!!" & True & "!!" & newColumn.UnboundExpression & "!!" & CurrentExpression.DataType & "!!")
                                        sWrite.Close()
                                    End If
                                    Exit For
                                End If

                            Next
                        Else
                            ' Embedding is on but the list is empty, so the expression came from
                            ' its file and is written back without asking.
                            If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                                IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
                            End If
                            Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
                            Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
                            sWrite.Write("!!" & False & "!!" & True & "!!" & newColumn.UnboundExpression & "!!" & CurrentExpression.DataType & "!!")
                            sWrite.Close()
                        End If
                    Else
                        ' Embedding is off, so the file is the only store and is always rewritten.
                        If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                            IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
                        End If
                        Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
                        Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
                        sWrite.Write("!!" & False & "!!" & True & "!!" & newColumn.UnboundExpression & "!!" & CurrentExpression.DataType & "!!")
                        sWrite.Close()
                    End If
                    ' The rebuilt table becomes the summary data, and SummaryBindingTable is
                    ' pointed at it before it is bound at the end of this branch.
                    dtSummary = ds
                    SummaryBindingTable = Nothing
                    SummaryBindingTable = dtSummary
                    ' Puts back the filter string captured before the rebuild.
                    DvgSummaryView.ActiveFilterString = FilterString

                    ' Rebuilds each sort level from the saved field names, in the original order.
                    ' Entries with members become merged levels, and the rest are added as
                    ' single-column sorts.
                    For sortIndex As Integer = 0 To sortInfo.Count - 1
                        If sortInfo(sortIndex).Columns.Count > 0 Then
                            Dim dtColumns As New List(Of GridColumn)
                            Dim dtColumnSort As New List(Of ColumnSortOrder)
                            For ColIdx As Integer = 0 To sortInfo(sortIndex).Columns.Count - 1
                                dtColumns.Add(DvgSummaryView.Columns(sortInfo(sortIndex).Columns(ColIdx).Column))
                                dtColumnSort.Add(sortInfo(sortIndex).Columns(ColIdx).SortOrder)
                            Next
                            Dim MergedSortInfo As New GridMergedColumnSortInfo(dtColumns.ToArray(), dtColumnSort.ToArray())
                            DvgSummaryView.SortInfo.Add(MergedSortInfo)
                        Else
                            DvgSummaryView.SortInfo.Add(DvgSummaryView.Columns.Item(sortInfo(sortIndex).Column), sortInfo(sortIndex).SortOrder)
                        End If
                    Next
                    ' Formats the fields and saves the grid layout stream before the data source
                    ' is bound again.
                    FormatDataGridViews.FormatDVGFields(RunInfo.View)
                    SaveSummaryDvgStream()
                    DvgSummaryView = dvgSummary.MainView
                    dvgSummary.DataSource = SummaryBindingTable
                    ChangesMade()
                ElseIf TypeOf dvgSummary.DataSource Is DataView Then
                    Dim col As New DataColumn
                    col.ColumnName = SelectedColumnName
                    col.DataType = Type.GetType(CurrentExpression.DataType)

                    Dim ds As DataTable = dvgSummary.DataSource.ToTable
                    ds.Columns.Remove(SelectedColumnName)
                    ds = UpdateColumnToTable(ds, DvgSummaryView, DvgSummaryView.Columns(SelectedColumnName).AbsoluteIndex, col)

                    newColumn.FieldName = SelectedColumnName

                    ' The storage rules are the same as in the DataTable branch.
                    If RunInfo.View.EmbedExpressions Then
                        If RunInfo.View.EmbededExpressions.Count > 0 Then
                            For eidx As Integer = 0 To RunInfo.View.EmbededExpressions.Count - 1
                                Dim CurrentVDMEx As VDMExpression = RunInfo.View.EmbededExpressions(eidx)
                                Items = Split(SelectedColumnName, ".")
                                If Items(1) = CurrentVDMEx.Name Then
                                    CurrentVDMEx.Expression = newColumn.UnboundExpression
                                    CurrentVDMEx.DataType = CurrentExpression.DataType

                                    Dim msg As New VDMYesNoMessageBox()
                                    msg.LabelControl1.Text = "Would you like to update the local expression?"
                                    msg.YesNoType = "Update Expression"
                                    msg.ShowDialog()

                                    If msg.Response = "Yes" Then
                                        If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                                            IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
                                        End If
                                        Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
                                        Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
                                        sWrite.Write("!!" & False & "!!" & True & "!!" & newColumn.UnboundExpression & "!!" & CurrentExpression.DataType & "!!")
                                        sWrite.Close()
                                    End If
                                    Exit For
                                End If

                            Next
                        Else
                            If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                                IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
                            End If
                            Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
                            Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
                            sWrite.Write("!!" & False & "!!" & True & "!!" & newColumn.UnboundExpression & "!!" & CurrentExpression.DataType & "!!")
                            sWrite.Close()
                        End If
                    Else
                        If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                            IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
                        End If
                        Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
                        Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
                        sWrite.Write("!!" & False & "!!" & True & "!!" & newColumn.UnboundExpression & "!!" & CurrentExpression.DataType & "!!")
                        sWrite.Close()
                    End If
                    dtSummary = ds
                    SummaryBindingTable = Nothing
                    SummaryBindingTable = dtSummary
                    DvgSummaryView.ActiveFilterString = FilterString

                    ' Restores the sort levels exactly as the DataTable branch does.
                    For sortIndex As Integer = 0 To sortInfo.Count - 1
                        If sortInfo(sortIndex).Columns.Count > 0 Then
                            Dim dtColumns As New List(Of GridColumn)
                            Dim dtColumnSort As New List(Of ColumnSortOrder)
                            For ColIdx As Integer = 0 To sortInfo(sortIndex).Columns.Count - 1
                                dtColumns.Add(DvgSummaryView.Columns(sortInfo(sortIndex).Columns(ColIdx).Column))
                                dtColumnSort.Add(sortInfo(sortIndex).Columns(ColIdx).SortOrder)
                            Next
                            Dim MergedSortInfo As New GridMergedColumnSortInfo(dtColumns.ToArray(), dtColumnSort.ToArray())
                            DvgSummaryView.SortInfo.Add(MergedSortInfo)
                        Else
                            DvgSummaryView.SortInfo.Add(DvgSummaryView.Columns.Item(sortInfo(sortIndex).Column), sortInfo(sortIndex).SortOrder)
                        End If
                    Next
                    FormatDataGridViews.FormatDVGFields(RunInfo.View)

                    SaveSummaryDvgStream()
                    DvgSummaryView = dvgSummary.MainView
                    dvgSummary.DataSource = SummaryBindingTable
                    ChangesMade()
                End If

                ' Runs after either branch. If the data source is neither a DataTable nor a
                ' DataView, no expression is stored, but these two calls still run.
                ApplySummaryDataTypeImages(SummaryBindingTable)
                PopulateExpressionAndFormulaParameters(RunInfo.View)
            Else
                ' A non-prefixed unbound column can be edited in place, but nothing is stored from
                ' here. Bound columns are refused.
                If DvgSummaryView.Columns(SelectedColumnName).UnboundType <> UnboundColumnType.Bound Then
                    DvgSummaryView.ShowUnboundExpressionEditor(DvgSummaryView.Columns(SelectedColumnName))
                Else
                    XtraMessageBox.Show("Can only edit expressions.")
                End If
            End If
        Catch ex As Exception
            ' Failures are logged under code 3131 and shown to the user. The grid is still
            ' refreshed below.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error editing Expression. " & ex.Message, False, , "Error", 3131, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            XtraMessageBox.Show("The expression could not be edited: " & ex.Message)
        End Try

        ' Runs whether the edit succeeded or failed, so the grid always shows its current state.
        DvgSummaryView.RefreshData()
    End Sub
    ''' <summary>
    ''' Shows group footers at all times while the option is checked and hides them otherwise. It
    ''' does nothing while the report grid has no main view.
    ''' </summary>
    Private Sub ChkEnableGroupFooterDetails_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkEnableGroupFooterDetails.CheckedChanged
        If chkEnableGroupFooterDetails.Checked Then
            If dvgReportResults.MainView IsNot Nothing Then
                CType(dvgReportResults.MainView, GridView).OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways
            End If
        Else
            If dvgReportResults.MainView IsNot Nothing Then
                CType(dvgReportResults.MainView, GridView).OptionsView.GroupFooterShowMode = GroupFooterShowMode.Hidden
            End If
        End If
    End Sub


    ''' <summary>
    ''' Tells the user that a changed data type takes effect only after a new search, and starts
    ''' VDMInitiateSearch if they answer "Yes".
    ''' </summary>
    Private Sub ExpressionDataTypeChangedWarning()
        XtraMessageBox.Show("In order to change the datatype of the Expression, please research your view.  If you edit the expression before researching, you will lose the expression logic.")
        Dim msg As New VDMYesNoMessageBox()
        msg.LabelControl1.Text = "Would you like to research now?"
        msg.YesNoType = "Research View"
        msg.ShowDialog()

        If msg.Response = "Yes" Then
            VDMInitiateSearch()
        End If

    End Sub

    Private Sub BtnDecimalType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnDecimalType.ItemClick
        If SelectedColumnName.StartsWith("@VDMEX.") Then
            DvgReportResultsColumnView.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
            ChangeExpressonDataType("System.Decimal")
            ExpressionDataTypeChangedWarning()
        End If
    End Sub
    ''' <summary>
    ''' Stores DataType for the selected expression. Embedded entries get the type in memory and a
    ''' file write if the user agrees. Otherwise the file is always rewritten with the column's
    ''' current UnboundExpression and the new type.
    ''' </summary>
    Private Sub ChangeExpressonDataType(DataType As String)
        Dim Items() As String = Split(SelectedColumnName, ".")
        If RunInfo.View.EmbedExpressions Then
            If RunInfo.View.EmbededExpressions.Count > 0 Then
                For eidx As Integer = 0 To RunInfo.View.EmbededExpressions.Count - 1

                    Dim CurrentVDMEx As VDMExpression = RunInfo.View.EmbededExpressions(eidx)
                    ' If no embedded name matches, nothing is changed and no file is written.
                    If Items(1) = CurrentVDMEx.Name Then

                        Dim msg As New VDMYesNoMessageBox()
                        msg.LabelControl1.Text = "Would you like to update VDM's Expression library?"
                        msg.YesNoType = "Update Expression"
                        msg.ShowDialog()

                        ' The type is set on the embedded entry whatever the answer, so only the
                        ' file write depends on "Yes".
                        CurrentVDMEx.DataType = DataType

                        If msg.Response = "Yes" Then
                            If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                                IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
                            End If
                            Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
                            Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
                            ' These flags are in the reverse order of the edit path. An example
                            ' line is "!!True!!False!![Price] * [Qty]!!System.Int32!!".
                            sWrite.Write("!!" & True & "!!" & False & "!!" & DvgReportResultsColumnView.Columns(SelectedColumnName).UnboundExpression & "!!" & DataType & "!!")
                            sWrite.Close()
                        End If
                        Exit For
                    End If
                Next
            Else

                ' Embedding is on but the list is empty, so the file is written without asking.
                If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                    IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
                End If
                Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
                Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
                sWrite.Write("!!" & True & "!!" & False & "!!" & DvgReportResultsColumnView.Columns(SelectedColumnName).UnboundExpression & "!!" & DataType & "!!")
                sWrite.Close()
            End If
        Else
            ' Embedding is off, so the file is the only place the type is stored.
            If Not IO.Directory.Exists(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1)))) Then
                IO.Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))))
            End If
            Dim Namer As String = SelectedColumnName.Replace("@VDMEX.", "")
            Dim sWrite As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(GetExpressionsConnection(RunInfo.View, Items(1))) & "\" & Namer & ".vdmex")
            sWrite.Write("!!" & True & "!!" & False & "!!" & DvgReportResultsColumnView.Columns(SelectedColumnName).UnboundExpression & "!!" & DataType & "!!")
            sWrite.Close()
        End If

    End Sub

    Private Sub BtnIntegerType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnIntegerType.ItemClick
        If SelectedColumnName.StartsWith("@VDMEX.") Then

            DvgReportResultsColumnView.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric

            ChangeExpressonDataType("System.Int32")

            ExpressionDataTypeChangedWarning()
        End If
    End Sub

    ''' <summary>
    ''' Expressions set to String get no numeric or date format.
    ''' </summary>
    Private Sub BtnStringType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        If SelectedColumnName.StartsWith("@VDMEX.") Then
            DvgReportResultsColumnView.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.None

            ChangeExpressonDataType("System.String")
            ExpressionDataTypeChangedWarning()
        End If
    End Sub

    ''' <summary>
    ''' The DateTime format type makes the grid format the values as dates.
    ''' </summary>
    Private Sub BtnDateTimeType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnDateTimeType.ItemClick
        If SelectedColumnName.StartsWith("@VDMEX.") Then
            DvgReportResultsColumnView.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
            ChangeExpressonDataType("System.DateTime")
            ExpressionDataTypeChangedWarning()
        End If
    End Sub

    ''' <summary>
    ''' Booleans use no format type, the same as strings.
    ''' </summary>
    Private Sub BtnBooleanType_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnBooleanType.ItemClick
        If SelectedColumnName.StartsWith("@VDMEX.") Then
            DvgReportResultsColumnView.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.None
            ChangeExpressonDataType("System.Boolean")
            ExpressionDataTypeChangedWarning()
        End If
    End Sub

    ''' <summary>
    ''' For "Details", copies the grid's calculated values for the selected column into a new column
    ''' of AppConnections.BindingTableFiltered, then rebinds the report grid to that table.
    ''' "Summary" and any other value do nothing.
    ''' </summary>
    Private Sub BindExpressionColumn(GridType As String)

        Select Case GridType
            Case "Details"
                ' A DataColumn created with only a name holds strings, so every copied value is
                ' stored as text.
                Dim col As New DataColumn(SelectedColumnName)
                AppConnections.BindingTableFiltered.Columns.Add(col)
                Dim idx As Integer = 0
                For Each dtrrow As DataRow In AppConnections.BindingTableFiltered.Rows

                    ' The grid's data source row idx is paired with the table row at the same
                    ' position, whatever the grid's sorting, grouping or filtering.
                    ' The new column was added last, so Count - 1 addresses it.
                    dtrrow(AppConnections.BindingTableFiltered.Columns.Count - 1) = DvgReportResultsColumnView.GetListSourceRowCellValue(idx, DvgReportResultsColumnView.Columns(SelectedColumnName))

                    idx += 1
                Next
                ' Clears the old columns and filter so the rebind builds columns from the table,
                ' which now includes the new column.
                If DvgReportResultsColumnView IsNot Nothing Then
                    DvgReportResultsColumnView.Columns.Clear()
                    DvgReportResultsColumnView.ActiveFilter.Clear()

                End If
                ' The data source is detached before the views are cleared, and then set again so
                ' that a new main view is built.
                dvgReportResults.DataSource = Nothing
                dvgReportResults.ViewCollection.Clear()

                DvgReportResultsColumnView = Nothing
                dvgReportResults.DataSource = AppConnections.BindingTableFiltered
                ' The old reference was cleared above, so the new main view has to be fetched
                ' again.
                DvgReportResultsColumnView = dvgReportResults.MainView
            Case "Summary"

        End Select
    End Sub

    ''' <summary>
    ''' Copies the focused cell's value to the clipboard on a double-click. Any failure, for example
    ''' no focused column or a value the clipboard rejects, is ignored silently.
    ''' </summary>
    Private Sub DvgReportResults_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles dvgReportResults.DoubleClick
        Try
            Dim rowIndex As Integer = DvgReportResultsColumnView.FocusedRowHandle
            Dim rowColumn As Integer = DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex
            ' The cell value is an Object that is converted to a String when passed to SetText.
            Clipboard.SetText(DvgReportResultsColumnView.GetRowCellValue(rowIndex, DvgReportResultsColumnView.Columns(rowColumn)))

        Catch ex As Exception
        End Try
    End Sub

End Class
