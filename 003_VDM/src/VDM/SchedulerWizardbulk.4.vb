' Collects what the user entered in the bulk scheduler wizard and writes it onto the shared ASJob
' object, including per-output export folders, date formats and live file-name previews. On
' Finish, SetJobParameterValues walks the wizard pages and ProcessTextEdit maps each editor to the
' ParameterView parameter whose name matches. The blnRequired field records whether any required
' parameter was left empty, and if so the finish is cancelled. The folder and date-format buttons
' write ASJob directly and fill text editors, whose EditValueChanged handlers copy the value into
' the matching ASJob section and recompute the preview label through ASJob.CreateFileName. Option
' Compare Text makes the string comparisons and Select Case below case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraWizard
Imports VDMLibrary
Imports System.IO
Imports DevExpress.XtraReports.Design
Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports DevExpress.Utils
Imports DevExpress.SpreadSheet
Imports DevExpress.XtraGrid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.Parameters
Namespace VDM
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Only pages that are WizardPage instances are visited, and only their direct child controls
    ''' are examined. A GroupControl is handed to ProcessGroupControl, and any other container is
    ''' skipped, so editors placed inside it are not read. Parameter values and blnRequired change
    ''' as a side effect, so the caller must reset blnRequired first, as FinishClick does.
    ''' </summary>
    Private Sub SetJobParameterValues()
        For i As Integer = 0 To WizardControl1.Pages.Count - 1
            If TypeOf WizardControl1.Pages(i) Is WizardPage Then
                Dim page As WizardPage = DirectCast(WizardControl1.Pages(i), WizardPage)
                For Each ctrl As Control In page.Controls
                    ' Both editor kinds are matched to parameters by control name, so a control's
                    ' Name must equal the parameter name with DecryptionKey removed.
                    If TypeOf (ctrl) Is TextEdit Or TypeOf (ctrl) Is MemoEdit Then
                        ProcessTextEdit(ctrl)
                    End If
                    If TypeOf (ctrl) Is GroupControl Then
                        ProcessGroupControl(ctrl)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds the first ParameterView parameter whose name, with every occurrence of DecryptionKey
    ''' removed, equals the control's Name, then builds its Value from the control text; if none
    ''' matches, nothing changes. The order of steps matters: type formatting, then variable-filter
    ''' substitution, then the default fallback, then the required check, so a required parameter
    ''' counts as missing only when its value is still empty after the default was tried.
    ''' </summary>
    Private Sub ProcessTextEdit(ctl As Control)
        For i As Integer = 0 To ParameterView.Parameters.Count - 1
            Dim Viewparams As ViewParameter = ParameterView.Parameters(i)
            If Viewparams.Name.Replace(DecryptionKey, "") = ctl.Name Then
                ' DataType names are matched case-insensitively here; String and any unlisted type
                ' take the text verbatim.
                Select Case Viewparams.DataType
                    Case "System.String"
                        Viewparams.Value = ctl.Text
                    Case "System.DateTime"
                        ' The text is wrapped in ObjectIdentifier and any ObjectIdentifier inside
                        ' it is doubled. For example, if ObjectIdentifier were a single quote, the
                        ' text 1'2 becomes '1''2', and empty text becomes just the two
                        ' identifiers, which is why the emptiness checks below also test for that
                        ' pair.
                        Viewparams.Value = Viewparams.ObjectIdentifier & Replace(ctl.Text, Viewparams.ObjectIdentifier, Viewparams.ObjectIdentifier & Viewparams.ObjectIdentifier) & Viewparams.ObjectIdentifier
                    Case "System.Int32"
                        ' Int32 values are wrapped and escaped exactly like dates, so numbers end
                        ' up as delimited text rather than bare digits.
                        Viewparams.Value = Viewparams.ObjectIdentifier & Replace(ctl.Text, Viewparams.ObjectIdentifier, Viewparams.ObjectIdentifier & Viewparams.ObjectIdentifier) & Viewparams.ObjectIdentifier
                    Case Else
                        Viewparams.Value = ctl.Text
                End Select
                ' When the raw typed text equals a variable filter's Name, the already formatted
                ' value is kept in PreviousVariableItem and Value becomes that filter's Statement.
                ' Only the first matching filter is used.
                If Viewparams.VariableFilter = True Then
                    For j As Integer = 0 To ParameterView.VariableFilters.Count - 1
                        If ctl.Text = ParameterView.VariableFilters(j).Name Then
                            Viewparams.PreviousVariableItem = Viewparams.Value
                            Viewparams.Value = ParameterView.VariableFilters(j).Statement
                            Exit For
                        End If
                    Next
                End If
                ' An empty value, or a value that is only the two wrapping identifiers, falls back
                ' to DefaultQueryValue when one is set. The default is used as stored, without the
                ' wrapping applied above.
                If Viewparams.Value = "" Or Viewparams.Value = Viewparams.ObjectIdentifier & Viewparams.ObjectIdentifier Then
                    If Viewparams.DefaultQueryValue <> "" Then
                        Viewparams.Value = Viewparams.DefaultQueryValue
                    End If
                End If
                ' This is checked after the default fallback, so a required parameter with a
                ' non-empty default never trips the flag. Here blnRequired is only ever set to
                ' True; clearing it is left to the caller.
                If Viewparams.Required = True Then
                    If Viewparams.Value = "" Or Viewparams.Value = Viewparams.ObjectIdentifier & Viewparams.ObjectIdentifier Then
                        blnRequired = True
                    End If
                End If
                ' Stops at the first matching parameter, so if two parameter names reduce to the
                ' same control name, the later one keeps its old value.
                Exit For
            End If

        Next
    End Sub

    ''' <summary>
    ''' Runs when the user presses Finish. The flag is cleared before collecting because
    ''' ProcessTextEdit only sets it and never clears it.
    ''' </summary>
    Private Sub WizardControl1_FinishClick(sender As Object, e As CancelEventArgs) Handles WizardControl1.FinishClick
        blnRequired = False
        SetJobParameterValues()
        ' The parameters are assigned before the required check. Even when Finish is cancelled,
        ' ASJob already holds the values collected so far, and a later Finish overwrites them.
        ASJob.Parameters = ParameterView.Parameters
        If blnRequired = True Then
            ' Cancelling the event stops the wizard from finishing, so the user can fill in the
            ' missing values and press Finish again.
            e.Cancel = True
            Dim result = XtraMessageBox.Show("Missing Required Parameters", "Missing Parameters")
            Exit Sub
        End If

    End Sub
#Region "Export Locations"
    ''' <summary>
    ''' All six export-location buttons share one folder dialog. Clearing SelectedPath first means a
    ''' cancelled dialog leaves it empty, so the dialog result need not be checked and the job is
    ''' left unchanged.
    ''' </summary>
    Private Sub BtnDetailExportLocation_Click(sender As Object, e As EventArgs) Handles BtnDetailExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim data As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Details.ExportLocation = data
            ' Setting EditValue raises TxtDetailsExportLocation_EditValueChanged, which stores the
            ' same path again and refreshes the Details file preview.
            TxtDetailsExportLocation.EditValue = (data)

        End If
    End Sub

    Private Sub BtnSummaryExportLocation_Click(sender As Object, e As EventArgs) Handles BtnSummaryExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        ' The returned DialogResult is not consulted, because an empty SelectedPath already
        ' signals that nothing was picked.
        Dim result As DialogResult = FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim data As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Summary.ExportLocation = data
            TxtSummaryExportLocation.EditValue = (FBDExportLocation.SelectedPath)

        End If
    End Sub

    Private Sub BtnPivotExportLocation_Click(sender As Object, e As EventArgs) Handles BtnPivotExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        Dim result As DialogResult = FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim data As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Pivot.ExportLocation = data
            TxtPivotExportLocation.EditValue = (FBDExportLocation.SelectedPath)

        End If
    End Sub

    Private Sub BtnChartExportLocation_Click(sender As Object, e As EventArgs) Handles BtnChartExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        Dim result As DialogResult = FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim data As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Chart.ExportLocation = data
            ' Through TxtChartExportLocation_EditValueChanged, this assignment also refreshes
            ' LblChartFilePreview.
            TxtChartExportLocation.EditValue = (FBDExportLocation.SelectedPath)

        End If
    End Sub

    Private Sub BtnGaugeExportLocation_Click(sender As Object, e As EventArgs) Handles BtnGaugeExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        Dim result As DialogResult = FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim data As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Gauge.ExportLocation = data
            TxtGaugeExportLocation.EditValue = (FBDExportLocation.SelectedPath)

        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the finished report; its text editor's change handler refreshes
    ''' LblFinishedReportFilePreview.
    ''' </summary>
    Private Sub BtnFRExportLocation_Click(sender As Object, e As EventArgs) Handles BtnFRExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim data As String = FBDExportLocation.SelectedPath.ToString
            ASJob.FinishedReport.ExportLocation = data
            TxtFinishedReportExportLocation.EditValue = (FBDExportLocation.SelectedPath)

        End If
    End Sub

    ''' <summary>
    ''' All six date-format buttons open the format-string editor with an empty starting format, so
    ''' the dialog does not show the format currently stored on the job.
    ''' </summary>
    Private Sub BtnDetailsDateFormat_Click(sender As Object, e As EventArgs) Handles BtnDetailsDateFormat.Click
        ' EditValue is used only when the dialog is closed with OK.
        Using frm As New XRFormatStringEditorForm("", Nothing, Nothing)
            If frm.ShowDialog() = DialogResult.OK Then
                ' EditValue is stripped of the "Appearance.DateTimeGregorianFormat = " prefix,
                ' every double quote and every closing parenthesis. For example,
                ' Appearance.DateTimeGregorianFormat = "dd/MM/yyyy") reduces to dd/MM/yyyy; a
                ' literal ) inside the format is removed as well.
                ASJob.Details.DateFormat = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
                ' Assigning the editor also fires its EditValueChanged handler, which stores the
                ' same format again and rebuilds the Details preview.
                TxtDetailsDateFormat.EditValue = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
            End If
        End Using

    End Sub

    Private Sub BtnSummaryDateFormat_Click(sender As Object, e As EventArgs) Handles BtnSummaryDateFormat.Click
        Using frm As New XRFormatStringEditorForm("", Nothing, Nothing)
            If frm.ShowDialog() = DialogResult.OK Then
                ' Same stripping as the Details date format; only the target section and editor
                ' differ.
                ASJob.Summary.DateFormat = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
                TxtSummaryDateFormat.EditValue = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
            End If
        End Using

    End Sub

    Private Sub BtnPivotDateFormat_Click(sender As Object, e As EventArgs) Handles BtnPivotDateFormat.Click
        Using frm As New XRFormatStringEditorForm("", Nothing, Nothing)
            If frm.ShowDialog() = DialogResult.OK Then
                ASJob.Pivot.DateFormat = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
                TxtPivotDateFormat.EditValue = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
            End If
        End Using

    End Sub

    Private Sub BtnChartDateFormat_Click(sender As Object, e As EventArgs) Handles BtnChartDateFormat.Click
        Using frm As New XRFormatStringEditorForm("", Nothing, Nothing)
            If frm.ShowDialog() = DialogResult.OK Then
                ASJob.Chart.DateFormat = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
                TxtChartDateFormat.EditValue = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
            End If
        End Using

    End Sub

    Private Sub BtnGaugeDateFormat_Click(sender As Object, e As EventArgs) Handles BtnGaugeDateFormat.Click
        Using frm As New XRFormatStringEditorForm("", Nothing, Nothing)
            If frm.ShowDialog() = DialogResult.OK Then
                ASJob.Gauge.DateFormat = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
                TxtGaugeDateFormat.EditValue = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
            End If
        End Using

    End Sub

    Private Sub BtnFRDateFormat_Click(sender As Object, e As EventArgs) Handles BtnFRDateFormat.Click
        Using frm As New XRFormatStringEditorForm("", Nothing, Nothing)
            If frm.ShowDialog() = DialogResult.OK Then
                ASJob.FinishedReport.DateFormat = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
                TxtFinishedReportDateFormat.EditValue = frm.EditValue.Replace("Appearance.DateTimeGregorianFormat = ", "").Replace("""", "").Replace(")", "")
            End If
        End Using

    End Sub
#End Region
#Region "File Preview"
    ''' <summary>
    ''' Every EditValueChanged handler in this region has one shape. It ignores DBNull, copies the
    ''' editor value into the matching ASJob section through an implicit conversion from Object, and
    ''' then rebuilds that section's preview label from all of its current settings.
    ''' </summary>
    Private Sub TxtChartDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartDateFormat.EditValueChanged
        ' A cleared editor can report DBNull. Returning here keeps the last stored value and the
        ' current preview instead of writing DBNull into the job.
        If IsDBNull(TxtChartDateFormat.EditValue) Then
            Exit Sub
        End If
        ASJob.Chart.DateFormat = TxtChartDateFormat.EditValue
        ' CreateFileName receives the section's file name, folder, before/after date flags, format
        ' and date value, with an empty string in the sixth position. The preview therefore
        ' reflects edits made in any of this section's three editors.
        LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
    End Sub

    ''' <summary>
    ''' Fires both when the user types a path and when BtnChartExportLocation_Click assigns
    ''' EditValue.
    ''' </summary>
    Private Sub TxtChartExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartExportLocation.EditValueChanged
        If IsDBNull(TxtChartExportLocation.EditValue) Then
            Exit Sub
        End If
        ASJob.Chart.ExportLocation = TxtChartExportLocation.EditValue
        LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
    End Sub

    Private Sub TxtChartFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartFileName.EditValueChanged
        If IsDBNull(TxtChartFileName.EditValue) Then
            Exit Sub
        End If
        ASJob.Chart.FileName = TxtChartFileName.EditValue
        LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
    End Sub

    ''' <summary>
    ''' Also fires when BtnDetailsDateFormat_Click assigns the stripped format, so a picked format
    ''' is stored and previewed in one pass.
    ''' </summary>
    Private Sub TxtDetailsDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsDateFormat.EditValueChanged
        If IsDBNull(TxtDetailsDateFormat.EditValue) Then
            Exit Sub
        End If
        ASJob.Details.DateFormat = TxtDetailsDateFormat.EditValue
        LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
    End Sub

    Private Sub TxtDetailsExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsExportLocation.EditValueChanged
        If IsDBNull(TxtDetailsExportLocation.EditValue) Then
            Exit Sub
        End If
        ASJob.Details.ExportLocation = TxtDetailsExportLocation.EditValue
        LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
    End Sub

    Private Sub TxtDetailsFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsFileName.EditValueChanged
        If IsDBNull(TxtDetailsFileName.EditValue) Then
            Exit Sub
        End If
        ASJob.Details.FileName = TxtDetailsFileName.EditValue
        LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
    End Sub

    ''' <summary>
    ''' The FinishedReport handlers mirror the Chart and Details ones, writing to
    ''' ASJob.FinishedReport and LblFinishedReportFilePreview.
    ''' </summary>
    Private Sub TxtFinishedReportDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportDateFormat.EditValueChanged
        If IsDBNull(TxtFinishedReportDateFormat.EditValue) Then
            Exit Sub
        End If
        ASJob.FinishedReport.DateFormat = TxtFinishedReportDateFormat.EditValue
        LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
    End Sub

    Private Sub TxtFinishedReportExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportExportLocation.EditValueChanged
        If IsDBNull(TxtFinishedReportExportLocation.EditValue) Then
            Exit Sub
        End If
        ASJob.FinishedReport.ExportLocation = TxtFinishedReportExportLocation.EditValue
        LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)

    End Sub

    Private Sub TxtFinishedReportFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportFileName.EditValueChanged
        If IsDBNull(TxtFinishedReportFileName.EditValue) Then
            Exit Sub
        End If
        ASJob.FinishedReport.FileName = TxtFinishedReportFileName.EditValue
        LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)

    End Sub

    ''' <summary>
    ''' The Gauge handlers follow the same pattern against ASJob.Gauge and LblGaugeFilePreview.
    ''' </summary>
    Private Sub TxtGaugeDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtGaugeDateFormat.EditValueChanged
        If IsDBNull(TxtGaugeDateFormat.EditValue) Then
            Exit Sub
        End If
        ASJob.Gauge.DateFormat = TxtGaugeDateFormat.EditValue
        LblGaugeFilePreview.Text = ASJob.CreateFileName(ASJob.Gauge.FileName, ASJob.Gauge.ExportLocation, ASJob.Gauge.AddDateBefore, ASJob.Gauge.AddDateAfter, ASJob.Gauge.DateFormat, "", ASJob.Gauge.DateValue)

    End Sub

    Private Sub TxtGaugeExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtGaugeExportLocation.EditValueChanged
        If IsDBNull(TxtGaugeExportLocation.EditValue) Then
            Exit Sub
        End If
        ASJob.Gauge.ExportLocation = TxtGaugeExportLocation.EditValue
        LblGaugeFilePreview.Text = ASJob.CreateFileName(ASJob.Gauge.FileName, ASJob.Gauge.ExportLocation, ASJob.Gauge.AddDateBefore, ASJob.Gauge.AddDateAfter, ASJob.Gauge.DateFormat, "", ASJob.Gauge.DateValue)

    End Sub

    ''' <summary>
    ''' Keeps ASJob.Gauge.FileName in step with the editor, so the job and the preview both see the
    ''' name exactly as typed, with no trimming or validation.
    ''' </summary>
    Private Sub TxtGaugeFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtGaugeFileName.EditValueChanged
        If IsDBNull(TxtGaugeFileName.EditValue) Then
            Exit Sub
        End If
        ASJob.Gauge.FileName = TxtGaugeFileName.EditValue
        LblGaugeFilePreview.Text = ASJob.CreateFileName(ASJob.Gauge.FileName, ASJob.Gauge.ExportLocation, ASJob.Gauge.AddDateBefore, ASJob.Gauge.AddDateAfter, ASJob.Gauge.DateFormat, "", ASJob.Gauge.DateValue)

    End Sub

#End Region

End Class
End Namespace
