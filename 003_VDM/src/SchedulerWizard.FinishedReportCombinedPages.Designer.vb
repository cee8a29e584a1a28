Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart5()
        '
        'ChkFinishedReportMHT
        '
        ChkFinishedReportMHT.Size = New System.Drawing.Size(138, 23)
        ChkFinishedReportMHT.TabIndex = 12
        ChkFinishedReportMHT.Text = "MHT"
        '
        'ChkFinishedReportXLS
        '
        ChkFinishedReportXLS.Location = New System.Drawing.Point(12, 238)
        ChkFinishedReportXLS.Name = "ChkFinishedReportXLS"
        ChkFinishedReportXLS.Size = New System.Drawing.Size(138, 23)
        ChkFinishedReportXLS.TabIndex = 10
        ChkFinishedReportXLS.Text = "XLS"
        '
        'ChkFinishedReportHTML
        '
        ChkFinishedReportHTML.Location = New System.Drawing.Point(12, 267)
        ChkFinishedReportHTML.Name = "ChkFinishedReportHTML"
        ChkFinishedReportHTML.Size = New System.Drawing.Size(138, 23)
        ChkFinishedReportHTML.TabIndex = 11
        ChkFinishedReportHTML.Text = "HTML"
        '
        'ChkFinishedReportCSV
        '
        ChkFinishedReportCSV.Location = New System.Drawing.Point(168, 238)
        ChkFinishedReportCSV.Name = "ChkFinishedReportCSV"
        ChkFinishedReportCSV.Size = New System.Drawing.Size(138, 23)
        ChkFinishedReportCSV.TabIndex = 15
        ChkFinishedReportCSV.Text = "CSV"
        '
        'ChkFinishedReportPDF
        '
        ChkFinishedReportPDF.Location = New System.Drawing.Point(12, 180)
        ChkFinishedReportPDF.Name = "ChkFinishedReportPDF"
        ChkFinishedReportPDF.Size = New System.Drawing.Size(138, 23)
        ChkFinishedReportPDF.TabIndex = 8
        ChkFinishedReportPDF.Text = "PDF"
        '
        'LabelControl22
        '
        LabelControl22.Location = New System.Drawing.Point(168, 125)
        LabelControl22.Name = "LabelControl22"
        LabelControl22.Size = New System.Drawing.Size(60, 13)
        LabelControl22.TabIndex = 104
        LabelControl22.Text = "Date Format"
        '
        'TxtFinishedReportDateFormat
        '
        TxtFinishedReportDateFormat.Location = New System.Drawing.Point(168, 144)
        TxtFinishedReportDateFormat.Name = "TxtFinishedReportDateFormat"
        TxtFinishedReportDateFormat.Size = New System.Drawing.Size(116, 20)
        TxtFinishedReportDateFormat.TabIndex = 6
        '
        'ChkFinishedReportAddDateAfter
        '
        ChkFinishedReportAddDateAfter.Location = New System.Drawing.Point(168, 99)
        ChkFinishedReportAddDateAfter.Name = "ChkFinishedReportAddDateAfter"
        ChkFinishedReportAddDateAfter.Properties.Caption = "Add Date After"
        ChkFinishedReportAddDateAfter.Size = New System.Drawing.Size(108, 20)
        ChkFinishedReportAddDateAfter.TabIndex = 4
        '
        'ChkFinishedReportAddDateBefore
        '
        ChkFinishedReportAddDateBefore.Location = New System.Drawing.Point(12, 99)
        ChkFinishedReportAddDateBefore.Name = "ChkFinishedReportAddDateBefore"
        ChkFinishedReportAddDateBefore.Properties.Caption = "Add Date Before"
        ChkFinishedReportAddDateBefore.Size = New System.Drawing.Size(104, 20)
        ChkFinishedReportAddDateBefore.TabIndex = 3
        '
        'LabelControl23
        '
        LabelControl23.Location = New System.Drawing.Point(12, 9)
        LabelControl23.Name = "LabelControl23"
        LabelControl23.Size = New System.Drawing.Size(75, 13)
        LabelControl23.TabIndex = 100
        LabelControl23.Text = "Export Location"
        '
        'TxtFinishedReportExportLocation
        '
        TxtFinishedReportExportLocation.Location = New System.Drawing.Point(12, 28)
        TxtFinishedReportExportLocation.Name = "TxtFinishedReportExportLocation"
        TxtFinishedReportExportLocation.Size = New System.Drawing.Size(272, 20)
        TxtFinishedReportExportLocation.TabIndex = 0
        '
        'LabelControl24
        '
        LabelControl24.Location = New System.Drawing.Point(12, 54)
        LabelControl24.Name = "LabelControl24"
        LabelControl24.Size = New System.Drawing.Size(77, 13)
        LabelControl24.TabIndex = 98
        LabelControl24.Text = "Export Filename"
        '
        'TxtFinishedReportFileName
        '
        TxtFinishedReportFileName.Location = New System.Drawing.Point(12, 73)
        TxtFinishedReportFileName.Name = "TxtFinishedReportFileName"
        TxtFinishedReportFileName.Size = New System.Drawing.Size(294, 20)
        TxtFinishedReportFileName.TabIndex = 2
        '
        'TabControlFinishedReport
        '
        TabControlFinishedReport.Location = New System.Drawing.Point(326, 18)
        TabControlFinishedReport.Name = "TabControlFinishedReport"
        TabControlFinishedReport.SelectedTabPage = TabPageFinishedReportPDF
        TabControlFinishedReport.Size = New System.Drawing.Size(497, 324)
        TabControlFinishedReport.TabIndex = 20
        TabControlFinishedReport.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {TabPageFinishedReportPDF, TabPageFinishedReportXLSX, TabPageFinishedReportXLS, TabPageFinishedReportHTML, TabPageFinishedReportMHT, TabPageFinishedReportRTF, TabPageFinishedReportDOCX, TabPageFinishedReportCSV, TabPageFinishedReportText, TabPageFinishedReportImage})
        '
        'TabPageFinishedReportPDF
        '
        TabPageFinishedReportPDF.Controls.Add(PropertyDescriptionFinishedReportPDF)
        TabPageFinishedReportPDF.Controls.Add(PropertyGridFinishedReportPDF)
        TabPageFinishedReportPDF.Name = "TabPageFinishedReportPDF"
        TabPageFinishedReportPDF.Size = New System.Drawing.Size(495, 299)
        TabPageFinishedReportPDF.Text = "PDF"
        '
        'PropertyDescriptionFinishedReportPDF
        '
        PropertyDescriptionFinishedReportPDF.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportPDF.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportPDF.Name = "PropertyDescriptionFinishedReportPDF"
        PropertyDescriptionFinishedReportPDF.PropertyGrid = PropertyGridFinishedReportPDF
        PropertyDescriptionFinishedReportPDF.Size = New System.Drawing.Size(495, 83)
        PropertyDescriptionFinishedReportPDF.TabIndex = 1
        PropertyDescriptionFinishedReportPDF.TabStop = False
        '
        'PropertyGridFinishedReportPDF
        '
        PropertyGridFinishedReportPDF.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportPDF.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportPDF.Name = "PropertyGridFinishedReportPDF"
        PropertyGridFinishedReportPDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportPDF.Size = New System.Drawing.Size(495, 216)
        PropertyGridFinishedReportPDF.TabIndex = 0
        '
        'TabPageFinishedReportXLSX
        '
        TabPageFinishedReportXLSX.Controls.Add(PropertyDescriptionFinishedReportXLSX)
        TabPageFinishedReportXLSX.Controls.Add(PropertyGridFinishedReportXLSX)
        TabPageFinishedReportXLSX.Name = "TabPageFinishedReportXLSX"
        TabPageFinishedReportXLSX.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportXLSX.Text = "XLSX"
        '
        'PropertyDescriptionFinishedReportXLSX
        '
        PropertyDescriptionFinishedReportXLSX.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportXLSX.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportXLSX.Name = "PropertyDescriptionFinishedReportXLSX"
        PropertyDescriptionFinishedReportXLSX.PropertyGrid = PropertyGridFinishedReportXLSX
        PropertyDescriptionFinishedReportXLSX.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportXLSX.TabIndex = 3
        PropertyDescriptionFinishedReportXLSX.TabStop = False
        '
        'PropertyGridFinishedReportXLSX
        '
        PropertyGridFinishedReportXLSX.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportXLSX.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportXLSX.Name = "PropertyGridFinishedReportXLSX"
        PropertyGridFinishedReportXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportXLSX.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportXLSX.TabIndex = 2
        '
        'TabPageFinishedReportXLS
        '
        TabPageFinishedReportXLS.Controls.Add(PropertyDescriptionFinishedReportXLS)
        TabPageFinishedReportXLS.Controls.Add(PropertyGridFinishedReportXLS)
        TabPageFinishedReportXLS.Name = "TabPageFinishedReportXLS"
        TabPageFinishedReportXLS.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportXLS.Text = "XLS"
        '
        'PropertyDescriptionFinishedReportXLS
        '
        PropertyDescriptionFinishedReportXLS.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportXLS.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportXLS.Name = "PropertyDescriptionFinishedReportXLS"
        PropertyDescriptionFinishedReportXLS.PropertyGrid = PropertyGridFinishedReportXLS
        PropertyDescriptionFinishedReportXLS.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportXLS.TabIndex = 3
        PropertyDescriptionFinishedReportXLS.TabStop = False
        '
        'PropertyGridFinishedReportXLS
        '
        PropertyGridFinishedReportXLS.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportXLS.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportXLS.Name = "PropertyGridFinishedReportXLS"
        PropertyGridFinishedReportXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportXLS.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportXLS.TabIndex = 2
        '
        'TabPageFinishedReportHTML
        '
        TabPageFinishedReportHTML.Controls.Add(PropertyDescriptionFinishedReportHTML)
        TabPageFinishedReportHTML.Controls.Add(PropertyGridFinishedReportHTML)
        TabPageFinishedReportHTML.Name = "TabPageFinishedReportHTML"
        TabPageFinishedReportHTML.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportHTML.Text = "HTML"
        '
        'PropertyDescriptionFinishedReportHTML
        '
        PropertyDescriptionFinishedReportHTML.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportHTML.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportHTML.Name = "PropertyDescriptionFinishedReportHTML"
        PropertyDescriptionFinishedReportHTML.PropertyGrid = PropertyGridFinishedReportHTML
        PropertyDescriptionFinishedReportHTML.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportHTML.TabIndex = 3
        PropertyDescriptionFinishedReportHTML.TabStop = False
        '
        'PropertyGridFinishedReportHTML
        '
        PropertyGridFinishedReportHTML.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportHTML.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportHTML.Name = "PropertyGridFinishedReportHTML"
        PropertyGridFinishedReportHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportHTML.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportHTML.TabIndex = 2
        '
        'TabPageFinishedReportMHT
        '
        TabPageFinishedReportMHT.Controls.Add(PropertyDescriptionFinishedReportMHT)
        TabPageFinishedReportMHT.Controls.Add(PropertyGridFinishedReportMHT)
        TabPageFinishedReportMHT.Name = "TabPageFinishedReportMHT"
        TabPageFinishedReportMHT.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportMHT.Text = "MHT"
        '
        'PropertyDescriptionFinishedReportMHT
        '
        PropertyDescriptionFinishedReportMHT.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportMHT.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportMHT.Name = "PropertyDescriptionFinishedReportMHT"
        PropertyDescriptionFinishedReportMHT.PropertyGrid = PropertyGridFinishedReportMHT
        PropertyDescriptionFinishedReportMHT.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportMHT.TabIndex = 3
        PropertyDescriptionFinishedReportMHT.TabStop = False
        '
        'PropertyGridFinishedReportMHT
        '
        PropertyGridFinishedReportMHT.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportMHT.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportMHT.Name = "PropertyGridFinishedReportMHT"
        PropertyGridFinishedReportMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportMHT.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportMHT.TabIndex = 2
        '
        'TabPageFinishedReportRTF
        '
        TabPageFinishedReportRTF.Controls.Add(PropertyDescriptionFinishedReportRTF)
        TabPageFinishedReportRTF.Controls.Add(PropertyGridFinishedReportRTF)
        TabPageFinishedReportRTF.Name = "TabPageFinishedReportRTF"
        TabPageFinishedReportRTF.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportRTF.Text = "RTF"
        '
        'PropertyDescriptionFinishedReportRTF
        '
        PropertyDescriptionFinishedReportRTF.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportRTF.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportRTF.Name = "PropertyDescriptionFinishedReportRTF"
        PropertyDescriptionFinishedReportRTF.PropertyGrid = PropertyGridFinishedReportRTF
        PropertyDescriptionFinishedReportRTF.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportRTF.TabIndex = 3
        PropertyDescriptionFinishedReportRTF.TabStop = False
        '
        'PropertyGridFinishedReportRTF
        '
        PropertyGridFinishedReportRTF.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportRTF.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportRTF.Name = "PropertyGridFinishedReportRTF"
        PropertyGridFinishedReportRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportRTF.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportRTF.TabIndex = 2
        '
        'TabPageFinishedReportDOCX
        '
        TabPageFinishedReportDOCX.Controls.Add(PropertyDescriptionFinishedReportDOCX)
        TabPageFinishedReportDOCX.Controls.Add(PropertyGridFinishedReportDOCX)
        TabPageFinishedReportDOCX.Name = "TabPageFinishedReportDOCX"
        TabPageFinishedReportDOCX.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportDOCX.Text = "DOCX"
        '
        'PropertyDescriptionFinishedReportDOCX
        '
        PropertyDescriptionFinishedReportDOCX.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportDOCX.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportDOCX.Name = "PropertyDescriptionFinishedReportDOCX"
        PropertyDescriptionFinishedReportDOCX.PropertyGrid = PropertyGridFinishedReportDOCX
        PropertyDescriptionFinishedReportDOCX.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportDOCX.TabIndex = 3
        PropertyDescriptionFinishedReportDOCX.TabStop = False
        '
        'PropertyGridFinishedReportDOCX
        '
        PropertyGridFinishedReportDOCX.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportDOCX.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportDOCX.Name = "PropertyGridFinishedReportDOCX"
        PropertyGridFinishedReportDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportDOCX.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportDOCX.TabIndex = 2
        '
        'TabPageFinishedReportCSV
        '
        TabPageFinishedReportCSV.Controls.Add(PropertyDescriptionFinishedReportCSV)
        TabPageFinishedReportCSV.Controls.Add(PropertyGridFinishedReportCSV)
        TabPageFinishedReportCSV.Name = "TabPageFinishedReportCSV"
        TabPageFinishedReportCSV.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportCSV.Text = "CSV"
        '
        'PropertyDescriptionFinishedReportCSV
        '
        PropertyDescriptionFinishedReportCSV.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportCSV.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportCSV.Name = "PropertyDescriptionFinishedReportCSV"
        PropertyDescriptionFinishedReportCSV.PropertyGrid = PropertyGridFinishedReportCSV
        PropertyDescriptionFinishedReportCSV.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportCSV.TabIndex = 3
        PropertyDescriptionFinishedReportCSV.TabStop = False
        '
        'PropertyGridFinishedReportCSV
        '
        PropertyGridFinishedReportCSV.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportCSV.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportCSV.Name = "PropertyGridFinishedReportCSV"
        PropertyGridFinishedReportCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportCSV.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportCSV.TabIndex = 2
        '
        'TabPageFinishedReportText
        '
        TabPageFinishedReportText.Controls.Add(PropertyDescriptionFinishedReportText)
        TabPageFinishedReportText.Controls.Add(PropertyGridFinishedReportText)
        TabPageFinishedReportText.Name = "TabPageFinishedReportText"
        TabPageFinishedReportText.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportText.Text = "Text"
        '
        'PropertyDescriptionFinishedReportText
        '
        PropertyDescriptionFinishedReportText.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportText.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportText.Name = "PropertyDescriptionFinishedReportText"
        PropertyDescriptionFinishedReportText.PropertyGrid = PropertyGridFinishedReportText
        PropertyDescriptionFinishedReportText.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportText.TabIndex = 3
        PropertyDescriptionFinishedReportText.TabStop = False
        '
        'PropertyGridFinishedReportText
        '
        PropertyGridFinishedReportText.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportText.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportText.Name = "PropertyGridFinishedReportText"
        PropertyGridFinishedReportText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportText.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportText.TabIndex = 2
        '
        'TabPageFinishedReportImage
        '
        TabPageFinishedReportImage.Controls.Add(PropertyDescriptionFinishedReportImage)
        TabPageFinishedReportImage.Controls.Add(PropertyGridFinishedReportImage)
        TabPageFinishedReportImage.Name = "TabPageFinishedReportImage"
        TabPageFinishedReportImage.Size = New System.Drawing.Size(510, 299)
        TabPageFinishedReportImage.Text = "Image"
        '
        'PropertyDescriptionFinishedReportImage
        '
        PropertyDescriptionFinishedReportImage.Dock = System.Windows.Forms.DockStyle.Fill
        PropertyDescriptionFinishedReportImage.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionFinishedReportImage.Name = "PropertyDescriptionFinishedReportImage"
        PropertyDescriptionFinishedReportImage.PropertyGrid = PropertyGridFinishedReportImage
        PropertyDescriptionFinishedReportImage.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionFinishedReportImage.TabIndex = 3
        PropertyDescriptionFinishedReportImage.TabStop = False
        '
        'PropertyGridFinishedReportImage
        '
        PropertyGridFinishedReportImage.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridFinishedReportImage.Location = New System.Drawing.Point(0, 0)
        PropertyGridFinishedReportImage.Name = "PropertyGridFinishedReportImage"
        PropertyGridFinishedReportImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridFinishedReportImage.Size = New System.Drawing.Size(510, 216)
        PropertyGridFinishedReportImage.TabIndex = 2
        '
        'WizardPageCombinedExport
        '
        WizardPageCombinedExport.Controls.Add(LblCombinedFilePreview)
        WizardPageCombinedExport.Controls.Add(BtnCombinedDateFormat)
        WizardPageCombinedExport.Controls.Add(BtnCombinedExportLocation)
        WizardPageCombinedExport.Controls.Add(LabelControl25)
        WizardPageCombinedExport.Controls.Add(TxtCombinedDateFormat)
        WizardPageCombinedExport.Controls.Add(ChkCombinedAddDateAfter)
        WizardPageCombinedExport.Controls.Add(ChkCombinedAddDateBefore)
        WizardPageCombinedExport.Controls.Add(LabelControl26)
        WizardPageCombinedExport.Controls.Add(TxtCombinedExportLocation)
        WizardPageCombinedExport.Controls.Add(LabelControl27)
        WizardPageCombinedExport.Controls.Add(TxtCombinedFileName)
        WizardPageCombinedExport.Controls.Add(LstControls)
        WizardPageCombinedExport.DescriptionText = "Export options for combined Excel export "
        WizardPageCombinedExport.Name = "WizardPageCombinedExport"
        WizardPageCombinedExport.Size = New System.Drawing.Size(826, 373)
        WizardPageCombinedExport.Text = "Export options for combined Excel export (Excel Multi Sheet)"
        '
        'LblCombinedFilePreview
        '
        LblCombinedFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        LblCombinedFilePreview.Location = New System.Drawing.Point(12, 258)
        LblCombinedFilePreview.Name = "LblCombinedFilePreview"
        LblCombinedFilePreview.Size = New System.Drawing.Size(294, 13)
        LblCombinedFilePreview.TabIndex = 38
        LblCombinedFilePreview.Text = "File Name Preview"
        '
        'BtnCombinedDateFormat
        '
        BtnCombinedDateFormat.Location = New System.Drawing.Point(290, 144)
        BtnCombinedDateFormat.Name = "BtnCombinedDateFormat"
        BtnCombinedDateFormat.Size = New System.Drawing.Size(16, 20)
        BtnCombinedDateFormat.TabIndex = 26
        BtnCombinedDateFormat.Text = "..."
        '
        'BtnCombinedExportLocation
        '
        BtnCombinedExportLocation.Location = New System.Drawing.Point(290, 28)
        BtnCombinedExportLocation.Name = "BtnCombinedExportLocation"
        BtnCombinedExportLocation.Size = New System.Drawing.Size(16, 20)
        BtnCombinedExportLocation.TabIndex = 19
        BtnCombinedExportLocation.Text = "..."
        '
        'LabelControl25
        '
        LabelControl25.Location = New System.Drawing.Point(12, 125)
        LabelControl25.Name = "LabelControl25"
        LabelControl25.Size = New System.Drawing.Size(60, 13)
        LabelControl25.TabIndex = 30
        LabelControl25.Text = "Date Format"
        '
        'TxtCombinedDateFormat
        '
        TxtCombinedDateFormat.Location = New System.Drawing.Point(12, 144)
        TxtCombinedDateFormat.Name = "TxtCombinedDateFormat"
        TxtCombinedDateFormat.Size = New System.Drawing.Size(272, 20)
        TxtCombinedDateFormat.TabIndex = 25
        '
        'ChkCombinedAddDateAfter
        '
        ChkCombinedAddDateAfter.Location = New System.Drawing.Point(168, 99)
        ChkCombinedAddDateAfter.Name = "ChkCombinedAddDateAfter"
        ChkCombinedAddDateAfter.Properties.Caption = "Add Date After"
        ChkCombinedAddDateAfter.Size = New System.Drawing.Size(108, 20)
        ChkCombinedAddDateAfter.TabIndex = 23
        '
        'ChkCombinedAddDateBefore
        '
        ChkCombinedAddDateBefore.Location = New System.Drawing.Point(12, 99)
        ChkCombinedAddDateBefore.Name = "ChkCombinedAddDateBefore"
        ChkCombinedAddDateBefore.Properties.Caption = "Add Date Before"
        ChkCombinedAddDateBefore.Size = New System.Drawing.Size(104, 20)
        ChkCombinedAddDateBefore.TabIndex = 21
        '
        'LabelControl26
        '
        LabelControl26.Location = New System.Drawing.Point(12, 9)
        LabelControl26.Name = "LabelControl26"
        LabelControl26.Size = New System.Drawing.Size(75, 13)
        LabelControl26.TabIndex = 24
        LabelControl26.Text = "Export Location"
        '
        'TxtCombinedExportLocation
        '
        TxtCombinedExportLocation.Location = New System.Drawing.Point(12, 28)
        TxtCombinedExportLocation.Name = "TxtCombinedExportLocation"
        TxtCombinedExportLocation.Size = New System.Drawing.Size(272, 20)
        TxtCombinedExportLocation.TabIndex = 18
        '
        'LabelControl27
        '
        LabelControl27.Location = New System.Drawing.Point(12, 54)
        LabelControl27.Name = "LabelControl27"
        LabelControl27.Size = New System.Drawing.Size(77, 13)
        LabelControl27.TabIndex = 22
        LabelControl27.Text = "Export Filename"
        '
        'TxtCombinedFileName
        '
        TxtCombinedFileName.Location = New System.Drawing.Point(12, 73)
        TxtCombinedFileName.Name = "TxtCombinedFileName"
        TxtCombinedFileName.Size = New System.Drawing.Size(294, 20)
        TxtCombinedFileName.TabIndex = 20
        '
        'LstControls
        '
        LstControls.AllowDrop = True
        LstControls.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        LstControls.CheckOnClick = True
        LstControls.IncrementalSearch = True
        LstControls.Items.AddRange(New DevExpress.XtraEditors.Controls.CheckedListBoxItem() {New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Details", System.Windows.Forms.CheckState.Checked), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Summary"), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Pivot"), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Chart")})
        LstControls.Location = New System.Drawing.Point(12, 170)
        LstControls.Name = "LstControls"
        LstControls.Size = New System.Drawing.Size(279, 82)
        LstControls.TabIndex = 11
        '
        'BarSubItem7
        '
        BarSubItem7.Caption = "Combined Export"
        BarSubItem7.Id = 247
        BarSubItem7.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnCombinedExportFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnCombinedExportFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnCombinedExportFileName)})
        BarSubItem7.Name = "BarSubItem7"
        '
        'BtnCombinedExportFullName
        '
        BtnCombinedExportFullName.Caption = "Full Name"
        BtnCombinedExportFullName.Id = 248
        BtnCombinedExportFullName.Name = "BtnCombinedExportFullName"
        '
        'BtnCombinedExportFilePath
        '
        BtnCombinedExportFilePath.Caption = "File Path"
        BtnCombinedExportFilePath.Id = 249
        BtnCombinedExportFilePath.Name = "BtnCombinedExportFilePath"
        '
        'BtnCombinedExportFileName
        '
        BtnCombinedExportFileName.Caption = "File Name"
        BtnCombinedExportFileName.Id = 250
        BtnCombinedExportFileName.Name = "BtnCombinedExportFileName"
        '
        'PMCommand
        '
        PMCommand.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BarSubItem1), New DevExpress.XtraBars.LinkPersistInfo(BarSubItem2), New DevExpress.XtraBars.LinkPersistInfo(BarSubItem3), New DevExpress.XtraBars.LinkPersistInfo(BarSubItem4), New DevExpress.XtraBars.LinkPersistInfo(BarSubItem6), New DevExpress.XtraBars.LinkPersistInfo(BarSubItem5), New DevExpress.XtraBars.LinkPersistInfo(BarSubItem7), New DevExpress.XtraBars.LinkPersistInfo(BtnAddReservedWordBody)})
        PMCommand.Manager = BarManager1
        PMCommand.Name = "PMCommand"
        '
        'BarSubItem1
        '
        BarSubItem1.Caption = "Details"
        BarSubItem1.Id = 0
        BarSubItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(DetailsPDFMenu), New DevExpress.XtraBars.LinkPersistInfo(DetailsXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(DetailsXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(DetailsRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(DetailsDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(DetailsCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(DetailsImageMenu), New DevExpress.XtraBars.LinkPersistInfo(DetailsTextMenu)})
        BarSubItem1.Name = "BarSubItem1"
        '
        'DetailsPDFMenu
        '
        DetailsPDFMenu.Caption = "PDF"
        DetailsPDFMenu.Id = 6
        DetailsPDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsPDFFullPath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsPDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsPDFFileName)})
        DetailsPDFMenu.Name = "DetailsPDFMenu"
        '
        'BtnDetailsPDFFullPath
        '
        BtnDetailsPDFFullPath.Caption = "Full Name"
        BtnDetailsPDFFullPath.Id = 67
        BtnDetailsPDFFullPath.Name = "BtnDetailsPDFFullPath"
        '
        'BtnDetailsPDFFilePath
        '
        BtnDetailsPDFFilePath.Caption = "File Path"
        BtnDetailsPDFFilePath.Id = 68
        BtnDetailsPDFFilePath.Name = "BtnDetailsPDFFilePath"
        '
        'BtnDetailsPDFFileName
        '
        BtnDetailsPDFFileName.Caption = "File Name"
        BtnDetailsPDFFileName.Id = 69
        BtnDetailsPDFFileName.Name = "BtnDetailsPDFFileName"
        '
        'DetailsXLSXMenu
        '
        DetailsXLSXMenu.Caption = "XLSX"
        DetailsXLSXMenu.Id = 7
        DetailsXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsXLSXFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsXLSXFileName)})
        DetailsXLSXMenu.Name = "DetailsXLSXMenu"
        '
        'BtnDetailsXLSXFullName
        '
        BtnDetailsXLSXFullName.Caption = "Full Name"
        BtnDetailsXLSXFullName.Id = 70
        BtnDetailsXLSXFullName.Name = "BtnDetailsXLSXFullName"
        '
        'BtnDetailsXLSXFilePath
        '
        BtnDetailsXLSXFilePath.Caption = "File Path"
        BtnDetailsXLSXFilePath.Id = 71
        BtnDetailsXLSXFilePath.Name = "BtnDetailsXLSXFilePath"
        '
        'BtnDetailsXLSXFileName
        '
        BtnDetailsXLSXFileName.Caption = "File Name"
        BtnDetailsXLSXFileName.Id = 72
        BtnDetailsXLSXFileName.Name = "BtnDetailsXLSXFileName"
        '
        'DetailsXLSMenu
        '
        DetailsXLSMenu.Caption = "XLS"
        DetailsXLSMenu.Id = 8
        DetailsXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsXLSFileName)})
        DetailsXLSMenu.Name = "DetailsXLSMenu"
        '
        'BtnDetailsXLSFullName
        '
        BtnDetailsXLSFullName.Caption = "Full Name"
        BtnDetailsXLSFullName.Id = 73
        BtnDetailsXLSFullName.Name = "BtnDetailsXLSFullName"
        '
        'BtnDetailsXLSFilePath
        '
        BtnDetailsXLSFilePath.Caption = "File Path"
        BtnDetailsXLSFilePath.Id = 74
        BtnDetailsXLSFilePath.Name = "BtnDetailsXLSFilePath"
        '
        'BtnDetailsXLSFileName
        '
        BtnDetailsXLSFileName.Caption = "File Name"
        BtnDetailsXLSFileName.Id = 75
        BtnDetailsXLSFileName.Name = "BtnDetailsXLSFileName"
        '
        'BtnDetailsHTMLMenu
        '
        BtnDetailsHTMLMenu.Caption = "HTML"
        BtnDetailsHTMLMenu.Id = 9
        BtnDetailsHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsHTMLFileName)})
        BtnDetailsHTMLMenu.Name = "BtnDetailsHTMLMenu"
        '
        'BtnDetailsHTMLFullName
        '
        BtnDetailsHTMLFullName.Caption = "Full Name"
        BtnDetailsHTMLFullName.Id = 76
        BtnDetailsHTMLFullName.Name = "BtnDetailsHTMLFullName"
        '
        'BtnDetailsHTMLFilePath
        '
        BtnDetailsHTMLFilePath.Caption = "File Path"
        BtnDetailsHTMLFilePath.Id = 77
        BtnDetailsHTMLFilePath.Name = "BtnDetailsHTMLFilePath"
        '
        'BtnDetailsHTMLFileName
        '
        BtnDetailsHTMLFileName.Caption = "File Name"
        BtnDetailsHTMLFileName.Id = 78
        BtnDetailsHTMLFileName.Name = "BtnDetailsHTMLFileName"
        '
        'DetailsRTFMenu
        '
        DetailsRTFMenu.Caption = "RTF"
        DetailsRTFMenu.Id = 10
        DetailsRTFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsRTFLFileName)})
        DetailsRTFMenu.Name = "DetailsRTFMenu"
        '
        'BtnDetailsRTFFullName
        '
        BtnDetailsRTFFullName.Caption = "Full Name"
        BtnDetailsRTFFullName.Id = 82
        BtnDetailsRTFFullName.Name = "BtnDetailsRTFFullName"
        '
        'BtnDetailsRTFFilePath
        '
        BtnDetailsRTFFilePath.Caption = "File Path"
        BtnDetailsRTFFilePath.Id = 83
        BtnDetailsRTFFilePath.Name = "BtnDetailsRTFFilePath"
        '
        'BtnDetailsRTFLFileName
        '
        BtnDetailsRTFLFileName.Caption = "File Name"
        BtnDetailsRTFLFileName.Id = 84
        BtnDetailsRTFLFileName.Name = "BtnDetailsRTFLFileName"
        '
        'DetailsDOCXMenu
        '
        DetailsDOCXMenu.Caption = "DOCX"
        DetailsDOCXMenu.Id = 12
        DetailsDOCXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsDOCXFileName)})
        DetailsDOCXMenu.Name = "DetailsDOCXMenu"
        '
        'BtnDetailsDOCXFullName
        '
        BtnDetailsDOCXFullName.Caption = "Full Name"
        BtnDetailsDOCXFullName.Id = 85
        BtnDetailsDOCXFullName.Name = "BtnDetailsDOCXFullName"
        '
        'BtnDetailsDOCXFilePath
        '
        BtnDetailsDOCXFilePath.Caption = "File Path"
        BtnDetailsDOCXFilePath.Id = 86
        BtnDetailsDOCXFilePath.Name = "BtnDetailsDOCXFilePath"
        '
        'BtnDetailsDOCXFileName
        '
        BtnDetailsDOCXFileName.Caption = "File Name"
        BtnDetailsDOCXFileName.Id = 87
        BtnDetailsDOCXFileName.Name = "BtnDetailsDOCXFileName"
        '
        'DetailsCSVMenu
        '
        DetailsCSVMenu.Caption = "CSV"
        DetailsCSVMenu.Id = 13
        DetailsCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsCSVFileName)})
        DetailsCSVMenu.Name = "DetailsCSVMenu"
        '
        'BtnDetailsCSVFullName
        '
        BtnDetailsCSVFullName.Caption = "Full Name"
        BtnDetailsCSVFullName.Id = 88
        BtnDetailsCSVFullName.Name = "BtnDetailsCSVFullName"
        '
        'BtnDetailsCSVFilePath
        '
        BtnDetailsCSVFilePath.Caption = "File Path"
        BtnDetailsCSVFilePath.Id = 89
        BtnDetailsCSVFilePath.Name = "BtnDetailsCSVFilePath"
        '
        'BtnDetailsCSVFileName
        '
        BtnDetailsCSVFileName.Caption = "File Name"
        BtnDetailsCSVFileName.Id = 90
        BtnDetailsCSVFileName.Name = "BtnDetailsCSVFileName"
        '
        'DetailsImageMenu
        '
        DetailsImageMenu.Caption = "Image"
        DetailsImageMenu.Id = 15
        DetailsImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsImageFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsImageFileName)})
        DetailsImageMenu.Name = "DetailsImageMenu"
        '
        'BtnDetailsImageFullName
        '
        BtnDetailsImageFullName.Caption = "Full Name"
        BtnDetailsImageFullName.Id = 94
        BtnDetailsImageFullName.Name = "BtnDetailsImageFullName"
        '
        'BtnDetailsImageFilePath
        '
        BtnDetailsImageFilePath.Caption = "File Path"
        BtnDetailsImageFilePath.Id = 95
        BtnDetailsImageFilePath.Name = "BtnDetailsImageFilePath"
        '
        'BtnDetailsImageFileName
        '
        BtnDetailsImageFileName.Caption = "File Name"
        BtnDetailsImageFileName.Id = 96
        BtnDetailsImageFileName.Name = "BtnDetailsImageFileName"
        '
        'DetailsTextMenu
        '
        DetailsTextMenu.Caption = "Text"
        DetailsTextMenu.Id = 14
        DetailsTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsTextFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnDetailsTextFileName)})
        DetailsTextMenu.Name = "DetailsTextMenu"
        '
        'BtnDetailsTextFullName
        '
        BtnDetailsTextFullName.Caption = "Full Name"
        BtnDetailsTextFullName.Id = 91
        BtnDetailsTextFullName.Name = "BtnDetailsTextFullName"
        '
        'BtnDetailsTextFilePath
        '
        BtnDetailsTextFilePath.Caption = "File Path"
        BtnDetailsTextFilePath.Id = 92
        BtnDetailsTextFilePath.Name = "BtnDetailsTextFilePath"
        '
        'BtnDetailsTextFileName
        '
        BtnDetailsTextFileName.Caption = "File Name"
        BtnDetailsTextFileName.Id = 93
        BtnDetailsTextFileName.Name = "BtnDetailsTextFileName"
        '
        'BarSubItem2
        '
        BarSubItem2.Caption = "Summary"
        BarSubItem2.Id = 1
        BarSubItem2.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(SummaryPDFMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryMHTMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryTextMenu), New DevExpress.XtraBars.LinkPersistInfo(SummaryImageMenu)})
        BarSubItem2.Name = "BarSubItem2"
        '
        'SummaryPDFMenu
        '
        SummaryPDFMenu.Caption = "PDF"
        SummaryPDFMenu.Id = 16
        SummaryPDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryPDFFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryPDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryPDFFileName)})
        SummaryPDFMenu.Name = "SummaryPDFMenu"
        '
        'BtnSummaryPDFFullName
        '
        BtnSummaryPDFFullName.Caption = "Full Name"
        BtnSummaryPDFFullName.Id = 232
        BtnSummaryPDFFullName.Name = "BtnSummaryPDFFullName"
        '
        'BtnSummaryPDFFilePath
        '
        BtnSummaryPDFFilePath.Caption = "File Path"
        BtnSummaryPDFFilePath.Id = 233
        BtnSummaryPDFFilePath.Name = "BtnSummaryPDFFilePath"
        '
        'BtnSummaryPDFFileName
        '
        BtnSummaryPDFFileName.Caption = "File Name"
        BtnSummaryPDFFileName.Id = 234
        BtnSummaryPDFFileName.Name = "BtnSummaryPDFFileName"
        '
        'SummaryXLSXMenu
        '
        SummaryXLSXMenu.Caption = "XLSX"
        SummaryXLSXMenu.Id = 17
        SummaryXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryXLSXFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryXLSXFileName)})
        SummaryXLSXMenu.Name = "SummaryXLSXMenu"
        '
        'BtnSummaryXLSXFullName
        '
        BtnSummaryXLSXFullName.Caption = "Full Name"
        BtnSummaryXLSXFullName.Id = 244
        BtnSummaryXLSXFullName.Name = "BtnSummaryXLSXFullName"
        '
        'BtnSummaryXLSXFilePath
        '
        BtnSummaryXLSXFilePath.Caption = "File Path"
        BtnSummaryXLSXFilePath.Id = 245
        BtnSummaryXLSXFilePath.Name = "BtnSummaryXLSXFilePath"
        '
        'BtnSummaryXLSXFileName
        '
        BtnSummaryXLSXFileName.Caption = "File Name"
        BtnSummaryXLSXFileName.Id = 246
        BtnSummaryXLSXFileName.Name = "BtnSummaryXLSXFileName"
        '
        'SummaryXLSMenu
        '
        SummaryXLSMenu.Caption = "XLS"
        SummaryXLSMenu.Id = 18
        SummaryXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryXLSFileName)})
        SummaryXLSMenu.Name = "SummaryXLSMenu"
        '
        'BtnSummaryXLSFullName
        '
        BtnSummaryXLSFullName.Caption = "Full Name"
        BtnSummaryXLSFullName.Id = 241
        BtnSummaryXLSFullName.Name = "BtnSummaryXLSFullName"
        '
        'BtnSummaryXLSFilePath
        '
        BtnSummaryXLSFilePath.Caption = "File Path"
        BtnSummaryXLSFilePath.Id = 242
        BtnSummaryXLSFilePath.Name = "BtnSummaryXLSFilePath"
        '
        'BtnSummaryXLSFileName
        '
        BtnSummaryXLSFileName.Caption = "File Name"
        BtnSummaryXLSFileName.Id = 243
        BtnSummaryXLSFileName.Name = "BtnSummaryXLSFileName"
        '
        'SummaryHTMLMenu
        '
        SummaryHTMLMenu.Caption = "HTML"
        SummaryHTMLMenu.Id = 19
        SummaryHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryHTMLFileName)})
        SummaryHTMLMenu.Name = "SummaryHTMLMenu"
        '
        'BtnSummaryHTMLFullName
        '
        BtnSummaryHTMLFullName.Caption = "Full Name"
        BtnSummaryHTMLFullName.Id = 223
        BtnSummaryHTMLFullName.Name = "BtnSummaryHTMLFullName"
        '
        'BtnSummaryHTMLFilePath
        '
        BtnSummaryHTMLFilePath.Caption = "File Path"
        BtnSummaryHTMLFilePath.Id = 224
        BtnSummaryHTMLFilePath.Name = "BtnSummaryHTMLFilePath"
        '
        'BtnSummaryHTMLFileName
        '
        BtnSummaryHTMLFileName.Caption = "File Name"
        BtnSummaryHTMLFileName.Id = 225
        BtnSummaryHTMLFileName.Name = "BtnSummaryHTMLFileName"
        '
        'SummaryMHTMenu
        '
        SummaryMHTMenu.Caption = "MHT"
        SummaryMHTMenu.Id = 20
        SummaryMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(BtnSummaryMHTFileName)})
        SummaryMHTMenu.Name = "SummaryMHTMenu"
    End Sub

End Class
