Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents chkChart2DateTime As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkShowAvg2 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chk3D2 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkSmartLabels2 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkChart2BollingerBands As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkAnimate2 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkSortByY2 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents grpChart2Main As DevExpress.XtraEditors.GroupControl
    Friend WithEvents LabelControl28 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl29 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl30 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl31 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl32 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnRefreshChart2 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents cmbChartOption2_2 As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents cmbChartOption1_2 As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents cmbGraphValueType2 As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents cmbChartType2 As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents txtChartTitle2 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents chtVDM1 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents NavPageAddOns As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents grpExportOptions As DevExpress.XtraEditors.GroupControl
    Friend WithEvents txtExportImage As DevExpress.XtraEditors.TextEdit
    Friend WithEvents chkAlternateRowColor As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents txtExportTitle As DevExpress.XtraEditors.TextEdit
    Friend WithEvents btnImageLookup As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents txtExportSubTitle1 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl46 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtExportSubTitle2 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl45 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtExportTitleLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl44 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtExportFirstRow As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl43 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtExportImageXAxis As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl42 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtExportImageYAxis As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl41 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtExportImageHeight As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl40 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtExportImageWidth As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl39 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl33 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl38 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl34 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl37 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl35 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl36 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents NavPageFormulas As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents SplitContainerControl6 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents SplitContainerControl7 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents chkSummaryFormula As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl50 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents chkDetailFormula As DevExpress.XtraEditors.CheckButton
    Friend WithEvents cmbFormulaFunction As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LabelControl51 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtFormulaName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents GroupControl2 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents lblExample As DevExpress.XtraEditors.LabelControl
End Class
End Namespace
