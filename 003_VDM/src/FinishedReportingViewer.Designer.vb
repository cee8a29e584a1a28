' The viewer's controls: each one that FinishedReportingViewer's files declare and use is created here, given
' the name and caption its code gives, and placed as the code shows it: the print preview ribbon, the
' document viewer that shows the report, and the Analyze button that opens Bridgit on it.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FinishedReportingViewer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.DocumentViewer1 = New DevExpress.XtraPrinting.Preview.DocumentViewer()
        Me.BtnAnalyze = New DevExpress.XtraBars.BarButtonItem()
        Me.PrintPreviewRibbonPageGroup2 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup3 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup4 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup5 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup6 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup7 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup8 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Dim PrintPreviewRibbonPage1 As New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPage()
        Dim RibbonPageGroupBridgit As New DevExpress.XtraBars.Ribbon.RibbonPageGroup()

        Me.RibbonControl1.BeginInit()
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        PrintPreviewRibbonPage1.Text = "Print Preview"
        Me.RibbonControl1.Pages.Add(PrintPreviewRibbonPage1)
        Dim kinds = {DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Print, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.PageSetup,
                     DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Navigation, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Zoom,
                     DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Background, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Export,
                     DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Close}
        Dim groups = {Me.PrintPreviewRibbonPageGroup2, Me.PrintPreviewRibbonPageGroup3, Me.PrintPreviewRibbonPageGroup4, Me.PrintPreviewRibbonPageGroup5,
                      Me.PrintPreviewRibbonPageGroup6, Me.PrintPreviewRibbonPageGroup7, Me.PrintPreviewRibbonPageGroup8}
        For i = 0 To groups.Length - 1
            groups(i).Name = "PrintPreviewRibbonPageGroup" & (i + 2)
            groups(i).Kind = kinds(i)
            groups(i).Text = kinds(i).ToString()
            PrintPreviewRibbonPage1.Groups.Add(groups(i))
        Next
        RibbonPageGroupBridgit.Name = "RibbonPageGroupBridgit"
        RibbonPageGroupBridgit.Text = "Bridgit"
        PrintPreviewRibbonPage1.Groups.Add(RibbonPageGroupBridgit)
        Me.BtnAnalyze.Name = "BtnAnalyze"
        Me.BtnAnalyze.Caption = "Analyze"
        Me.RibbonControl1.Items.Add(Me.BtnAnalyze)
        RibbonPageGroupBridgit.ItemLinks.Add(Me.BtnAnalyze)
        Me.RibbonControl1.EndInit()

        Me.DocumentViewer1.Name = "DocumentViewer1"
        Me.DocumentViewer1.Dock = DockStyle.Fill
        Me.Controls.Add(Me.DocumentViewer1)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Ribbon = Me.RibbonControl1
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Name = "FinishedReportingViewer"
        Me.Text = "Finished Report Viewer"
        Me.ClientSize = New Size(1100, 750)
    End Sub

End Class
