' Handles the ribbon commands for the pivot grid pvtDetails and the summary grid views on the main
' form. The summary buttons change how the data field under the field _hitInfo is aggregated. The
' export buttons share SaveFileDialog1: each clears its file name, shows the dialog, exports only
' when a name comes back, and then raises LicenseUsage.ExportNoPreview. Other handlers reload
' pivot fields from the summary or filtered binding table, toggle filter headers and footers, add
' unbound fields, and write a formula file before calling UpdatePivotFields. Option Compare Text
' makes the = and Select Case string tests below case-insensitive.
Option Compare Text

Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors.WindowsFormsSettings
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid
Imports DevExpress.XtraBars
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList
Imports System.Drawing.Drawing2D
Imports Oracle.ManagedDataAccess.Client
Imports System.Data.SqlClient
Imports DevExpress.XtraPivotGrid

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Holds the pivot hit information that the summary buttons read. If it is Nothing, those
    ''' handlers throw, the exception is swallowed, and the click does nothing.
    ''' </summary>
    Dim _hitInfo As DevExpress.XtraPivotGrid.PivotGridHitInfo
    Private ColName As String
    Private Sub btnSummaryPivotSum_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPivotSum.ItemClick
        Try


            Dim PivFld() As DevExpress.XtraPivotGrid.PivotGridField = _hitInfo.CellInfo.GetColumnFields
            Dim PivCol As DevExpress.XtraPivotGrid.PivotGridField
            ' DataField is the data-area field behind the hit cell, so the new summary type
            ' applies to every cell of that field, not only to the clicked one.
            PivCol = _hitInfo.CellInfo.DataField
            PivCol.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Sum
        Catch ex As Exception


        End Try


    End Sub

    Private Sub btnSummaryPivotMax_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPivotMax.ItemClick
        Try


            Dim PivFld() As DevExpress.XtraPivotGrid.PivotGridField = _hitInfo.CellInfo.GetColumnFields
            Dim PivCol As DevExpress.XtraPivotGrid.PivotGridField
            PivCol = _hitInfo.CellInfo.DataField
            ' Matches the Sum handler except for the summary type. Failures are swallowed the same
            ' way.
            PivCol.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Max
        Catch ex As Exception

        End Try


    End Sub

    Private Sub btnSummaryPivotMIN_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPivotMIN.ItemClick
        Try


            Dim PivFld() As DevExpress.XtraPivotGrid.PivotGridField = _hitInfo.CellInfo.GetColumnFields
            Dim PivCol As DevExpress.XtraPivotGrid.PivotGridField
            PivCol = _hitInfo.CellInfo.DataField
            ' Matches the Sum handler except for the summary type.
            PivCol.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Min
        Catch ex As Exception

        End Try


    End Sub

    Private Sub btnExportPivotPDF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportPivotPDF.ItemClick
        Try
            Dim FileName As String = ""
            SaveFileDialog1.Filter = "PDF Files (*.pdf;*.pd1)|*.pdf;*.pd1"
            ' The name is reset to empty before the dialog opens. On cancel, FileName then stays
            ' empty and the export is skipped, so the dialog result itself is never checked.
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then


                ' Only Case Else exists, so the export runs for every application setting.
                Select Case VDMSettings.Application

                    Case Else
                        pvtDetails.ExportToPdf(FileName)
                        LicenseUsage.ExportNoPreview += 1
                End Select


            End If
        Catch ex As Exception
            ' Each export handler logs under its own code, so failures can be told apart by
            ' format. The message goes to the selected view's name and the current connection.
            LogError(ErrorLog, ssSelected.View.ViewName, "Error Exporting Pivot to PDF " & ex.Message, False, , , 3134, DBCon.ReturnConnection(DBCon.SelectedConnection))
        End Try
    End Sub

    Private Sub btnPivotExportHTML_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportPivotHTML.ItemClick
        Try


            Dim FileName As String = ""
            SaveFileDialog1.Filter = "Html File|*.html"
            SaveFileDialog1.FileName = FileName
            ' FilterIndex takes the dialog result but is not read. Cancelling is detected through
            ' the empty file name instead.
            Dim FilterIndex As DialogResult = SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then


                Select Case VDMSettings.Application

                    Case Else
                        pvtDetails.ExportToHtml(FileName)
                        LicenseUsage.ExportNoPreview += 1
                End Select


            End If
        Catch ex As Exception

            LogError(ErrorLog, ssSelected.View.ViewName, "Error Exporting Pivot to Html " & ex.Message, False, , , 3135, DBCon.ReturnConnection(DBCon.SelectedConnection))
        End Try
    End Sub

    Private Sub btnExportPivotCSV_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportPivotCSV.ItemClick
        Try


            Dim FileName As String = ""
            SaveFileDialog1.Filter = "Csv Files (*.csv)|*.csv"
            SaveFileDialog1.FileName = FileName
            Dim FilterIndex As DialogResult = SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToCsv(FileName)
                LicenseUsage.ExportNoPreview += 1
            End If
        Catch ex As Exception

            ' The CSV and XLSX exports write directly, without the application Select Case that
            ' the PDF, HTML and RTF handlers go through.
            LogError(ErrorLog, ssSelected.View.ViewName, "Error Exporting Pivot to Csv " & ex.Message, False, , , 3136, DBCon.ReturnConnection(DBCon.SelectedConnection))
        End Try
    End Sub

    Private Sub btnExportPivotXLSX_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportPivotXLSX.ItemClick
        Try


            Dim FileName As String = ""
            SaveFileDialog1.Filter = "Xlsx Files (*.xlsx;*.xl1)|*.xlsx;*.xl1"
            SaveFileDialog1.FileName = FileName
            Dim FilterIndex As DialogResult = SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToXlsx(FileName)
                LicenseUsage.ExportNoPreview += 1
            End If
        Catch ex As Exception

            LogError(ErrorLog, ssSelected.View.ViewName, "Error Exporting Pivot to Xlsx " & ex.Message, False, , , 3137, DBCon.ReturnConnection(DBCon.SelectedConnection))
        End Try
    End Sub

    Private Sub btnPivotExportXLS_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportPivotXLS.ItemClick
        Try


            Dim FileName As String = ""
            SaveFileDialog1.Filter = "Xls Files (*.xls)|*.xls"
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then
                pvtDetails.ExportToXls(FileName)
                LicenseUsage.ExportNoPreview += 1
            End If
        Catch ex As Exception

            LogError(ErrorLog, ssSelected.View.ViewName, "Error Exporting Pivot to Xls " & ex.Message, False, , , 3138, DBCon.ReturnConnection(DBCon.SelectedConnection))
        End Try
    End Sub

    Private Sub btnSummaryPivotExportRTF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnExportPivotRTF.ItemClick
        Try


            Dim FileName As String = ""
            SaveFileDialog1.Filter = "Rtf Files (*.rtf)|*.rtf"
            SaveFileDialog1.FileName = FileName
            Dim FilterIndex As DialogResult = SaveFileDialog1.ShowDialog()
            FileName = SaveFileDialog1.FileName
            If FileName <> "" Then


                Select Case VDMSettings.Application


                    Case Else
                        pvtDetails.ExportToRtf(FileName)
                        LicenseUsage.ExportNoPreview += 1
                End Select


            End If
        Catch ex As Exception

            LogError(ErrorLog, ssSelected.View.ViewName, "Error Exporting Pivot to Rtf " & ex.Message, False, , , 3139, DBCon.ReturnConnection(DBCon.SelectedConnection))
        End Try
    End Sub

    Private Sub btnSummaryViewPriviewPivot_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnPivotPreview.ItemClick
        Try


            ' The preview counter goes up before the preview opens, so it counts even if
            ' ShowRibbonPrintPreview then throws.
            LicenseUsage.ExportWithPreview += 1
            pvtDetails.ShowRibbonPrintPreview()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnHidePivotFilter_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnHidePivotFilter.ItemClick
        ' The button caption serves as the toggle state. A caption that matches neither constant
        ' leaves everything unchanged.
        Select Case btnHidePivotFilter.Caption

            Case ToggleHideFilterHeader
                btnHidePivotFilter.Caption = ShowFilterHeader
                pvtDetails.OptionsView.ShowFilterHeaders = False

            Case ShowFilterHeader
                btnHidePivotFilter.Caption = ToggleHideFilterHeader
                pvtDetails.OptionsView.ShowFilterHeaders = True
        End Select

    End Sub

    Private Sub cmdAddPivotField_Click(sender As Object, e As ItemClickEventArgs) Handles btnAddUnboundField.ItemClick
        Dim newfield As New PivotGridField
        For i As Integer = 0 To pvtDetails.Fields.Count - 1
            ' PivotFieldCount takes the numeric suffix of the last matching field in collection
            ' order, through implicit string conversion. For example, fields PivotField_1 then
            ' PivotField_3 give 3, and the new field becomes PivotField_4. The order PivotField_3
            ' then PivotField_1 gives 1, and the new field becomes PivotField_2. With no matching
            ' field, the previous count is kept.
            If pvtDetails.Fields(i).FieldName.StartsWith("PivotField_") Then PivotFieldCount = pvtDetails.Fields(i).FieldName.Replace("PivotField_", "")
        Next
        PivotFieldCount += 1
        newfield.FieldName = "PivotField_" & PivotFieldCount
        ' As an Object unbound field, it holds whatever its expression evaluates to, and that
        ' expression is set in the editor below.
        newfield.UnboundType = DevExpress.Data.UnboundColumnType.Object
        newfield.Visible = True
        newfield.Caption = newfield.FieldName.ToString
        newfield.Width = 50 * ScaleFactor
        pvtDetails.Fields.Add(newfield)
        ' The field is added before the editor opens, and it is removed again when the editor is
        ' cancelled.
        Dim b As Boolean = pvtDetails.ShowUnboundExpressionEditor(newfield)
        If Not b Then pvtDetails.Fields.Remove(newfield)

    End Sub

    Private Sub btnEditFields_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnEditFields.ItemClick
        EditPivotFields.Show()

    End Sub

    Private Sub btnReloadFields_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnReloadFields.ItemClick
        Try
            ' Summary-pivot views bind to SummaryBindingTable, and all other views bind to the
            ' filtered connection table. RetrieveFields then rebuilds the field list from the
            ' source just assigned.
            If ssSelected.View.SummaryPivotTable Then


                Select Case VDMSettings.Application

                    Case Else
                        pvtDetails.DataSource = SummaryBindingTable
                        pvtDetails.RetrieveFields()
                End Select


            Else
                pvtDetails.DataSource = DBCon.BindingTableFiltered
                pvtDetails.RetrieveFields()
            End If

        Catch ex As Exception
            ' Unlike the export handlers, a failure here is shown to the user and not written to
            ' the error log.
            MsgBox("Error Reloading Pivot Fields " & ex.Message)
        End Try
    End Sub

    Private Sub btnEnableGroupFooterSummary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnEnableGroupFooterSummary.ItemClick
        ' Setting Checked to the value it already has changes nothing. The branch only maps the
        ' check state to GridView2's group footer mode.
        If btnEnableGroupFooterSummary.Checked Then
            btnEnableGroupFooterSummary.Checked = True
            GridView2.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.VisibleAlways
        Else
            btnEnableGroupFooterSummary.Checked = False
            GridView2.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.Hidden
        End If
    End Sub

    Private Sub chkUseSummaryTotals_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkUseSummaryTotals.CheckedChanged
        Try


            ' When checked, unbound data-field expressions are evaluated against summary values
            ' instead of the underlying records. Unchecking restores the default mode.
            If chkUseSummaryTotals.Checked Then

                Select Case VDMSettings.Application

                    Case Else
                        pvtDetails.OptionsData.DataFieldUnboundExpressionMode = DevExpress.XtraPivotGrid.DataFieldUnboundExpressionMode.UseSummaryValues
                End Select

            Else
                pvtDetails.OptionsData.DataFieldUnboundExpressionMode = DevExpress.XtraPivotGrid.DataFieldUnboundExpressionMode.Default
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Has no Handles clause, so it runs only if it is wired elsewhere. It writes the same file as
    ''' the date-type handler but clears the column format instead of setting DateTime.
    ''' </summary>
    Private Sub cmdTableAttributes_Click(sender As Object, e As ItemClickEventArgs)
        If ColName.StartsWith("SummPivf_") Then
            DvgSummaryView.Columns(ColName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.None
            ' Strips the prefix to get the source column name. For example, "SummPivf_Total"
            ' becomes "Total", and the file becomes the formulas directory plus the table's
            ' database name plus "_Total_DateTime.sql".
            Dim strColName As String = ColName.Replace("SummPivf_", "")
            ' This StreamWriter constructor overwrites any existing file at that path.
            Dim sw As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & DBCon.ReturnDatabase(ReturnTable(ssSelected.View, strColName)) & "_" & strColName & "_DateTime.sql")
            sw.Write("DateTime " & DvgSummaryView.Columns(ColName).UnboundExpression & ";")
            sw.Close()
            UpdatePivotFields()
        End If
    End Sub

    Private Sub btnSummaryViewDateDateType_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnSummaryDateTimeType.ItemClick
        ' Only columns whose name starts with "SummPivf_" are affected. Any other column is left
        ' as it is, and no file is written.
        If ColName.StartsWith("SummPivf_") Then
            DvgSummaryView.Columns(ColName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            Dim strColName As String = ColName.Replace("SummPivf_", "")
            Dim sw As New System.IO.StreamWriter(VDMSettings.DefaultFormulasDirectory & DBCon.ReturnDatabase(ReturnTable(ssSelected.View, strColName)) & "_" & strColName & "_DateTime.sql")
            ' The file holds the word DateTime followed by the column's unbound expression and a
            ' semicolon.
            sw.Write("DateTime " & DvgSummaryView.Columns(ColName).UnboundExpression & ";")
            ' The writer is closed before UpdatePivotFields runs, so the written text is flushed
            ' to disk by then.
            sw.Close()
            UpdatePivotFields()
        End If
    End Sub

End Class
End Namespace
