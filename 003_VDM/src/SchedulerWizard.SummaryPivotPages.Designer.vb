Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart3()
        '
        'PropertyDescriptionDetailsDOCX
        '
        PropertyDescriptionDetailsDOCX.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionDetailsDOCX.Location = New System.Drawing.Point(0, 248)
        PropertyDescriptionDetailsDOCX.Name = "PropertyDescriptionDetailsDOCX"
        PropertyDescriptionDetailsDOCX.PropertyGrid = PropertyGridDetailsDOCX
        PropertyDescriptionDetailsDOCX.Size = New System.Drawing.Size(510, 68)
        PropertyDescriptionDetailsDOCX.TabIndex = 3
        PropertyDescriptionDetailsDOCX.TabStop = False
        '
        'PropertyGridDetailsDOCX
        '
        PropertyGridDetailsDOCX.Dock = Windows.Forms.DockStyle.Top
        PropertyGridDetailsDOCX.Location = New System.Drawing.Point(0, 0)
        PropertyGridDetailsDOCX.Name = "PropertyGridDetailsDOCX"
        PropertyGridDetailsDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsDOCX.Size = New System.Drawing.Size(510, 248)
        PropertyGridDetailsDOCX.TabIndex = 2
        '
        'TabPageDetailsCSV
        '
        TabPageDetailsCSV.Controls.Add(PropertyDescriptionDetailsCSV)
        TabPageDetailsCSV.Controls.Add(PropertyGridDetailsCSV)
        TabPageDetailsCSV.Name = "TabPageDetailsCSV"
        TabPageDetailsCSV.Size = New System.Drawing.Size(510, 316)
        TabPageDetailsCSV.Text = "CSV"
        '
        'PropertyDescriptionDetailsCSV
        '
        PropertyDescriptionDetailsCSV.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionDetailsCSV.Location = New System.Drawing.Point(0, 248)
        PropertyDescriptionDetailsCSV.Name = "PropertyDescriptionDetailsCSV"
        PropertyDescriptionDetailsCSV.PropertyGrid = PropertyGridDetailsCSV
        PropertyDescriptionDetailsCSV.Size = New System.Drawing.Size(510, 68)
        PropertyDescriptionDetailsCSV.TabIndex = 3
        PropertyDescriptionDetailsCSV.TabStop = False
        '
        'PropertyGridDetailsCSV
        '
        PropertyGridDetailsCSV.Cursor = Windows.Forms.Cursors.Hand
        PropertyGridDetailsCSV.Dock = Windows.Forms.DockStyle.Top
        PropertyGridDetailsCSV.Location = New System.Drawing.Point(0, 0)
        PropertyGridDetailsCSV.Name = "PropertyGridDetailsCSV"
        PropertyGridDetailsCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsCSV.Size = New System.Drawing.Size(510, 248)
        PropertyGridDetailsCSV.TabIndex = 2
        '
        'TabPageDetailsText
        '
        TabPageDetailsText.Controls.Add(PropertyDescriptionDetailsText)
        TabPageDetailsText.Controls.Add(PropertyGridDetailsText)
        TabPageDetailsText.Name = "TabPageDetailsText"
        TabPageDetailsText.Size = New System.Drawing.Size(510, 316)
        TabPageDetailsText.Text = "Text"
        '
        'PropertyDescriptionDetailsText
        '
        PropertyDescriptionDetailsText.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionDetailsText.Location = New System.Drawing.Point(0, 248)
        PropertyDescriptionDetailsText.Name = "PropertyDescriptionDetailsText"
        PropertyDescriptionDetailsText.PropertyGrid = PropertyGridDetailsText
        PropertyDescriptionDetailsText.Size = New System.Drawing.Size(510, 68)
        PropertyDescriptionDetailsText.TabIndex = 3
        PropertyDescriptionDetailsText.TabStop = False
        '
        'PropertyGridDetailsText
        '
        PropertyGridDetailsText.Dock = Windows.Forms.DockStyle.Top
        PropertyGridDetailsText.Location = New System.Drawing.Point(0, 0)
        PropertyGridDetailsText.Name = "PropertyGridDetailsText"
        PropertyGridDetailsText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsText.Size = New System.Drawing.Size(510, 248)
        PropertyGridDetailsText.TabIndex = 2
        '
        'TabPageDetailsImage
        '
        TabPageDetailsImage.Controls.Add(PropertyDescriptionDetailsImage)
        TabPageDetailsImage.Controls.Add(PropertyGridDetailsImage)
        TabPageDetailsImage.Name = "TabPageDetailsImage"
        TabPageDetailsImage.PageVisible = False
        TabPageDetailsImage.Size = New System.Drawing.Size(510, 316)
        TabPageDetailsImage.Text = "Image"
        '
        'PropertyDescriptionDetailsImage
        '
        PropertyDescriptionDetailsImage.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionDetailsImage.Location = New System.Drawing.Point(0, 248)
        PropertyDescriptionDetailsImage.Name = "PropertyDescriptionDetailsImage"
        PropertyDescriptionDetailsImage.PropertyGrid = PropertyGridDetailsImage
        PropertyDescriptionDetailsImage.Size = New System.Drawing.Size(510, 68)
        PropertyDescriptionDetailsImage.TabIndex = 3
        PropertyDescriptionDetailsImage.TabStop = False
        '
        'PropertyGridDetailsImage
        '
        PropertyGridDetailsImage.Dock = Windows.Forms.DockStyle.Top
        PropertyGridDetailsImage.Location = New System.Drawing.Point(0, 0)
        PropertyGridDetailsImage.Name = "PropertyGridDetailsImage"
        PropertyGridDetailsImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsImage.Size = New System.Drawing.Size(510, 248)
        PropertyGridDetailsImage.TabIndex = 2
        '
        'WizardPageSummary
        '
        WizardPageSummary.Controls.Add(Me.LabelControl19)
        WizardPageSummary.Controls.Add(Me.TxtSummaryDateValue)
        WizardPageSummary.Controls.Add(LblInvalidCharsSummary)
        WizardPageSummary.Controls.Add(LblSummaryFilePreview)
        WizardPageSummary.Controls.Add(BtnSummaryDateFormat)
        WizardPageSummary.Controls.Add(BtnSummaryExportLocation)
        WizardPageSummary.Controls.Add(ChkSummaryRTF)
        WizardPageSummary.Controls.Add(ChkSummaryXLSX)
        WizardPageSummary.Controls.Add(ChkSummaryImage)
        WizardPageSummary.Controls.Add(ChkSummaryDOCX)
        WizardPageSummary.Controls.Add(ChkSummaryText)
        WizardPageSummary.Controls.Add(ChkSummaryMHT)
        WizardPageSummary.Controls.Add(ChkSummaryXLS)
        WizardPageSummary.Controls.Add(ChkSummaryHTML)
        WizardPageSummary.Controls.Add(ChkSummaryCSV)
        WizardPageSummary.Controls.Add(ChkSummaryPDF)
        WizardPageSummary.Controls.Add(LabelControl10)
        WizardPageSummary.Controls.Add(TxtSummaryDateFormat)
        WizardPageSummary.Controls.Add(ChkSummaryAddDateAfter)
        WizardPageSummary.Controls.Add(ChkSummaryAddDateBefore)
        WizardPageSummary.Controls.Add(LabelControl11)
        WizardPageSummary.Controls.Add(TxtSummaryExportLocation)
        WizardPageSummary.Controls.Add(LabelControl12)
        WizardPageSummary.Controls.Add(TxtSummaryFileName)
        WizardPageSummary.Controls.Add(TabControlSummary)
        WizardPageSummary.DescriptionText = "Export options for the Summary Grid"
        WizardPageSummary.Name = "WizardPageSummary"
        WizardPageSummary.Size = New System.Drawing.Size(826, 373)
        WizardPageSummary.Text = "Export options for the Summary Grid"
        '
        'LabelControl19
        '
        Me.LabelControl19.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl19.Name = "LabelControl19"
        Me.LabelControl19.Size = New System.Drawing.Size(52, 13)
        Me.LabelControl19.TabIndex = 32
        Me.LabelControl19.Text = "Date Value"
        '
        'TxtSummaryDateValue
        '
        Me.TxtSummaryDateValue.EditValue = "@Date"
        Me.TxtSummaryDateValue.Location = New System.Drawing.Point(12, 144)
        Me.TxtSummaryDateValue.Name = "TxtSummaryDateValue"
        Me.TxtSummaryDateValue.Size = New System.Drawing.Size(138, 20)
        Me.TxtSummaryDateValue.TabIndex = 5
        '
        'LblInvalidCharsSummary
        '
        LblInvalidCharsSummary.Appearance.ForeColor = System.Drawing.Color.Red
        LblInvalidCharsSummary.Appearance.Options.UseForeColor = True
        LblInvalidCharsSummary.Location = New System.Drawing.Point(12, 344)
        LblInvalidCharsSummary.Name = "LblInvalidCharsSummary"
        LblInvalidCharsSummary.Size = New System.Drawing.Size(166, 13)
        LblInvalidCharsSummary.TabIndex = 19
        LblInvalidCharsSummary.Text = "Invalid Characters: < > : "" / \ | ? *"
        LblInvalidCharsSummary.Visible = False
        '
        'LblSummaryFilePreview
        '
        LblSummaryFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        LblSummaryFilePreview.Location = New System.Drawing.Point(12, 325)
        LblSummaryFilePreview.Name = "LblSummaryFilePreview"
        LblSummaryFilePreview.Size = New System.Drawing.Size(294, 13)
        LblSummaryFilePreview.TabIndex = 18
        LblSummaryFilePreview.Text = "File Name Preview"
        '
        'BtnSummaryDateFormat
        '
        BtnSummaryDateFormat.Location = New System.Drawing.Point(290, 144)
        BtnSummaryDateFormat.Name = "BtnSummaryDateFormat"
        BtnSummaryDateFormat.Size = New System.Drawing.Size(16, 20)
        BtnSummaryDateFormat.TabIndex = 7
        BtnSummaryDateFormat.Text = "..."
        '
        'BtnSummaryExportLocation
        '
        BtnSummaryExportLocation.Location = New System.Drawing.Point(290, 28)
        BtnSummaryExportLocation.Name = "BtnSummaryExportLocation"
        BtnSummaryExportLocation.Size = New System.Drawing.Size(16, 20)
        BtnSummaryExportLocation.TabIndex = 1
        BtnSummaryExportLocation.Text = "..."
        '
        'ChkSummaryRTF
        '
        ChkSummaryRTF.Location = New System.Drawing.Point(168, 180)
        ChkSummaryRTF.Name = "ChkSummaryRTF"
        ChkSummaryRTF.Size = New System.Drawing.Size(138, 23)
        ChkSummaryRTF.TabIndex = 13
        ChkSummaryRTF.Text = "RTF"
        '
        'ChkSummaryXLSX
        '
        ChkSummaryXLSX.Location = New System.Drawing.Point(12, 209)
        ChkSummaryXLSX.Name = "ChkSummaryXLSX"
        ChkSummaryXLSX.Size = New System.Drawing.Size(138, 23)
        ChkSummaryXLSX.TabIndex = 9
        ChkSummaryXLSX.Text = "XLSX"
        '
        'ChkSummaryImage
        '
        ChkSummaryImage.Location = New System.Drawing.Point(168, 296)
        ChkSummaryImage.Name = "ChkSummaryImage"
        ChkSummaryImage.Size = New System.Drawing.Size(138, 23)
        ChkSummaryImage.TabIndex = 17
        ChkSummaryImage.Text = "Image"
        '
        'ChkSummaryDOCX
        '
        ChkSummaryDOCX.Location = New System.Drawing.Point(168, 209)
        ChkSummaryDOCX.Name = "ChkSummaryDOCX"
        ChkSummaryDOCX.Size = New System.Drawing.Size(138, 23)
        ChkSummaryDOCX.TabIndex = 14
        ChkSummaryDOCX.Text = "DOCX"
        '
        'ChkSummaryText
        '
        ChkSummaryText.Location = New System.Drawing.Point(168, 267)
        ChkSummaryText.Name = "ChkSummaryText"
        ChkSummaryText.Size = New System.Drawing.Size(138, 23)
        ChkSummaryText.TabIndex = 16
        ChkSummaryText.Text = "Text"
        '
        'ChkSummaryMHT
        '
        ChkSummaryMHT.Location = New System.Drawing.Point(12, 296)
        ChkSummaryMHT.Name = "ChkSummaryMHT"
        ChkSummaryMHT.Size = New System.Drawing.Size(138, 23)
        ChkSummaryMHT.TabIndex = 12
        ChkSummaryMHT.Text = "MHT"
        '
        'ChkSummaryXLS
        '
        ChkSummaryXLS.Location = New System.Drawing.Point(12, 238)
        ChkSummaryXLS.Name = "ChkSummaryXLS"
        ChkSummaryXLS.Size = New System.Drawing.Size(138, 23)
        ChkSummaryXLS.TabIndex = 10
        ChkSummaryXLS.Text = "XLS"
        '
        'ChkSummaryHTML
        '
        ChkSummaryHTML.Location = New System.Drawing.Point(12, 267)
        ChkSummaryHTML.Name = "ChkSummaryHTML"
        ChkSummaryHTML.Size = New System.Drawing.Size(138, 23)
        ChkSummaryHTML.TabIndex = 11
        ChkSummaryHTML.Text = "HTML"
        '
        'ChkSummaryCSV
        '
        ChkSummaryCSV.Location = New System.Drawing.Point(168, 238)
        ChkSummaryCSV.Name = "ChkSummaryCSV"
        ChkSummaryCSV.Size = New System.Drawing.Size(138, 23)
        ChkSummaryCSV.TabIndex = 15
        ChkSummaryCSV.Text = "CSV"
        '
        'ChkSummaryPDF
        '
        ChkSummaryPDF.Location = New System.Drawing.Point(12, 180)
        ChkSummaryPDF.Name = "ChkSummaryPDF"
        ChkSummaryPDF.Size = New System.Drawing.Size(138, 23)
        ChkSummaryPDF.TabIndex = 8
        ChkSummaryPDF.Text = "PDF"
        '
        'LabelControl10
        '
        LabelControl10.Location = New System.Drawing.Point(168, 125)
        LabelControl10.Name = "LabelControl10"
        LabelControl10.Size = New System.Drawing.Size(60, 13)
        LabelControl10.TabIndex = 28
        LabelControl10.Text = "Date Format"
        '
        'TxtSummaryDateFormat
        '
        TxtSummaryDateFormat.Location = New System.Drawing.Point(168, 144)
        TxtSummaryDateFormat.Name = "TxtSummaryDateFormat"
        TxtSummaryDateFormat.Size = New System.Drawing.Size(116, 20)
        TxtSummaryDateFormat.TabIndex = 6
        '
        'ChkSummaryAddDateAfter
        '
        ChkSummaryAddDateAfter.Location = New System.Drawing.Point(168, 99)
        ChkSummaryAddDateAfter.Name = "ChkSummaryAddDateAfter"
        ChkSummaryAddDateAfter.Properties.Caption = "Add Date After"
        ChkSummaryAddDateAfter.Size = New System.Drawing.Size(108, 20)
        ChkSummaryAddDateAfter.TabIndex = 4
        '
        'ChkSummaryAddDateBefore
        '
        ChkSummaryAddDateBefore.Location = New System.Drawing.Point(12, 99)
        ChkSummaryAddDateBefore.Name = "ChkSummaryAddDateBefore"
        ChkSummaryAddDateBefore.Properties.Caption = "Add Date Before"
        ChkSummaryAddDateBefore.Size = New System.Drawing.Size(104, 20)
        ChkSummaryAddDateBefore.TabIndex = 3
        '
        'LabelControl11
        '
        LabelControl11.Location = New System.Drawing.Point(12, 9)
        LabelControl11.Name = "LabelControl11"
        LabelControl11.Size = New System.Drawing.Size(75, 13)
        LabelControl11.TabIndex = 24
        LabelControl11.Text = "Export Location"
        '
        'TxtSummaryExportLocation
        '
        TxtSummaryExportLocation.Location = New System.Drawing.Point(12, 28)
        TxtSummaryExportLocation.Name = "TxtSummaryExportLocation"
        TxtSummaryExportLocation.Size = New System.Drawing.Size(272, 20)
        TxtSummaryExportLocation.TabIndex = 0
        '
        'LabelControl12
        '
        LabelControl12.Location = New System.Drawing.Point(12, 54)
        LabelControl12.Name = "LabelControl12"
        LabelControl12.Size = New System.Drawing.Size(77, 13)
        LabelControl12.TabIndex = 22
        LabelControl12.Text = "Export Filename"
        '
        'TxtSummaryFileName
        '
        TxtSummaryFileName.Location = New System.Drawing.Point(12, 73)
        TxtSummaryFileName.Name = "TxtSummaryFileName"
        TxtSummaryFileName.Size = New System.Drawing.Size(294, 20)
        TxtSummaryFileName.TabIndex = 2
        '
        'TabControlSummary
        '
        TabControlSummary.Location = New System.Drawing.Point(326, 18)
        TabControlSummary.Name = "TabControlSummary"
        TabControlSummary.SelectedTabPage = TabPageSummaryPDF
        TabControlSummary.Size = New System.Drawing.Size(497, 324)
        TabControlSummary.TabIndex = 20
        TabControlSummary.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {TabPageSummaryPDF, TabPageSummaryXLSX, TabPageSummaryXLS, TabPageSummaryHTML, TabPageSummaryMHT, TabPageSummaryRTF, TabPageSummaryDOCX, TabPageSummaryCSV, TabPageSummaryText, TabPageSummaryImage})
        '
        'TabPageSummaryPDF
        '
        TabPageSummaryPDF.Controls.Add(PropertyDescriptionSummaryPDF)
        TabPageSummaryPDF.Controls.Add(PropertyGridSummaryPDF)
        TabPageSummaryPDF.Name = "TabPageSummaryPDF"
        TabPageSummaryPDF.Size = New System.Drawing.Size(495, 299)
        TabPageSummaryPDF.Text = "PDF"
        '
        'PropertyDescriptionSummaryPDF
        '
        PropertyDescriptionSummaryPDF.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryPDF.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryPDF.Name = "PropertyDescriptionSummaryPDF"
        PropertyDescriptionSummaryPDF.PropertyGrid = PropertyGridSummaryPDF
        PropertyDescriptionSummaryPDF.Size = New System.Drawing.Size(495, 83)
        PropertyDescriptionSummaryPDF.TabIndex = 1
        PropertyDescriptionSummaryPDF.TabStop = False
        '
        'PropertyGridSummaryPDF
        '
        PropertyGridSummaryPDF.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryPDF.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryPDF.Name = "PropertyGridSummaryPDF"
        PropertyGridSummaryPDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryPDF.Size = New System.Drawing.Size(495, 216)
        PropertyGridSummaryPDF.TabIndex = 0
        '
        'TabPageSummaryXLSX
        '
        TabPageSummaryXLSX.Controls.Add(PropertyDescriptionSummaryXLSX)
        TabPageSummaryXLSX.Controls.Add(PropertyGridSummaryXLSX)
        TabPageSummaryXLSX.Name = "TabPageSummaryXLSX"
        TabPageSummaryXLSX.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryXLSX.Text = "XLSX"
        '
        'PropertyDescriptionSummaryXLSX
        '
        PropertyDescriptionSummaryXLSX.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryXLSX.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryXLSX.Name = "PropertyDescriptionSummaryXLSX"
        PropertyDescriptionSummaryXLSX.PropertyGrid = PropertyGridSummaryXLSX
        PropertyDescriptionSummaryXLSX.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryXLSX.TabIndex = 3
        PropertyDescriptionSummaryXLSX.TabStop = False
        '
        'PropertyGridSummaryXLSX
        '
        PropertyGridSummaryXLSX.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryXLSX.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryXLSX.Name = "PropertyGridSummaryXLSX"
        PropertyGridSummaryXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryXLSX.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryXLSX.TabIndex = 2
        '
        'TabPageSummaryXLS
        '
        TabPageSummaryXLS.Controls.Add(PropertyDescriptionSummaryXLS)
        TabPageSummaryXLS.Controls.Add(PropertyGridSummaryXLS)
        TabPageSummaryXLS.Name = "TabPageSummaryXLS"
        TabPageSummaryXLS.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryXLS.Text = "XLS"
        '
        'PropertyDescriptionSummaryXLS
        '
        PropertyDescriptionSummaryXLS.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryXLS.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryXLS.Name = "PropertyDescriptionSummaryXLS"
        PropertyDescriptionSummaryXLS.PropertyGrid = PropertyGridSummaryXLS
        PropertyDescriptionSummaryXLS.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryXLS.TabIndex = 3
        PropertyDescriptionSummaryXLS.TabStop = False
        '
        'PropertyGridSummaryXLS
        '
        PropertyGridSummaryXLS.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryXLS.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryXLS.Name = "PropertyGridSummaryXLS"
        PropertyGridSummaryXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryXLS.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryXLS.TabIndex = 2
        '
        'TabPageSummaryHTML
        '
        TabPageSummaryHTML.Controls.Add(PropertyDescriptionSummaryHTML)
        TabPageSummaryHTML.Controls.Add(PropertyGridSummaryHTML)
        TabPageSummaryHTML.Name = "TabPageSummaryHTML"
        TabPageSummaryHTML.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryHTML.Text = "HTML"
        '
        'PropertyDescriptionSummaryHTML
        '
        PropertyDescriptionSummaryHTML.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryHTML.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryHTML.Name = "PropertyDescriptionSummaryHTML"
        PropertyDescriptionSummaryHTML.PropertyGrid = PropertyGridSummaryHTML
        PropertyDescriptionSummaryHTML.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryHTML.TabIndex = 3
        PropertyDescriptionSummaryHTML.TabStop = False
        '
        'PropertyGridSummaryHTML
        '
        PropertyGridSummaryHTML.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryHTML.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryHTML.Name = "PropertyGridSummaryHTML"
        PropertyGridSummaryHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryHTML.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryHTML.TabIndex = 2
        '
        'TabPageSummaryMHT
        '
        TabPageSummaryMHT.Controls.Add(PropertyDescriptionSummaryMHT)
        TabPageSummaryMHT.Controls.Add(PropertyGridSummaryMHT)
        TabPageSummaryMHT.Name = "TabPageSummaryMHT"
        TabPageSummaryMHT.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryMHT.Text = "MHT"
        '
        'PropertyDescriptionSummaryMHT
        '
        PropertyDescriptionSummaryMHT.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryMHT.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryMHT.Name = "PropertyDescriptionSummaryMHT"
        PropertyDescriptionSummaryMHT.PropertyGrid = PropertyGridSummaryMHT
        PropertyDescriptionSummaryMHT.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryMHT.TabIndex = 3
        PropertyDescriptionSummaryMHT.TabStop = False
        '
        'PropertyGridSummaryMHT
        '
        PropertyGridSummaryMHT.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryMHT.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryMHT.Name = "PropertyGridSummaryMHT"
        PropertyGridSummaryMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryMHT.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryMHT.TabIndex = 2
        '
        'TabPageSummaryRTF
        '
        TabPageSummaryRTF.Controls.Add(PropertyDescriptionSummaryRTF)
        TabPageSummaryRTF.Controls.Add(PropertyGridSummaryRTF)
        TabPageSummaryRTF.Name = "TabPageSummaryRTF"
        TabPageSummaryRTF.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryRTF.Text = "RTF"
        '
        'PropertyDescriptionSummaryRTF
        '
        PropertyDescriptionSummaryRTF.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryRTF.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryRTF.Name = "PropertyDescriptionSummaryRTF"
        PropertyDescriptionSummaryRTF.PropertyGrid = PropertyGridSummaryRTF
        PropertyDescriptionSummaryRTF.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryRTF.TabIndex = 3
        PropertyDescriptionSummaryRTF.TabStop = False
        '
        'PropertyGridSummaryRTF
        '
        PropertyGridSummaryRTF.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryRTF.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryRTF.Name = "PropertyGridSummaryRTF"
        PropertyGridSummaryRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryRTF.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryRTF.TabIndex = 2
        '
        'TabPageSummaryDOCX
        '
        TabPageSummaryDOCX.Controls.Add(PropertyDescriptionSummaryDOCX)
        TabPageSummaryDOCX.Controls.Add(PropertyGridSummaryDOCX)
        TabPageSummaryDOCX.Name = "TabPageSummaryDOCX"
        TabPageSummaryDOCX.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryDOCX.Text = "DOCX"
        '
        'PropertyDescriptionSummaryDOCX
        '
        PropertyDescriptionSummaryDOCX.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryDOCX.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryDOCX.Name = "PropertyDescriptionSummaryDOCX"
        PropertyDescriptionSummaryDOCX.PropertyGrid = PropertyGridSummaryDOCX
        PropertyDescriptionSummaryDOCX.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryDOCX.TabIndex = 3
        PropertyDescriptionSummaryDOCX.TabStop = False
        '
        'PropertyGridSummaryDOCX
        '
        PropertyGridSummaryDOCX.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryDOCX.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryDOCX.Name = "PropertyGridSummaryDOCX"
        PropertyGridSummaryDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryDOCX.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryDOCX.TabIndex = 2
        '
        'TabPageSummaryCSV
        '
        TabPageSummaryCSV.Controls.Add(PropertyDescriptionSummaryCSV)
        TabPageSummaryCSV.Controls.Add(PropertyGridSummaryCSV)
        TabPageSummaryCSV.Name = "TabPageSummaryCSV"
        TabPageSummaryCSV.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryCSV.Text = "CSV"
        '
        'PropertyDescriptionSummaryCSV
        '
        PropertyDescriptionSummaryCSV.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryCSV.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryCSV.Name = "PropertyDescriptionSummaryCSV"
        PropertyDescriptionSummaryCSV.PropertyGrid = PropertyGridSummaryCSV
        PropertyDescriptionSummaryCSV.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryCSV.TabIndex = 3
        PropertyDescriptionSummaryCSV.TabStop = False
        '
        'PropertyGridSummaryCSV
        '
        PropertyGridSummaryCSV.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryCSV.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryCSV.Name = "PropertyGridSummaryCSV"
        PropertyGridSummaryCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryCSV.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryCSV.TabIndex = 2
        '
        'TabPageSummaryText
        '
        TabPageSummaryText.Controls.Add(PropertyDescriptionSummaryText)
        TabPageSummaryText.Controls.Add(PropertyGridSummaryText)
        TabPageSummaryText.Name = "TabPageSummaryText"
        TabPageSummaryText.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryText.Text = "Text"
        '
        'PropertyDescriptionSummaryText
        '
        PropertyDescriptionSummaryText.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryText.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryText.Name = "PropertyDescriptionSummaryText"
        PropertyDescriptionSummaryText.PropertyGrid = PropertyGridSummaryText
        PropertyDescriptionSummaryText.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryText.TabIndex = 3
        PropertyDescriptionSummaryText.TabStop = False
        '
        'PropertyGridSummaryText
        '
        PropertyGridSummaryText.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryText.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryText.Name = "PropertyGridSummaryText"
        PropertyGridSummaryText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryText.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryText.TabIndex = 2
        '
        'TabPageSummaryImage
        '
        TabPageSummaryImage.Controls.Add(PropertyDescriptionSummaryImage)
        TabPageSummaryImage.Controls.Add(PropertyGridSummaryImage)
        TabPageSummaryImage.Name = "TabPageSummaryImage"
        TabPageSummaryImage.PageVisible = False
        TabPageSummaryImage.Size = New System.Drawing.Size(510, 299)
        TabPageSummaryImage.Text = "Image"
        '
        'PropertyDescriptionSummaryImage
        '
        PropertyDescriptionSummaryImage.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionSummaryImage.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionSummaryImage.Name = "PropertyDescriptionSummaryImage"
        PropertyDescriptionSummaryImage.PropertyGrid = PropertyGridSummaryImage
        PropertyDescriptionSummaryImage.Size = New System.Drawing.Size(510, 83)
        PropertyDescriptionSummaryImage.TabIndex = 3
        PropertyDescriptionSummaryImage.TabStop = False
        '
        'PropertyGridSummaryImage
        '
        PropertyGridSummaryImage.Dock = Windows.Forms.DockStyle.Top
        PropertyGridSummaryImage.Location = New System.Drawing.Point(0, 0)
        PropertyGridSummaryImage.Name = "PropertyGridSummaryImage"
        PropertyGridSummaryImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridSummaryImage.Size = New System.Drawing.Size(510, 216)
        PropertyGridSummaryImage.TabIndex = 2
        '
        'WizardPagePivot
        '
        WizardPagePivot.Controls.Add(Me.LabelControl20)
        WizardPagePivot.Controls.Add(Me.TxtPivotDateValue)
        WizardPagePivot.Controls.Add(LblInvalidCharsPivot)
        WizardPagePivot.Controls.Add(LblPivotFilePreview)
        WizardPagePivot.Controls.Add(BtnPivotDateFormat)
        WizardPagePivot.Controls.Add(BtnPivotExportLocation)
        WizardPagePivot.Controls.Add(ChkPivotRTF)
        WizardPagePivot.Controls.Add(ChkPivotXLSX)
        WizardPagePivot.Controls.Add(ChkPivotImage)
        WizardPagePivot.Controls.Add(ChkPivotDOCX)
        WizardPagePivot.Controls.Add(ChkPivotText)
        WizardPagePivot.Controls.Add(ChkPivotMHT)
        WizardPagePivot.Controls.Add(ChkPivotXLS)
        WizardPagePivot.Controls.Add(ChkPivotHTML)
        WizardPagePivot.Controls.Add(ChkPivotCSV)
        WizardPagePivot.Controls.Add(ChkPivotPDF)
        WizardPagePivot.Controls.Add(LabelControl13)
        WizardPagePivot.Controls.Add(TxtPivotDateFormat)
        WizardPagePivot.Controls.Add(ChkPivotAddDateAfter)
        WizardPagePivot.Controls.Add(ChkPivotAddDateBefore)
        WizardPagePivot.Controls.Add(LabelControl14)
        WizardPagePivot.Controls.Add(TxtPivotExportLocation)
        WizardPagePivot.Controls.Add(LabelControl15)
        WizardPagePivot.Controls.Add(TxtPivotFileName)
        WizardPagePivot.Controls.Add(TabControlPivot)
        WizardPagePivot.DescriptionText = "Export options for the Pivot Grid"
        WizardPagePivot.Name = "WizardPagePivot"
        WizardPagePivot.Size = New System.Drawing.Size(826, 373)
        WizardPagePivot.Text = "Export options for the Pivot Grid"
        '
        'LabelControl20
        '
        Me.LabelControl20.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl20.Name = "LabelControl20"
        Me.LabelControl20.Size = New System.Drawing.Size(52, 13)
        Me.LabelControl20.TabIndex = 51
        Me.LabelControl20.Text = "Date Value"
        '
        'TxtPivotDateValue
        '
        Me.TxtPivotDateValue.EditValue = "@Date"
        Me.TxtPivotDateValue.Location = New System.Drawing.Point(12, 144)
        Me.TxtPivotDateValue.Name = "TxtPivotDateValue"
        Me.TxtPivotDateValue.Size = New System.Drawing.Size(138, 20)
        Me.TxtPivotDateValue.TabIndex = 5
        '
        'LblInvalidCharsPivot
        '
        LblInvalidCharsPivot.Appearance.ForeColor = System.Drawing.Color.Red
        LblInvalidCharsPivot.Appearance.Options.UseForeColor = True
        LblInvalidCharsPivot.Location = New System.Drawing.Point(12, 344)
        LblInvalidCharsPivot.Name = "LblInvalidCharsPivot"
        LblInvalidCharsPivot.Size = New System.Drawing.Size(166, 13)
        LblInvalidCharsPivot.TabIndex = 19
        LblInvalidCharsPivot.Text = "Invalid Characters: < > : "" / \ | ? *"
        LblInvalidCharsPivot.Visible = False
        '
        'LblPivotFilePreview
        '
        LblPivotFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        LblPivotFilePreview.Location = New System.Drawing.Point(12, 325)
        LblPivotFilePreview.Name = "LblPivotFilePreview"
        LblPivotFilePreview.Size = New System.Drawing.Size(294, 13)
        LblPivotFilePreview.TabIndex = 18
        LblPivotFilePreview.Text = "File Name Preview"
        '
        'BtnPivotDateFormat
        '
        BtnPivotDateFormat.Location = New System.Drawing.Point(290, 144)
        BtnPivotDateFormat.Name = "BtnPivotDateFormat"
        BtnPivotDateFormat.Size = New System.Drawing.Size(16, 20)
        BtnPivotDateFormat.TabIndex = 7
        BtnPivotDateFormat.Text = "..."
        '
        'BtnPivotExportLocation
        '
        BtnPivotExportLocation.Location = New System.Drawing.Point(290, 28)
        BtnPivotExportLocation.Name = "BtnPivotExportLocation"
        BtnPivotExportLocation.Size = New System.Drawing.Size(16, 20)
        BtnPivotExportLocation.TabIndex = 1
        BtnPivotExportLocation.Text = "..."
        '
        'ChkPivotRTF
        '
        ChkPivotRTF.Location = New System.Drawing.Point(168, 180)
        ChkPivotRTF.Name = "ChkPivotRTF"
        ChkPivotRTF.Size = New System.Drawing.Size(138, 23)
        ChkPivotRTF.TabIndex = 13
        ChkPivotRTF.Text = "RTF"
        '
        'ChkPivotXLSX
        '
        ChkPivotXLSX.Location = New System.Drawing.Point(12, 209)
        ChkPivotXLSX.Name = "ChkPivotXLSX"
        ChkPivotXLSX.Size = New System.Drawing.Size(138, 23)
        ChkPivotXLSX.TabIndex = 9
        ChkPivotXLSX.Text = "XLSX"
        '
        'ChkPivotImage
        '
        ChkPivotImage.Location = New System.Drawing.Point(168, 296)
        ChkPivotImage.Name = "ChkPivotImage"
        ChkPivotImage.Size = New System.Drawing.Size(138, 23)
        ChkPivotImage.TabIndex = 17
        ChkPivotImage.Text = "Image"
        '
        'ChkPivotDOCX
        '
        ChkPivotDOCX.Location = New System.Drawing.Point(168, 209)
        ChkPivotDOCX.Name = "ChkPivotDOCX"
        ChkPivotDOCX.Size = New System.Drawing.Size(138, 23)
        ChkPivotDOCX.TabIndex = 14
        ChkPivotDOCX.Text = "DOCX"
        '
        'ChkPivotText
        '
        ChkPivotText.Location = New System.Drawing.Point(168, 267)
        ChkPivotText.Name = "ChkPivotText"
        ChkPivotText.Size = New System.Drawing.Size(138, 23)
        ChkPivotText.TabIndex = 16
        ChkPivotText.Text = "Text"
        '
        'ChkPivotMHT
        '
        ChkPivotMHT.Location = New System.Drawing.Point(12, 296)
        ChkPivotMHT.Name = "ChkPivotMHT"
        ChkPivotMHT.Size = New System.Drawing.Size(138, 23)
        ChkPivotMHT.TabIndex = 12
        ChkPivotMHT.Text = "MHT"
        '
        'ChkPivotXLS
        '
        ChkPivotXLS.Location = New System.Drawing.Point(12, 238)
        ChkPivotXLS.Name = "ChkPivotXLS"
        ChkPivotXLS.Size = New System.Drawing.Size(138, 23)
        ChkPivotXLS.TabIndex = 10
        ChkPivotXLS.Text = "XLS"
        '
        'ChkPivotHTML
        '
        ChkPivotHTML.Location = New System.Drawing.Point(12, 267)
        ChkPivotHTML.Name = "ChkPivotHTML"
        ChkPivotHTML.Size = New System.Drawing.Size(138, 23)
        ChkPivotHTML.TabIndex = 11
        ChkPivotHTML.Text = "HTML"
        '
        'ChkPivotCSV
        '
        ChkPivotCSV.Location = New System.Drawing.Point(168, 238)
        ChkPivotCSV.Name = "ChkPivotCSV"
        ChkPivotCSV.Size = New System.Drawing.Size(138, 23)
        ChkPivotCSV.TabIndex = 15
        ChkPivotCSV.Text = "CSV"
        '
        'ChkPivotPDF
        '
        ChkPivotPDF.Location = New System.Drawing.Point(12, 180)
        ChkPivotPDF.Name = "ChkPivotPDF"
        ChkPivotPDF.Size = New System.Drawing.Size(138, 23)
        ChkPivotPDF.TabIndex = 8
        ChkPivotPDF.Text = "PDF"
        '
        'LabelControl13
        '
        LabelControl13.Location = New System.Drawing.Point(168, 123)
        LabelControl13.Name = "LabelControl13"
        LabelControl13.Size = New System.Drawing.Size(60, 13)
        LabelControl13.TabIndex = 47
        LabelControl13.Text = "Date Format"
        '
        'TxtPivotDateFormat
        '
        TxtPivotDateFormat.Location = New System.Drawing.Point(168, 144)
        TxtPivotDateFormat.Name = "TxtPivotDateFormat"
        TxtPivotDateFormat.Size = New System.Drawing.Size(116, 20)
        TxtPivotDateFormat.TabIndex = 6
        '
        'ChkPivotAddDateAfter
        '
        ChkPivotAddDateAfter.Location = New System.Drawing.Point(168, 99)
        ChkPivotAddDateAfter.Name = "ChkPivotAddDateAfter"
        ChkPivotAddDateAfter.Properties.Caption = "Add Date After"
        ChkPivotAddDateAfter.Size = New System.Drawing.Size(108, 20)
        ChkPivotAddDateAfter.TabIndex = 4
        '
        'ChkPivotAddDateBefore
        '
        ChkPivotAddDateBefore.Location = New System.Drawing.Point(12, 99)
        ChkPivotAddDateBefore.Name = "ChkPivotAddDateBefore"
        ChkPivotAddDateBefore.Properties.Caption = "Add Date Before"
        ChkPivotAddDateBefore.Size = New System.Drawing.Size(104, 20)
        ChkPivotAddDateBefore.TabIndex = 3
        '
        'LabelControl14
        '
        LabelControl14.Location = New System.Drawing.Point(12, 9)
        LabelControl14.Name = "LabelControl14"
        LabelControl14.Size = New System.Drawing.Size(75, 13)
        LabelControl14.TabIndex = 43
        LabelControl14.Text = "Export Location"
        '
        'TxtPivotExportLocation
        '
        TxtPivotExportLocation.Location = New System.Drawing.Point(12, 28)
        TxtPivotExportLocation.Name = "TxtPivotExportLocation"
        TxtPivotExportLocation.Size = New System.Drawing.Size(272, 20)
        TxtPivotExportLocation.TabIndex = 0
        '
        'LabelControl15
        '
        LabelControl15.Location = New System.Drawing.Point(12, 54)
        LabelControl15.Name = "LabelControl15"
        LabelControl15.Size = New System.Drawing.Size(77, 13)
        LabelControl15.TabIndex = 41
        LabelControl15.Text = "Export Filename"
        '
        'TxtPivotFileName
        '
        TxtPivotFileName.Location = New System.Drawing.Point(12, 73)
        TxtPivotFileName.Name = "TxtPivotFileName"
        TxtPivotFileName.Size = New System.Drawing.Size(294, 20)
        TxtPivotFileName.TabIndex = 2
        '
        'TabControlPivot
        '
        TabControlPivot.Location = New System.Drawing.Point(326, 18)
        TabControlPivot.Name = "TabControlPivot"
        TabControlPivot.SelectedTabPage = TabPagePivotPDF
        TabControlPivot.Size = New System.Drawing.Size(497, 324)
        TabControlPivot.TabIndex = 20
        TabControlPivot.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {TabPagePivotPDF, TabPagePivotXLSX, TabPagePivotXLS, TabPagePivotHTML, TabPagePivotMHT, TabPagePivotRTF, TabPagePivotDOCX, TabPagePivotCSV, TabPagePivotText, TabPagePivotImage})
        '
        'TabPagePivotPDF
        '
        TabPagePivotPDF.Controls.Add(PropertyDescriptionPivotPDF)
        TabPagePivotPDF.Controls.Add(PropertyGridPivotPDF)
        TabPagePivotPDF.Name = "TabPagePivotPDF"
        TabPagePivotPDF.Size = New System.Drawing.Size(495, 299)
        TabPagePivotPDF.Text = "PDF"
        '
        'PropertyDescriptionPivotPDF
        '
        PropertyDescriptionPivotPDF.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionPivotPDF.Location = New System.Drawing.Point(0, 216)
        PropertyDescriptionPivotPDF.Name = "PropertyDescriptionPivotPDF"
        PropertyDescriptionPivotPDF.PropertyGrid = PropertyGridPivotPDF
        PropertyDescriptionPivotPDF.Size = New System.Drawing.Size(495, 83)
        PropertyDescriptionPivotPDF.TabIndex = 1
        PropertyDescriptionPivotPDF.TabStop = False
        '
        'PropertyGridPivotPDF
        '
        PropertyGridPivotPDF.Dock = Windows.Forms.DockStyle.Top
        PropertyGridPivotPDF.Location = New System.Drawing.Point(0, 0)
        PropertyGridPivotPDF.Name = "PropertyGridPivotPDF"
        PropertyGridPivotPDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridPivotPDF.Size = New System.Drawing.Size(495, 216)
        PropertyGridPivotPDF.TabIndex = 0
        '
        'TabPagePivotXLSX
        '
        TabPagePivotXLSX.Controls.Add(PropertyDescriptionPivotXLSX)
        TabPagePivotXLSX.Controls.Add(PropertyGridPivotXLSX)
        TabPagePivotXLSX.Name = "TabPagePivotXLSX"
        TabPagePivotXLSX.Size = New System.Drawing.Size(510, 299)
        TabPagePivotXLSX.Text = "XLSX"
        '
        'PropertyDescriptionPivotXLSX
        '
        PropertyDescriptionPivotXLSX.Dock = Windows.Forms.DockStyle.Fill
        PropertyDescriptionPivotXLSX.Location = New System.Drawing.Point(0, 216)
    End Sub
End Class
