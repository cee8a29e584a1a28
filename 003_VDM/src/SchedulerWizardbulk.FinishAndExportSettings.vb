' Keeps a bulk scheduler job in step with this wizard form and checks it on Finish. Control text
' is written into Report.Parameters, and a folder, date format and file name are kept on ASJob for
' each of six outputs: Details, Summary, Pivot, Chart, Gauge and FinishedReport. Picking a folder
' or a date format writes ASJob and also sets the matching text editor, whose EditValueChanged
' handler writes ASJob again and rebuilds the file-name preview label. Menu items insert fixed
' tokens into whichever command editor was last clicked, which is tracked in SelectedTXTEdit.
' Option Compare Text makes every = and <> test and Select Case here ignore case.
Option Compare Text
#Region "Imports"
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports DevExpress.DashboardCommon.Wizard
Imports DevExpress.Utils
Imports DevExpress.Utils.Design
Imports DevExpress.XtraBars
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Designer
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGauges.Win
Imports DevExpress.XtraGauges.Win.Base
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit.Fields.Expression
Imports DevExpress.XtraVerticalGrid
Imports VDM
Imports VDM.ReportParameters

#End Region

Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Functions"
    ''' <summary>
    ''' Finds the first report parameter whose name, with every question mark removed, equals the
    ''' control's name. For example, a parameter named ?Region? matches a control named Region, and
    ''' so does region, because comparison ignores case. It then sets that parameter's Value from
    ''' the control's text. If no parameter matches, nothing changes. The method only ever sets
    ''' RequiredParameterMissing to True and never clears it, so the caller must reset the flag
    ''' before a round of calls.
    ''' </summary>
    Private Sub SetTextEditParameterValue(contrl As Control)
        For i = 0 To Report.Parameters.Count - 1
            Dim argPVal = Report.Parameters(i)
            If argPVal.Name.Replace("?", "") = contrl.Name Then
                ' DataType is matched as text, so a type spelled string or none selects the same
                ' branch as String or None.
                Select Case argPVal.DataType
                    ' None and any unrecognised type take the control text unchanged, with no
                    ' identifier wrapping.
                    Case "None"
                        argPVal.Value = contrl.Text
                    Case "String"
                        ' String values are wrapped in the parameter's ObjectIdentifier on both
                        ' sides, and an identifier inside the text is doubled. With identifier Q,
                        ' text abc becomes QabcQ and aQb becomes QaQQbQ. Empty text still becomes
                        ' QQ, which is why the empty checks below also test for the doubled
                        ' identifier.
                        argPVal.Value = argPVal.ObjectIdentifier & Replace(contrl.Text, argPVal.ObjectIdentifier, argPVal.ObjectIdentifier & argPVal.ObjectIdentifier) & argPVal.ObjectIdentifier
                    ' DateTime text is quoted exactly like String. With identifier Q, the text
                    ' 2020-01-01 becomes Q2020-01-01Q.
                    Case "DateTime"
                        argPVal.Value = argPVal.ObjectIdentifier & Replace(contrl.Text, argPVal.ObjectIdentifier, argPVal.ObjectIdentifier & argPVal.ObjectIdentifier) & argPVal.ObjectIdentifier
                    Case Else
                        argPVal.Value = contrl.Text
                End Select
                ' For a variable-filter parameter, the raw control text is looked up among the
                ' report's variable filter names. The first filter with that name wins. The value
                ' just built, which may be quoted, is kept in PreviousVariableItem, and the
                ' filter's Statement becomes the value. If no filter name matches, the value built
                ' above stays.
                If argPVal.VariableFilter Then
                    For v = 0 To Report.VariableFilters.Count - 1
                        If contrl.Text = Report.VariableFilters(v).Name Then
                            argPVal.PreviousVariableItem = argPVal.Value
                            argPVal.Value = Report.VariableFilters(v).Statement
                            Exit For
                        End If
                    Next
                End If
                ' Runs after any filter substitution. A value that is empty, or only two
                ' identifiers (empty text after String or DateTime quoting), falls back to
                ' DefaultQueryValue when that is not empty. Because of this order, a required
                ' parameter that has a default never counts as missing.
                If argPVal.Value = "" Or argPVal.Value = argPVal.ObjectIdentifier & argPVal.ObjectIdentifier Then
                    If argPVal.DefaultQueryValue <> "" Then
                        argPVal.Value = argPVal.DefaultQueryValue
                    End If
                End If
                ' Only a value still empty after the default step marks the parameter as missing.
                ' Exit Sub leaves at once with the flag set. A parameter that is not required and
                ' has no default keeps its empty value.
                If argPVal.Required Then
                    If argPVal.Value = "" Or argPVal.Value = argPVal.ObjectIdentifier & argPVal.ObjectIdentifier Then
                        RequiredParameterMissing = True
                        Exit Sub
                    End If
                End If
                ' Stops after the first matching parameter, so a later parameter whose name
                ' reduces to the same control name is never updated.
                Exit For
            End If
        Next
    End Sub
#End Region
#Region "Events"
    ''' <summary>
    ''' The flag is cleared first because SetTextEditParameterValue can only set it. Its value is
    ''' read once UpdateParameterValues has returned. Cancelling the event keeps the wizard open so
    ''' the user can fill in the missing value.
    ''' </summary>
    Private Sub WizardControl1_FinishClick(sender As Object, e As CancelEventArgs) Handles WizardControl1.FinishClick
        RequiredParameterMissing = False
        UpdateParameterValues()
        ' Assigned before the check, so the job takes the report's parameter collection even when
        ' a required value is missing and Finish is cancelled.
        ASJob.Parameters = Report.Parameters
        If RequiredParameterMissing Then
            e.Cancel = True
            XtraMessageBox.Show("A required parameter does not have a value.  Please enter a value for all required parameters.", "Required Parameter Missing")
        End If
    End Sub
#Region "PathBrowse"
    ''' <summary>
    ''' SelectedPath is cleared before the dialog opens, so an empty path afterwards means no folder
    ''' was picked and the Details location is left as it was. The dialog's return value is not
    ''' checked. Setting the editor's EditValue to a new value also runs
    ''' TxtDetailsExportLocation_EditValueChanged, which refreshes the Details preview.
    ''' </summary>
    Private Sub BtnDetailExportLocation_Click(sender As Object, e As EventArgs) Handles BtnDetailExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim SelF = FBDExportLocation.SelectedPath.ToString
            ASJob.Details.ExportLocation = SelF
            TxtDetailsExportLocation.EditValue = SelF
        End If
    End Sub
    ''' <summary>
    ''' Same flow as the Details button for the Summary output. All six buttons share the
    ''' FBDExportLocation dialog, and each clears it first, so a path from an earlier pick never
    ''' carries over.
    ''' </summary>
    Private Sub BtnSummaryExportLocation_Click(sender As Object, e As EventArgs) Handles BtnSummaryExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim SelF = FBDExportLocation.SelectedPath.ToString
            ASJob.Summary.ExportLocation = SelF
            TxtSummaryExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub
    ''' <summary>
    ''' Pivot folder picker. An empty path after the dialog leaves ASJob.Pivot and its editor
    ''' unchanged.
    ''' </summary>
    Private Sub BtnPivotExportLocation_Click(sender As Object, e As EventArgs) Handles BtnPivotExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim SelF = FBDExportLocation.SelectedPath.ToString
            ASJob.Pivot.ExportLocation = SelF
            TxtPivotExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub
    ''' <summary>
    ''' Chart folder picker. Setting the editor value also rebuilds LblChartFilePreview through the
    ''' Chart EditValueChanged handler.
    ''' </summary>
    Private Sub BtnChartExportLocation_Click(sender As Object, e As EventArgs) Handles BtnChartExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim SelF = FBDExportLocation.SelectedPath.ToString
            ASJob.Chart.ExportLocation = SelF
            TxtChartExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub
    ''' <summary>
    ''' Gauge folder picker, working the same way as the other export location buttons.
    ''' </summary>
    Private Sub BtnGaugeExportLocation_Click(sender As Object, e As EventArgs) Handles BtnGaugeExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim SelF = FBDExportLocation.SelectedPath.ToString
            ASJob.Gauge.ExportLocation = SelF
            TxtGaugeExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub
    ''' <summary>
    ''' FinishedReport folder picker. The chosen path goes to ASJob.FinishedReport and to
    ''' TxtFinishedReportExportLocation.
    ''' </summary>
    Private Sub BtnFRExportLocation_Click(sender As Object, e As EventArgs) Handles BtnFRExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim SelF = FBDExportLocation.SelectedPath.ToString
            ASJob.FinishedReport.ExportLocation = SelF
            TxtFinishedReportExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub

#End Region
#Region "Dateformat"
    ''' <summary>
    ''' PickFileDateFormat returning Nothing means no format was chosen, and then nothing changes.
    ''' An empty string still counts as a choice and is stored. Setting the editor's value also runs
    ''' its EditValueChanged handler, which stores the format again and refreshes the preview.
    ''' </summary>
    Private Sub BtnDetailsDateFormat_Click(sender As Object, e As EventArgs) Handles BtnDetailsDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.Details.DateFormat = PickedFormat
            TxtDetailsDateFormat.EditValue = PickedFormat
        End If
    End Sub
    ''' <summary>
    ''' Summary date format picker, following the same Nothing check as the Details button.
    ''' </summary>
    Private Sub BtnSummaryDateFormat_Click(sender As Object, e As EventArgs) Handles BtnSummaryDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.Summary.DateFormat = PickedFormat
            TxtSummaryDateFormat.EditValue = PickedFormat
        End If
    End Sub
    ''' <summary>
    ''' Pivot date format picker. A picked format reaches ASJob.Pivot and TxtPivotDateFormat.
    ''' </summary>
    Private Sub BtnPivotDateFormat_Click(sender As Object, e As EventArgs) Handles BtnPivotDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.Pivot.DateFormat = PickedFormat
            TxtPivotDateFormat.EditValue = PickedFormat
        End If
    End Sub
    ''' <summary>
    ''' Chart date format picker. The editor assignment is what updates the Chart preview label.
    ''' </summary>
    Private Sub BtnChartDateFormat_Click(sender As Object, e As EventArgs) Handles BtnChartDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.Chart.DateFormat = PickedFormat
            TxtChartDateFormat.EditValue = PickedFormat
        End If
    End Sub
    ''' <summary>
    ''' Gauge date format picker, working the same way as the other five.
    ''' </summary>
    Private Sub BtnGaugeDateFormat_Click(sender As Object, e As EventArgs) Handles BtnGaugeDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.Gauge.DateFormat = PickedFormat
            TxtGaugeDateFormat.EditValue = PickedFormat
        End If
    End Sub
    ''' <summary>
    ''' FinishedReport date format picker, working the same way as the other five.
    ''' </summary>
    Private Sub BtnFRDateFormat_Click(sender As Object, e As EventArgs) Handles BtnFRDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.FinishedReport.DateFormat = PickedFormat
            TxtFinishedReportDateFormat.EditValue = PickedFormat
        End If
    End Sub

#End Region
#Region "FilePreviewText"

    ''' <summary>
    ''' Each of these handlers copies one editor into one field of an output's settings and then
    ''' rebuilds that output's preview from all of its stored fields. That way the label reflects
    ''' the latest folder, name and format, whichever editor changed. A DBNull value is skipped, so
    ''' neither the field nor the label changes. The sixth CreateFileName argument is always an
    ''' empty string in these calls.
    ''' </summary>
    Private Sub TxtChartDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartDateFormat.EditValueChanged
        If Not IsDBNull(TxtChartDateFormat.EditValue) Then
            ASJob.Chart.DateFormat = TxtChartDateFormat.EditValue
            LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Runs both on typing and when BtnChartExportLocation sets the editor, so the folder picker
    ''' and manual entry end up in the same place.
    ''' </summary>
    Private Sub TxtChartExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartExportLocation.EditValueChanged
        If Not IsDBNull(TxtChartExportLocation.EditValue) Then
            ASJob.Chart.ExportLocation = TxtChartExportLocation.EditValue
            LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' The file name feeds CreateFileName together with the AddDateBefore and AddDateAfter flags
    ''' and the DateValue, which are read from ASJob.Chart and are not changed here.
    ''' </summary>
    Private Sub TxtChartFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartFileName.EditValueChanged
        If Not IsDBNull(TxtChartFileName.EditValue) Then
            ASJob.Chart.FileName = TxtChartFileName.EditValue
            LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Details counterpart of the Chart handlers, writing ASJob.Details and LblDetailsFilePreview.
    ''' </summary>
    Private Sub TxtDetailsDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsDateFormat.EditValueChanged
        If Not IsDBNull(TxtDetailsDateFormat.EditValue) Then
            ASJob.Details.DateFormat = TxtDetailsDateFormat.EditValue
            LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Also reached from BtnDetailExportLocation_Click through its EditValue assignment.
    ''' </summary>
    Private Sub TxtDetailsExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsExportLocation.EditValueChanged
        If Not IsDBNull(TxtDetailsExportLocation.EditValue) Then
            ASJob.Details.ExportLocation = TxtDetailsExportLocation.EditValue
            LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Updates the Details base file name, then recomputes the full preview.
    ''' </summary>
    Private Sub TxtDetailsFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsFileName.EditValueChanged
        If Not IsDBNull(TxtDetailsFileName.EditValue) Then
            ASJob.Details.FileName = TxtDetailsFileName.EditValue
            LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' FinishedReport date format. The preview is rebuilt from all FinishedReport fields, not just
    ''' this one.
    ''' </summary>
    Private Sub TxtFinishedReportDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportDateFormat.EditValueChanged
        If Not IsDBNull(TxtFinishedReportDateFormat.EditValue) Then
            ASJob.FinishedReport.DateFormat = TxtFinishedReportDateFormat.EditValue
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' FinishedReport folder, set either by typing or by BtnFRExportLocation_Click.
    ''' </summary>
    Private Sub TxtFinishedReportExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportExportLocation.EditValueChanged
        If Not IsDBNull(TxtFinishedReportExportLocation.EditValue) Then
            ASJob.FinishedReport.ExportLocation = TxtFinishedReportExportLocation.EditValue
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' FinishedReport base file name, then a preview rebuild.
    ''' </summary>
    Private Sub TxtFinishedReportFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportFileName.EditValueChanged
        If Not IsDBNull(TxtFinishedReportFileName.EditValue) Then
            ASJob.FinishedReport.FileName = TxtFinishedReportFileName.EditValue
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Gauge date format. A DBNull edit value leaves ASJob.Gauge untouched.
    ''' </summary>
    Private Sub TxtGaugeDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtGaugeDateFormat.EditValueChanged
        If Not IsDBNull(TxtGaugeDateFormat.EditValue) Then
            ASJob.Gauge.DateFormat = TxtGaugeDateFormat.EditValue
            LblGaugeFilePreview.Text = ASJob.CreateFileName(ASJob.Gauge.FileName, ASJob.Gauge.ExportLocation, ASJob.Gauge.AddDateBefore, ASJob.Gauge.AddDateAfter, ASJob.Gauge.DateFormat, "", ASJob.Gauge.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Gauge folder, set either by typing or by BtnGaugeExportLocation_Click.
    ''' </summary>
    Private Sub TxtGaugeExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtGaugeExportLocation.EditValueChanged
        If Not IsDBNull(TxtGaugeExportLocation.EditValue) Then
            ASJob.Gauge.ExportLocation = TxtGaugeExportLocation.EditValue
            LblGaugeFilePreview.Text = ASJob.CreateFileName(ASJob.Gauge.FileName, ASJob.Gauge.ExportLocation, ASJob.Gauge.AddDateBefore, ASJob.Gauge.AddDateAfter, ASJob.Gauge.DateFormat, "", ASJob.Gauge.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Gauge base file name, then a preview rebuild.
    ''' </summary>
    Private Sub TxtGaugeFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtGaugeFileName.EditValueChanged
        If Not IsDBNull(TxtGaugeFileName.EditValue) Then
            ASJob.Gauge.FileName = TxtGaugeFileName.EditValue
            LblGaugeFilePreview.Text = ASJob.CreateFileName(ASJob.Gauge.FileName, ASJob.Gauge.ExportLocation, ASJob.Gauge.AddDateBefore, ASJob.Gauge.AddDateAfter, ASJob.Gauge.DateFormat, "", ASJob.Gauge.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Pivot date format, feeding LblPivotFilePreview.
    ''' </summary>
    Private Sub TxtPivotDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotDateFormat.EditValueChanged
        If Not IsDBNull(TxtPivotDateFormat.EditValue) Then
            ASJob.Pivot.DateFormat = TxtPivotDateFormat.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Pivot folder, set either by typing or by BtnPivotExportLocation_Click.
    ''' </summary>
    Private Sub TxtPivotExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotExportLocation.EditValueChanged
        If Not IsDBNull(TxtPivotExportLocation.EditValue) Then
            ASJob.Pivot.ExportLocation = TxtPivotExportLocation.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Pivot base file name, then a preview rebuild.
    ''' </summary>
    Private Sub TxtPivotFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotFileName.EditValueChanged
        If Not IsDBNull(TxtPivotFileName.EditValue) Then
            ASJob.Pivot.FileName = TxtPivotFileName.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Summary date format, feeding LblSummaryFilePreview.
    ''' </summary>
    Private Sub TxtSummaryDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryDateFormat.EditValueChanged
        If Not IsDBNull(TxtSummaryDateFormat.EditValue) Then
            ASJob.Summary.DateFormat = TxtSummaryDateFormat.EditValue
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Summary folder, set either by typing or by BtnSummaryExportLocation_Click.
    ''' </summary>
    Private Sub TxtSummaryExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryExportLocation.EditValueChanged
        If Not IsDBNull(TxtSummaryExportLocation.EditValue) Then
            ASJob.Summary.ExportLocation = TxtSummaryExportLocation.EditValue
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Summary base file name, then a preview rebuild.
    ''' </summary>
    Private Sub TxtSummaryFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryFileName.EditValueChanged
        If Not IsDBNull(TxtSummaryFileName.EditValue) Then
            ASJob.Summary.FileName = TxtSummaryFileName.EditValue
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Records the last clicked command editor as the target for the token menu items below. Until
    ''' one of the two editors is clicked, SelectedTXTEdit is whatever the form set it to elsewhere.
    ''' </summary>
    Private Sub TxtCommandText_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtCommandText.MouseDown
        SelectedTXTEdit = TxtCommandText
    End Sub

    ''' <summary>
    ''' Makes the PowerShell editor the insertion target, replacing any earlier choice of the
    ''' command editor.
    ''' </summary>
    Private Sub TxtPowerShellText_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtPowerShellText.MouseDown
        SelectedTXTEdit = TxtPowerShellText
    End Sub
    ''' <summary>
    ''' Inserts the token at the caret of the selected editor. For example, text run with the caret
    ''' at 4 becomes runDetails.CSV.FileName. Any exception is swallowed, for example when no editor
    ''' has been selected, so the click then does nothing.
    ''' </summary>
    Private Sub BtnDetailsCSVFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDetailsCSVFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.CSV.FileName")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Details CSV path token at the caret, the same way and with the same silent
    ''' catch.
    ''' </summary>
    Private Sub BtnDetailsCSVFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDetailsCSVFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.CSV.FilePath")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Details CSV full-name token at the caret of the last clicked editor.
    ''' </summary>
    Private Sub BtnDetailsCSVFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDetailsCSVFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.CSV.FullName")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Details DOCX file-name token. Nothing happens if the insert throws.
    ''' </summary>
    Private Sub BtnDetailsDOCXFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDetailsDOCXFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.DOCX.FileName")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Details DOCX path token at the caret position.
    ''' </summary>
    Private Sub BtnDetailsDOCXFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDetailsDOCXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.DOCX.FilePath")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Details DOCX full-name token at the caret position.
    ''' </summary>
    Private Sub BtnDetailsDOCXFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDetailsDOCXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.DOCX.FullName")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Details HTML file-name token at the caret position.
    ''' </summary>
    Private Sub BtnDetailsHTMLFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDetailsHTMLFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.HTML.FileName")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Details HTML path token. As with the others, the whole text is replaced by the
    ''' text with the token inserted.
    ''' </summary>
    Private Sub BtnDetailsHTMLFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDetailsHTMLFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.HTML.FilePath")
        Catch ex As Exception

        End Try
    End Sub

#End Region
#End Region

End Class
