Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart6()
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
        Me.BtnChartDOCXFileName.Id = 102
        Me.BtnChartDOCXFileName.Name = "BtnChartDOCXFileName"
        '
        'ChartCSVMenu
        '
        Me.ChartCSVMenu.Caption = "CSV"
        Me.ChartCSVMenu.Id = 44
        Me.ChartCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartCSVFileName)})
        Me.ChartCSVMenu.Name = "ChartCSVMenu"
        '
        'BtnChartCSVFullName
        '
        Me.BtnChartCSVFullName.Caption = "Full Name"
        Me.BtnChartCSVFullName.Id = 97
        Me.BtnChartCSVFullName.Name = "BtnChartCSVFullName"
        '
        'BtnChartCSVFilePath
        '
        Me.BtnChartCSVFilePath.Caption = "File Path"
        Me.BtnChartCSVFilePath.Id = 98
        Me.BtnChartCSVFilePath.Name = "BtnChartCSVFilePath"
        '
        'BtnChartCSVFileName
        '
        Me.BtnChartCSVFileName.Caption = "File Name"
        Me.BtnChartCSVFileName.Id = 99
        Me.BtnChartCSVFileName.Name = "BtnChartCSVFileName"
        '
        'ChartTextMenu
        '
        Me.ChartTextMenu.Caption = "Text"
        Me.ChartTextMenu.Id = 45
        Me.ChartTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartTextFileName)})
        Me.ChartTextMenu.Name = "ChartTextMenu"
        '
        'BtnChartTextFullName
        '
        Me.BtnChartTextFullName.Caption = "Full Name"
        Me.BtnChartTextFullName.Id = 118
        Me.BtnChartTextFullName.Name = "BtnChartTextFullName"
        '
        'BtnChartTextFilePath
        '
        Me.BtnChartTextFilePath.Caption = "File Path"
        Me.BtnChartTextFilePath.Id = 119
        Me.BtnChartTextFilePath.Name = "BtnChartTextFilePath"
        '
        'BtnChartTextFileName
        '
        Me.BtnChartTextFileName.Caption = "File Name"
        Me.BtnChartTextFileName.Id = 120
        Me.BtnChartTextFileName.Name = "BtnChartTextFileName"
        '
        'ChartImageMenu
        '
        Me.ChartImageMenu.Caption = "Image"
        Me.ChartImageMenu.Id = 46
        Me.ChartImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartImageFileName)})
        Me.ChartImageMenu.Name = "ChartImageMenu"
        '
        'BtnChartImageFullName
        '
        Me.BtnChartImageFullName.Caption = "Full Name"
        Me.BtnChartImageFullName.Id = 106
        Me.BtnChartImageFullName.Name = "BtnChartImageFullName"
        '
        'BtnChartImageFilePath
        '
        Me.BtnChartImageFilePath.Caption = "File Path"
        Me.BtnChartImageFilePath.Id = 107
        Me.BtnChartImageFilePath.Name = "BtnChartImageFilePath"
        '
        'BtnChartImageFileName
        '
        Me.BtnChartImageFileName.Caption = "File Name"
        Me.BtnChartImageFileName.Id = 108
        Me.BtnChartImageFileName.Name = "BtnChartImageFileName"
        '
        'BarSubItem6
        '
        Me.BarSubItem6.Caption = "Gauge"
        Me.BarSubItem6.Id = 5
        Me.BarSubItem6.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.GaugePDFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeMHTMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeTextMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeImageMenu)})
        Me.BarSubItem6.Name = "BarSubItem6"
        '
        'GaugePDFMenu
        '
        Me.GaugePDFMenu.Caption = "PDF"
        Me.GaugePDFMenu.Id = 47
        Me.GaugePDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugePDFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugePDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugePDFFileName)})
        Me.GaugePDFMenu.Name = "GaugePDFMenu"
        '
        'BtnGaugePDFFullName
        '
        Me.BtnGaugePDFFullName.Caption = "Full Name"
        Me.BtnGaugePDFFullName.Id = 172
        Me.BtnGaugePDFFullName.Name = "BtnGaugePDFFullName"
        '
        'BtnGaugePDFFilePath
        '
        Me.BtnGaugePDFFilePath.Caption = "File Path"
        Me.BtnGaugePDFFilePath.Id = 173
        Me.BtnGaugePDFFilePath.Name = "BtnGaugePDFFilePath"
        '
        'BtnGaugePDFFileName
        '
        Me.BtnGaugePDFFileName.Caption = "File Name"
        Me.BtnGaugePDFFileName.Id = 174
        Me.BtnGaugePDFFileName.Name = "BtnGaugePDFFileName"
        '
        'GaugeXLSXMenu
        '
        Me.GaugeXLSXMenu.Caption = "XLSX"
        Me.GaugeXLSXMenu.Id = 48
        Me.GaugeXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSXFileName)})
        Me.GaugeXLSXMenu.Name = "GaugeXLSXMenu"
        '
        'BtnGaugeXLSXFullName
        '
        Me.BtnGaugeXLSXFullName.Caption = "Full Name"
        Me.BtnGaugeXLSXFullName.Id = 184
        Me.BtnGaugeXLSXFullName.Name = "BtnGaugeXLSXFullName"
        '
        'BtnGaugeXLSXFilePath
        '
        Me.BtnGaugeXLSXFilePath.Caption = "File Path"
        Me.BtnGaugeXLSXFilePath.Id = 185
        Me.BtnGaugeXLSXFilePath.Name = "BtnGaugeXLSXFilePath"
        '
        'BtnGaugeXLSXFileName
        '
        Me.BtnGaugeXLSXFileName.Caption = "File Name"
        Me.BtnGaugeXLSXFileName.Id = 186
        Me.BtnGaugeXLSXFileName.Name = "BtnGaugeXLSXFileName"
        '
        'GaugeXLSMenu
        '
        Me.GaugeXLSMenu.Caption = "XLS"
        Me.GaugeXLSMenu.Id = 49
        Me.GaugeXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSFileName)})
        Me.GaugeXLSMenu.Name = "GaugeXLSMenu"
        '
        'BtnGaugeXLSFullName
        '
        Me.BtnGaugeXLSFullName.Caption = "Full Name"
        Me.BtnGaugeXLSFullName.Id = 181
        Me.BtnGaugeXLSFullName.Name = "BtnGaugeXLSFullName"
        '
        'BtnGaugeXLSFilePath
        '
        Me.BtnGaugeXLSFilePath.Caption = "File Path"
        Me.BtnGaugeXLSFilePath.Id = 182
        Me.BtnGaugeXLSFilePath.Name = "BtnGaugeXLSFilePath"
        '
        'BtnGaugeXLSFileName
        '
        Me.BtnGaugeXLSFileName.Caption = "File Name"
        Me.BtnGaugeXLSFileName.Id = 183
        Me.BtnGaugeXLSFileName.Name = "BtnGaugeXLSFileName"
        '
        'GaugeHTMLMenu
        '
        Me.GaugeHTMLMenu.Caption = "HTML"
        Me.GaugeHTMLMenu.Id = 50
        Me.GaugeHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeHTMLFileName)})
        Me.GaugeHTMLMenu.Name = "GaugeHTMLMenu"
        '
        'BtnGaugeHTMLFullName
        '
        Me.BtnGaugeHTMLFullName.Caption = "Full Name"
        Me.BtnGaugeHTMLFullName.Id = 163
        Me.BtnGaugeHTMLFullName.Name = "BtnGaugeHTMLFullName"
        '
        'BtnGaugeHTMLFilePath
        '
        Me.BtnGaugeHTMLFilePath.Caption = "File Path"
        Me.BtnGaugeHTMLFilePath.Id = 164
        Me.BtnGaugeHTMLFilePath.Name = "BtnGaugeHTMLFilePath"
        '
        'BtnGaugeHTMLFileName
        '
        Me.BtnGaugeHTMLFileName.Caption = "File Name"
        Me.BtnGaugeHTMLFileName.Id = 165
        Me.BtnGaugeHTMLFileName.Name = "BtnGaugeHTMLFileName"
        '
        'GaugeMHTMenu
        '
        Me.GaugeMHTMenu.Caption = "MHT"
        Me.GaugeMHTMenu.Id = 51
        Me.GaugeMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeMHTFileName)})
        Me.GaugeMHTMenu.Name = "GaugeMHTMenu"
        '
        'BtnGaugeMHTFullName
        '
        Me.BtnGaugeMHTFullName.Caption = "Full Name"
        Me.BtnGaugeMHTFullName.Id = 169
        Me.BtnGaugeMHTFullName.Name = "BtnGaugeMHTFullName"
        '
        'BtnGaugeMHTFilePath
        '
        Me.BtnGaugeMHTFilePath.Caption = "File Path"
        Me.BtnGaugeMHTFilePath.Id = 170
        Me.BtnGaugeMHTFilePath.Name = "BtnGaugeMHTFilePath"
        '
        'BtnGaugeMHTFileName
        '
        Me.BtnGaugeMHTFileName.Caption = "File Name"
        Me.BtnGaugeMHTFileName.Id = 171
        Me.BtnGaugeMHTFileName.Name = "BtnGaugeMHTFileName"
        '
        'GaugeRTFMenu
        '
        Me.GaugeRTFMenu.Caption = "RTF"
        Me.GaugeRTFMenu.Id = 52
        Me.GaugeRTFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeRTFFileName)})
        Me.GaugeRTFMenu.Name = "GaugeRTFMenu"
        '
        'BtnGaugeRTFFullName
        '
        Me.BtnGaugeRTFFullName.Caption = "Full Name"
        Me.BtnGaugeRTFFullName.Id = 175
        Me.BtnGaugeRTFFullName.Name = "BtnGaugeRTFFullName"
        '
        'BtnGaugeRTFFilePath
        '
        Me.BtnGaugeRTFFilePath.Caption = "File Path"
        Me.BtnGaugeRTFFilePath.Id = 176
        Me.BtnGaugeRTFFilePath.Name = "BtnGaugeRTFFilePath"
        '
        'BtnGaugeRTFFileName
        '
        Me.BtnGaugeRTFFileName.Caption = "File Name"
        Me.BtnGaugeRTFFileName.Id = 177
        Me.BtnGaugeRTFFileName.Name = "BtnGaugeRTFFileName"
        '
        'GaugeDOCXMenu
        '
        Me.GaugeDOCXMenu.Caption = "DOCX"
        Me.GaugeDOCXMenu.Id = 53
        Me.GaugeDOCXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeDOCXFileName)})
        Me.GaugeDOCXMenu.Name = "GaugeDOCXMenu"
        '
        'BtnGaugeDOCXFullName
        '
        Me.BtnGaugeDOCXFullName.Caption = "Full Name"
        Me.BtnGaugeDOCXFullName.Id = 160
        Me.BtnGaugeDOCXFullName.Name = "BtnGaugeDOCXFullName"
        '
        'BtnGaugeDOCXFilePath
        '
        Me.BtnGaugeDOCXFilePath.Caption = "File Path"
        Me.BtnGaugeDOCXFilePath.Id = 161
        Me.BtnGaugeDOCXFilePath.Name = "BtnGaugeDOCXFilePath"
        '
        'BtnGaugeDOCXFileName
        '
        Me.BtnGaugeDOCXFileName.Caption = "File Name"
        Me.BtnGaugeDOCXFileName.Id = 162
        Me.BtnGaugeDOCXFileName.Name = "BtnGaugeDOCXFileName"
        '
        'GaugeCSVMenu
        '
        Me.GaugeCSVMenu.Caption = "CSV"
        Me.GaugeCSVMenu.Id = 54
        Me.GaugeCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeCSVFileName)})
        Me.GaugeCSVMenu.Name = "GaugeCSVMenu"
        '
        'BtnGaugeCSVFullName
        '
        Me.BtnGaugeCSVFullName.Caption = "Full Name"
        Me.BtnGaugeCSVFullName.Id = 157
        Me.BtnGaugeCSVFullName.Name = "BtnGaugeCSVFullName"
        '
        'BtnGaugeCSVFilePath
        '
        Me.BtnGaugeCSVFilePath.Caption = "File Path"
        Me.BtnGaugeCSVFilePath.Id = 158
        Me.BtnGaugeCSVFilePath.Name = "BtnGaugeCSVFilePath"
        '
        'BtnGaugeCSVFileName
        '
        Me.BtnGaugeCSVFileName.Caption = "File Name"
        Me.BtnGaugeCSVFileName.Id = 159
        Me.BtnGaugeCSVFileName.Name = "BtnGaugeCSVFileName"
        '
        'GaugeTextMenu
        '
        Me.GaugeTextMenu.Caption = "Text"
        Me.GaugeTextMenu.Id = 55
        Me.GaugeTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeTextFileName)})
        Me.GaugeTextMenu.Name = "GaugeTextMenu"
        '
        'BtnGaugeTextFullName
        '
        Me.BtnGaugeTextFullName.Caption = "Full Name"
        Me.BtnGaugeTextFullName.Id = 178
        Me.BtnGaugeTextFullName.Name = "BtnGaugeTextFullName"
        '
        'BtnGaugeTextFilePath
        '
        Me.BtnGaugeTextFilePath.Caption = "File Path"
        Me.BtnGaugeTextFilePath.Id = 179
        Me.BtnGaugeTextFilePath.Name = "BtnGaugeTextFilePath"
        '
        'BtnGaugeTextFileName
        '
        Me.BtnGaugeTextFileName.Caption = "File Name"
        Me.BtnGaugeTextFileName.Id = 180
        Me.BtnGaugeTextFileName.Name = "BtnGaugeTextFileName"
        '
        'GaugeImageMenu
        '
        Me.GaugeImageMenu.Caption = "Image"
        Me.GaugeImageMenu.Id = 56
        Me.GaugeImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeImageFileName)})
        Me.GaugeImageMenu.Name = "GaugeImageMenu"
        '
        'BtnGaugeImageFullName
        '
        Me.BtnGaugeImageFullName.Caption = "Full Name"
        Me.BtnGaugeImageFullName.Id = 166
        Me.BtnGaugeImageFullName.Name = "BtnGaugeImageFullName"
        '
        'BtnGaugeImageFilePath
        '
        Me.BtnGaugeImageFilePath.Caption = "File Path"
        Me.BtnGaugeImageFilePath.Id = 167
        Me.BtnGaugeImageFilePath.Name = "BtnGaugeImageFilePath"
        '
        'BtnGaugeImageFileName
        '
        Me.BtnGaugeImageFileName.Caption = "File Name"
        Me.BtnGaugeImageFileName.Id = 168
        Me.BtnGaugeImageFileName.Name = "BtnGaugeImageFileName"
        '
        'BarSubItem5
        '
        Me.BarSubItem5.Caption = "Finished Report"
        Me.BarSubItem5.Id = 4
        Me.BarSubItem5.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.FRPDFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRMHTMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRTextMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRImageMenu)})
        Me.BarSubItem5.Name = "BarSubItem5"
        '
        'FRPDFMenu
        '
        Me.FRPDFMenu.Caption = "PDF"
        Me.FRPDFMenu.Id = 57
        Me.FRPDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRPDFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRPDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRPDFFileName)})
        Me.FRPDFMenu.Name = "FRPDFMenu"
        '
        'BtnFRPDFFullName
        '
        Me.BtnFRPDFFullName.Caption = "Full Name"
        Me.BtnFRPDFFullName.Id = 142
        Me.BtnFRPDFFullName.Name = "BtnFRPDFFullName"
        '
        'BtnFRPDFFilePath
        '
        Me.BtnFRPDFFilePath.Caption = "File Path"
        Me.BtnFRPDFFilePath.Id = 143
        Me.BtnFRPDFFilePath.Name = "BtnFRPDFFilePath"
        '
        'BtnFRPDFFileName
        '
        Me.BtnFRPDFFileName.Caption = "File Name"
        Me.BtnFRPDFFileName.Id = 144
        Me.BtnFRPDFFileName.Name = "BtnFRPDFFileName"
        '
        'FRXLSXMenu
        '
        Me.FRXLSXMenu.Caption = "XLSX"
        Me.FRXLSXMenu.Id = 58
        Me.FRXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSXFullPath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSXFileName)})
        Me.FRXLSXMenu.Name = "FRXLSXMenu"
        '
        'BtnFRXLSXFullPath
        '
        Me.BtnFRXLSXFullPath.Caption = "Full Name"
        Me.BtnFRXLSXFullPath.Id = 154
        Me.BtnFRXLSXFullPath.Name = "BtnFRXLSXFullPath"
        '
        'BtnFRXLSXFilePath
        '
        Me.BtnFRXLSXFilePath.Caption = "File Path"
        Me.BtnFRXLSXFilePath.Id = 155
        Me.BtnFRXLSXFilePath.Name = "BtnFRXLSXFilePath"
        '
        'BtnFRXLSXFileName
        '
        Me.BtnFRXLSXFileName.Caption = "File Name"
        Me.BtnFRXLSXFileName.Id = 156
        Me.BtnFRXLSXFileName.Name = "BtnFRXLSXFileName"
        '
        'FRXLSMenu
        '
        Me.FRXLSMenu.Caption = "XLS"
        Me.FRXLSMenu.Id = 59
        Me.FRXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSFileName)})
        Me.FRXLSMenu.Name = "FRXLSMenu"
        '
        'BtnFRXLSFullName
        '
        Me.BtnFRXLSFullName.Caption = "Full Name"
        Me.BtnFRXLSFullName.Id = 151
        Me.BtnFRXLSFullName.Name = "BtnFRXLSFullName"
        '
        'BtnFRXLSFilePath
        '
        Me.BtnFRXLSFilePath.Caption = "File Path"
        Me.BtnFRXLSFilePath.Id = 152
        Me.BtnFRXLSFilePath.Name = "BtnFRXLSFilePath"
        '
        'BtnFRXLSFileName
        '
        Me.BtnFRXLSFileName.Caption = "File Name"
        Me.BtnFRXLSFileName.Id = 153
        Me.BtnFRXLSFileName.Name = "BtnFRXLSFileName"
        '
        'FRHTMLMenu
        '
        Me.FRHTMLMenu.Caption = "HTML"
        Me.FRHTMLMenu.Id = 60
        Me.FRHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRHTMLFileName)})
        Me.FRHTMLMenu.Name = "FRHTMLMenu"
        '
        'BtnFRHTMLFullName
        '
        Me.BtnFRHTMLFullName.Caption = "Full Name"
        Me.BtnFRHTMLFullName.Id = 133
        Me.BtnFRHTMLFullName.Name = "BtnFRHTMLFullName"
        '
        'BtnFRHTMLFilePath
        '
        Me.BtnFRHTMLFilePath.Caption = "File Path"
        Me.BtnFRHTMLFilePath.Id = 134
        Me.BtnFRHTMLFilePath.Name = "BtnFRHTMLFilePath"
        '
        'BtnFRHTMLFileName
        '
        Me.BtnFRHTMLFileName.Caption = "File Name"
        Me.BtnFRHTMLFileName.Id = 135
        Me.BtnFRHTMLFileName.Name = "BtnFRHTMLFileName"
        '
        'FRMHTMenu
        '
        Me.FRMHTMenu.Caption = "MHT"
        Me.FRMHTMenu.Id = 61
        Me.FRMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRMHTFileName)})
        Me.FRMHTMenu.Name = "FRMHTMenu"
        '
        'BtnFRMHTFullName
        '
        Me.BtnFRMHTFullName.Caption = "Full Name"
        Me.BtnFRMHTFullName.Id = 139
        Me.BtnFRMHTFullName.Name = "BtnFRMHTFullName"
        '
        'BtnFRMHTFilePath
        '
        Me.BtnFRMHTFilePath.Caption = "File Path"
        Me.BtnFRMHTFilePath.Id = 140
        Me.BtnFRMHTFilePath.Name = "BtnFRMHTFilePath"
        '
        'BtnFRMHTFileName
        '
        Me.BtnFRMHTFileName.Caption = "File Name"
        Me.BtnFRMHTFileName.Id = 141
        Me.BtnFRMHTFileName.Name = "BtnFRMHTFileName"
        '
        'FRRTFMenu
        '
        Me.FRRTFMenu.Caption = "RTF"
        Me.FRRTFMenu.Id = 62
    End Sub

End Class
