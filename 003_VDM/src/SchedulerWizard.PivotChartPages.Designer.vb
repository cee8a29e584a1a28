Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart4()
        Me.PropertyDescriptionPivotXLSX.Name = "PropertyDescriptionPivotXLSX"
        Me.PropertyDescriptionPivotXLSX.PropertyGrid = Me.PropertyGridPivotXLSX
        Me.PropertyDescriptionPivotXLSX.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotXLSX.TabIndex = 3
        Me.PropertyDescriptionPivotXLSX.TabStop = False
        Me.PropertyGridPivotXLSX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotXLSX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotXLSX.Name = "PropertyGridPivotXLSX"
        Me.PropertyGridPivotXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotXLSX.Size = New System.Drawing.Size(510, 216)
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
        Me.PropertyDescriptionPivotXLS.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotXLS.Name = "PropertyDescriptionPivotXLS"
        Me.PropertyDescriptionPivotXLS.PropertyGrid = Me.PropertyGridPivotXLS
        Me.PropertyDescriptionPivotXLS.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotXLS.TabIndex = 3
        Me.PropertyDescriptionPivotXLS.TabStop = False
        '
        'PropertyGridPivotXLS
        '
        Me.PropertyGridPivotXLS.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotXLS.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotXLS.Name = "PropertyGridPivotXLS"
        Me.PropertyGridPivotXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotXLS.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridPivotXLS.TabIndex = 2
        '
        'TabPagePivotHTML
        '
        Me.TabPagePivotHTML.Controls.Add(Me.PropertyDescriptionPivotHTML)
        Me.TabPagePivotHTML.Controls.Add(Me.PropertyGridPivotHTML)
        Me.TabPagePivotHTML.Name = "TabPagePivotHTML"
        Me.TabPagePivotHTML.Size = New System.Drawing.Size(510, 299)
        Me.TabPagePivotHTML.Text = "HTML"
        '
        'PropertyDescriptionPivotHTML
        '
        Me.PropertyDescriptionPivotHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionPivotHTML.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotHTML.Name = "PropertyDescriptionPivotHTML"
        Me.PropertyDescriptionPivotHTML.PropertyGrid = Me.PropertyGridPivotHTML
        Me.PropertyDescriptionPivotHTML.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotHTML.TabIndex = 3
        Me.PropertyDescriptionPivotHTML.TabStop = False
        '
        'PropertyGridPivotHTML
        '
        Me.PropertyGridPivotHTML.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotHTML.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotHTML.Name = "PropertyGridPivotHTML"
        Me.PropertyGridPivotHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotHTML.Size = New System.Drawing.Size(510, 216)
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
        Me.PropertyDescriptionPivotMHT.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotMHT.Name = "PropertyDescriptionPivotMHT"
        Me.PropertyDescriptionPivotMHT.PropertyGrid = Me.PropertyGridPivotMHT
        Me.PropertyDescriptionPivotMHT.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotMHT.TabIndex = 3
        Me.PropertyDescriptionPivotMHT.TabStop = False
        '
        'PropertyGridPivotMHT
        '
        Me.PropertyGridPivotMHT.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotMHT.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotMHT.Name = "PropertyGridPivotMHT"
        Me.PropertyGridPivotMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotMHT.Size = New System.Drawing.Size(510, 216)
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
        Me.PropertyDescriptionPivotRTF.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotRTF.Name = "PropertyDescriptionPivotRTF"
        Me.PropertyDescriptionPivotRTF.PropertyGrid = Me.PropertyGridPivotRTF
        Me.PropertyDescriptionPivotRTF.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotRTF.TabIndex = 3
        Me.PropertyDescriptionPivotRTF.TabStop = False
        '
        'PropertyGridPivotRTF
        '
        Me.PropertyGridPivotRTF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotRTF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotRTF.Name = "PropertyGridPivotRTF"
        Me.PropertyGridPivotRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotRTF.Size = New System.Drawing.Size(510, 216)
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
        Me.PropertyDescriptionPivotDOCX.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotDOCX.Name = "PropertyDescriptionPivotDOCX"
        Me.PropertyDescriptionPivotDOCX.PropertyGrid = Me.PropertyGridPivotDOCX
        Me.PropertyDescriptionPivotDOCX.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotDOCX.TabIndex = 3
        Me.PropertyDescriptionPivotDOCX.TabStop = False
        '
        'PropertyGridPivotDOCX
        '
        Me.PropertyGridPivotDOCX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotDOCX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotDOCX.Name = "PropertyGridPivotDOCX"
        Me.PropertyGridPivotDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotDOCX.Size = New System.Drawing.Size(510, 216)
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
        Me.PropertyDescriptionPivotCSV.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotCSV.Name = "PropertyDescriptionPivotCSV"
        Me.PropertyDescriptionPivotCSV.PropertyGrid = Me.PropertyGridPivotCSV
        Me.PropertyDescriptionPivotCSV.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotCSV.TabIndex = 3
        Me.PropertyDescriptionPivotCSV.TabStop = False
        '
        'PropertyGridPivotCSV
        '
        Me.PropertyGridPivotCSV.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotCSV.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotCSV.Name = "PropertyGridPivotCSV"
        Me.PropertyGridPivotCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotCSV.Size = New System.Drawing.Size(510, 216)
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
        Me.PropertyDescriptionPivotText.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotText.Name = "PropertyDescriptionPivotText"
        Me.PropertyDescriptionPivotText.PropertyGrid = Me.PropertyGridPivotText
        Me.PropertyDescriptionPivotText.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotText.TabIndex = 3
        Me.PropertyDescriptionPivotText.TabStop = False
        '
        'PropertyGridPivotText
        '
        Me.PropertyGridPivotText.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotText.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotText.Name = "PropertyGridPivotText"
        Me.PropertyGridPivotText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotText.Size = New System.Drawing.Size(510, 216)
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
        Me.PropertyDescriptionPivotImage.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionPivotImage.Name = "PropertyDescriptionPivotImage"
        Me.PropertyDescriptionPivotImage.PropertyGrid = Me.PropertyGridPivotImage
        Me.PropertyDescriptionPivotImage.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionPivotImage.TabIndex = 3
        Me.PropertyDescriptionPivotImage.TabStop = False
        '
        'PropertyGridPivotImage
        '
        Me.PropertyGridPivotImage.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridPivotImage.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridPivotImage.Name = "PropertyGridPivotImage"
        Me.PropertyGridPivotImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridPivotImage.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridPivotImage.TabIndex = 2
        '
        'WizardPageChart
        '
        Me.WizardPageChart.Controls.Add(Me.LabelControl21)
        Me.WizardPageChart.Controls.Add(Me.TxtChartDateValue)
        Me.WizardPageChart.Controls.Add(Me.LblInvalidCharsChart)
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
        Me.WizardPageChart.Controls.Add(Me.TxtChartExportLocation)
        Me.WizardPageChart.Controls.Add(Me.LabelControl18)
        Me.WizardPageChart.Controls.Add(Me.TxtChartFileName)
        Me.WizardPageChart.Controls.Add(Me.TabControlChart)
        Me.WizardPageChart.DescriptionText = "Export options for the Chart"
        Me.WizardPageChart.Name = "WizardPageChart"
        Me.WizardPageChart.Size = New System.Drawing.Size(826, 373)
        Me.WizardPageChart.Text = "Export options for the Chart"
        '
        'LabelControl21
        '
        Me.LabelControl21.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl21.Name = "LabelControl21"
        Me.LabelControl21.Size = New System.Drawing.Size(52, 13)
        Me.LabelControl21.TabIndex = 70
        Me.LabelControl21.Text = "Date Value"
        '
        'TxtChartDateValue
        '
        Me.TxtChartDateValue.EditValue = "@Date"
        Me.TxtChartDateValue.Location = New System.Drawing.Point(12, 144)
        Me.TxtChartDateValue.Name = "TxtChartDateValue"
        Me.TxtChartDateValue.Size = New System.Drawing.Size(138, 20)
        Me.TxtChartDateValue.TabIndex = 5
        '
        'LblInvalidCharsChart
        '
        Me.LblInvalidCharsChart.Appearance.ForeColor = System.Drawing.Color.Red
        Me.LblInvalidCharsChart.Appearance.Options.UseForeColor = True
        Me.LblInvalidCharsChart.Location = New System.Drawing.Point(12, 344)
        Me.LblInvalidCharsChart.Name = "LblInvalidCharsChart"
        Me.LblInvalidCharsChart.Size = New System.Drawing.Size(166, 13)
        Me.LblInvalidCharsChart.TabIndex = 19
        Me.LblInvalidCharsChart.Text = "Invalid Characters: < > : "" / \ | ? *"
        Me.LblInvalidCharsChart.Visible = False
        '
        'LblChartFilePreview
        '
        Me.LblChartFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.LblChartFilePreview.Location = New System.Drawing.Point(12, 325)
        Me.LblChartFilePreview.Name = "LblChartFilePreview"
        Me.LblChartFilePreview.Size = New System.Drawing.Size(294, 13)
        Me.LblChartFilePreview.TabIndex = 18
        Me.LblChartFilePreview.Text = "File Name Preview"
        '
        'BtnChartDateFormat
        '
        Me.BtnChartDateFormat.Location = New System.Drawing.Point(290, 144)
        Me.BtnChartDateFormat.Name = "BtnChartDateFormat"
        Me.BtnChartDateFormat.Size = New System.Drawing.Size(16, 20)
        Me.BtnChartDateFormat.TabIndex = 7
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
        Me.ChkChartRTF.TabIndex = 13
        Me.ChkChartRTF.Text = "RTF"
        '
        'ChkChartXLSX
        '
        Me.ChkChartXLSX.Location = New System.Drawing.Point(12, 209)
        Me.ChkChartXLSX.Name = "ChkChartXLSX"
        Me.ChkChartXLSX.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartXLSX.TabIndex = 9
        Me.ChkChartXLSX.Text = "XLSX"
        '
        'ChkChartImage
        '
        Me.ChkChartImage.Location = New System.Drawing.Point(168, 296)
        Me.ChkChartImage.Name = "ChkChartImage"
        Me.ChkChartImage.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartImage.TabIndex = 17
        Me.ChkChartImage.Text = "Image"
        '
        'ChkChartDOCX
        '
        Me.ChkChartDOCX.Location = New System.Drawing.Point(168, 209)
        Me.ChkChartDOCX.Name = "ChkChartDOCX"
        Me.ChkChartDOCX.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartDOCX.TabIndex = 14
        Me.ChkChartDOCX.Text = "DOCX"
        '
        'ChkChartText
        '
        Me.ChkChartText.Location = New System.Drawing.Point(168, 267)
        Me.ChkChartText.Name = "ChkChartText"
        Me.ChkChartText.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartText.TabIndex = 16
        Me.ChkChartText.Text = "Text"
        '
        'ChkChartMHT
        '
        Me.ChkChartMHT.Location = New System.Drawing.Point(12, 296)
        Me.ChkChartMHT.Name = "ChkChartMHT"
        Me.ChkChartMHT.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartMHT.TabIndex = 12
        Me.ChkChartMHT.Text = "MHT"
        '
        'ChkChartXLS
        '
        Me.ChkChartXLS.Location = New System.Drawing.Point(12, 238)
        Me.ChkChartXLS.Name = "ChkChartXLS"
        Me.ChkChartXLS.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartXLS.TabIndex = 10
        Me.ChkChartXLS.Text = "XLS"
        '
        'ChkChartHTML
        '
        Me.ChkChartHTML.Location = New System.Drawing.Point(12, 267)
        Me.ChkChartHTML.Name = "ChkChartHTML"
        Me.ChkChartHTML.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartHTML.TabIndex = 11
        Me.ChkChartHTML.Text = "HTML"
        '
        'ChkChartCSV
        '
        Me.ChkChartCSV.Location = New System.Drawing.Point(168, 238)
        Me.ChkChartCSV.Name = "ChkChartCSV"
        Me.ChkChartCSV.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartCSV.TabIndex = 15
        Me.ChkChartCSV.Text = "CSV"
        '
        'ChkChartPDF
        '
        Me.ChkChartPDF.Location = New System.Drawing.Point(12, 180)
        Me.ChkChartPDF.Name = "ChkChartPDF"
        Me.ChkChartPDF.Size = New System.Drawing.Size(138, 23)
        Me.ChkChartPDF.TabIndex = 8
        Me.ChkChartPDF.Text = "PDF"
        '
        'LabelControl16
        '
        Me.LabelControl16.Location = New System.Drawing.Point(168, 125)
        Me.LabelControl16.Name = "LabelControl16"
        Me.LabelControl16.Size = New System.Drawing.Size(60, 13)
        Me.LabelControl16.TabIndex = 66
        Me.LabelControl16.Text = "Date Format"
        '
        'TxtChartDateFormat
        '
        Me.TxtChartDateFormat.Location = New System.Drawing.Point(168, 144)
        Me.TxtChartDateFormat.Name = "TxtChartDateFormat"
        Me.TxtChartDateFormat.Size = New System.Drawing.Size(116, 20)
        Me.TxtChartDateFormat.TabIndex = 6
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
        'TxtChartExportLocation
        '
        Me.TxtChartExportLocation.Location = New System.Drawing.Point(12, 28)
        Me.TxtChartExportLocation.Name = "TxtChartExportLocation"
        Me.TxtChartExportLocation.Size = New System.Drawing.Size(272, 20)
        Me.TxtChartExportLocation.TabIndex = 0
        '
        'LabelControl18
        '
        Me.LabelControl18.Location = New System.Drawing.Point(12, 54)
        Me.LabelControl18.Name = "LabelControl18"
        Me.LabelControl18.Size = New System.Drawing.Size(77, 13)
        Me.LabelControl18.TabIndex = 60
        Me.LabelControl18.Text = "Export Filename"
        '
        'TxtChartFileName
        '
        Me.TxtChartFileName.Location = New System.Drawing.Point(12, 73)
        Me.TxtChartFileName.Name = "TxtChartFileName"
        Me.TxtChartFileName.Size = New System.Drawing.Size(294, 20)
        Me.TxtChartFileName.TabIndex = 2
        '
        'TabControlChart
        '
        Me.TabControlChart.Location = New System.Drawing.Point(326, 18)
        Me.TabControlChart.Name = "TabControlChart"
        Me.TabControlChart.SelectedTabPage = Me.TabPageChartPDF
        Me.TabControlChart.Size = New System.Drawing.Size(497, 324)
        Me.TabControlChart.TabIndex = 20
        Me.TabControlChart.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.TabPageChartPDF, Me.TabPageChartXLSX, Me.TabPageChartXLS, Me.TabPageChartHTML, Me.TabPageChartMHT, Me.TabPageChartRTF, Me.TabPageChartDOCX, Me.TabPageChartCSV, Me.TabPageChartText, Me.TabPageChartImage})
        '
        'TabPageChartPDF
        '
        Me.TabPageChartPDF.Controls.Add(Me.PropertyDescriptionChartPDF)
        Me.TabPageChartPDF.Controls.Add(Me.PropertyGridChartPDF)
        Me.TabPageChartPDF.Name = "TabPageChartPDF"
        Me.TabPageChartPDF.Size = New System.Drawing.Size(495, 299)
        Me.TabPageChartPDF.Text = "PDF"
        '
        'PropertyDescriptionChartPDF
        '
        Me.PropertyDescriptionChartPDF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartPDF.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartPDF.Name = "PropertyDescriptionChartPDF"
        Me.PropertyDescriptionChartPDF.PropertyGrid = Me.PropertyGridChartPDF
        Me.PropertyDescriptionChartPDF.Size = New System.Drawing.Size(495, 83)
        Me.PropertyDescriptionChartPDF.TabIndex = 1
        Me.PropertyDescriptionChartPDF.TabStop = False
        '
        'PropertyGridChartPDF
        '
        Me.PropertyGridChartPDF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartPDF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartPDF.Name = "PropertyGridChartPDF"
        Me.PropertyGridChartPDF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartPDF.Size = New System.Drawing.Size(495, 216)
        Me.PropertyGridChartPDF.TabIndex = 0
        '
        'TabPageChartXLSX
        '
        Me.TabPageChartXLSX.Controls.Add(Me.PropertyDescriptionChartXLSX)
        Me.TabPageChartXLSX.Controls.Add(Me.PropertyGridChartXLSX)
        Me.TabPageChartXLSX.Name = "TabPageChartXLSX"
        Me.TabPageChartXLSX.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartXLSX.Text = "XLSX"
        '
        'PropertyDescriptionChartXLSX
        '
        Me.PropertyDescriptionChartXLSX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartXLSX.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartXLSX.Name = "PropertyDescriptionChartXLSX"
        Me.PropertyDescriptionChartXLSX.PropertyGrid = Me.PropertyGridChartXLSX
        Me.PropertyDescriptionChartXLSX.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartXLSX.TabIndex = 3
        Me.PropertyDescriptionChartXLSX.TabStop = False
        '
        'PropertyGridChartXLSX
        '
        Me.PropertyGridChartXLSX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartXLSX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartXLSX.Name = "PropertyGridChartXLSX"
        Me.PropertyGridChartXLSX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartXLSX.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartXLSX.TabIndex = 2
        '
        'TabPageChartXLS
        '
        Me.TabPageChartXLS.Controls.Add(Me.PropertyDescriptionChartXLS)
        Me.TabPageChartXLS.Controls.Add(Me.PropertyGridChartXLS)
        Me.TabPageChartXLS.Name = "TabPageChartXLS"
        Me.TabPageChartXLS.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartXLS.Text = "XLS"
        '
        'PropertyDescriptionChartXLS
        '
        Me.PropertyDescriptionChartXLS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartXLS.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartXLS.Name = "PropertyDescriptionChartXLS"
        Me.PropertyDescriptionChartXLS.PropertyGrid = Me.PropertyGridChartXLS
        Me.PropertyDescriptionChartXLS.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartXLS.TabIndex = 3
        Me.PropertyDescriptionChartXLS.TabStop = False
        '
        'PropertyGridChartXLS
        '
        Me.PropertyGridChartXLS.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartXLS.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartXLS.Name = "PropertyGridChartXLS"
        Me.PropertyGridChartXLS.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartXLS.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartXLS.TabIndex = 2
        '
        'TabPageChartHTML
        '
        Me.TabPageChartHTML.Controls.Add(Me.PropertyDescriptionChartHTML)
        Me.TabPageChartHTML.Controls.Add(Me.PropertyGridChartHTML)
        Me.TabPageChartHTML.Name = "TabPageChartHTML"
        Me.TabPageChartHTML.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartHTML.Text = "HTML"
        '
        'PropertyDescriptionChartHTML
        '
        Me.PropertyDescriptionChartHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartHTML.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartHTML.Name = "PropertyDescriptionChartHTML"
        Me.PropertyDescriptionChartHTML.PropertyGrid = Me.PropertyGridChartHTML
        Me.PropertyDescriptionChartHTML.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartHTML.TabIndex = 3
        Me.PropertyDescriptionChartHTML.TabStop = False
        '
        'PropertyGridChartHTML
        '
        Me.PropertyGridChartHTML.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartHTML.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartHTML.Name = "PropertyGridChartHTML"
        Me.PropertyGridChartHTML.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartHTML.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartHTML.TabIndex = 2
        '
        'TabPageChartMHT
        '
        Me.TabPageChartMHT.Controls.Add(Me.PropertyDescriptionChartMHT)
        Me.TabPageChartMHT.Controls.Add(Me.PropertyGridChartMHT)
        Me.TabPageChartMHT.Name = "TabPageChartMHT"
        Me.TabPageChartMHT.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartMHT.Text = "MHT"
        '
        'PropertyDescriptionChartMHT
        '
        Me.PropertyDescriptionChartMHT.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartMHT.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartMHT.Name = "PropertyDescriptionChartMHT"
        Me.PropertyDescriptionChartMHT.PropertyGrid = Me.PropertyGridChartMHT
        Me.PropertyDescriptionChartMHT.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartMHT.TabIndex = 3
        Me.PropertyDescriptionChartMHT.TabStop = False
        '
        'PropertyGridChartMHT
        '
        Me.PropertyGridChartMHT.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartMHT.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartMHT.Name = "PropertyGridChartMHT"
        Me.PropertyGridChartMHT.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartMHT.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartMHT.TabIndex = 2
        '
        'TabPageChartRTF
        '
        Me.TabPageChartRTF.Controls.Add(Me.PropertyDescriptionChartRTF)
        Me.TabPageChartRTF.Controls.Add(Me.PropertyGridChartRTF)
        Me.TabPageChartRTF.Name = "TabPageChartRTF"
        Me.TabPageChartRTF.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartRTF.Text = "RTF"
        '
        'PropertyDescriptionChartRTF
        '
        Me.PropertyDescriptionChartRTF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartRTF.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartRTF.Name = "PropertyDescriptionChartRTF"
        Me.PropertyDescriptionChartRTF.PropertyGrid = Me.PropertyGridChartRTF
        Me.PropertyDescriptionChartRTF.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartRTF.TabIndex = 3
        Me.PropertyDescriptionChartRTF.TabStop = False
        '
        'PropertyGridChartRTF
        '
        Me.PropertyGridChartRTF.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartRTF.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartRTF.Name = "PropertyGridChartRTF"
        Me.PropertyGridChartRTF.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartRTF.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartRTF.TabIndex = 2
        '
        'TabPageChartDOCX
        '
        Me.TabPageChartDOCX.Controls.Add(Me.PropertyDescriptionChartDOCX)
        Me.TabPageChartDOCX.Controls.Add(Me.PropertyGridChartDOCX)
        Me.TabPageChartDOCX.Name = "TabPageChartDOCX"
        Me.TabPageChartDOCX.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartDOCX.Text = "DOCX"
        '
        'PropertyDescriptionChartDOCX
        '
        Me.PropertyDescriptionChartDOCX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartDOCX.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartDOCX.Name = "PropertyDescriptionChartDOCX"
        Me.PropertyDescriptionChartDOCX.PropertyGrid = Me.PropertyGridChartDOCX
        Me.PropertyDescriptionChartDOCX.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartDOCX.TabIndex = 3
        Me.PropertyDescriptionChartDOCX.TabStop = False
        '
        'PropertyGridChartDOCX
        '
        Me.PropertyGridChartDOCX.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartDOCX.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartDOCX.Name = "PropertyGridChartDOCX"
        Me.PropertyGridChartDOCX.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartDOCX.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartDOCX.TabIndex = 2
        '
        'TabPageChartCSV
        '
        Me.TabPageChartCSV.Controls.Add(Me.PropertyDescriptionChartCSV)
        Me.TabPageChartCSV.Controls.Add(Me.PropertyGridChartCSV)
        Me.TabPageChartCSV.Name = "TabPageChartCSV"
        Me.TabPageChartCSV.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartCSV.Text = "CSV"
        '
        'PropertyDescriptionChartCSV
        '
        Me.PropertyDescriptionChartCSV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartCSV.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartCSV.Name = "PropertyDescriptionChartCSV"
        Me.PropertyDescriptionChartCSV.PropertyGrid = Me.PropertyGridChartCSV
        Me.PropertyDescriptionChartCSV.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartCSV.TabIndex = 3
        Me.PropertyDescriptionChartCSV.TabStop = False
        '
        'PropertyGridChartCSV
        '
        Me.PropertyGridChartCSV.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartCSV.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartCSV.Name = "PropertyGridChartCSV"
        Me.PropertyGridChartCSV.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartCSV.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartCSV.TabIndex = 2
        '
        'TabPageChartText
        '
        Me.TabPageChartText.Controls.Add(Me.PropertyDescriptionChartText)
        Me.TabPageChartText.Controls.Add(Me.PropertyGridChartText)
        Me.TabPageChartText.Name = "TabPageChartText"
        Me.TabPageChartText.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartText.Text = "Text"
        '
        'PropertyDescriptionChartText
        '
        Me.PropertyDescriptionChartText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartText.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartText.Name = "PropertyDescriptionChartText"
        Me.PropertyDescriptionChartText.PropertyGrid = Me.PropertyGridChartText
        Me.PropertyDescriptionChartText.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartText.TabIndex = 3
        Me.PropertyDescriptionChartText.TabStop = False
        '
        'PropertyGridChartText
        '
        Me.PropertyGridChartText.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartText.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartText.Name = "PropertyGridChartText"
        Me.PropertyGridChartText.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartText.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartText.TabIndex = 2
        '
        'TabPageChartImage
        '
        Me.TabPageChartImage.Controls.Add(Me.PropertyDescriptionChartImage)
        Me.TabPageChartImage.Controls.Add(Me.PropertyGridChartImage)
        Me.TabPageChartImage.Name = "TabPageChartImage"
        Me.TabPageChartImage.Size = New System.Drawing.Size(510, 299)
        Me.TabPageChartImage.Text = "Image"
        '
        'PropertyDescriptionChartImage
        '
        Me.PropertyDescriptionChartImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionChartImage.Location = New System.Drawing.Point(0, 216)
        Me.PropertyDescriptionChartImage.Name = "PropertyDescriptionChartImage"
        Me.PropertyDescriptionChartImage.PropertyGrid = Me.PropertyGridChartImage
        Me.PropertyDescriptionChartImage.Size = New System.Drawing.Size(510, 83)
        Me.PropertyDescriptionChartImage.TabIndex = 3
        Me.PropertyDescriptionChartImage.TabStop = False
        '
        'PropertyGridChartImage
        '
        Me.PropertyGridChartImage.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridChartImage.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridChartImage.Name = "PropertyGridChartImage"
        Me.PropertyGridChartImage.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridChartImage.Size = New System.Drawing.Size(510, 216)
        Me.PropertyGridChartImage.TabIndex = 2
        '
        'WizardPageFinishedReport
        '
        Me.WizardPageFinishedReport.Controls.Add(Me.LabelControl28)
        Me.WizardPageFinishedReport.Controls.Add(Me.TxtFinishedReportDateValue)
        Me.WizardPageFinishedReport.Controls.Add(Me.LblInvalidCharsFinishedReport)
        Me.WizardPageFinishedReport.Controls.Add(Me.LblFinishedReportFilePreview)
        Me.WizardPageFinishedReport.Controls.Add(Me.BtnFRDateFormat)
        Me.WizardPageFinishedReport.Controls.Add(Me.BtnFRExportLocation)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportRTF)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportXLSX)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportImage)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportDOCX)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportText)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportMHT)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportXLS)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportHTML)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportCSV)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportPDF)
        Me.WizardPageFinishedReport.Controls.Add(Me.LabelControl22)
        Me.WizardPageFinishedReport.Controls.Add(Me.TxtFinishedReportDateFormat)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportAddDateAfter)
        Me.WizardPageFinishedReport.Controls.Add(Me.ChkFinishedReportAddDateBefore)
        Me.WizardPageFinishedReport.Controls.Add(Me.LabelControl23)
        Me.WizardPageFinishedReport.Controls.Add(Me.TxtFinishedReportExportLocation)
        Me.WizardPageFinishedReport.Controls.Add(Me.LabelControl24)
        Me.WizardPageFinishedReport.Controls.Add(Me.TxtFinishedReportFileName)
        Me.WizardPageFinishedReport.Controls.Add(Me.TabControlFinishedReport)
        Me.WizardPageFinishedReport.DescriptionText = "Export options for the Finished Report"
        Me.WizardPageFinishedReport.Name = "WizardPageFinishedReport"
        Me.WizardPageFinishedReport.Size = New System.Drawing.Size(826, 373)
        Me.WizardPageFinishedReport.Text = "Export options for the Finished Report"
        '
        'LabelControl28
        '
        Me.LabelControl28.Location = New System.Drawing.Point(12, 125)
        Me.LabelControl28.Name = "LabelControl28"
        Me.LabelControl28.Size = New System.Drawing.Size(52, 13)
        Me.LabelControl28.TabIndex = 108
        Me.LabelControl28.Text = "Date Value"
        '
        'TxtFinishedReportDateValue
        '
        Me.TxtFinishedReportDateValue.EditValue = "@Date"
        Me.TxtFinishedReportDateValue.Location = New System.Drawing.Point(12, 144)
        Me.TxtFinishedReportDateValue.Name = "TxtFinishedReportDateValue"
        Me.TxtFinishedReportDateValue.Size = New System.Drawing.Size(138, 20)
        Me.TxtFinishedReportDateValue.TabIndex = 5
        '
        'LblInvalidCharsFinishedReport
        '
        Me.LblInvalidCharsFinishedReport.Appearance.ForeColor = System.Drawing.Color.Red
        Me.LblInvalidCharsFinishedReport.Appearance.Options.UseForeColor = True
        Me.LblInvalidCharsFinishedReport.Location = New System.Drawing.Point(12, 344)
        Me.LblInvalidCharsFinishedReport.Name = "LblInvalidCharsFinishedReport"
        Me.LblInvalidCharsFinishedReport.Size = New System.Drawing.Size(166, 13)
        Me.LblInvalidCharsFinishedReport.TabIndex = 19
        Me.LblInvalidCharsFinishedReport.Text = "Invalid Characters: < > : "" / \ | ? *"
        Me.LblInvalidCharsFinishedReport.Visible = False
        '
        'LblFinishedReportFilePreview
        '
        Me.LblFinishedReportFilePreview.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.LblFinishedReportFilePreview.Location = New System.Drawing.Point(12, 325)
        Me.LblFinishedReportFilePreview.Name = "LblFinishedReportFilePreview"
        Me.LblFinishedReportFilePreview.Size = New System.Drawing.Size(294, 13)
        Me.LblFinishedReportFilePreview.TabIndex = 18
        Me.LblFinishedReportFilePreview.Text = "File Name Preview"
        '
        'BtnFRDateFormat
        '
        Me.BtnFRDateFormat.Location = New System.Drawing.Point(290, 144)
        Me.BtnFRDateFormat.Name = "BtnFRDateFormat"
        Me.BtnFRDateFormat.Size = New System.Drawing.Size(16, 20)
        Me.BtnFRDateFormat.TabIndex = 7
        Me.BtnFRDateFormat.Text = "..."
        '
        'BtnFRExportLocation
        '
        Me.BtnFRExportLocation.Location = New System.Drawing.Point(290, 28)
        Me.BtnFRExportLocation.Name = "BtnFRExportLocation"
        Me.BtnFRExportLocation.Size = New System.Drawing.Size(16, 20)
        Me.BtnFRExportLocation.TabIndex = 1
        Me.BtnFRExportLocation.Text = "..."
        '
        'ChkFinishedReportRTF
        '
        Me.ChkFinishedReportRTF.Location = New System.Drawing.Point(168, 180)
        Me.ChkFinishedReportRTF.Name = "ChkFinishedReportRTF"
        Me.ChkFinishedReportRTF.Size = New System.Drawing.Size(138, 23)
        Me.ChkFinishedReportRTF.TabIndex = 13
        Me.ChkFinishedReportRTF.Text = "RTF"
        '
        'ChkFinishedReportXLSX
        '
        Me.ChkFinishedReportXLSX.Location = New System.Drawing.Point(12, 209)
        Me.ChkFinishedReportXLSX.Name = "ChkFinishedReportXLSX"
        Me.ChkFinishedReportXLSX.Size = New System.Drawing.Size(138, 23)
        Me.ChkFinishedReportXLSX.TabIndex = 9
        Me.ChkFinishedReportXLSX.Text = "XLSX"
        '
        'ChkFinishedReportImage
        '
        Me.ChkFinishedReportImage.Location = New System.Drawing.Point(168, 296)
        Me.ChkFinishedReportImage.Name = "ChkFinishedReportImage"
        Me.ChkFinishedReportImage.Size = New System.Drawing.Size(138, 23)
        Me.ChkFinishedReportImage.TabIndex = 17
        Me.ChkFinishedReportImage.Text = "Image"
        '
        'ChkFinishedReportDOCX
        '
        Me.ChkFinishedReportDOCX.Location = New System.Drawing.Point(168, 209)
        Me.ChkFinishedReportDOCX.Name = "ChkFinishedReportDOCX"
        Me.ChkFinishedReportDOCX.Size = New System.Drawing.Size(138, 23)
        Me.ChkFinishedReportDOCX.TabIndex = 14
        Me.ChkFinishedReportDOCX.Text = "DOCX"
        '
        'ChkFinishedReportText
        '
        Me.ChkFinishedReportText.Location = New System.Drawing.Point(168, 267)
        Me.ChkFinishedReportText.Name = "ChkFinishedReportText"
        Me.ChkFinishedReportText.Size = New System.Drawing.Size(138, 23)
        Me.ChkFinishedReportText.TabIndex = 16
        Me.ChkFinishedReportText.Text = "Text"
        '
        'ChkFinishedReportMHT
        '
        Me.ChkFinishedReportMHT.Location = New System.Drawing.Point(12, 296)
        Me.ChkFinishedReportMHT.Name = "ChkFinishedReportMHT"
    End Sub

End Class
