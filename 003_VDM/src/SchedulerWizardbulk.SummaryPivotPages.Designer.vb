Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart3()
        PropertyDescriptionDetailsDOCX.Size = New System.Drawing.Size(510, (-124))
        PropertyDescriptionDetailsDOCX.TabIndex = 3
        PropertyDescriptionDetailsDOCX.TabStop = False
        PropertyGridDetailsDOCX.Dock = System.Windows.Forms.DockStyle.Top
        PropertyGridDetailsDOCX.Location = New System.Drawing.Point(0, 0)
        PropertyGridDetailsDOCX.Name = "PropertyGridDetailsDOCX"
        PropertyGridDetailsDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        PropertyGridDetailsDOCX.Size = New System.Drawing.Size(510, 423)
        PropertyGridDetailsDOCX.TabIndex = 2
        '
        'TabPageDetailsCSV
        '
        Me.TabPageDetailsCSV.Controls.Add(Me.PropertyDescriptionDetailsCSV)
        Me.TabPageDetailsCSV.Controls.Add(Me.PropertyGridDetailsCSV)
        Me.TabPageDetailsCSV.Name = "TabPageDetailsCSV"
        Me.TabPageDetailsCSV.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsCSV.Text = "CSV"
        '
        'PropertyDescriptionDetailsCSV
        '
        Me.PropertyDescriptionDetailsCSV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsCSV.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsCSV.Name = "PropertyDescriptionDetailsCSV"
        Me.PropertyDescriptionDetailsCSV.PropertyGrid = Me.PropertyGridDetailsCSV
        Me.PropertyDescriptionDetailsCSV.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionDetailsCSV.TabIndex = 3
        Me.PropertyDescriptionDetailsCSV.TabStop = False
        '
        'PropertyGridDetailsCSV
        '
        Me.PropertyGridDetailsCSV.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsCSV.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsCSV.Name = "PropertyGridDetailsCSV"
        Me.PropertyGridDetailsCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsCSV.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridDetailsCSV.TabIndex = 2
        '
        'TabPageDetailsText
        '
        Me.TabPageDetailsText.Controls.Add(Me.PropertyDescriptionDetailsText)
        Me.TabPageDetailsText.Controls.Add(Me.PropertyGridDetailsText)
        Me.TabPageDetailsText.Name = "TabPageDetailsText"
        Me.TabPageDetailsText.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsText.Text = "Text"
        '
        'PropertyDescriptionDetailsText
        '
        Me.PropertyDescriptionDetailsText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsText.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsText.Name = "PropertyDescriptionDetailsText"
        Me.PropertyDescriptionDetailsText.PropertyGrid = Me.PropertyGridDetailsText
        Me.PropertyDescriptionDetailsText.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionDetailsText.TabIndex = 3
        Me.PropertyDescriptionDetailsText.TabStop = False
        '
        'PropertyGridDetailsText
        '
        Me.PropertyGridDetailsText.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsText.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsText.Name = "PropertyGridDetailsText"
        Me.PropertyGridDetailsText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsText.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridDetailsText.TabIndex = 2
        '
        'TabPageDetailsImage
        '
        Me.TabPageDetailsImage.Controls.Add(Me.PropertyDescriptionDetailsImage)
        Me.TabPageDetailsImage.Controls.Add(Me.PropertyGridDetailsImage)
        Me.TabPageDetailsImage.Name = "TabPageDetailsImage"
        Me.TabPageDetailsImage.PageVisible = False
        Me.TabPageDetailsImage.Size = New System.Drawing.Size(510, 299)
        Me.TabPageDetailsImage.Text = "Image"
        '
        'PropertyDescriptionDetailsImage
        '
        Me.PropertyDescriptionDetailsImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionDetailsImage.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionDetailsImage.Name = "PropertyDescriptionDetailsImage"
        Me.PropertyDescriptionDetailsImage.PropertyGrid = Me.PropertyGridDetailsImage
        Me.PropertyDescriptionDetailsImage.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionDetailsImage.TabIndex = 3
        Me.PropertyDescriptionDetailsImage.TabStop = False
        '
        'PropertyGridDetailsImage
        '
        Me.PropertyGridDetailsImage.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PropertyGridDetailsImage.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDetailsImage.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDetailsImage.Name = "PropertyGridDetailsImage"
        Me.PropertyGridDetailsImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridDetailsImage.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridDetailsImage.TabIndex = 2
        '
        'TxtDetailsExportLocation
        '
        Me.TxtDetailsExportLocation.Location = New System.Drawing.Point(12, 28)
        Me.TxtDetailsExportLocation.Name = "TxtDetailsExportLocation"
        Me.TxtDetailsExportLocation.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.TxtDetailsExportLocation.Size = New System.Drawing.Size(272, 20)
        Me.TxtDetailsExportLocation.TabIndex = 0
        '
        'TxtDetailsFileName
        '
        Me.TxtDetailsFileName.Location = New System.Drawing.Point(12, 73)
        Me.TxtDetailsFileName.Name = "TxtDetailsFileName"
        Me.TxtDetailsFileName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.TxtDetailsFileName.Size = New System.Drawing.Size(294, 20)
        Me.TxtDetailsFileName.TabIndex = 2
        '
        'WizardPageSummary
        '
        Me.WizardPageSummary.Controls.Add(Me.LblSummaryFilePreview)
        Me.WizardPageSummary.Controls.Add(Me.BtnSummaryDateFormat)
        Me.WizardPageSummary.Controls.Add(Me.BtnSummaryExportLocation)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryRTF)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryXLSX)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryImage)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryDOCX)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryText)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryMHT)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryXLS)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryHTML)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryCSV)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryPDF)
        Me.WizardPageSummary.Controls.Add(Me.LabelControl10)
        Me.WizardPageSummary.Controls.Add(Me.TxtSummaryDateFormat)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryAddDateAfter)
        Me.WizardPageSummary.Controls.Add(Me.ChkSummaryAddDateBefore)
        Me.WizardPageSummary.Controls.Add(Me.LabelControl11)
        Me.WizardPageSummary.Controls.Add(Me.LabelControl12)
        Me.WizardPageSummary.Controls.Add(Me.TabControlSummary)
        Me.WizardPageSummary.Controls.Add(Me.TxtSummaryExportLocation)
        Me.WizardPageSummary.Controls.Add(Me.TxtSummaryFileName)
        Me.WizardPageSummary.DescriptionText = "Export options for the Summary Grid"
        Me.WizardPageSummary.Name = "WizardPageSummary"
        Me.WizardPageSummary.Size = New System.Drawing.Size(826, 373)
        Me.WizardPageSummary.Text = "Export options for the Summary Grid"
        '
        'LblSummaryFilePreview
        '
        Me.LblSummaryFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.LblSummaryFilePreview.Location = New System.Drawing.Point(12, 325)
        Me.LblSummaryFilePreview.Name = "LblSummaryFilePreview"
        Me.LblSummaryFilePreview.Size = New System.Drawing.Size(294, 13)
        Me.LblSummaryFilePreview.TabIndex = 29
        Me.LblSummaryFilePreview.Text = "File Name Preview"
        '
        'BtnSummaryDateFormat
        '
        Me.BtnSummaryDateFormat.Location = New System.Drawing.Point(290, 144)
        Me.BtnSummaryDateFormat.Name = "BtnSummaryDateFormat"
        Me.BtnSummaryDateFormat.Size = New System.Drawing.Size(16, 20)
        Me.BtnSummaryDateFormat.TabIndex = 6
        Me.BtnSummaryDateFormat.Text = "..."
        '
        'BtnSummaryExportLocation
        '
        Me.BtnSummaryExportLocation.Location = New System.Drawing.Point(290, 28)
        Me.BtnSummaryExportLocation.Name = "BtnSummaryExportLocation"
        Me.BtnSummaryExportLocation.Size = New System.Drawing.Size(16, 20)
        Me.BtnSummaryExportLocation.TabIndex = 1
        Me.BtnSummaryExportLocation.Text = "..."
        '
        'ChkSummaryRTF
        '
        Me.ChkSummaryRTF.Location = New System.Drawing.Point(168, 180)
        Me.ChkSummaryRTF.Name = "ChkSummaryRTF"
        Me.ChkSummaryRTF.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryRTF.TabIndex = 12
        Me.ChkSummaryRTF.Text = "RTF"
        '
        'ChkSummaryXLSX
        '
        Me.ChkSummaryXLSX.Location = New System.Drawing.Point(12, 209)
        Me.ChkSummaryXLSX.Name = "ChkSummaryXLSX"
        Me.ChkSummaryXLSX.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryXLSX.TabIndex = 8
        Me.ChkSummaryXLSX.Text = "XLSX"
        '
        'ChkSummaryImage
        '
        Me.ChkSummaryImage.Location = New System.Drawing.Point(168, 296)
        Me.ChkSummaryImage.Name = "ChkSummaryImage"
        Me.ChkSummaryImage.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryImage.TabIndex = 16
        Me.ChkSummaryImage.Text = "Image"
        '
        'ChkSummaryDOCX
        '
        Me.ChkSummaryDOCX.Location = New System.Drawing.Point(168, 209)
        Me.ChkSummaryDOCX.Name = "ChkSummaryDOCX"
        Me.ChkSummaryDOCX.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryDOCX.TabIndex = 13
        Me.ChkSummaryDOCX.Text = "DOCX"
        '
        'ChkSummaryText
        '
        Me.ChkSummaryText.Location = New System.Drawing.Point(168, 267)
        Me.ChkSummaryText.Name = "ChkSummaryText"
        Me.ChkSummaryText.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryText.TabIndex = 15
        Me.ChkSummaryText.Text = "Text"
        '
        'ChkSummaryMHT
        '
        Me.ChkSummaryMHT.Location = New System.Drawing.Point(12, 296)
        Me.ChkSummaryMHT.Name = "ChkSummaryMHT"
        Me.ChkSummaryMHT.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryMHT.TabIndex = 11
        Me.ChkSummaryMHT.Text = "MHT"
        '
        'ChkSummaryXLS
        '
        Me.ChkSummaryXLS.Location = New System.Drawing.Point(12, 238)
        Me.ChkSummaryXLS.Name = "ChkSummaryXLS"
        Me.ChkSummaryXLS.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryXLS.TabIndex = 9
        Me.ChkSummaryXLS.Text = "XLS"
        '
        'ChkSummaryHTML
        '
        Me.ChkSummaryHTML.Location = New System.Drawing.Point(12, 267)
        Me.ChkSummaryHTML.Name = "ChkSummaryHTML"
        Me.ChkSummaryHTML.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryHTML.TabIndex = 10
        Me.ChkSummaryHTML.Text = "HTML"
        '
        'ChkSummaryCSV
        '
        Me.ChkSummaryCSV.Location = New System.Drawing.Point(168, 238)
        Me.ChkSummaryCSV.Name = "ChkSummaryCSV"
        Me.ChkSummaryCSV.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryCSV.TabIndex = 14
        Me.ChkSummaryCSV.Text = "CSV"
        '
        'ChkSummaryPDF
        '
        Me.ChkSummaryPDF.Location = New System.Drawing.Point(12, 180)
        Me.ChkSummaryPDF.Name = "ChkSummaryPDF"
        Me.ChkSummaryPDF.Size = New System.Drawing.Size(138, 23)
        Me.ChkSummaryPDF.TabIndex = 7
        Me.ChkSummaryPDF.Text = "PDF"
        '
        'LabelControl10
        '
        Me.LabelControl10.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl10.Name = "LabelControl10"
        Me.LabelControl10.Size = New System.Drawing.Size(60, 13)
        Me.LabelControl10.TabIndex = 28
        Me.LabelControl10.Text = "Date Format"
        '
        'TxtSummaryDateFormat
        '
        Me.TxtSummaryDateFormat.Location = New System.Drawing.Point(12, 144)
        Me.TxtSummaryDateFormat.Name = "TxtSummaryDateFormat"
        Me.TxtSummaryDateFormat.Size = New System.Drawing.Size(272, 20)
        Me.TxtSummaryDateFormat.TabIndex = 5
        '
        'ChkSummaryAddDateAfter
        '
        Me.ChkSummaryAddDateAfter.Location = New System.Drawing.Point(168, 99)
        Me.ChkSummaryAddDateAfter.Name = "ChkSummaryAddDateAfter"
        Me.ChkSummaryAddDateAfter.Properties.Caption = "Add Date After"
        Me.ChkSummaryAddDateAfter.Size = New System.Drawing.Size(108, 20)
        Me.ChkSummaryAddDateAfter.TabIndex = 4
        '
        'ChkSummaryAddDateBefore
        '
        Me.ChkSummaryAddDateBefore.Location = New System.Drawing.Point(12, 99)
        Me.ChkSummaryAddDateBefore.Name = "ChkSummaryAddDateBefore"
        Me.ChkSummaryAddDateBefore.Properties.Caption = "Add Date Before"
        Me.ChkSummaryAddDateBefore.Size = New System.Drawing.Size(104, 20)
        Me.ChkSummaryAddDateBefore.TabIndex = 3
        '
        'LabelControl11
        '
        Me.LabelControl11.Location = New System.Drawing.Point(12, 9)
        Me.LabelControl11.Name = "LabelControl11"
        Me.LabelControl11.Size = New System.Drawing.Size(75, 13)
        Me.LabelControl11.TabIndex = 24
        Me.LabelControl11.Text = "Export Location"
        '
        'LabelControl12
        '
        Me.LabelControl12.Location = New System.Drawing.Point(12, 54)
        Me.LabelControl12.Name = "LabelControl12"
        Me.LabelControl12.Size = New System.Drawing.Size(77, 13)
        Me.LabelControl12.TabIndex = 22
        Me.LabelControl12.Text = "Export Filename"
        '
        'TabControlSummary
        '
        Me.TabControlSummary.Location = New System.Drawing.Point(326, 18)
        Me.TabControlSummary.Name = "TabControlSummary"
        Me.TabControlSummary.SelectedTabPage = Me.TabPageSummaryPDF
        Me.TabControlSummary.Size = New System.Drawing.Size(512, 324)
        Me.TabControlSummary.TabIndex = 15
        Me.TabControlSummary.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.TabPageSummaryPDF, Me.TabPageSummaryXLSX, Me.TabPageSummaryXLS, Me.TabPageSummaryHTML, Me.TabPageSummaryMHT, Me.TabPageSummaryRTF, Me.TabPageSummaryDOCX, Me.TabPageSummaryCSV, Me.TabPageSummaryText, Me.TabPageSummaryImage})
        '
        'TabPageSummaryPDF
        '
        Me.TabPageSummaryPDF.Controls.Add(Me.PropertyDescriptionSummaryPDF)
        Me.TabPageSummaryPDF.Controls.Add(Me.PropertyGridSummaryPDF)
        Me.TabPageSummaryPDF.Name = "TabPageSummaryPDF"
        Me.TabPageSummaryPDF.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryPDF.Text = "PDF"
        '
        'PropertyDescriptionSummaryPDF
        '
        Me.PropertyDescriptionSummaryPDF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryPDF.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionSummaryPDF.Name = "PropertyDescriptionSummaryPDF"
        Me.PropertyDescriptionSummaryPDF.PropertyGrid = Me.PropertyGridSummaryPDF
        Me.PropertyDescriptionSummaryPDF.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionSummaryPDF.TabIndex = 1
        Me.PropertyDescriptionSummaryPDF.TabStop = False
        '
        'PropertyGridSummaryPDF
        '
        Me.PropertyGridSummaryPDF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryPDF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryPDF.Name = "PropertyGridSummaryPDF"
        Me.PropertyGridSummaryPDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryPDF.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridSummaryPDF.TabIndex = 0
        '
        'TabPageSummaryXLSX
        '
        Me.TabPageSummaryXLSX.Controls.Add(Me.PropertyDescriptionSummaryXLSX)
        Me.TabPageSummaryXLSX.Controls.Add(Me.PropertyGridSummaryXLSX)
        Me.TabPageSummaryXLSX.Name = "TabPageSummaryXLSX"
        Me.TabPageSummaryXLSX.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryXLSX.Text = "XLSX"
        '
        'PropertyDescriptionSummaryXLSX
        '
        Me.PropertyDescriptionSummaryXLSX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryXLSX.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryXLSX.Name = "PropertyDescriptionSummaryXLSX"
        Me.PropertyDescriptionSummaryXLSX.PropertyGrid = Me.PropertyGridSummaryXLSX
        Me.PropertyDescriptionSummaryXLSX.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryXLSX.TabIndex = 3
        Me.PropertyDescriptionSummaryXLSX.TabStop = False
        '
        'PropertyGridSummaryXLSX
        '
        Me.PropertyGridSummaryXLSX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryXLSX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryXLSX.Name = "PropertyGridSummaryXLSX"
        Me.PropertyGridSummaryXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryXLSX.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryXLSX.TabIndex = 2
        '
        'TabPageSummaryXLS
        '
        Me.TabPageSummaryXLS.Controls.Add(Me.PropertyDescriptionSummaryXLS)
        Me.TabPageSummaryXLS.Controls.Add(Me.PropertyGridSummaryXLS)
        Me.TabPageSummaryXLS.Name = "TabPageSummaryXLS"
        Me.TabPageSummaryXLS.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryXLS.Text = "XLS"
        '
        'PropertyDescriptionSummaryXLS
        '
        Me.PropertyDescriptionSummaryXLS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryXLS.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryXLS.Name = "PropertyDescriptionSummaryXLS"
        Me.PropertyDescriptionSummaryXLS.PropertyGrid = Me.PropertyGridSummaryXLS
        Me.PropertyDescriptionSummaryXLS.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryXLS.TabIndex = 3
        Me.PropertyDescriptionSummaryXLS.TabStop = False
        '
        'PropertyGridSummaryXLS
        '
        Me.PropertyGridSummaryXLS.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryXLS.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryXLS.Name = "PropertyGridSummaryXLS"
        Me.PropertyGridSummaryXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryXLS.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryXLS.TabIndex = 2
        '
        'TabPageSummaryHTML
        '
        Me.TabPageSummaryHTML.Controls.Add(Me.PropertyDescriptionSummaryHTML)
        Me.TabPageSummaryHTML.Controls.Add(Me.PropertyGridSummaryHTML)
        Me.TabPageSummaryHTML.Name = "TabPageSummaryHTML"
        Me.TabPageSummaryHTML.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryHTML.Text = "HTML"
        '
        'PropertyDescriptionSummaryHTML
        '
        Me.PropertyDescriptionSummaryHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryHTML.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryHTML.Name = "PropertyDescriptionSummaryHTML"
        Me.PropertyDescriptionSummaryHTML.PropertyGrid = Me.PropertyGridSummaryHTML
        Me.PropertyDescriptionSummaryHTML.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryHTML.TabIndex = 3
        Me.PropertyDescriptionSummaryHTML.TabStop = False
        '
        'PropertyGridSummaryHTML
        '
        Me.PropertyGridSummaryHTML.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryHTML.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryHTML.Name = "PropertyGridSummaryHTML"
        Me.PropertyGridSummaryHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryHTML.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryHTML.TabIndex = 2
        '
        'TabPageSummaryMHT
        '
        Me.TabPageSummaryMHT.Controls.Add(Me.PropertyDescriptionSummaryMHT)
        Me.TabPageSummaryMHT.Controls.Add(Me.PropertyGridSummaryMHT)
        Me.TabPageSummaryMHT.Name = "TabPageSummaryMHT"
        Me.TabPageSummaryMHT.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryMHT.Text = "MHT"
        '
        'PropertyDescriptionSummaryMHT
        '
        Me.PropertyDescriptionSummaryMHT.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryMHT.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryMHT.Name = "PropertyDescriptionSummaryMHT"
        Me.PropertyDescriptionSummaryMHT.PropertyGrid = Me.PropertyGridSummaryMHT
        Me.PropertyDescriptionSummaryMHT.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryMHT.TabIndex = 3
        Me.PropertyDescriptionSummaryMHT.TabStop = False
        '
        'PropertyGridSummaryMHT
        '
        Me.PropertyGridSummaryMHT.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryMHT.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryMHT.Name = "PropertyGridSummaryMHT"
        Me.PropertyGridSummaryMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryMHT.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryMHT.TabIndex = 2
        '
        'TabPageSummaryRTF
        '
        Me.TabPageSummaryRTF.Controls.Add(Me.PropertyDescriptionSummaryRTF)
        Me.TabPageSummaryRTF.Controls.Add(Me.PropertyGridSummaryRTF)
        Me.TabPageSummaryRTF.Name = "TabPageSummaryRTF"
        Me.TabPageSummaryRTF.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryRTF.Text = "RTF"
        '
        'PropertyDescriptionSummaryRTF
        '
        Me.PropertyDescriptionSummaryRTF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryRTF.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryRTF.Name = "PropertyDescriptionSummaryRTF"
        Me.PropertyDescriptionSummaryRTF.PropertyGrid = Me.PropertyGridSummaryRTF
        Me.PropertyDescriptionSummaryRTF.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryRTF.TabIndex = 3
        Me.PropertyDescriptionSummaryRTF.TabStop = False
        '
        'PropertyGridSummaryRTF
        '
        Me.PropertyGridSummaryRTF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryRTF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryRTF.Name = "PropertyGridSummaryRTF"
        Me.PropertyGridSummaryRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryRTF.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryRTF.TabIndex = 2
        '
        'TabPageSummaryDOCX
        '
        Me.TabPageSummaryDOCX.Controls.Add(Me.PropertyDescriptionSummaryDOCX)
        Me.TabPageSummaryDOCX.Controls.Add(Me.PropertyGridSummaryDOCX)
        Me.TabPageSummaryDOCX.Name = "TabPageSummaryDOCX"
        Me.TabPageSummaryDOCX.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryDOCX.Text = "DOCX"
        '
        'PropertyDescriptionSummaryDOCX
        '
        Me.PropertyDescriptionSummaryDOCX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryDOCX.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryDOCX.Name = "PropertyDescriptionSummaryDOCX"
        Me.PropertyDescriptionSummaryDOCX.PropertyGrid = Me.PropertyGridSummaryDOCX
        Me.PropertyDescriptionSummaryDOCX.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryDOCX.TabIndex = 3
        Me.PropertyDescriptionSummaryDOCX.TabStop = False
        '
        'PropertyGridSummaryDOCX
        '
        Me.PropertyGridSummaryDOCX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryDOCX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryDOCX.Name = "PropertyGridSummaryDOCX"
        Me.PropertyGridSummaryDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryDOCX.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryDOCX.TabIndex = 2
        '
        'TabPageSummaryCSV
        '
        Me.TabPageSummaryCSV.Controls.Add(Me.PropertyDescriptionSummaryCSV)
        Me.TabPageSummaryCSV.Controls.Add(Me.PropertyGridSummaryCSV)
        Me.TabPageSummaryCSV.Name = "TabPageSummaryCSV"
        Me.TabPageSummaryCSV.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryCSV.Text = "CSV"
        '
        'PropertyDescriptionSummaryCSV
        '
        Me.PropertyDescriptionSummaryCSV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryCSV.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryCSV.Name = "PropertyDescriptionSummaryCSV"
        Me.PropertyDescriptionSummaryCSV.PropertyGrid = Me.PropertyGridSummaryCSV
        Me.PropertyDescriptionSummaryCSV.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryCSV.TabIndex = 3
        Me.PropertyDescriptionSummaryCSV.TabStop = False
        '
        'PropertyGridSummaryCSV
        '
        Me.PropertyGridSummaryCSV.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryCSV.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryCSV.Name = "PropertyGridSummaryCSV"
        Me.PropertyGridSummaryCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryCSV.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryCSV.TabIndex = 2
        '
        'TabPageSummaryText
        '
        Me.TabPageSummaryText.Controls.Add(Me.PropertyDescriptionSummaryText)
        Me.TabPageSummaryText.Controls.Add(Me.PropertyGridSummaryText)
        Me.TabPageSummaryText.Name = "TabPageSummaryText"
        Me.TabPageSummaryText.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryText.Text = "Text"
        '
        'PropertyDescriptionSummaryText
        '
        Me.PropertyDescriptionSummaryText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryText.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryText.Name = "PropertyDescriptionSummaryText"
        Me.PropertyDescriptionSummaryText.PropertyGrid = Me.PropertyGridSummaryText
        Me.PropertyDescriptionSummaryText.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryText.TabIndex = 3
        Me.PropertyDescriptionSummaryText.TabStop = False
        '
        'PropertyGridSummaryText
        '
        Me.PropertyGridSummaryText.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryText.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryText.Name = "PropertyGridSummaryText"
        Me.PropertyGridSummaryText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryText.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryText.TabIndex = 2
        '
        'TabPageSummaryImage
        '
        Me.TabPageSummaryImage.Controls.Add(Me.PropertyDescriptionSummaryImage)
        Me.TabPageSummaryImage.Controls.Add(Me.PropertyGridSummaryImage)
        Me.TabPageSummaryImage.Name = "TabPageSummaryImage"
        Me.TabPageSummaryImage.PageVisible = False
        Me.TabPageSummaryImage.Size = New System.Drawing.Size(510, 299)
        Me.TabPageSummaryImage.Text = "Image"
        '
        'PropertyDescriptionSummaryImage
        '
        Me.PropertyDescriptionSummaryImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionSummaryImage.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionSummaryImage.Name = "PropertyDescriptionSummaryImage"
        Me.PropertyDescriptionSummaryImage.PropertyGrid = Me.PropertyGridSummaryImage
        Me.PropertyDescriptionSummaryImage.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionSummaryImage.TabIndex = 3
        Me.PropertyDescriptionSummaryImage.TabStop = False
        '
        'PropertyGridSummaryImage
        '
        Me.PropertyGridSummaryImage.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridSummaryImage.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridSummaryImage.Name = "PropertyGridSummaryImage"
        Me.PropertyGridSummaryImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridSummaryImage.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridSummaryImage.TabIndex = 2
        '
        'TxtSummaryExportLocation
        '
        Me.TxtSummaryExportLocation.Location = New System.Drawing.Point(12, 28)
        Me.TxtSummaryExportLocation.Name = "TxtSummaryExportLocation"
        Me.TxtSummaryExportLocation.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.TxtSummaryExportLocation.Size = New System.Drawing.Size(272, 20)
        Me.TxtSummaryExportLocation.TabIndex = 0
        '
        'TxtSummaryFileName
        '
        Me.TxtSummaryFileName.Location = New System.Drawing.Point(12, 73)
        Me.TxtSummaryFileName.Name = "TxtSummaryFileName"
        Me.TxtSummaryFileName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.TxtSummaryFileName.Size = New System.Drawing.Size(294, 20)
        Me.TxtSummaryFileName.TabIndex = 2
        '
        'WizardPagePivot
        '
        Me.WizardPagePivot.Controls.Add(Me.LblPivotFilePreview)
        Me.WizardPagePivot.Controls.Add(Me.BtnPivotDateFormat)
        Me.WizardPagePivot.Controls.Add(Me.BtnPivotExportLocation)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotRTF)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotXLSX)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotImage)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotDOCX)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotText)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotMHT)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotXLS)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotHTML)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotCSV)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotPDF)
        Me.WizardPagePivot.Controls.Add(Me.LabelControl13)
        Me.WizardPagePivot.Controls.Add(Me.TxtPivotDateFormat)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotAddDateAfter)
        Me.WizardPagePivot.Controls.Add(Me.ChkPivotAddDateBefore)
        Me.WizardPagePivot.Controls.Add(Me.LabelControl14)
        Me.WizardPagePivot.Controls.Add(Me.LabelControl15)
        Me.WizardPagePivot.Controls.Add(Me.TabControlPivot)
        Me.WizardPagePivot.Controls.Add(Me.TxtPivotExportLocation)
        Me.WizardPagePivot.Controls.Add(Me.TxtPivotFileName)
        Me.WizardPagePivot.DescriptionText = "Export options for the Detail Grid"
        Me.WizardPagePivot.Name = "WizardPagePivot"
        Me.WizardPagePivot.Size = New System.Drawing.Size(826, 373)
        Me.WizardPagePivot.Text = "Export options for the Pivot Grid"
        '
        'LblPivotFilePreview
        '
        Me.LblPivotFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.LblPivotFilePreview.Location = New System.Drawing.Point(12, 325)
        Me.LblPivotFilePreview.Name = "LblPivotFilePreview"
        Me.LblPivotFilePreview.Size = New System.Drawing.Size(294, 13)
        Me.LblPivotFilePreview.TabIndex = 48
        Me.LblPivotFilePreview.Text = "File Name Preview"
        '
        'BtnPivotDateFormat
        '
        Me.BtnPivotDateFormat.Location = New System.Drawing.Point(290, 144)
        Me.BtnPivotDateFormat.Name = "BtnPivotDateFormat"
        Me.BtnPivotDateFormat.Size = New System.Drawing.Size(16, 20)
        Me.BtnPivotDateFormat.TabIndex = 6
        Me.BtnPivotDateFormat.Text = "..."
        '
        'BtnPivotExportLocation
        '
        Me.BtnPivotExportLocation.Location = New System.Drawing.Point(290, 28)
        Me.BtnPivotExportLocation.Name = "BtnPivotExportLocation"
        Me.BtnPivotExportLocation.Size = New System.Drawing.Size(16, 20)
        Me.BtnPivotExportLocation.TabIndex = 1
        Me.BtnPivotExportLocation.Text = "..."
        '
        'ChkPivotRTF
        '
        Me.ChkPivotRTF.Location = New System.Drawing.Point(168, 180)
        Me.ChkPivotRTF.Name = "ChkPivotRTF"
        Me.ChkPivotRTF.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotRTF.TabIndex = 12
        Me.ChkPivotRTF.Text = "RTF"
        '
        'ChkPivotXLSX
        '
        Me.ChkPivotXLSX.Location = New System.Drawing.Point(12, 209)
        Me.ChkPivotXLSX.Name = "ChkPivotXLSX"
        Me.ChkPivotXLSX.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotXLSX.TabIndex = 8
        Me.ChkPivotXLSX.Text = "XLSX"
        '
        'ChkPivotImage
        '
        Me.ChkPivotImage.Location = New System.Drawing.Point(168, 296)
        Me.ChkPivotImage.Name = "ChkPivotImage"
        Me.ChkPivotImage.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotImage.TabIndex = 16
        Me.ChkPivotImage.Text = "Image"
        '
        'ChkPivotDOCX
        '
        Me.ChkPivotDOCX.Location = New System.Drawing.Point(168, 209)
        Me.ChkPivotDOCX.Name = "ChkPivotDOCX"
        Me.ChkPivotDOCX.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotDOCX.TabIndex = 13
        Me.ChkPivotDOCX.Text = "DOCX"
        '
        'ChkPivotText
        '
        Me.ChkPivotText.Location = New System.Drawing.Point(168, 267)
        Me.ChkPivotText.Name = "ChkPivotText"
        Me.ChkPivotText.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotText.TabIndex = 15
        Me.ChkPivotText.Text = "Text"
        '
        'ChkPivotMHT
        '
        Me.ChkPivotMHT.Location = New System.Drawing.Point(12, 296)
        Me.ChkPivotMHT.Name = "ChkPivotMHT"
        Me.ChkPivotMHT.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotMHT.TabIndex = 11
        Me.ChkPivotMHT.Text = "MHT"
        '
        'ChkPivotXLS
        '
        Me.ChkPivotXLS.Location = New System.Drawing.Point(12, 238)
        Me.ChkPivotXLS.Name = "ChkPivotXLS"
        Me.ChkPivotXLS.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotXLS.TabIndex = 9
        Me.ChkPivotXLS.Text = "XLS"
        '
        'ChkPivotHTML
        '
        Me.ChkPivotHTML.Location = New System.Drawing.Point(12, 267)
        Me.ChkPivotHTML.Name = "ChkPivotHTML"
        Me.ChkPivotHTML.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotHTML.TabIndex = 10
        Me.ChkPivotHTML.Text = "HTML"
        '
        'ChkPivotCSV
        '
        Me.ChkPivotCSV.Location = New System.Drawing.Point(168, 238)
        Me.ChkPivotCSV.Name = "ChkPivotCSV"
        Me.ChkPivotCSV.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotCSV.TabIndex = 14
        Me.ChkPivotCSV.Text = "CSV"
        '
        'ChkPivotPDF
        '
        Me.ChkPivotPDF.Location = New System.Drawing.Point(12, 180)
        Me.ChkPivotPDF.Name = "ChkPivotPDF"
        Me.ChkPivotPDF.Size = New System.Drawing.Size(138, 23)
        Me.ChkPivotPDF.TabIndex = 7
        Me.ChkPivotPDF.Text = "PDF"
        '
        'LabelControl13
        '
        Me.LabelControl13.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl13.Name = "LabelControl13"
        Me.LabelControl13.Size = New System.Drawing.Size(60, 13)
        Me.LabelControl13.TabIndex = 47
        Me.LabelControl13.Text = "Date Format"
        '
        'TxtPivotDateFormat
        '
        Me.TxtPivotDateFormat.Location = New System.Drawing.Point(12, 144)
        Me.TxtPivotDateFormat.Name = "TxtPivotDateFormat"
        Me.TxtPivotDateFormat.Size = New System.Drawing.Size(272, 20)
        Me.TxtPivotDateFormat.TabIndex = 5
        '
        'ChkPivotAddDateAfter
        '
        Me.ChkPivotAddDateAfter.Location = New System.Drawing.Point(168, 99)
        Me.ChkPivotAddDateAfter.Name = "ChkPivotAddDateAfter"
        Me.ChkPivotAddDateAfter.Properties.Caption = "Add Date After"
        Me.ChkPivotAddDateAfter.Size = New System.Drawing.Size(108, 20)
        Me.ChkPivotAddDateAfter.TabIndex = 4
        '
        'ChkPivotAddDateBefore
        '
        Me.ChkPivotAddDateBefore.Location = New System.Drawing.Point(12, 99)
        Me.ChkPivotAddDateBefore.Name = "ChkPivotAddDateBefore"
        Me.ChkPivotAddDateBefore.Properties.Caption = "Add Date Before"
        Me.ChkPivotAddDateBefore.Size = New System.Drawing.Size(104, 20)
        Me.ChkPivotAddDateBefore.TabIndex = 3
        '
        'LabelControl14
        '
        Me.LabelControl14.Location = New System.Drawing.Point(12, 9)
        Me.LabelControl14.Name = "LabelControl14"
        Me.LabelControl14.Size = New System.Drawing.Size(75, 13)
        Me.LabelControl14.TabIndex = 43
        Me.LabelControl14.Text = "Export Location"
        '
        'LabelControl15
        '
        Me.LabelControl15.Location = New System.Drawing.Point(12, 54)
        Me.LabelControl15.Name = "LabelControl15"
        Me.LabelControl15.Size = New System.Drawing.Size(77, 13)
        Me.LabelControl15.TabIndex = 41
        Me.LabelControl15.Text = "Export Filename"
        '
        'TabControlPivot
        '
        Me.TabControlPivot.Location = New System.Drawing.Point(326, 18)
        Me.TabControlPivot.Name = "TabControlPivot"
        Me.TabControlPivot.SelectedTabPage = Me.TabPagePivotPDF
        Me.TabControlPivot.Size = New System.Drawing.Size(512, 324)
        Me.TabControlPivot.TabIndex = 15
        Me.TabControlPivot.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.TabPagePivotPDF, Me.TabPagePivotXLSX, Me.TabPagePivotXLS, Me.TabPagePivotHTML, Me.TabPagePivotMHT, Me.TabPagePivotRTF, Me.TabPagePivotDOCX, Me.TabPagePivotCSV, Me.TabPagePivotText, Me.TabPagePivotImage})
        '
        'TabPagePivotPDF
        '
        Me.TabPagePivotPDF.Controls.Add(Me.PropertyDescriptionPivotPDF)
        Me.TabPagePivotPDF.Controls.Add(Me.PropertyGridPivotPDF)
        Me.TabPagePivotPDF.Name = "TabPagePivotPDF"
        Me.TabPagePivotPDF.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotPDF.Text = "PDF"
        '
        'PropertyDescriptionPivotPDF
        '
        Me.PropertyDescriptionPivotPDF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotPDF.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotPDF.Name = "PropertyDescriptionPivotPDF"
        Me.PropertyDescriptionPivotPDF.PropertyGrid = Me.PropertyGridPivotPDF
        Me.PropertyDescriptionPivotPDF.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotPDF.TabIndex = 1
        Me.PropertyDescriptionPivotPDF.TabStop = False
        '
        'PropertyGridPivotPDF
        '
        Me.PropertyGridPivotPDF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotPDF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotPDF.Name = "PropertyGridPivotPDF"
        Me.PropertyGridPivotPDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotPDF.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridPivotPDF.TabIndex = 0
        '
        'TabPagePivotXLSX
        '
        Me.TabPagePivotXLSX.Controls.Add(Me.PropertyDescriptionPivotXLSX)
        Me.TabPagePivotXLSX.Controls.Add(Me.PropertyGridPivotXLSX)
        Me.TabPagePivotXLSX.Name = "TabPagePivotXLSX"
        Me.TabPagePivotXLSX.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotXLSX.Text = "XLSX"
        '
        'PropertyDescriptionPivotXLSX
        '
        Me.PropertyDescriptionPivotXLSX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotXLSX.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotXLSX.Name = "PropertyDescriptionPivotXLSX"
        Me.PropertyDescriptionPivotXLSX.PropertyGrid = Me.PropertyGridPivotXLSX
        Me.PropertyDescriptionPivotXLSX.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotXLSX.TabIndex = 3
        Me.PropertyDescriptionPivotXLSX.TabStop = False
        '
        'PropertyGridPivotXLSX
        '
        Me.PropertyGridPivotXLSX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotXLSX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotXLSX.Name = "PropertyGridPivotXLSX"
        Me.PropertyGridPivotXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotXLSX.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotXLSX.TabIndex = 2
        '
        'TabPagePivotXLS
        '
        Me.TabPagePivotXLS.Controls.Add(Me.PropertyDescriptionPivotXLS)
        Me.TabPagePivotXLS.Controls.Add(Me.PropertyGridPivotXLS)
        Me.TabPagePivotXLS.Name = "TabPagePivotXLS"
        Me.TabPagePivotXLS.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotXLS.Text = "XLS"
        '
        'PropertyDescriptionPivotXLS
        '
        Me.PropertyDescriptionPivotXLS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotXLS.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotXLS.Name = "PropertyDescriptionPivotXLS"
        Me.PropertyDescriptionPivotXLS.PropertyGrid = Me.PropertyGridPivotXLS
        Me.PropertyDescriptionPivotXLS.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotXLS.TabIndex = 3
        Me.PropertyDescriptionPivotXLS.TabStop = False
        '
        'PropertyGridPivotXLS
        '
        Me.PropertyGridPivotXLS.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotXLS.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotXLS.Name = "PropertyGridPivotXLS"
        Me.PropertyGridPivotXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotXLS.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotXLS.TabIndex = 2
        '
        'TabPagePivotHTML
        '
        Me.TabPagePivotHTML.Controls.Add(Me.PropertyDescriptionPivotHTML)
        Me.TabPagePivotHTML.Controls.Add(Me.PropertyGridPivotHTML)
    End Sub

End Class
