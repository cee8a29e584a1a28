Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnGaugeXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotDOCXFileName As DevExpress.XtraBars.BarButtonItem
End Class
