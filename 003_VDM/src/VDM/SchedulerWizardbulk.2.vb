' Fills the bulk scheduler wizard from the job held in ASJob. General, e-mail, alert and
' post-processing controls are data-bound to the job itself. Each export section (combined,
' details, summary, pivot, chart, gauge, finished report) has its file-name, location, date and
' per-format check boxes bound to its own sub-object, and property grids edit each format's
' options object in place. Because every binding and grid points at the job's own objects, edits
' made in the wizard land on ASJob without a copy-back step. The combined-export order list and
' the parameter prompt pages are rebuilt from job data, the parameter pages only while
' ParametersLoaded is False, and Option Compare Text makes every string equality test below
' case-insensitive.
Option Compare Text

Imports DevExpress.XtraWizard

Namespace VDM
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Bindings"

    ''' <summary>
    ''' Must run after ASJob and its section sub-objects are assigned, since every binding and grid
    ''' reads from them and nothing here checks for Nothing. Run it once per form: the AddRange
    ''' calls append, so a second pass would list every drop-down item twice, and the controls would
    ''' already carry their bindings from the first pass.
    ''' </summary>
    Private Sub LoadBindings()
        ' One profile converter supplies the standard values for the delivery profile combo and
        ' for both alert profile combos.
        Dim e As New Converters.EmailProfiles()
        Dim l As New Converters.ConProfiles()
        TxtJobName.DataBindings.Add("", ASJob, "")
        ' Text boxes that accept variable placeholders get the variable list as drop-down choices
        ' alongside their binding. The same pattern repeats for the connection, subject,
        ' recipients, and each section's file name and location.
        TxtJobName.Properties.Items.AddRange(GetVariableItems())
        ChkNoDataNoExport.DataBindings.Add("", ASJob, "")
        ChkSeparateSession.DataBindings.Add("", ASJob, "")
        CmbConnection.Properties.Items.AddRange(GetVariableItems())
        CmbConnection.DataBindings.Add("", ASJob, "")
        CmbEmailDeliveryProfile.DataBindings.Add("", ASJob, "")
        CmbEmailDeliveryProfile.Properties.Items.AddRange(e.GetStandardValues())
        ChkEnableEmailDelivery.DataBindings.Add("", ASJob, "")
        ChkFailureAlert.DataBindings.Add("", ASJob, "")
        ChkSuccessAlert.DataBindings.Add("", ASJob, "")
        CmbFailureAlertProfile.DataBindings.Add("", ASJob, "")
        CmbSuccessAlertProfile.DataBindings.Add("", ASJob, "")
        CmbFailureAlertProfile.Properties.Items.AddRange(e.GetStandardValues())
        CmbSuccessAlertProfile.Properties.Items.AddRange(e.GetStandardValues())
        TxtSubject.DataBindings.Add("", ASJob, "")
        TxtSubject.Properties.Items.AddRange(GetVariableItems())
        TxtBody.DataBindings.Add("", ASJob, "")
        TxtMailTo.DataBindings.Add("", ASJob, "")
        TxtMailTo.Properties.Items.AddRange(GetVariableItems())
        TxtCC.DataBindings.Add("", ASJob, "")
        TxtCC.Properties.Items.AddRange(GetVariableItems())
        ChkEnableCommandPostProcessing.DataBindings.Add("", ASJob, "")
        TxtCommandText.DataBindings.Add("", ASJob, "")
        ChkEnablePowerShellPostProcess.DataBindings.Add("", ASJob, "")
        TxtPowerShellText.DataBindings.Add("", ASJob, "")
        ' From here each export check box binds to its section sub-object rather than to the job
        ' root, so toggling it changes that section's own setting.
        ChkExportDetails.DataBindings.Add("", ASJob.Details, "")
        ChkExportSummary.DataBindings.Add("", ASJob.Summary, "")
        ChkExportChart.DataBindings.Add("", ASJob.Chart, "")
        ChkExportPivot.DataBindings.Add("", ASJob.Pivot, "")
        ChkExportGauge.DataBindings.Add("", ASJob.Gauge, "")
        ChkExportFinishedReport.DataBindings.Add("", ASJob.FinishedReport, "")
        ChkCombinedExport.DataBindings.Add("", ASJob.CombinedExport, "")
        ' The wizard pages bind to the check boxes, not to ASJob, so the chain runs job to check
        ' box to page. A page picks up a change as soon as its check box value changes, without
        ' waiting for the job object to be updated.
        WizardPageCombinedExport.DataBindings.Add("", ChkCombinedExport, "")
        WizardPageDetails.DataBindings.Add("", ChkExportDetails, "")
        WizardPageSummary.DataBindings.Add("", ChkExportSummary, "")
        WizardPageChart.DataBindings.Add("", ChkExportChart, "")
        WizardPagePivot.DataBindings.Add("", ChkExportPivot, "")
        WizardPageGauge.DataBindings.Add("", ChkExportGauge, "")
        WizardPageFinishedReport.DataBindings.Add("", ChkExportFinishedReport, "")
        ChkInsights.DataBindings.Add("", ASJob, "")

        'Combined Export
        TxtCombinedFileName.DataBindings.Add("", ASJob.CombinedExport, "")
        ' Combined export gets the same file-name, location and date controls as the other
        ' sections, all bound to ASJob.CombinedExport.
        TxtCombinedFileName.Properties.Items.AddRange(GetVariableItems())
        TxtCombinedExportLocation.DataBindings.Add("", ASJob.CombinedExport, "")
        TxtCombinedExportLocation.Properties.Items.AddRange(GetVariableItems())
        TxtCombinedDateFormat.DataBindings.Add("", ASJob.CombinedExport, "")
        ChkCombinedAddDateAfter.DataBindings.Add("", ASJob.CombinedExport, "")
        ChkCombinedAddDateBefore.DataBindings.Add("", ASJob.CombinedExport, "")
        ' The order list is rebuilt only when the saved order has exactly four entries. With any
        ' other count, including an empty order, the list keeps the items it already had and the
        ' loop never runs.
        If ASJob.CombinedExport.Order.Count = 4 Then
            LstControls.Items.Clear()
            ' Entries are added in the saved sequence, so the list's top-to-bottom order mirrors
            ' Order. Each entry's checked state comes from the matching CombinedExport flag: for
            ' example, an entry that takes the first branch is added checked when
            ' CombinedExport.Details is True and unchecked otherwise.
            For t As Integer = 0 To ASJob.CombinedExport.Order.Count - 1
                Dim u As String = ASJob.CombinedExport.Order(t)
                ' The ElseIf chain acts on the first matching token only, and the comparison
                ' ignores case. An entry that matches no branch adds nothing, which leaves the
                ' list with fewer than four rows.
                If u = "" Then
                    If ASJob.CombinedExport.Details Then
                        LstControls.Items.Add("", True)
                    Else
                        LstControls.Items.Add("", False)
                    End If
                ElseIf u = "" Then
                    If ASJob.CombinedExport.Summary Then
                        LstControls.Items.Add("", True)
                    Else
                        LstControls.Items.Add("", False)
                    End If
                ElseIf u = "" Then
                    If ASJob.CombinedExport.Pivot Then
                        LstControls.Items.Add("", True)
                    Else
                        LstControls.Items.Add("", False)
                    End If
                ElseIf u = "" Then
                    If ASJob.CombinedExport.Chart Then
                        LstControls.Items.Add("", True)
                    Else
                        LstControls.Items.Add("", False)
                    End If
                End If
            Next
        End If

        'Details
        PropertyGridDetailsCSV.SelectedObject = ASJob.Details.CSV.Options
        ' Each property grid is handed the format's Options object itself, so changes made in the
        ' grid alter the job's settings directly. The same ten formats repeat for every section
        ' below.
        PropertyGridDetailsDOCX.SelectedObject = ASJob.Details.DOCX.Options
        PropertyGridDetailsHTML.SelectedObject = ASJob.Details.HTML.Options
        PropertyGridDetailsMHT.SelectedObject = ASJob.Details.MHT.Options
        PropertyGridDetailsPDF.SelectedObject = ASJob.Details.PDF.Options
        PropertyGridDetailsRTF.SelectedObject = ASJob.Details.RTF.Options
        PropertyGridDetailsText.SelectedObject = ASJob.Details.Text.Options
        PropertyGridDetailsXLS.SelectedObject = ASJob.Details.XLS.Options
        PropertyGridDetailsXLSX.SelectedObject = ASJob.Details.XLSX.Options
        PropertyGridDetailsImage.SelectedObject = ASJob.Details.Image.Options
        ' File name and location take variable items, like the job-level fields. The date format
        ' and the before/after check boxes bind to the section object, not to a per-format object,
        ' so they apply to every format in the section.
        TxtDetailsFileName.DataBindings.Add("", ASJob.Details, "")
        TxtDetailsFileName.Properties.Items.AddRange(GetVariableItems())
        TxtDetailsExportLocation.DataBindings.Add("", ASJob.Details, "")
        TxtDetailsExportLocation.Properties.Items.AddRange(GetVariableItems())
        TxtDetailsDateFormat.DataBindings.Add("", ASJob.Details, "")
        ChkDetailsAddDateAfter.DataBindings.Add("", ASJob.Details, "")
        ChkDetailsAddDateBefore.DataBindings.Add("", ASJob.Details, "")
        ' Each per-format enable check box binds to its format object, which is also the owner of
        ' the Options shown in the matching grid above.
        ChkDetailsPDF.DataBindings.Add("", ASJob.Details.PDF, "")
        ChkDetailsCSV.DataBindings.Add("", ASJob.Details.CSV, "")
        ChkDetailsDOCX.DataBindings.Add("", ASJob.Details.DOCX, "")
        ChkDetailsHTML.DataBindings.Add("", ASJob.Details.HTML, "")
        ChkDetailsMHT.DataBindings.Add("", ASJob.Details.MHT, "")
        ChkDetailsRTF.DataBindings.Add("", ASJob.Details.RTF, "")
        ChkDetailsText.DataBindings.Add("", ASJob.Details.Text, "")
        ChkDetailsXLS.DataBindings.Add("", ASJob.Details.XLS, "")
        ChkDetailsXLSX.DataBindings.Add("", ASJob.Details.XLSX, "")
        ChkDetailsImage.DataBindings.Add("", ASJob.Details.Image, "")

        'Summary
        PropertyGridSummaryCSV.SelectedObject = ASJob.Summary.CSV.Options
        ' Summary repeats the details layout against ASJob.Summary. A change to one section's
        ' pattern has to be repeated in the other five to keep them consistent.
        PropertyGridSummaryDOCX.SelectedObject = ASJob.Summary.DOCX.Options
        PropertyGridSummaryHTML.SelectedObject = ASJob.Summary.HTML.Options
        PropertyGridSummaryMHT.SelectedObject = ASJob.Summary.MHT.Options
        PropertyGridSummaryPDF.SelectedObject = ASJob.Summary.PDF.Options
        PropertyGridSummaryRTF.SelectedObject = ASJob.Summary.RTF.Options
        PropertyGridSummaryText.SelectedObject = ASJob.Summary.Text.Options
        PropertyGridSummaryXLS.SelectedObject = ASJob.Summary.XLS.Options
        PropertyGridSummaryXLSX.SelectedObject = ASJob.Summary.XLSX.Options
        PropertyGridSummaryImage.SelectedObject = ASJob.Summary.Image.Options
        TxtSummaryFileName.DataBindings.Add("", ASJob.Summary, "")
        TxtSummaryFileName.Properties.Items.AddRange(GetVariableItems())
        TxtSummaryExportLocation.DataBindings.Add("", ASJob.Summary, "")
        TxtSummaryExportLocation.Properties.Items.AddRange(GetVariableItems())
        TxtSummaryDateFormat.DataBindings.Add("", ASJob.Summary, "")
        ChkSummaryAddDateAfter.DataBindings.Add("", ASJob.Summary, "")
        ChkSummaryAddDateBefore.DataBindings.Add("", ASJob.Summary, "")
        ChkSummaryPDF.DataBindings.Add("", ASJob.Summary.PDF, "")
        ChkSummaryCSV.DataBindings.Add("", ASJob.Summary.CSV, "")
        ChkSummaryDOCX.DataBindings.Add("", ASJob.Summary.DOCX, "")
        ChkSummaryHTML.DataBindings.Add("", ASJob.Summary.HTML, "")
        ChkSummaryMHT.DataBindings.Add("", ASJob.Summary.MHT, "")
        ChkSummaryRTF.DataBindings.Add("", ASJob.Summary.RTF, "")
        ChkSummaryText.DataBindings.Add("", ASJob.Summary.Text, "")
        ChkSummaryXLS.DataBindings.Add("", ASJob.Summary.XLS, "")
        ChkSummaryXLSX.DataBindings.Add("", ASJob.Summary.XLSX, "")
        ChkSummaryImage.DataBindings.Add("", ASJob.Summary.Image, "")

        'Pivot
        PropertyGridPivotCSV.SelectedObject = ASJob.Pivot.CSV.Options
        ' Pivot mirrors the same layout against ASJob.Pivot; its wizard page is bound through
        ' ChkExportPivot above.
        PropertyGridPivotDOCX.SelectedObject = ASJob.Pivot.DOCX.Options
        PropertyGridPivotHTML.SelectedObject = ASJob.Pivot.HTML.Options
        PropertyGridPivotMHT.SelectedObject = ASJob.Pivot.MHT.Options
        PropertyGridPivotPDF.SelectedObject = ASJob.Pivot.PDF.Options
        PropertyGridPivotRTF.SelectedObject = ASJob.Pivot.RTF.Options
        PropertyGridPivotText.SelectedObject = ASJob.Pivot.Text.Options
        PropertyGridPivotXLS.SelectedObject = ASJob.Pivot.XLS.Options
        PropertyGridPivotXLSX.SelectedObject = ASJob.Pivot.XLSX.Options
        PropertyGridPivotImage.SelectedObject = ASJob.Pivot.Image.Options
        TxtPivotFileName.DataBindings.Add("", ASJob.Pivot, "")
        TxtPivotFileName.Properties.Items.AddRange(GetVariableItems())
        TxtPivotExportLocation.DataBindings.Add("", ASJob.Pivot, "")
        TxtPivotExportLocation.Properties.Items.AddRange(GetVariableItems())
        TxtPivotDateFormat.DataBindings.Add("", ASJob.Pivot, "")
        ChkPivotAddDateAfter.DataBindings.Add("", ASJob.Pivot, "")
        ChkPivotAddDateBefore.DataBindings.Add("", ASJob.Pivot, "")
        ChkPivotPDF.DataBindings.Add("", ASJob.Pivot.PDF, "")
        ChkPivotCSV.DataBindings.Add("", ASJob.Pivot.CSV, "")
        ChkPivotDOCX.DataBindings.Add("", ASJob.Pivot.DOCX, "")
        ChkPivotHTML.DataBindings.Add("", ASJob.Pivot.HTML, "")
        ChkPivotMHT.DataBindings.Add("", ASJob.Pivot.MHT, "")
        ChkPivotRTF.DataBindings.Add("", ASJob.Pivot.RTF, "")
        ChkPivotText.DataBindings.Add("", ASJob.Pivot.Text, "")
        ChkPivotXLS.DataBindings.Add("", ASJob.Pivot.XLS, "")
        ChkPivotXLSX.DataBindings.Add("", ASJob.Pivot.XLSX, "")
        ChkPivotImage.DataBindings.Add("", ASJob.Pivot.Image, "")

        'Chart
        PropertyGridChartCSV.SelectedObject = ASJob.Chart.CSV.Options
        ' Chart follows the same pattern against ASJob.Chart, with its page following
        ' ChkExportChart.
        PropertyGridChartDOCX.SelectedObject = ASJob.Chart.DOCX.Options
        PropertyGridChartHTML.SelectedObject = ASJob.Chart.HTML.Options
        PropertyGridChartMHT.SelectedObject = ASJob.Chart.MHT.Options
        PropertyGridChartPDF.SelectedObject = ASJob.Chart.PDF.Options
        PropertyGridChartRTF.SelectedObject = ASJob.Chart.RTF.Options
        PropertyGridChartText.SelectedObject = ASJob.Chart.Text.Options
        PropertyGridChartXLS.SelectedObject = ASJob.Chart.XLS.Options
        PropertyGridChartXLSX.SelectedObject = ASJob.Chart.XLSX.Options
        PropertyGridChartImage.SelectedObject = ASJob.Chart.Image.Options
        TxtChartFileName.DataBindings.Add("", ASJob.Chart, "")
        TxtChartFileName.Properties.Items.AddRange(GetVariableItems())
        TxtChartExportLocation.DataBindings.Add("", ASJob.Chart, "")
        TxtChartExportLocation.Properties.Items.AddRange(GetVariableItems())
        TxtChartDateFormat.DataBindings.Add("", ASJob.Chart, "")
        ChkChartAddDateAfter.DataBindings.Add("", ASJob.Chart, "")
        ChkChartAddDateBefore.DataBindings.Add("", ASJob.Chart, "")
        ChkChartPDF.DataBindings.Add("", ASJob.Chart.PDF, "")
        ChkChartCSV.DataBindings.Add("", ASJob.Chart.CSV, "")
        ChkChartDOCX.DataBindings.Add("", ASJob.Chart.DOCX, "")
        ChkChartHTML.DataBindings.Add("", ASJob.Chart.HTML, "")
        ChkChartMHT.DataBindings.Add("", ASJob.Chart.MHT, "")
        ChkChartRTF.DataBindings.Add("", ASJob.Chart.RTF, "")
        ChkChartText.DataBindings.Add("", ASJob.Chart.Text, "")
        ChkChartXLS.DataBindings.Add("", ASJob.Chart.XLS, "")
        ChkChartXLSX.DataBindings.Add("", ASJob.Chart.XLSX, "")
        ChkChartImage.DataBindings.Add("", ASJob.Chart.Image, "")

        'Gauge
        PropertyGridGaugeCSV.SelectedObject = ASJob.Gauge.CSV.Options
        ' Gauge follows the same pattern against ASJob.Gauge, with its page following
        ' ChkExportGauge.
        PropertyGridGaugeDOCX.SelectedObject = ASJob.Gauge.DOCX.Options
        PropertyGridGaugeHTML.SelectedObject = ASJob.Gauge.HTML.Options
        PropertyGridGaugeMHT.SelectedObject = ASJob.Gauge.MHT.Options
        PropertyGridGaugePDF.SelectedObject = ASJob.Gauge.PDF.Options
        PropertyGridGaugeRTF.SelectedObject = ASJob.Gauge.RTF.Options
        PropertyGridGaugeText.SelectedObject = ASJob.Gauge.Text.Options
        PropertyGridGaugeXLS.SelectedObject = ASJob.Gauge.XLS.Options
        PropertyGridGaugeXLSX.SelectedObject = ASJob.Gauge.XLSX.Options
        PropertyGridGaugeImage.SelectedObject = ASJob.Gauge.Image.Options
        TxtGaugeFileName.DataBindings.Add("", ASJob.Gauge, "")
        TxtGaugeFileName.Properties.Items.AddRange(GetVariableItems())
        TxtGaugeExportLocation.DataBindings.Add("", ASJob.Gauge, "")
        TxtGaugeExportLocation.Properties.Items.AddRange(GetVariableItems())
        TxtGaugeDateFormat.DataBindings.Add("", ASJob.Gauge, "")
        ChkGaugeAddDateAfter.DataBindings.Add("", ASJob.Gauge, "")
        ChkGaugeAddDateBefore.DataBindings.Add("", ASJob.Gauge, "")
        ChkGaugePDF.DataBindings.Add("", ASJob.Gauge.PDF, "")
        ChkGaugeCSV.DataBindings.Add("", ASJob.Gauge.CSV, "")
        ChkGaugeDOCX.DataBindings.Add("", ASJob.Gauge.DOCX, "")
        ChkGaugeHTML.DataBindings.Add("", ASJob.Gauge.HTML, "")
        ChkGaugeMHT.DataBindings.Add("", ASJob.Gauge.MHT, "")
        ChkGaugeRTF.DataBindings.Add("", ASJob.Gauge.RTF, "")
        ChkGaugeText.DataBindings.Add("", ASJob.Gauge.Text, "")
        ChkGaugeXLS.DataBindings.Add("", ASJob.Gauge.XLS, "")
        ChkGaugeXLSX.DataBindings.Add("", ASJob.Gauge.XLSX, "")
        ChkGaugeImage.DataBindings.Add("", ASJob.Gauge.Image, "")

        'Finished Report
        PropertyGridFinishedReportCSV.SelectedObject = ASJob.FinishedReport.CSV.Options
        ' Finished report follows the same pattern against ASJob.FinishedReport, with its page
        ' following ChkExportFinishedReport.
        PropertyGridFinishedReportDOCX.SelectedObject = ASJob.FinishedReport.DOCX.Options
        PropertyGridFinishedReportHTML.SelectedObject = ASJob.FinishedReport.HTML.Options
        PropertyGridFinishedReportMHT.SelectedObject = ASJob.FinishedReport.MHT.Options
        PropertyGridFinishedReportPDF.SelectedObject = ASJob.FinishedReport.PDF.Options
        PropertyGridFinishedReportRTF.SelectedObject = ASJob.FinishedReport.RTF.Options
        PropertyGridFinishedReportText.SelectedObject = ASJob.FinishedReport.Text.Options
        PropertyGridFinishedReportXLS.SelectedObject = ASJob.FinishedReport.XLS.Options
        PropertyGridFinishedReportXLSX.SelectedObject = ASJob.FinishedReport.XLSX.Options
        PropertyGridFinishedReportImage.SelectedObject = ASJob.FinishedReport.Image.Options
        TxtFinishedReportFileName.DataBindings.Add("", ASJob.FinishedReport, "")
        TxtFinishedReportFileName.Properties.Items.AddRange(GetVariableItems())
        TxtFinishedReportExportLocation.DataBindings.Add("", ASJob.FinishedReport, "")
        TxtFinishedReportExportLocation.Properties.Items.AddRange(GetVariableItems())
        TxtFinishedReportDateFormat.DataBindings.Add("", ASJob.FinishedReport, "")
        ChkFinishedReportAddDateAfter.DataBindings.Add("", ASJob.FinishedReport, "")
        ChkFinishedReportAddDateBefore.DataBindings.Add("", ASJob.FinishedReport, "")
        ChkFinishedReportPDF.DataBindings.Add("", ASJob.FinishedReport.PDF, "")
        ChkFinishedReportCSV.DataBindings.Add("", ASJob.FinishedReport.CSV, "")
        ChkFinishedReportDOCX.DataBindings.Add("", ASJob.FinishedReport.DOCX, "")
        ChkFinishedReportHTML.DataBindings.Add("", ASJob.FinishedReport.HTML, "")
        ChkFinishedReportMHT.DataBindings.Add("", ASJob.FinishedReport.MHT, "")
        ChkFinishedReportRTF.DataBindings.Add("", ASJob.FinishedReport.RTF, "")
        ChkFinishedReportText.DataBindings.Add("", ASJob.FinishedReport.Text, "")
        ChkFinishedReportXLS.DataBindings.Add("", ASJob.FinishedReport.XLS, "")
        ChkFinishedReportXLSX.DataBindings.Add("", ASJob.FinishedReport.XLSX, "")
        ChkFinishedReportImage.DataBindings.Add("", ASJob.FinishedReport.Image, "")

        'Parameters
        If Not ParametersLoaded Then
            ' The whole block is skipped once ParametersLoaded is True, so existing parameter
            ' pages and their values survive a later call. Otherwise the job's view is loaded
            ' fresh and stored in LoadedView.
            LoadedView = ViewManager.LoadView(ASJob.View, False, True, Nothing)
            ' Saved values are copied onto the freshly loaded view by name, ignoring case. Every
            ' loaded parameter with a matching name receives the value, and a saved name with no
            ' match is dropped. If two saved entries share a name, the later one wins. Loaded
            ' parameters with no saved counterpart keep whatever value the view loaded.
            For Each savedParameter As ViewParameter In ASJob.Parameters
                For i As Integer = 0 To LoadedView.Parameters.Count - 1
                    If savedParameter.Name = LoadedView.Parameters(i).Name Then LoadedView.Parameters(i).Value = savedParameter.Value
                Next
            Next
            ' A view with no parameters leaves the existing parameter pages untouched, because
            ' ClearParameterPages runs only inside this branch.
            If LoadedView.Parameters.Count > 0 Then
                ClearParameterPages()
                ' Controls are added in the order SortParameters returns, so that order decides
                ' their position on the page.
                Dim parameters As List(Of ViewParameter) = SortParameters(LoadedView.Parameters)
                For i As Integer = 0 To parameters.Count - 1
                    Dim parameter As ViewParameter = parameters(i)
                    ' A Nothing entry is replaced by a placeholder with an empty name on prompt
                    ' page 1, so the checks below can read its properties without failing. Whether
                    ' it then gets a control depends on its Enabled value.
                    If parameter Is Nothing Then
                        Dim newParameter As New ViewParameter() With {.Name = String.Empty, .PromptPage = 1}
                        parameter = newParameter
                    End If
                    ' Only prompt page 1 is handled; parameters assigned to any other prompt page
                    ' get no control here.
                    If parameter.PromptPage = 1 Then
                        ' Parameter pages are looked up by prompt page plus 10, so prompt page 1
                        ' maps to key 11.
                        Dim page As WizardPage = GetParameterPage(parameter.PromptPage + 10)
                        ' A disabled parameter keeps its copied value on LoadedView but gets no
                        ' control on the page.
                        If parameter.Enabled Then AddParameterControl(parameter, page)
                    End If
                Next
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
