Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart2()
        TabPageChartPDF.SuspendLayout()
        CType(PropertyGridChartPDF, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartXLSX.SuspendLayout()
        CType(PropertyGridChartXLSX, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartXLS.SuspendLayout()
        CType(PropertyGridChartXLS, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartHTML.SuspendLayout()
        CType(PropertyGridChartHTML, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartMHT.SuspendLayout()
        CType(PropertyGridChartMHT, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartRTF.SuspendLayout()
        CType(PropertyGridChartRTF, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartDOCX.SuspendLayout()
        CType(PropertyGridChartDOCX, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartCSV.SuspendLayout()
        CType(PropertyGridChartCSV, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartText.SuspendLayout()
        CType(PropertyGridChartText, ComponentModel.ISupportInitialize).BeginInit()
        TabPageChartImage.SuspendLayout()
        CType(PropertyGridChartImage, ComponentModel.ISupportInitialize).BeginInit()
        WizardPageFinishedReport.SuspendLayout()
        CType(TxtFinishedReportDateValue.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(TxtFinishedReportDateFormat.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(ChkFinishedReportAddDateAfter.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(ChkFinishedReportAddDateBefore.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(TxtFinishedReportExportLocation.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(TxtFinishedReportFileName.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(TabControlFinishedReport, ComponentModel.ISupportInitialize).BeginInit()
        TabControlFinishedReport.SuspendLayout()
        TabPageFinishedReportPDF.SuspendLayout()
        CType(PropertyGridFinishedReportPDF, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportXLSX.SuspendLayout()
        CType(PropertyGridFinishedReportXLSX, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportXLS.SuspendLayout()
        CType(PropertyGridFinishedReportXLS, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportHTML.SuspendLayout()
        CType(PropertyGridFinishedReportHTML, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportMHT.SuspendLayout()
        CType(PropertyGridFinishedReportMHT, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportRTF.SuspendLayout()
        CType(PropertyGridFinishedReportRTF, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportDOCX.SuspendLayout()
        CType(PropertyGridFinishedReportDOCX, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportCSV.SuspendLayout()
        CType(PropertyGridFinishedReportCSV, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportText.SuspendLayout()
        CType(PropertyGridFinishedReportText, ComponentModel.ISupportInitialize).BeginInit()
        TabPageFinishedReportImage.SuspendLayout()
        CType(PropertyGridFinishedReportImage, ComponentModel.ISupportInitialize).BeginInit()
        WizardPageCombinedExport.SuspendLayout()
        CType(TxtCombinedDateFormat.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(ChkCombinedAddDateAfter.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(ChkCombinedAddDateBefore.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(TxtCombinedExportLocation.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(TxtCombinedFileName.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(LstControls, ComponentModel.ISupportInitialize).BeginInit()
        CType(PMCommand, ComponentModel.ISupportInitialize).BeginInit()
        CType(BarManager1, ComponentModel.ISupportInitialize).BeginInit()
        CType(PMReservedWordSubject, ComponentModel.ISupportInitialize).BeginInit()
        CType(PMReservedWordBody, ComponentModel.ISupportInitialize).BeginInit()
        CType(SVGParametersImageCollection, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        '
        'WizardControl1
        '
        WizardControl1.Controls.Add(WelcomePage)
        WizardControl1.Controls.Add(PageEmailAndAlerts)
        WizardControl1.Controls.Add(CompletionWizardPage1)
        WizardControl1.Controls.Add(WizardPageDetails)
        WizardControl1.Controls.Add(WizardPageSummary)
        WizardControl1.Controls.Add(WizardPagePivot)
        WizardControl1.Controls.Add(WizardPageChart)
        WizardControl1.Controls.Add(WizardPageFinishedReport)
        WizardControl1.Controls.Add(WizardPageCombinedExport)
        WizardControl1.Dock = DockStyle.Fill
        WizardControl1.Name = "WizardControl1"
        WizardControl1.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {WelcomePage, WizardPageCombinedExport, WizardPageDetails, WizardPageSummary, WizardPagePivot, WizardPageChart, WizardPageFinishedReport, PageEmailAndAlerts, CompletionWizardPage1})
        WizardControl1.Size = New Size(886, 540)
        WizardControl1.Text = "Add Execution Wizard"
        WizardControl1.WizardStyle = DevExpress.XtraWizard.WizardStyle.WizardAero
        '
        'WelcomePage
        '
        WelcomePage.Controls.Add(ChkExportDataStorage)
        WelcomePage.Controls.Add(ChkCombinedExport)
        WelcomePage.Controls.Add(ChkInsights)
        WelcomePage.Controls.Add(ChkExportFinishedReport)
        WelcomePage.Controls.Add(ChkExportPivot)
        WelcomePage.Controls.Add(ChkExportSummary)
        WelcomePage.Controls.Add(ChkExportChart)
        WelcomePage.Controls.Add(ChkExportDetails)
        WelcomePage.Controls.Add(CmbConnection)
        WelcomePage.Controls.Add(LabelControl6)
        WelcomePage.Controls.Add(ChkNoDataNoExport)
        WelcomePage.Controls.Add(ChkSeparateSession)
        WelcomePage.Controls.Add(TxtJobName)
        WelcomePage.Controls.Add(LabelControl1)
        WelcomePage.IntroductionText = ""
        WelcomePage.Name = "WelcomePage"
        WelcomePage.Size = New Size(826, 373)
        WelcomePage.Text = "Create a New Job"
        '
        'ChkExportDataStorage
        '
        ChkExportDataStorage.Location = New Point(20, 328)
        ChkExportDataStorage.Name = "ChkExportDataStorage"
        ChkExportDataStorage.Properties.Caption = "Export for Data Storage"
        ChkExportDataStorage.Size = New Size(144, 20)
        ChkExportDataStorage.TabIndex = 12
        '
        'ChkCombinedExport
        '
        ChkCombinedExport.Location = New Point(222, 192)
        ChkCombinedExport.Name = "ChkCombinedExport"
        ChkCombinedExport.Properties.Caption = "Combined Export"
        ChkCombinedExport.Size = New Size(107, 20)
        ChkCombinedExport.TabIndex = 11
        '
        'ChkInsights
        '
        ChkInsights.Location = New Point(20, 295)
        ChkInsights.Name = "ChkInsights"
        ChkInsights.Properties.Caption = "Export for Insights"
        ChkInsights.Size = New Size(117, 20)
        ChkInsights.TabIndex = 8
        '
        'ChkExportFinishedReport
        '
        ChkExportFinishedReport.Location = New Point(20, 261)
        ChkExportFinishedReport.Name = "ChkExportFinishedReport"
        ChkExportFinishedReport.Properties.Caption = "Export Finished Report"
        ChkExportFinishedReport.Size = New Size(144, 20)
        ChkExportFinishedReport.TabIndex = 7
        '
        'ChkExportPivot
        '
        ChkExportPivot.Location = New Point(20, 225)
        ChkExportPivot.Name = "ChkExportPivot"
        ChkExportPivot.Properties.Caption = "Export Pivot Grid"
        ChkExportPivot.Size = New Size(111, 20)
        ChkExportPivot.TabIndex = 5
        '
        'ChkExportSummary
        '
        ChkExportSummary.Location = New Point(20, 159)
        ChkExportSummary.Name = "ChkExportSummary"
        ChkExportSummary.Properties.Caption = "Export Summary Grid"
        ChkExportSummary.Size = New Size(129, 20)
        ChkExportSummary.TabIndex = 3
        '
        'ChkExportChart
        '
        ChkExportChart.Location = New Point(20, 192)
        ChkExportChart.Name = "ChkExportChart"
        ChkExportChart.Properties.Caption = "Export Chart"
        ChkExportChart.Size = New Size(111, 20)
        ChkExportChart.TabIndex = 4
        '
        'ChkExportDetails
        '
        ChkExportDetails.Location = New Point(20, 124)
        ChkExportDetails.Name = "ChkExportDetails"
        ChkExportDetails.Properties.Caption = "Export Detail Grid"
        ChkExportDetails.Size = New Size(111, 20)
        ChkExportDetails.TabIndex = 2
        '
        'CmbConnection
        '
        CmbConnection.Location = New Point(20, 89)
        CmbConnection.Name = "CmbConnection"
        CmbConnection.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        CmbConnection.Size = New Size(794, 20)
        CmbConnection.TabIndex = 1
        '
        'LabelControl6
        '
        LabelControl6.Location = New Point(20, 70)
        LabelControl6.Name = "LabelControl6"
        LabelControl6.Size = New Size(87, 13)
        LabelControl6.TabIndex = 7
        LabelControl6.Text = "Connection Profile"
        '
        'ChkNoDataNoExport
        '
        ChkNoDataNoExport.Location = New Point(222, 124)
        ChkNoDataNoExport.Name = "ChkNoDataNoExport"
        ChkNoDataNoExport.Properties.Caption = "No Data No Export"
        ChkNoDataNoExport.Size = New Size(117, 20)
        ChkNoDataNoExport.TabIndex = 9
        '
        'ChkSeparateSession
        '
        ChkSeparateSession.Location = New Point(222, 159)
        ChkSeparateSession.Name = "ChkSeparateSession"
        ChkSeparateSession.Properties.Caption = "Separate Session"
        ChkSeparateSession.Size = New Size(107, 20)
        ChkSeparateSession.TabIndex = 10
        '
        'TxtJobName
        '
        TxtJobName.Location = New Point(20, 34)
        TxtJobName.Name = "TxtJobName"
        TxtJobName.Size = New Size(794, 20)
        TxtJobName.TabIndex = 0
        '
        'LabelControl1
        '
        LabelControl1.Location = New Point(20, 15)
        LabelControl1.Name = "LabelControl1"
        LabelControl1.Size = New Size(77, 13)
        LabelControl1.TabIndex = 0
        LabelControl1.Text = "Execution Name"
        '
        'PageEmailAndAlerts
        '
        PageEmailAndAlerts.Controls.Add(ChkAIAnalysis)
        PageEmailAndAlerts.Controls.Add(ChkIncludeInJobEmail)
        PageEmailAndAlerts.Controls.Add(ChkEmbedFinishedReport)
        PageEmailAndAlerts.Controls.Add(ChkAttachFile)
        PageEmailAndAlerts.Controls.Add(TxtCC)
        PageEmailAndAlerts.Controls.Add(LblCC)
        PageEmailAndAlerts.Controls.Add(TxtMailTo)
        PageEmailAndAlerts.Controls.Add(LblTo)
        PageEmailAndAlerts.Controls.Add(TxtSubject)
        PageEmailAndAlerts.Controls.Add(LblSubject)
        PageEmailAndAlerts.Controls.Add(LblBody)
        PageEmailAndAlerts.Controls.Add(LabelControl5)
        PageEmailAndAlerts.Controls.Add(CmbSuccessAlertProfile)
        PageEmailAndAlerts.Controls.Add(ChkSuccessAlert)
        PageEmailAndAlerts.Controls.Add(LabelControl4)
        PageEmailAndAlerts.Controls.Add(CmbFailureAlertProfile)
        PageEmailAndAlerts.Controls.Add(ChkFailureAlert)
        PageEmailAndAlerts.Controls.Add(LabelControl3)
        PageEmailAndAlerts.Controls.Add(CmbEmailDeliveryProfile)
        PageEmailAndAlerts.Controls.Add(ChkEnableEmailDelivery)
        PageEmailAndAlerts.Controls.Add(TxtBody)
        PageEmailAndAlerts.DescriptionText = "Email and Alerts Options"
        PageEmailAndAlerts.Name = "PageEmailAndAlerts"
        PageEmailAndAlerts.Size = New Size(826, 373)
        PageEmailAndAlerts.Text = "Email and Alerts Options"
        '
        'ChkAIAnalysis
        '
        ChkAIAnalysis.Location = New Point(23, 80)
        ChkAIAnalysis.Name = "ChkAIAnalysis"
        ChkAIAnalysis.Properties.Caption = "Enable AI Analysis"
        ChkAIAnalysis.Size = New Size(126, 20)
        ChkAIAnalysis.TabIndex = 21
        '
        'ChkIncludeInJobEmail
        '
        ChkIncludeInJobEmail.Location = New Point(23, 32)
        ChkIncludeInJobEmail.Name = "ChkIncludeInJobEmail"
        ChkIncludeInJobEmail.Properties.Caption = "Include in Job Email"
        ChkIncludeInJobEmail.Size = New Size(126, 20)
        ChkIncludeInJobEmail.TabIndex = 20
        '
        'ChkEmbedFinishedReport
        '
        ChkEmbedFinishedReport.Location = New Point(23, 340)
        ChkEmbedFinishedReport.Name = "ChkEmbedFinishedReport"
        ChkEmbedFinishedReport.Properties.Caption = "Embed Finished Report"
        ChkEmbedFinishedReport.Size = New Size(171, 20)
        ChkEmbedFinishedReport.TabIndex = 19
        '
        'ChkAttachFile
        '
        ChkAttachFile.Location = New Point(23, 102)
        ChkAttachFile.Name = "ChkAttachFile"
        ChkAttachFile.Properties.Caption = "Attach File"
        ChkAttachFile.Size = New Size(79, 20)
        ChkAttachFile.TabIndex = 18
        '
        'TxtCC
        '
        TxtCC.Location = New Point(240, 84)
        TxtCC.Name = "TxtCC"
        TxtCC.Size = New Size(581, 20)
        TxtCC.TabIndex = 7
        '
        'LblCC
        '
        LblCC.Location = New Point(240, 65)
        LblCC.Name = "LblCC"
        LblCC.Size = New Size(14, 13)
        LblCC.TabIndex = 17
        LblCC.Text = "CC"
        '
        'TxtMailTo
        '
        TxtMailTo.Location = New Point(240, 41)
        TxtMailTo.Name = "TxtMailTo"
        TxtMailTo.Size = New Size(581, 20)
        TxtMailTo.TabIndex = 6
        '
        'LblTo
        '
        LblTo.Location = New Point(240, 22)
        LblTo.Name = "LblTo"
        LblTo.Size = New Size(12, 13)
        LblTo.TabIndex = 15
        LblTo.Text = "To"
        '
        'TxtSubject
        '
        TxtSubject.Location = New Point(240, 128)
        TxtSubject.Name = "TxtSubject"
        BarManager1.SetPopupContextMenu(TxtSubject, PMReservedWordSubject)
        TxtSubject.Size = New Size(581, 20)
        TxtSubject.TabIndex = 8
        '
        'LblSubject
        '
        LblSubject.Location = New Point(240, 108)
        LblSubject.Name = "LblSubject"
        LblSubject.Size = New Size(36, 13)
        LblSubject.TabIndex = 12
        LblSubject.Text = "Subject"
        '
        'LblBody
        '
        LblBody.Location = New Point(240, 152)
        LblBody.Name = "LblBody"
        LblBody.Size = New Size(24, 13)
        LblBody.TabIndex = 11
        LblBody.Text = "Body"
        '
        'LabelControl5
        '
        LabelControl5.Location = New Point(23, 213)
        LabelControl5.Name = "LabelControl5"
        LabelControl5.Size = New Size(97, 13)
        LabelControl5.TabIndex = 8
        LabelControl5.Text = "Success Alert Profile"
        '
        'CmbSuccessAlertProfile
        '
        CmbSuccessAlertProfile.Location = New Point(23, 232)
        CmbSuccessAlertProfile.Name = "CmbSuccessAlertProfile"
        CmbSuccessAlertProfile.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        CmbSuccessAlertProfile.Size = New Size(171, 20)
        CmbSuccessAlertProfile.TabIndex = 3
        '
        'ChkSuccessAlert
        '
        ChkSuccessAlert.Location = New Point(23, 185)
        ChkSuccessAlert.Name = "ChkSuccessAlert"
        ChkSuccessAlert.Properties.Caption = "Enable Success Alert"
        ChkSuccessAlert.Size = New Size(126, 20)
        ChkSuccessAlert.TabIndex = 2
        '
        'LabelControl4
        '
        LabelControl4.Location = New Point(23, 295)
        LabelControl4.Name = "LabelControl4"
        LabelControl4.Size = New Size(91, 13)
        LabelControl4.TabIndex = 5
        LabelControl4.Text = "Failure Alert Profile"
        '
        'CmbFailureAlertProfile
        '
        CmbFailureAlertProfile.Location = New Point(23, 314)
        CmbFailureAlertProfile.Name = "CmbFailureAlertProfile"
        CmbFailureAlertProfile.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        CmbFailureAlertProfile.Size = New Size(171, 20)
        CmbFailureAlertProfile.TabIndex = 5
        '
        'ChkFailureAlert
        '
        ChkFailureAlert.Location = New Point(23, 265)
        ChkFailureAlert.Name = "ChkFailureAlert"
        ChkFailureAlert.Properties.Caption = "Enable Failure Alert"
        ChkFailureAlert.Size = New Size(126, 20)
        ChkFailureAlert.TabIndex = 4
        '
        'LabelControl3
        '
        LabelControl3.Location = New Point(23, 131)
        LabelControl3.Name = "LabelControl3"
        LabelControl3.Size = New Size(99, 13)
        LabelControl3.TabIndex = 2
        LabelControl3.Text = "Email Delivery Profile"
        '
        'CmbEmailDeliveryProfile
        '
        CmbEmailDeliveryProfile.Location = New Point(23, 150)
        CmbEmailDeliveryProfile.Name = "CmbEmailDeliveryProfile"
        CmbEmailDeliveryProfile.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        CmbEmailDeliveryProfile.Size = New Size(171, 20)
        CmbEmailDeliveryProfile.TabIndex = 1
        '
        'ChkEnableEmailDelivery
        '
        ChkEnableEmailDelivery.Location = New Point(23, 56)
        ChkEnableEmailDelivery.Name = "ChkEnableEmailDelivery"
        ChkEnableEmailDelivery.Properties.Caption = "Enable Email Delivery"
        ChkEnableEmailDelivery.Size = New Size(126, 20)
        ChkEnableEmailDelivery.TabIndex = 0
        '
        'TxtBody
        '
        TxtBody.Location = New Point(240, 171)
        TxtBody.Name = "TxtBody"
        BarManager1.SetPopupContextMenu(TxtBody, PMCommand)
        TxtBody.Size = New Size(581, 189)
        TxtBody.TabIndex = 9
        '
        'CompletionWizardPage1
        '
        CompletionWizardPage1.Controls.Add(TxtPowerShellText)
        CompletionWizardPage1.Controls.Add(ChkEnablePowerShellPostProcess)
        CompletionWizardPage1.Controls.Add(TxtCommandText)
        CompletionWizardPage1.Controls.Add(ChkEnableCommandPostProcessing)
        CompletionWizardPage1.FinishText = ""
        CompletionWizardPage1.Name = "CompletionWizardPage1"
        CompletionWizardPage1.ProceedText = ""
        CompletionWizardPage1.Size = New Size(826, 373)
        CompletionWizardPage1.Text = "Enable Post Processing"
        '
        'TxtPowerShellText
        '
        TxtPowerShellText.Location = New Point(23, 221)
        TxtPowerShellText.Name = "TxtPowerShellText"
        BarManager1.SetPopupContextMenu(TxtPowerShellText, PMCommand)
        TxtPowerShellText.Size = New Size(611, 142)
        TxtPowerShellText.TabIndex = 3
        '
        'ChkEnablePowerShellPostProcess
        '
        ChkEnablePowerShellPostProcess.Location = New Point(23, 195)
        ChkEnablePowerShellPostProcess.Name = "ChkEnablePowerShellPostProcess"
        ChkEnablePowerShellPostProcess.Properties.Caption = "Enable PowerShell Post Processing"
        ChkEnablePowerShellPostProcess.Size = New Size(192, 20)
        ChkEnablePowerShellPostProcess.TabIndex = 2
        '
        'TxtCommandText
        '
        TxtCommandText.Location = New Point(23, 44)
        TxtCommandText.Name = "TxtCommandText"
        BarManager1.SetPopupContextMenu(TxtCommandText, PMCommand)
        TxtCommandText.Size = New Size(611, 142)
        TxtCommandText.TabIndex = 1
        '
        'ChkEnableCommandPostProcessing
        '
        ChkEnableCommandPostProcessing.Location = New Point(23, 18)
        ChkEnableCommandPostProcessing.Name = "ChkEnableCommandPostProcessing"
        ChkEnableCommandPostProcessing.Properties.Caption = "Enable Command Post Processing"
        ChkEnableCommandPostProcessing.Size = New Size(192, 20)
        ChkEnableCommandPostProcessing.TabIndex = 0
        '
        'WizardPageDetails
        '
        WizardPageDetails.Controls.Add(LabelControl2)
        WizardPageDetails.Controls.Add(TxtDetailsDateValue)
        WizardPageDetails.Controls.Add(LblInvalidCharsDetails)
        WizardPageDetails.Controls.Add(LblDetailsFilePreview)
        WizardPageDetails.Controls.Add(BtnDetailsDateFormat)
        WizardPageDetails.Controls.Add(BtnDetailExportLocation)
        WizardPageDetails.Controls.Add(ChkDetailsRTF)
        WizardPageDetails.Controls.Add(ChkDetailsXLSX)
        WizardPageDetails.Controls.Add(ChkDetailsImage)
        WizardPageDetails.Controls.Add(ChkDetailsDOCX)
        WizardPageDetails.Controls.Add(ChkDetailsText)
        WizardPageDetails.Controls.Add(ChkDetailsMHT)
        WizardPageDetails.Controls.Add(ChkDetailsXLS)
        WizardPageDetails.Controls.Add(ChkDetailsHTML)
        WizardPageDetails.Controls.Add(ChkDetailsCSV)
        WizardPageDetails.Controls.Add(ChkDetailsPDF)
        WizardPageDetails.Controls.Add(LabelControl9)
        WizardPageDetails.Controls.Add(TxtDetailsDateFormat)
        WizardPageDetails.Controls.Add(ChkDetailsAddDateAfter)
        WizardPageDetails.Controls.Add(ChkDetailsAddDateBefore)
        WizardPageDetails.Controls.Add(LabelControl8)
        WizardPageDetails.Controls.Add(TxtDetailsExportLocation)
        WizardPageDetails.Controls.Add(LabelControl7)
        WizardPageDetails.Controls.Add(TxtDetailsFileName)
        WizardPageDetails.Controls.Add(TabControlDetails)
        WizardPageDetails.DescriptionText = "Export options for the Detail Grid"
        WizardPageDetails.Name = "WizardPageDetails"
        WizardPageDetails.Size = New Size(826, 373)
        WizardPageDetails.Text = "Export options for the Detail Grid"
        '
        'LabelControl2
        '
        LabelControl2.Location = New Point(12, 125)
        LabelControl2.Name = "LabelControl2"
        LabelControl2.Size = New Size(52, 13)
        LabelControl2.TabIndex = 20
        LabelControl2.Text = "Date Value"
        '
        'TxtDetailsDateValue
        '
        TxtDetailsDateValue.EditValue = "@Date"
        TxtDetailsDateValue.Location = New Point(12, 144)
        TxtDetailsDateValue.Name = "TxtDetailsDateValue"
        TxtDetailsDateValue.Size = New Size(138, 20)
        TxtDetailsDateValue.TabIndex = 5
        '
        'LblInvalidCharsDetails
        '
        LblInvalidCharsDetails.Appearance.ForeColor = Color.Red
        LblInvalidCharsDetails.Appearance.Options.UseForeColor = True
        LblInvalidCharsDetails.Location = New Point(12, 344)
        LblInvalidCharsDetails.Name = "LblInvalidCharsDetails"
        LblInvalidCharsDetails.Size = New Size(166, 13)
        LblInvalidCharsDetails.TabIndex = 19
        LblInvalidCharsDetails.Text = "Invalid Characters: < > : "" / \ | ? *"
        LblInvalidCharsDetails.Visible = False
        '
        'LblDetailsFilePreview
        '
        LblDetailsFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        LblDetailsFilePreview.Location = New Point(12, 325)
        LblDetailsFilePreview.Name = "LblDetailsFilePreview"
        LblDetailsFilePreview.Size = New Size(294, 13)
        LblDetailsFilePreview.TabIndex = 18
        LblDetailsFilePreview.Text = "File Name Preview"
        '
        'BtnDetailsDateFormat
        '
        BtnDetailsDateFormat.Location = New Point(290, 144)
        BtnDetailsDateFormat.Name = "BtnDetailsDateFormat"
        BtnDetailsDateFormat.Size = New Size(16, 20)
        BtnDetailsDateFormat.TabIndex = 7
        BtnDetailsDateFormat.Text = "..."
        '
        'BtnDetailExportLocation
        '
        BtnDetailExportLocation.Location = New Point(290, 28)
        BtnDetailExportLocation.Name = "BtnDetailExportLocation"
        BtnDetailExportLocation.Size = New Size(16, 20)
        BtnDetailExportLocation.TabIndex = 1
        BtnDetailExportLocation.Text = "..."
        '
        'ChkDetailsRTF
        '
        ChkDetailsRTF.Location = New Point(168, 180)
        ChkDetailsRTF.Name = "ChkDetailsRTF"
        ChkDetailsRTF.Size = New Size(138, 23)
        ChkDetailsRTF.TabIndex = 13
        ChkDetailsRTF.Text = "RTF"
        '
        'ChkDetailsXLSX
        '
        ChkDetailsXLSX.Location = New Point(12, 209)
        ChkDetailsXLSX.Name = "ChkDetailsXLSX"
        ChkDetailsXLSX.Size = New Size(138, 23)
        ChkDetailsXLSX.TabIndex = 9
        ChkDetailsXLSX.Text = "XLSX"
        '
        'ChkDetailsImage
        '
        ChkDetailsImage.Location = New Point(168, 296)
        ChkDetailsImage.Name = "ChkDetailsImage"
        ChkDetailsImage.Size = New Size(138, 23)
        ChkDetailsImage.TabIndex = 17
        ChkDetailsImage.Text = "Image"
        '
        'ChkDetailsDOCX
        '
        ChkDetailsDOCX.Location = New Point(168, 209)
        ChkDetailsDOCX.Name = "ChkDetailsDOCX"
        ChkDetailsDOCX.Size = New Size(138, 23)
        ChkDetailsDOCX.TabIndex = 14
        ChkDetailsDOCX.Text = "DOCX"
        '
        'ChkDetailsText
        '
        ChkDetailsText.Location = New Point(168, 267)
        ChkDetailsText.Name = "ChkDetailsText"
        ChkDetailsText.Size = New Size(138, 23)
        ChkDetailsText.TabIndex = 16
        ChkDetailsText.Text = "Text"
        '
        'ChkDetailsMHT
        '
        ChkDetailsMHT.Location = New Point(12, 296)
        ChkDetailsMHT.Name = "ChkDetailsMHT"
        ChkDetailsMHT.Size = New Size(138, 23)
        ChkDetailsMHT.TabIndex = 12
        ChkDetailsMHT.Text = "MHT"
        '
        'ChkDetailsXLS
        '
        ChkDetailsXLS.Location = New Point(12, 238)
        ChkDetailsXLS.Name = "ChkDetailsXLS"
        ChkDetailsXLS.Size = New Size(138, 23)
        ChkDetailsXLS.TabIndex = 10
        ChkDetailsXLS.Text = "XLS"
        '
        'ChkDetailsHTML
        '
        ChkDetailsHTML.Location = New Point(12, 267)
        ChkDetailsHTML.Name = "ChkDetailsHTML"
        ChkDetailsHTML.Size = New Size(138, 23)
        ChkDetailsHTML.TabIndex = 11
        ChkDetailsHTML.Text = "HTML"
        '
        'ChkDetailsCSV
        '
        ChkDetailsCSV.Location = New Point(168, 238)
        ChkDetailsCSV.Name = "ChkDetailsCSV"
        ChkDetailsCSV.Size = New Size(138, 23)
        ChkDetailsCSV.TabIndex = 15
        ChkDetailsCSV.Text = "CSV"
        '
        'ChkDetailsPDF
        '
        ChkDetailsPDF.Location = New Point(12, 180)
        ChkDetailsPDF.Name = "ChkDetailsPDF"
        ChkDetailsPDF.Size = New Size(138, 23)
        ChkDetailsPDF.TabIndex = 8
        ChkDetailsPDF.Text = "PDF"
        '
        'LabelControl9
        '
        LabelControl9.Location = New Point(168, 125)
        LabelControl9.Name = "LabelControl9"
        LabelControl9.Size = New Size(60, 13)
        LabelControl9.TabIndex = 9
        LabelControl9.Text = "Date Format"
        '
        'TxtDetailsDateFormat
        '
        TxtDetailsDateFormat.Location = New Point(168, 144)
        TxtDetailsDateFormat.Name = "TxtDetailsDateFormat"
        TxtDetailsDateFormat.Size = New Size(116, 20)
        TxtDetailsDateFormat.TabIndex = 6
        '
        'ChkDetailsAddDateAfter
        '
        ChkDetailsAddDateAfter.Location = New Point(168, 99)
        ChkDetailsAddDateAfter.Name = "ChkDetailsAddDateAfter"
        ChkDetailsAddDateAfter.Properties.Caption = "Add Date After"
        ChkDetailsAddDateAfter.Size = New Size(108, 20)
        ChkDetailsAddDateAfter.TabIndex = 4
        '
        'ChkDetailsAddDateBefore
        '
        ChkDetailsAddDateBefore.Location = New Point(12, 99)
        ChkDetailsAddDateBefore.Name = "ChkDetailsAddDateBefore"
        ChkDetailsAddDateBefore.Properties.Caption = "Add Date Before"
        ChkDetailsAddDateBefore.Size = New Size(104, 20)
        ChkDetailsAddDateBefore.TabIndex = 3
        '
        'LabelControl8
        '
        LabelControl8.Location = New Point(12, 9)
        LabelControl8.Name = "LabelControl8"
        LabelControl8.Size = New Size(75, 13)
        LabelControl8.TabIndex = 5
        LabelControl8.Text = "Export Location"
        '
        'TxtDetailsExportLocation
        '
        TxtDetailsExportLocation.Location = New Point(12, 28)
        TxtDetailsExportLocation.Name = "TxtDetailsExportLocation"
        TxtDetailsExportLocation.Size = New Size(272, 20)
        TxtDetailsExportLocation.TabIndex = 0
        '
        'LabelControl7
        '
        LabelControl7.Location = New Point(12, 54)
        LabelControl7.Name = "LabelControl7"
        LabelControl7.Size = New Size(77, 13)
        LabelControl7.TabIndex = 3
        LabelControl7.Text = "Export Filename"
        '
        'TxtDetailsFileName
        '
        TxtDetailsFileName.Location = New Point(12, 73)
        TxtDetailsFileName.Name = "TxtDetailsFileName"
        TxtDetailsFileName.Size = New Size(294, 20)
        TxtDetailsFileName.TabIndex = 2
        '
        'TabControlDetails
        '
        TabControlDetails.Location = New Point(326, 18)
        TabControlDetails.Name = "TabControlDetails"
        TabControlDetails.SelectedTabPage = TabPageDetailsPDF
        TabControlDetails.Size = New Size(497, 341)
        TabControlDetails.TabIndex = 20
        TabControlDetails.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {TabPageDetailsPDF, TabPageDetailsXLSX, TabPageDetailsXLS, TabPageDetailsHTML, TabPageDetailsMHT, TabPageDetailsRTF, TabPageDetailsDOCX, TabPageDetailsCSV, TabPageDetailsText, TabPageDetailsImage})
        '
        'TabPageDetailsPDF
        '
        TabPageDetailsPDF.Controls.Add(PropertyDescriptionDetailsPDF)
        TabPageDetailsPDF.Controls.Add(PropertyGridDetailsPDF)
        TabPageDetailsPDF.Name = "TabPageDetailsPDF"
        TabPageDetailsPDF.Size = New Size(495, 316)
        TabPageDetailsPDF.Text = "PDF"
        '
        'PropertyDescriptionDetailsPDF
        '
        PropertyDescriptionDetailsPDF.Dock = DockStyle.Fill
        PropertyDescriptionDetailsPDF.Location = New Point(0, 248)
        PropertyDescriptionDetailsPDF.Name = "PropertyDescriptionDetailsPDF"
        PropertyDescriptionDetailsPDF.PropertyGrid = PropertyGridDetailsPDF
        PropertyDescriptionDetailsPDF.Size = New Size(495, 68)
        PropertyDescriptionDetailsPDF.TabIndex = 0
        PropertyDescriptionDetailsPDF.TabStop = False
        '
        'PropertyGridDetailsPDF
        '
        PropertyGridDetailsPDF.Dock = DockStyle.Top
        PropertyGridDetailsPDF.Location = New Point(0, 0)
        PropertyGridDetailsPDF.Name = "PropertyGridDetailsPDF"
        PropertyGridDetailsPDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsPDF.Size = New Size(495, 248)
        PropertyGridDetailsPDF.TabIndex = 0
        '
        'TabPageDetailsXLSX
        '
        TabPageDetailsXLSX.Controls.Add(PropertyDescriptionDetailsXLSX)
        TabPageDetailsXLSX.Controls.Add(PropertyGridDetailsXLSX)
        TabPageDetailsXLSX.Name = "TabPageDetailsXLSX"
        TabPageDetailsXLSX.Size = New Size(510, 316)
        TabPageDetailsXLSX.Text = "XLSX"
        '
        'PropertyDescriptionDetailsXLSX
        '
        PropertyDescriptionDetailsXLSX.Dock = DockStyle.Fill
        PropertyDescriptionDetailsXLSX.Location = New Point(0, 248)
        PropertyDescriptionDetailsXLSX.Name = "PropertyDescriptionDetailsXLSX"
        PropertyDescriptionDetailsXLSX.PropertyGrid = PropertyGridDetailsXLSX
        PropertyDescriptionDetailsXLSX.Size = New Size(510, 68)
        PropertyDescriptionDetailsXLSX.TabIndex = 3
        PropertyDescriptionDetailsXLSX.TabStop = False
        '
        'PropertyGridDetailsXLSX
        '
        PropertyGridDetailsXLSX.Dock = DockStyle.Top
        PropertyGridDetailsXLSX.Location = New Point(0, 0)
        PropertyGridDetailsXLSX.Name = "PropertyGridDetailsXLSX"
        PropertyGridDetailsXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsXLSX.Size = New Size(510, 248)
        PropertyGridDetailsXLSX.TabIndex = 2
        '
        'TabPageDetailsXLS
        '
        TabPageDetailsXLS.Controls.Add(PropertyDescriptionDetailsXLS)
        TabPageDetailsXLS.Controls.Add(PropertyGridDetailsXLS)
        TabPageDetailsXLS.Name = "TabPageDetailsXLS"
        TabPageDetailsXLS.Size = New Size(510, 316)
        TabPageDetailsXLS.Text = "XLS"
        '
        'PropertyDescriptionDetailsXLS
        '
        PropertyDescriptionDetailsXLS.Dock = DockStyle.Fill
        PropertyDescriptionDetailsXLS.Location = New Point(0, 248)
        PropertyDescriptionDetailsXLS.Name = "PropertyDescriptionDetailsXLS"
        PropertyDescriptionDetailsXLS.PropertyGrid = PropertyGridDetailsXLS
        PropertyDescriptionDetailsXLS.Size = New Size(510, 68)
        PropertyDescriptionDetailsXLS.TabIndex = 3
        PropertyDescriptionDetailsXLS.TabStop = False
        '
        'PropertyGridDetailsXLS
        '
        PropertyGridDetailsXLS.Dock = DockStyle.Top
        PropertyGridDetailsXLS.Location = New Point(0, 0)
        PropertyGridDetailsXLS.Name = "PropertyGridDetailsXLS"
        PropertyGridDetailsXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsXLS.Size = New Size(510, 248)
        PropertyGridDetailsXLS.TabIndex = 2
        '
        'TabPageDetailsHTML
        '
        TabPageDetailsHTML.Controls.Add(PropertyDescriptionDetailsHTML)
        TabPageDetailsHTML.Controls.Add(PropertyGridDetailsHTML)
        TabPageDetailsHTML.Name = "TabPageDetailsHTML"
        TabPageDetailsHTML.Size = New Size(510, 316)
        TabPageDetailsHTML.Text = "HTML"
        '
        'PropertyDescriptionDetailsHTML
        '
        PropertyDescriptionDetailsHTML.Dock = DockStyle.Fill
        PropertyDescriptionDetailsHTML.Location = New Point(0, 248)
        PropertyDescriptionDetailsHTML.Name = "PropertyDescriptionDetailsHTML"
        PropertyDescriptionDetailsHTML.PropertyGrid = PropertyGridDetailsHTML
        PropertyDescriptionDetailsHTML.Size = New Size(510, 68)
        PropertyDescriptionDetailsHTML.TabIndex = 3
        PropertyDescriptionDetailsHTML.TabStop = False
        '
        'PropertyGridDetailsHTML
        '
        PropertyGridDetailsHTML.Cursor = Cursors.Hand
        PropertyGridDetailsHTML.Dock = DockStyle.Top
        PropertyGridDetailsHTML.Location = New Point(0, 0)
        PropertyGridDetailsHTML.Name = "PropertyGridDetailsHTML"
        PropertyGridDetailsHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsHTML.Size = New Size(510, 248)
        PropertyGridDetailsHTML.TabIndex = 2
        '
        'TabPageDetailsMHT
        '
        TabPageDetailsMHT.Controls.Add(PropertyDescriptionDetailsMHT)
        TabPageDetailsMHT.Controls.Add(PropertyGridDetailsMHT)
        TabPageDetailsMHT.Name = "TabPageDetailsMHT"
        TabPageDetailsMHT.Size = New Size(510, 316)
        TabPageDetailsMHT.Text = "MHT"
        '
        'PropertyDescriptionDetailsMHT
        '
        PropertyDescriptionDetailsMHT.Dock = DockStyle.Fill
        PropertyDescriptionDetailsMHT.Location = New Point(0, 248)
        PropertyDescriptionDetailsMHT.Name = "PropertyDescriptionDetailsMHT"
        PropertyDescriptionDetailsMHT.PropertyGrid = PropertyGridDetailsMHT
        PropertyDescriptionDetailsMHT.Size = New Size(510, 68)
        PropertyDescriptionDetailsMHT.TabIndex = 3
        PropertyDescriptionDetailsMHT.TabStop = False
        '
        'PropertyGridDetailsMHT
        '
        PropertyGridDetailsMHT.Cursor = Cursors.Hand
        PropertyGridDetailsMHT.Dock = DockStyle.Top
        PropertyGridDetailsMHT.Location = New Point(0, 0)
        PropertyGridDetailsMHT.Name = "PropertyGridDetailsMHT"
        PropertyGridDetailsMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsMHT.Size = New Size(510, 248)
        PropertyGridDetailsMHT.TabIndex = 2
        '
        'TabPageDetailsRTF
        '
        TabPageDetailsRTF.Controls.Add(PropertyDescriptionDetailsRTF)
        TabPageDetailsRTF.Controls.Add(PropertyGridDetailsRTF)
        TabPageDetailsRTF.Name = "TabPageDetailsRTF"
        TabPageDetailsRTF.Size = New Size(510, 316)
        TabPageDetailsRTF.Text = "RTF"
        '
        'PropertyDescriptionDetailsRTF
        '
        PropertyDescriptionDetailsRTF.Dock = DockStyle.Fill
        PropertyDescriptionDetailsRTF.Location = New Point(0, 248)
        PropertyDescriptionDetailsRTF.Name = "PropertyDescriptionDetailsRTF"
        PropertyDescriptionDetailsRTF.PropertyGrid = PropertyGridDetailsRTF
        PropertyDescriptionDetailsRTF.Size = New Size(510, 68)
        PropertyDescriptionDetailsRTF.TabIndex = 3
        PropertyDescriptionDetailsRTF.TabStop = False
        '
        'PropertyGridDetailsRTF
        '
        PropertyGridDetailsRTF.Dock = DockStyle.Top
        PropertyGridDetailsRTF.Location = New Point(0, 0)
        PropertyGridDetailsRTF.Name = "PropertyGridDetailsRTF"
        PropertyGridDetailsRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsRTF.Size = New Size(510, 248)
        PropertyGridDetailsRTF.TabIndex = 2
        '
        'TabPageDetailsDOCX
        '
        TabPageDetailsDOCX.Controls.Add(PropertyDescriptionDetailsDOCX)
        TabPageDetailsDOCX.Controls.Add(PropertyGridDetailsDOCX)
        TabPageDetailsDOCX.Name = "TabPageDetailsDOCX"
        TabPageDetailsDOCX.Size = New Size(510, 316)
        TabPageDetailsDOCX.Text = "DOCX"
        '
    End Sub

End Class
