' Handles clicks on the summary and details grids, the quick-print events for both, two
' options-menu commands, and the column formatting commands. The click handlers store the clicked
' cell in form fields such as SelectedGrid, SelectedColumnName and SelectedDvgValue. The
' formatting handlers read SelectedColumnName, so a click must come before them. Each formatting
' handler changes the grid column and then calls RememberFormatting, which adds a
' "!!Type!!Option!!Field" tag to the current view's FormattingViewSpecific list, drops conflicting
' tags for that field, and can also save the tag to a formats file for the connection. Option
' Compare Text makes string =, <> and Select Case ignore case throughout.
Option Compare Text

Imports DevExpress.AIIntegration.WinForms.Chat
Imports System.Runtime.InteropServices
Imports DevExpress.Utils
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net.WebRequestMethods

Imports DevExpress.XtraBars.ToastNotifications
Imports DevExpress.XtraEditors
Imports BRATAREX.Json

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Absolute index, within the view's Columns collection, of the cell last clicked in either
    ''' grid.
    ''' </summary>
    Private SelectedColumnIndex As Integer
    ''' <summary>
    ''' Text of the cell last clicked, or Nothing when the cell held DBNull.
    ''' </summary>
    Private SelectedDvgValue As String
    ''' <summary>
    ''' Field name of the clicked column; both click handlers set it to the same value as
    ''' SelectedColumnName.
    ''' </summary>
    Private SelectedColumnNameForDV As String

#Region "DVG Summary Right-Click"

    ''' <summary>
    ''' Records the focused cell for the menu handlers on every click (a right-click in a row first
    ''' focuses the cell under the pointer). The menu opens only on right-clicks inside a row, and
    ''' only when the user is not view-only.
    ''' </summary>
    Private Sub DvgSummary_Click(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles dvgSummary.Click
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim ClickInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = GlobalVars.DvgSummaryView.CalcHitInfo(New Point(e.X, e.Y))
                If ClickInfo.InRow Then GlobalVars.DvgSummaryView.FocusedRowHandle = ClickInfo.RowHandle
                If ClickInfo.InRow AndAlso ClickInfo.Column IsNot Nothing Then GlobalVars.DvgSummaryView.FocusedColumn = ClickInfo.Column
            End If
            ' From here every click is handled, left or right, so the stored selection always
            ' follows the focused cell. Without a focused column, FocusedColumn is Nothing and the
            ' catch below logs a warning.
            Dim rowHandle As Integer = GlobalVars.DvgSummaryView.FocusedRowHandle
            Dim columnIndex As Integer = GlobalVars.DvgSummaryView.FocusedColumn.AbsoluteIndex
            SelectedGrid = "Summary"
            SelectedColumnIndex = columnIndex
            ' DBNull is mapped to Nothing because CStr cannot convert DBNull.
            If GlobalVars.DvgSummaryView.GetRowCellValue(rowHandle, GlobalVars.DvgSummaryView.Columns(columnIndex)) Is DBNull.Value Then
                SelectedDvgValue = Nothing
            Else
                SelectedDvgValue = CStr(GlobalVars.DvgSummaryView.GetRowCellValue(rowHandle, GlobalVars.DvgSummaryView.Columns(columnIndex)))
            End If
            SelectedColumnName = GlobalVars.DvgSummaryView.Columns(columnIndex).FieldName
            SelectedColumnNameForDV = GlobalVars.DvgSummaryView.Columns(columnIndex).FieldName
            ' Hit info is computed again at the click point, so a right-click on a header or on
            ' empty space updates the selection but opens no menu.
            If e.Button = Windows.Forms.MouseButtons.Right AndAlso CType(GlobalVars.DvgSummaryView.CalcHitInfo(New Point(e.X, e.Y)), DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo).InRow AndAlso GlobalVars.ViewOnly = False Then
                Me.ContextMenuStripDVGSummary.ShowPopup(MousePosition)
                Exit Sub
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error reading clicked summary item. " & ex.Message, False, "", "Warning", 3052, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Copies the focused summary cell's value to the clipboard. A null or empty cell makes SetText
    ''' throw, and the empty catch ignores that.
    ''' </summary>
    Private Sub DvgSummary_CellDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles dvgSummary.DoubleClick
        Try
            Dim rowHandle As Integer = GlobalVars.DvgSummaryView.FocusedRowHandle
            Dim columnIndex As Integer = GlobalVars.DvgSummaryView.FocusedColumn.AbsoluteIndex
            Clipboard.SetText(GlobalVars.DvgSummaryView.GetRowCellValue(rowHandle, GlobalVars.DvgSummaryView.Columns(columnIndex)))
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "QuickPrint"

    ''' <summary>
    ''' A PrintDocument raises BeginPrint once before its PrintPage calls, so QuickPrint can set up
    ''' the details job before any page is drawn. The summary pair below follows the same order.
    ''' </summary>
    Public Sub PrintDvgReportResults_BeginPrint(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles PrintdvgReportResults.BeginPrint
        QuickPrint.BeginDetailsQuickPrint()
    End Sub

    Private Sub PrintDvgReportResults_PrintPage(ByVal sender As Object,
     ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintdvgReportResults.PrintPage

        QuickPrint.QuickPrintDetailsPage(sender, e)

    End Sub

    Private Sub PrintDvgSummary_BeginPrint(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles PrintDVGSummary.BeginPrint
        QuickPrint.BeginSumaryQuickPrint()
    End Sub

    Private Sub PrintDvgSummary_PrintPage(ByVal sender As Object,
     ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDVGSummary.PrintPage

        QuickPrint.QuickPrintSummaryPage(sender, e)

    End Sub

#End Region

#Region "VDM Options"

    Private Sub AutoUpdateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutoUpdateToolStripMenuItem.ItemClick
        Try
            ' The usage counter goes up even when the update is refused later because
            ' GlobalVars.ApplicationCount is above 1.
            GlobalVars.Usage.Updated += 1
            GetApplicationCount()
            If GlobalVars.ApplicationCount <= 1 Then
                'Launch AutoUpgrade to remove and reinstall VDM
                GlobalVars.VDMSettings.UpdateAvailable = False
                UpdateOptionsFile.WriteOptions()

                Dim wc As New System.Net.WebClient
                Dim url As String = "https://license.example/Downloads/"
                Dim filename As String = ""

                ' Picks the installer file name from Application.ProductName. Under Option Compare
                ' Text the match ignores case, and any other product name falls back to the
                ' default installer.
                Select Case Application.ProductName
                    Case "Ontario Reports™"
                        filename = "OntarioReports.msi"
                    Case "Analytics"
                        filename = "Analytics.msi"
                    Case Else
                        filename = "VDM.msi"
                End Select

                Dim objProgressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
                Dim FileToDownload As String = url & filename

                ' Setting Proxy to Nothing sends the request without a proxy.
                wc.Proxy = Nothing
                objProgressPanel = Nothing
                ' DownloadFile is synchronous and blocks the form until it finishes. The Finally
                ' closes the progress panel whether the download succeeds or throws. An exception
                ' then reaches the outer catch, which logs it and shows a message.
                Try
                    objProgressPanel = ShowProgressPanel()
                    wc.DownloadFile(New Uri(FileToDownload), GlobalVars.VDMSettings.AppData & "\" & filename)
                Finally
                    CloseProgressPanel(objProgressPanel)
                End Try

                Dim Ar2 As New ProcessStartInfo
                With Ar2
                    .FileName = "msiexec.exe"
                    ' The installer path is quoted because AppData may contain spaces. TARGETDIR
                    ' points the install at the running program's startup folder.
                    .Arguments = "/i """ & GlobalVars.VDMSettings.AppData & "\" & filename & """ TARGETDIR=""" & Application.StartupPath & """"
                    .UseShellExecute = True
                End With
                Process.Start(Ar2)
                ' The flag is set first and then the form closes, so the installer runs after this
                ' instance exits.
                GlobalVars.CloseVDM = True
                'Close VDM
                Me.Close()
            Else
                XtraMessageBox.Show("Error launching Auto Updater. Please verify all other instances are closed.", "Auto Update Error")
            End If
        Catch ex As Exception
            ' Handle errors
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error : " & ex.Message, False, "", "Error", 3255, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            XtraMessageBox.Show($"Error starting download: {ex.Message}", "Error")
        End Try
    End Sub

    Private Sub CUCrosswalkToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CUCrosswalkToolStripMenuItem.ItemClick
    End Sub

    Private Sub ValidateMasterDeskListToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ValidateMasterDeskListToolStripMenuItem.ItemClick
        Dim MissingCFTable As DataTable
        Dim TableNames As New ArrayList
        Dim Counter As Integer
        Dim MissingCF As String = ""
        Dim MissingCFFound As Boolean = False
        Try
            If Not GlobalVars.AppConnections.ConnectionOpen(GlobalVars.AppConnections.SelectedConnection) Then
                GlobalVars.AppConnections.OpenConnection(GlobalVars.AppConnections.SelectedConnection)
            End If
            'get all the tables from the schema
            MissingCFTable = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Connection.GetSchema("Tables", New String(2) {})
            For Counter = 0 To MissingCFTable.Rows.Count - 1
                'weed out just the CF Files and add them to a generic list
                If MissingCFTable.Rows(Counter)("TABLE_NAME").ToString.StartsWith("CF") Then
                    TableNames.Add(MissingCFTable.Rows(Counter)("TABLE_NAME").ToString)
                End If
            Next
            'check each CF File of the view's VDMMasterDesk list against those tables
            For Each node As DevExpress.XtraTreeList.Nodes.TreeListNode In TLFilter.Nodes
                ' Only root-level nodes of TLFilter are checked. Column 0 is compared without
                ' regard to case. Column 2 must contain the "&VDMList&" marker, and the rest of
                ' that value is the path of the list file.
                If CStr(node.GetValue(0)) = "VDMMASTERDESK.MasterDeskList" AndAlso node.GetValue(2).ToString.Contains("&VDMList&") Then
                    MissingCFFound = True
                    ' Each non-blank line of the list file is one table name. Example: lines
                    ' "CF100", "" and "CF200" against the tables {CF100} leave MissingCF as
                    ' "CF200" followed by a line break. Several matching nodes add their missing
                    ' names to the same text.
                    For Each CFFile As String In IO.File.ReadAllLines(node.GetValue(2).ToString.Replace("&VDMList&", ""))
                        If CFFile <> "" AndAlso Not TableNames.Contains(CFFile) Then MissingCF &= CFFile & vbCrLf
                    Next
                End If
            Next

        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error getting table names from database. " & ex.Message, False, "ValidateMasterDeskList", "Error", 3054, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            ' Handle errors
            XtraMessageBox.Show("Error getting table names from database.", "Error")
        End Try
        ' The result is reported after the Try, so a schema or file error shows its error box and
        ' then one of the messages below, built from whatever was collected before the failure.
        If MissingCFFound Then
            ' Count on a String is its character count, so any missing name makes this non-zero.
            If MissingCF.Count > 0 Then
                XtraMessageBox.Show("We found some challenges with your list.  The following CF Files are not in your ODBC Dictionary and they should either be removed from your VDMMasterDesk list or added to your ODBC Dictionary before you complete your search: " & vbCrLf & MissingCF, "Missing CF")
            Else
                XtraMessageBox.Show("Your VDMMasterDesk list passed our tests with no errors.", "Success")
            End If
        Else
            XtraMessageBox.Show("There's currently not a VDMMasterDesk list in your view.  Nothing to validate.", "Nothing to Validate")
        End If
    End Sub

#End Region

#Region "DVG Report Results Right-Click"

    Private Sub DvgReportResults_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles dvgReportResults.MouseClick
        Try
            ' The view is read from the grid again on each click before it is used.
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            ' A right-click reads the cell under the pointer, not the one focused before it.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim ClickInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = GlobalVars.DvgReportResultsColumnView.CalcHitInfo(New Point(e.X, e.Y))
                If ClickInfo.InRow Then GlobalVars.DvgReportResultsColumnView.FocusedRowHandle = ClickInfo.RowHandle
                If ClickInfo.InRow AndAlso ClickInfo.Column IsNot Nothing Then GlobalVars.DvgReportResultsColumnView.FocusedColumn = ClickInfo.Column
            End If
            Dim RowHandle As Integer = GlobalVars.DvgReportResultsColumnView.FocusedRowHandle
            Dim columnIndex As Integer = GlobalVars.DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex
            SelectedColumnName = GlobalVars.DvgReportResultsColumnView.Columns(columnIndex).FieldName
            SelectedColumnNameForDV = GlobalVars.DvgReportResultsColumnView.Columns(columnIndex).FieldName
            SelectedGrid = "Details"
            SelectedColumnIndex = columnIndex
            Try
                ' Any failure while reading the value is ignored by the inner catch.
                ' SelectedDvgValue then keeps its earlier value, and the menu logic still runs.
                If GlobalVars.DvgReportResultsColumnView.GetFocusedRowCellValue(CStr(columnIndex)) Is DBNull.Value Then
                    SelectedDvgValue = Nothing
                ElseIf GlobalVars.DvgReportResultsColumnView.GetFocusedRowCellValue(CStr(columnIndex)) = "TimeSpan" Then
                    SelectedDvgValue = CStr(GlobalVars.DvgReportResultsColumnView.GetRowCellValue(RowHandle, GlobalVars.DvgReportResultsColumnView.Columns(columnIndex)))
                Else
                    SelectedDvgValue = CStr(GlobalVars.DvgReportResultsColumnView.GetRowCellValue(RowHandle, GlobalVars.DvgReportResultsColumnView.Columns(columnIndex)))
                End If
            Catch ex As Exception
            End Try
            ' The menu opens only on a right-click inside a row and only for users who are not
            ' view-only. Outside a row the handler returns after the selection fields are already
            ' updated.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
                Dim info As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo
                info = GlobalVars.DvgReportResultsColumnView.CalcHitInfo(New Point(e.X, e.Y))
                If Not info.InRow Then
                    Exit Sub
                Else
                    GlobalVars.DvgReportResultsColumnView.FocusedRowHandle = info.RowHandle
                    If Not GlobalVars.ViewOnly Then
                        Me.ContextMenuStripDVG.ShowPopup(MousePosition)
                    End If
                End If
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error reading detail item. " & ex.Message, False, "DvgReportResults", "Warning", 3055, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub

#Region "DVG Report Results Right-Click Options"

    ''' <summary>
    ''' Builds a tag "!!Type!!Option!!Field" from FormatType, FormatOption and SelectedColumnName.
    ''' It adds the tag to the current view's FormattingViewSpecific list, removes conflicting tags
    ''' for the same field, then asks whether to also save the tag in the connection's formats file.
    ''' Splitting a tag on "!" puts the type at index 2, the option at index 4 and the field at
    ''' index 6. Example: "!!Date!!D5!!Amount" gives "Date", "D5" and "Amount".
    ''' </summary>
    Private Sub RememberFormatting(ByVal FormatType As String, ByVal FormatOption As String)
        Dim FormattingValue As String = ""
        Try
            Select Case FormatType
                Case "Currency"
                    If FormatOption = "C0" Then
                        FormattingValue = "!!Currency!!C0!!" & SelectedColumnName
                    ElseIf FormatOption = "C2" Then
                        FormattingValue = "!!Currency!!C2!!" & SelectedColumnName
                    End If
                Case "Numeric"
                    If FormatOption = "N0" Then
                        FormattingValue = "!!Numeric!!N0!!" & SelectedColumnName
                    ElseIf FormatOption = "NC" Then
                        FormattingValue = "!!Numeric!!NC!!" & SelectedColumnName
                    ElseIf FormatOption = "N2" Then
                        FormattingValue = "!!Numeric!!N2!!" & SelectedColumnName
                    ElseIf FormatOption = "NC2" Then
                        FormattingValue = "!!Numeric!!NC2!!" & SelectedColumnName
                    End If
                Case "Date"
                    If FormatOption = "D1" Then
                        FormattingValue = "!!Date!!D1!!" & SelectedColumnName
                    ElseIf FormatOption = "D2" Then
                        FormattingValue = "!!Date!!D2!!" & SelectedColumnName
                    ElseIf FormatOption = "D3" Then
                        FormattingValue = "!!Date!!D3!!" & SelectedColumnName
                    ElseIf FormatOption = "D4" Then
                        FormattingValue = "!!Date!!D4!!" & SelectedColumnName
                    ElseIf FormatOption = "D5" Then
                        FormattingValue = "!!Date!!D5!!" & SelectedColumnName
                    ElseIf FormatOption = "D6" Then
                        FormattingValue = "!!Date!!D6!!" & SelectedColumnName
                    ElseIf FormatOption = "D7" Then
                        FormattingValue = "!!Date!!D7!!" & SelectedColumnName
                    End If
                Case "Time"
                    If FormatOption = "T1" Then
                        FormattingValue = "!!Time!!T1!!" & SelectedColumnName
                    ElseIf FormatOption = "T2" Then
                        FormattingValue = "!!Time!!T2!!" & SelectedColumnName
                    ElseIf FormatOption = "T3" Then
                        FormattingValue = "!!Time!!T3!!" & SelectedColumnName
                    End If
                Case "Align"
                    If FormatOption = "L" Then
                        FormattingValue = "!!Align!!L!!" & SelectedColumnName
                    ElseIf FormatOption = "M" Then
                        FormattingValue = "!!Align!!M!!" & SelectedColumnName
                    ElseIf FormatOption = "R" Then
                        FormattingValue = "!!Align!!R!!" & SelectedColumnName
                    End If
                Case "Percentage"
                    If FormatOption = "P0" Then
                        FormattingValue = "!!Percentage!!P0!!" & SelectedColumnName
                    ElseIf FormatOption = "P1" Then
                        FormattingValue = "!!Percentage!!P1!!" & SelectedColumnName
                    ElseIf FormatOption = "P2" Then
                        FormattingValue = "!!Percentage!!P2!!" & SelectedColumnName
                    End If
                Case "ColumnName"
                    FormattingValue = "!!ColumnName!!" & FormatOption & "!!" & SelectedColumnName
                Case "Text"
                    ' Text tags always use the option TX; the FormatOption argument is not stored.
                    FormattingValue = "!!Text!!TX!!" & SelectedColumnName   'FormatOption is an actual value when type is text
                Case "None"
                    FormattingValue = "!!None!!" & FormatOption & "!!" & SelectedColumnName
            End Select
            ' The new tag is added first and then goes through the same pruning as the existing
            ' tags. It survives under ColumnName and Else because its own option matches.
            GlobalVars.RunInfo.View.FormattingViewSpecific.Add(FormattingValue)
            'Fix add with current list of SavedFormats
            Dim SavedFormats As New ArrayList
            For Counter As Integer = 0 To GlobalVars.RunInfo.View.FormattingViewSpecific.Count - 1
                SavedFormats.Add(GlobalVars.RunInfo.View.FormattingViewSpecific.Item(Counter))
            Next
            GlobalVars.RunInfo.View.FormattingViewSpecific.Clear()
            For Counter As Integer = 0 To SavedFormats.Count - 1
                Dim CheckType() As String = SavedFormats.Item(Counter).Split("!"c)
                ' ColumnName drops earlier renames of this field that use a different name. None
                ' drops every tag for this field, including the one just added. Any other type
                ' drops all non-rename tags for this field with a different option. Example: with
                ' "!!Currency!!C2!!Amount" and "!!ColumnName!!Total!!Amount" saved, adding
                ' "!!Date!!D5!!Amount" keeps the rename and D5 and drops C2.
                Select Case FormatType
                    Case "ColumnName"
                        If Not (CheckType(2) = "ColumnName" And FormatOption <> CheckType(4) And SelectedColumnName = CheckType(6)) Then
                            GlobalVars.RunInfo.View.FormattingViewSpecific.Add(SavedFormats.Item(Counter))
                        End If
                    Case "None"
                        If SelectedColumnName <> CheckType(6) Then
                            GlobalVars.RunInfo.View.FormattingViewSpecific.Add(SavedFormats.Item(Counter))
                        End If
                    Case Else
                        If Not (CheckType(2) <> "ColumnName" And FormatOption <> CheckType(4) And SelectedColumnName = CheckType(6)) Then
                            GlobalVars.RunInfo.View.FormattingViewSpecific.Add(SavedFormats.Item(Counter))
                        End If
                End Select
            Next


        Catch ex As Exception

        End Try

        Try
            Dim form As VDMYesNoMessageBox = New VDMYesNoMessageBox
            form.LabelControl1.Text = GlobalVars.ApplicationName & "will remember this Format for the current View.  Would you like " & GlobalVars.ApplicationName & "to remember this Format for future Views?"
            form.YesNoType = "Remember Format"

            form.ShowDialog()
            If form.Response = "Yes" Then
                ' Both writers open in append mode, so an old _FORMATS2 is deleted first to make
                ' the rewrite start empty.
                If IO.File.Exists(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS2") Then Kill(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS2")
                Dim file As New StreamWriter(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS", True)
                Dim newfile As New StreamWriter(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS2", True)
                Try
                    file.Write(FormattingValue & vbCrLf)
                    ' _FORMATS is closed before ReadAllLines reads it back, so the read includes
                    ' the line just appended and does not clash with an open writer.
                    file.Close()
                    Try
                        'clean up formats file 
                        Dim sr() As String = IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS")
                        ' The saved file is pruned with the same three rules as the in-memory
                        ' list, and the lines that pass go to _FORMATS2.
                        For Counter As Integer = 0 To sr.Count - 1
                            Dim CheckType() As String = sr(Counter).Split("!"c)
                            Select Case FormatType
                                Case "ColumnName"
                                    If Not (CheckType(2) = "ColumnName" And FormatOption <> CheckType(4) And SelectedColumnName = CheckType(6)) Then
                                        newfile.Write(sr(Counter) & vbCrLf)
                                    End If
                                Case "None"
                                    If SelectedColumnName <> CheckType(6) Then
                                        newfile.Write(sr(Counter) & vbCrLf)
                                    End If
                                Case Else
                                    If Not (CheckType(2) <> "ColumnName" And FormatOption <> CheckType(4) And SelectedColumnName = CheckType(6)) Then
                                        newfile.Write(sr(Counter) & vbCrLf)
                                    End If
                            End Select
                        Next
                        newfile.Close()
                        ' _FORMATS2 overwrites _FORMATS only after pruning finishes. If pruning
                        ' throws, the copy is skipped and _FORMATS keeps the appended line
                        ' unpruned.
                        IO.File.Copy(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS2", GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS", True)
                    Catch ex As Exception
                        file.Close()
                    End Try
                Catch ex As Exception
                    file.Close()
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error saving the new format. " & ex.Message, False, "RememberFormatting", "Warning", 3055, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    ' Handle errors
                    XtraMessageBox.Show("Error saving the new format. " & ex.Message, "Error Saving Format")
                End Try
                ' Closing again here makes sure both writers are released on every path through
                ' the inner handlers. A second Close on a StreamWriter does nothing.
                file.Close()
                newfile.Close()
                ' GlobalVars.FieldFormats is reloaded from the file after it has been rewritten.
                GlobalVars.FieldFormats = IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS")
            End If
            ' The temporary file is removed whether the user answered Yes or No.
            If IO.File.Exists(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS2") Then Kill(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS2")
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error saving the new format. " & ex.Message, False, "RememberFormatting", "Warning", 3066, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub

#End Region

#Region "DVG Report Results Right-Click Text Options"
    Private Sub DateOption5ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DateOption5ToolStripMenuItem.ItemClick
        Try
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            ' Sets the column to a DateTime display using the eight-digit year-month-day pattern,
            ' aligned right. It is recorded as Date option D5.
            GlobalVars.DvgReportResultsColumnView.Columns.Item(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            GlobalVars.DvgReportResultsColumnView.Columns.Item(SelectedColumnName).DisplayFormat.FormatString = "yyyyMMdd"
            GlobalVars.DvgReportResultsColumnView.Columns.Item(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far

            ' Under the Else pruning rule, this also removes the field's other non-rename tags,
            ' such as a Currency or Align choice.
            RememberFormatting("Date", "D5")
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying Date format - Details. " & ex.Message, False, "DateOption5", "Warning", 3067, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub
#End Region

#End Region

#Region "DVG Summary Right-Click Options"
    Private Sub SummaryDateOption5ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SummaryDateOption5ToolStripMenuItem.ItemClick
        Try

            ' This handler refreshes the summary view from the grid first. The Align handler below
            ' uses GlobalVars.DvgSummaryView as it stands.
            GlobalVars.DvgSummaryView = dvgSummary.MainView
            GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).DisplayFormat.FormatString = "yyyyMMdd"
            GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far

            ' The tag holds only the field name and no grid, so summary and details columns with
            ' the same field name share one set of tags.
            RememberFormatting("Date", "D5")
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying date format - Summary. " & ex.Message, False, "SummaryDateOption5", "Warning", 3068, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub

    Private Sub SummaryAlignCenterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SummaryAlignCenterToolStripMenuItem.ItemClick
        'need error handling here because the grid pretty much has to have values.
        Try
            ' Uses the field name recorded by the last click on either grid. If no column of the
            ' summary view has that name, the exception is logged as a warning.
            GlobalVars.DvgSummaryView.Columns.Item(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
            RememberFormatting("Align", "M")
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying align - summary. " & ex.Message, False, "SummaryAlignCenter", "Warning", 3069, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a caption and applies it to the details column. The field name is unchanged, so
    ''' later tags and clicks still use the original field name.
    ''' </summary>
    Private Sub DetailsChangeColumnNameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DetailsChangeColumnNameToolStripMenuItem.ItemClick
        Try
            Dim Name As String = ""
            Dim form As VDMInputBox = New VDMInputBox
            form.InputQuestion = "Please enter the new column name:"
            form.InputType = "Change Column Name"

            form.ShowDialog()
            Name = form.InputValue
            ' The dialog is disposed once its value has been read. An empty or cancelled entry
            ' returns before any change is made.
            form.Dispose()
            If String.IsNullOrEmpty(Name) Then
                Exit Sub
            End If
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            GlobalVars.DvgReportResultsColumnView.Columns.Item(SelectedColumnName).Caption = Name
            ' The rename is stored as a ColumnName tag whose option is the new caption. Pruning
            ' then drops this field's earlier renames that used a different caption.
            RememberFormatting("ColumnName", Name)
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error changing column name. " & ex.Message, False, "DetailsChangeColumnName", "Warning", 3070, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub

#End Region

End Class
