' Ribbon button handlers on the main form that print or export the summary grid, the details grid
' and the chart. Each print handler adds one to LicenseObj.ExportWithPreview, then opens a ribbon
' print preview, and drops any exception without a message. Each export handler gets a path from
' the shared SaveFileDialog1 and exports the chart as RTF, XLS or an image when a path was chosen.
' It then adds one to LicenseObj.ExportNoPreview, and writes failures to the activity log with the
' current view and the selected connection. Option Compare Text makes string comparisons in the
' file ignore case.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.Compression
Imports SR = System.Resources.ResourceManager
Imports DevExpress.XtraReports.UI
Imports DevExpress.Diagram.Core.Layout.Native


Namespace PELLANIA
Partial Public Class PELLANIAMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ChartControl1 As DevExpress.XtraCharts.ChartControl
    ''' <summary>
    ''' Shared by the three chart export handlers, each of which resets Filter and FileName before
    ''' showing it, so no setting carries over between them.
    ''' </summary>
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog

#Region "Form Events"

    Private Sub btnPrintSummary_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPrintSummary.ItemClick
        Try
            ' The counter goes up before the preview opens, so it also counts attempts where the
            ' preview throws.
            LicenseObj.ExportWithPreview += 1
            dvgSummary.ShowRibbonPrintPreview()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnPrintDetails_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPrintDetails.ItemClick
        Try
            LicenseObj.ExportWithPreview += 1
            dvgReportResults.ShowRibbonPrintPreview()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnPrintChart_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPrintChart.ItemClick
        Try
            LicenseObj.ExportWithPreview += 1
            ChartControl1.ShowRibbonPrintPreview()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnExportChartRTF_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportChartRTF.ItemClick
        Try
            Dim strPath As String = ""

            SaveFileDialog1.Filter = "RTF Document (*.rtf)|.rtf"
            ' Clearing FileName first means a cancelled dialog leaves it empty, and the empty
            ' check below then skips the export; the dialog result itself is not consulted.
            SaveFileDialog1.FileName = strPath
            Dim dlgResult As DialogResult = SaveFileDialog1.ShowDialog()
            strPath = SaveFileDialog1.FileName

            If strPath <> "" Then
                ChartControl1.ExportToRtf(strPath, Nothing)
                ' Counted only after the export returns without throwing, because an exception
                ' jumps straight to the log call.
                LicenseObj.ExportNoPreview += 1
            End If

        Catch ex As Exception

            ' Export errors are logged rather than shown, using the current view name, the form
            ' name and the connection for the selected connection.
            InsertTADocumentActivityLog(VDMTADocActivityType, frmMain.CurrentView.View.ViewName, "Error exporting as RTF: " + ex.Message, False, "",
                                 FORMNAME, 3128, frmMain.CurrentConnectionManager.ReturnConnection(frmMain.CurrentConnectionManager.SelectedConnection))
        End Try
    End Sub

    Private Sub btnExportChartXLS_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportChartXLS.ItemClick
        Try
            Dim strExportPath As String = ""

            'Export to excel
            SaveFileDialog1.Filter = "Excel File (*.xls)|*.xls"
            SaveFileDialog1.FileName = strExportPath

            Dim dlgResult As DialogResult = SaveFileDialog1.ShowDialog()
            strExportPath = SaveFileDialog1.FileName

            If strExportPath <> "" Then
                ChartControl1.ExportToXls(strExportPath, Nothing)
                ' Same pattern as the RTF export: the counter goes up only when a path was given
                ' and the export did not throw.
                LicenseObj.ExportNoPreview += 1

            End If

        Catch ex As Exception

            InsertTADocumentActivityLog(VDMTADocActivityType, frmMain.CurrentView.View.ViewName, "Error exporting as XLS: " + ex.Message, False, "",
                                 FORMNAME, 3127, frmMain.CurrentConnectionManager.ReturnConnection(frmMain.CurrentConnectionManager.SelectedConnection))
        End Try
    End Sub

    Private Sub btnExportChartImage_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportChartImage.ItemClick

        Try
            Dim strExportPath As String = ""

            SaveFileDialog1.Filter = "GIF (*.gif)|*.gif|JPEG (*.jpeg)|*.jpeg|BITMAP (*.bmp)|*.bmp|WMF (*.wmf)|*.wmf|EMF (*.emf)|*.emf|PNG (*.png)|*.png|TIFF (*.tiff)|*.tiff"
            SaveFileDialog1.FileName = strExportPath

            Dim dlgResult As DialogResult = SaveFileDialog1.ShowDialog()
            strExportPath = SaveFileDialog1.FileName

            Dim imgType As New System.Drawing.Imaging.ImageFormat(Guid.NewGuid)
            ' GIF is the fallback format whenever the file extension is missing or not one of the
            ' listed cases.
            imgType = System.Drawing.Imaging.ImageFormat.Gif

            ' The format comes from whatever follows the last dot in the full path. For example,
            ' "C:\out\chart.png" splits into {"C:\out\chart", "png"}, giving PNG.
            ' "C:\out\chart.jpg" gives "JPG", which matches no case, so it stays GIF.
            Dim r = Split(SaveFileDialog1.FileName, ".")

            ' A path with no dot, including the empty path from a cancelled dialog, splits into
            ' one element and keeps the GIF default.
            If r.Count > 1 Then
                Select Case r(r.Count - 1).ToUpper
                    Case "GIF"
                        imgType = System.Drawing.Imaging.ImageFormat.Gif
                    Case "BMP"
                        imgType = System.Drawing.Imaging.ImageFormat.Bmp
                    Case "EMF"
                        imgType = System.Drawing.Imaging.ImageFormat.Emf
                    Case "JPEG"
                        imgType = System.Drawing.Imaging.ImageFormat.Jpeg
                    Case "PNG"
                        imgType = System.Drawing.Imaging.ImageFormat.Png
                    Case "TIFF"
                        imgType = System.Drawing.Imaging.ImageFormat.Tiff
                    Case "WMF"
                        imgType = System.Drawing.Imaging.ImageFormat.Wmf
                End Select
            End If

            ' Format detection runs before this check, but nothing is written or counted when the
            ' path is empty.
            If strExportPath <> "" Then
                ChartControl1.ExportToImage(strExportPath, imgType)
                LicenseObj.ExportNoPreview += 1

            End If


        Catch ex As Exception

            InsertTADocumentActivityLog(VDMTADocActivityType, frmMain.CurrentView.View.ViewName, "Error exporting as image: " + ex.Message, False, "",
                                 FORMNAME, 3126, frmMain.CurrentConnectionManager.ReturnConnection(frmMain.CurrentConnectionManager.SelectedConnection))
        End Try

    End Sub

#End Region


End Class
End Namespace
