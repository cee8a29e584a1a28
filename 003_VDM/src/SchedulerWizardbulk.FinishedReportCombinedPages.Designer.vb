Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart5()
        PropertyDescriptionChartPDF.PropertyGrid = PropertyGridChartPDF
        PropertyDescriptionChartPDF.Size = New Size(510, 83)
        PropertyDescriptionChartPDF.TabIndex = 1
        PropertyDescriptionChartPDF.TabStop = False
        PropertyGridChartPDF.Dock = DockStyle.Top
        PropertyGridChartPDF.Location = New Point(0, 0)
        PropertyGridChartPDF.Name = "PropertyGridChartPDF"
        PropertyGridChartPDF.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartPDF.Size = New Size(510, 216)
        PropertyGridChartPDF.TabIndex = 0
        TabPageChartXLSX.Controls.Add(PropertyDescriptionChartXLSX)
        TabPageChartXLSX.Controls.Add(PropertyGridChartXLSX)
        TabPageChartXLSX.Name = "TabPageChartXLSX"
        TabPageChartXLSX.Size = New Size(510, 299)
        TabPageChartXLSX.Text = "XLSX"
        PropertyDescriptionChartXLSX.Dock = DockStyle.Fill
        PropertyDescriptionChartXLSX.Location = New Point(0, 423)
        PropertyDescriptionChartXLSX.Name = "PropertyDescriptionChartXLSX"
        PropertyDescriptionChartXLSX.PropertyGrid = PropertyGridChartXLSX
        PropertyDescriptionChartXLSX.Size = New Size(510, -124)
        PropertyDescriptionChartXLSX.TabIndex = 3
        PropertyDescriptionChartXLSX.TabStop = False
        PropertyGridChartXLSX.Dock = DockStyle.Top
        PropertyGridChartXLSX.Location = New Point(0, 0)
        PropertyGridChartXLSX.Name = "PropertyGridChartXLSX"
        PropertyGridChartXLSX.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartXLSX.Size = New Size(510, 423)
        PropertyGridChartXLSX.TabIndex = 2
        TabPageChartXLS.Controls.Add(PropertyDescriptionChartXLS)
        TabPageChartXLS.Controls.Add(PropertyGridChartXLS)
        TabPageChartXLS.Name = "TabPageChartXLS"
        TabPageChartXLS.Size = New Size(510, 299)
        TabPageChartXLS.Text = "XLS"
        PropertyDescriptionChartXLS.Dock = DockStyle.Fill
        PropertyDescriptionChartXLS.Location = New Point(0, 423)
        PropertyDescriptionChartXLS.Name = "PropertyDescriptionChartXLS"
        PropertyDescriptionChartXLS.PropertyGrid = PropertyGridChartXLS
        PropertyDescriptionChartXLS.Size = New Size(510, -124)
        PropertyDescriptionChartXLS.TabIndex = 3
        PropertyDescriptionChartXLS.TabStop = False
        PropertyGridChartXLS.Dock = DockStyle.Top
        PropertyGridChartXLS.Location = New Point(0, 0)
        PropertyGridChartXLS.Name = "PropertyGridChartXLS"
        PropertyGridChartXLS.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartXLS.Size = New Size(510, 423)
        PropertyGridChartXLS.TabIndex = 2
        TabPageChartHTML.Controls.Add(PropertyDescriptionChartHTML)
        TabPageChartHTML.Controls.Add(PropertyGridChartHTML)
        TabPageChartHTML.Name = "TabPageChartHTML"
        TabPageChartHTML.Size = New Size(510, 299)
        TabPageChartHTML.Text = "HTML"
        PropertyDescriptionChartHTML.Dock = DockStyle.Fill
        PropertyDescriptionChartHTML.Location = New Point(0, 423)
        PropertyDescriptionChartHTML.Name = "PropertyDescriptionChartHTML"
        PropertyDescriptionChartHTML.PropertyGrid = PropertyGridChartHTML
        PropertyDescriptionChartHTML.Size = New Size(510, -124)
        PropertyDescriptionChartHTML.TabIndex = 3
        PropertyDescriptionChartHTML.TabStop = False
        PropertyGridChartHTML.Dock = DockStyle.Top
        PropertyGridChartHTML.Location = New Point(0, 0)
        PropertyGridChartHTML.Name = "PropertyGridChartHTML"
        PropertyGridChartHTML.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartHTML.Size = New Size(510, 423)
        PropertyGridChartHTML.TabIndex = 2
        TabPageChartMHT.Controls.Add(PropertyDescriptionChartMHT)
        TabPageChartMHT.Controls.Add(PropertyGridChartMHT)
        TabPageChartMHT.Name = "TabPageChartMHT"
        TabPageChartMHT.Size = New Size(510, 299)
        TabPageChartMHT.Text = "MHT"
        PropertyDescriptionChartMHT.Dock = DockStyle.Fill
        PropertyDescriptionChartMHT.Location = New Point(0, 423)
        PropertyDescriptionChartMHT.Name = "PropertyDescriptionChartMHT"
        PropertyDescriptionChartMHT.PropertyGrid = PropertyGridChartMHT
        PropertyDescriptionChartMHT.Size = New Size(510, -124)
        PropertyDescriptionChartMHT.TabIndex = 3
        PropertyDescriptionChartMHT.TabStop = False
        PropertyGridChartMHT.Dock = DockStyle.Top
        PropertyGridChartMHT.Location = New Point(0, 0)
        PropertyGridChartMHT.Name = "PropertyGridChartMHT"
        PropertyGridChartMHT.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartMHT.Size = New Size(510, 423)
        PropertyGridChartMHT.TabIndex = 2
        TabPageChartRTF.Controls.Add(PropertyDescriptionChartRTF)
        TabPageChartRTF.Controls.Add(PropertyGridChartRTF)
        TabPageChartRTF.Name = "TabPageChartRTF"
        TabPageChartRTF.Size = New Size(510, 299)
        TabPageChartRTF.Text = "RTF"
        PropertyDescriptionChartRTF.Dock = DockStyle.Fill
        PropertyDescriptionChartRTF.Location = New Point(0, 423)
        PropertyDescriptionChartRTF.Name = "PropertyDescriptionChartRTF"
        PropertyDescriptionChartRTF.PropertyGrid = PropertyGridChartRTF
        PropertyDescriptionChartRTF.Size = New Size(510, -124)
        PropertyDescriptionChartRTF.TabIndex = 3
        PropertyDescriptionChartRTF.TabStop = False
        PropertyGridChartRTF.Dock = DockStyle.Top
        PropertyGridChartRTF.Location = New Point(0, 0)
        PropertyGridChartRTF.Name = "PropertyGridChartRTF"
        PropertyGridChartRTF.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartRTF.Size = New Size(510, 423)
        PropertyGridChartRTF.TabIndex = 2
        TabPageChartDOCX.Controls.Add(PropertyDescriptionChartDOCX)
        TabPageChartDOCX.Controls.Add(PropertyGridChartDOCX)
        TabPageChartDOCX.Name = "TabPageChartDOCX"
        TabPageChartDOCX.Size = New Size(510, 299)
        TabPageChartDOCX.Text = "DOCX"
        PropertyDescriptionChartDOCX.Dock = DockStyle.Fill
        PropertyDescriptionChartDOCX.Location = New Point(0, 423)
        PropertyDescriptionChartDOCX.Name = "PropertyDescriptionChartDOCX"
        PropertyDescriptionChartDOCX.PropertyGrid = PropertyGridChartDOCX
        PropertyDescriptionChartDOCX.Size = New Size(510, -124)
        PropertyDescriptionChartDOCX.TabIndex = 3
        PropertyDescriptionChartDOCX.TabStop = False
        PropertyGridChartDOCX.Dock = DockStyle.Top
        PropertyGridChartDOCX.Location = New Point(0, 0)
        PropertyGridChartDOCX.Name = "PropertyGridChartDOCX"
        PropertyGridChartDOCX.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartDOCX.Size = New Size(510, 423)
        PropertyGridChartDOCX.TabIndex = 2
        TabPageChartCSV.Controls.Add(PropertyDescriptionChartCSV)
        TabPageChartCSV.Controls.Add(PropertyGridChartCSV)
        TabPageChartCSV.Name = "TabPageChartCSV"
        TabPageChartCSV.Size = New Size(510, 299)
        TabPageChartCSV.Text = "CSV"
        PropertyDescriptionChartCSV.Dock = DockStyle.Fill
        PropertyDescriptionChartCSV.Location = New Point(0, 423)
        PropertyDescriptionChartCSV.Name = "PropertyDescriptionChartCSV"
        PropertyDescriptionChartCSV.PropertyGrid = PropertyGridChartCSV
        PropertyDescriptionChartCSV.Size = New Size(510, -124)
        PropertyDescriptionChartCSV.TabIndex = 3
        PropertyDescriptionChartCSV.TabStop = False
        PropertyGridChartCSV.Dock = DockStyle.Top
        PropertyGridChartCSV.Location = New Point(0, 0)
        PropertyGridChartCSV.Name = "PropertyGridChartCSV"
        PropertyGridChartCSV.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartCSV.Size = New Size(510, 423)
        PropertyGridChartCSV.TabIndex = 2
        TabPageChartText.Controls.Add(PropertyDescriptionChartText)
        TabPageChartText.Controls.Add(PropertyGridChartText)
        TabPageChartText.Name = "TabPageChartText"
        TabPageChartText.Size = New Size(510, 299)
        TabPageChartText.Text = "Text"
        PropertyDescriptionChartText.Dock = DockStyle.Fill
        PropertyDescriptionChartText.Location = New Point(0, 423)
        PropertyDescriptionChartText.Name = "PropertyDescriptionChartText"
        PropertyDescriptionChartText.PropertyGrid = PropertyGridChartText
        PropertyDescriptionChartText.Size = New Size(510, -124)
        PropertyDescriptionChartText.TabIndex = 3
        PropertyDescriptionChartText.TabStop = False
        PropertyGridChartText.Dock = DockStyle.Top
        PropertyGridChartText.Location = New Point(0, 0)
        PropertyGridChartText.Name = "PropertyGridChartText"
        PropertyGridChartText.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartText.Size = New Size(510, 423)
        PropertyGridChartText.TabIndex = 2
        TabPageChartImage.Controls.Add(PropertyDescriptionChartImage)
        TabPageChartImage.Controls.Add(PropertyGridChartImage)
        TabPageChartImage.Name = "TabPageChartImage"
        TabPageChartImage.Size = New Size(510, 299)
        TabPageChartImage.Text = "Image"
        PropertyDescriptionChartImage.Dock = DockStyle.Fill
        PropertyDescriptionChartImage.Location = New Point(0, 423)
        PropertyDescriptionChartImage.Name = "PropertyDescriptionChartImage"
        PropertyDescriptionChartImage.PropertyGrid = PropertyGridChartImage
        PropertyDescriptionChartImage.Size = New Size(510, -124)
        PropertyDescriptionChartImage.TabIndex = 3
        PropertyDescriptionChartImage.TabStop = False
        PropertyGridChartImage.Dock = DockStyle.Top
        PropertyGridChartImage.Location = New Point(0, 0)
        PropertyGridChartImage.Name = "PropertyGridChartImage"
        PropertyGridChartImage.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridChartImage.Size = New Size(510, 423)
        PropertyGridChartImage.TabIndex = 2
        TxtChartExportLocation.Location = New Point(12, 28)
        TxtChartExportLocation.Name = "TxtChartExportLocation"
        TxtChartExportLocation.Properties.Buttons.AddRange(New EditorButton() {New EditorButton(ButtonPredefines.Combo)})
        TxtChartExportLocation.Size = New Size(272, 20)
        TxtChartExportLocation.TabIndex = 0
        TxtChartFileName.Location = New Point(12, 73)
        TxtChartFileName.Name = "TxtChartFileName"
        TxtChartFileName.Properties.Buttons.AddRange(New EditorButton() {New EditorButton(ButtonPredefines.Combo)})
        TxtChartFileName.Size = New Size(294, 20)
        TxtChartFileName.TabIndex = 2
        WizardPageFinishedReport.Controls.Add(LblFinishedReportFilePreview)
        WizardPageFinishedReport.Controls.Add(BtnFRDateFormat)
        WizardPageFinishedReport.Controls.Add(BtnFRExportLocation)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportRTF)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportXLSX)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportImage)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportDOCX)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportText)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportMHT)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportXLS)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportHTML)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportCSV)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportPDF)
        WizardPageFinishedReport.Controls.Add(LabelControl22)
        WizardPageFinishedReport.Controls.Add(TxtFinishedReportDateFormat)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportAddDateAfter)
        WizardPageFinishedReport.Controls.Add(ChkFinishedReportAddDateBefore)
        WizardPageFinishedReport.Controls.Add(LabelControl23)
        WizardPageFinishedReport.Controls.Add(LabelControl24)
        WizardPageFinishedReport.Controls.Add(TabControlFinishedReport)
        WizardPageFinishedReport.Controls.Add(TxtFinishedReportExportLocation)
        WizardPageFinishedReport.Controls.Add(TxtFinishedReportFileName)
        WizardPageFinishedReport.DescriptionText = "Export options for the Finished Report"
        WizardPageFinishedReport.Name = "WizardPageFinishedReport"
        WizardPageFinishedReport.Size = New Size(826, 373)
        WizardPageFinishedReport.Text = "Export options for the Finished Report"
        LblFinishedReportFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        LblFinishedReportFilePreview.Location = New Point(12, 325)
        LblFinishedReportFilePreview.Name = "LblFinishedReportFilePreview"
        LblFinishedReportFilePreview.Size = New Size(294, 13)
        LblFinishedReportFilePreview.TabIndex = 105
        LblFinishedReportFilePreview.Text = "File Name Preview"
        BtnFRDateFormat.Location = New Point(290, 144)
        BtnFRDateFormat.Name = "BtnFRDateFormat"
        BtnFRDateFormat.Size = New Size(16, 20)
        BtnFRDateFormat.TabIndex = 6
        BtnFRDateFormat.Text = "..."
        BtnFRExportLocation.Location = New Point(290, 28)
        BtnFRExportLocation.Name = "BtnFRExportLocation"
        BtnFRExportLocation.Size = New Size(16, 20)
        BtnFRExportLocation.TabIndex = 1
        BtnFRExportLocation.Text = "..."
        ChkFinishedReportRTF.Location = New Point(168, 180)
        ChkFinishedReportRTF.Name = "ChkFinishedReportRTF"
        ChkFinishedReportRTF.Size = New Size(138, 23)
        ChkFinishedReportRTF.TabIndex = 12
        ChkFinishedReportRTF.Text = "RTF"
        ChkFinishedReportXLSX.Location = New Point(12, 209)
        ChkFinishedReportXLSX.Name = "ChkFinishedReportXLSX"
        ChkFinishedReportXLSX.Size = New Size(138, 23)
        ChkFinishedReportXLSX.TabIndex = 8
        ChkFinishedReportXLSX.Text = "XLSX"
        ChkFinishedReportImage.Location = New Point(168, 296)
        ChkFinishedReportImage.Name = "ChkFinishedReportImage"
        ChkFinishedReportImage.Size = New Size(138, 23)
        ChkFinishedReportImage.TabIndex = 16
        ChkFinishedReportImage.Text = "Image"
        ChkFinishedReportDOCX.Location = New Point(168, 209)
        ChkFinishedReportDOCX.Name = "ChkFinishedReportDOCX"
        ChkFinishedReportDOCX.Size = New Size(138, 23)
        ChkFinishedReportDOCX.TabIndex = 13
        ChkFinishedReportDOCX.Text = "DOCX"
        ChkFinishedReportText.Location = New Point(168, 267)
        ChkFinishedReportText.Name = "ChkFinishedReportText"
        ChkFinishedReportText.Size = New Size(138, 23)
        ChkFinishedReportText.TabIndex = 15
        ChkFinishedReportText.Text = "Text"
        ChkFinishedReportMHT.Location = New Point(12, 296)
        ChkFinishedReportMHT.Name = "ChkFinishedReportMHT"
        ChkFinishedReportMHT.Size = New Size(138, 23)
        ChkFinishedReportMHT.TabIndex = 11
        ChkFinishedReportMHT.Text = "MHT"
        ChkFinishedReportXLS.Location = New Point(12, 238)
        ChkFinishedReportXLS.Name = "ChkFinishedReportXLS"
        ChkFinishedReportXLS.Size = New Size(138, 23)
        ChkFinishedReportXLS.TabIndex = 9
        ChkFinishedReportXLS.Text = "XLS"
        ChkFinishedReportHTML.Location = New Point(12, 267)
        ChkFinishedReportHTML.Name = "ChkFinishedReportHTML"
        ChkFinishedReportHTML.Size = New Size(138, 23)
        ChkFinishedReportHTML.TabIndex = 10
        ChkFinishedReportHTML.Text = "HTML"
        ChkFinishedReportCSV.Location = New Point(168, 238)
        ChkFinishedReportCSV.Name = "ChkFinishedReportCSV"
        ChkFinishedReportCSV.Size = New Size(138, 23)
        ChkFinishedReportCSV.TabIndex = 14
        ChkFinishedReportCSV.Text = "CSV"
        ChkFinishedReportPDF.Location = New Point(12, 180)
        ChkFinishedReportPDF.Name = "ChkFinishedReportPDF"
        ChkFinishedReportPDF.Size = New Size(138, 23)
        ChkFinishedReportPDF.TabIndex = 7
        ChkFinishedReportPDF.Text = "PDF"
        LabelControl22.Location = New Point(12, 125)
        LabelControl22.Name = "LabelControl22"
        LabelControl22.Size = New Size(60, 13)
        LabelControl22.TabIndex = 104
        LabelControl22.Text = "Date Format"
        TxtFinishedReportDateFormat.Location = New Point(12, 144)
        TxtFinishedReportDateFormat.Name = "TxtFinishedReportDateFormat"
        TxtFinishedReportDateFormat.Size = New Size(272, 20)
        TxtFinishedReportDateFormat.TabIndex = 5
        ChkFinishedReportAddDateAfter.Location = New Point(168, 99)
        ChkFinishedReportAddDateAfter.Name = "ChkFinishedReportAddDateAfter"
        ChkFinishedReportAddDateAfter.Properties.Caption = "Add Date After"
        ChkFinishedReportAddDateAfter.Size = New Size(108, 20)
        ChkFinishedReportAddDateAfter.TabIndex = 4
        ChkFinishedReportAddDateBefore.Location = New Point(12, 99)
        ChkFinishedReportAddDateBefore.Name = "ChkFinishedReportAddDateBefore"
        ChkFinishedReportAddDateBefore.Properties.Caption = "Add Date Before"
        ChkFinishedReportAddDateBefore.Size = New Size(104, 20)
        ChkFinishedReportAddDateBefore.TabIndex = 3
        LabelControl23.Location = New Point(12, 9)
        LabelControl23.Name = "LabelControl23"
        LabelControl23.Size = New Size(75, 13)
        LabelControl23.TabIndex = 100
        LabelControl23.Text = "Export Location"
        LabelControl24.Location = New Point(12, 54)
        LabelControl24.Name = "LabelControl24"
        LabelControl24.Size = New Size(77, 13)
        LabelControl24.TabIndex = 98
        LabelControl24.Text = "Export Filename"
        TabControlFinishedReport.Location = New Point(326, 18)
        TabControlFinishedReport.Name = "TabControlFinishedReport"
        TabControlFinishedReport.SelectedTabPage = TabPageFinishedReportPDF
        TabControlFinishedReport.Size = New Size(512, 324)
        TabControlFinishedReport.TabIndex = 15
        TabControlFinishedReport.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {TabPageFinishedReportPDF, TabPageFinishedReportXLSX, TabPageFinishedReportXLS, TabPageFinishedReportHTML, TabPageFinishedReportMHT, TabPageFinishedReportRTF, TabPageFinishedReportDOCX, TabPageFinishedReportCSV, TabPageFinishedReportText, TabPageFinishedReportImage})
        TabPageFinishedReportPDF.Controls.Add(PropertyDescriptionFinishedReportPDF)
        TabPageFinishedReportPDF.Controls.Add(PropertyGridFinishedReportPDF)
        TabPageFinishedReportPDF.Name = "TabPageFinishedReportPDF"
        TabPageFinishedReportPDF.Size = New Size(510, 299)
        TabPageFinishedReportPDF.Text = "PDF"
        PropertyDescriptionFinishedReportPDF.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportPDF.Location = New Point(0, 216)
        PropertyDescriptionFinishedReportPDF.Name = "PropertyDescriptionFinishedReportPDF"
        PropertyDescriptionFinishedReportPDF.PropertyGrid = PropertyGridFinishedReportPDF
        PropertyDescriptionFinishedReportPDF.Size = New Size(510, 83)
        PropertyDescriptionFinishedReportPDF.TabIndex = 1
        PropertyDescriptionFinishedReportPDF.TabStop = False
        PropertyGridFinishedReportPDF.Dock = DockStyle.Top
        PropertyGridFinishedReportPDF.Location = New Point(0, 0)
        PropertyGridFinishedReportPDF.Name = "PropertyGridFinishedReportPDF"
        PropertyGridFinishedReportPDF.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportPDF.Size = New Size(510, 216)
        PropertyGridFinishedReportPDF.TabIndex = 0
        TabPageFinishedReportXLSX.Controls.Add(PropertyDescriptionFinishedReportXLSX)
        TabPageFinishedReportXLSX.Controls.Add(PropertyGridFinishedReportXLSX)
        TabPageFinishedReportXLSX.Name = "TabPageFinishedReportXLSX"
        TabPageFinishedReportXLSX.Size = New Size(510, 299)
        TabPageFinishedReportXLSX.Text = "XLSX"
        PropertyDescriptionFinishedReportXLSX.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportXLSX.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportXLSX.Name = "PropertyDescriptionFinishedReportXLSX"
        PropertyDescriptionFinishedReportXLSX.PropertyGrid = PropertyGridFinishedReportXLSX
        PropertyDescriptionFinishedReportXLSX.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportXLSX.TabIndex = 3
        PropertyDescriptionFinishedReportXLSX.TabStop = False
        PropertyGridFinishedReportXLSX.Dock = DockStyle.Top
        PropertyGridFinishedReportXLSX.Location = New Point(0, 0)
        PropertyGridFinishedReportXLSX.Name = "PropertyGridFinishedReportXLSX"
        PropertyGridFinishedReportXLSX.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportXLSX.Size = New Size(510, 423)
        PropertyGridFinishedReportXLSX.TabIndex = 2
        TabPageFinishedReportXLS.Controls.Add(PropertyDescriptionFinishedReportXLS)
        TabPageFinishedReportXLS.Controls.Add(PropertyGridFinishedReportXLS)
        TabPageFinishedReportXLS.Name = "TabPageFinishedReportXLS"
        TabPageFinishedReportXLS.Size = New Size(510, 299)
        TabPageFinishedReportXLS.Text = "XLS"
        PropertyDescriptionFinishedReportXLS.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportXLS.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportXLS.Name = "PropertyDescriptionFinishedReportXLS"
        PropertyDescriptionFinishedReportXLS.PropertyGrid = PropertyGridFinishedReportXLS
        PropertyDescriptionFinishedReportXLS.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportXLS.TabIndex = 3
        PropertyDescriptionFinishedReportXLS.TabStop = False
        PropertyGridFinishedReportXLS.Dock = DockStyle.Top
        PropertyGridFinishedReportXLS.Location = New Point(0, 0)
        PropertyGridFinishedReportXLS.Name = "PropertyGridFinishedReportXLS"
        PropertyGridFinishedReportXLS.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportXLS.Size = New Size(510, 423)
        PropertyGridFinishedReportXLS.TabIndex = 2
        TabPageFinishedReportHTML.Controls.Add(PropertyDescriptionFinishedReportHTML)
        TabPageFinishedReportHTML.Controls.Add(PropertyGridFinishedReportHTML)
        TabPageFinishedReportHTML.Name = "TabPageFinishedReportHTML"
        TabPageFinishedReportHTML.Size = New Size(510, 299)
        TabPageFinishedReportHTML.Text = "HTML"
        PropertyDescriptionFinishedReportHTML.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportHTML.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportHTML.Name = "PropertyDescriptionFinishedReportHTML"
        PropertyDescriptionFinishedReportHTML.PropertyGrid = PropertyGridFinishedReportHTML
        PropertyDescriptionFinishedReportHTML.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportHTML.TabIndex = 3
        PropertyDescriptionFinishedReportHTML.TabStop = False
        PropertyGridFinishedReportHTML.Dock = DockStyle.Top
        PropertyGridFinishedReportHTML.Location = New Point(0, 0)
        PropertyGridFinishedReportHTML.Name = "PropertyGridFinishedReportHTML"
        PropertyGridFinishedReportHTML.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportHTML.Size = New Size(510, 423)
        PropertyGridFinishedReportHTML.TabIndex = 2
        TabPageFinishedReportMHT.Controls.Add(PropertyDescriptionFinishedReportMHT)
        TabPageFinishedReportMHT.Controls.Add(PropertyGridFinishedReportMHT)
        TabPageFinishedReportMHT.Name = "TabPageFinishedReportMHT"
        TabPageFinishedReportMHT.Size = New Size(510, 299)
        TabPageFinishedReportMHT.Text = "MHT"
        PropertyDescriptionFinishedReportMHT.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportMHT.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportMHT.Name = "PropertyDescriptionFinishedReportMHT"
        PropertyDescriptionFinishedReportMHT.PropertyGrid = PropertyGridFinishedReportMHT
        PropertyDescriptionFinishedReportMHT.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportMHT.TabIndex = 3
        PropertyDescriptionFinishedReportMHT.TabStop = False
        PropertyGridFinishedReportMHT.Dock = DockStyle.Top
        PropertyGridFinishedReportMHT.Location = New Point(0, 0)
        PropertyGridFinishedReportMHT.Name = "PropertyGridFinishedReportMHT"
        PropertyGridFinishedReportMHT.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportMHT.Size = New Size(510, 423)
        PropertyGridFinishedReportMHT.TabIndex = 2
        TabPageFinishedReportRTF.Controls.Add(PropertyDescriptionFinishedReportRTF)
        TabPageFinishedReportRTF.Controls.Add(PropertyGridFinishedReportRTF)
        TabPageFinishedReportRTF.Name = "TabPageFinishedReportRTF"
        TabPageFinishedReportRTF.Size = New Size(510, 299)
        TabPageFinishedReportRTF.Text = "RTF"
        PropertyDescriptionFinishedReportRTF.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportRTF.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportRTF.Name = "PropertyDescriptionFinishedReportRTF"
        PropertyDescriptionFinishedReportRTF.PropertyGrid = PropertyGridFinishedReportRTF
        PropertyDescriptionFinishedReportRTF.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportRTF.TabIndex = 3
        PropertyDescriptionFinishedReportRTF.TabStop = False
        PropertyGridFinishedReportRTF.Dock = DockStyle.Top
        PropertyGridFinishedReportRTF.Location = New Point(0, 0)
        PropertyGridFinishedReportRTF.Name = "PropertyGridFinishedReportRTF"
        PropertyGridFinishedReportRTF.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportRTF.Size = New Size(510, 423)
        PropertyGridFinishedReportRTF.TabIndex = 2
        TabPageFinishedReportDOCX.Controls.Add(PropertyDescriptionFinishedReportDOCX)
        TabPageFinishedReportDOCX.Controls.Add(PropertyGridFinishedReportDOCX)
        TabPageFinishedReportDOCX.Name = "TabPageFinishedReportDOCX"
        TabPageFinishedReportDOCX.Size = New Size(510, 299)
        TabPageFinishedReportDOCX.Text = "DOCX"
        PropertyDescriptionFinishedReportDOCX.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportDOCX.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportDOCX.Name = "PropertyDescriptionFinishedReportDOCX"
        PropertyDescriptionFinishedReportDOCX.PropertyGrid = PropertyGridFinishedReportDOCX
        PropertyDescriptionFinishedReportDOCX.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportDOCX.TabIndex = 3
        PropertyDescriptionFinishedReportDOCX.TabStop = False
        PropertyGridFinishedReportDOCX.Dock = DockStyle.Top
        PropertyGridFinishedReportDOCX.Location = New Point(0, 0)
        PropertyGridFinishedReportDOCX.Name = "PropertyGridFinishedReportDOCX"
        PropertyGridFinishedReportDOCX.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportDOCX.Size = New Size(510, 423)
        PropertyGridFinishedReportDOCX.TabIndex = 2
        TabPageFinishedReportCSV.Controls.Add(PropertyDescriptionFinishedReportCSV)
        TabPageFinishedReportCSV.Controls.Add(PropertyGridFinishedReportCSV)
        TabPageFinishedReportCSV.Name = "TabPageFinishedReportCSV"
        TabPageFinishedReportCSV.Size = New Size(510, 299)
        TabPageFinishedReportCSV.Text = "CSV"
        PropertyDescriptionFinishedReportCSV.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportCSV.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportCSV.Name = "PropertyDescriptionFinishedReportCSV"
        PropertyDescriptionFinishedReportCSV.PropertyGrid = PropertyGridFinishedReportCSV
        PropertyDescriptionFinishedReportCSV.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportCSV.TabIndex = 3
        PropertyDescriptionFinishedReportCSV.TabStop = False
        PropertyGridFinishedReportCSV.Dock = DockStyle.Top
        PropertyGridFinishedReportCSV.Location = New Point(0, 0)
        PropertyGridFinishedReportCSV.Name = "PropertyGridFinishedReportCSV"
        PropertyGridFinishedReportCSV.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportCSV.Size = New Size(510, 423)
        PropertyGridFinishedReportCSV.TabIndex = 2
        TabPageFinishedReportText.Controls.Add(PropertyDescriptionFinishedReportText)
        TabPageFinishedReportText.Controls.Add(PropertyGridFinishedReportText)
        TabPageFinishedReportText.Name = "TabPageFinishedReportText"
        TabPageFinishedReportText.Size = New Size(510, 299)
        TabPageFinishedReportText.Text = "Text"
        PropertyDescriptionFinishedReportText.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportText.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportText.Name = "PropertyDescriptionFinishedReportText"
        PropertyDescriptionFinishedReportText.PropertyGrid = PropertyGridFinishedReportText
        PropertyDescriptionFinishedReportText.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportText.TabIndex = 3
        PropertyDescriptionFinishedReportText.TabStop = False
        PropertyGridFinishedReportText.Dock = DockStyle.Top
        PropertyGridFinishedReportText.Location = New Point(0, 0)
        PropertyGridFinishedReportText.Name = "PropertyGridFinishedReportText"
        PropertyGridFinishedReportText.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportText.Size = New Size(510, 423)
        PropertyGridFinishedReportText.TabIndex = 2
        TabPageFinishedReportImage.Controls.Add(PropertyDescriptionFinishedReportImage)
        TabPageFinishedReportImage.Controls.Add(PropertyGridFinishedReportImage)
        TabPageFinishedReportImage.Name = "TabPageFinishedReportImage"
        TabPageFinishedReportImage.Size = New Size(510, 299)
        TabPageFinishedReportImage.Text = "Image"
        PropertyDescriptionFinishedReportImage.Dock = DockStyle.Fill
        PropertyDescriptionFinishedReportImage.Location = New Point(0, 423)
        PropertyDescriptionFinishedReportImage.Name = "PropertyDescriptionFinishedReportImage"
        PropertyDescriptionFinishedReportImage.PropertyGrid = PropertyGridFinishedReportImage
        PropertyDescriptionFinishedReportImage.Size = New Size(510, -124)
        PropertyDescriptionFinishedReportImage.TabIndex = 3
        PropertyDescriptionFinishedReportImage.TabStop = False
        PropertyGridFinishedReportImage.Dock = DockStyle.Top
        PropertyGridFinishedReportImage.Location = New Point(0, 0)
        PropertyGridFinishedReportImage.Name = "PropertyGridFinishedReportImage"
        PropertyGridFinishedReportImage.OptionsView.AllowReadOnlyRowAppearance = DefaultBoolean.True
        PropertyGridFinishedReportImage.Size = New Size(510, 423)
        PropertyGridFinishedReportImage.TabIndex = 2
        TxtFinishedReportExportLocation.Location = New Point(12, 28)
        TxtFinishedReportExportLocation.Name = "TxtFinishedReportExportLocation"
        TxtFinishedReportExportLocation.Properties.Buttons.AddRange(New EditorButton() {New EditorButton(ButtonPredefines.Combo)})
        TxtFinishedReportExportLocation.Size = New Size(272, 20)
        TxtFinishedReportExportLocation.TabIndex = 0
        TxtFinishedReportFileName.Location = New Point(12, 73)
        TxtFinishedReportFileName.Name = "TxtFinishedReportFileName"
        TxtFinishedReportFileName.Properties.Buttons.AddRange(New EditorButton() {New EditorButton(ButtonPredefines.Combo)})
        TxtFinishedReportFileName.Size = New Size(294, 20)
        TxtFinishedReportFileName.TabIndex = 2
        WizardPageCombinedExport.Controls.Add(LblCombinedFilePreview)
        WizardPageCombinedExport.Controls.Add(BtnCombinedDateFormat)
        WizardPageCombinedExport.Controls.Add(BtnCombinedExportLocation)
        WizardPageCombinedExport.Controls.Add(LabelControl25)
        WizardPageCombinedExport.Controls.Add(ChkCombinedAddDateAfter)
        WizardPageCombinedExport.Controls.Add(ChkCombinedAddDateBefore)
        WizardPageCombinedExport.Controls.Add(LabelControl26)
        WizardPageCombinedExport.Controls.Add(LabelControl27)
        WizardPageCombinedExport.Controls.Add(LstControls)
        WizardPageCombinedExport.Controls.Add(TxtCombinedExportLocation)
        WizardPageCombinedExport.Controls.Add(TxtCombinedFileName)
        WizardPageCombinedExport.Controls.Add(TxtCombinedDateFormat)
        WizardPageCombinedExport.DescriptionText = "Export options for combined Excel export "
        WizardPageCombinedExport.Name = "WizardPageCombinedExport"
        WizardPageCombinedExport.Size = New Size(826, 373)
        WizardPageCombinedExport.Text = "Export options for combined Excel export (Excel Multi Sheet)"
        LblCombinedFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        LblCombinedFilePreview.Location = New Point(12, 258)
        LblCombinedFilePreview.Name = "LblCombinedFilePreview"
        LblCombinedFilePreview.Size = New Size(294, 13)
        LblCombinedFilePreview.TabIndex = 50
        LblCombinedFilePreview.Text = "File Name Preview"
        BtnCombinedDateFormat.Location = New Point(290, 144)
        BtnCombinedDateFormat.Name = "BtnCombinedDateFormat"
        BtnCombinedDateFormat.Size = New Size(16, 20)
        BtnCombinedDateFormat.TabIndex = 48
        BtnCombinedDateFormat.Text = "..."
        BtnCombinedExportLocation.Location = New Point(290, 28)
        BtnCombinedExportLocation.Name = "BtnCombinedExportLocation"
        BtnCombinedExportLocation.Size = New Size(16, 20)
        BtnCombinedExportLocation.TabIndex = 41
        BtnCombinedExportLocation.Text = "..."
        LabelControl25.Location = New Point(12, 125)
        LabelControl25.Name = "LabelControl25"
        LabelControl25.Size = New Size(60, 13)
        LabelControl25.TabIndex = 49
        LabelControl25.Text = "Date Format"
        ChkCombinedAddDateAfter.Location = New Point(168, 99)
        ChkCombinedAddDateAfter.Name = "ChkCombinedAddDateAfter"
        ChkCombinedAddDateAfter.Properties.Caption = "Add Date After"
        ChkCombinedAddDateAfter.Size = New Size(108, 20)
        ChkCombinedAddDateAfter.TabIndex = 45
    End Sub
End Class
