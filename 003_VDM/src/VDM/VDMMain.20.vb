' Splits table names into a prefix and an alias, and fills a newly added DataTable column by
' evaluating a grid column's unbound expression row by row. It also swaps one character in a
' string, builds the filtered, sorted copy of the detail binding table, and queues a detail
' refresh on the form's thread. Both expression fillers clear the view's filter and sorting before
' looping, and DetailFilter only writes BindingTableFiltered on the branches that build a
' DataView.
Option Compare Text

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Delegate that RefreshDetailsDataset queues on the form's thread.
    ''' </summary>
    Private DetailsInvoker As MethodInvoker

    ''' <summary>
    ''' Splits on CurrentAppDelimiter, with "_" as the example delimiter: "A_B" gives prefix "A" and
    ''' alias "B", and "A_B_C" gives prefix "A_B" and alias "C". A name with four or more parts
    ''' leaves TablePrefix and TableAlias as they were.
    ''' </summary>
    Private Sub GetPrefix(tgwTable As VDMTable)
        If tgwTable.TableName.Contains(CurrentAppDelimiter) Then
            Dim Table As String() = Split(tgwTable.TableName, CurrentAppDelimiter, -1, CompareMethod.Text)
            If Table.Count = 2 Then
                tgwTable.TablePrefix = Table(0)
                tgwTable.TableAlias = Table(1)
            ElseIf Table.Count = 3 Then
                tgwTable.TablePrefix = Table(0) & CurrentAppDelimiter & Table(1)
                tgwTable.TableAlias = Table(2)
            End If
        Else
            ' With no delimiter there is no prefix, and the whole name becomes the alias.
            tgwTable.TablePrefix = ""
            tgwTable.TableAlias = tgwTable.TableName
        End If
    End Sub
    ''' <summary>
    ''' Adds NewColumn at position VisibleItem, then for every view row whose cell in the grid
    ''' column of that name is not Nothing, evaluates the column's UnboundExpression and stores the
    ''' result in the same row of tgwData. Returns the same table it was given.
    ''' </summary>
    Private Function PopulateExpressionColumn(tgwData As DataTable, gvData As DevExpress.XtraGrid.Views.Base.ColumnView, VisibleItem As Integer, NewColumn As DataColumn) As DataTable
        tgwData.Columns.Add(NewColumn)
        NewColumn.SetOrdinal(VisibleItem)

        Dim Tracker = 0
        Dim Current As New DevExpress.XtraGrid.Views.Base.ViewFilter
        ' The cloned filter is held in Current. The filter and sorting are cleared so that view
        ' row z follows source order, which the loop relies on to write into tgwData.Rows(z).
        Current = gvData.ActiveFilter.Clone
        gvData.ActiveFilter.Clear()
        gvData.ClearSorting()
        Try
            For z = 0 To gvData.RowCount - 1
                Try
                    If gvData.GetRowCellValue(z, (gvData.Columns(tgwData.Columns(VisibleItem).ColumnName))) Is Nothing Then
                    Else
                        Dim UnboundExpression As String = gvData.Columns(tgwData.Columns(VisibleItem).ColumnName).UnboundExpression
                        Dim TheDataController As DevExpress.Data.BaseGridController = CType(gvData.GridControl.MainView, DevExpress.XtraGrid.Views.Grid.GridView).DataController
                        Dim CriteriaOperator As DevExpress.Data.Filtering.CriteriaOperator = DevExpress.Data.Filtering.CriteriaOperator.Parse(UnboundExpression)
                        Dim TheException As New System.Exception
                        ' The evaluator is created against the main GridView's data controller,
                        ' and Evaluate(z) reads row z from that controller.
                        Dim Evaluator As DevExpress.Data.Filtering.Helpers.ExpressionEvaluator = TheDataController.CreateExpressionEvaluator(CriteriaOperator, True, TheException)
                        Dim Result As Object = Evaluator.Evaluate(z)
                        tgwData.Rows(z).Item(VisibleItem) = Result
                    End If

                Catch ex As Exception
                    ' Failing rows are reported one at a time until 100 have failed. On the 101st
                    ' failure, when Tracker is 100, one "Fix the Expression" message is shown and
                    ' the loop stops. The column name and row number are joined with no separator,
                    ' so "Amount" at row 57 reads "Amount57".
                    If Tracker < 100 Then
                        ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Row " & z)
                        Logger(LogFile, CurrentSOELiteral, "Row " & z & ": " & ex.Message, False, CurrentSagaLiteral, CurrentMethodName, 500, DataConnection.ReturnConnection(DataConnection.SelectedConnection))
                    Else
                        ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Fix the Expression: " & tgwData.Columns(VisibleItem).ColumnName & z)
                        Logger(LogFile, CurrentSOELiteral, "Fix the Expression: " & tgwData.Columns(VisibleItem).ColumnName & z, False, CurrentSagaLiteral, CurrentMethodName, 501, DataConnection.ReturnConnection(DataConnection.SelectedConnection))
                        Exit For
                    End If
                    Tracker += 1
                End Try
            Next
        Catch ex As Exception
            ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Populate Expression Col")
            Logger(LogFile, CurrentSOELiteral, "Populate Expression Col: " & ex.Message, False, CurrentSagaLiteral, CurrentMethodName, 502, DataConnection.ReturnConnection(DataConnection.SelectedConnection))
        End Try

        Return tgwData
    End Function
    ''' <summary>
    ''' Same steps as PopulateExpressionColumn, including the 100-failure cut-off, but it logs with
    ''' codes 504 to 506 instead of 500 to 502.
    ''' </summary>
    Private Function PopulateXtraExpressionColumn(tgwData As DataTable, gvData As DevExpress.XtraGrid.Views.Base.ColumnView, VisibleItem As Integer, NewColumn As DataColumn) As DataTable
        tgwData.Columns.Add(NewColumn)
        NewColumn.SetOrdinal(VisibleItem)
        Dim Current As New DevExpress.XtraGrid.Views.Base.ViewFilter
        Current = gvData.ActiveFilter.Clone
        gvData.ActiveFilter.Clear()
        gvData.ClearSorting()
        Dim Tracker = 0
        Try
            For z = 0 To gvData.RowCount - 1
                Try
                    If gvData.GetRowCellValue(z, (gvData.Columns(tgwData.Columns(VisibleItem).ColumnName))) Is Nothing Then
                    Else
                        Dim UnboundExpression As String = gvData.Columns(tgwData.Columns(VisibleItem).ColumnName).UnboundExpression
                        Dim TheDataController As DevExpress.Data.BaseGridController = CType(gvData.GridControl.MainView, DevExpress.XtraGrid.Views.Grid.GridView).DataController
                        Dim CriteriaOperator As DevExpress.Data.Filtering.CriteriaOperator = DevExpress.Data.Filtering.CriteriaOperator.Parse(UnboundExpression)
                        Dim TheException As New System.Exception
                        Dim Evaluator As DevExpress.Data.Filtering.Helpers.ExpressionEvaluator = TheDataController.CreateExpressionEvaluator(CriteriaOperator, True, TheException)
                        Dim Result As Object = Evaluator.Evaluate(z)
                        tgwData.Rows(z).Item(VisibleItem) = Result
                    End If

                Catch ex As Exception
                    If Tracker < 100 Then
                        ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Row " & z)
                        Logger(LogFile, CurrentSOELiteral, "Row " & z & ": " & ex.Message, False, CurrentSagaLiteral, CurrentMethodName, 506, DataConnection.ReturnConnection(DataConnection.SelectedConnection))
                    Else
                        ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Fix the Expression: " & tgwData.Columns(VisibleItem).ColumnName & z)
                        Logger(LogFile, CurrentSOELiteral, "Fix the Expression: " & tgwData.Columns(VisibleItem).ColumnName & z, False, CurrentSagaLiteral, CurrentMethodName, 505, DataConnection.ReturnConnection(DataConnection.SelectedConnection))
                        Exit For
                    End If
                    Tracker += 1
                End Try
            Next
        Catch ex As Exception
            ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Populate Expression Col")
            Logger(LogFile, CurrentSOELiteral, "Populate Expression Col: " & ex.Message, False, CurrentSagaLiteral, CurrentMethodName, 504, DataConnection.ReturnConnection(DataConnection.SelectedConnection))
        End Try

        Return tgwData
    End Function
    ''' <summary>
    ''' Index must lie from 0 to Value.Length - 1, or Substring throws. For example, ("cat", "b", 0)
    ''' gives "bat". ReplaceChar can be longer than one character, and the whole string is inserted.
    ''' </summary>
    Public Function ChangeCharacter(ByVal Value As String, ByVal ReplaceChar As String, ByVal Index As Integer) As String
        ' Substring the 0 to the character we are removing
        Dim Head As String = Value.Substring(0, Index)
        ' Save the substring from our character to the end
        Dim Tail As String = Value.Substring(Index + 1)
        ' Create a new string
        Dim NewValue As String = Head & ReplaceChar & Tail
        Return NewValue
    End Function
    ''' <summary>
    ''' In advanced mode the filter comes from txtDataSetFilter after AdvancedFilter.BuildFilter
    ''' runs. Otherwise ExpressionFilterStatement is used, but only when it contains "VDMEX".
    ''' DataView.ToTable creates a new table in the view's filter and sort order.
    ''' </summary>
    Private Sub DetailFilter()
        If CurrentViewSettings.View.AdvancedFilteringOption Then
            AdvancedFilter.BuildFilter()
            ' An empty filter text leaves BindingTableFiltered and DetailFilteredCopy unchanged.
            If txtDataSetFilter.Text = "" Then
            Else
                Try
                    Dim TempDT As DataTable = DataConnection.BindingTable
                    DetailDataView = New DataView(TempDT) With {
                        .RowFilter = txtDataSetFilter.Text,
                        .Sort = DetailSortOrder
                    }
                    DataConnection.BindingTableFiltered = DetailDataView.ToTable
                    ' ToTable is called again and copied, so DetailFilteredCopy is a separate
                    ' table from BindingTableFiltered.
                    DetailFilteredCopy = DetailDataView.ToTable().Copy()
                Catch ex As Exception
                    ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Filter Details")
                End Try
            End If
        Else
            ' Line breaks in DetailSQL are turned into spaces so the logged SQL stays on one line.
            Logger(LogFile, CurrentViewSettings.View.ViewName, "SQL: " & DetailSQL.Replace(vbCrLf, " "), False, CurrentSagaLiteral, CurrentMethodName, 1988, DataConnection.ReturnConnection(DataConnection.SelectedConnection))
            Dim TempDT As DataTable = DataConnection.BindingTable
            If ExpressionFilterStatement.Contains("VDMEX") Then
                Try
                    DetailDataView = New DataView(TempDT) With {
                        .RowFilter = ExpressionFilterStatement,
                        .Sort = DetailSortOrder
                    }
                    DataConnection.BindingTableFiltered = DetailDataView.ToTable
                Catch ex As Exception
                    ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Filter Details")
                End Try
                ' When CSS is set, the table that was just filtered is sorted again by
                ' DetailSortOrder. If the filter above failed, this step sorts whatever
                ' BindingTableFiltered already held.
                If CurrentSettings.CSS = True Then
                    Try
                        DetailDataView = New DataView(DataConnection.BindingTableFiltered) With {
                            .Sort = DetailSortOrder
                        }
                        DataConnection.BindingTableFiltered = DetailDataView.ToTable
                    Catch ex As Exception
                        ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Detail Memory Gridview")
                    End Try
                End If
            Else
                ' No expression filter applies here. With CSS set, the filtered table becomes a
                ' sorted copy of the whole binding table, and without it BindingTableFiltered is
                ' left unchanged.
                If CurrentSettings.CSS = True Then
                    Try
                        DetailDataView = New DataView(TempDT) With {
                            .Sort = DetailSortOrder
                        }

                        DataConnection.BindingTableFiltered = DetailDataView.ToTable
                    Catch ex As Exception
                        ShowErrorMessage(ex.Message, CurrentSagaLiteral, "Detail Memory Gridview")
                    End Try
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' BeginInvoke queues DetailsInvoker on the form's thread and returns without waiting. The
    ''' IAsyncResult is not used afterwards.
    ''' </summary>
    Private Sub RefreshDetailsDataset()
        Dim AsyncResult As IAsyncResult = BeginInvoke(DetailsInvoker)
    End Sub
End Class
End Namespace
