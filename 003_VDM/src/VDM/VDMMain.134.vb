' Turns selected grid rows into prompts for the BridgeIt chat form, and also handles the dataset
' filter box, the right-click menu on the service-log grid, the embedded command-table toggle and
' formula deletion. The right-click handler records which menu was opened in sMenuItem, and the
' two log "Ask" handlers act only when sMenuItem matches their data type, so that click must come
' first. viewnode is shared with the delete command, which reads the node, its parent and its
' grandparent. Option Compare Text makes every string comparison here case-insensitive, including
' the Select Case tests on sMenuItem and on the dialog response.
Option Compare Text

Imports System.Data.OleDb
Imports System.ServiceProcess
Imports System.IO
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraCharts
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports DevExpress.XtraEditors.Repository
Imports System.Text
Imports DevExpress.Office.Utils
Imports System.Net.Http
Imports Newtonsoft.Json
Imports VDM.VDMRecordLock
Imports System.Linq
Imports DevExpress.XtraVerticalGrid
Imports System.Web
Imports DevExpress.DataProcessing.ExcelDataProvider
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.ClipboardSource.SpreadsheetML
Imports VDM.Forms.VDMConfiguration
Imports DevExpress.XtraScheduler
Imports System.Collections.ObjectModel
Imports DevExpress.XtraReports.Design
Imports DevExpress.Pdf.Native
Imports DevExpress.XtraGauges.Core.Model
Imports DevExpress.RichEdit.Export.OpenDocument
Imports DevExpress.XtraSpellChecker
Imports DevExpress.CodeParser
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraExport

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Variables"

    ''' <summary>
    ''' Row handle of the Message cell last right-clicked in GridView9, stored together with
    ''' sMenuItem when the service-log popup opens.
    ''' </summary>
    Private iDNo As Integer
    ''' <summary>
    ''' Name of the data type whose popup menu was opened last; the Ask handlers compare it with
    ''' Select Case and do nothing when no case matches, as on an empty value.
    ''' </summary>
    Private sMenuItem As String
    ''' <summary>
    ''' Formula tree node the delete command acts on; it must be set before that command runs, and
    ''' its grandparent must hold the connection name in column 0.
    ''' </summary>
    Private viewnode As TreeListNode

#End Region

#Region "BridgeIt Log Info"

    ''' <summary>
    ''' Builds a prompt from the selected audit-log rows in GridView7 and places it in the chat
    ''' input box, after opening the form and starting a new chat; it runs only when sMenuItem
    ''' equals the AuditLog ID name.
    ''' </summary>
    Private Sub BtnAskBridgitAI_Logs_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAskBridgitAI_Logs.ItemClick

        Select Case sMenuItem
            Case VDMTable.CreateIDName(DataTypes.AuditLog)

                BridgeIt_Form.Show()

                BridgeIt_Form.NewChat("What does this information tell you:" + vbCrLf)
                ' The count is of selected rows. Two selected cells in one row make one entry.
                Dim oRows = GridView7.GetSelectedCells().GroupBy(Function(c) c.RowHandle).Select(Function(g) g.First()).ToList()
                ' With no cells selected oRows is empty, so the prompt stays just the "Log:"
                ' heading.
                Dim sPrompt As String = ""
                Dim Multiple As Boolean
                sPrompt = "Log:" + vbCrLf
                ' One row gets the heading "Log:" and its question text; two or more get "Logs:"
                ' and numbered blocks, e.g. two rows give "Logs:", "Log 1:", q1, "Log 2:", q2,
                ' each block followed by a line break.
                If oRows.Count > 1 Then
                    sPrompt = "Logs:" + vbCrLf
                    Multiple = True
                End If
                Dim i As Integer = 1
                For Each Row In oRows
                    ' Each field is read by its column name, so every named column must exist in
                    ' GridView7.
                    Dim oLog As New Bridgit_LogInfo With {.LogTime = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("LogTime"))}
                    oLog.LogType = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("LogType"))
                    ' The Version cell must hold text that System.Version can parse, such as
                    ' "1.2.3"; there is no Try here, so a bad value raises out of the click
                    ' handler.
                    oLog.Version = New Version(CStr(GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("Version"))))
                    oLog.ProcessID = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("ProcessID"))
                    oLog.Sessions = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("Sessions"))
                    oLog.MemUsage = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("MemUsage"))
                    oLog.AvailableMemory = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("AvailableMemory"))
                    oLog.User = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("User"))
                    oLog.Workstation = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("Workstation"))
                    oLog.ErrorID = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("ErrorID"))
                    oLog.Type = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("Type"))
                    ' Only ConnectionName and JobName turn DBNull into an empty string; IIf
                    ' evaluates both branches, so the cell is read twice either way.
                    oLog.ConnectionName = IIf(IsDBNull(GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("ConnectionName"))), "", GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("ConnectionName")))
                    oLog.JobName = IIf(IsDBNull(GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("JobName"))), "", GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("JobName")))
                    oLog.Message = GridView7.GetRowCellValue(Row.RowHandle, GridView7.Columns("Message"))

                    If Multiple Then
                        sPrompt += String.Format("Log {0}:" + vbCrLf, i) + oLog.ReturnQuestion() + vbCrLf
                    Else
                        sPrompt += oLog.ReturnQuestion()
                    End If
                    i += 1
                Next

                BridgeIt_Form.TxtUserInput.Text = sPrompt
        End Select

    End Sub

    ''' <summary>
    ''' Copies the selected GridView1 cells into a tab-separated prompt with a header line of field
    ''' names, then opens a new chat with it in the input box; any exception is caught and nothing
    ''' is shown.
    ''' </summary>
    Private Sub BtnAskBridgit_Detail_Summary_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAskBridgit_Detail_Summary.ItemClick

        Try
            If GridView1.GetSelectedCells.Count > 0 Then
                ' Select Case True with only Case Else always runs the block.
                Select Case True
                    Case Else
                        ' Get the selected cells collection.
                        Dim builder As New StringBuilder
                        Dim stringBuilder As StringBuilder = builder.Append("What does this information tell you:" + vbCrLf + vbCrLf)

                        ' Insert column captions. 
                        Dim column As Integer = -1
                        ' Assign column captions into the builder.
                        For Each cell As DevExpress.XtraGrid.Views.Base.GridCell In GridView1.GetSelectedCells()
                            ' Header names come only from cells whose row handle equals that of
                            ' the first selected cell, so the header lists the fields selected in
                            ' that first row.
                            If column = -1 Then
                                column = cell.RowHandle
                            End If
                            If cell.RowHandle = column Then
                                Dim stringBuilder2 As StringBuilder = builder.Append(cell.Column.FieldName + ": ")
                            End If
                        Next
                        ' Assign cell values into the builder.
                        Dim stringBuilder3 As StringBuilder = builder.Append(vbCrLf)
                        ' Reset so the value loop can tell the first cell from a change of row.
                        column = -1
                        For Each cell As DevExpress.XtraGrid.Views.Base.GridCell In GridView1.GetSelectedCells()
                            ' A line break is added whenever the row handle differs from the
                            ' previous cell's, so rows come out one per line only when each row's
                            ' cells arrive together in the selection order.
                            If column <> -1 AndAlso column <> cell.RowHandle Then
                                Dim stringBuilder2 As StringBuilder = builder.Append(vbCrLf)
                            End If
                            column = cell.RowHandle
                            Dim stringBuilder4 As StringBuilder = builder.Append(GridView1.GetRowCellValue(cell.RowHandle, cell.Column))
                            ' A tab follows every value except one in the last visible column.
                            ' Example: Name and Qty selected in two rows, with Qty last visible,
                            ' give "Name: Qty: ", then "A<tab>5" and "B<tab>7" on separate lines.
                            If cell.Column.VisibleIndex < GridView1.VisibleColumns.Count - 1 Then
                                builder.Append(ControlChars.Tab, 1)
                            End If
                        Next
                        BridgeIt_Form.Show()
                        BridgeIt_Form.NewChat("What does this information tell you:" + vbCrLf)

                        BridgeIt_Form.TxtUserInput.Text = builder.ToString
                End Select

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same prompt building as the detail summary handler, but over the selected cells of
    ''' GridView2.
    ''' </summary>
    Private Sub BtnAskBridgit_Summary_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAskBridgit_Summary.ItemClick
        Try
            If GridView2.GetSelectedCells.Count > 0 Then
                Select Case True
                    Case Else
                        ' Get the selected cells collection.
                        Dim builder As New StringBuilder
                        Dim stringBuilder As StringBuilder = builder.Append("What does this information tell you:" + vbCrLf + vbCrLf)

                        ' Insert column captions. 
                        Dim column As Integer = -1
                        ' Assign column captions into the builder.
                        For Each cell As DevExpress.XtraGrid.Views.Base.GridCell In GridView2.GetSelectedCells()
                            If column = -1 Then
                                column = cell.RowHandle
                            End If
                            If cell.RowHandle = column Then
                                builder.Append(cell.Column.FieldName + ": ")
                            End If
                        Next
                        ' Assign cell values into the builder.
                        builder.Append(vbCrLf)
                        ' Reset so the value loop starts without a leading line break.
                        column = -1
                        For Each cell As DevExpress.XtraGrid.Views.Base.GridCell In GridView2.GetSelectedCells()
                            If column <> -1 AndAlso column <> cell.RowHandle Then
                                builder.Append(vbCrLf)
                            End If
                            column = cell.RowHandle
                            builder.Append(GridView2.GetRowCellValue(cell.RowHandle, cell.Column))
                            ' No tab is added after a value in the last visible column of
                            ' GridView2.
                            If cell.Column.VisibleIndex < GridView2.VisibleColumns.Count - 1 Then
                                builder.Append(ControlChars.Tab, 1)
                            End If
                        Next
                        BridgeIt_Form.Show()
                        BridgeIt_Form.NewChat("What does this information tell you:" + vbCrLf)

                        BridgeIt_Form.TxtUserInput.Text = builder.ToString
                End Select

            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Grid 9 Logs"

    ''' <summary>
    ''' Each keystroke writes the box's text straight into the current report view's post-filter.
    ''' </summary>
    Private Sub txtDataSetFilter_TextChanged(sender As Object, e As EventArgs) Handles txtDataSetFilter.TextChanged
        ReportData.View.AdvancedFilteringPost = txtDataSetFilter.Text

    End Sub

    ''' <summary>
    ''' Same log prompt as the audit-log handler, but reads GridView9 and runs only when sMenuItem
    ''' is the PMServiceLogs name set by the right-click handler below.
    ''' </summary>
    Private Sub BtnAskBridgitAI_LogsService_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAskBridgitAI_LogsService.ItemClick

        Select Case sMenuItem
            Case DataTypes.PMServiceLogs.ToString

                BridgeIt_Form.Show()

                BridgeIt_Form.NewChat("What does this information tell you:" + vbCrLf)
                Dim oRows = GridView9.GetSelectedCells().GroupBy(Function(c) c.RowHandle).Select(Function(g) g.First()).ToList()
                Dim sPrompt As String = ""
                Dim Multiple As Boolean
                sPrompt = "Log:" + vbCrLf
                If oRows.Count > 1 Then
                    sPrompt = "Logs:" + vbCrLf
                    Multiple = True
                End If
                Dim i As Integer = 1
                For Each Row In oRows
                    Dim oLog As New Bridgit_LogInfo With {.LogTime = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("LogTime"))}
                    oLog.LogType = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("LogType"))
                    ' As with GridView7, the Version text must parse as a System.Version or the
                    ' handler raises.
                    oLog.Version = New Version(CStr(GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("Version"))))
                    oLog.ProcessID = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("ProcessID"))
                    oLog.Sessions = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("Sessions"))
                    oLog.MemUsage = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("MemUsage"))
                    oLog.AvailableMemory = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("AvailableMemory"))
                    oLog.User = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("User"))
                    oLog.Workstation = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("Workstation"))
                    oLog.ErrorID = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("ErrorID"))
                    oLog.Type = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("Type"))
                    ' Only these two columns map DBNull to an empty string; the other fields take
                    ' the cell value as is.
                    oLog.ConnectionName = IIf(IsDBNull(GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("ConnectionName"))), "", GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("ConnectionName")))
                    oLog.JobName = IIf(IsDBNull(GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("JobName"))), "", GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("JobName")))
                    oLog.Message = GridView9.GetRowCellValue(Row.RowHandle, GridView9.Columns("Message"))

                    If Multiple Then
                        sPrompt += String.Format("Log {0}:" + vbCrLf, i) + oLog.ReturnQuestion() + vbCrLf
                    Else
                        sPrompt += oLog.ReturnQuestion()
                    End If
                    i += 1
                Next

                BridgeIt_Form.TxtUserInput.Text = sPrompt
        End Select

    End Sub

    ''' <summary>
    ''' Only a right-click on the Message column records the row and menu type and opens the popup
    ''' at the cursor; other clicks leave sMenuItem unchanged.
    ''' </summary>
    Private Sub GridView9_RowCellClick(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowCellClickEventArgs) Handles GridView9.RowCellClick

        If e.Button = Windows.Forms.MouseButtons.Right Then
            If e.Column Is GridView9.Columns("Message") Then
                iDNo = e.RowHandle
                sMenuItem = DataTypes.PMServiceLogs.ToString
                PMServiceLogs.ShowPopup(Control.MousePosition)
            End If

        End If
    End Sub

    Private Sub ChkEmbeddedCTs_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkEmbeddedCTs.ItemClick
        'Based on selection, revert command tables with new embedded filters.

        If ChkEmbeddedCTs.Checked Then
            ' Both branches regenerate CommandText for every report table flagged as a command
            ' table.
            For Each oTable As VDMTable In ReportData.View.ReportTables
                If oTable.CommandTable Then
                    oTable.CommandText = MakeQueryFromTable(oTable.TableName)
                End If
            Next
            ' Only when the option is checked is each entry of CommandTables then rebuilt with
            ' BuildTable, by index.
            For t = 0 To ReportData.View.CommandTables.Count - 1
                BuildTable(ReportData.View.CommandTables(t))
            Next
        Else
            For Each oTable As VDMTable In ReportData.View.ReportTables
                If oTable.CommandTable Then
                    oTable.CommandText = MakeQueryFromTable(oTable.TableName)
                End If
            Next
        End If

    End Sub

#End Region

#Region "Delete Expression Items"

    ''' <summary>
    ''' Asks for confirmation, then deletes the selected formula's file and refreshes its
    ''' connection's formulas in the tree; any response other than "Delete", such as Cancel or
    ''' closing the dialog, does nothing.
    ''' </summary>
    Private Sub BtnDeleteExpression_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteExpression.ItemClick
        Dim oForm As New VDMYesNoCancel

        ' viewnode is read here outside the Try, so a missing node raises before the dialog opens.
        oForm.LabelControl1.Text = "Do you want to delete " & viewnode.GetValue(0) & "?"
        oForm.YesNoType = "Delete"
        oForm.btnYes.Text = "Delete"
        oForm.btnNo.Text = "Cancel"
        Dim Result As DialogResult = oForm.ShowDialog()
        Dim sResult As String = oForm.Response
        Select Case sResult
            Case "Delete"
                ' The path is the formulas directory, the connection's database name and the
                ' node's value joined directly; e.g. "C:\F\", "Sales" and "Margin" give
                ' "C:\F\Sales.Margin.vdm", so the directory must end with a separator.
                Try
                    'Delete File
                    File.Delete(String.Format("{0}{1}.{2}.vdm", DefaultFormulasDirectory, Functions.ReturnConnection(viewnode.ParentNode.ParentNode.GetValue(0)).DConnection.Database, viewnode.GetValue(0)))
                    ' File.Delete does not throw when the file is already absent, so the refresh
                    ' still runs in that case. Any other failure skips the refresh and shows the
                    ' error message.
                    FormulaTree.RefreshFormulas(Functions.ReturnConnection(viewnode.ParentNode.ParentNode.GetValue(0)), viewnode.ParentNode)
                Catch ex As Exception
                    XtraMessageBox.Show(ex.Message)
                End Try
        End Select
    End Sub

#End Region

End Class
End Namespace
