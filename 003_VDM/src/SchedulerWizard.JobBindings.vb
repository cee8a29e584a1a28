' Binds the scheduler wizard's controls to the job object ASJob and loads the report parameters
' that drive its prompt pages. Prep adds one data binding per field, ties each export page's
' visibility to its section checkbox, refills the combined-export order list, and points each
' property grid at a format's Options object, so wizard edits land in ASJob. Later steps depend on
' ASJob and its sections being set first. GetWizardPage finds prompt pages by name, and the
' overlay helpers come as a show/close pair. Option Compare Text makes every `=` string comparison
' here case-insensitive, including order entries, parameter names and page names.
Option Compare Text

Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid

Partial Public Class SchedulerWizard
    ''' <summary>
    ''' Sets up all the wizard's bindings from the current ASJob. A control property can hold only
    ''' one binding, so calling this a second time on the same controls would throw.
    ''' </summary>
    Private Sub Prep()
        ' These profile objects are created only to supply the lists of known profile names
        ' through GetStandardValues.
        Dim pEm As New GlobalVars.EmailProfiles()
        Dim pCon As New GlobalVars.ConProfiles()

        TxtJobName.DataBindings.Add("Text", ASJob, "JobName")
        ChkNoDataNoExport.DataBindings.Add("Checked", ASJob, "NoDataNoExport")
        ChkSeparateSession.DataBindings.Add("Checked", ASJob, "SeparateSession")

        ' Adding the items only fills the drop-down list; the binding that follows is what writes
        ' the chosen text back to ASJob.ConnectionProfileName.
        CmbConnection.Properties.Items.AddRange(pCon.GetStandardValues)
        CmbConnection.DataBindings.Add("Text", ASJob, "ConnectionProfileName")
        CmbEmailDeliveryProfile.DataBindings.Add("Text", ASJob, "EmailAttachmentsProfile")
        CmbEmailDeliveryProfile.Properties.Items.AddRange(pEm.GetStandardValues)
        ChkEnableEmailDelivery.DataBindings.Add("Checked", ASJob, "EmailAttachments")
        ChkAIAnalysis.DataBindings.Add("Checked", ASJob, "AIAnalysis")
        ChkIncludeInJobEmail.DataBindings.Add("Checked", ASJob, "IncludeInJobEmail")
        ChkFailureAlert.DataBindings.Add("Checked", ASJob, "EmailOnFailure")
        ChkSuccessAlert.DataBindings.Add("Checked", ASJob, "EmailOnSuccess")
        CmbFailureAlertProfile.DataBindings.Add("Text", ASJob, "FailureEmailProfile")
        CmbSuccessAlertProfile.DataBindings.Add("Text", ASJob, "SuccessEmailProfile")
        ' Each combo box gets its own AddRange call, so each has its own copy of the email profile
        ' names in its list.
        CmbFailureAlertProfile.Properties.Items.AddRange(pEm.GetStandardValues)
        CmbSuccessAlertProfile.Properties.Items.AddRange(pEm.GetStandardValues)

        ChkAttachFile.DataBindings.Add("Checked", ASJob, "AttachFile")
        ChkEmbedFinishedReport.DataBindings.Add("Checked", ASJob, "EmbedFR")
        TxtSubject.DataBindings.Add("Text", ASJob, "MailSubject")
        TxtBody.DataBindings.Add("Text", ASJob, "MailBody")
        TxtMailTo.DataBindings.Add("Text", ASJob, "EmailTo")
        TxtCC.DataBindings.Add("Text", ASJob, "EmailCC")
        ChkEnableCommandPostProcessing.DataBindings.Add("Checked", ASJob, "EnableCommandPostProcess")
        TxtCommandText.DataBindings.Add("Text", ASJob, "CommandText")
        ChkEnablePowerShellPostProcess.DataBindings.Add("Checked", ASJob, "EnablePowerShellPostProcess")
        TxtPowerShellText.DataBindings.Add("Text", ASJob, "PowerShellText")

        ' These bind to the nested section objects rather than to ASJob itself, so the section
        ' objects must already exist or the binding fails.
        ChkExportDetails.DataBindings.Add("Checked", ASJob.Details, "Enabled")
        ChkExportSummary.DataBindings.Add("Checked", ASJob.Summary, "Enabled")
        ChkExportChart.DataBindings.Add("Checked", ASJob.Chart, "Enabled")
        ChkExportPivot.DataBindings.Add("Checked", ASJob.Pivot, "Enabled")
        ChkExportFinishedReport.DataBindings.Add("Checked", ASJob.FinishedReport, "Enabled")
        ChkCombinedExport.DataBindings.Add("Checked", ASJob.CombinedExport, "Enabled")
        ' These are control-to-control bindings: a page's Visible follows its checkbox's Checked
        ' value, so clearing an export checkbox hides that page in the wizard.
        WizardPageCombinedExport.DataBindings.Add("Visible", ChkCombinedExport, "Checked")
        WizardPageDetails.DataBindings.Add("Visible", ChkExportDetails, "Checked")
        WizardPageSummary.DataBindings.Add("Visible", ChkExportSummary, "Checked")
        WizardPageChart.DataBindings.Add("Visible", ChkExportChart, "Checked")
        WizardPagePivot.DataBindings.Add("Visible", ChkExportPivot, "Checked")
        WizardPageFinishedReport.DataBindings.Add("Visible", ChkExportFinishedReport, "Checked")
        ' The embed option can only be changed while the finished report export is checked.
        ChkEmbedFinishedReport.DataBindings.Add("Enabled", ChkExportFinishedReport, "Checked")

        ChkInsights.DataBindings.Add("Checked", ASJob, "Insights")
        ChkExportDataStorage.DataBindings.Add("Checked", ASJob, "DataStorage")

        ' The combined export settings bind through EditValue, the editor's value, rather than the
        ' Text property.
        TxtCombinedFileName.DataBindings.Add("EditValue", ASJob.CombinedExport, "FileName")
        TxtCombinedExportLocation.DataBindings.Add("EditValue", ASJob.CombinedExport, "ExportLocation")
        TxtCombinedDateFormat.DataBindings.Add("EditValue", ASJob.CombinedExport, "DateFormat")
        ChkCombinedAddDateAfter.DataBindings.Add("Checked", ASJob.CombinedExport, "AddDateAfter")
        ChkCombinedAddDateBefore.DataBindings.Add("Checked", ASJob.CombinedExport, "AddDateBefore")

        ' The list is rebuilt only when the saved order has exactly four entries; with any other
        ' count, the items already in LstControls are kept as they are.
        If ASJob.CombinedExport.Order.Count = 4 Then
            LstControls.Items.Clear()
            ' The order is taken from Order and the check state from the matching flag. For
            ' example, Order {"Summary","Details","Chart","Pivot"} with only Summary true gives
            ' Summary checked, then Details, Chart and Pivot unchecked. An entry that matches none
            ' of the four names is skipped, so the list can end up shorter than four.
            For i As Integer = 0 To ASJob.CombinedExport.Order.Count - 1
                Dim oItem As String = ASJob.CombinedExport.Order(i)
                If oItem = "Details" Then
                    If ASJob.CombinedExport.Details = True Then
                        LstControls.Items.Add("Details", True)
                    Else
                        LstControls.Items.Add("Details", False)
                    End If
                ElseIf oItem = "Summary" Then
                    If ASJob.CombinedExport.Summary = True Then
                        LstControls.Items.Add("Summary", True)
                    Else
                        LstControls.Items.Add("Summary", False)
                    End If
                ElseIf oItem = "Pivot" Then
                    If ASJob.CombinedExport.Pivot = True Then
                        LstControls.Items.Add("Pivot", True)
                    Else
                        LstControls.Items.Add("Pivot", False)
                    End If
                ElseIf oItem = "Chart" Then
                    If ASJob.CombinedExport.Chart = True Then
                        LstControls.Items.Add("Chart", True)
                    Else
                        LstControls.Items.Add("Chart", False)
                    End If
                End If
            Next
        End If

        'Details
        PropertyGridDetailsCSV.SelectedObject = ASJob.Details.CSV.Options
        ' A property grid edits the object it is given directly, so changes made in these grids go
        ' straight into the job's per-format Options objects.
        PropertyGridDetailsDOCX.SelectedObject = ASJob.Details.DOCX.Options
        PropertyGridDetailsHTML.SelectedObject = ASJob.Details.HTML.Options
        PropertyGridDetailsMHT.SelectedObject = ASJob.Details.MHT.Options
        PropertyGridDetailsPDF.SelectedObject = ASJob.Details.PDF.Options
        PropertyGridDetailsRTF.SelectedObject = ASJob.Details.RTF.Options
        PropertyGridDetailsText.SelectedObject = ASJob.Details.Text.Options
        PropertyGridDetailsXLS.SelectedObject = ASJob.Details.XLS.Options
        PropertyGridDetailsXLSX.SelectedObject = ASJob.Details.XLSX.Options
        PropertyGridDetailsImage.SelectedObject = ASJob.Details.Image.Options

        ' The Details fields bind through EditValue, while the other sections bind file name,
        ' location and date format through Text. DateValue binds through EditValue in every
        ' section.
        TxtDetailsFileName.DataBindings.Add("EditValue", ASJob.Details, "FileName")
        TxtDetailsExportLocation.DataBindings.Add("EditValue", ASJob.Details, "ExportLocation")
        TxtDetailsDateValue.DataBindings.Add("EditValue", ASJob.Details, "DateValue")
        TxtDetailsDateFormat.DataBindings.Add("EditValue", ASJob.Details, "DateFormat")
        ChkDetailsAddDateAfter.DataBindings.Add("Checked", ASJob.Details, "AddDateAfter")
        ChkDetailsAddDateBefore.DataBindings.Add("Checked", ASJob.Details, "AddDateBefore")

        ' Each format checkbox turns that one output format of the Details section on or off,
        ' independently of the section's own Enabled flag.
        ChkDetailsPDF.DataBindings.Add("Checked", ASJob.Details.PDF, "Enabled")
        ChkDetailsCSV.DataBindings.Add("Checked", ASJob.Details.CSV, "Enabled")
        ChkDetailsDOCX.DataBindings.Add("Checked", ASJob.Details.DOCX, "Enabled")
        ChkDetailsHTML.DataBindings.Add("Checked", ASJob.Details.HTML, "Enabled")
        ChkDetailsMHT.DataBindings.Add("Checked", ASJob.Details.MHT, "Enabled")
        ChkDetailsRTF.DataBindings.Add("Checked", ASJob.Details.RTF, "Enabled")
        ChkDetailsText.DataBindings.Add("Checked", ASJob.Details.Text, "Enabled")
        ChkDetailsXLS.DataBindings.Add("Checked", ASJob.Details.XLS, "Enabled")
        ChkDetailsXLSX.DataBindings.Add("Checked", ASJob.Details.XLSX, "Enabled")
        ChkDetailsImage.DataBindings.Add("Checked", ASJob.Details.Image, "Enabled")

        'Summary
        PropertyGridSummaryCSV.SelectedObject = ASJob.Summary.CSV.Options
        ' The Summary section repeats the Details pattern: grids for the format options, then file
        ' name and date fields, then format switches.
        PropertyGridSummaryDOCX.SelectedObject = ASJob.Summary.DOCX.Options
        PropertyGridSummaryHTML.SelectedObject = ASJob.Summary.HTML.Options
        PropertyGridSummaryMHT.SelectedObject = ASJob.Summary.MHT.Options
        PropertyGridSummaryPDF.SelectedObject = ASJob.Summary.PDF.Options
        PropertyGridSummaryRTF.SelectedObject = ASJob.Summary.RTF.Options
        PropertyGridSummaryText.SelectedObject = ASJob.Summary.Text.Options
        PropertyGridSummaryXLS.SelectedObject = ASJob.Summary.XLS.Options
        PropertyGridSummaryXLSX.SelectedObject = ASJob.Summary.XLSX.Options
        PropertyGridSummaryImage.SelectedObject = ASJob.Summary.Image.Options

        TxtSummaryFileName.DataBindings.Add("Text", ASJob.Summary, "FileName")
        TxtSummaryExportLocation.DataBindings.Add("Text", ASJob.Summary, "ExportLocation")
        TxtSummaryDateValue.DataBindings.Add("EditValue", ASJob.Summary, "DateValue")
        TxtSummaryDateFormat.DataBindings.Add("Text", ASJob.Summary, "DateFormat")
        ChkSummaryAddDateAfter.DataBindings.Add("Checked", ASJob.Summary, "AddDateAfter")
        ChkSummaryAddDateBefore.DataBindings.Add("Checked", ASJob.Summary, "AddDateBefore")

        ' These are the per-format switches for the Summary export.
        ChkSummaryPDF.DataBindings.Add("Checked", ASJob.Summary.PDF, "Enabled")
        ChkSummaryCSV.DataBindings.Add("Checked", ASJob.Summary.CSV, "Enabled")
        ChkSummaryDOCX.DataBindings.Add("Checked", ASJob.Summary.DOCX, "Enabled")
        ChkSummaryHTML.DataBindings.Add("Checked", ASJob.Summary.HTML, "Enabled")
        ChkSummaryMHT.DataBindings.Add("Checked", ASJob.Summary.MHT, "Enabled")
        ChkSummaryRTF.DataBindings.Add("Checked", ASJob.Summary.RTF, "Enabled")
        ChkSummaryText.DataBindings.Add("Checked", ASJob.Summary.Text, "Enabled")
        ChkSummaryXLS.DataBindings.Add("Checked", ASJob.Summary.XLS, "Enabled")
        ChkSummaryXLSX.DataBindings.Add("Checked", ASJob.Summary.XLSX, "Enabled")
        ChkSummaryImage.DataBindings.Add("Checked", ASJob.Summary.Image, "Enabled")

        'Pivot
        PropertyGridPivotCSV.SelectedObject = ASJob.Pivot.CSV.Options
        ' The Pivot section follows the same layout as Details and Summary.
        PropertyGridPivotDOCX.SelectedObject = ASJob.Pivot.DOCX.Options
        PropertyGridPivotHTML.SelectedObject = ASJob.Pivot.HTML.Options
        PropertyGridPivotMHT.SelectedObject = ASJob.Pivot.MHT.Options
        PropertyGridPivotPDF.SelectedObject = ASJob.Pivot.PDF.Options
        PropertyGridPivotRTF.SelectedObject = ASJob.Pivot.RTF.Options
        PropertyGridPivotText.SelectedObject = ASJob.Pivot.Text.Options
        PropertyGridPivotXLS.SelectedObject = ASJob.Pivot.XLS.Options
        PropertyGridPivotXLSX.SelectedObject = ASJob.Pivot.XLSX.Options
        PropertyGridPivotImage.SelectedObject = ASJob.Pivot.Image.Options

        TxtPivotFileName.DataBindings.Add("Text", ASJob.Pivot, "FileName")
        TxtPivotExportLocation.DataBindings.Add("Text", ASJob.Pivot, "ExportLocation")
        TxtPivotDateValue.DataBindings.Add("EditValue", ASJob.Pivot, "DateValue")
        TxtPivotDateFormat.DataBindings.Add("Text", ASJob.Pivot, "DateFormat")
        ChkPivotAddDateAfter.DataBindings.Add("Checked", ASJob.Pivot, "AddDateAfter")
        ChkPivotAddDateBefore.DataBindings.Add("Checked", ASJob.Pivot, "AddDateBefore")

        ' These are the per-format switches for the Pivot export.
        ChkPivotPDF.DataBindings.Add("Checked", ASJob.Pivot.PDF, "Enabled")
        ChkPivotCSV.DataBindings.Add("Checked", ASJob.Pivot.CSV, "Enabled")
        ChkPivotDOCX.DataBindings.Add("Checked", ASJob.Pivot.DOCX, "Enabled")
        ChkPivotHTML.DataBindings.Add("Checked", ASJob.Pivot.HTML, "Enabled")
        ChkPivotMHT.DataBindings.Add("Checked", ASJob.Pivot.MHT, "Enabled")
        ChkPivotRTF.DataBindings.Add("Checked", ASJob.Pivot.RTF, "Enabled")
        ChkPivotText.DataBindings.Add("Checked", ASJob.Pivot.Text, "Enabled")
        ChkPivotXLS.DataBindings.Add("Checked", ASJob.Pivot.XLS, "Enabled")
        ChkPivotXLSX.DataBindings.Add("Checked", ASJob.Pivot.XLSX, "Enabled")
        ChkPivotImage.DataBindings.Add("Checked", ASJob.Pivot.Image, "Enabled")

        'Chart
        PropertyGridChartCSV.SelectedObject = ASJob.Chart.CSV.Options
        ' The Chart section follows the same layout as the other sections.
        PropertyGridChartDOCX.SelectedObject = ASJob.Chart.DOCX.Options
        PropertyGridChartHTML.SelectedObject = ASJob.Chart.HTML.Options
        PropertyGridChartMHT.SelectedObject = ASJob.Chart.MHT.Options
        PropertyGridChartPDF.SelectedObject = ASJob.Chart.PDF.Options
        PropertyGridChartRTF.SelectedObject = ASJob.Chart.RTF.Options
        PropertyGridChartText.SelectedObject = ASJob.Chart.Text.Options
        PropertyGridChartXLS.SelectedObject = ASJob.Chart.XLS.Options
        PropertyGridChartXLSX.SelectedObject = ASJob.Chart.XLSX.Options
        PropertyGridChartImage.SelectedObject = ASJob.Chart.Image.Options

        TxtChartFileName.DataBindings.Add("Text", ASJob.Chart, "FileName")
        TxtChartExportLocation.DataBindings.Add("Text", ASJob.Chart, "ExportLocation")
        TxtChartDateValue.DataBindings.Add("EditValue", ASJob.Chart, "DateValue")
        TxtChartDateFormat.DataBindings.Add("Text", ASJob.Chart, "DateFormat")
        ChkChartAddDateAfter.DataBindings.Add("Checked", ASJob.Chart, "AddDateAfter")
        ChkChartAddDateBefore.DataBindings.Add("Checked", ASJob.Chart, "AddDateBefore")

        ' These are the per-format switches for the Chart export.
        ChkChartPDF.DataBindings.Add("Checked", ASJob.Chart.PDF, "Enabled")
        ChkChartCSV.DataBindings.Add("Checked", ASJob.Chart.CSV, "Enabled")
        ChkChartDOCX.DataBindings.Add("Checked", ASJob.Chart.DOCX, "Enabled")
        ChkChartHTML.DataBindings.Add("Checked", ASJob.Chart.HTML, "Enabled")
        ChkChartMHT.DataBindings.Add("Checked", ASJob.Chart.MHT, "Enabled")
        ChkChartRTF.DataBindings.Add("Checked", ASJob.Chart.RTF, "Enabled")
        ChkChartText.DataBindings.Add("Checked", ASJob.Chart.Text, "Enabled")
        ChkChartXLS.DataBindings.Add("Checked", ASJob.Chart.XLS, "Enabled")
        ChkChartXLSX.DataBindings.Add("Checked", ASJob.Chart.XLSX, "Enabled")
        ChkChartImage.DataBindings.Add("Checked", ASJob.Chart.Image, "Enabled")

        'Finished Report
        PropertyGridFinishedReportCSV.SelectedObject = ASJob.FinishedReport.CSV.Options
        ' The Finished Report section follows the same layout. Its page is shown or hidden by
        ' ChkExportFinishedReport through the binding above.
        PropertyGridFinishedReportDOCX.SelectedObject = ASJob.FinishedReport.DOCX.Options
        PropertyGridFinishedReportHTML.SelectedObject = ASJob.FinishedReport.HTML.Options
        PropertyGridFinishedReportMHT.SelectedObject = ASJob.FinishedReport.MHT.Options
        PropertyGridFinishedReportPDF.SelectedObject = ASJob.FinishedReport.PDF.Options
        PropertyGridFinishedReportRTF.SelectedObject = ASJob.FinishedReport.RTF.Options
        PropertyGridFinishedReportText.SelectedObject = ASJob.FinishedReport.Text.Options
        PropertyGridFinishedReportXLS.SelectedObject = ASJob.FinishedReport.XLS.Options
        PropertyGridFinishedReportXLSX.SelectedObject = ASJob.FinishedReport.XLSX.Options
        PropertyGridFinishedReportImage.SelectedObject = ASJob.FinishedReport.Image.Options

        TxtFinishedReportFileName.DataBindings.Add("Text", ASJob.FinishedReport, "FileName")
        TxtFinishedReportExportLocation.DataBindings.Add("Text", ASJob.FinishedReport, "ExportLocation")
        TxtFinishedReportDateValue.DataBindings.Add("EditValue", ASJob.FinishedReport, "DateValue")
        TxtFinishedReportDateFormat.DataBindings.Add("Text", ASJob.FinishedReport, "DateFormat")
        ChkFinishedReportAddDateAfter.DataBindings.Add("Checked", ASJob.FinishedReport, "AddDateAfter")
        ChkFinishedReportAddDateBefore.DataBindings.Add("Checked", ASJob.FinishedReport, "AddDateBefore")

        ' These are the per-format switches for the Finished Report export.
        ChkFinishedReportPDF.DataBindings.Add("Checked", ASJob.FinishedReport.PDF, "Enabled")
        ChkFinishedReportCSV.DataBindings.Add("Checked", ASJob.FinishedReport.CSV, "Enabled")
        ChkFinishedReportDOCX.DataBindings.Add("Checked", ASJob.FinishedReport.DOCX, "Enabled")
        ChkFinishedReportHTML.DataBindings.Add("Checked", ASJob.FinishedReport.HTML, "Enabled")
        ChkFinishedReportMHT.DataBindings.Add("Checked", ASJob.FinishedReport.MHT, "Enabled")
        ChkFinishedReportRTF.DataBindings.Add("Checked", ASJob.FinishedReport.RTF, "Enabled")
        ChkFinishedReportText.DataBindings.Add("Checked", ASJob.FinishedReport.Text, "Enabled")
        ChkFinishedReportXLS.DataBindings.Add("Checked", ASJob.FinishedReport.XLS, "Enabled")
        ChkFinishedReportXLSX.DataBindings.Add("Checked", ASJob.FinishedReport.XLSX, "Enabled")
        ChkFinishedReportImage.DataBindings.Add("Checked", ASJob.FinishedReport.Image, "Enabled")

        ' The report and its parameter pages are built only while ParametersCreated is False.
        If ParametersCreated = False Then
            Report = CustomView.LoadView(ASJob.View, False, True, Nothing)
            ' Saved values are copied onto report parameters by matching names. A saved parameter
            ' with no match is ignored, and a report parameter with no saved value keeps the value
            ' it was loaded with. Each saved parameter scans the whole report list, so a
            ' duplicated report parameter name receives the value on every match.
            For Each P As ViewParameter In ASJob.Parameters
                For i As Integer = 0 To Report.Parameters.Count - 1
                    If P.Name = Report.Parameters.Item(i).Name Then
                        Report.Parameters.Item(i).Value = P.Value
                    End If
                Next
            Next
            ' Prompt pages are built only when the loaded report actually has parameters.
            If Report.Parameters.Count > 0 Then
                CreateWizardPages()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks for an existing prompt page by name, for example PromptPage 3 looks for "Page3". Pages
    ''' that are not WizardPage instances are skipped.
    ''' </summary>
    Private Function GetWizardPage(PromptPage As Integer) As DevExpress.XtraWizard.WizardPage
        Dim WPage As DevExpress.XtraWizard.WizardPage
        Dim iPage As Integer

        For iPage = 0 To Me.WizardControl1.Pages.Count - 1
            If TypeOf Me.WizardControl1.Pages(iPage) Is DevExpress.XtraWizard.WizardPage Then
                WPage = Me.WizardControl1.Pages(iPage)
                If WPage.Name = "Page" & PromptPage Then
                    Return WPage
                End If
            End If
        Next

        ' When no page matches, the result is a new page that has not been added to WizardControl1
        ' and has no name set, so the caller must add it to the control itself.
        WPage = New DevExpress.XtraWizard.WizardPage()
        Return WPage

    End Function

    ''' <summary>
    ''' Shows an overlay over this form and returns its handle. The caller keeps the handle and
    ''' passes it to CloseProgressPanel to remove the overlay.
    ''' </summary>
    Private Function ShowProgressPanel() As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
        Return DevExpress.XtraSplashScreen.SplashScreenManager.ShowOverlayForm(Me)
    End Function
    Private Sub CloseProgressPanel(ByVal handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle)
        ' A handle of Nothing is skipped, so this can be called even when no overlay was shown.
        If Not handle Is Nothing Then
            DevExpress.XtraSplashScreen.SplashScreenManager.CloseOverlayForm(handle)
        End If
    End Sub

End Class
