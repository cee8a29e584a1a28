Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart7()
        Me.BtnChartDOCXFileName.Id = 102
        Me.BtnChartDOCXFileName.Name = "BtnChartDOCXFileName"
        Me.ChartCSVMenu.Caption = "CSV"
        Me.ChartCSVMenu.Id = 44
        Me.ChartCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartCSVFileName)})
        Me.ChartCSVMenu.Name = "ChartCSVMenu"
        Me.BtnChartCSVFullName.Caption = "Full Name"
        Me.BtnChartCSVFullName.Id = 97
        Me.BtnChartCSVFullName.Name = "BtnChartCSVFullName"
        Me.BtnChartCSVFilePath.Caption = "File Path"
        Me.BtnChartCSVFilePath.Id = 98
        Me.BtnChartCSVFilePath.Name = "BtnChartCSVFilePath"
        Me.BtnChartCSVFileName.Caption = "File Name"
        Me.BtnChartCSVFileName.Id = 99
        Me.BtnChartCSVFileName.Name = "BtnChartCSVFileName"
        Me.ChartTextMenu.Caption = "Text"
        Me.ChartTextMenu.Id = 45
        Me.ChartTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartTextFileName)})
        Me.ChartTextMenu.Name = "ChartTextMenu"
        Me.BtnChartTextFullName.Caption = "Full Name"
        Me.BtnChartTextFullName.Id = 118
        Me.BtnChartTextFullName.Name = "BtnChartTextFullName"
        Me.BtnChartTextFilePath.Caption = "File Path"
        Me.BtnChartTextFilePath.Id = 119
        Me.BtnChartTextFilePath.Name = "BtnChartTextFilePath"
        Me.BtnChartTextFileName.Caption = "File Name"
        Me.BtnChartTextFileName.Id = 120
        Me.BtnChartTextFileName.Name = "BtnChartTextFileName"
        Me.ChartImageMenu.Caption = "Image"
        Me.ChartImageMenu.Id = 46
        Me.ChartImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnChartImageFileName)})
        Me.ChartImageMenu.Name = "ChartImageMenu"
        Me.BtnChartImageFullName.Caption = "Full Name"
        Me.BtnChartImageFullName.Id = 106
        Me.BtnChartImageFullName.Name = "BtnChartImageFullName"
        Me.BtnChartImageFilePath.Caption = "File Path"
        Me.BtnChartImageFilePath.Id = 107
        Me.BtnChartImageFilePath.Name = "BtnChartImageFilePath"
        Me.BtnChartImageFileName.Caption = "File Name"
        Me.BtnChartImageFileName.Id = 108
        Me.BtnChartImageFileName.Name = "BtnChartImageFileName"
        Me.BarSubItem6.Caption = "Gauge"
        Me.BarSubItem6.Id = 5
        Me.BarSubItem6.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.GaugePDFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeMHTMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeTextMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.GaugeImageMenu)})
        Me.BarSubItem6.Name = "BarSubItem6"
        Me.GaugePDFMenu.Caption = "PDF"
        Me.GaugePDFMenu.Id = 47
        Me.GaugePDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugePDFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugePDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugePDFFileName)})
        Me.GaugePDFMenu.Name = "GaugePDFMenu"
        Me.BtnGaugePDFFullName.Caption = "Full Name"
        Me.BtnGaugePDFFullName.Id = 172
        Me.BtnGaugePDFFullName.Name = "BtnGaugePDFFullName"
        Me.BtnGaugePDFFilePath.Caption = "File Path"
        Me.BtnGaugePDFFilePath.Id = 173
        Me.BtnGaugePDFFilePath.Name = "BtnGaugePDFFilePath"
        Me.BtnGaugePDFFileName.Caption = "File Name"
        Me.BtnGaugePDFFileName.Id = 174
        Me.BtnGaugePDFFileName.Name = "BtnGaugePDFFileName"
        Me.GaugeXLSXMenu.Caption = "XLSX"
        Me.GaugeXLSXMenu.Id = 48
        Me.GaugeXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSXFileName)})
        Me.GaugeXLSXMenu.Name = "GaugeXLSXMenu"
        Me.BtnGaugeXLSXFullName.Caption = "Full Name"
        Me.BtnGaugeXLSXFullName.Id = 184
        Me.BtnGaugeXLSXFullName.Name = "BtnGaugeXLSXFullName"
        Me.BtnGaugeXLSXFilePath.Caption = "File Path"
        Me.BtnGaugeXLSXFilePath.Id = 185
        Me.BtnGaugeXLSXFilePath.Name = "BtnGaugeXLSXFilePath"
        Me.BtnGaugeXLSXFileName.Caption = "File Name"
        Me.BtnGaugeXLSXFileName.Id = 186
        Me.BtnGaugeXLSXFileName.Name = "BtnGaugeXLSXFileName"
        Me.GaugeXLSMenu.Caption = "XLS"
        Me.GaugeXLSMenu.Id = 49
        Me.GaugeXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeXLSFileName)})
        Me.GaugeXLSMenu.Name = "GaugeXLSMenu"
        Me.BtnGaugeXLSFullName.Caption = "Full Name"
        Me.BtnGaugeXLSFullName.Id = 181
        Me.BtnGaugeXLSFullName.Name = "BtnGaugeXLSFullName"
        Me.BtnGaugeXLSFilePath.Caption = "File Path"
        Me.BtnGaugeXLSFilePath.Id = 182
        Me.BtnGaugeXLSFilePath.Name = "BtnGaugeXLSFilePath"
        Me.BtnGaugeXLSFileName.Caption = "File Name"
        Me.BtnGaugeXLSFileName.Id = 183
        Me.BtnGaugeXLSFileName.Name = "BtnGaugeXLSFileName"
        Me.GaugeHTMLMenu.Caption = "HTML"
        Me.GaugeHTMLMenu.Id = 50
        Me.GaugeHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeHTMLFileName)})
        Me.GaugeHTMLMenu.Name = "GaugeHTMLMenu"
        Me.BtnGaugeHTMLFullName.Caption = "Full Name"
        Me.BtnGaugeHTMLFullName.Id = 163
        Me.BtnGaugeHTMLFullName.Name = "BtnGaugeHTMLFullName"
        Me.BtnGaugeHTMLFilePath.Caption = "File Path"
        Me.BtnGaugeHTMLFilePath.Id = 164
        Me.BtnGaugeHTMLFilePath.Name = "BtnGaugeHTMLFilePath"
        Me.BtnGaugeHTMLFileName.Caption = "File Name"
        Me.BtnGaugeHTMLFileName.Id = 165
        Me.BtnGaugeHTMLFileName.Name = "BtnGaugeHTMLFileName"
        Me.GaugeMHTMenu.Caption = "MHT"
        Me.GaugeMHTMenu.Id = 51
        Me.GaugeMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeMHTFileName)})
        Me.GaugeMHTMenu.Name = "GaugeMHTMenu"
        Me.BtnGaugeMHTFullName.Caption = "Full Name"
        Me.BtnGaugeMHTFullName.Id = 169
        Me.BtnGaugeMHTFullName.Name = "BtnGaugeMHTFullName"
        Me.BtnGaugeMHTFilePath.Caption = "File Path"
        Me.BtnGaugeMHTFilePath.Id = 170
        Me.BtnGaugeMHTFilePath.Name = "BtnGaugeMHTFilePath"
        Me.BtnGaugeMHTFileName.Caption = "File Name"
        Me.BtnGaugeMHTFileName.Id = 171
        Me.BtnGaugeMHTFileName.Name = "BtnGaugeMHTFileName"
        Me.GaugeRTFMenu.Caption = "RTF"
        Me.GaugeRTFMenu.Id = 52
        Me.GaugeRTFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeRTFFileName)})
        Me.GaugeRTFMenu.Name = "GaugeRTFMenu"
        Me.BtnGaugeRTFFullName.Caption = "Full Name"
        Me.BtnGaugeRTFFullName.Id = 175
        Me.BtnGaugeRTFFullName.Name = "BtnGaugeRTFFullName"
        Me.BtnGaugeRTFFilePath.Caption = "File Path"
        Me.BtnGaugeRTFFilePath.Id = 176
        Me.BtnGaugeRTFFilePath.Name = "BtnGaugeRTFFilePath"
        Me.BtnGaugeRTFFileName.Caption = "File Name"
        Me.BtnGaugeRTFFileName.Id = 177
        Me.BtnGaugeRTFFileName.Name = "BtnGaugeRTFFileName"
        Me.GaugeDOCXMenu.Caption = "DOCX"
        Me.GaugeDOCXMenu.Id = 53
        Me.GaugeDOCXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeDOCXFileName)})
        Me.GaugeDOCXMenu.Name = "GaugeDOCXMenu"
        Me.BtnGaugeDOCXFullName.Caption = "Full Name"
        Me.BtnGaugeDOCXFullName.Id = 160
        Me.BtnGaugeDOCXFullName.Name = "BtnGaugeDOCXFullName"
        Me.BtnGaugeDOCXFilePath.Caption = "File Path"
        Me.BtnGaugeDOCXFilePath.Id = 161
        Me.BtnGaugeDOCXFilePath.Name = "BtnGaugeDOCXFilePath"
        Me.BtnGaugeDOCXFileName.Caption = "File Name"
        Me.BtnGaugeDOCXFileName.Id = 162
        Me.BtnGaugeDOCXFileName.Name = "BtnGaugeDOCXFileName"
        Me.GaugeCSVMenu.Caption = "CSV"
        Me.GaugeCSVMenu.Id = 54
        Me.GaugeCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeCSVFileName)})
        Me.GaugeCSVMenu.Name = "GaugeCSVMenu"
        Me.BtnGaugeCSVFullName.Caption = "Full Name"
        Me.BtnGaugeCSVFullName.Id = 157
        Me.BtnGaugeCSVFullName.Name = "BtnGaugeCSVFullName"
        Me.BtnGaugeCSVFilePath.Caption = "File Path"
        Me.BtnGaugeCSVFilePath.Id = 158
        Me.BtnGaugeCSVFilePath.Name = "BtnGaugeCSVFilePath"
        Me.BtnGaugeCSVFileName.Caption = "File Name"
        Me.BtnGaugeCSVFileName.Id = 159
        Me.BtnGaugeCSVFileName.Name = "BtnGaugeCSVFileName"
        Me.GaugeTextMenu.Caption = "Text"
        Me.GaugeTextMenu.Id = 55
        Me.GaugeTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeTextFileName)})
        Me.GaugeTextMenu.Name = "GaugeTextMenu"
        Me.BtnGaugeTextFullName.Caption = "Full Name"
        Me.BtnGaugeTextFullName.Id = 178
        Me.BtnGaugeTextFullName.Name = "BtnGaugeTextFullName"
        Me.BtnGaugeTextFilePath.Caption = "File Path"
        Me.BtnGaugeTextFilePath.Id = 179
        Me.BtnGaugeTextFilePath.Name = "BtnGaugeTextFilePath"
        Me.BtnGaugeTextFileName.Caption = "File Name"
        Me.BtnGaugeTextFileName.Id = 180
        Me.BtnGaugeTextFileName.Name = "BtnGaugeTextFileName"
        Me.GaugeImageMenu.Caption = "Image"
        Me.GaugeImageMenu.Id = 56
        Me.GaugeImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnGaugeImageFileName)})
        Me.GaugeImageMenu.Name = "GaugeImageMenu"
        Me.BtnGaugeImageFullName.Caption = "Full Name"
        Me.BtnGaugeImageFullName.Id = 166
        Me.BtnGaugeImageFullName.Name = "BtnGaugeImageFullName"
        Me.BtnGaugeImageFilePath.Caption = "File Path"
        Me.BtnGaugeImageFilePath.Id = 167
        Me.BtnGaugeImageFilePath.Name = "BtnGaugeImageFilePath"
        Me.BtnGaugeImageFileName.Caption = "File Name"
        Me.BtnGaugeImageFileName.Id = 168
        Me.BtnGaugeImageFileName.Name = "BtnGaugeImageFileName"
        Me.BarSubItem5.Caption = "Finished Report"
        Me.BarSubItem5.Id = 4
        Me.BarSubItem5.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.FRPDFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRXLSXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRXLSMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRHTMLMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRMHTMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRRTFMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRDOCXMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRCSVMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRTextMenu), New DevExpress.XtraBars.LinkPersistInfo(Me.FRImageMenu)})
        Me.BarSubItem5.Name = "BarSubItem5"
        Me.FRPDFMenu.Caption = "PDF"
        Me.FRPDFMenu.Id = 57
        Me.FRPDFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRPDFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRPDFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRPDFFileName)})
        Me.FRPDFMenu.Name = "FRPDFMenu"
        Me.BtnFRPDFFullName.Caption = "Full Name"
        Me.BtnFRPDFFullName.Id = 142
        Me.BtnFRPDFFullName.Name = "BtnFRPDFFullName"
        Me.BtnFRPDFFilePath.Caption = "File Path"
        Me.BtnFRPDFFilePath.Id = 143
        Me.BtnFRPDFFilePath.Name = "BtnFRPDFFilePath"
        Me.BtnFRPDFFileName.Caption = "File Name"
        Me.BtnFRPDFFileName.Id = 144
        Me.BtnFRPDFFileName.Name = "BtnFRPDFFileName"
        Me.FRXLSXMenu.Caption = "XLSX"
        Me.FRXLSXMenu.Id = 58
        Me.FRXLSXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSXFullPath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSXFileName)})
        Me.FRXLSXMenu.Name = "FRXLSXMenu"
        Me.BtnFRXLSXFullPath.Caption = "Full Name"
        Me.BtnFRXLSXFullPath.Id = 154
        Me.BtnFRXLSXFullPath.Name = "BtnFRXLSXFullPath"
        Me.BtnFRXLSXFilePath.Caption = "File Path"
        Me.BtnFRXLSXFilePath.Id = 155
        Me.BtnFRXLSXFilePath.Name = "BtnFRXLSXFilePath"
        Me.BtnFRXLSXFileName.Caption = "File Name"
        Me.BtnFRXLSXFileName.Id = 156
        Me.BtnFRXLSXFileName.Name = "BtnFRXLSXFileName"
        Me.FRXLSMenu.Caption = "XLS"
        Me.FRXLSMenu.Id = 59
        Me.FRXLSMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRXLSFileName)})
        Me.FRXLSMenu.Name = "FRXLSMenu"
        Me.BtnFRXLSFullName.Caption = "Full Name"
        Me.BtnFRXLSFullName.Id = 151
        Me.BtnFRXLSFullName.Name = "BtnFRXLSFullName"
        Me.BtnFRXLSFilePath.Caption = "File Path"
        Me.BtnFRXLSFilePath.Id = 152
        Me.BtnFRXLSFilePath.Name = "BtnFRXLSFilePath"
        Me.BtnFRXLSFileName.Caption = "File Name"
        Me.BtnFRXLSFileName.Id = 153
        Me.BtnFRXLSFileName.Name = "BtnFRXLSFileName"
        Me.FRHTMLMenu.Caption = "HTML"
        Me.FRHTMLMenu.Id = 60
        Me.FRHTMLMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRHTMLFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRHTMLFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRHTMLFileName)})
        Me.FRHTMLMenu.Name = "FRHTMLMenu"
        Me.BtnFRHTMLFullName.Caption = "Full Name"
        Me.BtnFRHTMLFullName.Id = 133
        Me.BtnFRHTMLFullName.Name = "BtnFRHTMLFullName"
        Me.BtnFRHTMLFilePath.Caption = "File Path"
        Me.BtnFRHTMLFilePath.Id = 134
        Me.BtnFRHTMLFilePath.Name = "BtnFRHTMLFilePath"
        Me.BtnFRHTMLFileName.Caption = "File Name"
        Me.BtnFRHTMLFileName.Id = 135
        Me.BtnFRHTMLFileName.Name = "BtnFRHTMLFileName"
        Me.FRMHTMenu.Caption = "MHT"
        Me.FRMHTMenu.Id = 61
        Me.FRMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRMHTFileName)})
        Me.FRMHTMenu.Name = "FRMHTMenu"
        Me.BtnFRMHTFullName.Caption = "Full Name"
        Me.BtnFRMHTFullName.Id = 139
        Me.BtnFRMHTFullName.Name = "BtnFRMHTFullName"
        Me.BtnFRMHTFilePath.Caption = "File Path"
        Me.BtnFRMHTFilePath.Id = 140
        Me.BtnFRMHTFilePath.Name = "BtnFRMHTFilePath"
        Me.BtnFRMHTFileName.Caption = "File Name"
        Me.BtnFRMHTFileName.Id = 141
        Me.BtnFRMHTFileName.Name = "BtnFRMHTFileName"
        Me.FRRTFMenu.Caption = "RTF"
        Me.FRRTFMenu.Id = 62
        Me.FRRTFMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRRTFFileName)})
        Me.FRRTFMenu.Name = "FRRTFMenu"
        Me.BtnFRRTFFullName.Caption = "Full Name"
        Me.BtnFRRTFFullName.Id = 145
        Me.BtnFRRTFFullName.Name = "BtnFRRTFFullName"
        Me.BtnFRRTFFilePath.Caption = "File Path"
        Me.BtnFRRTFFilePath.Id = 146
        Me.BtnFRRTFFilePath.Name = "BtnFRRTFFilePath"
        Me.BtnFRRTFFileName.Caption = "File Name"
        Me.BtnFRRTFFileName.Id = 147
        Me.BtnFRRTFFileName.Name = "BtnFRRTFFileName"
        Me.FRDOCXMenu.Caption = "DOCX"
        Me.FRDOCXMenu.Id = 63
        Me.FRDOCXMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRDOCXFileName)})
        Me.FRDOCXMenu.Name = "FRDOCXMenu"
        Me.BtnFRDOCXFullName.Caption = "Full Name"
        Me.BtnFRDOCXFullName.Id = 130
        Me.BtnFRDOCXFullName.Name = "BtnFRDOCXFullName"
        Me.BtnFRDOCXFilePath.Caption = "File Path"
        Me.BtnFRDOCXFilePath.Id = 131
        Me.BtnFRDOCXFilePath.Name = "BtnFRDOCXFilePath"
        Me.BtnFRDOCXFileName.Caption = "File Name"
        Me.BtnFRDOCXFileName.Id = 132
        Me.BtnFRDOCXFileName.Name = "BtnFRDOCXFileName"
        Me.FRCSVMenu.Caption = "CSV"
        Me.FRCSVMenu.Id = 64
        Me.FRCSVMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRCSVFileName)})
        Me.FRCSVMenu.Name = "FRCSVMenu"
        Me.BtnFRCSVFullName.Caption = "Full Name"
        Me.BtnFRCSVFullName.Id = 127
        Me.BtnFRCSVFullName.Name = "BtnFRCSVFullName"
        Me.BtnFRCSVFilePath.Caption = "File Path"
        Me.BtnFRCSVFilePath.Id = 128
        Me.BtnFRCSVFilePath.Name = "BtnFRCSVFilePath"
        Me.BtnFRCSVFileName.Caption = "File Name"
        Me.BtnFRCSVFileName.Id = 129
        Me.BtnFRCSVFileName.Name = "BtnFRCSVFileName"
        Me.FRTextMenu.Caption = "Text"
        Me.FRTextMenu.Id = 65
        Me.FRTextMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRTextFileName)})
        Me.FRTextMenu.Name = "FRTextMenu"
        Me.BtnFRTextFullName.Caption = "Full Name"
        Me.BtnFRTextFullName.Id = 148
        Me.BtnFRTextFullName.Name = "BtnFRTextFullName"
        Me.BtnFRTextFilePath.Caption = "File Path"
        Me.BtnFRTextFilePath.Id = 149
        Me.BtnFRTextFilePath.Name = "BtnFRTextFilePath"
        Me.BtnFRTextFileName.Caption = "File Name"
        Me.BtnFRTextFileName.Id = 150
        Me.BtnFRTextFileName.Name = "BtnFRTextFileName"
        Me.FRImageMenu.Caption = "Image"
        Me.FRImageMenu.Id = 66
        Me.FRImageMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRImageFileName)})
        Me.FRImageMenu.Name = "FRImageMenu"
        Me.BtnFRImageFullName.Caption = "Full Name"
        Me.BtnFRImageFullName.Id = 136
        Me.BtnFRImageFullName.Name = "BtnFRImageFullName"
        Me.BtnFRImageFilePath.Caption = "File Path"
        Me.BtnFRImageFilePath.Id = 137
        Me.BtnFRImageFilePath.Name = "BtnFRImageFilePath"
        Me.BtnFRImageFileName.Caption = "File Name"
        Me.BtnFRImageFileName.Id = 138
        Me.BtnFRImageFileName.Name = "BtnFRImageFileName"
        Me.BarSubItem7.Caption = "Combined Export"
        Me.BarSubItem7.Id = 247
        Me.BarSubItem7.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnCombinedExportFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnCombinedExportFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnCombinedExportFileName)})
        Me.BarSubItem7.Name = "BarSubItem7"
        Me.BtnCombinedExportFullName.Caption = "Full Name"
        Me.BtnCombinedExportFullName.Id = 248
        Me.BtnCombinedExportFullName.Name = "BtnCombinedExportFullName"
        Me.BtnCombinedExportFilePath.Caption = "File Path"
        Me.BtnCombinedExportFilePath.Id = 249
        Me.BtnCombinedExportFilePath.Name = "BtnCombinedExportFilePath"
        Me.BtnCombinedExportFileName.Caption = "File Name"
        Me.BtnCombinedExportFileName.Id = 250
        Me.BtnCombinedExportFileName.Name = "BtnCombinedExportFileName"
        Me.BarManager1.DockControls.Add(Me.barDockControlTop)
        Me.BarManager1.DockControls.Add(Me.barDockControlBottom)
        Me.BarManager1.DockControls.Add(Me.barDockControlLeft)
        Me.BarManager1.DockControls.Add(Me.barDockControlRight)
        Me.BarManager1.Form = Me
        Me.BarManager1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.BarSubItem1, Me.BarSubItem2, Me.BarSubItem3, Me.BarSubItem4, Me.BarSubItem5, Me.BarSubItem6, Me.DetailsPDFMenu, Me.DetailsXLSXMenu, Me.DetailsXLSMenu, Me.BtnDetailsHTMLMenu, Me.DetailsRTFMenu, Me.DetailsMHTMenu, Me.DetailsDOCXMenu, Me.DetailsCSVMenu, Me.DetailsTextMenu, Me.DetailsImageMenu, Me.SummaryPDFMenu, Me.SummaryXLSXMenu, Me.SummaryXLSMenu, Me.SummaryHTMLMenu, Me.SummaryMHTMenu, Me.SummaryRTFMenu, Me.BarStaticItem1, Me.SummaryDOCXMenu, Me.SummaryCSVMenu, Me.SummaryTextMenu, Me.SummaryImageMenu, Me.PivotPDFMenu, Me.PivotXLSXMenu, Me.PivotXLSMenu, Me.PivotHTMLMenu, Me.PivotMHTMenu, Me.PivotRTFMenu, Me.PivotDOCXMenu, Me.PivotCSVMenu, Me.PivotTextMenu, Me.PivotImageMenu, Me.ChartPDFMenu, Me.ChartXLSXMenu, Me.ChartXLSMenu, Me.ChartHTMLMenu, Me.ChartMHTMenu, Me.ChartRTFMenu, Me.ChartDOCXMenu, Me.ChartCSVMenu, Me.ChartTextMenu, Me.ChartImageMenu, Me.GaugePDFMenu, Me.GaugeXLSXMenu, Me.GaugeXLSMenu, Me.GaugeHTMLMenu, Me.GaugeMHTMenu, Me.GaugeRTFMenu, Me.GaugeDOCXMenu, Me.GaugeCSVMenu, Me.GaugeTextMenu, Me.GaugeImageMenu, Me.FRPDFMenu, Me.FRXLSXMenu, Me.FRXLSMenu, Me.FRHTMLMenu, Me.FRMHTMenu, Me.FRRTFMenu, Me.FRDOCXMenu, Me.FRCSVMenu, Me.FRTextMenu, Me.FRImageMenu, Me.BtnDetailsPDFFullPath, Me.BtnDetailsPDFFilePath, Me.BtnDetailsPDFFileName, Me.BtnDetailsXLSXFullName, Me.BtnDetailsXLSXFilePath, Me.BtnDetailsXLSXFileName, Me.BtnDetailsXLSFullName, Me.BtnDetailsXLSFilePath, Me.BtnDetailsXLSFileName, Me.BtnDetailsHTMLFullName, Me.BtnDetailsHTMLFilePath, Me.BtnDetailsHTMLFileName, Me.BtnDetailsMHTFullName, Me.BtnDetailsMHTFilePath, Me.BtnDetailsMHTFileName, Me.BtnDetailsRTFFullName, Me.BtnDetailsRTFFilePath, Me.BtnDetailsRTFLFileName, Me.BtnDetailsDOCXFullName, Me.BtnDetailsDOCXFilePath, Me.BtnDetailsDOCXFileName, Me.BtnDetailsCSVFullName, Me.BtnDetailsCSVFilePath, Me.BtnDetailsCSVFileName, Me.BtnDetailsTextFullName, Me.BtnDetailsTextFilePath, Me.BtnDetailsTextFileName, Me.BtnDetailsImageFullName, Me.BtnDetailsImageFilePath, Me.BtnDetailsImageFileName, Me.BtnChartCSVFullName, Me.BtnChartCSVFilePath, Me.BtnChartCSVFileName, Me.BtnChartDOCXFullName, Me.BtnChartDOCXFilePath, Me.BtnChartDOCXFileName, Me.BtnChartHTMLFullName, Me.BtnChartHTMLFilePath, Me.BtnChartHTMLFileName, Me.BtnChartImageFullName, Me.BtnChartImageFilePath, Me.BtnChartImageFileName, Me.BtnChartMHTFullName, Me.BtnChartMHTFilePath, Me.BtnChartMHTFileName, Me.BtnChartPDFFullName, Me.BtnChartPDFFilePath, Me.BtnChartPDFFileName, Me.BtnChartRTFFullName, Me.BtnChartRTFFilePath, Me.BtnChartRTFFileName, Me.BtnChartTextFullName, Me.BtnChartTextFilePath, Me.BtnChartTextFileName, Me.BtnChartXLSFullName, Me.BtnChartXLSFilePath, Me.BtnChartXLSFileName, Me.BtnChartXLSXFullName, Me.BtnChartXLSXFilePath, Me.BtnChartXLSXFileName, Me.BtnFRCSVFullName, Me.BtnFRCSVFilePath, Me.BtnFRCSVFileName, Me.BtnFRDOCXFullName, Me.BtnFRDOCXFilePath, Me.BtnFRDOCXFileName, Me.BtnFRHTMLFullName, Me.BtnFRHTMLFilePath, Me.BtnFRHTMLFileName, Me.BtnFRImageFullName, Me.BtnFRImageFilePath, Me.BtnFRImageFileName, Me.BtnFRMHTFullName, Me.BtnFRMHTFilePath, Me.BtnFRMHTFileName, Me.BtnFRPDFFullName, Me.BtnFRPDFFilePath, Me.BtnFRPDFFileName, Me.BtnFRRTFFullName, Me.BtnFRRTFFilePath, Me.BtnFRRTFFileName, Me.BtnFRTextFullName, Me.BtnFRTextFilePath, Me.BtnFRTextFileName, Me.BtnFRXLSFullName, Me.BtnFRXLSFilePath, Me.BtnFRXLSFileName, Me.BtnFRXLSXFullPath, Me.BtnFRXLSXFilePath, Me.BtnFRXLSXFileName, Me.BtnGaugeCSVFullName, Me.BtnGaugeCSVFilePath, Me.BtnGaugeCSVFileName, Me.BtnGaugeDOCXFullName, Me.BtnGaugeDOCXFilePath, Me.BtnGaugeDOCXFileName, Me.BtnGaugeHTMLFullName, Me.BtnGaugeHTMLFilePath, Me.BtnGaugeHTMLFileName, Me.BtnGaugeImageFullName, Me.BtnGaugeImageFilePath, Me.BtnGaugeImageFileName, Me.BtnGaugeMHTFullName, Me.BtnGaugeMHTFilePath, Me.BtnGaugeMHTFileName, Me.BtnGaugePDFFullName, Me.BtnGaugePDFFilePath, Me.BtnGaugePDFFileName, Me.BtnGaugeRTFFullName, Me.BtnGaugeRTFFilePath, Me.BtnGaugeRTFFileName, Me.BtnGaugeTextFullName, Me.BtnGaugeTextFilePath, Me.BtnGaugeTextFileName, Me.BtnGaugeXLSFullName, Me.BtnGaugeXLSFilePath, Me.BtnGaugeXLSFileName, Me.BtnGaugeXLSXFullName, Me.BtnGaugeXLSXFilePath, Me.BtnGaugeXLSXFileName, Me.BtnPivotCSVFullName, Me.BtnPivotCSVFilePath, Me.BtnPivotCSVFileName, Me.BtnPivotDOCXFullName, Me.BtnPivotDOCXFilePath, Me.BtnPivotDOCXFileName, Me.BtnPivotHTMLFullName, Me.BtnPivotHTMLFilePath, Me.BtnPivotHTMLFileName, Me.BtnPivotImageFullName, Me.BtnPivotImageFilePath, Me.BtnPivotImageFileName, Me.BtnPivotMHTFullName, Me.BtnPivotMHTFilePath, Me.BtnPivotMHTFileName, Me.BtnPivotPDFFullName, Me.BtnPivotPDFFilePath, Me.BtnPivotPDFFileName, Me.BtnPivotRTFFullName, Me.BtnPivotRTFFilePath, Me.BtnPivotRTFFileName, Me.BtnPivotTextFullName, Me.BtnPivotTextFilePath, Me.BtnPivotTextFileName, Me.BtnPivotXLSFullName, Me.BtnPivotXLSFilePath, Me.BtnPivotXLSFileName, Me.BtnPivotXLSXFullName, Me.BtnPivotXLSXFilePath, Me.BtnPivotXLSXFileName, Me.BtnSummaryCSVFullName, Me.BtnSummaryCSVFilePath, Me.BtnSummaryCSVFileName, Me.BtnSummaryDOCXFullName, Me.BtnSummaryDOCXFilePath, Me.BtnSummaryDOCXFileName, Me.BtnSummaryHTMLFullName, Me.BtnSummaryHTMLFilePath, Me.BtnSummaryHTMLFileName, Me.BtnSummaryImageFullName, Me.BtnSummaryImageFilePath, Me.BtnSummaryImageFileName, Me.BtnSummaryMHTFullName, Me.BtnSummaryMHTFilePath, Me.BtnSummaryMHTFileName, Me.BtnSummaryPDFFullName, Me.BtnSummaryPDFFilePath, Me.BtnSummaryPDFFileName, Me.BtnSummaryRTFFullName, Me.BtnSummaryRTFFilePath, Me.BtnSummaryRTFFileName, Me.BtnSummaryTextFullName, Me.BtnSummaryTextFilePath, Me.BtnSummaryTextFileName, Me.BtnSummaryXLSFullName, Me.BtnSummaryXLSFilePath, Me.BtnSummaryXLSFileName, Me.BtnSummaryXLSXFullName, Me.BtnSummaryXLSXFilePath, Me.BtnSummaryXLSXFileName, Me.BarSubItem7, Me.BtnCombinedExportFullName, Me.BtnCombinedExportFilePath, Me.BtnCombinedExportFileName})
        Me.BarManager1.MaxItemId = 251
        Me.barDockControlTop.CausesValidation = False
        Me.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.barDockControlTop.Location = New System.Drawing.Point(0, 0)
        Me.barDockControlTop.Manager = Me.BarManager1
        Me.barDockControlTop.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.barDockControlTop.Size = New System.Drawing.Size(886, 0)
        Me.barDockControlBottom.CausesValidation = False
        Me.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.barDockControlBottom.Location = New System.Drawing.Point(0, 540)
        Me.barDockControlBottom.Manager = Me.BarManager1
        Me.barDockControlBottom.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.barDockControlBottom.Size = New System.Drawing.Size(886, 0)
        Me.barDockControlLeft.CausesValidation = False
        Me.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.barDockControlLeft.Location = New System.Drawing.Point(0, 0)
        Me.barDockControlLeft.Manager = Me.BarManager1
        Me.barDockControlLeft.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.barDockControlLeft.Size = New System.Drawing.Size(0, 540)
        Me.barDockControlRight.CausesValidation = False
        Me.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.barDockControlRight.Location = New System.Drawing.Point(886, 0)
        Me.barDockControlRight.Manager = Me.BarManager1
        Me.barDockControlRight.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.barDockControlRight.Size = New System.Drawing.Size(0, 540)
        Me.DetailsMHTMenu.Caption = "MHT"
        Me.DetailsMHTMenu.Id = 11
        Me.DetailsMHTMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsMHTFileName)})
        Me.DetailsMHTMenu.Name = "DetailsMHTMenu"
        Me.BtnDetailsMHTFullName.Caption = "Full Name"
        Me.BtnDetailsMHTFullName.Id = 79
        Me.BtnDetailsMHTFullName.Name = "BtnDetailsMHTFullName"
        Me.BtnDetailsMHTFilePath.Caption = "File Path"
        Me.BtnDetailsMHTFilePath.Id = 80
        Me.BtnDetailsMHTFilePath.Name = "BtnDetailsMHTFilePath"
        Me.BtnDetailsMHTFileName.Caption = "File Name"
        Me.BtnDetailsMHTFileName.Id = 81
        Me.BtnDetailsMHTFileName.Name = "BtnDetailsMHTFileName"
        Me.BarStaticItem1.Caption = "BarStaticItem1"
        Me.BarStaticItem1.Id = 22
        Me.BarStaticItem1.Name = "BarStaticItem1"
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(886, 540)
        Me.Controls.Add(Me.WizardControl1)
        Me.Controls.Add(Me.barDockControlLeft)
        Me.Controls.Add(Me.barDockControlRight)
        Me.Controls.Add(Me.barDockControlBottom)
        Me.Controls.Add(Me.barDockControlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SchedulerWizardbulk"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SchedulerWizard"
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControl1.ResumeLayout(False)
        Me.WelcomePage.ResumeLayout(False)
        Me.WelcomePage.PerformLayout()
        CType(Me.ChkCombinedExport.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkInsights.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportGauge.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportFinishedReport.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportPivot.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportSummary.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportChart.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportDetails.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbConnection.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkNoDataNoExport.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkSeparateSession.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtJobName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PageEmailAndAlerts.ResumeLayout(False)
        Me.PageEmailAndAlerts.PerformLayout()
        CType(Me.TxtBody.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbSuccessAlertProfile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkSuccessAlert.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbFailureAlertProfile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkFailureAlert.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbEmailDeliveryProfile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkEnableEmailDelivery.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtMailTo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCC.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtSubject.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CompletionWizardPage1.ResumeLayout(False)
        CType(Me.TxtPowerShellText.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkEnablePowerShellPostProcess.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCommandText.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkEnableCommandPostProcessing.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageDetails.ResumeLayout(False)
        Me.WizardPageDetails.PerformLayout()
        CType(Me.TxtDetailsDateFormat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkDetailsAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkDetailsAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TabControlDetails, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlDetails.ResumeLayout(False)
        Me.TabPageDetailsPDF.ResumeLayout(False)
        CType(Me.PropertyGridDetailsPDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsXLSX.ResumeLayout(False)
        CType(Me.PropertyGridDetailsXLSX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsXLS.ResumeLayout(False)
        CType(Me.PropertyGridDetailsXLS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsHTML.ResumeLayout(False)
        CType(Me.PropertyGridDetailsHTML, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsMHT.ResumeLayout(False)
        CType(Me.PropertyGridDetailsMHT, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsRTF.ResumeLayout(False)
        CType(Me.PropertyGridDetailsRTF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsDOCX.ResumeLayout(False)
        CType(Me.PropertyGridDetailsDOCX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsCSV.ResumeLayout(False)
    End Sub

End Class
