' Handles ribbon-menu and grid events for the main form: copying a summary cell to the clipboard,
' passing print events to ReportPrint, downloading and launching an installer, listing DeskList
' columns that appear more than once in the database schema, and capturing the right-clicked
' report cell. The right-click handler stores the clicked field, column index and value in the
' CurrentExpression fields and CurrentField, where they stay for later handlers to read. Errors in
' the update, DeskList and menu handlers are logged with a numeric code and the active view name.
' Option Compare Text makes the = and Select Case string tests below case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports VDM.VDMConstants
Imports System.Math
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports VDM.VDMAttributes
Imports VDM.VDMFunctions
Imports VDM.VDMConversion
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports System.Net
Imports System.Data.Odbc
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors.TextEditController
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraBars
Imports DevExpress.XtraSplashScreen
Imports System.Net.Http
Imports DevExpress.Office.Utils
Imports System.ServiceProcess
Imports System.Linq.Expressions
Imports DevExpress.XtraScheduler
Imports VDM.VDMLicensingService
Imports System.Runtime.Remoting
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList.Nodes
Imports System.CodeDom
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports VDM.MenuXMLData
Imports DevExpress.XtraLayout.Customization
Imports DevExpress.XtraLayout
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraGrid.Columns
Imports System.Web.UI
Imports DevExpress.XtraEditors.Filtering.Templates
Imports System.Security.Cryptography.X509Certificates
Imports DevExpress.XtraSpellChecker.Parser
Imports System.CodeDom.Compiler
Imports DevExpress.XtraVerticalGrid.Printing


Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Filled by dvgReportResults_MouseClick from the focused report cell; CurrentExpressionCaption
    ''' is always set to "Values" there, and CurrentExpressionValue is Nothing when the cell is
    ''' DBNull.
    ''' </summary>
    Private CurrentExpressionFieldName As String
    Private CurrentExpressionCaption As String
    Private CurrentExpressionValue As String
    Private CurrentExpressionColumnIndex As Integer
    Private CurrentField As String

    ''' <summary>
    ''' Copies the focused cell of DvgSummaryView as text; any failure, such as no focused column,
    ''' is swallowed, so nothing is copied and no message appears.
    ''' </summary>
    Private Sub RightClickMenu_Click2(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            Dim rowidx As Integer
            Dim colidx As Integer
            rowidx = DvgSummaryView.FocusedRowHandle
            colidx = DvgSummaryView.FocusedColumn.AbsoluteIndex
            Clipboard.SetText(DvgSummaryView.GetRowCellValue(rowidx, DvgSummaryView.Columns(colidx)))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' BeginPrint fires before the first PrintPage, so the setup call runs before any page is
    ''' drawn.
    ''' </summary>
    Public Sub PrintDvgReportResults_BeginPrint(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles PrintdvgReportResults.BeginPrint
        ReportPrint.printSetup()
    End Sub
    Private Sub PrintDvgReportResults_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintdvgReportResults.PrintPage
        ReportPrint.printPage(sender, e)
    End Sub
    ''' <summary>
    ''' Same pairing as the report printout, but using the summary setup and page routines.
    ''' </summary>
    Private Sub PrintDVGSummary_BeginPrint(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles PrintDVGSummary.BeginPrint
        ReportPrint.printSummarySetup()
    End Sub
    Private Sub PrintDVGSummary_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDVGSummary.PrintPage
        ReportPrint.printSummaryPage(sender, e)
    End Sub
    Private Sub AutoUpdateToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutoUpdateToolStripMenuItem.ItemClick
        Try
            'Added in VLS-805 to log usage
            VDMGbl.VDMUsageObj.Updated += 1
            GetMyVersion()

            ' The download and install only run when a single instance is open; otherwise the user
            ' just gets a message.
            If Not (VDMGbl.CurrentInstances > 1) Then
                ' Cleared before CheckForUpdate is called.
                VDMGbl.SystemSettings.UpdateAvailable = Nothing
                VDMLicensing.CheckForUpdate()

                Dim downloadClient As New WebClient
                Dim foldername As String = "\\updates.example\ftproot\downloads\VDM\BRATAREX\"
                Dim fileName As String = ""
                ' Chooses the installer by product name, matched case-insensitively, so "producta"
                ' also selects ProductASetup.exe; any other name falls back to VDMSetup.exe.
                Select Case Application.ProductName
                    Case "ProductA"
                        fileName = "ProductASetup.exe"
                    Case "ProductB"
                        fileName = "ProductBSetup.exe"
                    Case Else
                        fileName = "VDMSetup.exe"
                End Select
                Dim Webfile = foldername + fileName

                ' A Nothing proxy makes WebClient connect directly instead of through a proxy.
                downloadClient.Proxy = Nothing
                Dim updatesplash As IOverlaySplashScreenHandle = Nothing

                ' The Finally closes the wait dialog and disposes the client even if the download
                ' throws; the exception then reaches the outer Catch, so the installer is not
                ' started.
                Try
                    updatesplash = CreateWaitDialog()
                    downloadClient.DownloadFile(New Uri(Webfile), VDMGbl.SystemSettings.AppData + "\" + fileName)
                Finally
                    CloseWaitDialog(updatesplash)
                    downloadClient.Dispose()
                End Try

                ' Runs the downloaded file from AppData; the VDM.exe path is wrapped in quotes so
                ' a startup path with spaces stays one argument.
                Dim vdmSetupProcessInfo As New ProcessStartInfo()
                vdmSetupProcessInfo.FileName = VDMGbl.SystemSettings.AppData + "\" + fileName
                vdmSetupProcessInfo.Arguments = "/CLOSEAPPLICATIONS /LOG /APP=""" + Application.StartupPath + "\VDM.exe"""
                Dim vdmSetupProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(vdmSetupProcessInfo)

                ' The flag is set before Close so it is already in place while the form's closing
                ' handlers run.
                VDMGbl.CloseVDMMainOnStartup = True
                Me.Close()
            Else
                Dim dresult = XtraMessageBox.Show("Multiple application instances are running.", "Update Not Available") 'Added in VLS-805

            End If
        Catch ex As Exception
            ' Logged with code 3255 and shown to the user; the form stays open.
            VDMGbl.WriteErrorLogDBCode(VDMGbl.ApplicationId, ActiveView.View.ViewName,
                                       "Cannot Perform Update: " + ex.Message, False, "", "Error", 3255, VDMGbl.Connection.ReturnConnection(VDMGbl.Connection.SelectedConnection))

            Dim dresult = XtraMessageBox.Show("Update not available: " + ex.Message, "Error") 'Added in VLS-805
        End Try
        Exit Sub

    End Sub

    Private Sub CUCrosswalkToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CUCrosswalkToolStripMenuItem.ItemClick
    End Sub

    Private Sub ValidateMasterDeskListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ValidateMasterDeskListToolStripMenuItem.ItemClick
        Dim WorkDt As New DataTable : Dim DisplayAL As New ArrayList : Dim NmbIdx As Integer : Dim DisplayStr As String = "" : Dim RowAdded As Boolean = False

        Try
            ' GetSchema needs an open connection, so the selected connection is opened first if
            ' needed.
            If VDMGbl.Connection.ConnectionOpen(VDMGbl.Connection.SelectedConnection) = False Then
                VDMGbl.Connection.OpenConnection(VDMGbl.Connection.SelectedConnection)
            End If

            ' A three-element array of Nothing restrictions means no filter, so every column of
            ' every table is returned.
            WorkDt = VDMGbl.Connection.ReturnConnection(VDMGbl.Connection.SelectedConnection).DConnection.Connection.GetSchema("Columns", New String(2) {})

            For NmbIdx = 0 To WorkDt.Rows.Count - 1
                ' StartsWith is a .NET call, case-sensitive and unaffected by Option Compare Text,
                ' so "desklist" columns are not collected.
                If WorkDt.Rows(NmbIdx).Item("COLUMN_NAME").ToString.StartsWith("DeskList") Then
                    DisplayAL.Add(WorkDt.Rows(NmbIdx).Item("COLUMN_NAME").ToString)
                End If
            Next
            'each DeskList field found more than once is listed once
            RowAdded = DisplayAL.Count > 0
            ' A name is added only at its first index and only if it appears again later. For
            ' example, [DeskListA, DeskListB, DeskListA, DeskListA] gives "DeskListA ": index 0
            ' qualifies, indexes 2 and 3 are not first occurrences, and DeskListB occurs once.
            For NmbIdx = 0 To DisplayAL.Count - 1
                If DisplayAL.IndexOf(DisplayAL(NmbIdx)) = NmbIdx AndAlso DisplayAL.LastIndexOf(DisplayAL(NmbIdx)) <> NmbIdx Then DisplayStr &= DisplayAL(NmbIdx) & " "
            Next

        Catch ex As Exception

            ' RowAdded is set only after the schema loop, so if the schema read fails it stays
            ' False and the closing no-duplicates message also follows this error.
            VDMGbl.WriteErrorLogDBCode(VDMGbl.ApplicationId, ActiveView.View.ViewName,
                                       "Error in DeskList check: " + ex.Message, False, "DB FieldName", "Error", 3054, VDMGbl.Connection.ReturnConnection(VDMGbl.Connection.SelectedConnection))

            Dim dresult = XtraMessageBox.Show("Invalid DeskList field.", "Error")
        End Try

        'Display results
        If RowAdded Then
            ' Count here is the number of characters, so it is above zero once any duplicated name
            ' has been appended.
            If DisplayStr.Count > 0 Then
                Dim dresult = XtraMessageBox.Show("Invalid DeskList fields: " + DisplayStr, "Warning")
            Else   'For some reason there are rows in the DeskList table but no errors - tell the user
                Dim dresult = XtraMessageBox.Show("No duplicates found in DeskList.", "Duplicate")
            End If
        Else
            XtraMessageBox.Show("DeskList contains no duplicates.", "DeskList")
        End If
    End Sub

    ''' <summary>
    ''' Records the clicked report cell for later use, and on a right-click inside a row shows the
    ''' grid context menu.
    ''' </summary>
    Private Sub dvgReportResults_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dvgReportResults.MouseClick
        Try
            DvgReportResultsColumnView = CType(dvgReportResults.MainView, ColumnView)
            Dim rowidx As Integer
            Dim colidx As Integer
            Dim clickHitInfo As GridHitInfo = DvgReportResultsColumnView.CalcHitInfo(New System.Drawing.Point(e.X, e.Y))
            ' On a right-click inside a row, focus first moves to the clicked row and column so
            ' the values captured below belong to that cell; a left-click uses the current focus.
            If e.Button = Windows.Forms.MouseButtons.Right AndAlso clickHitInfo.InRow Then
                DvgReportResultsColumnView.FocusedRowHandle = clickHitInfo.RowHandle
                If clickHitInfo.Column IsNot Nothing Then DvgReportResultsColumnView.FocusedColumn = clickHitInfo.Column
            End If
            rowidx = DvgReportResultsColumnView.FocusedRowHandle
            ' A Nothing FocusedColumn throws here; the outer Catch then logs code 3055 and no
            ' fields are updated.
            colidx = DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex

            CurrentExpressionFieldName = DvgReportResultsColumnView.Columns(colidx).FieldName
            CurrentField = DvgReportResultsColumnView.Columns(colidx).FieldName
            CurrentExpressionCaption = "Values"
            CurrentExpressionColumnIndex = colidx

            Try


                ' A DBNull cell gives Nothing, and both other branches store the cell value
                ' converted to String by the assignment. The "TRUE" test is case-insensitive. If
                ' reading or conversion throws, the inner Catch leaves the previous value in
                ' place.
                If DvgReportResultsColumnView.GetFocusedRowCellValue(DvgReportResultsColumnView.Columns(colidx)) Is DBNull.Value Then
                    CurrentExpressionValue = Nothing
                ElseIf Convert.ToString(DvgReportResultsColumnView.GetFocusedRowCellValue(DvgReportResultsColumnView.Columns(colidx))) = "TRUE" Then
                    CurrentExpressionValue = DvgReportResultsColumnView.GetRowCellValue(rowidx, DvgReportResultsColumnView.Columns(colidx))
                Else
                    CurrentExpressionValue = DvgReportResultsColumnView.GetRowCellValue(rowidx, DvgReportResultsColumnView.Columns(colidx))
                End If

            Catch ex As Exception
            End Try


            ' Repeats the hit test so the menu appears only when the click landed inside a row.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                DvgReportResultsColumnView = CType(dvgReportResults.MainView, ColumnView)
                Dim ghitInfo As GridHitInfo = DvgReportResultsColumnView.CalcHitInfo(New System.Drawing.Point(e.X, e.Y))
                If ghitInfo.InRow Then
                    DvgReportResultsColumnView.FocusedRowHandle = ghitInfo.RowHandle
                    ' When FieldIsNumeric is True no menu is shown, though the field values above
                    ' have already been stored.
                    If FieldIsNumeric Then
                        Exit Sub
                    End If
                    ' MousePosition is in screen coordinates, which is what ShowPopup uses to
                    ' place the menu at the cursor.
                    ContextMenuStripDVG.ShowPopup(MousePosition)
                End If
            End If

        Catch ex As Exception
            VDMGbl.WriteErrorLogDBCode(VDMGbl.ApplicationId, ActiveView.View.ViewName,
                                       "Cannot Display Menu: " + ex.Message, False, "DB FieldName", "Error", 3055, VDMGbl.Connection.ReturnConnection(VDMGbl.Connection.SelectedConnection))
        End Try
    End Sub
End Class
End Namespace
