Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart6()
        '
        'ChkCombinedAddDateBefore
        '
        Me.ChkCombinedAddDateBefore.Location = New System.Drawing.Point(12, 99)
        Me.ChkCombinedAddDateBefore.Name = "ChkCombinedAddDateBefore"
        Me.ChkCombinedAddDateBefore.Properties.Caption = "Add Date Before"
        Me.ChkCombinedAddDateBefore.Size = New System.Drawing.Size(104, 20)
        Me.ChkCombinedAddDateBefore.TabIndex = 43
        '
        'LabelControl26
        '
        Me.LabelControl26.Location = New System.Drawing.Point(12, 9)
        Me.LabelControl26.Name = "LabelControl26"
        Me.LabelControl26.Size = New System.Drawing.Size(75, 13)
        Me.LabelControl26.TabIndex = 46
        Me.LabelControl26.Text = "Export Location"
        '
        'LabelControl27
        '
        Me.LabelControl27.Location = New System.Drawing.Point(12, 54)
        Me.LabelControl27.Name = "LabelControl27"
        Me.LabelControl27.Size = New System.Drawing.Size(77, 13)
        Me.LabelControl27.TabIndex = 44
        Me.LabelControl27.Text = "Export Filename"
        '
        'LstControls
        '
        Me.LstControls.AllowDrop = True
        Me.LstControls.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstControls.CheckOnClick = True
        Me.LstControls.IncrementalSearch = True
        Me.LstControls.Items.AddRange(New DevExpress.XtraEditors.Controls.CheckedListBoxItem() {New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Details", System.Windows.Forms.CheckState.Checked), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Summary"), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Pivot"), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Chart")})
        Me.LstControls.Location = New System.Drawing.Point(12, 170)
        Me.LstControls.Name = "LstControls"
        Me.LstControls.Size = New System.Drawing.Size(279, 83)
        Me.LstControls.TabIndex = 39
        '
        'TxtCombinedExportLocation
        '
        Me.TxtCombinedExportLocation.Location = New System.Drawing.Point(12, 28)
        Me.TxtCombinedExportLocation.Name = "TxtCombinedExportLocation"
        Me.TxtCombinedExportLocation.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.TxtCombinedExportLocation.Size = New System.Drawing.Size(272, 20)
        Me.TxtCombinedExportLocation.TabIndex = 40
        '
        'TxtCombinedFileName
        '
        Me.TxtCombinedFileName.Location = New System.Drawing.Point(12, 73)
        Me.TxtCombinedFileName.Name = "TxtCombinedFileName"
        Me.TxtCombinedFileName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.TxtCombinedFileName.Size = New System.Drawing.Size(294, 20)
        Me.TxtCombinedFileName.TabIndex = 42
        '
        'TxtCombinedDateFormat
        '
        Me.TxtCombinedDateFormat.Location = New System.Drawing.Point(12, 144)
        Me.TxtCombinedDateFormat.Name = "TxtCombinedDateFormat"
        Me.TxtCombinedDateFormat.Size = New System.Drawing.Size(272, 20)
        Me.TxtCombinedDateFormat.TabIndex = 47
        '
        'PMCommand
        '
        Me.PMCommand.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem2), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem3), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem4), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem6), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem5), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem7)})
        Me.PMCommand.Manager = Me.BarManager1
        Me.PMCommand.Name = "PMCommand"
        '
        'BarSubItem1
        '
        Me.BarSubItem1.Caption = "Details"
        Me.BarSubItem1.Id = 0
        Me.BarSubItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.DetailsPDFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.DetailsXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.DetailsXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.DetailsRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.DetailsDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.DetailsCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.DetailsImageMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.DetailsTextMenu)})
        Me.BarSubItem1.Name = "BarSubItem1"
        '
        'DetailsPDFMenu
        '
        Me.DetailsPDFMenu.Caption = "PDF"
        Me.DetailsPDFMenu.Id = 6
        Me.DetailsPDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsPDFFullPath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsPDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsPDFFileName)})
        Me.DetailsPDFMenu.Name = "DetailsPDFMenu"
        '
        'BtnDetailsPDFFullPath
        '
        Me.BtnDetailsPDFFullPath.Caption = "Full Name"
        Me.BtnDetailsPDFFullPath.Id = 67
        Me.BtnDetailsPDFFullPath.Name = "BtnDetailsPDFFullPath"
        '
        'BtnDetailsPDFFilePath
        '
        Me.BtnDetailsPDFFilePath.Caption = "File Path"
        Me.BtnDetailsPDFFilePath.Id = 68
        Me.BtnDetailsPDFFilePath.Name = "BtnDetailsPDFFilePath"
        '
        'BtnDetailsPDFFileName
        '
        Me.BtnDetailsPDFFileName.Caption = "File Name"
        Me.BtnDetailsPDFFileName.Id = 69
        Me.BtnDetailsPDFFileName.Name = "BtnDetailsPDFFileName"
        '
        'DetailsXLSXMenu
        '
        Me.DetailsXLSXMenu.Caption = "XLSX"
        Me.DetailsXLSXMenu.Id = 7
        Me.DetailsXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsXLSXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsXLSXFileName)})
        Me.DetailsXLSXMenu.Name = "DetailsXLSXMenu"
        '
        'BtnDetailsXLSXFullName
        '
        Me.BtnDetailsXLSXFullName.Caption = "Full Name"
        Me.BtnDetailsXLSXFullName.Id = 70
        Me.BtnDetailsXLSXFullName.Name = "BtnDetailsXLSXFullName"
        '
        'BtnDetailsXLSXFilePath
        '
        Me.BtnDetailsXLSXFilePath.Caption = "File Path"
        Me.BtnDetailsXLSXFilePath.Id = 71
        Me.BtnDetailsXLSXFilePath.Name = "BtnDetailsXLSXFilePath"
        '
        'BtnDetailsXLSXFileName
        '
        Me.BtnDetailsXLSXFileName.Caption = "File Name"
        Me.BtnDetailsXLSXFileName.Id = 72
        Me.BtnDetailsXLSXFileName.Name = "BtnDetailsXLSXFileName"
        '
        'DetailsXLSMenu
        '
        Me.DetailsXLSMenu.Caption = "XLS"
        Me.DetailsXLSMenu.Id = 8
        Me.DetailsXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsXLSFileName)})
        Me.DetailsXLSMenu.Name = "DetailsXLSMenu"
        '
        'BtnDetailsXLSFullName
        '
        Me.BtnDetailsXLSFullName.Caption = "Full Name"
        Me.BtnDetailsXLSFullName.Id = 73
        Me.BtnDetailsXLSFullName.Name = "BtnDetailsXLSFullName"
        '
        'BtnDetailsXLSFilePath
        '
        Me.BtnDetailsXLSFilePath.Caption = "File Path"
        Me.BtnDetailsXLSFilePath.Id = 74
        Me.BtnDetailsXLSFilePath.Name = "BtnDetailsXLSFilePath"
        '
        'BtnDetailsXLSFileName
        '
        Me.BtnDetailsXLSFileName.Caption = "File Name"
        Me.BtnDetailsXLSFileName.Id = 75
        Me.BtnDetailsXLSFileName.Name = "BtnDetailsXLSFileName"
        '
        'BtnDetailsHTMLMenu
        '
        Me.BtnDetailsHTMLMenu.Caption = "HTML"
        Me.BtnDetailsHTMLMenu.Id = 9
        Me.BtnDetailsHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsHTMLFileName)})
        Me.BtnDetailsHTMLMenu.Name = "BtnDetailsHTMLMenu"
        '
        'BtnDetailsHTMLFullName
        '
        Me.BtnDetailsHTMLFullName.Caption = "Full Name"
        Me.BtnDetailsHTMLFullName.Id = 76
        Me.BtnDetailsHTMLFullName.Name = "BtnDetailsHTMLFullName"
        '
        'BtnDetailsHTMLFilePath
        '
        Me.BtnDetailsHTMLFilePath.Caption = "File Path"
        Me.BtnDetailsHTMLFilePath.Id = 77
        Me.BtnDetailsHTMLFilePath.Name = "BtnDetailsHTMLFilePath"
        '
        'BtnDetailsHTMLFileName
        '
        Me.BtnDetailsHTMLFileName.Caption = "File Name"
        Me.BtnDetailsHTMLFileName.Id = 78
        Me.BtnDetailsHTMLFileName.Name = "BtnDetailsHTMLFileName"
        '
        'DetailsRTFMenu
        '
        Me.DetailsRTFMenu.Caption = "RTF"
        Me.DetailsRTFMenu.Id = 10
        Me.DetailsRTFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsRTFLFileName)})
        Me.DetailsRTFMenu.Name = "DetailsRTFMenu"
        '
        'BtnDetailsRTFFullName
        '
        Me.BtnDetailsRTFFullName.Caption = "Full Name"
        Me.BtnDetailsRTFFullName.Id = 82
        Me.BtnDetailsRTFFullName.Name = "BtnDetailsRTFFullName"
        '
        'BtnDetailsRTFFilePath
        '
        Me.BtnDetailsRTFFilePath.Caption = "File Path"
        Me.BtnDetailsRTFFilePath.Id = 83
        Me.BtnDetailsRTFFilePath.Name = "BtnDetailsRTFFilePath"
        '
        'BtnDetailsRTFLFileName
        '
        Me.BtnDetailsRTFLFileName.Caption = "File Name"
        Me.BtnDetailsRTFLFileName.Id = 84
        Me.BtnDetailsRTFLFileName.Name = "BtnDetailsRTFLFileName"
        '
        'DetailsDOCXMenu
        '
        Me.DetailsDOCXMenu.Caption = "DOCX"
        Me.DetailsDOCXMenu.Id = 12
        Me.DetailsDOCXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsDOCXFileName)})
        Me.DetailsDOCXMenu.Name = "DetailsDOCXMenu"
        '
        'BtnDetailsDOCXFullName
        '
        Me.BtnDetailsDOCXFullName.Caption = "Full Name"
        Me.BtnDetailsDOCXFullName.Id = 85
        Me.BtnDetailsDOCXFullName.Name = "BtnDetailsDOCXFullName"
        '
        'BtnDetailsDOCXFilePath
        '
        Me.BtnDetailsDOCXFilePath.Caption = "File Path"
        Me.BtnDetailsDOCXFilePath.Id = 86
        Me.BtnDetailsDOCXFilePath.Name = "BtnDetailsDOCXFilePath"
        '
        'BtnDetailsDOCXFileName
        '
        Me.BtnDetailsDOCXFileName.Caption = "File Name"
        Me.BtnDetailsDOCXFileName.Id = 87
        Me.BtnDetailsDOCXFileName.Name = "BtnDetailsDOCXFileName"
        '
        'DetailsCSVMenu
        '
        Me.DetailsCSVMenu.Caption = "CSV"
        Me.DetailsCSVMenu.Id = 13
        Me.DetailsCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsCSVFileName)})
        Me.DetailsCSVMenu.Name = "DetailsCSVMenu"
        '
        'BtnDetailsCSVFullName
        '
        Me.BtnDetailsCSVFullName.Caption = "Full Name"
        Me.BtnDetailsCSVFullName.Id = 88
        Me.BtnDetailsCSVFullName.Name = "BtnDetailsCSVFullName"
        '
        'BtnDetailsCSVFilePath
        '
        Me.BtnDetailsCSVFilePath.Caption = "File Path"
        Me.BtnDetailsCSVFilePath.Id = 89
        Me.BtnDetailsCSVFilePath.Name = "BtnDetailsCSVFilePath"
        '
        'BtnDetailsCSVFileName
        '
        Me.BtnDetailsCSVFileName.Caption = "File Name"
        Me.BtnDetailsCSVFileName.Id = 90
        Me.BtnDetailsCSVFileName.Name = "BtnDetailsCSVFileName"
        '
        'DetailsImageMenu
        '
        Me.DetailsImageMenu.Caption = "Image"
        Me.DetailsImageMenu.Id = 15
        Me.DetailsImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsImageFileName)})
        Me.DetailsImageMenu.Name = "DetailsImageMenu"
        '
        'BtnDetailsImageFullName
        '
        Me.BtnDetailsImageFullName.Caption = "Full Name"
        Me.BtnDetailsImageFullName.Id = 94
        Me.BtnDetailsImageFullName.Name = "BtnDetailsImageFullName"
        '
        'BtnDetailsImageFilePath
        '
        Me.BtnDetailsImageFilePath.Caption = "File Path"
        Me.BtnDetailsImageFilePath.Id = 95
        Me.BtnDetailsImageFilePath.Name = "BtnDetailsImageFilePath"
        '
        'BtnDetailsImageFileName
        '
        Me.BtnDetailsImageFileName.Caption = "File Name"
        Me.BtnDetailsImageFileName.Id = 96
        Me.BtnDetailsImageFileName.Name = "BtnDetailsImageFileName"
        '
        'DetailsTextMenu
        '
        Me.DetailsTextMenu.Caption = "Text"
        Me.DetailsTextMenu.Id = 14
        Me.DetailsTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsTextFileName)})
        Me.DetailsTextMenu.Name = "DetailsTextMenu"
        '
        'BtnDetailsTextFullName
        '
        Me.BtnDetailsTextFullName.Caption = "Full Name"
        Me.BtnDetailsTextFullName.Id = 91
        Me.BtnDetailsTextFullName.Name = "BtnDetailsTextFullName"
        '
        'BtnDetailsTextFilePath
        '
        Me.BtnDetailsTextFilePath.Caption = "File Path"
        Me.BtnDetailsTextFilePath.Id = 92
        Me.BtnDetailsTextFilePath.Name = "BtnDetailsTextFilePath"
        '
        'BtnDetailsTextFileName
        '
        Me.BtnDetailsTextFileName.Caption = "File Name"
        Me.BtnDetailsTextFileName.Id = 93
        Me.BtnDetailsTextFileName.Name = "BtnDetailsTextFileName"
        '
        'BarSubItem2
        '
        Me.BarSubItem2.Caption = "Summary"
        Me.BarSubItem2.Id = 1
        Me.BarSubItem2.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryPDFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryMHTMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryTextMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.SummaryImageMenu)})
        Me.BarSubItem2.Name = "BarSubItem2"
        '
        'SummaryPDFMenu
        '
        Me.SummaryPDFMenu.Caption = "PDF"
        Me.SummaryPDFMenu.Id = 16
        Me.SummaryPDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryPDFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryPDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryPDFFileName)})
        Me.SummaryPDFMenu.Name = "SummaryPDFMenu"
        '
        'BtnSummaryPDFFullName
        '
        Me.BtnSummaryPDFFullName.Caption = "Full Name"
        Me.BtnSummaryPDFFullName.Id = 232
        Me.BtnSummaryPDFFullName.Name = "BtnSummaryPDFFullName"
        '
        'BtnSummaryPDFFilePath
        '
        Me.BtnSummaryPDFFilePath.Caption = "File Path"
        Me.BtnSummaryPDFFilePath.Id = 233
        Me.BtnSummaryPDFFilePath.Name = "BtnSummaryPDFFilePath"
        '
        'BtnSummaryPDFFileName
        '
        Me.BtnSummaryPDFFileName.Caption = "File Name"
        Me.BtnSummaryPDFFileName.Id = 234
        Me.BtnSummaryPDFFileName.Name = "BtnSummaryPDFFileName"
        '
        'SummaryXLSXMenu
        '
        Me.SummaryXLSXMenu.Caption = "XLSX"
        Me.SummaryXLSXMenu.Id = 17
        Me.SummaryXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryXLSXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryXLSXFileName)})
        Me.SummaryXLSXMenu.Name = "SummaryXLSXMenu"
        '
        'BtnSummaryXLSXFullName
        '
        Me.BtnSummaryXLSXFullName.Caption = "Full Name"
        Me.BtnSummaryXLSXFullName.Id = 244
        Me.BtnSummaryXLSXFullName.Name = "BtnSummaryXLSXFullName"
        '
        'BtnSummaryXLSXFilePath
        '
        Me.BtnSummaryXLSXFilePath.Caption = "File Path"
        Me.BtnSummaryXLSXFilePath.Id = 245
        Me.BtnSummaryXLSXFilePath.Name = "BtnSummaryXLSXFilePath"
        '
        'BtnSummaryXLSXFileName
        '
        Me.BtnSummaryXLSXFileName.Caption = "File Name"
        Me.BtnSummaryXLSXFileName.Id = 246
        Me.BtnSummaryXLSXFileName.Name = "BtnSummaryXLSXFileName"
        '
        'SummaryXLSMenu
        '
        Me.SummaryXLSMenu.Caption = "XLS"
        Me.SummaryXLSMenu.Id = 18
        Me.SummaryXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryXLSFileName)})
        Me.SummaryXLSMenu.Name = "SummaryXLSMenu"
        '
        'BtnSummaryXLSFullName
        '
        Me.BtnSummaryXLSFullName.Caption = "Full Name"
        Me.BtnSummaryXLSFullName.Id = 241
        Me.BtnSummaryXLSFullName.Name = "BtnSummaryXLSFullName"
        '
        'BtnSummaryXLSFilePath
        '
        Me.BtnSummaryXLSFilePath.Caption = "File Path"
        Me.BtnSummaryXLSFilePath.Id = 242
        Me.BtnSummaryXLSFilePath.Name = "BtnSummaryXLSFilePath"
        '
        'BtnSummaryXLSFileName
        '
        Me.BtnSummaryXLSFileName.Caption = "File Name"
        Me.BtnSummaryXLSFileName.Id = 243
        Me.BtnSummaryXLSFileName.Name = "BtnSummaryXLSFileName"
        '
        'SummaryHTMLMenu
        '
        Me.SummaryHTMLMenu.Caption = "HTML"
        Me.SummaryHTMLMenu.Id = 19
        Me.SummaryHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryHTMLFileName)})
        Me.SummaryHTMLMenu.Name = "SummaryHTMLMenu"
        '
        'BtnSummaryHTMLFullName
        '
        Me.BtnSummaryHTMLFullName.Caption = "Full Name"
        Me.BtnSummaryHTMLFullName.Id = 223
        Me.BtnSummaryHTMLFullName.Name = "BtnSummaryHTMLFullName"
        '
        'BtnSummaryHTMLFilePath
        '
        Me.BtnSummaryHTMLFilePath.Caption = "File Path"
        Me.BtnSummaryHTMLFilePath.Id = 224
        Me.BtnSummaryHTMLFilePath.Name = "BtnSummaryHTMLFilePath"
        '
        'BtnSummaryHTMLFileName
        '
        Me.BtnSummaryHTMLFileName.Caption = "File Name"
        Me.BtnSummaryHTMLFileName.Id = 225
        Me.BtnSummaryHTMLFileName.Name = "BtnSummaryHTMLFileName"
        '
        'SummaryMHTMenu
        '
        Me.SummaryMHTMenu.Caption = "MHT"
        Me.SummaryMHTMenu.Id = 20
        Me.SummaryMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryMHTFileName)})
        Me.SummaryMHTMenu.Name = "SummaryMHTMenu"
        '
        'BtnSummaryMHTFullName
        '
        Me.BtnSummaryMHTFullName.Caption = "Full Name"
        Me.BtnSummaryMHTFullName.Id = 229
        Me.BtnSummaryMHTFullName.Name = "BtnSummaryMHTFullName"
        '
        'BtnSummaryMHTFilePath
        '
        Me.BtnSummaryMHTFilePath.Caption = "File Path"
        Me.BtnSummaryMHTFilePath.Id = 230
        Me.BtnSummaryMHTFilePath.Name = "BtnSummaryMHTFilePath"
        '
        'BtnSummaryMHTFileName
        '
        Me.BtnSummaryMHTFileName.Caption = "File Name"
        Me.BtnSummaryMHTFileName.Id = 231
        Me.BtnSummaryMHTFileName.Name = "BtnSummaryMHTFileName"
        '
        'SummaryRTFMenu
        '
        Me.SummaryRTFMenu.Caption = "RTF"
        Me.SummaryRTFMenu.Id = 21
        Me.SummaryRTFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryRTFFileName)})
        Me.SummaryRTFMenu.Name = "SummaryRTFMenu"
        '
        'BtnSummaryRTFFullName
        '
        Me.BtnSummaryRTFFullName.Caption = "Full Name"
        Me.BtnSummaryRTFFullName.Id = 235
        Me.BtnSummaryRTFFullName.Name = "BtnSummaryRTFFullName"
        '
        'BtnSummaryRTFFilePath
        '
        Me.BtnSummaryRTFFilePath.Caption = "File Path"
        Me.BtnSummaryRTFFilePath.Id = 236
        Me.BtnSummaryRTFFilePath.Name = "BtnSummaryRTFFilePath"
        '
        'BtnSummaryRTFFileName
        '
        Me.BtnSummaryRTFFileName.Caption = "File Name"
        Me.BtnSummaryRTFFileName.Id = 237
        Me.BtnSummaryRTFFileName.Name = "BtnSummaryRTFFileName"
        '
        'SummaryDOCXMenu
        '
        Me.SummaryDOCXMenu.Caption = "DOCX"
        Me.SummaryDOCXMenu.Id = 23
        Me.SummaryDOCXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryDOCXFileName)})
        Me.SummaryDOCXMenu.Name = "SummaryDOCXMenu"
        '
        'BtnSummaryDOCXFullName
        '
        Me.BtnSummaryDOCXFullName.Caption = "Full Name"
        Me.BtnSummaryDOCXFullName.Id = 220
        Me.BtnSummaryDOCXFullName.Name = "BtnSummaryDOCXFullName"
        '
        'BtnSummaryDOCXFilePath
        '
        Me.BtnSummaryDOCXFilePath.Caption = "File Path"
        Me.BtnSummaryDOCXFilePath.Id = 221
        Me.BtnSummaryDOCXFilePath.Name = "BtnSummaryDOCXFilePath"
        '
        'BtnSummaryDOCXFileName
        '
        Me.BtnSummaryDOCXFileName.Caption = "File Name"
        Me.BtnSummaryDOCXFileName.Id = 222
        Me.BtnSummaryDOCXFileName.Name = "BtnSummaryDOCXFileName"
        '
        'SummaryCSVMenu
        '
        Me.SummaryCSVMenu.Caption = "CSV"
        Me.SummaryCSVMenu.Id = 24
        Me.SummaryCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryCSVFileName)})
        Me.SummaryCSVMenu.Name = "SummaryCSVMenu"
        '
        'BtnSummaryCSVFullName
        '
        Me.BtnSummaryCSVFullName.Caption = "Full Name"
        Me.BtnSummaryCSVFullName.Id = 217
        Me.BtnSummaryCSVFullName.Name = "BtnSummaryCSVFullName"
        '
        'BtnSummaryCSVFilePath
        '
        Me.BtnSummaryCSVFilePath.Caption = "File Path"
        Me.BtnSummaryCSVFilePath.Id = 218
        Me.BtnSummaryCSVFilePath.Name = "BtnSummaryCSVFilePath"
        '
        'BtnSummaryCSVFileName
        '
        Me.BtnSummaryCSVFileName.Caption = "File Name"
        Me.BtnSummaryCSVFileName.Id = 219
        Me.BtnSummaryCSVFileName.Name = "BtnSummaryCSVFileName"
        '
        'SummaryTextMenu
        '
        Me.SummaryTextMenu.Caption = "Text"
        Me.SummaryTextMenu.Id = 25
        Me.SummaryTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryTextFileName)})
        Me.SummaryTextMenu.Name = "SummaryTextMenu"
        '
        'BtnSummaryTextFullName
        '
        Me.BtnSummaryTextFullName.Caption = "Full Name"
        Me.BtnSummaryTextFullName.Id = 238
        Me.BtnSummaryTextFullName.Name = "BtnSummaryTextFullName"
        '
        'BtnSummaryTextFilePath
        '
        Me.BtnSummaryTextFilePath.Caption = "File Path"
        Me.BtnSummaryTextFilePath.Id = 239
        Me.BtnSummaryTextFilePath.Name = "BtnSummaryTextFilePath"
        '
        'BtnSummaryTextFileName
        '
        Me.BtnSummaryTextFileName.Caption = "File Name"
        Me.BtnSummaryTextFileName.Id = 240
        Me.BtnSummaryTextFileName.Name = "BtnSummaryTextFileName"
        '
        'SummaryImageMenu
        '
        Me.SummaryImageMenu.Caption = "Image"
        Me.SummaryImageMenu.Id = 26
        Me.SummaryImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnSummaryImageFileName)})
        Me.SummaryImageMenu.Name = "SummaryImageMenu"
        '
        'BtnSummaryImageFullName
        '
        Me.BtnSummaryImageFullName.Caption = "Full Name"
        Me.BtnSummaryImageFullName.Id = 226
        Me.BtnSummaryImageFullName.Name = "BtnSummaryImageFullName"
        '
        'BtnSummaryImageFilePath
        '
        Me.BtnSummaryImageFilePath.Caption = "File Path"
        Me.BtnSummaryImageFilePath.Id = 227
        Me.BtnSummaryImageFilePath.Name = "BtnSummaryImageFilePath"
        '
        'BtnSummaryImageFileName
        '
        Me.BtnSummaryImageFileName.Caption = "File Name"
        Me.BtnSummaryImageFileName.Id = 228
        Me.BtnSummaryImageFileName.Name = "BtnSummaryImageFileName"
        '
        'BarSubItem3
        '
        Me.BarSubItem3.Caption = "Pivot"
        Me.BarSubItem3.Id = 2
        Me.BarSubItem3.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PivotPDFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotMHTMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotTextMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotImageMenu)})
        Me.BarSubItem3.Name = "BarSubItem3"
        '
        'PivotPDFMenu
        '
        Me.PivotPDFMenu.Caption = "PDF"
        Me.PivotPDFMenu.Id = 27
        Me.PivotPDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotPDFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotPDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotPDFFileName)})
        Me.PivotPDFMenu.Name = "PivotPDFMenu"
        '
        'BtnPivotPDFFullName
        '
        Me.BtnPivotPDFFullName.Caption = "Full Name"
        Me.BtnPivotPDFFullName.Id = 202
        Me.BtnPivotPDFFullName.Name = "BtnPivotPDFFullName"
        '
        'BtnPivotPDFFilePath
        '
        Me.BtnPivotPDFFilePath.Caption = "File Path"
        Me.BtnPivotPDFFilePath.Id = 203
        Me.BtnPivotPDFFilePath.Name = "BtnPivotPDFFilePath"
        '
        'BtnPivotPDFFileName
        '
        Me.BtnPivotPDFFileName.Caption = "File Name"
        Me.BtnPivotPDFFileName.Id = 204
        Me.BtnPivotPDFFileName.Name = "BtnPivotPDFFileName"
        '
        'PivotXLSXMenu
        '
        Me.PivotXLSXMenu.Caption = "XLSX"
        Me.PivotXLSXMenu.Id = 28
        Me.PivotXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotXLSXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotXLSXFileName)})
        Me.PivotXLSXMenu.Name = "PivotXLSXMenu"
        '
        'BtnPivotXLSXFullName
        '
        Me.BtnPivotXLSXFullName.Caption = "Full Name"
        Me.BtnPivotXLSXFullName.Id = 214
        Me.BtnPivotXLSXFullName.Name = "BtnPivotXLSXFullName"
        '
        'BtnPivotXLSXFilePath
        '
        Me.BtnPivotXLSXFilePath.Caption = "File Path"
        Me.BtnPivotXLSXFilePath.Id = 215
        Me.BtnPivotXLSXFilePath.Name = "BtnPivotXLSXFilePath"
        '
        'BtnPivotXLSXFileName
        '
        Me.BtnPivotXLSXFileName.Caption = "File Name"
        Me.BtnPivotXLSXFileName.Id = 216
        Me.BtnPivotXLSXFileName.Name = "BtnPivotXLSXFileName"
        '
        'PivotXLSMenu
        '
        Me.PivotXLSMenu.Caption = "XLS"
        Me.PivotXLSMenu.Id = 29
        Me.PivotXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotXLSFileName)})
        Me.PivotXLSMenu.Name = "PivotXLSMenu"
        '
        'BtnPivotXLSFullName
        '
        Me.BtnPivotXLSFullName.Caption = "Full Name"
        Me.BtnPivotXLSFullName.Id = 211
        Me.BtnPivotXLSFullName.Name = "BtnPivotXLSFullName"
        '
        'BtnPivotXLSFilePath
        '
        Me.BtnPivotXLSFilePath.Caption = "File Path"
        Me.BtnPivotXLSFilePath.Id = 212
        Me.BtnPivotXLSFilePath.Name = "BtnPivotXLSFilePath"
        '
        'BtnPivotXLSFileName
        '
        Me.BtnPivotXLSFileName.Caption = "File Name"
        Me.BtnPivotXLSFileName.Id = 213
        Me.BtnPivotXLSFileName.Name = "BtnPivotXLSFileName"
        '
        'PivotHTMLMenu
        '
        Me.PivotHTMLMenu.Caption = "HTML"
        Me.PivotHTMLMenu.Id = 30
        Me.PivotHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotHTMLFileName)})
        Me.PivotHTMLMenu.Name = "PivotHTMLMenu"
        '
        'BtnPivotHTMLFullName
        '
        Me.BtnPivotHTMLFullName.Caption = "Full Name"
        Me.BtnPivotHTMLFullName.Id = 193
        Me.BtnPivotHTMLFullName.Name = "BtnPivotHTMLFullName"
        '
        'BtnPivotHTMLFilePath
        '
        Me.BtnPivotHTMLFilePath.Caption = "File Path"
        Me.BtnPivotHTMLFilePath.Id = 194
        Me.BtnPivotHTMLFilePath.Name = "BtnPivotHTMLFilePath"
        '
        'BtnPivotHTMLFileName
        '
        Me.BtnPivotHTMLFileName.Caption = "File Name"
        Me.BtnPivotHTMLFileName.Id = 195
        Me.BtnPivotHTMLFileName.Name = "BtnPivotHTMLFileName"
        '
        'PivotMHTMenu
        '
        Me.PivotMHTMenu.Caption = "MHT"
        Me.PivotMHTMenu.Id = 31
        Me.PivotMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotMHTFileName)})
        Me.PivotMHTMenu.Name = "PivotMHTMenu"
        '
        'BtnPivotMHTFullName
        '
        Me.BtnPivotMHTFullName.Caption = "Full Name"
        Me.BtnPivotMHTFullName.Id = 199
        Me.BtnPivotMHTFullName.Name = "BtnPivotMHTFullName"
        '
        'BtnPivotMHTFilePath
        '
        Me.BtnPivotMHTFilePath.Caption = "File Path"
        Me.BtnPivotMHTFilePath.Id = 200
        Me.BtnPivotMHTFilePath.Name = "BtnPivotMHTFilePath"
        '
        'BtnPivotMHTFileName
        '
        Me.BtnPivotMHTFileName.Caption = "File Name"
        Me.BtnPivotMHTFileName.Id = 201
        Me.BtnPivotMHTFileName.Name = "BtnPivotMHTFileName"
        '
        'PivotRTFMenu
        '
        Me.PivotRTFMenu.Caption = "RTF"
        Me.PivotRTFMenu.Id = 32
        Me.PivotRTFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotRTFFileName)})
        Me.PivotRTFMenu.Name = "PivotRTFMenu"
        '
        'BtnPivotRTFFullName
        '
        Me.BtnPivotRTFFullName.Caption = "Full Name"
        Me.BtnPivotRTFFullName.Id = 205
        Me.BtnPivotRTFFullName.Name = "BtnPivotRTFFullName"
        '
        'BtnPivotRTFFilePath
        '
        Me.BtnPivotRTFFilePath.Caption = "File path"
        Me.BtnPivotRTFFilePath.Id = 206
        Me.BtnPivotRTFFilePath.Name = "BtnPivotRTFFilePath"
        '
        'BtnPivotRTFFileName
        '
        Me.BtnPivotRTFFileName.Caption = "File Name"
        Me.BtnPivotRTFFileName.Id = 207
        Me.BtnPivotRTFFileName.Name = "BtnPivotRTFFileName"
        '
        'PivotDOCXMenu
        '
        Me.PivotDOCXMenu.Caption = "DOCX"
        Me.PivotDOCXMenu.Id = 33
        Me.PivotDOCXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotDOCXFileName)})
        Me.PivotDOCXMenu.Name = "PivotDOCXMenu"
        '
        'BtnPivotDOCXFullName
        '
        Me.BtnPivotDOCXFullName.Caption = "Full Name"
        Me.BtnPivotDOCXFullName.Id = 190
        Me.BtnPivotDOCXFullName.Name = "BtnPivotDOCXFullName"
        '
        'BtnPivotDOCXFilePath
        '
        Me.BtnPivotDOCXFilePath.Caption = "File Path"
        Me.BtnPivotDOCXFilePath.Id = 191
        Me.BtnPivotDOCXFilePath.Name = "BtnPivotDOCXFilePath"
        '
        'BtnPivotDOCXFileName
        '
        Me.BtnPivotDOCXFileName.Caption = "File Name"
        Me.BtnPivotDOCXFileName.Id = 192
        Me.BtnPivotDOCXFileName.Name = "BtnPivotDOCXFileName"
        '
        'PivotCSVMenu
        '
        Me.PivotCSVMenu.Caption = "CSV"
        Me.PivotCSVMenu.Id = 34
        Me.PivotCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotCSVFileName)})
        Me.PivotCSVMenu.Name = "PivotCSVMenu"
        '
        'BtnPivotCSVFullName
        '
        Me.BtnPivotCSVFullName.Caption = "Full Name"
        Me.BtnPivotCSVFullName.Id = 187
        Me.BtnPivotCSVFullName.Name = "BtnPivotCSVFullName"
        '
        'BtnPivotCSVFilePath
        '
        Me.BtnPivotCSVFilePath.Caption = "File Path"
        Me.BtnPivotCSVFilePath.Id = 188
        Me.BtnPivotCSVFilePath.Name = "BtnPivotCSVFilePath"
        '
        'BtnPivotCSVFileName
        '
        Me.BtnPivotCSVFileName.Caption = "File Name"
        Me.BtnPivotCSVFileName.Id = 189
        Me.BtnPivotCSVFileName.Name = "BtnPivotCSVFileName"
        '
        'PivotTextMenu
        '
        Me.PivotTextMenu.Caption = "Text"
        Me.PivotTextMenu.Id = 35
        Me.PivotTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotTextFileName)})
        Me.PivotTextMenu.Name = "PivotTextMenu"
        '
        'BtnPivotTextFullName
        '
        Me.BtnPivotTextFullName.Caption = "Full Name"
        Me.BtnPivotTextFullName.Id = 208
        Me.BtnPivotTextFullName.Name = "BtnPivotTextFullName"
        '
        'BtnPivotTextFilePath
        '
        Me.BtnPivotTextFilePath.Caption = "File Path"
        Me.BtnPivotTextFilePath.Id = 209
        Me.BtnPivotTextFilePath.Name = "BtnPivotTextFilePath"
        '
        'BtnPivotTextFileName
        '
        Me.BtnPivotTextFileName.Caption = "File Name"
        Me.BtnPivotTextFileName.Id = 210
        Me.BtnPivotTextFileName.Name = "BtnPivotTextFileName"
        '
        'PivotImageMenu
        '
        Me.PivotImageMenu.Caption = "Image"
        Me.PivotImageMenu.Id = 36
        Me.PivotImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPivotImageFileName)})
        Me.PivotImageMenu.Name = "PivotImageMenu"
        '
        'BtnPivotImageFullName
        '
        Me.BtnPivotImageFullName.Caption = "Full Name"
        Me.BtnPivotImageFullName.Id = 196
        Me.BtnPivotImageFullName.Name = "BtnPivotImageFullName"
        '
        'BtnPivotImageFilePath
        '
        Me.BtnPivotImageFilePath.Caption = "File Path"
        Me.BtnPivotImageFilePath.Id = 197
        Me.BtnPivotImageFilePath.Name = "BtnPivotImageFilePath"
        '
        'BtnPivotImageFileName
        '
        Me.BtnPivotImageFileName.Caption = "File Name"
        Me.BtnPivotImageFileName.Id = 198
        Me.BtnPivotImageFileName.Name = "BtnPivotImageFileName"
        '
        'BarSubItem4
        '
        Me.BarSubItem4.Caption = "Chart"
        Me.BarSubItem4.Id = 3
        Me.BarSubItem4.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.ChartPDFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartMHTMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartTextMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.ChartImageMenu)})
        Me.BarSubItem4.Name = "BarSubItem4"
        '
        'ChartPDFMenu
        '
        Me.ChartPDFMenu.Caption = "PDF"
        Me.ChartPDFMenu.Id = 37
        Me.ChartPDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartPDFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartPDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartPDFFileName)})
        Me.ChartPDFMenu.Name = "ChartPDFMenu"
        '
        'BtnChartPDFFullName
        '
        Me.BtnChartPDFFullName.Caption = "Full Name"
        Me.BtnChartPDFFullName.Id = 112
        Me.BtnChartPDFFullName.Name = "BtnChartPDFFullName"
        '
        'BtnChartPDFFilePath
        '
        Me.BtnChartPDFFilePath.Caption = "File Path"
        Me.BtnChartPDFFilePath.Id = 113
        Me.BtnChartPDFFilePath.Name = "BtnChartPDFFilePath"
        '
        'BtnChartPDFFileName
        '
        Me.BtnChartPDFFileName.Caption = "File Name"
        Me.BtnChartPDFFileName.Id = 114
        Me.BtnChartPDFFileName.Name = "BtnChartPDFFileName"
        '
        'ChartXLSXMenu
        '
        Me.ChartXLSXMenu.Caption = "XLSX"
        Me.ChartXLSXMenu.Id = 38
        Me.ChartXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartXLSXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartXLSXFileName)})
        Me.ChartXLSXMenu.Name = "ChartXLSXMenu"
        '
        'BtnChartXLSXFullName
        '
        Me.BtnChartXLSXFullName.Caption = "Full Name"
        Me.BtnChartXLSXFullName.Id = 124
        Me.BtnChartXLSXFullName.Name = "BtnChartXLSXFullName"
        '
        'BtnChartXLSXFilePath
        '
        Me.BtnChartXLSXFilePath.Caption = "File Path"
        Me.BtnChartXLSXFilePath.Id = 125
        Me.BtnChartXLSXFilePath.Name = "BtnChartXLSXFilePath"
        '
        'BtnChartXLSXFileName
        '
        Me.BtnChartXLSXFileName.Caption = "File Name"
        Me.BtnChartXLSXFileName.Id = 126
        Me.BtnChartXLSXFileName.Name = "BtnChartXLSXFileName"
        '
        'ChartXLSMenu
        '
        Me.ChartXLSMenu.Caption = "XLS"
        Me.ChartXLSMenu.Id = 39
        Me.ChartXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartXLSFileName)})
        Me.ChartXLSMenu.Name = "ChartXLSMenu"
        '
        'BtnChartXLSFullName
        '
        Me.BtnChartXLSFullName.Caption = "Full Name"
        Me.BtnChartXLSFullName.Id = 121
        Me.BtnChartXLSFullName.Name = "BtnChartXLSFullName"
        '
        'BtnChartXLSFilePath
        '
        Me.BtnChartXLSFilePath.Caption = "File Path"
        Me.BtnChartXLSFilePath.Id = 122
        Me.BtnChartXLSFilePath.Name = "BtnChartXLSFilePath"
        '
        'BtnChartXLSFileName
        '
        Me.BtnChartXLSFileName.Caption = "File Name"
        Me.BtnChartXLSFileName.Id = 123
        Me.BtnChartXLSFileName.Name = "BtnChartXLSFileName"
        '
        'ChartHTMLMenu
        '
        Me.ChartHTMLMenu.Caption = "HTML"
        Me.ChartHTMLMenu.Id = 40
        Me.ChartHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartHTMLFileName)})
        Me.ChartHTMLMenu.Name = "ChartHTMLMenu"
        '
        'BtnChartHTMLFullName
        '
        Me.BtnChartHTMLFullName.Caption = "Full Name"
        Me.BtnChartHTMLFullName.Id = 103
        Me.BtnChartHTMLFullName.Name = "BtnChartHTMLFullName"
        '
        'BtnChartHTMLFilePath
        '
        Me.BtnChartHTMLFilePath.Caption = "File Path"
        Me.BtnChartHTMLFilePath.Id = 104
        Me.BtnChartHTMLFilePath.Name = "BtnChartHTMLFilePath"
        '
        'BtnChartHTMLFileName
        '
        Me.BtnChartHTMLFileName.Caption = "File Name"
        Me.BtnChartHTMLFileName.Id = 105
        Me.BtnChartHTMLFileName.Name = "BtnChartHTMLFileName"
        '
        'ChartMHTMenu
        '
        Me.ChartMHTMenu.Caption = "MHT"
        Me.ChartMHTMenu.Id = 41
        Me.ChartMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartMHTFileName)})
        Me.ChartMHTMenu.Name = "ChartMHTMenu"
        '
        'BtnChartMHTFullName
        '
        Me.BtnChartMHTFullName.Caption = "Full Name"
        Me.BtnChartMHTFullName.Id = 109
        Me.BtnChartMHTFullName.Name = "BtnChartMHTFullName"
        '
        'BtnChartMHTFilePath
        '
        Me.BtnChartMHTFilePath.Caption = "File Path"
        Me.BtnChartMHTFilePath.Id = 110
        Me.BtnChartMHTFilePath.Name = "BtnChartMHTFilePath"
        '
        'BtnChartMHTFileName
        '
        Me.BtnChartMHTFileName.Caption = "File Name"
        Me.BtnChartMHTFileName.Id = 111
        Me.BtnChartMHTFileName.Name = "BtnChartMHTFileName"
        '
        'ChartRTFMenu
        '
        Me.ChartRTFMenu.Caption = "RTF"
        Me.ChartRTFMenu.Id = 42
        Me.ChartRTFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartRTFFileName)})
        Me.ChartRTFMenu.Name = "ChartRTFMenu"
        '
        'BtnChartRTFFullName
        '
        Me.BtnChartRTFFullName.Caption = "Full Name"
        Me.BtnChartRTFFullName.Id = 115
        Me.BtnChartRTFFullName.Name = "BtnChartRTFFullName"
        '
        'BtnChartRTFFilePath
        '
        Me.BtnChartRTFFilePath.Caption = "File Path"
        Me.BtnChartRTFFilePath.Id = 116
        Me.BtnChartRTFFilePath.Name = "BtnChartRTFFilePath"
        '
        'BtnChartRTFFileName
        '
        Me.BtnChartRTFFileName.Caption = "File Name"
        Me.BtnChartRTFFileName.Id = 117
        Me.BtnChartRTFFileName.Name = "BtnChartRTFFileName"
        '
        'ChartDOCXMenu
        '
        Me.ChartDOCXMenu.Caption = "DOCX"
        Me.ChartDOCXMenu.Id = 43
        Me.ChartDOCXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartDOCXFileName)})
        Me.ChartDOCXMenu.Name = "ChartDOCXMenu"
        '
        'BtnChartDOCXFullName
        '
        Me.BtnChartDOCXFullName.Caption = "Full Name"
        Me.BtnChartDOCXFullName.Id = 100
        Me.BtnChartDOCXFullName.Name = "BtnChartDOCXFullName"
        '
        'BtnChartDOCXFilePath
        '
        Me.BtnChartDOCXFilePath.Caption = "File Path"
        Me.BtnChartDOCXFilePath.Id = 101
        Me.BtnChartDOCXFilePath.Name = "BtnChartDOCXFilePath"
        '
        'BtnChartDOCXFileName
        '
        Me.BtnChartDOCXFileName.Caption = "File Name"
    End Sub

End Class
