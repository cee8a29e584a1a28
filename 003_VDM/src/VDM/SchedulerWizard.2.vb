' Binds the scheduler wizard's controls to the job held in ASJob, so that edits in the form are
' written into the job and its per-section export settings. One method does all of the wiring. It
' binds text boxes, check boxes and combo boxes through WinForms data binding, taking every
' property and member name from the string table through GetString by numeric id. It fills the
' profile combos, links each section's wizard page to an export check box, rebuilds the
' combined-export order list and hands each format's option object to a property grid. When no
' parameter page exists yet, it loads the job's view, copies saved parameter values onto it and
' builds a parameter page. Option Compare Text makes every string comparison here
' case-insensitive, including the Select Case on export order and the parameter name match.
Option Compare Text

Imports VDM.Common.Profiles
Imports VDM.Common.StringTable

Namespace VDM
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm
#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' Runs once per set of controls. WinForms throws ArgumentException when a second binding
    ''' targets a property that is already bound, so calling this again on the same form fails at
    ''' the first DataBindings.Add. ASJob and all its section objects must be non-null before the
    ''' call, because every binding and grid assignment dereferences them.
    ''' </summary>
    Private Sub BindJobControls()


        ' One EmailProfiles instance supplies the items for the delivery, failure-alert and
        ' success-alert combos. A separate ConProfiles instance supplies the connection combo.
        Dim Emails As New EmailProfiles
        Dim Connections As New ConProfiles

        ' Each DataBindings.Add takes the control property, the source object and the source
        ' member. Text-style controls use entry 9070 or 9147 as the property, and check boxes use
        ' entry 94532. With the default update mode, a value is pushed back into ASJob when the
        ' control validates.
        TxtJobName.DataBindings.Add(GetString(9070), ASJob, GetString(194410))
        ChkNoDataNoExport.DataBindings.Add(GetString(94532), ASJob, GetString(201692))
        ChkSeparateSession.DataBindings.Add(GetString(94532), ASJob, GetString(202027))

        ' The connection list is filled before its binding is added, so the bound value can be
        ' shown against items that are already loaded.
        CmbConnection.Properties.Items.AddRange(Connections.GetStandardValues)
        CmbConnection.DataBindings.Add(GetString(9070), ASJob, GetString(202058))

        ' Here the binding is added first and the profile names second. The combo's bound value
        ' comes from ASJob whether or not it matches a listed item.
        CmbEmailDeliveryProfile.DataBindings.Add(GetString(9070), ASJob, GetString(202184))
        CmbEmailDeliveryProfile.Properties.Items.AddRange(Emails.GetStandardValues)
        ChkEnableEmailDelivery.DataBindings.Add(GetString(94532), ASJob, GetString(202101))

        ' These check boxes and the two alert-profile combos below all bind straight to members of
        ' ASJob, so their values are saved with the job.
        ChkIncludeInJobEmail.DataBindings.Add(GetString(94532), ASJob, GetString(202134))
        ChkFailureAlert.DataBindings.Add(GetString(94532), ASJob, GetString(202299))
        ChkSuccessAlert.DataBindings.Add(GetString(94532), ASJob, GetString(202231))

        CmbFailureAlertProfile.DataBindings.Add(GetString(9070), ASJob, GetString(202328))
        CmbSuccessAlertProfile.DataBindings.Add(GetString(9070), ASJob, GetString(202260))
        CmbFailureAlertProfile.Properties.Items.AddRange(Emails.GetStandardValues)
        CmbSuccessAlertProfile.Properties.Items.AddRange(Emails.GetStandardValues)

        ChkAttachFile.DataBindings.Add(GetString(94532), ASJob, GetString(202367))
        ChkEmbedFinishedReport.DataBindings.Add(GetString(94532), ASJob, GetString(202169))

        ' Subject, body, recipients and copy text for the job e-mail bind to members of ASJob
        ' through the same property entry as the other text boxes.
        TxtSubject.DataBindings.Add(GetString(9070), ASJob, GetString(9090))
        TxtBody.DataBindings.Add(GetString(9070), ASJob, GetString(9130))
        TxtMailTo.DataBindings.Add(GetString(9070), ASJob, GetString(9166))
        TxtCC.DataBindings.Add(GetString(9070), ASJob, GetString(9181))

        ' Command and PowerShell post-processing each pair an enable check box with a text box.
        ' Every one of these controls binds to its own member of ASJob.
        ChkEnableCommandPostProcessing.DataBindings.Add(GetString(94532), ASJob, GetString(202414))
        TxtCommandText.DataBindings.Add(GetString(9070), ASJob, GetString(115807))
        ChkEnablePowerShellPostProcess.DataBindings.Add(GetString(94532), ASJob, GetString(202463))
        TxtPowerShellText.DataBindings.Add(GetString(9070), ASJob, GetString(202518))

        ' Each export section is a separate object under ASJob, and every section exposes a member
        ' named by entry 155058. The matching check box reads and writes that member on its own
        ' section.
        ChkExportDetails.DataBindings.Add(GetString(94532), ASJob.Details, GetString(155058))
        ChkExportSummary.DataBindings.Add(GetString(94532), ASJob.Summary, GetString(155058))
        ChkExportChart.DataBindings.Add(GetString(94532), ASJob.Chart, GetString(155058))
        ChkExportPivot.DataBindings.Add(GetString(94532), ASJob.Pivot, GetString(155058))
        ChkExportFinishedReport.DataBindings.Add(GetString(94532), ASJob.FinishedReport, GetString(155058))
        ChkCombinedExport.DataBindings.Add(GetString(94532), ASJob.CombinedExport, GetString(155058))

        ' These bindings use a check box as the data source. The page property named by entry
        ' 155282 follows the check box's bound property, so toggling the check box updates its
        ' page without any event handler. If the check box bindings change, each page's behaviour
        ' changes with them.
        WizardPageCombinedExport.DataBindings.Add(GetString(155282), ChkCombinedExport, GetString(94532))
        WizardPageDetails.DataBindings.Add(GetString(155282), ChkExportDetails, GetString(94532))
        WizardPageSummary.DataBindings.Add(GetString(155282), ChkExportSummary, GetString(94532))
        WizardPageChart.DataBindings.Add(GetString(155282), ChkExportChart, GetString(94532))
        WizardPagePivot.DataBindings.Add(GetString(155282), ChkExportPivot, GetString(94532))
        WizardPageFinishedReport.DataBindings.Add(GetString(155282), ChkExportFinishedReport, GetString(94532))
        ' ChkEmbedFinishedReport gets a second binding on a different property, entry 155058,
        ' whose value follows ChkExportFinishedReport.
        ChkEmbedFinishedReport.DataBindings.Add(GetString(155058), ChkExportFinishedReport, GetString(94532))
        ' These two check boxes bind directly to members of ASJob rather than to a section object.
        ChkInsights.DataBindings.Add(GetString(94532), ASJob, GetString(95532))
        ChkExportDataStorage.DataBindings.Add(GetString(94532), ASJob, GetString(202664))

        ' The combined-export file name, folder and date options bind to the CombinedExport object
        ' through the property named by entry 9147.
        TxtCombinedFileName.DataBindings.Add(GetString(9147), ASJob.CombinedExport, GetString(217349))
        TxtCombinedExportLocation.DataBindings.Add(GetString(9147), ASJob.CombinedExport, GetString(200561))
        TxtCombinedDateFormat.DataBindings.Add(GetString(9147), ASJob.CombinedExport, GetString(156606))
        ChkCombinedAddDateAfter.DataBindings.Add(GetString(94532), ASJob.CombinedExport, GetString(244682))
        ChkCombinedAddDateBefore.DataBindings.Add(GetString(94532), ASJob.CombinedExport, GetString(244707))

        ' The list is rebuilt only when the saved order has exactly four entries. With any other
        ' count, LstControls keeps the items it already holds and the saved order is ignored.
        If ASJob.CombinedExport.Order.Count = 4 Then
            LstControls.Items.Clear()
            ' Items are added in saved order, so the list order reproduces Order. For example, if
            ' Order(0) matches GetString(18190) and CombinedExport.Pivot is True, the first item
            ' is that string and it is checked.
            For I As Integer = 0 To ASJob.CombinedExport.Order.Count - 1
                ' An entry that matches none of the four cases adds nothing, so the list can end
                ' up with fewer than four items. An entry that appears twice adds its item twice.
                Select Case ASJob.CombinedExport.Order(I)
                    ' Each case adds the string-table text rather than the raw Order value, so the
                    ' item text is the same whatever casing Order used. The checked state copies
                    ' the CombinedExport flag for that part.
                    Case GetString(18175)
                        If ASJob.CombinedExport.Details Then
                            LstControls.Items.Add(GetString(18175), True)
                        Else
                            LstControls.Items.Add(GetString(18175), False)
                        End If
                    Case GetString(14735)
                        If ASJob.CombinedExport.Summary Then
                            LstControls.Items.Add(GetString(14735), True)
                        Else
                            LstControls.Items.Add(GetString(14735), False)
                        End If
                    Case GetString(18190)
                        If ASJob.CombinedExport.Pivot Then
                            LstControls.Items.Add(GetString(18190), True)
                        Else
                            LstControls.Items.Add(GetString(18190), False)
                        End If
                    Case GetString(18201)
                        If ASJob.CombinedExport.Chart Then
                            LstControls.Items.Add(GetString(18201), True)
                        Else
                            LstControls.Items.Add(GetString(18201), False)
                        End If

                End Select

            Next
        End If

        ' Each format's Options object is handed to its own grid, and edits made in the grid are
        ' applied to that object. The same pattern repeats for the Summary, Pivot, Chart and
        ' FinishedReport sections below.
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

        ' In the Details section, the file name and folder bind through entry 9147. The same
        ' fields in the later sections use entry 9070.
        TxtDetailsFileName.DataBindings.Add(GetString(9147), ASJob.Details, GetString(217349))
        TxtDetailsExportLocation.DataBindings.Add(GetString(9147), ASJob.Details, GetString(200561))

        ' The date value and date format work together with the add-date-before and add-date-after
        ' flags. All four bind to members of the Details object that share their names with the
        ' other sections.
        TxtDetailsDateValue.DataBindings.Add(GetString(9147), ASJob.Details, GetString(247370))
        TxtDetailsDateFormat.DataBindings.Add(GetString(9147), ASJob.Details, GetString(156606))
        ChkDetailsAddDateAfter.DataBindings.Add(GetString(94532), ASJob.Details, GetString(244682))
        ChkDetailsAddDateBefore.DataBindings.Add(GetString(94532), ASJob.Details, GetString(244707))

        ' One check box per output format binds to that format object's member named by entry
        ' 155058, the same member used by the section check boxes above.
        ChkDetailsPDF.DataBindings.Add(GetString(94532), ASJob.Details.PDF, GetString(155058))
        ChkDetailsCSV.DataBindings.Add(GetString(94532), ASJob.Details.CSV, GetString(155058))
        ChkDetailsDOCX.DataBindings.Add(GetString(94532), ASJob.Details.DOCX, GetString(155058))
        ChkDetailsHTML.DataBindings.Add(GetString(94532), ASJob.Details.HTML, GetString(155058))
        ChkDetailsMHT.DataBindings.Add(GetString(94532), ASJob.Details.MHT, GetString(155058))
        ChkDetailsRTF.DataBindings.Add(GetString(94532), ASJob.Details.RTF, GetString(155058))
        ChkDetailsText.DataBindings.Add(GetString(94532), ASJob.Details.Text, GetString(155058))
        ChkDetailsXLS.DataBindings.Add(GetString(94532), ASJob.Details.XLS, GetString(155058))
        ChkDetailsXLSX.DataBindings.Add(GetString(94532), ASJob.Details.XLSX, GetString(155058))
        ChkDetailsImage.DataBindings.Add(GetString(94532), ASJob.Details.Image, GetString(155058))

        ' The Summary section repeats the Details pattern: grids for the option objects, bound
        ' file and date fields, then one check box per format.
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

        TxtSummaryFileName.DataBindings.Add(GetString(9070), ASJob.Summary, GetString(217349))
        TxtSummaryExportLocation.DataBindings.Add(GetString(9070), ASJob.Summary, GetString(200561))

        ' The date-value box binds through entry 9147 in every section, while the file name,
        ' folder and format boxes from Summary onward use entry 9070.
        TxtSummaryDateValue.DataBindings.Add(GetString(9147), ASJob.Summary, GetString(247370))
        TxtSummaryDateFormat.DataBindings.Add(GetString(9070), ASJob.Summary, GetString(156606))
        ChkSummaryAddDateAfter.DataBindings.Add(GetString(94532), ASJob.Summary, GetString(244682))
        ChkSummaryAddDateBefore.DataBindings.Add(GetString(94532), ASJob.Summary, GetString(244707))

        ChkSummaryPDF.DataBindings.Add(GetString(94532), ASJob.Summary.PDF, GetString(155058))
        ChkSummaryCSV.DataBindings.Add(GetString(94532), ASJob.Summary.CSV, GetString(155058))
        ChkSummaryDOCX.DataBindings.Add(GetString(94532), ASJob.Summary.DOCX, GetString(155058))
        ChkSummaryHTML.DataBindings.Add(GetString(94532), ASJob.Summary.HTML, GetString(155058))
        ChkSummaryMHT.DataBindings.Add(GetString(94532), ASJob.Summary.MHT, GetString(155058))
        ChkSummaryRTF.DataBindings.Add(GetString(94532), ASJob.Summary.RTF, GetString(155058))
        ChkSummaryText.DataBindings.Add(GetString(94532), ASJob.Summary.Text, GetString(155058))
        ChkSummaryXLS.DataBindings.Add(GetString(94532), ASJob.Summary.XLS, GetString(155058))
        ChkSummaryXLSX.DataBindings.Add(GetString(94532), ASJob.Summary.XLSX, GetString(155058))
        ChkSummaryImage.DataBindings.Add(GetString(94532), ASJob.Summary.Image, GetString(155058))

        ' The Pivot section repeats the same three-part pattern against ASJob.Pivot.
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

        TxtPivotFileName.DataBindings.Add(GetString(9070), ASJob.Pivot, GetString(217349))
        TxtPivotExportLocation.DataBindings.Add(GetString(9070), ASJob.Pivot, GetString(200561))

        TxtPivotDateValue.DataBindings.Add(GetString(9147), ASJob.Pivot, GetString(247370))
        TxtPivotDateFormat.DataBindings.Add(GetString(9070), ASJob.Pivot, GetString(156606))
        ChkPivotAddDateAfter.DataBindings.Add(GetString(94532), ASJob.Pivot, GetString(244682))
        ChkPivotAddDateBefore.DataBindings.Add(GetString(94532), ASJob.Pivot, GetString(244707))

        ChkPivotPDF.DataBindings.Add(GetString(94532), ASJob.Pivot.PDF, GetString(155058))
        ChkPivotCSV.DataBindings.Add(GetString(94532), ASJob.Pivot.CSV, GetString(155058))
        ChkPivotDOCX.DataBindings.Add(GetString(94532), ASJob.Pivot.DOCX, GetString(155058))
        ChkPivotHTML.DataBindings.Add(GetString(94532), ASJob.Pivot.HTML, GetString(155058))
        ChkPivotMHT.DataBindings.Add(GetString(94532), ASJob.Pivot.MHT, GetString(155058))
        ChkPivotRTF.DataBindings.Add(GetString(94532), ASJob.Pivot.RTF, GetString(155058))
        ChkPivotText.DataBindings.Add(GetString(94532), ASJob.Pivot.Text, GetString(155058))
        ChkPivotXLS.DataBindings.Add(GetString(94532), ASJob.Pivot.XLS, GetString(155058))
        ChkPivotXLSX.DataBindings.Add(GetString(94532), ASJob.Pivot.XLSX, GetString(155058))
        ChkPivotImage.DataBindings.Add(GetString(94532), ASJob.Pivot.Image, GetString(155058))

        ' The Chart section repeats the same pattern against ASJob.Chart.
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


        TxtChartFileName.DataBindings.Add(GetString(9070), ASJob.Chart, GetString(217349))
        TxtChartExportLocation.DataBindings.Add(GetString(9070), ASJob.Chart, GetString(200561))

        TxtChartDateValue.DataBindings.Add(GetString(9147), ASJob.Chart, GetString(247370))

        TxtChartDateFormat.DataBindings.Add(GetString(9070), ASJob.Chart, GetString(156606))
        ChkChartAddDateAfter.DataBindings.Add(GetString(94532), ASJob.Chart, GetString(244682))
        ChkChartAddDateBefore.DataBindings.Add(GetString(94532), ASJob.Chart, GetString(244707))

        ChkChartPDF.DataBindings.Add(GetString(94532), ASJob.Chart.PDF, GetString(155058))
        ChkChartCSV.DataBindings.Add(GetString(94532), ASJob.Chart.CSV, GetString(155058))
        ChkChartDOCX.DataBindings.Add(GetString(94532), ASJob.Chart.DOCX, GetString(155058))
        ChkChartHTML.DataBindings.Add(GetString(94532), ASJob.Chart.HTML, GetString(155058))
        ChkChartMHT.DataBindings.Add(GetString(94532), ASJob.Chart.MHT, GetString(155058))
        ChkChartRTF.DataBindings.Add(GetString(94532), ASJob.Chart.RTF, GetString(155058))
        ChkChartText.DataBindings.Add(GetString(94532), ASJob.Chart.Text, GetString(155058))
        ChkChartXLS.DataBindings.Add(GetString(94532), ASJob.Chart.XLS, GetString(155058))
        ChkChartXLSX.DataBindings.Add(GetString(94532), ASJob.Chart.XLSX, GetString(155058))
        ChkChartImage.DataBindings.Add(GetString(94532), ASJob.Chart.Image, GetString(155058))

        ' The FinishedReport section is the last to follow the pattern. Its section check box also
        ' drives ChkEmbedFinishedReport through the earlier control-to-control binding.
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

        TxtFinishedReportFileName.DataBindings.Add(GetString(9070), ASJob.FinishedReport, GetString(217349))
        TxtFinishedReportExportLocation.DataBindings.Add(GetString(9070), ASJob.FinishedReport, GetString(200561))

        TxtFinishedReportDateValue.DataBindings.Add(GetString(9147), ASJob.FinishedReport, GetString(247370))
        TxtFinishedReportDateFormat.DataBindings.Add(GetString(9070), ASJob.FinishedReport, GetString(156606))
        ChkFinishedReportAddDateAfter.DataBindings.Add(GetString(94532), ASJob.FinishedReport, GetString(244682))
        ChkFinishedReportAddDateBefore.DataBindings.Add(GetString(94532), ASJob.FinishedReport, GetString(244707))

        ' The finished report offers the same ten format check boxes as the other sections.
        ChkFinishedReportPDF.DataBindings.Add(GetString(94532), ASJob.FinishedReport.PDF, GetString(155058))
        ChkFinishedReportCSV.DataBindings.Add(GetString(94532), ASJob.FinishedReport.CSV, GetString(155058))
        ChkFinishedReportDOCX.DataBindings.Add(GetString(94532), ASJob.FinishedReport.DOCX, GetString(155058))
        ChkFinishedReportHTML.DataBindings.Add(GetString(94532), ASJob.FinishedReport.HTML, GetString(155058))
        ChkFinishedReportMHT.DataBindings.Add(GetString(94532), ASJob.FinishedReport.MHT, GetString(155058))
        ChkFinishedReportRTF.DataBindings.Add(GetString(94532), ASJob.FinishedReport.RTF, GetString(155058))
        ChkFinishedReportText.DataBindings.Add(GetString(94532), ASJob.FinishedReport.Text, GetString(155058))
        ChkFinishedReportXLS.DataBindings.Add(GetString(94532), ASJob.FinishedReport.XLS, GetString(155058))
        ChkFinishedReportXLSX.DataBindings.Add(GetString(94532), ASJob.FinishedReport.XLSX, GetString(155058))
        ChkFinishedReportImage.DataBindings.Add(GetString(94532), ASJob.FinishedReport.Image, GetString(155058))

        ' The whole parameter block is skipped when _HasParameterPage is already set, so an
        ' existing parameter page is neither reloaded nor duplicated.
        If Not _HasParameterPage Then
            ' The job's saved view is loaded into _ParameterView with the fixed arguments False,
            ' True and Nothing. Its parameter list is the target for the saved values.
            _ParameterView = Common.ViewLoader.LoadView(ASJob.View, False, True, Nothing)
            ' Saved values are matched to the loaded view's parameters by name. A saved parameter
            ' with no match is ignored. If the job holds two parameters with the same name, the
            ' later value wins. Each view parameter that shares a name receives the value.
            For Each Param As ViewParameter In ASJob.Parameters
                For X As Integer = 0 To _ParameterView.Parameters.Count - 1
                    ' The name test follows Option Compare Text, so a saved "region" fills a view
                    ' parameter called "Region".
                    If Param.Name = _ParameterView.Parameters(X).Name Then
                        _ParameterView.Parameters(X).Value = Param.Value
                    End If
                Next
            Next

            ' A view with no parameters gets no page. After a page has been created, the flag
            ' checked above decides whether this block runs again.
            If _ParameterView.Parameters.Count > 0 Then
                CreateParameterPage()
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
