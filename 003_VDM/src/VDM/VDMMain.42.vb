' Handles the right-click menu commands for one column of the report-results and summary grids:
' date formatting, alignment, renaming, hiding, and adding the column to the filter tree. Every
' handler acts on the column whose key is held in UnboundFieldName, so that field must name a
' column in the target view before a command runs. Changes to format and caption go to the grid
' and are also passed to AddFormatToSqlStatement. The hidden-column helpers reapply saved hide
' lists after a view is rebuilt. Option Compare Text makes every =, <> and InStr comparison in
' this class case-insensitive, including the hidden-column matching.
Option Compare Text

Imports DevExpress.XtraGrid.Columns

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Key of the column the menu commands act on, looked up in each view's Columns collection.
    ''' AddNewFieldtoReportToolStripMenuItem_Click replaces it with the full list value it matches.
    ''' </summary>
    Private UnboundFieldName As String
    ''' <summary>
    ''' Passed as the third value of each filter node appended in
    ''' AddNewFieldtoReportToolStripMenuItem_Click.
    ''' </summary>
    Private CurrentDataBase As String

    Private Sub DateOption5ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DateOption5ToolStripMenuItem.ItemClick

        Try
            ' Re-reads MainView so the handler works on the view the grid shows now, not a view
            ' cached earlier.
            DvgReportResultsColumnView = dvgReportResults.MainView
            DvgReportResultsColumnView.Columns(UnboundFieldName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            DvgReportResultsColumnView.Columns(UnboundFieldName).DisplayFormat.FormatString = LRM(100029)
            DvgReportResultsColumnView.Columns(UnboundFieldName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            ' Records the same format change so it can be reproduced from the statement, not only
            ' on screen.
            AddFormatToSqlStatement(LRM(83597), LRM(101777))
        Catch ex As Exception
            AddToLogBox(LogFile, CF.View.ViewName, LRM(370863) + ex.Message, False, LRM(370940), LRM(15591), 3067, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
        End Try

    End Sub

    Private Sub SummaryDateOption5ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SummaryDateOption5ToolStripMenuItem.ItemClick

        Try
            DvgSummaryView = dvgSummary.MainView
            DvgSummaryView.Columns(UnboundFieldName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            DvgSummaryView.Columns(UnboundFieldName).DisplayFormat.FormatString = LRM(100029)
            DvgSummaryView.Columns(UnboundFieldName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            AddFormatToSqlStatement(LRM(83597), LRM(101777))
        Catch ex As Exception
            AddToLogBox(LogFile, CF.View.ViewName, LRM(370963) + ex.Message, False, LRM(371040), LRM(15591), 3068, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
        End Try

    End Sub


    ''' <summary>
    ''' Unlike the other summary handlers, this one does not reload DvgSummaryView from dvgSummary.
    ''' It relies on an earlier handler having set it, and a missing view ends up in the catch block
    ''' and is logged.
    ''' </summary>
    Private Sub SummaryAlignCenterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SummaryAlignCenterToolStripMenuItem.ItemClick

        Try
            DvgSummaryView.Columns(UnboundFieldName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
            AddFormatToSqlStatement(LRM(101852), LRM(5601))
        Catch ex As Exception
            AddToLogBox(LogFile, CF.View.ViewName, LRM(371077) + ex.Message, False, LRM(371142), LRM(15591), 3069, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
        End Try

    End Sub

    Private Sub DetailsChangeColumnNameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DetailsChangeColumnNameToolStripMenuItem.ItemClick

        Try
            Dim response As String = ""
            Dim inpbox As New VDMInputBox
            inpbox.InputQuestion = LRM(371179)
            inpbox.InputType = "String"
            ' ShowDialog is modal, so InputValue is read only after the box closes. Whatever it
            ' holds then becomes the caption unchanged.
            inpbox.ShowDialog()
            response = inpbox.InputValue
            DvgReportResultsColumnView = dvgReportResults.MainView
            DvgReportResultsColumnView.Columns(UnboundFieldName).Caption = response
            AddFormatToSqlStatement(LRM(101866), response)
        Catch ex As Exception
            AddToLogBox(LogFile, CF.View.ViewName, LRM(371246) + ex.Message, False, LRM(371303), LRM(15591), 3070, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
        End Try

    End Sub

    Private Sub SummaryChangeColumnNameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SummaryChangeColumnNameToolStripMenuItem.ItemClick

        Try
            Dim response As String = ""
            Dim inpbox As New VDMInputBox
            inpbox.InputQuestion = LRM(371179)
            inpbox.InputType = "String"
            inpbox.ShowDialog()
            response = inpbox.InputValue
            DvgSummaryView = dvgSummary.MainView
            DvgSummaryView.Columns(UnboundFieldName).Caption = response
            ' Only bound columns get a statement entry. Unbound columns take the new caption on
            ' screen only.
            If DvgSummaryView.Columns(UnboundFieldName).UnboundType = DevExpress.Data.UnboundColumnType.Bound Then
                AddFormatToSqlStatement(LRM(101866), response)
            End If
        Catch ex As Exception
            AddToLogBox(LogFile, CF.View.ViewName, LRM(371246) + ex.Message, False, LRM(371350), LRM(15591), 3071, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Hides the column now and saves its key in the view's hidden list, so CheckHiddenColumns
    ''' hides it again after a reload. The key is added with no duplicate check, which the check
    ''' loop tolerates.
    ''' </summary>
    Private Sub HideColumnToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HideColumnToolStripMenuItem.ItemClick
        Try
            'Hide its column
            DvgReportResultsColumnView = dvgReportResults.MainView
            DvgReportResultsColumnView.Columns(UnboundFieldName).Visible = False
            'Add it to the hidden columns
            CF.View.HiddenColumns.Add(UnboundFieldName)
        Catch ex As Exception
            AddToLogBox(LogFile, CF.View.ViewName, LRM(371397) + ex.Message, False, LRM(30395), LRM(15591), 3072, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Compares each grid column with each saved key, so the cost is columns times keys. Matches
    ''' are case-insensitive because of Option Compare Text. Errors are shown through PrintDialog
    ''' rather than logged.
    ''' </summary>
    Private Sub CheckHiddenColumns(ByVal VI As ViewInfo)
        Try
            DvgReportResultsColumnView = dvgReportResults.MainView
            For Each column As GridColumn In DvgReportResultsColumnView.Columns
                For i As Integer = 0 To VI.HiddenColumns.Count - 1
                    If column.FieldName = VI.HiddenColumns(i) Then
                        DvgReportResultsColumnView.Columns(column.FieldName).Visible = False
                    End If
                Next
            Next
        Catch ex As Exception
            PrintDialog(ex.Message, LRM(371440), LRM(371471))
        End Try
    End Sub

    ''' <summary>
    ''' Same matching as CheckHiddenColumns, but for the summary grid, using CF.View's list rather
    ''' than a parameter. It uses the existing DvgSummaryView, and any exception is ignored.
    ''' </summary>
    Private Sub CheckHiddenSummaryColumns()

        Try

            For Each column As GridColumn In DvgSummaryView.Columns

                For i As Integer = 0 To CF.View.HiddenSummaryColumns.Count - 1
                    If column.FieldName = CF.View.HiddenSummaryColumns(i) Then
                        DvgSummaryView.Columns(column.FieldName).Visible = False
                    End If
                Next

            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Strips two LRM texts from x, then tests whether x ends with a space followed by y, ignoring
    ''' case. For example, if neither stripped text occurs in x, x = "t.qty amount" and y = "Amount"
    ''' give "T.QTY AMOUNT", which ends with " AMOUNT", so the result is True.
    ''' </summary>
    Private Function IsLastIn(ByVal x As String, ByVal y As String) As Boolean

        Dim tempString As String = x

        tempString = tempString.Replace(LRM(12252), "")
        tempString = tempString.Replace(LRM(8724), "")
        If tempString.ToUpper.EndsWith(" " + y.ToUpper) Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Finds the list entry for the current column, adds it as a top-level node in TLFilter, then
    ''' rebuilds the statement. With no column selected, it only shows a message.
    ''' </summary>
    Private Sub AddNewFieldtoReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddEqualSpeedFilterToolStripMenuItem.ItemClick
        Dim i As Integer
        Try
            If Not UnboundFieldName = "" Then
                For i = 0 To lstReportFields.Items.Count - 1

                    ' The match rule depends on how names are quoted. When the name contains the
                    ' LRM(8724) text or special-character support is on, the entry must end with
                    ' the name wrapped in brackets or braces. Otherwise it must end with a space
                    ' and the name.
                    If InStr(UnboundFieldName, LRM(8724)) Or ProgramSettings.SpecialCharacterSupport Then
                        If ProgramSettings.SCSBrackets Then
                            ' String.EndsWith is not affected by Option Compare Text, so this
                            ' match is case-sensitive. For example, "t.[Amount]" matches the name
                            ' "Amount" but not "amount".
                            If lstReportFields.Items(i).Value.ToString().EndsWith("[" + UnboundFieldName + "]") Then
                                UnboundFieldName = lstReportFields.Items(i).Value
                                Dim tnod0 As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
                                Dim nodelist0() As Object = {lstReportFields.Items(i).Value, LRM(331236), CurrentDataBase, LRM(333504), Nothing, True}
                                ' A Nothing parent makes AppendNode add a root node. Its six
                                ' values fill the tree's columns in order.
                                Dim newNode0 As DevExpress.XtraTreeList.Nodes.TreeListNode = TLFilter.AppendNode(nodelist0, tnod0)
                                UnboundFieldName = lstReportFields.Items(i).Value
                                ' Stops at the first matching entry, so only one node is added per
                                ' click even if several entries end the same way.
                                Exit For
                            End If
                        Else
                            If lstReportFields.Items(i).Value.ToString().EndsWith("{" + UnboundFieldName + "}") Then
                                UnboundFieldName = lstReportFields.Items(i).Value
                                Dim tnod0 As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
                                Dim nodelist0() As Object = {lstReportFields.Items(i).Value, LRM(331236), CurrentDataBase, LRM(333504), Nothing, True}
                                Dim newNode0 As DevExpress.XtraTreeList.Nodes.TreeListNode = TLFilter.AppendNode(nodelist0, tnod0)
                                UnboundFieldName = lstReportFields.Items(i).Value
                                Exit For
                            End If
                        End If
                    Else
                        If lstReportFields.Items(i).Value.ToString().EndsWith(" " + UnboundFieldName) Then
                            UnboundFieldName = lstReportFields.Items(i).Value
                            Dim tnod0 As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
                            Dim nodelist0() As Object = {lstReportFields.Items(i).Value, LRM(331236), CurrentDataBase, LRM(333504), Nothing, True}
                            Dim newNode0 As DevExpress.XtraTreeList.Nodes.TreeListNode = TLFilter.AppendNode(nodelist0, tnod0)
                            UnboundFieldName = lstReportFields.Items(i).Value
                            Exit For
                        End If

                    End If
                Next
                ' Runs whether or not any entry matched, so the statement is rebuilt even when no
                ' node was added.
                SetAndCreateStatement()

            Else
                Dim confirmit As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show(LRM(357371), LRM(357474))
            End If

        Catch ex As Exception

            AddToLogBox(LogFile, CF.View.ViewName, LRM(371510) + ex.Message, False, LRM(371583), LRM(15591), 3074, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))

        End Try

    End Sub

End Class
End Namespace
