Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart4()
        '
        'TabPagePivotHTML
        '
        Me.TabPagePivotHTML.Name = "TabPagePivotHTML"
        Me.TabPagePivotHTML.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotHTML.Text = "HTML"
        '
        'PropertyDescriptionPivotHTML
        '
        Me.PropertyDescriptionPivotHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotHTML.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotHTML.Name = "PropertyDescriptionPivotHTML"
        Me.PropertyDescriptionPivotHTML.PropertyGrid = Me.PropertyGridPivotHTML
        Me.PropertyDescriptionPivotHTML.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotHTML.TabIndex = 3
        Me.PropertyDescriptionPivotHTML.TabStop = False
        '
        'PropertyGridPivotHTML
        '
        Me.PropertyGridPivotHTML.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotHTML.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotHTML.Name = "PropertyGridPivotHTML"
        Me.PropertyGridPivotHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridPivotHTML.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotHTML.TabIndex = 2
        '
        'TabPagePivotMHT
        '
        Me.TabPagePivotMHT.Controls.Add(Me.PropertyDescriptionPivotMHT)
        Me.TabPagePivotMHT.Controls.Add(Me.PropertyGridPivotMHT)
        Me.TabPagePivotMHT.Name = "TabPagePivotMHT"
        Me.TabPagePivotMHT.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotMHT.Text = "MHT"
        '
        'PropertyDescriptionPivotMHT
        '
        Me.PropertyDescriptionPivotMHT.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotMHT.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotMHT.Name = "PropertyDescriptionPivotMHT"
        Me.PropertyDescriptionPivotMHT.PropertyGrid = Me.PropertyGridPivotMHT
        Me.PropertyDescriptionPivotMHT.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotMHT.TabIndex = 3
        Me.PropertyDescriptionPivotMHT.TabStop = False
        '
        'PropertyGridPivotMHT
        '
        Me.PropertyGridPivotMHT.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotMHT.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotMHT.Name = "PropertyGridPivotMHT"
        Me.PropertyGridPivotMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridPivotMHT.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotMHT.TabIndex = 2
        '
        'TabPagePivotRTF
        '
        Me.TabPagePivotRTF.Controls.Add(Me.PropertyDescriptionPivotRTF)
        Me.TabPagePivotRTF.Controls.Add(Me.PropertyGridPivotRTF)
        Me.TabPagePivotRTF.Name = "TabPagePivotRTF"
        Me.TabPagePivotRTF.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotRTF.Text = "RTF"
        '
        'PropertyDescriptionPivotRTF
        '
        Me.PropertyDescriptionPivotRTF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotRTF.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotRTF.Name = "PropertyDescriptionPivotRTF"
        Me.PropertyDescriptionPivotRTF.PropertyGrid = Me.PropertyGridPivotRTF
        Me.PropertyDescriptionPivotRTF.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotRTF.TabIndex = 3
        Me.PropertyDescriptionPivotRTF.TabStop = False
        '
        'PropertyGridPivotRTF
        '
        Me.PropertyGridPivotRTF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotRTF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotRTF.Name = "PropertyGridPivotRTF"
        Me.PropertyGridPivotRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridPivotRTF.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotRTF.TabIndex = 2
        '
        'TabPagePivotDOCX
        '
        Me.TabPagePivotDOCX.Controls.Add(Me.PropertyDescriptionPivotDOCX)
        Me.TabPagePivotDOCX.Controls.Add(Me.PropertyGridPivotDOCX)
        Me.TabPagePivotDOCX.Name = "TabPagePivotDOCX"
        Me.TabPagePivotDOCX.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotDOCX.Text = "DOCX"
        '
        'PropertyDescriptionPivotDOCX
        '
        Me.PropertyDescriptionPivotDOCX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotDOCX.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotDOCX.Name = "PropertyDescriptionPivotDOCX"
        Me.PropertyDescriptionPivotDOCX.PropertyGrid = Me.PropertyGridPivotDOCX
        Me.PropertyDescriptionPivotDOCX.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotDOCX.TabIndex = 3
        Me.PropertyDescriptionPivotDOCX.TabStop = False
        '
        'PropertyGridPivotDOCX
        '
        Me.PropertyGridPivotDOCX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotDOCX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotDOCX.Name = "PropertyGridPivotDOCX"
        Me.PropertyGridPivotDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridPivotDOCX.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotDOCX.TabIndex = 2
        '
        'TabPagePivotCSV
        '
        Me.TabPagePivotCSV.Controls.Add(Me.PropertyDescriptionPivotCSV)
        Me.TabPagePivotCSV.Controls.Add(Me.PropertyGridPivotCSV)
        Me.TabPagePivotCSV.Name = "TabPagePivotCSV"
        Me.TabPagePivotCSV.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotCSV.Text = "CSV"
        '
        'PropertyDescriptionPivotCSV
        '
        Me.PropertyDescriptionPivotCSV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotCSV.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotCSV.Name = "PropertyDescriptionPivotCSV"
        Me.PropertyDescriptionPivotCSV.PropertyGrid = Me.PropertyGridPivotCSV
        Me.PropertyDescriptionPivotCSV.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotCSV.TabIndex = 3
        Me.PropertyDescriptionPivotCSV.TabStop = False
        '
        'PropertyGridPivotCSV
        '
        Me.PropertyGridPivotCSV.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotCSV.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotCSV.Name = "PropertyGridPivotCSV"
        Me.PropertyGridPivotCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridPivotCSV.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotCSV.TabIndex = 2
        '
        'TabPagePivotText
        '
        Me.TabPagePivotText.Controls.Add(Me.PropertyDescriptionPivotText)
        Me.TabPagePivotText.Controls.Add(Me.PropertyGridPivotText)
        Me.TabPagePivotText.Name = "TabPagePivotText"
        Me.TabPagePivotText.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotText.Text = "Text"
        '
        'PropertyDescriptionPivotText
        '
        Me.PropertyDescriptionPivotText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotText.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotText.Name = "PropertyDescriptionPivotText"
        Me.PropertyDescriptionPivotText.PropertyGrid = Me.PropertyGridPivotText
        Me.PropertyDescriptionPivotText.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotText.TabIndex = 3
        Me.PropertyDescriptionPivotText.TabStop = False
        '
        'PropertyGridPivotText
        '
        Me.PropertyGridPivotText.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotText.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotText.Name = "PropertyGridPivotText"
        Me.PropertyGridPivotText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridPivotText.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotText.TabIndex = 2
        '
        'TabPagePivotImage
        '
        Me.TabPagePivotImage.Controls.Add(Me.PropertyDescriptionPivotImage)
        Me.TabPagePivotImage.Controls.Add(Me.PropertyGridPivotImage)
        Me.TabPagePivotImage.Name = "TabPagePivotImage"
        Me.TabPagePivotImage.PageVisible = False
        Me.TabPagePivotImage.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotImage.Text = "Image"
        '
        'PropertyDescriptionPivotImage
        '
        Me.PropertyDescriptionPivotImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotImage.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionPivotImage.Name = "PropertyDescriptionPivotImage"
        Me.PropertyDescriptionPivotImage.PropertyGrid = Me.PropertyGridPivotImage
        Me.PropertyDescriptionPivotImage.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionPivotImage.TabIndex = 3
        Me.PropertyDescriptionPivotImage.TabStop = False
        '
        'PropertyGridPivotImage
        '
        Me.PropertyGridPivotImage.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PropertyGridPivotImage.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotImage.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotImage.Name = "PropertyGridPivotImage"
        Me.PropertyGridPivotImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridPivotImage.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridPivotImage.TabIndex = 2
        '
        'TxtPivotExportLocation
        '
        Me.TxtPivotExportLocation.Location = New System.Drawing.Point(12, 28)
        Me.TxtPivotExportLocation.Name = "TxtPivotExportLocation"
        Me.TxtPivotExportLocation.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(CType(-5, DevExpress.XtraEditors.Controls.ButtonPredefines))})
        Me.TxtPivotExportLocation.Size = New System.Drawing.Size(272, 20)
        Me.TxtPivotExportLocation.TabIndex = 0
        '
        'TxtPivotFileName
        '
        Me.TxtPivotFileName.Location = New System.Drawing.Point(12, 73)
        Me.TxtPivotFileName.Name = "TxtPivotFileName"
        Me.TxtPivotFileName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(CType(-5, DevExpress.XtraEditors.Controls.ButtonPredefines))})
        Me.TxtPivotFileName.Size = New System.Drawing.Size(294, 20)
        Me.TxtPivotFileName.TabIndex = 2
        '
        'WizardPageGauge
        '
        Me.WizardPageGauge.Controls.Add(Me.LblGaugeFilePreview)
        Me.WizardPageGauge.Controls.Add(Me.BtnGaugeDateFormat)
        Me.WizardPageGauge.Controls.Add(Me.BtnGaugeExportLocation)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeRTF)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeXLSX)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeImage)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeDOCX)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeText)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeMHT)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeXLS)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeHTML)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeCSV)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugePDF)
        Me.WizardPageGauge.Controls.Add(Me.LabelControl19)
        Me.WizardPageGauge.Controls.Add(Me.TxtGaugeDateFormat)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeAddDateAfter)
        Me.WizardPageGauge.Controls.Add(Me.ChkGaugeAddDateBefore)
        Me.WizardPageGauge.Controls.Add(Me.LabelControl20)
        Me.WizardPageGauge.Controls.Add(Me.LabelControl21)
        Me.WizardPageGauge.Controls.Add(Me.TabControlGauge)
        Me.WizardPageGauge.Controls.Add(Me.TxtGaugeExportLocation)
        Me.WizardPageGauge.Controls.Add(Me.TxtGaugeFileName)
        Me.WizardPageGauge.DescriptionText = "Export options for the Gauge"
        Me.WizardPageGauge.Name = "WizardPageGauge"
        Me.WizardPageGauge.Size = New System.Drawing.Size(826, 373)
        Me.WizardPageGauge.Text = "Export options for the Gauge"
        '
        'LblGaugeFilePreview
        '
        Me.LblGaugeFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.LblGaugeFilePreview.Location = New System.Drawing.Point(12, 325)
        Me.LblGaugeFilePreview.Name = "LblGaugeFilePreview"
        Me.LblGaugeFilePreview.Size = New System.Drawing.Size(294, 13)
        Me.LblGaugeFilePreview.TabIndex = 86
        Me.LblGaugeFilePreview.Text = "File Name Preview"
        '
        'BtnGaugeDateFormat
        '
        Me.BtnGaugeDateFormat.Location = New System.Drawing.Point(290, 144)
        Me.BtnGaugeDateFormat.Name = "BtnGaugeDateFormat"
        Me.BtnGaugeDateFormat.Size = New System.Drawing.Size(16, 20)
        Me.BtnGaugeDateFormat.TabIndex = 6
        Me.BtnGaugeDateFormat.Text = "..."
        '
        'BtnGaugeExportLocation
        '
        Me.BtnGaugeExportLocation.Location = New System.Drawing.Point(290, 28)
        Me.BtnGaugeExportLocation.Name = "BtnGaugeExportLocation"
        Me.BtnGaugeExportLocation.Size = New System.Drawing.Size(16, 20)
        Me.BtnGaugeExportLocation.TabIndex = 1
        Me.BtnGaugeExportLocation.Text = "..."
        '
        'ChkGaugeRTF
        '
        Me.ChkGaugeRTF.Location = New System.Drawing.Point(168, 180)
        Me.ChkGaugeRTF.Name = "ChkGaugeRTF"
        Me.ChkGaugeRTF.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeRTF.TabIndex = 12
        Me.ChkGaugeRTF.Text = "RTF"
        '
        'ChkGaugeXLSX
        '
        Me.ChkGaugeXLSX.Location = New System.Drawing.Point(12, 209)
        Me.ChkGaugeXLSX.Name = "ChkGaugeXLSX"
        Me.ChkGaugeXLSX.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeXLSX.TabIndex = 8
        Me.ChkGaugeXLSX.Text = "XLSX"
        '
        'ChkGaugeImage
        '
        Me.ChkGaugeImage.Location = New System.Drawing.Point(168, 296)
        Me.ChkGaugeImage.Name = "ChkGaugeImage"
        Me.ChkGaugeImage.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeImage.TabIndex = 16
        Me.ChkGaugeImage.Text = "Image"
        '
        'ChkGaugeDOCX
        '
        Me.ChkGaugeDOCX.Location = New System.Drawing.Point(168, 209)
        Me.ChkGaugeDOCX.Name = "ChkGaugeDOCX"
        Me.ChkGaugeDOCX.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeDOCX.TabIndex = 13
        Me.ChkGaugeDOCX.Text = "DOCX"
        '
        'ChkGaugeText
        '
        Me.ChkGaugeText.Location = New System.Drawing.Point(168, 267)
        Me.ChkGaugeText.Name = "ChkGaugeText"
        Me.ChkGaugeText.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeText.TabIndex = 15
        Me.ChkGaugeText.Text = "Text"
        '
        'ChkGaugeMHT
        '
        Me.ChkGaugeMHT.Location = New System.Drawing.Point(12, 296)
        Me.ChkGaugeMHT.Name = "ChkGaugeMHT"
        Me.ChkGaugeMHT.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeMHT.TabIndex = 11
        Me.ChkGaugeMHT.Text = "MHT"
        '
        'ChkGaugeXLS
        '
        Me.ChkGaugeXLS.Location = New System.Drawing.Point(12, 238)
        Me.ChkGaugeXLS.Name = "ChkGaugeXLS"
        Me.ChkGaugeXLS.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeXLS.TabIndex = 9
        Me.ChkGaugeXLS.Text = "XLS"
        '
        'ChkGaugeHTML
        '
        Me.ChkGaugeHTML.Location = New System.Drawing.Point(12, 267)
        Me.ChkGaugeHTML.Name = "ChkGaugeHTML"
        Me.ChkGaugeHTML.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeHTML.TabIndex = 10
        Me.ChkGaugeHTML.Text = "HTML"
        '
        'ChkGaugeCSV
        '
        Me.ChkGaugeCSV.Location = New System.Drawing.Point(168, 238)
        Me.ChkGaugeCSV.Name = "ChkGaugeCSV"
        Me.ChkGaugeCSV.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugeCSV.TabIndex = 14
        Me.ChkGaugeCSV.Text = "CSV"
        '
        'ChkGaugePDF
        '
        Me.ChkGaugePDF.Location = New System.Drawing.Point(12, 180)
        Me.ChkGaugePDF.Name = "ChkGaugePDF"
        Me.ChkGaugePDF.Size = New System.Drawing.Size(138, 23)
        Me.ChkGaugePDF.TabIndex = 7
        Me.ChkGaugePDF.Text = "PDF"
        '
        'LabelControl19
        '
        Me.LabelControl19.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl19.Name = "LabelControl19"
        Me.LabelControl19.Size = New System.Drawing.Size(60, 13)
        Me.LabelControl19.TabIndex = 85
        Me.LabelControl19.Text = "Date Format"
        '
        'TxtGaugeDateFormat
        '
        Me.TxtGaugeDateFormat.Location = New System.Drawing.Point(12, 144)
        Me.TxtGaugeDateFormat.Name = "TxtGaugeDateFormat"
        Me.TxtGaugeDateFormat.Size = New System.Drawing.Size(272, 20)
        Me.TxtGaugeDateFormat.TabIndex = 5
        '
        'ChkGaugeAddDateAfter
        '
        Me.ChkGaugeAddDateAfter.Location = New System.Drawing.Point(168, 99)
        Me.ChkGaugeAddDateAfter.Name = "ChkGaugeAddDateAfter"
        Me.ChkGaugeAddDateAfter.Properties.Caption = "Add Date After"
        Me.ChkGaugeAddDateAfter.Size = New System.Drawing.Size(108, 20)
        Me.ChkGaugeAddDateAfter.TabIndex = 4
        '
        'ChkGaugeAddDateBefore
        '
        Me.ChkGaugeAddDateBefore.Location = New System.Drawing.Point(12, 99)
        Me.ChkGaugeAddDateBefore.Name = "ChkGaugeAddDateBefore"
        Me.ChkGaugeAddDateBefore.Properties.Caption = "Add Date Before"
        Me.ChkGaugeAddDateBefore.Size = New System.Drawing.Size(104, 20)
        Me.ChkGaugeAddDateBefore.TabIndex = 3
        '
        'LabelControl20
        '
        Me.LabelControl20.Location = New System.Drawing.Point(12, 9)
        Me.LabelControl20.Name = "LabelControl20"
        Me.LabelControl20.Size = New System.Drawing.Size(75, 13)
        Me.LabelControl20.TabIndex = 81
        Me.LabelControl20.Text = "Export Location"
        '
        'LabelControl21
        '
        Me.LabelControl21.Location = New System.Drawing.Point(12, 54)
        Me.LabelControl21.Name = "LabelControl21"
        Me.LabelControl21.Size = New System.Drawing.Size(77, 13)
        Me.LabelControl21.TabIndex = 79
        Me.LabelControl21.Text = "Export Filename"
        '
        'TabControlGauge
        '
        Me.TabControlGauge.Location = New System.Drawing.Point(326, 18)
        Me.TabControlGauge.Name = "TabControlGauge"
        Me.TabControlGauge.SelectedTabPage = Me.TabPageGaugePDF
        Me.TabControlGauge.Size = New System.Drawing.Size(512, 324)
        Me.TabControlGauge.TabIndex = 15
        Me.TabControlGauge.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.TabPageGaugePDF, Me.TabPageGaugeXLSX, Me.TabPageGaugeXLS, Me.TabPageGaugeHTML, Me.TabPageGaugeMHT, Me.TabPageGaugeRTF, Me.TabPageGaugeDOCX, Me.TabPageGaugeCSV, Me.TabPageGaugeText, Me.TabPageGaugeImage})
        '
        'TabPageGaugePDF
        '
        Me.TabPageGaugePDF.Controls.Add(Me.PropertyDescriptionGaugePDF)
        Me.TabPageGaugePDF.Controls.Add(Me.PropertyGridGaugePDF)
        Me.TabPageGaugePDF.Name = "TabPageGaugePDF"
        Me.TabPageGaugePDF.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugePDF.Text = "PDF"
        '
        'PropertyDescriptionGaugePDF
        '
        Me.PropertyDescriptionGaugePDF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugePDF.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionGaugePDF.Name = "PropertyDescriptionGaugePDF"
        Me.PropertyDescriptionGaugePDF.PropertyGrid = Me.PropertyGridGaugePDF
        Me.PropertyDescriptionGaugePDF.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionGaugePDF.TabIndex = 1
        Me.PropertyDescriptionGaugePDF.TabStop = False
        '
        'PropertyGridGaugePDF
        '
        Me.PropertyGridGaugePDF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugePDF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugePDF.Name = "PropertyGridGaugePDF"
        Me.PropertyGridGaugePDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugePDF.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridGaugePDF.TabIndex = 0
        '
        'TabPageGaugeXLSX
        '
        Me.TabPageGaugeXLSX.Controls.Add(Me.PropertyDescriptionGaugeXLSX)
        Me.TabPageGaugeXLSX.Controls.Add(Me.PropertyGridGaugeXLSX)
        Me.TabPageGaugeXLSX.Name = "TabPageGaugeXLSX"
        Me.TabPageGaugeXLSX.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeXLSX.Text = "XLSX"
        '
        'PropertyDescriptionGaugeXLSX
        '
        Me.PropertyDescriptionGaugeXLSX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeXLSX.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeXLSX.Name = "PropertyDescriptionGaugeXLSX"
        Me.PropertyDescriptionGaugeXLSX.PropertyGrid = Me.PropertyGridGaugeXLSX
        Me.PropertyDescriptionGaugeXLSX.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeXLSX.TabIndex = 3
        Me.PropertyDescriptionGaugeXLSX.TabStop = False
        '
        'PropertyGridGaugeXLSX
        '
        Me.PropertyGridGaugeXLSX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeXLSX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeXLSX.Name = "PropertyGridGaugeXLSX"
        Me.PropertyGridGaugeXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeXLSX.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeXLSX.TabIndex = 2
        '
        'TabPageGaugeXLS
        '
        Me.TabPageGaugeXLS.Controls.Add(Me.PropertyDescriptionGaugeXLS)
        Me.TabPageGaugeXLS.Controls.Add(Me.PropertyGridGaugeXLS)
        Me.TabPageGaugeXLS.Name = "TabPageGaugeXLS"
        Me.TabPageGaugeXLS.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeXLS.Text = "XLS"
        '
        'PropertyDescriptionGaugeXLS
        '
        Me.PropertyDescriptionGaugeXLS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeXLS.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeXLS.Name = "PropertyDescriptionGaugeXLS"
        Me.PropertyDescriptionGaugeXLS.PropertyGrid = Me.PropertyGridGaugeXLS
        Me.PropertyDescriptionGaugeXLS.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeXLS.TabIndex = 3
        Me.PropertyDescriptionGaugeXLS.TabStop = False
        '
        'PropertyGridGaugeXLS
        '
        Me.PropertyGridGaugeXLS.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeXLS.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeXLS.Name = "PropertyGridGaugeXLS"
        Me.PropertyGridGaugeXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeXLS.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeXLS.TabIndex = 2
        '
        'TabPageGaugeHTML
        '
        Me.TabPageGaugeHTML.Controls.Add(Me.PropertyDescriptionGaugeHTML)
        Me.TabPageGaugeHTML.Controls.Add(Me.PropertyGridGaugeHTML)
        Me.TabPageGaugeHTML.Name = "TabPageGaugeHTML"
        Me.TabPageGaugeHTML.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeHTML.Text = "HTML"
        '
        'PropertyDescriptionGaugeHTML
        '
        Me.PropertyDescriptionGaugeHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeHTML.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeHTML.Name = "PropertyDescriptionGaugeHTML"
        Me.PropertyDescriptionGaugeHTML.PropertyGrid = Me.PropertyGridGaugeHTML
        Me.PropertyDescriptionGaugeHTML.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeHTML.TabIndex = 3
        Me.PropertyDescriptionGaugeHTML.TabStop = False
        '
        'PropertyGridGaugeHTML
        '
        Me.PropertyGridGaugeHTML.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeHTML.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeHTML.Name = "PropertyGridGaugeHTML"
        Me.PropertyGridGaugeHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeHTML.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeHTML.TabIndex = 2
        '
        'TabPageGaugeMHT
        '
        Me.TabPageGaugeMHT.Controls.Add(Me.PropertyDescriptionGaugeMHT)
        Me.TabPageGaugeMHT.Controls.Add(Me.PropertyGridGaugeMHT)
        Me.TabPageGaugeMHT.Name = "TabPageGaugeMHT"
        Me.TabPageGaugeMHT.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeMHT.Text = "MHT"
        '
        'PropertyDescriptionGaugeMHT
        '
        Me.PropertyDescriptionGaugeMHT.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeMHT.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeMHT.Name = "PropertyDescriptionGaugeMHT"
        Me.PropertyDescriptionGaugeMHT.PropertyGrid = Me.PropertyGridGaugeMHT
        Me.PropertyDescriptionGaugeMHT.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeMHT.TabIndex = 3
        Me.PropertyDescriptionGaugeMHT.TabStop = False
        '
        'PropertyGridGaugeMHT
        '
        Me.PropertyGridGaugeMHT.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeMHT.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeMHT.Name = "PropertyGridGaugeMHT"
        Me.PropertyGridGaugeMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeMHT.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeMHT.TabIndex = 2
        '
        'TabPageGaugeRTF
        '
        Me.TabPageGaugeRTF.Controls.Add(Me.PropertyDescriptionGaugeRTF)
        Me.TabPageGaugeRTF.Controls.Add(Me.PropertyGridGaugeRTF)
        Me.TabPageGaugeRTF.Name = "TabPageGaugeRTF"
        Me.TabPageGaugeRTF.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeRTF.Text = "RTF"
        '
        'PropertyDescriptionGaugeRTF
        '
        Me.PropertyDescriptionGaugeRTF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeRTF.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeRTF.Name = "PropertyDescriptionGaugeRTF"
        Me.PropertyDescriptionGaugeRTF.PropertyGrid = Me.PropertyGridGaugeRTF
        Me.PropertyDescriptionGaugeRTF.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeRTF.TabIndex = 3
        Me.PropertyDescriptionGaugeRTF.TabStop = False
        '
        'PropertyGridGaugeRTF
        '
        Me.PropertyGridGaugeRTF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeRTF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeRTF.Name = "PropertyGridGaugeRTF"
        Me.PropertyGridGaugeRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeRTF.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeRTF.TabIndex = 2
        '
        'TabPageGaugeDOCX
        '
        Me.TabPageGaugeDOCX.Controls.Add(Me.PropertyDescriptionGaugeDOCX)
        Me.TabPageGaugeDOCX.Controls.Add(Me.PropertyGridGaugeDOCX)
        Me.TabPageGaugeDOCX.Name = "TabPageGaugeDOCX"
        Me.TabPageGaugeDOCX.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeDOCX.Text = "DOCX"
        '
        'PropertyDescriptionGaugeDOCX
        '
        Me.PropertyDescriptionGaugeDOCX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeDOCX.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeDOCX.Name = "PropertyDescriptionGaugeDOCX"
        Me.PropertyDescriptionGaugeDOCX.PropertyGrid = Me.PropertyGridGaugeDOCX
        Me.PropertyDescriptionGaugeDOCX.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeDOCX.TabIndex = 3
        Me.PropertyDescriptionGaugeDOCX.TabStop = False
        '
        'PropertyGridGaugeDOCX
        '
        Me.PropertyGridGaugeDOCX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeDOCX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeDOCX.Name = "PropertyGridGaugeDOCX"
        Me.PropertyGridGaugeDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeDOCX.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeDOCX.TabIndex = 2
        '
        'TabPageGaugeCSV
        '
        Me.TabPageGaugeCSV.Controls.Add(Me.PropertyDescriptionGaugeCSV)
        Me.TabPageGaugeCSV.Controls.Add(Me.PropertyGridGaugeCSV)
        Me.TabPageGaugeCSV.Name = "TabPageGaugeCSV"
        Me.TabPageGaugeCSV.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeCSV.Text = "CSV"
        '
        'PropertyDescriptionGaugeCSV
        '
        Me.PropertyDescriptionGaugeCSV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeCSV.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeCSV.Name = "PropertyDescriptionGaugeCSV"
        Me.PropertyDescriptionGaugeCSV.PropertyGrid = Me.PropertyGridGaugeCSV
        Me.PropertyDescriptionGaugeCSV.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeCSV.TabIndex = 3
        Me.PropertyDescriptionGaugeCSV.TabStop = False
        '
        'PropertyGridGaugeCSV
        '
        Me.PropertyGridGaugeCSV.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeCSV.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeCSV.Name = "PropertyGridGaugeCSV"
        Me.PropertyGridGaugeCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeCSV.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeCSV.TabIndex = 2
        '
        'TabPageGaugeText
        '
        Me.TabPageGaugeText.Controls.Add(Me.PropertyDescriptionGaugeText)
        Me.TabPageGaugeText.Controls.Add(Me.PropertyGridGaugeText)
        Me.TabPageGaugeText.Name = "TabPageGaugeText"
        Me.TabPageGaugeText.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeText.Text = "Text"
        '
        'PropertyDescriptionGaugeText
        '
        Me.PropertyDescriptionGaugeText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeText.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeText.Name = "PropertyDescriptionGaugeText"
        Me.PropertyDescriptionGaugeText.PropertyGrid = Me.PropertyGridGaugeText
        Me.PropertyDescriptionGaugeText.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeText.TabIndex = 3
        Me.PropertyDescriptionGaugeText.TabStop = False
        '
        'PropertyGridGaugeText
        '
        Me.PropertyGridGaugeText.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeText.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeText.Name = "PropertyGridGaugeText"
        Me.PropertyGridGaugeText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeText.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeText.TabIndex = 2
        '
        'TabPageGaugeImage
        '
        Me.TabPageGaugeImage.Controls.Add(Me.PropertyDescriptionGaugeImage)
        Me.TabPageGaugeImage.Controls.Add(Me.PropertyGridGaugeImage)
        Me.TabPageGaugeImage.Name = "TabPageGaugeImage"
        Me.TabPageGaugeImage.Size = New System.Drawing.Size(510, 299)
        Me.TabPageGaugeImage.Text = "Image"
        '
        'PropertyDescriptionGaugeImage
        '
        Me.PropertyDescriptionGaugeImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionGaugeImage.Location = New System.Drawing.Point(0, 423)
        Me.PropertyDescriptionGaugeImage.Name = "PropertyDescriptionGaugeImage"
        Me.PropertyDescriptionGaugeImage.PropertyGrid = Me.PropertyGridGaugeImage
        Me.PropertyDescriptionGaugeImage.Size = New System.Drawing.Size(510, -124)
        Me.PropertyDescriptionGaugeImage.TabIndex = 3
        Me.PropertyDescriptionGaugeImage.TabStop = False
        '
        'PropertyGridGaugeImage
        '
        Me.PropertyGridGaugeImage.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridGaugeImage.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridGaugeImage.Name = "PropertyGridGaugeImage"
        Me.PropertyGridGaugeImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.True
        Me.PropertyGridGaugeImage.Size = New System.Drawing.Size(510, 423)
        Me.PropertyGridGaugeImage.TabIndex = 2
        '
        'TxtGaugeExportLocation
        '
        Me.TxtGaugeExportLocation.Location = New System.Drawing.Point(12, 28)
        Me.TxtGaugeExportLocation.Name = "TxtGaugeExportLocation"
        Me.TxtGaugeExportLocation.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(CType(-5, DevExpress.XtraEditors.Controls.ButtonPredefines))})
        Me.TxtGaugeExportLocation.Size = New System.Drawing.Size(272, 20)
        Me.TxtGaugeExportLocation.TabIndex = 0
        '
        'TxtGaugeFileName
        '
        Me.TxtGaugeFileName.Location = New System.Drawing.Point(12, 73)
        Me.TxtGaugeFileName.Name = "TxtGaugeFileName"
        Me.TxtGaugeFileName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(CType(-5, DevExpress.XtraEditors.Controls.ButtonPredefines))})
        Me.TxtGaugeFileName.Size = New System.Drawing.Size(294, 20)
        Me.TxtGaugeFileName.TabIndex = 2
        '
        'WizardPageChart
        '
        Me.WizardPageChart.Controls.Add(Me.LblChartFilePreview)
        Me.WizardPageChart.Controls.Add(Me.BtnChartDateFormat)
        Me.WizardPageChart.Controls.Add(Me.BtnChartExportLocation)
        Me.WizardPageChart.Controls.Add(Me.ChkChartRTF)
        Me.WizardPageChart.Controls.Add(Me.ChkChartXLSX)
        Me.WizardPageChart.Controls.Add(Me.ChkChartImage)
        Me.WizardPageChart.Controls.Add(Me.ChkChartDOCX)
        Me.WizardPageChart.Controls.Add(Me.ChkChartText)
        Me.WizardPageChart.Controls.Add(Me.ChkChartMHT)
        Me.WizardPageChart.Controls.Add(Me.ChkChartXLS)
        Me.WizardPageChart.Controls.Add(Me.ChkChartHTML)
        Me.WizardPageChart.Controls.Add(Me.ChkChartCSV)
        Me.WizardPageChart.Controls.Add(Me.ChkChartPDF)
        Me.WizardPageChart.Controls.Add(Me.LabelControl16)
        Me.WizardPageChart.Controls.Add(Me.TxtChartDateFormat)
        Me.WizardPageChart.Controls.Add(Me.ChkChartAddDateAfter)
        Me.WizardPageChart.Controls.Add(Me.ChkChartAddDateBefore)
        Me.WizardPageChart.Controls.Add(Me.LabelControl17)
        Me.WizardPageChart.Controls.Add(Me.LabelControl18)
        Me.WizardPageChart.Controls.Add(Me.TabControlChart)
        Me.WizardPageChart.Controls.Add(Me.TxtChartExportLocation)
        Me.WizardPageChart.Controls.Add(Me.TxtChartFileName)
        Me.WizardPageChart.DescriptionText = "Export options for the Chart"
        Me.WizardPageChart.Name = "WizardPageChart"
        Me.WizardPageChart.Size = New System.Drawing.Size(826, 373)
        Me.WizardPageChart.Text = "Export options for the Chart"
        '
        'LblChartFilePreview
        '
        Me.LblChartFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.LblChartFilePreview.Location = New System.Drawing.Point(12, 325)
        Me.LblChartFilePreview.Name = "LblChartFilePreview"
        Me.LblChartFilePreview.Size = New System.Drawing.Size(294, 13)
        Me.LblChartFilePreview.TabIndex = 67
        Me.LblChartFilePreview.Text = "File Name Preview"
        '
        'BtnChartDateFormat
        '
        Me.BtnChartDateFormat.Location = New System.Drawing.Point(290, 144)
        Me.BtnChartDateFormat.Name = "BtnChartDateFormat"
        Me.BtnChartDateFormat.Size = New System.Drawing.Size(16, 20)
        Me.BtnChartDateFormat.TabIndex = 6
        Me.BtnChartDateFormat.Text = "..."
        '
        'BtnChartExportLocation
        '
        Me.BtnChartExportLocation.Location = New System.Drawing.Point(290, 28)
        Me.BtnChartExportLocation.Name = "BtnChartExportLocation"
        Me.BtnChartExportLocation.Size = New System.Drawing.Size(16, 20)
        Me.BtnChartExportLocation.TabIndex = 1
        Me.BtnChartExportLocation.Text = "..."
        '
        'ChkChartRTF
        '
        Me.ChkChartRTF.Location = New System.Drawing.Point(168, 180)
        Me.ChkChartRTF.Name = "ChkChartRTF"
        Me.ChkChartRTF.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartRTF.TabIndex = 12
        Me.ChkChartRTF.Text = "RTF"
        '
        'ChkChartXLSX
        '
        Me.ChkChartXLSX.Location = New System.Drawing.Point(12, 209)
        Me.ChkChartXLSX.Name = "ChkChartXLSX"
        Me.ChkChartXLSX.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartXLSX.TabIndex = 8
        Me.ChkChartXLSX.Text = "XLSX"
        '
        'ChkChartImage
        '
        Me.ChkChartImage.Location = New System.Drawing.Point(168, 296)
        Me.ChkChartImage.Name = "ChkChartImage"
        Me.ChkChartImage.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartImage.TabIndex = 16
        Me.ChkChartImage.Text = "Image"
        '
        'ChkChartDOCX
        '
        Me.ChkChartDOCX.Location = New System.Drawing.Point(168, 209)
        Me.ChkChartDOCX.Name = "ChkChartDOCX"
        Me.ChkChartDOCX.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartDOCX.TabIndex = 13
        Me.ChkChartDOCX.Text = "DOCX"
        '
        'ChkChartText
        '
        Me.ChkChartText.Location = New System.Drawing.Point(168, 267)
        Me.ChkChartText.Name = "ChkChartText"
        Me.ChkChartText.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartText.TabIndex = 15
        Me.ChkChartText.Text = "Text"
        '
        'ChkChartMHT
        '
        Me.ChkChartMHT.Location = New System.Drawing.Point(12, 296)
        Me.ChkChartMHT.Name = "ChkChartMHT"
        Me.ChkChartMHT.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartMHT.TabIndex = 11
        Me.ChkChartMHT.Text = "MHT"
        '
        'ChkChartXLS
        '
        Me.ChkChartXLS.Location = New System.Drawing.Point(12, 238)
        Me.ChkChartXLS.Name = "ChkChartXLS"
        Me.ChkChartXLS.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartXLS.TabIndex = 9
        Me.ChkChartXLS.Text = "XLS"
        '
        'ChkChartHTML
        '
        Me.ChkChartHTML.Location = New System.Drawing.Point(12, 267)
        Me.ChkChartHTML.Name = "ChkChartHTML"
        Me.ChkChartHTML.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartHTML.TabIndex = 10
        Me.ChkChartHTML.Text = "HTML"
        '
        'ChkChartCSV
        '
        Me.ChkChartCSV.Location = New System.Drawing.Point(168, 238)
        Me.ChkChartCSV.Name = "ChkChartCSV"
        Me.ChkChartCSV.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartCSV.TabIndex = 14
        Me.ChkChartCSV.Text = "CSV"
        '
        'ChkChartPDF
        '
        Me.ChkChartPDF.Location = New System.Drawing.Point(12, 180)
        Me.ChkChartPDF.Name = "ChkChartPDF"
        Me.ChkChartPDF.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartPDF.TabIndex = 7
        Me.ChkChartPDF.Text = "PDF"
        '
        'LabelControl16
        '
        Me.LabelControl16.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl16.Name = "LabelControl16"
        Me.LabelControl16.Size = New System.Drawing.Size(60, 13)
        Me.LabelControl16.TabIndex = 66
        Me.LabelControl16.Text = "Date Format"
        '
        'TxtChartDateFormat
        '
        Me.TxtChartDateFormat.Location = New System.Drawing.Point(12, 144)
        Me.TxtChartDateFormat.Name = "TxtChartDateFormat"
        Me.TxtChartDateFormat.Size = New System.Drawing.Size(272, 20)
        Me.TxtChartDateFormat.TabIndex = 5
        '
        'ChkChartAddDateAfter
        '
        Me.ChkChartAddDateAfter.Location = New System.Drawing.Point(168, 99)
        Me.ChkChartAddDateAfter.Name = "ChkChartAddDateAfter"
        Me.ChkChartAddDateAfter.Properties.Caption = "Add Date After"
        Me.ChkChartAddDateAfter.Size = New System.Drawing.Size(108, 20)
        Me.ChkChartAddDateAfter.TabIndex = 4
        '
        'ChkChartAddDateBefore
        '
        Me.ChkChartAddDateBefore.Location = New System.Drawing.Point(12, 99)
        Me.ChkChartAddDateBefore.Name = "ChkChartAddDateBefore"
        Me.ChkChartAddDateBefore.Properties.Caption = "Add Date Before"
        Me.ChkChartAddDateBefore.Size = New System.Drawing.Size(104, 20)
        Me.ChkChartAddDateBefore.TabIndex = 3
        '
        'LabelControl17
        '
        Me.LabelControl17.Location = New System.Drawing.Point(12, 9)
        Me.LabelControl17.Name = "LabelControl17"
        Me.LabelControl17.Size = New System.Drawing.Size(75, 13)
        Me.LabelControl17.TabIndex = 62
        Me.LabelControl17.Text = "Export Location"
        '
        'LabelControl18
        '
        Me.LabelControl18.Location = New System.Drawing.Point(12, 54)
        Me.LabelControl18.Name = "LabelControl18"
        Me.LabelControl18.Size = New System.Drawing.Size(77, 13)
        Me.LabelControl18.TabIndex = 60
        Me.LabelControl18.Text = "Export Filename"
        '
        'TabControlChart
        '
        Me.TabControlChart.Location = New System.Drawing.Point(326, 18)
        Me.TabControlChart.Name = "TabControlChart"
        Me.TabControlChart.SelectedTabPage = Me.TabPageChartPDF
        Me.TabControlChart.Size = New System.Drawing.Size(512, 324)
        Me.TabControlChart.TabIndex = 15
        Me.TabControlChart.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.TabPageChartPDF, Me.TabPageChartXLSX, Me.TabPageChartXLS, Me.TabPageChartHTML, Me.TabPageChartMHT, Me.TabPageChartRTF, Me.TabPageChartDOCX, Me.TabPageChartCSV, Me.TabPageChartText, Me.TabPageChartImage})
        '
        'TabPageChartPDF
        '
        Me.TabPageChartPDF.Controls.Add(Me.PropertyDescriptionChartPDF)
        Me.TabPageChartPDF.Controls.Add(Me.PropertyGridChartPDF)
        Me.TabPageChartPDF.Name = "TabPageChartPDF"
        Me.TabPageChartPDF.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartPDF.Text = "PDF"
        '
        'PropertyDescriptionChartPDF
        '
        Me.PropertyDescriptionChartPDF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartPDF.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartPDF.Name = "PropertyDescriptionChartPDF"
    End Sub

End Class
