' Binds the bulk scheduler wizard's editors to the job object ASJob and, once per form, builds
' prompt controls for the parameters of the job's view. Prep binds each editor to a property of
' ASJob or of one of its export sections (Details, Summary, Chart, Pivot, Gauge, FinishedReport,
' CombinedExport), fills the editors' drop-down lists, and hands each format's Options object to a
' property grid. It then rebuilds the combined-export order list, loads the view's report, copies
' saved parameter values onto it and places controls for first-page parameters on the page that
' GetWizardPage finds by name. Option Compare Text makes every string equality below
' case-insensitive, including parameter names, order entries and page names. Prep needs ASJob
' assigned before it runs, and it can run only once, because WinForms throws when DataBindings.Add
' binds the same control property a second time.
Option Compare Text

Imports DevExpress.AIIntegration
Imports DevExpress.Data
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraCharts
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports System.Xml.Serialization
Imports System.Text.Json
Imports DevExpress.XtraReports.Serialization
Imports DevExpress.XtraPrinting


Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm


    ''' <summary>
    ''' Returns nothing; all of its results are side effects on this form's controls and on the
    ''' form-level Report field. Each binding uses the WinForms default update mode, so an edited
    ''' value is written to ASJob when the editor validates, not on every keystroke.
    ''' </summary>
    Private Sub Prep()
        ' Used only for GetStandardValues, which is called separately for each of the three email
        ' profile combos, so each combo gets its own copy of the list.
        Dim EmailProfiles As New GlobalVars.EmailProfiles
        Dim ConProfiles As New GlobalVars.ConProfiles

        'Section JOB
        TxtJobName.DataBindings.Add("Text", ASJob, "JobName")
        ' The same ReturnColumns list is appended to every file name, location, subject and
        ' address editor, so they all offer the same choices. AddRange appends without clearing,
        ' which is a second reason this method cannot be called twice on the same form.
        TxtJobName.Properties.Items.AddRange(ReturnColumns)
        ChkNoDataNoExport.DataBindings.Add("Checked", ASJob, "NoDataNoExport")
        ChkSeparateSession.DataBindings.Add("Checked", ASJob, "SeparateSession")
        CmbConnection.Properties.Items.AddRange(ReturnColumns)
        CmbConnection.DataBindings.Add("Text", ASJob, "ConnectionProfileName")
        ' The combo's Text is bound to the profile name, so the saved name is shown and written
        ' back as plain text whether or not it appears among the added items.
        CmbEmailDeliveryProfile.DataBindings.Add("Text", ASJob, "EmailAttachmentsProfile")
        CmbEmailDeliveryProfile.Properties.Items.AddRange(EmailProfiles.GetStandardValues)
        ChkEnableEmailDelivery.DataBindings.Add("Checked", ASJob, "EmailAttachments")
        ChkFailureAlert.DataBindings.Add("Checked", ASJob, "EmailOnFailure")
        ChkSuccessAlert.DataBindings.Add("Checked", ASJob, "EmailOnSuccess")
        CmbFailureAlertProfile.DataBindings.Add("Text", ASJob, "FailureEmailProfile")
        CmbSuccessAlertProfile.DataBindings.Add("Text", ASJob, "SuccessEmailProfile")
        CmbFailureAlertProfile.Properties.Items.AddRange(EmailProfiles.GetStandardValues)
        CmbSuccessAlertProfile.Properties.Items.AddRange(EmailProfiles.GetStandardValues)

        'Section Email
        TxtSubject.DataBindings.Add("Text", ASJob, "MailSubject")
        TxtSubject.Properties.Items.AddRange(ReturnColumns)
        TxtBody.DataBindings.Add("Text", ASJob, "MailBody")
        TxtMailTo.DataBindings.Add("Text", ASJob, "EmailTo")
        TxtMailTo.Properties.Items.AddRange(ReturnColumns)
        TxtCC.DataBindings.Add("Text", ASJob, "EmailCC")
        TxtCC.Properties.Items.AddRange(ReturnColumns)
        ' The enable checkboxes and their command texts are bound separately, so turning
        ' post-processing off leaves the stored command or script text in ASJob unchanged.
        ChkEnableCommandPostProcessing.DataBindings.Add("Checked", ASJob, "EnableCommandPostProcess")
        TxtCommandText.DataBindings.Add("Text", ASJob, "CommandText")
        ChkEnablePowerShellPostProcess.DataBindings.Add("Checked", ASJob, "EnablePowerShellPostProcess")
        TxtPowerShellText.DataBindings.Add("Text", ASJob, "PowerShellText")

        'section exports
        ChkExportDetails.DataBindings.Add("Checked", ASJob.Details, "Enabled")
        ChkExportSummary.DataBindings.Add("Checked", ASJob.Summary, "Enabled")
        ChkExportChart.DataBindings.Add("Checked", ASJob.Chart, "Enabled")
        ChkExportPivot.DataBindings.Add("Checked", ASJob.Pivot, "Enabled")
        ChkExportGauge.DataBindings.Add("Checked", ASJob.Gauge, "Enabled")
        ChkExportFinishedReport.DataBindings.Add("Checked", ASJob.FinishedReport, "Enabled")
        ChkCombinedExport.DataBindings.Add("Checked", ASJob.CombinedExport, "Enabled")
        ' Control-to-control bindings make each page's Visible follow its checkbox. Because each
        ' checkbox is itself bound to ASJob, a section saved as disabled starts with its page
        ' hidden, and ticking the box shows the page without further code.
        WizardPageCombinedExport.DataBindings.Add("Visible", ChkCombinedExport, "Checked")
        WizardPageDetails.DataBindings.Add("Visible", ChkExportDetails, "Checked")
        WizardPageSummary.DataBindings.Add("Visible", ChkExportSummary, "Checked")
        WizardPageChart.DataBindings.Add("Visible", ChkExportChart, "Checked")
        WizardPagePivot.DataBindings.Add("Visible", ChkExportPivot, "Checked")
        WizardPageGauge.DataBindings.Add("Visible", ChkExportGauge, "Checked")
        WizardPageFinishedReport.DataBindings.Add("Visible", ChkExportFinishedReport, "Checked")
        'section insights
        ChkInsights.DataBindings.Add("Checked", ASJob, "Insights")

        'combined export
        TxtCombinedFileName.DataBindings.Add("EditValue", ASJob.CombinedExport, "FileName")
        TxtCombinedFileName.Properties.Items.AddRange(ReturnColumns)
        TxtCombinedExportLocation.DataBindings.Add("EditValue", ASJob.CombinedExport, "ExportLocation")
        TxtCombinedExportLocation.Properties.Items.AddRange(ReturnColumns)
        TxtCombinedDateFormat.DataBindings.Add("EditValue", ASJob.CombinedExport, "DateFormat")
        ChkCombinedAddDateAfter.DataBindings.Add("Checked", ASJob.CombinedExport, "AddDateAfter")
        ChkCombinedAddDateBefore.DataBindings.Add("Checked", ASJob.CombinedExport, "AddDateBefore")
        ' The list is rebuilt only when the saved order holds exactly four entries. For any other
        ' count, including an empty order, LstControls keeps the items it already has and no
        ' checked state is read from ASJob.
        If ASJob.CombinedExport.Order.Count = 4 Then
            LstControls.Items.Clear()
            ' Entries are matched without regard to case, so "details" counts as Details. An
            ' unrecognised name adds no row, so the list can end with fewer than four items, and a
            ' repeated name adds a repeated row.
            For i As Integer = 0 To ASJob.CombinedExport.Order.Count - 1
                Dim type As String = ASJob.CombinedExport.Order(i)
                If type = "Details" Then
                    ' Each row's checked state comes from the Boolean flag on CombinedExport with
                    ' the same name. For example, the order {"Chart","Details","Pivot","Summary"}
                    ' with only Chart set True gives the rows Chart (checked), Details, Pivot,
                    ' Summary (unchecked), in that order.
                    If ASJob.CombinedExport.Details = True Then
                        LstControls.Items.Add("Details", True)
                    Else
                        LstControls.Items.Add("Details", False)
                    End If
                ElseIf type = "Summary" Then
                    If ASJob.CombinedExport.Summary = True Then
                        LstControls.Items.Add("Summary", True)
                    Else
                        LstControls.Items.Add("Summary", False)
                    End If
                ElseIf type = "Pivot" Then
                    If ASJob.CombinedExport.Pivot = True Then
                        LstControls.Items.Add("Pivot", True)
                    Else
                        LstControls.Items.Add("Pivot", False)
                    End If
                ElseIf type = "Chart" Then
                    If ASJob.CombinedExport.Chart = True Then
                        LstControls.Items.Add("Chart", True)
                    Else
                        LstControls.Items.Add("Chart", False)
                    End If
                End If
            Next

        End If


        'section DETAILS
        PropertyGridDetailsCSV.SelectedObject = ASJob.Details.CSV.Options
        PropertyGridDetailsDOCX.SelectedObject = ASJob.Details.DOCX.Options
        PropertyGridDetailsHTML.SelectedObject = ASJob.Details.HTML.Options
        PropertyGridDetailsMHT.SelectedObject = ASJob.Details.MHT.Options
        PropertyGridDetailsPDF.SelectedObject = ASJob.Details.PDF.Options
        PropertyGridDetailsRTF.SelectedObject = ASJob.Details.RTF.Options
        PropertyGridDetailsText.SelectedObject = ASJob.Details.Text.Options
        PropertyGridDetailsXLS.SelectedObject = ASJob.Details.XLS.Options
        PropertyGridDetailsXLSX.SelectedObject = ASJob.Details.XLSX.Options
        PropertyGridDetailsImage.SelectedObject = ASJob.Details.Image.Options
        ' File name, export location, date format and the before and after date flags are per
        ' section, so each section keeps its own values.
        TxtDetailsFileName.DataBindings.Add("Text", ASJob.Details, "FileName")
        TxtDetailsFileName.Properties.Items.AddRange(ReturnColumns)
        TxtDetailsExportLocation.DataBindings.Add("Text", ASJob.Details, "ExportLocation")
        TxtDetailsExportLocation.Properties.Items.AddRange(ReturnColumns)
        TxtDetailsDateFormat.DataBindings.Add("Text", ASJob.Details, "DateFormat")
        ChkDetailsAddDateAfter.DataBindings.Add("Checked", ASJob.Details, "AddDateAfter")
        ChkDetailsAddDateBefore.DataBindings.Add("Checked", ASJob.Details, "AddDateBefore")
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

        'section SUMMARY
        PropertyGridSummaryCSV.SelectedObject = ASJob.Summary.CSV.Options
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
        TxtSummaryFileName.Properties.Items.AddRange(ReturnColumns)
        TxtSummaryExportLocation.DataBindings.Add("Text", ASJob.Summary, "ExportLocation")
        TxtSummaryExportLocation.Properties.Items.AddRange(ReturnColumns)
        TxtSummaryDateFormat.DataBindings.Add("Text", ASJob.Summary, "DateFormat")
        ChkSummaryAddDateAfter.DataBindings.Add("Checked", ASJob.Summary, "AddDateAfter")
        ChkSummaryAddDateBefore.DataBindings.Add("Checked", ASJob.Summary, "AddDateBefore")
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

        'section PIVOT
        PropertyGridPivotCSV.SelectedObject = ASJob.Pivot.CSV.Options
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
        TxtPivotFileName.Properties.Items.AddRange(ReturnColumns)
        TxtPivotExportLocation.DataBindings.Add("Text", ASJob.Pivot, "ExportLocation")
        TxtPivotExportLocation.Properties.Items.AddRange(ReturnColumns)
        TxtPivotDateFormat.DataBindings.Add("Text", ASJob.Pivot, "DateFormat")
        ChkPivotAddDateAfter.DataBindings.Add("Checked", ASJob.Pivot, "AddDateAfter")
        ChkPivotAddDateBefore.DataBindings.Add("Checked", ASJob.Pivot, "AddDateBefore")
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

        'section CHART
        PropertyGridChartCSV.SelectedObject = ASJob.Chart.CSV.Options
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
        TxtChartFileName.Properties.Items.AddRange(ReturnColumns)
        TxtChartExportLocation.DataBindings.Add("Text", ASJob.Chart, "ExportLocation")
        TxtChartExportLocation.Properties.Items.AddRange(ReturnColumns)
        TxtChartDateFormat.DataBindings.Add("Text", ASJob.Chart, "DateFormat")
        ChkChartAddDateAfter.DataBindings.Add("Checked", ASJob.Chart, "AddDateAfter")
        ChkChartAddDateBefore.DataBindings.Add("Checked", ASJob.Chart, "AddDateBefore")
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

        'section GAUGE
        PropertyGridGaugeCSV.SelectedObject = ASJob.Gauge.CSV.Options
        PropertyGridGaugeDOCX.SelectedObject = ASJob.Gauge.DOCX.Options
        PropertyGridGaugeHTML.SelectedObject = ASJob.Gauge.HTML.Options
        PropertyGridGaugeMHT.SelectedObject = ASJob.Gauge.MHT.Options
        PropertyGridGaugePDF.SelectedObject = ASJob.Gauge.PDF.Options
        PropertyGridGaugeRTF.SelectedObject = ASJob.Gauge.RTF.Options
        PropertyGridGaugeText.SelectedObject = ASJob.Gauge.Text.Options
        PropertyGridGaugeXLS.SelectedObject = ASJob.Gauge.XLS.Options
        PropertyGridGaugeXLSX.SelectedObject = ASJob.Gauge.XLSX.Options
        PropertyGridGaugeImage.SelectedObject = ASJob.Gauge.Image.Options
        TxtGaugeFileName.DataBindings.Add("Text", ASJob.Gauge, "FileName")
        TxtGaugeFileName.Properties.Items.AddRange(ReturnColumns)
        TxtGaugeExportLocation.DataBindings.Add("Text", ASJob.Gauge, "ExportLocation")
        TxtGaugeExportLocation.Properties.Items.AddRange(ReturnColumns)
        TxtGaugeDateFormat.DataBindings.Add("Text", ASJob.Gauge, "DateFormat")
        ChkGaugeAddDateAfter.DataBindings.Add("Checked", ASJob.Gauge, "AddDateAfter")
        ChkGaugeAddDateBefore.DataBindings.Add("Checked", ASJob.Gauge, "AddDateBefore")
        ChkGaugePDF.DataBindings.Add("Checked", ASJob.Gauge.PDF, "Enabled")
        ChkGaugeCSV.DataBindings.Add("Checked", ASJob.Gauge.CSV, "Enabled")
        ChkGaugeDOCX.DataBindings.Add("Checked", ASJob.Gauge.DOCX, "Enabled")
        ChkGaugeHTML.DataBindings.Add("Checked", ASJob.Gauge.HTML, "Enabled")
        ChkGaugeMHT.DataBindings.Add("Checked", ASJob.Gauge.MHT, "Enabled")
        ChkGaugeRTF.DataBindings.Add("Checked", ASJob.Gauge.RTF, "Enabled")
        ChkGaugeText.DataBindings.Add("Checked", ASJob.Gauge.Text, "Enabled")
        ChkGaugeXLS.DataBindings.Add("Checked", ASJob.Gauge.XLS, "Enabled")
        ChkGaugeXLSX.DataBindings.Add("Checked", ASJob.Gauge.XLSX, "Enabled")
        ChkGaugeImage.DataBindings.Add("Checked", ASJob.Gauge.Image, "Enabled")

        'section FINISHED REPORT
        PropertyGridFinishedReportCSV.SelectedObject = ASJob.FinishedReport.CSV.Options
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
        TxtFinishedReportFileName.Properties.Items.AddRange(ReturnColumns)
        TxtFinishedReportExportLocation.DataBindings.Add("Text", ASJob.FinishedReport, "ExportLocation")
        TxtFinishedReportExportLocation.Properties.Items.AddRange(ReturnColumns)
        TxtFinishedReportDateFormat.DataBindings.Add("Text", ASJob.FinishedReport, "DateFormat")
        ChkFinishedReportAddDateAfter.DataBindings.Add("Checked", ASJob.FinishedReport, "AddDateAfter")
        ChkFinishedReportAddDateBefore.DataBindings.Add("Checked", ASJob.FinishedReport, "AddDateBefore")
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

        ' Only the parameter work is guarded by this flag, while the bindings above run on every
        ' call. Prep itself never sets ParametersCreated, so the guard holds only if other code
        ' sets it.
        If ParametersCreated = False Then

            ' Report is a form-level field, so the loaded report and the values copied onto it
            ' below stay available to the rest of the form after Prep returns.
            Report = CustomView.LoadView(ASJob.View, False, True, Nothing)

            ' Saved values are matched to report parameters by name, ignoring case. For example, a
            ' saved "Region" = "West" sets a report parameter named "region" to "West". A saved
            ' parameter with no match is ignored, a report parameter with no match keeps its
            ' loaded value, and if two saved entries share a name, the later one wins.
            For Each P As ViewParameter In ASJob.Parameters
                For r As Integer = 0 To Report.Parameters.Count - 1

                    If P.Name = Report.Parameters(r).Name Then
                        Report.Parameters(r).Value = P.Value
                    End If
                Next

            Next

            ' A report with no parameters gets no extra wizard pages and no parameter controls.
            If Report.Parameters.Count > 0 Then
                CreateWizardPages()

                ' The sorted list can contain Nothing entries, which the loop below replaces
                ' before reading PromptPage.
                Dim ParamList As List(Of ViewParameter) = SortParameters(Report.Parameters)

                For i As Integer = 0 To ParamList.Count - 1
                    Dim p As ViewParameter = ParamList(i)
                    If p Is Nothing Then

                        ' The placeholder gets an empty name and PromptPage 1, so a Nothing entry
                        ' follows the same first-page path instead of throwing on p.PromptPage.
                        ' Whether it then gets a control depends on its Enabled value.
                        p = New ViewParameter With {
                        .Name = String.Empty,
                        .PromptPage = 1
                    }
                    End If

                    ' Parameters with any PromptPage other than 1 fail the test below and get no
                    ' control in this method.
                    Dim r As Integer = p.PromptPage

                    ' Prompt page 1 maps to wizard page number 11, so GetWizardPage looks for a
                    ' page named "Page11".
                    If r = 1 Then 'if WizardPage ever changes then 10 needs to adjust as well
                        Dim wp As DevExpress.XtraWizard.WizardPage = GetWizardPage(p.PromptPage + 10)
                        ' A disabled parameter still has its saved value copied above, but no
                        ' prompt control is created for it.
                        If p.Enabled = True Then
                            CreateParameter(p, wp)
                        End If
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Finds a wizard page by name, "Page" followed by the number passed in. It never returns
    ''' Nothing: when no page matches, it returns a new page instead.
    ''' </summary>
    Private Function GetWizardPage(PromptPage As Integer) As DevExpress.XtraWizard.WizardPage
        For i As Integer = 0 To WizardControl1.Pages.Count - 1
            ' The type test keeps the implicit conversion on the next line from throwing on page
            ' kinds in Pages that are not a WizardPage.
            If TypeOf WizardControl1.Pages(i) Is DevExpress.XtraWizard.WizardPage Then
                Dim selectedPage As DevExpress.XtraWizard.WizardPage = WizardControl1.Pages(i)
                ' The integer is appended as text, so 11 becomes "Page11". The match ignores case,
                ' and the first matching page in Pages order is returned.
                If selectedPage.Name = "Page" & PromptPage Then
                    Return selectedPage
                End If
            End If
        Next

        ' This fallback page is not added to WizardControl1.Pages, so controls that
        ' CreateParameter places on it are never shown in the wizard.
        Return New DevExpress.XtraWizard.WizardPage()
    End Function


End Class
