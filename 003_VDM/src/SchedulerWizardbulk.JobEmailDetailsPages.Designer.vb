Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart2()
        CType(Me.PropertyGridPivotMHT, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPagePivotRTF.SuspendLayout()
        CType(Me.PropertyGridPivotRTF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPagePivotDOCX.SuspendLayout()
        CType(Me.PropertyGridPivotDOCX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPagePivotCSV.SuspendLayout()
        CType(Me.PropertyGridPivotCSV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPagePivotText.SuspendLayout()
        CType(Me.PropertyGridPivotText, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPagePivotImage.SuspendLayout()
        CType(Me.PropertyGridPivotImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtPivotExportLocation.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtPivotFileName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageGauge.SuspendLayout()
        CType(Me.TxtGaugeDateFormat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkGaugeAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkGaugeAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TabControlGauge, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlGauge.SuspendLayout()
        Me.TabPageGaugePDF.SuspendLayout()
        CType(Me.PropertyGridGaugePDF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeXLSX.SuspendLayout()
        CType(Me.PropertyGridGaugeXLSX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeXLS.SuspendLayout()
        CType(Me.PropertyGridGaugeXLS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeHTML.SuspendLayout()
        CType(Me.PropertyGridGaugeHTML, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeMHT.SuspendLayout()
        CType(Me.PropertyGridGaugeMHT, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeRTF.SuspendLayout()
        CType(Me.PropertyGridGaugeRTF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeDOCX.SuspendLayout()
        CType(Me.PropertyGridGaugeDOCX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeCSV.SuspendLayout()
        CType(Me.PropertyGridGaugeCSV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeText.SuspendLayout()
        CType(Me.PropertyGridGaugeText, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageGaugeImage.SuspendLayout()
        CType(Me.PropertyGridGaugeImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtGaugeExportLocation.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtGaugeFileName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageChart.SuspendLayout()
        CType(Me.TxtChartDateFormat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkChartAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkChartAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TabControlChart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlChart.SuspendLayout()
        Me.TabPageChartPDF.SuspendLayout()
        CType(Me.PropertyGridChartPDF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartXLSX.SuspendLayout()
        CType(Me.PropertyGridChartXLSX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartXLS.SuspendLayout()
        CType(Me.PropertyGridChartXLS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartHTML.SuspendLayout()
        CType(Me.PropertyGridChartHTML, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartMHT.SuspendLayout()
        CType(Me.PropertyGridChartMHT, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartRTF.SuspendLayout()
        CType(Me.PropertyGridChartRTF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartDOCX.SuspendLayout()
        CType(Me.PropertyGridChartDOCX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartCSV.SuspendLayout()
        CType(Me.PropertyGridChartCSV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartText.SuspendLayout()
        CType(Me.PropertyGridChartText, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageChartImage.SuspendLayout()
        CType(Me.PropertyGridChartImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtChartExportLocation.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtChartFileName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageFinishedReport.SuspendLayout()
        CType(Me.TxtFinishedReportDateFormat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkFinishedReportAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkFinishedReportAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TabControlFinishedReport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlFinishedReport.SuspendLayout()
        Me.TabPageFinishedReportPDF.SuspendLayout()
        CType(Me.PropertyGridFinishedReportPDF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportXLSX.SuspendLayout()
        CType(Me.PropertyGridFinishedReportXLSX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportXLS.SuspendLayout()
        CType(Me.PropertyGridFinishedReportXLS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportHTML.SuspendLayout()
        CType(Me.PropertyGridFinishedReportHTML, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportMHT.SuspendLayout()
        CType(Me.PropertyGridFinishedReportMHT, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportRTF.SuspendLayout()
        CType(Me.PropertyGridFinishedReportRTF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportDOCX.SuspendLayout()
        CType(Me.PropertyGridFinishedReportDOCX, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportCSV.SuspendLayout()
        CType(Me.PropertyGridFinishedReportCSV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportText.SuspendLayout()
        CType(Me.PropertyGridFinishedReportText, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFinishedReportImage.SuspendLayout()
        CType(Me.PropertyGridFinishedReportImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtFinishedReportExportLocation.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtFinishedReportFileName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageCombinedExport.SuspendLayout()
        CType(Me.ChkCombinedAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChkCombinedAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LstControls, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtCombinedExportLocation.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtCombinedFileName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtCombinedDateFormat.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PMCommand, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'WizardControl1
        '
        Me.WizardControl1.Controls.Add(Me.WelcomePage)
        Me.WizardControl1.Controls.Add(Me.PageEmailAndAlerts)
        Me.WizardControl1.Controls.Add(Me.CompletionWizardPage1)
        Me.WizardControl1.Controls.Add(Me.WizardPageDetails)
        Me.WizardControl1.Controls.Add(Me.WizardPageSummary)
        Me.WizardControl1.Controls.Add(Me.WizardPagePivot)
        Me.WizardControl1.Controls.Add(Me.WizardPageGauge)
        Me.WizardControl1.Controls.Add(Me.WizardPageChart)
        Me.WizardControl1.Controls.Add(Me.WizardPageFinishedReport)
        Me.WizardControl1.Controls.Add(Me.WizardPageCombinedExport)
        Me.WizardControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WizardControl1.Name = "WizardControl1"
        Me.WizardControl1.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {Me.WelcomePage, Me.WizardPageCombinedExport, Me.WizardPageDetails, Me.WizardPageSummary, Me.WizardPagePivot, Me.WizardPageChart, Me.WizardPageGauge, Me.WizardPageFinishedReport, Me.PageEmailAndAlerts, Me.CompletionWizardPage1})
        Me.WizardControl1.Size = New System.Drawing.Size(886, 540)
        Me.WizardControl1.Text = "Add Execution Bulk Wizard"
        Me.WizardControl1.WizardStyle = DevExpress.XtraWizard.WizardStyle.WizardAero
        '
        'WelcomePage
        '
        Me.WelcomePage.Controls.Add(Me.ChkCombinedExport)
        Me.WelcomePage.Controls.Add(Me.ChkInsights)
        Me.WelcomePage.Controls.Add(Me.ChkExportGauge)
        Me.WelcomePage.Controls.Add(Me.ChkExportFinishedReport)
        Me.WelcomePage.Controls.Add(Me.ChkExportPivot)
        Me.WelcomePage.Controls.Add(Me.ChkExportSummary)
        Me.WelcomePage.Controls.Add(Me.ChkExportChart)
        Me.WelcomePage.Controls.Add(Me.ChkExportDetails)
        Me.WelcomePage.Controls.Add(Me.CmbConnection)
        Me.WelcomePage.Controls.Add(Me.LabelControl6)
        Me.WelcomePage.Controls.Add(Me.ChkNoDataNoExport)
        Me.WelcomePage.Controls.Add(Me.ChkSeparateSession)
        Me.WelcomePage.Controls.Add(Me.LabelControl1)
        Me.WelcomePage.Controls.Add(Me.TxtJobName)
        Me.WelcomePage.IntroductionText = ""
        Me.WelcomePage.Name = "WelcomePage"
        Me.WelcomePage.Size = New System.Drawing.Size(826, 373)
        Me.WelcomePage.Text = "Create New Job"
        '
        'ChkCombinedExport
        '
        Me.ChkCombinedExport.Location = New System.Drawing.Point(221, 176)
        Me.ChkCombinedExport.Name = "ChkCombinedExport"
        Me.ChkCombinedExport.Properties.Caption = "Combined Export"
        Me.ChkCombinedExport.Size = New System.Drawing.Size(107, 20)
        Me.ChkCombinedExport.TabIndex = 12
        '
        'ChkInsights
        '
        Me.ChkInsights.Location = New System.Drawing.Point(20, 278)
        Me.ChkInsights.Name = "ChkInsights"
        Me.ChkInsights.Properties.Caption = "Export for Insights"
        Me.ChkInsights.Size = New System.Drawing.Size(117, 20)
        Me.ChkInsights.TabIndex = 8
        '
        'ChkExportGauge
        '
        Me.ChkExportGauge.Location = New System.Drawing.Point(20, 228)
        Me.ChkExportGauge.Name = "ChkExportGauge"
        Me.ChkExportGauge.Properties.Caption = "Export Gauge"
        Me.ChkExportGauge.Size = New System.Drawing.Size(111, 20)
        Me.ChkExportGauge.TabIndex = 6
        '
        'ChkExportFinishedReport
        '
        Me.ChkExportFinishedReport.Location = New System.Drawing.Point(20, 252)
        Me.ChkExportFinishedReport.Name = "ChkExportFinishedReport"
        Me.ChkExportFinishedReport.Properties.Caption = "Export Finished Report"
        Me.ChkExportFinishedReport.Size = New System.Drawing.Size(144, 20)
        Me.ChkExportFinishedReport.TabIndex = 7
        '
        'ChkExportPivot
        '
        Me.ChkExportPivot.Location = New System.Drawing.Point(20, 202)
        Me.ChkExportPivot.Name = "ChkExportPivot"
        Me.ChkExportPivot.Properties.Caption = "Export Pivot Grid"
        Me.ChkExportPivot.Size = New System.Drawing.Size(111, 20)
        Me.ChkExportPivot.TabIndex = 5
        '
        'ChkExportSummary
        '
        Me.ChkExportSummary.Location = New System.Drawing.Point(20, 150)
        Me.ChkExportSummary.Name = "ChkExportSummary"
        Me.ChkExportSummary.Properties.Caption = "Export Summary Grid"
        Me.ChkExportSummary.Size = New System.Drawing.Size(129, 20)
        Me.ChkExportSummary.TabIndex = 3
        '
        'ChkExportChart
        '
        Me.ChkExportChart.Location = New System.Drawing.Point(20, 176)
        Me.ChkExportChart.Name = "ChkExportChart"
        Me.ChkExportChart.Properties.Caption = "Export Chart"
        Me.ChkExportChart.Size = New System.Drawing.Size(111, 20)
        Me.ChkExportChart.TabIndex = 4
        '
        'ChkExportDetails
        '
        Me.ChkExportDetails.Location = New System.Drawing.Point(20, 124)
        Me.ChkExportDetails.Name = "ChkExportDetails"
        Me.ChkExportDetails.Properties.Caption = "Export Detail Grid"
        Me.ChkExportDetails.Size = New System.Drawing.Size(111, 20)
        Me.ChkExportDetails.TabIndex = 2
        '
        'CmbConnection
        '
        Me.CmbConnection.Location = New System.Drawing.Point(20, 89)
        Me.CmbConnection.Name = "CmbConnection"
        Me.CmbConnection.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbConnection.Size = New System.Drawing.Size(624, 20)
        Me.CmbConnection.TabIndex = 1
        '
        'LabelControl6
        '
        Me.LabelControl6.Location = New System.Drawing.Point(20, 70)
        Me.LabelControl6.Name = "LabelControl6"
        Me.LabelControl6.Size = New System.Drawing.Size(87, 13)
        Me.LabelControl6.TabIndex = 7
        Me.LabelControl6.Text = "Connection Profile"
        '
        'ChkNoDataNoExport
        '
        Me.ChkNoDataNoExport.Location = New System.Drawing.Point(221, 124)
        Me.ChkNoDataNoExport.Name = "ChkNoDataNoExport"
        Me.ChkNoDataNoExport.Properties.Caption = "No Data No Export"
        Me.ChkNoDataNoExport.Size = New System.Drawing.Size(117, 20)
        Me.ChkNoDataNoExport.TabIndex = 9
        '
        'ChkSeparateSession
        '
        Me.ChkSeparateSession.Location = New System.Drawing.Point(221, 150)
        Me.ChkSeparateSession.Name = "ChkSeparateSession"
        Me.ChkSeparateSession.Properties.Caption = "Separate Session"
        Me.ChkSeparateSession.Size = New System.Drawing.Size(107, 20)
        Me.ChkSeparateSession.TabIndex = 10
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(20, 15)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(77, 13)
        Me.LabelControl1.TabIndex = 0
        Me.LabelControl1.Text = "Execution Name"
        '
        'TxtJobName
        '
        Me.TxtJobName.Location = New System.Drawing.Point(20, 34)
        Me.TxtJobName.Name = "TxtJobName"
        Me.TxtJobName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.TxtJobName.Size = New System.Drawing.Size(624, 20)
        Me.TxtJobName.TabIndex = 0
        '
        'PageEmailAndAlerts
        '
        Me.PageEmailAndAlerts.Controls.Add(Me.LblCC)
        Me.PageEmailAndAlerts.Controls.Add(Me.LblTo)
        Me.PageEmailAndAlerts.Controls.Add(Me.LblSubject)
        Me.PageEmailAndAlerts.Controls.Add(Me.LblBody)
        Me.PageEmailAndAlerts.Controls.Add(Me.TxtBody)
        Me.PageEmailAndAlerts.Controls.Add(Me.LabelControl5)
        Me.PageEmailAndAlerts.Controls.Add(Me.CmbSuccessAlertProfile)
        Me.PageEmailAndAlerts.Controls.Add(Me.ChkSuccessAlert)
        Me.PageEmailAndAlerts.Controls.Add(Me.LabelControl4)
        Me.PageEmailAndAlerts.Controls.Add(Me.CmbFailureAlertProfile)
        Me.PageEmailAndAlerts.Controls.Add(Me.ChkFailureAlert)
        Me.PageEmailAndAlerts.Controls.Add(Me.LabelControl3)
        Me.PageEmailAndAlerts.Controls.Add(Me.CmbEmailDeliveryProfile)
        Me.PageEmailAndAlerts.Controls.Add(Me.ChkEnableEmailDelivery)
        Me.PageEmailAndAlerts.Controls.Add(Me.TxtMailTo)
        Me.PageEmailAndAlerts.Controls.Add(Me.TxtCC)
        Me.PageEmailAndAlerts.Controls.Add(Me.TxtSubject)
        Me.PageEmailAndAlerts.DescriptionText = "Email and Alerts Options"
        Me.PageEmailAndAlerts.Name = "PageEmailAndAlerts"
        Me.PageEmailAndAlerts.Size = New System.Drawing.Size(826, 373)
        Me.PageEmailAndAlerts.Text = "Email and Alerts Options"
        '
        'LblCC
        '
        Me.LblCC.Location = New System.Drawing.Point(233, 60)
        Me.LblCC.Name = "LblCC"
        Me.LblCC.Size = New System.Drawing.Size(14, 13)
        Me.LblCC.TabIndex = 25
        Me.LblCC.Text = "CC"
        '
        'LblTo
        '
        Me.LblTo.Location = New System.Drawing.Point(233, 17)
        Me.LblTo.Name = "LblTo"
        Me.LblTo.Size = New System.Drawing.Size(12, 13)
        Me.LblTo.TabIndex = 23
        Me.LblTo.Text = "To"
        '
        'LblSubject
        '
        Me.LblSubject.Location = New System.Drawing.Point(233, 103)
        Me.LblSubject.Name = "LblSubject"
        Me.LblSubject.Size = New System.Drawing.Size(36, 13)
        Me.LblSubject.TabIndex = 20
        Me.LblSubject.Text = "Subject"
        '
        'LblBody
        '
        Me.LblBody.Location = New System.Drawing.Point(233, 147)
        Me.LblBody.Name = "LblBody"
        Me.LblBody.Size = New System.Drawing.Size(24, 13)
        Me.LblBody.TabIndex = 19
        Me.LblBody.Text = "Body"
        '
        'TxtBody
        '
        Me.TxtBody.Location = New System.Drawing.Point(233, 167)
        Me.TxtBody.Name = "TxtBody"
        Me.TxtBody.Size = New System.Drawing.Size(581, 172)
        Me.TxtBody.TabIndex = 22
        '
        'LabelControl5
        '
        Me.LabelControl5.Location = New System.Drawing.Point(23, 160)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Size = New System.Drawing.Size(97, 13)
        Me.LabelControl5.TabIndex = 8
        Me.LabelControl5.Text = "Success Alert Profile"
        '
        'CmbSuccessAlertProfile
        '
        Me.CmbSuccessAlertProfile.Location = New System.Drawing.Point(23, 179)
        Me.CmbSuccessAlertProfile.Name = "CmbSuccessAlertProfile"
        Me.CmbSuccessAlertProfile.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbSuccessAlertProfile.Size = New System.Drawing.Size(171, 20)
        Me.CmbSuccessAlertProfile.TabIndex = 5
        '
        'ChkSuccessAlert
        '
        Me.ChkSuccessAlert.Location = New System.Drawing.Point(23, 131)
        Me.ChkSuccessAlert.Name = "ChkSuccessAlert"
        Me.ChkSuccessAlert.Properties.Caption = "Enable Success Alert"
        Me.ChkSuccessAlert.Size = New System.Drawing.Size(126, 20)
        Me.ChkSuccessAlert.TabIndex = 4
        '
        'LabelControl4
        '
        Me.LabelControl4.Location = New System.Drawing.Point(23, 259)
        Me.LabelControl4.Name = "LabelControl4"
        Me.LabelControl4.Size = New System.Drawing.Size(91, 13)
        Me.LabelControl4.TabIndex = 5
        Me.LabelControl4.Text = "Failure Alert Profile"
        '
        'CmbFailureAlertProfile
        '
        Me.CmbFailureAlertProfile.Location = New System.Drawing.Point(23, 278)
        Me.CmbFailureAlertProfile.Name = "CmbFailureAlertProfile"
        Me.CmbFailureAlertProfile.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbFailureAlertProfile.Size = New System.Drawing.Size(171, 20)
        Me.CmbFailureAlertProfile.TabIndex = 3
        '
        'ChkFailureAlert
        '
        Me.ChkFailureAlert.Location = New System.Drawing.Point(23, 230)
        Me.ChkFailureAlert.Name = "ChkFailureAlert"
        Me.ChkFailureAlert.Properties.Caption = "Enable Failure Alert"
        Me.ChkFailureAlert.Size = New System.Drawing.Size(126, 20)
        Me.ChkFailureAlert.TabIndex = 2
        '
        'LabelControl3
        '
        Me.LabelControl3.Location = New System.Drawing.Point(23, 65)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Size = New System.Drawing.Size(99, 13)
        Me.LabelControl3.TabIndex = 2
        Me.LabelControl3.Text = "Email Delivery Profile"
        '
        'CmbEmailDeliveryProfile
        '
        Me.CmbEmailDeliveryProfile.Location = New System.Drawing.Point(23, 84)
        Me.CmbEmailDeliveryProfile.Name = "CmbEmailDeliveryProfile"
        Me.CmbEmailDeliveryProfile.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbEmailDeliveryProfile.Size = New System.Drawing.Size(171, 20)
        Me.CmbEmailDeliveryProfile.TabIndex = 1
        '
        'ChkEnableEmailDelivery
        '
        Me.ChkEnableEmailDelivery.Location = New System.Drawing.Point(23, 36)
        Me.ChkEnableEmailDelivery.Name = "ChkEnableEmailDelivery"
        Me.ChkEnableEmailDelivery.Properties.Caption = "Enable Email Delivery"
        Me.ChkEnableEmailDelivery.Size = New System.Drawing.Size(126, 20)
        Me.ChkEnableEmailDelivery.TabIndex = 0
        '
        'TxtMailTo
        '
        Me.TxtMailTo.Location = New System.Drawing.Point(233, 36)
        Me.TxtMailTo.Name = "TxtMailTo"
        Me.TxtMailTo.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.TxtMailTo.Size = New System.Drawing.Size(581, 20)
        Me.TxtMailTo.TabIndex = 24
        '
        'TxtCC
        '
        Me.TxtCC.Location = New System.Drawing.Point(233, 79)
        Me.TxtCC.Name = "TxtCC"
        Me.TxtCC.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.TxtCC.Size = New System.Drawing.Size(581, 20)
        Me.TxtCC.TabIndex = 26
        '
        'TxtSubject
        '
        Me.TxtSubject.Location = New System.Drawing.Point(233, 123)
        Me.TxtSubject.Name = "TxtSubject"
        Me.TxtSubject.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.TxtSubject.Size = New System.Drawing.Size(581, 20)
        Me.TxtSubject.TabIndex = 21
        '
        'CompletionWizardPage1
        '
        Me.CompletionWizardPage1.Controls.Add(Me.TxtPowerShellText)
        Me.CompletionWizardPage1.Controls.Add(Me.ChkEnablePowerShellPostProcess)
        Me.CompletionWizardPage1.Controls.Add(Me.TxtCommandText)
        Me.CompletionWizardPage1.Controls.Add(Me.ChkEnableCommandPostProcessing)
        Me.CompletionWizardPage1.FinishText = ""
        Me.CompletionWizardPage1.Name = "CompletionWizardPage1"
        Me.CompletionWizardPage1.ProceedText = ""
        Me.CompletionWizardPage1.Size = New System.Drawing.Size(826, 373)
        Me.CompletionWizardPage1.Text = "Enable Post Processing"
        '
        'TxtPowerShellText
        '
        Me.TxtPowerShellText.Location = New System.Drawing.Point(23, 221)
        Me.TxtPowerShellText.Name = "TxtPowerShellText"
        Me.BarManager1.SetPopupContextMenu(Me.TxtPowerShellText, Me.PMCommand)
        Me.TxtPowerShellText.Size = New System.Drawing.Size(611, 142)
        Me.TxtPowerShellText.TabIndex = 3
        '
        'ChkEnablePowerShellPostProcess
        '
        Me.ChkEnablePowerShellPostProcess.Location = New System.Drawing.Point(23, 195)
        Me.ChkEnablePowerShellPostProcess.Name = "ChkEnablePowerShellPostProcess"
        Me.ChkEnablePowerShellPostProcess.Properties.Caption = "Enable PowerShell Post Processing"
        Me.ChkEnablePowerShellPostProcess.Size = New System.Drawing.Size(192, 20)
        Me.ChkEnablePowerShellPostProcess.TabIndex = 2
        '
        'TxtCommandText
        '
        Me.TxtCommandText.Location = New System.Drawing.Point(23, 44)
        Me.TxtCommandText.Name = "TxtCommandText"
        Me.BarManager1.SetPopupContextMenu(Me.TxtCommandText, Me.PMCommand)
        Me.TxtCommandText.Size = New System.Drawing.Size(611, 142)
        Me.TxtCommandText.TabIndex = 1
        '
        'ChkEnableCommandPostProcessing
        '
        Me.ChkEnableCommandPostProcessing.Location = New System.Drawing.Point(23, 18)
        Me.ChkEnableCommandPostProcessing.Name = "ChkEnableCommandPostProcessing"
        Me.ChkEnableCommandPostProcessing.Properties.Caption = "Enable Command Post Processing"
        Me.ChkEnableCommandPostProcessing.Size = New System.Drawing.Size(192, 20)
        Me.ChkEnableCommandPostProcessing.TabIndex = 0
        '
        'WizardPageDetails
        '
        Me.WizardPageDetails.Controls.Add(Me.LblDetailsFilePreview)
        Me.WizardPageDetails.Controls.Add(Me.BtnDetailsDateFormat)
        Me.WizardPageDetails.Controls.Add(Me.BtnDetailExportLocation)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsRTF)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsXLSX)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsImage)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsDOCX)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsText)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsMHT)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsXLS)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsHTML)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsCSV)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsPDF)
        Me.WizardPageDetails.Controls.Add(Me.LabelControl9)
        Me.WizardPageDetails.Controls.Add(Me.TxtDetailsDateFormat)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsAddDateAfter)
        Me.WizardPageDetails.Controls.Add(Me.ChkDetailsAddDateBefore)
        Me.WizardPageDetails.Controls.Add(Me.LabelControl8)
        Me.WizardPageDetails.Controls.Add(Me.LabelControl7)
        Me.WizardPageDetails.Controls.Add(Me.TabControlDetails)
        Me.WizardPageDetails.Controls.Add(Me.TxtDetailsExportLocation)
        Me.WizardPageDetails.Controls.Add(Me.TxtDetailsFileName)
        Me.WizardPageDetails.DescriptionText = "Export options for the Detail Grid"
        Me.WizardPageDetails.Name = "WizardPageDetails"
        Me.WizardPageDetails.Size = New System.Drawing.Size(826, 373)
        Me.WizardPageDetails.Text = "Export options for the Detail Grid"
        '
        'LblDetailsFilePreview
        '
        Me.LblDetailsFilePreview.AutoSizeMode = CType(DevExpress.XtraEditors.LabelAutoSizeMode.Vertical, DevExpress.XtraEditors.LabelAutoSizeMode)
        Me.LblDetailsFilePreview.Location = New System.Drawing.Point(12, 325)
        Me.LblDetailsFilePreview.Name = "LblDetailsFilePreview"
        Me.LblDetailsFilePreview.Size = New System.Drawing.Size(294, 13)
        Me.LblDetailsFilePreview.TabIndex = 17
        Me.LblDetailsFilePreview.Text = "File Name Preview"
        '
        'BtnDetailsDateFormat
        '
        Me.BtnDetailsDateFormat.Location = New System.Drawing.Point(290, 144)
        Me.BtnDetailsDateFormat.Name = "BtnDetailsDateFormat"
        Me.BtnDetailsDateFormat.Size = New System.Drawing.Size(16, 20)
        Me.BtnDetailsDateFormat.TabIndex = 6
        Me.BtnDetailsDateFormat.Text = "..."
        '
        'BtnDetailExportLocation
        '
        Me.BtnDetailExportLocation.Location = New System.Drawing.Point(290, 28)
        Me.BtnDetailExportLocation.Name = "BtnDetailExportLocation"
        Me.BtnDetailExportLocation.Size = New System.Drawing.Size(16, 20)
        Me.BtnDetailExportLocation.TabIndex = 1
        Me.BtnDetailExportLocation.Text = "..."
        '
        'ChkDetailsRTF
        '
        Me.ChkDetailsRTF.Location = New System.Drawing.Point(168, 180)
        Me.ChkDetailsRTF.Name = "ChkDetailsRTF"
        Me.ChkDetailsRTF.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsRTF.TabIndex = 12
        Me.ChkDetailsRTF.Text = "RTF"
        '
        'ChkDetailsXLSX
        '
        Me.ChkDetailsXLSX.Location = New System.Drawing.Point(12, 209)
        Me.ChkDetailsXLSX.Name = "ChkDetailsXLSX"
        Me.ChkDetailsXLSX.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsXLSX.TabIndex = 8
        Me.ChkDetailsXLSX.Text = "XLSX"
        '
        'ChkDetailsImage
        '
        Me.ChkDetailsImage.Location = New System.Drawing.Point(168, 296)
        Me.ChkDetailsImage.Name = "ChkDetailsImage"
        Me.ChkDetailsImage.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsImage.TabIndex = 16
        Me.ChkDetailsImage.Text = "Image"
        '
        'ChkDetailsDOCX
        '
        Me.ChkDetailsDOCX.Location = New System.Drawing.Point(168, 209)
        Me.ChkDetailsDOCX.Name = "ChkDetailsDOCX"
        Me.ChkDetailsDOCX.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsDOCX.TabIndex = 13
        Me.ChkDetailsDOCX.Text = "DOCX"
        '
        'ChkDetailsText
        '
        Me.ChkDetailsText.Location = New System.Drawing.Point(168, 267)
        Me.ChkDetailsText.Name = "ChkDetailsText"
        Me.ChkDetailsText.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsText.TabIndex = 15
        Me.ChkDetailsText.Text = "Text"
        '
        'ChkDetailsMHT
        '
        Me.ChkDetailsMHT.Location = New System.Drawing.Point(12, 296)
        Me.ChkDetailsMHT.Name = "ChkDetailsMHT"
        Me.ChkDetailsMHT.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsMHT.TabIndex = 11
        Me.ChkDetailsMHT.Text = "MHT"
        '
        'ChkDetailsXLS
        '
        Me.ChkDetailsXLS.Location = New System.Drawing.Point(12, 238)
        Me.ChkDetailsXLS.Name = "ChkDetailsXLS"
        Me.ChkDetailsXLS.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsXLS.TabIndex = 9
        Me.ChkDetailsXLS.Text = "XLS"
        '
        'ChkDetailsHTML
        '
        Me.ChkDetailsHTML.Location = New System.Drawing.Point(12, 267)
        Me.ChkDetailsHTML.Name = "ChkDetailsHTML"
        Me.ChkDetailsHTML.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsHTML.TabIndex = 10
        Me.ChkDetailsHTML.Text = "HTML"
        '
        'ChkDetailsCSV
        '
        Me.ChkDetailsCSV.Location = New System.Drawing.Point(168, 238)
        Me.ChkDetailsCSV.Name = "ChkDetailsCSV"
        Me.ChkDetailsCSV.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsCSV.TabIndex = 14
        Me.ChkDetailsCSV.Text = "CSV"
        '
        'ChkDetailsPDF
        '
        Me.ChkDetailsPDF.Location = New System.Drawing.Point(12, 180)
        Me.ChkDetailsPDF.Name = "ChkDetailsPDF"
        Me.ChkDetailsPDF.Size = New System.Drawing.Size(138, 23)
        Me.ChkDetailsPDF.TabIndex = 7
        Me.ChkDetailsPDF.Text = "PDF"
        '
        'LabelControl9
        '
        Me.LabelControl9.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl9.Name = "LabelControl9"
        Me.LabelControl9.Size = New System.Drawing.Size(60, 13)
        Me.LabelControl9.TabIndex = 9
        Me.LabelControl9.Text = "Date Format"
        '
        'TxtDetailsDateFormat
        '
        Me.TxtDetailsDateFormat.Location = New System.Drawing.Point(12, 144)
        Me.TxtDetailsDateFormat.Name = "TxtDetailsDateFormat"
        Me.TxtDetailsDateFormat.Size = New System.Drawing.Size(272, 20)
        Me.TxtDetailsDateFormat.TabIndex = 5
        '
        'ChkDetailsAddDateAfter
        '
        Me.ChkDetailsAddDateAfter.Location = New System.Drawing.Point(168, 99)
        Me.ChkDetailsAddDateAfter.Name = "ChkDetailsAddDateAfter"
        Me.ChkDetailsAddDateAfter.Properties.Caption = "Add Date After"
        Me.ChkDetailsAddDateAfter.Size = New System.Drawing.Size(108, 20)
        Me.ChkDetailsAddDateAfter.TabIndex = 4
        '
        'ChkDetailsAddDateBefore
        '
        Me.ChkDetailsAddDateBefore.Location = New System.Drawing.Point(12, 99)
        Me.ChkDetailsAddDateBefore.Name = "ChkDetailsAddDateBefore"
        Me.ChkDetailsAddDateBefore.Properties.Caption = "Add Date Before"
        Me.ChkDetailsAddDateBefore.Size = New System.Drawing.Size(104, 20)
        Me.ChkDetailsAddDateBefore.TabIndex = 3
        '
        'LabelControl8
        '
        Me.LabelControl8.Location = New System.Drawing.Point(12, 9)
        Me.LabelControl8.Name = "LabelControl8"
        Me.LabelControl8.Size = New System.Drawing.Size(75, 13)
        Me.LabelControl8.TabIndex = 5
        Me.LabelControl8.Text = "Export Location"
        '
        'LabelControl7
        '
        Me.LabelControl7.Location = New System.Drawing.Point(12, 54)
        Me.LabelControl7.Name = "LabelControl7"
        Me.LabelControl7.Size = New System.Drawing.Size(77, 13)
        Me.LabelControl7.TabIndex = 3
        Me.LabelControl7.Text = "Export Filename"
        '
        'TabControlDetails
        '
        Me.TabControlDetails.Location = New System.Drawing.Point(326, 18)
        Me.TabControlDetails.Name = "TabControlDetails"
        Me.TabControlDetails.SelectedTabPage = Me.TabPageDetailsPDF
        Me.TabControlDetails.Size = New System.Drawing.Size(512, 324)
        Me.TabControlDetails.TabIndex = 15
        Me.TabControlDetails.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.TabPageDetailsPDF, Me.TabPageDetailsXLSX, Me.TabPageDetailsXLS, Me.TabPageDetailsHTML, Me.TabPageDetailsMHT, Me.TabPageDetailsRTF, Me.TabPageDetailsDOCX, Me.TabPageDetailsCSV, Me.TabPageDetailsText, Me.TabPageDetailsImage})
        '
        'TabPageDetailsPDF
        '
        Me.TabPageDetailsPDF.Controls.Add(Me.PropertyDescriptionDetailsPDF)
        Me.TabPageDetailsPDF.Controls.Add(Me.PropertyGridDetailsPDF)
        Me.TabPageDetailsPDF.Name = "TabPageDetailsPDF"
        Me.TabPageDetailsPDF.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsPDF.Text = "PDF"
        '
        'PropertyDescriptionDetailsPDF
        '
        Me.PropertyDescriptionDetailsPDF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsPDF.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionDetailsPDF.Name = "PropertyDescriptionDetailsPDF"
        Me.PropertyDescriptionDetailsPDF.PropertyGrid = Me.PropertyGridDetailsPDF
        Me.PropertyDescriptionDetailsPDF.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionDetailsPDF.TabIndex = 1
        Me.PropertyDescriptionDetailsPDF.TabStop = False
        '
        'PropertyGridDetailsPDF
        '
        Me.PropertyGridDetailsPDF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsPDF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsPDF.Name = "PropertyGridDetailsPDF"
        Me.PropertyGridDetailsPDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsPDF.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridDetailsPDF.TabIndex = 0
        '
        'TabPageDetailsXLSX
        '
        Me.TabPageDetailsXLSX.Controls.Add(Me.PropertyDescriptionDetailsXLSX)
        Me.TabPageDetailsXLSX.Controls.Add(Me.PropertyGridDetailsXLSX)
        Me.TabPageDetailsXLSX.Name = "TabPageDetailsXLSX"
        Me.TabPageDetailsXLSX.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsXLSX.Text = "XLSX"
        '
        'PropertyDescriptionDetailsXLSX
        '
        Me.PropertyDescriptionDetailsXLSX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsXLSX.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsXLSX.Name = "PropertyDescriptionDetailsXLSX"
        Me.PropertyDescriptionDetailsXLSX.PropertyGrid = Me.PropertyGridDetailsXLSX
        Me.PropertyDescriptionDetailsXLSX.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionDetailsXLSX.TabIndex = 3
        Me.PropertyDescriptionDetailsXLSX.TabStop = False
        '
        'PropertyGridDetailsXLSX
        '
        Me.PropertyGridDetailsXLSX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsXLSX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsXLSX.Name = "PropertyGridDetailsXLSX"
        Me.PropertyGridDetailsXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsXLSX.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridDetailsXLSX.TabIndex = 2
        '
        'TabPageDetailsXLS
        '
        Me.TabPageDetailsXLS.Controls.Add(Me.PropertyDescriptionDetailsXLS)
        Me.TabPageDetailsXLS.Controls.Add(Me.PropertyGridDetailsXLS)
        Me.TabPageDetailsXLS.Name = "TabPageDetailsXLS"
        Me.TabPageDetailsXLS.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsXLS.Text = "XLS"
        '
        'PropertyDescriptionDetailsXLS
        '
        Me.PropertyDescriptionDetailsXLS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsXLS.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsXLS.Name = "PropertyDescriptionDetailsXLS"
        Me.PropertyDescriptionDetailsXLS.PropertyGrid = Me.PropertyGridDetailsXLS
        Me.PropertyDescriptionDetailsXLS.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionDetailsXLS.TabIndex = 3
        Me.PropertyDescriptionDetailsXLS.TabStop = False
        '
        'PropertyGridDetailsXLS
        '
        Me.PropertyGridDetailsXLS.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsXLS.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsXLS.Name = "PropertyGridDetailsXLS"
        Me.PropertyGridDetailsXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsXLS.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridDetailsXLS.TabIndex = 2
        '
        'TabPageDetailsHTML
        '
        Me.TabPageDetailsHTML.Controls.Add(Me.PropertyDescriptionDetailsHTML)
        Me.TabPageDetailsHTML.Controls.Add(Me.PropertyGridDetailsHTML)
        Me.TabPageDetailsHTML.Name = "TabPageDetailsHTML"
        Me.TabPageDetailsHTML.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsHTML.Text = "HTML"
        '
        'PropertyDescriptionDetailsHTML
        '
        Me.PropertyDescriptionDetailsHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsHTML.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsHTML.Name = "PropertyDescriptionDetailsHTML"
        Me.PropertyDescriptionDetailsHTML.PropertyGrid = Me.PropertyGridDetailsHTML
        Me.PropertyDescriptionDetailsHTML.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionDetailsHTML.TabIndex = 3
        Me.PropertyDescriptionDetailsHTML.TabStop = False
        '
        'PropertyGridDetailsHTML
        '
        Me.PropertyGridDetailsHTML.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsHTML.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsHTML.Name = "PropertyGridDetailsHTML"
        Me.PropertyGridDetailsHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsHTML.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridDetailsHTML.TabIndex = 2
        '
        'TabPageDetailsMHT
        '
        Me.TabPageDetailsMHT.Controls.Add(Me.PropertyDescriptionDetailsMHT)
        Me.TabPageDetailsMHT.Controls.Add(Me.PropertyGridDetailsMHT)
        Me.TabPageDetailsMHT.Name = "TabPageDetailsMHT"
        Me.TabPageDetailsMHT.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsMHT.Text = "MHT"
        '
        'PropertyDescriptionDetailsMHT
        '
        Me.PropertyDescriptionDetailsMHT.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsMHT.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsMHT.Name = "PropertyDescriptionDetailsMHT"
        Me.PropertyDescriptionDetailsMHT.PropertyGrid = Me.PropertyGridDetailsMHT
        Me.PropertyDescriptionDetailsMHT.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionDetailsMHT.TabIndex = 3
        Me.PropertyDescriptionDetailsMHT.TabStop = False
        '
        'PropertyGridDetailsMHT
        '
        Me.PropertyGridDetailsMHT.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsMHT.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsMHT.Name = "PropertyGridDetailsMHT"
        Me.PropertyGridDetailsMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsMHT.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridDetailsMHT.TabIndex = 2
        '
        'TabPageDetailsRTF
        '
        Me.TabPageDetailsRTF.Controls.Add(Me.PropertyDescriptionDetailsRTF)
        Me.TabPageDetailsRTF.Controls.Add(Me.PropertyGridDetailsRTF)
        Me.TabPageDetailsRTF.Name = "TabPageDetailsRTF"
        Me.TabPageDetailsRTF.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsRTF.Text = "RTF"
        '
        'PropertyDescriptionDetailsRTF
        '
        Me.PropertyDescriptionDetailsRTF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsRTF.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsRTF.Name = "PropertyDescriptionDetailsRTF"
        Me.PropertyDescriptionDetailsRTF.PropertyGrid = Me.PropertyGridDetailsRTF
        Me.PropertyDescriptionDetailsRTF.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionDetailsRTF.TabIndex = 3
        Me.PropertyDescriptionDetailsRTF.TabStop = False
        '
        'PropertyGridDetailsRTF
        '
        Me.PropertyGridDetailsRTF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsRTF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsRTF.Name = "PropertyGridDetailsRTF"
        Me.PropertyGridDetailsRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsRTF.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridDetailsRTF.TabIndex = 2
        '
        'TabPageDetailsDOCX
        '
        Me.TabPageDetailsDOCX.Controls.Add(Me.PropertyDescriptionDetailsDOCX)
        Me.TabPageDetailsDOCX.Controls.Add(Me.PropertyGridDetailsDOCX)
        Me.TabPageDetailsDOCX.Name = "TabPageDetailsDOCX"
        Me.TabPageDetailsDOCX.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsDOCX.Text = "DOCX"
        '
        'PropertyDescriptionDetailsDOCX
        '
        Me.PropertyDescriptionDetailsDOCX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsDOCX.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsDOCX.Name = "PropertyDescriptionDetailsDOCX"
        Me.PropertyDescriptionDetailsDOCX.PropertyGrid = Me.PropertyGridDetailsDOCX
    End Sub

End Class
