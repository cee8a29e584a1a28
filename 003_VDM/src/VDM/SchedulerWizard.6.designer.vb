Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.UserDesigner.ParametersEditor
Imports DevExpress.XtraReports.UserDesigner.ExpressionEditor
Namespace VDM
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnFRRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFilePath As DevExpress.XtraBars.BarButtonItem

End Class
End Namespace
