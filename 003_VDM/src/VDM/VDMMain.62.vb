' Ribbon button handlers that write the detail results grid, the summary grid or the chart to a
' file chosen through the shared SaveFileDialog1. Every handler follows the same path: it resets
' the dialog's filter and file name, shows the dialog, reads the file name back, stops if it is
' empty, calls a DevExpress ExportTo method on the target and adds one to
' UsageStats.ExportNoPreview. Grid handlers first point the DvgReportResultsColumnView or
' DvgSummaryView field at the grid's current MainView. Any exception is passed to SaveError with a
' number that differs per handler.
Option Compare Text
Imports DevExpress.XtraPrinting

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Writes the detail results grid to a legacy Excel .xls file with the default export settings.
    ''' </summary>
    Private Sub btnExportDetailsXLS_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsXLS.ItemClick
        Try

            ' Re-reads MainView on each click, so the export follows whichever view the grid is
            ' showing now, not one cached earlier.
            DvgReportResultsColumnView = dvgReportResults.MainView
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Excel Documents: (*.xls)|*.xls"

            ' Clearing the name matters because the dialog is reused by every handler. Without it,
            ' a cancel would leave the previous path in FileName, and the empty check below would
            ' not catch it.
            SaveFileDialog1.FileName = strFile
            Dim myPath As DialogResult = SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            ' The DialogResult is never checked. A cancel is caught only because FileName stays
            ' empty after the reset above.
            If strFile = "" Then Exit Sub

            With DvgReportResultsColumnView
                .ExportToXls(strFile)
                ' The counter goes up only after the export call returns. A failed export jumps to
                ' the Catch and is not counted.
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            ' The handler name and number in this text identify where the failure happened in the
            ' saved error. The view name comes from CurrentReport, not from the grid being
            ' exported.
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryXLS_Click: " & ex.Message, False, "", "", 3115, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the other summary exports, but writes the summary grid as PDF through the
    ''' view's ExportToPdf.
    ''' </summary>
    Private Sub btnExportSummaryPDF_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryPDF.ItemClick
        Try
            DvgSummaryView = dvgSummary.MainView
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Acrobat Documents (*.pdf)|*.pdf"

            SaveFileDialog1.FileName = strFile
            Dim myPath As DialogResult = SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With DvgSummaryView
                .ExportToPdf(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryPDF_Click: " & ex.Message, False, "", "", 3116, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Here the result of ShowDialog is discarded outright; the empty file name check alone decides
    ''' whether to go on.
    ''' </summary>
    Private Sub btnExportSummaryHTML_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryHTML.ItemClick
        Try
            DvgSummaryView = dvgSummary.MainView
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Hyper Text Markup Language(*.html)|*.html"


            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With DvgSummaryView
                .ExportToHtml(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryHTML_Click: " & ex.Message, False, "", "", 3117, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the summary grid to CSV with the view's default CSV settings.
    ''' </summary>
    Private Sub btnExportSummaryCSV_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryCSV.ItemClick
        Try
            DvgSummaryView = dvgSummary.MainView
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Comma Separated Values (*.csv)|*.csv"

            SaveFileDialog1.FileName = strFile
            Dim myPath As DialogResult = SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With DvgSummaryView
                .ExportToCsv(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryCSV_Click: " & ex.Message, False, "", "", 3118, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' The only handler that builds its own export options. The export mode depends on the current
    ''' report's view settings.
    ''' </summary>
    Private Sub btnExportSummaryXLSX_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryXLSX.ItemClick
        Try
            DvgSummaryView = dvgSummary.MainView
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Excel Workbook OpenXml (*.xlsx)|*.xlsx"

            SaveFileDialog1.FileName = strFile
            Dim myPath As DialogResult = SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With DvgSummaryView
                ' Options are created fresh on each click, so settings never carry over from one
                ' export to the next. Grid lines are shown and the sheet is always named "Exported
                ' Data".
                Dim optXlsx As New XlsxExportOptionsEx
                optXlsx.ShowGridLines = True
                optXlsx.SheetName = "Exported Data"
                With optXlsx
                    ' When the report view has expandable groups, a data-aware export is chosen;
                    ' that export mode is meant to keep the grid's grouping in the workbook.
                    If CurrentReport.View.ExpandableGroups = True Then
                        .ExportType = DevExpress.Export.ExportType.DataAware

                    Else
                        ' Otherwise the sheet is written as it appears on screen. RawDataMode is
                        ' set only in this branch; in the data-aware branch it keeps its default.
                        .ExportType = DevExpress.Export.ExportType.WYSIWYG
                        .RawDataMode = True
                    End If

                End With
                .ExportToXlsx(strFile, optXlsx)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryXLSX_Click: " & ex.Message, False, "", "", 3119, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Same as the details .xls export, but the source is the summary grid.
    ''' </summary>
    Private Sub btnExportSummaryXLS_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryXLS.ItemClick
        Try
            DvgSummaryView = dvgSummary.MainView
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Excel Documents: (*.xls)|*.xls"

            SaveFileDialog1.FileName = strFile
            Dim myPath As DialogResult = SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With DvgSummaryView
                .ExportToXls(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryXLS_Click: " & ex.Message, False, "", "", 3120, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the summary grid to RTF using the view's default RTF export.
    ''' </summary>
    Private Sub btnExportSummaryRTF_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportSummaryRTF.ItemClick
        Try
            DvgSummaryView = dvgSummary.MainView
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Rich Text files (*.rtf)|*.rtf"

            SaveFileDialog1.FileName = strFile
            Dim myPath As DialogResult = SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With DvgSummaryView
                .ExportToRtf(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryRTF_Click: " & ex.Message, False, "", "", 3121, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' RTF export of the detail results grid. It sets the detail view field, not the summary one.
    ''' </summary>
    Private Sub btnExportDetailsRTF_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsRTF.ItemClick
        Try
            DvgReportResultsColumnView = dvgReportResults.MainView
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Rich Text files (*.rtf)|*.rtf"

            SaveFileDialog1.FileName = strFile
            Dim myPath As DialogResult = SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With DvgReportResultsColumnView
                .ExportToRtf(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryRTF_Click: " & ex.Message, False, "", "", 3122, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Chart handlers touch no grid view field; they export ChartControl1 straight, in whatever
    ''' state it is drawn.
    ''' </summary>
    Private Sub btnExportChartXLSX_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportChartXLSX.ItemClick
        Try
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Excel Workbook OpenXml (*.xlsx)|*.xlsx"

            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            ' Unlike the summary XLSX export, no options object is passed, so the chart uses the
            ' control's default XLSX settings.
            With ChartControl1
                .ExportToXlsx(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryXLSX_Click: " & ex.Message, False, "", "", 3123, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the chart to PDF through the chart control's own ExportToPdf.
    ''' </summary>
    Private Sub btnExportChartPDF_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportChartPDF.ItemClick
        Try
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Acrobat Documents (*.pdf)|*.pdf"

            SaveFileDialog1.FileName = strFile
            Dim myPath As DialogResult = SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With ChartControl1
                .ExportToPdf(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryPDF_Click: " & ex.Message, False, "", "", 3124, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the chart to HTML. As with the other HTML handler, the dialog result is discarded and
    ''' only the file name is checked.
    ''' </summary>
    Private Sub btnExportChartHTML_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportChartHTML.ItemClick
        Try
            Dim strFile As String = ""
            SaveFileDialog1.Filter = "Hyper Text Markup Language(*.html)|*.html"

            SaveFileDialog1.FileName = strFile
            SaveFileDialog1.ShowDialog()
            strFile = SaveFileDialog1.FileName ' show dialog and get file
            If strFile = "" Then Exit Sub

            With ChartControl1
                .ExportToHtml(strFile)
                UsageStats.ExportNoPreview += 1
            End With
        Catch ex As Exception
            ' A failed chart HTML export is logged with its own number, kept apart from the
            ' summary grid's HTML failures.
            SaveError(ErrorSourceName, CurrentReport.View.ViewName, "btnExportSummaryHTML_Click: " & ex.Message, False, "", "", 3125, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

End Class
End Namespace
