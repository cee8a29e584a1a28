Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart8()
        Dim SuperToolTip1 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem1 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem1 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim XrDesignPanelListener1 As DevExpress.XtraReports.UserDesigner.XRDesignPanelListener = New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener()
        Dim XrDesignPanelListener2 As DevExpress.XtraReports.UserDesigner.XRDesignPanelListener = New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener()
        Dim XrDesignPanelListener3 As DevExpress.XtraReports.UserDesigner.XRDesignPanelListener = New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener()
        Dim XrDesignPanelListener4 As DevExpress.XtraReports.UserDesigner.XRDesignPanelListener = New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener()
        Dim XrDesignPanelListener5 As DevExpress.XtraReports.UserDesigner.XRDesignPanelListener = New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener()
        Dim XrDesignPanelListener6 As DevExpress.XtraReports.UserDesigner.XRDesignPanelListener = New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener()
        Dim XrDesignPanelListener7 As DevExpress.XtraReports.UserDesigner.XRDesignPanelListener = New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener()
        Dim XrDesignPanelListener8 As DevExpress.XtraReports.UserDesigner.XRDesignPanelListener = New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener()
        '
        'XrDesignRibbonPageGroup15
        '
        Me.XrDesignRibbonPageGroup15.ItemLinks.Add(Me.CommandBarItem72)
        Me.XrDesignRibbonPageGroup15.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Zoom
        Me.XrDesignRibbonPageGroup15.Name = "XrDesignRibbonPageGroup15"
        Me.XrDesignRibbonPageGroup15.Text = "Zoom"
        '
        'XrDesignRibbonPageGroup16
        '
        Me.XrDesignRibbonPageGroup16.AllowTextClipping = False
        Me.XrDesignRibbonPageGroup16.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.XrDesignRibbonPageGroup16.ItemLinks.Add(Me.BarDockPanelsListItem1)
        Me.XrDesignRibbonPageGroup16.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.View
        Me.XrDesignRibbonPageGroup16.Name = "XrDesignRibbonPageGroup16"
        Me.XrDesignRibbonPageGroup16.Text = "View"
        '
        'RibbonPage5
        '
        Me.RibbonPage5.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.XrDesignRibbonPageGroup17})
        Me.RibbonPage5.Name = "RibbonPage5"
        Me.RibbonPage5.Text = "Scripts"
        Me.RibbonPage5.Visible = False
        '
        'XrDesignRibbonPageGroup17
        '
        Me.XrDesignRibbonPageGroup17.AllowTextClipping = False
        Me.XrDesignRibbonPageGroup17.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.XrDesignRibbonPageGroup17.ItemLinks.Add(Me.CommandBarEditItem6)
        Me.XrDesignRibbonPageGroup17.ItemLinks.Add(Me.CommandBarEditItem7)
        Me.XrDesignRibbonPageGroup17.ItemLinks.Add(Me.CommandBarItem74)
        Me.XrDesignRibbonPageGroup17.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Edit
        Me.XrDesignRibbonPageGroup17.Name = "XrDesignRibbonPageGroup17"
        Me.XrDesignRibbonPageGroup17.Text = "Edit"
        '
        'RibbonPage15
        '
        Me.RibbonPage15.ContextSpecifier = Me.XrDesignRibbonController1
        Me.RibbonPage15.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.PrintPreviewRibbonPageGroup1, Me.PrintPreviewRibbonPageGroup2, Me.PrintPreviewRibbonPageGroup3, Me.PrintPreviewRibbonPageGroup4, Me.PrintPreviewRibbonPageGroup5, Me.PrintPreviewRibbonPageGroup6, Me.PrintPreviewRibbonPageGroup7, Me.PrintPreviewRibbonPageGroup8})
        Me.RibbonPage15.Name = "RibbonPage15"
        Me.RibbonPage15.Text = "Home"
        Me.RibbonPage15.Visible = False
        '
        'PrintPreviewRibbonPageGroup1
        '
        Me.PrintPreviewRibbonPageGroup1.AllowTextClipping = False
        Me.PrintPreviewRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PrintPreviewRibbonPageGroup1.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewRibbonPageGroup1.ItemLinks.Add(Me.PrintPreviewBarItem50)
        Me.PrintPreviewRibbonPageGroup1.ItemLinks.Add(Me.PrintPreviewBarItem51)
        Me.PrintPreviewRibbonPageGroup1.Kind = DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Document
        Me.PrintPreviewRibbonPageGroup1.Name = "PrintPreviewRibbonPageGroup1"
        Me.PrintPreviewRibbonPageGroup1.Text = "Document"
        '
        'PrintPreviewRibbonPageGroup2
        '
        Me.PrintPreviewRibbonPageGroup2.AllowTextClipping = False
        Me.PrintPreviewRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PrintPreviewRibbonPageGroup2.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewRibbonPageGroup2.ItemLinks.Add(Me.PrintPreviewBarItem7)
        Me.PrintPreviewRibbonPageGroup2.ItemLinks.Add(Me.PrintPreviewBarItem8)
        Me.PrintPreviewRibbonPageGroup2.ItemLinks.Add(Me.PrintPreviewBarItem3)
        Me.PrintPreviewRibbonPageGroup2.Kind = DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Print
        Me.PrintPreviewRibbonPageGroup2.Name = "PrintPreviewRibbonPageGroup2"
        Me.PrintPreviewRibbonPageGroup2.Text = "Print"
        '
        'PrintPreviewRibbonPageGroup3
        '
        Me.PrintPreviewRibbonPageGroup3.AllowTextClipping = False
        Me.PrintPreviewRibbonPageGroup3.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewRibbonPageGroup3.ItemLinks.Add(Me.PrintPreviewBarItem11)
        Me.PrintPreviewRibbonPageGroup3.ItemLinks.Add(Me.PrintPreviewBarItem30)
        Me.PrintPreviewRibbonPageGroup3.ItemLinks.Add(Me.PrintPreviewBarItem28)
        Me.PrintPreviewRibbonPageGroup3.ItemLinks.Add(Me.PrintPreviewBarItem29)
        Me.PrintPreviewRibbonPageGroup3.Kind = DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.PageSetup
        Me.PrintPreviewRibbonPageGroup3.Name = "PrintPreviewRibbonPageGroup3"
        SuperToolTip1.FixedTooltipWidth = True
        ToolTipTitleItem1.Text = "Page Setup"
        ToolTipItem1.LeftIndent = 6
        ToolTipItem1.Text = "Show the Page Setup dialog."
        SuperToolTip1.Items.Add(ToolTipTitleItem1)
        SuperToolTip1.Items.Add(ToolTipItem1)
        SuperToolTip1.MaxWidth = 210
        Me.PrintPreviewRibbonPageGroup3.SuperTip = SuperToolTip1
        Me.PrintPreviewRibbonPageGroup3.Text = "Page Setup"
        '
        'PrintPreviewRibbonPageGroup4
        '
        Me.PrintPreviewRibbonPageGroup4.AllowTextClipping = False
        Me.PrintPreviewRibbonPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PrintPreviewRibbonPageGroup4.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewRibbonPageGroup4.ItemLinks.Add(Me.PrintPreviewBarItem4)
        Me.PrintPreviewRibbonPageGroup4.ItemLinks.Add(Me.PrintPreviewBarItem5)
        Me.PrintPreviewRibbonPageGroup4.ItemLinks.Add(Me.PrintPreviewBarItem2)
        Me.PrintPreviewRibbonPageGroup4.ItemLinks.Add(Me.PrintPreviewBarItem1)
        Me.PrintPreviewRibbonPageGroup4.ItemLinks.Add(Me.PrintPreviewBarItem18, True)
        Me.PrintPreviewRibbonPageGroup4.ItemLinks.Add(Me.PrintPreviewBarItem19)
        Me.PrintPreviewRibbonPageGroup4.ItemLinks.Add(Me.PrintPreviewBarItem20)
        Me.PrintPreviewRibbonPageGroup4.ItemLinks.Add(Me.PrintPreviewBarItem21)
        Me.PrintPreviewRibbonPageGroup4.Kind = DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Navigation
        Me.PrintPreviewRibbonPageGroup4.Name = "PrintPreviewRibbonPageGroup4"
        Me.PrintPreviewRibbonPageGroup4.Text = "Navigation"
        '
        'PrintPreviewRibbonPageGroup5
        '
        Me.PrintPreviewRibbonPageGroup5.AllowTextClipping = False
        Me.PrintPreviewRibbonPageGroup5.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PrintPreviewRibbonPageGroup5.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewRibbonPageGroup5.ItemLinks.Add(Me.PrintPreviewBarItem12)
        Me.PrintPreviewRibbonPageGroup5.ItemLinks.Add(Me.PrintPreviewBarItem13)
        Me.PrintPreviewRibbonPageGroup5.ItemLinks.Add(Me.PrintPreviewBarItem14)
        Me.PrintPreviewRibbonPageGroup5.ItemLinks.Add(Me.PrintPreviewBarItem22)
        Me.PrintPreviewRibbonPageGroup5.ItemLinks.Add(Me.PrintPreviewBarItem15)
        Me.PrintPreviewRibbonPageGroup5.ItemLinks.Add(Me.PrintPreviewBarItem17)
        Me.PrintPreviewRibbonPageGroup5.ItemLinks.Add(Me.PrintPreviewBarItem16)
        Me.PrintPreviewRibbonPageGroup5.Kind = DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Zoom
        Me.PrintPreviewRibbonPageGroup5.Name = "PrintPreviewRibbonPageGroup5"
        Me.PrintPreviewRibbonPageGroup5.Text = "Zoom"
        '
        'PrintPreviewRibbonPageGroup6
        '
        Me.PrintPreviewRibbonPageGroup6.AllowTextClipping = False
        Me.PrintPreviewRibbonPageGroup6.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PrintPreviewRibbonPageGroup6.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewRibbonPageGroup6.ItemLinks.Add(Me.PrintPreviewBarItem23)
        Me.PrintPreviewRibbonPageGroup6.ItemLinks.Add(Me.PrintPreviewBarItem24)
        Me.PrintPreviewRibbonPageGroup6.Kind = DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Background
        Me.PrintPreviewRibbonPageGroup6.Name = "PrintPreviewRibbonPageGroup6"
        Me.PrintPreviewRibbonPageGroup6.Text = "Page Background"
        '
        'PrintPreviewRibbonPageGroup7
        '
        Me.PrintPreviewRibbonPageGroup7.AllowTextClipping = False
        Me.PrintPreviewRibbonPageGroup7.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PrintPreviewRibbonPageGroup7.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewRibbonPageGroup7.ItemLinks.Add(Me.PrintPreviewBarItem25)
        Me.PrintPreviewRibbonPageGroup7.ItemLinks.Add(Me.PrintPreviewBarItem26)
        Me.PrintPreviewRibbonPageGroup7.Kind = DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Export
        Me.PrintPreviewRibbonPageGroup7.Name = "PrintPreviewRibbonPageGroup7"
        Me.PrintPreviewRibbonPageGroup7.Text = "Export"
        '
        'PrintPreviewRibbonPageGroup8
        '
        Me.PrintPreviewRibbonPageGroup8.AllowTextClipping = False
        Me.PrintPreviewRibbonPageGroup8.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PrintPreviewRibbonPageGroup8.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewRibbonPageGroup8.ItemLinks.Add(Me.PrintPreviewBarItem27)
        Me.PrintPreviewRibbonPageGroup8.Kind = DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Close
        Me.PrintPreviewRibbonPageGroup8.Name = "PrintPreviewRibbonPageGroup8"
        Me.PrintPreviewRibbonPageGroup8.Text = "Close"
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.ItemLinks.Add(Me.PrintPreviewStaticItem1)
        Me.RibbonStatusBar1.ItemLinks.Add(Me.ProgressBarEditItem1)
        Me.RibbonStatusBar1.ItemLinks.Add(Me.PrintPreviewBarItem6)
        Me.RibbonStatusBar1.ItemLinks.Add(Me.CommandBarItem8)
        Me.RibbonStatusBar1.ItemLinks.Add(Me.PrintPreviewStaticItem2, True)
        Me.RibbonStatusBar1.ItemLinks.Add(Me.ZoomTrackBarEditItem1)
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(0, 710)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(1274, 24)
        '
        'ReportDesigner1
        '
        Me.ReportDesigner1.ContainerControl = Nothing
        XrDesignPanelListener1.DesignControl = Me.XrDesignRibbonController1
        XrDesignPanelListener2.DesignControl = Me.XrDesignDockManager1
        XrDesignPanelListener3.DesignControl = Me.FieldListDockPanel1
        XrDesignPanelListener4.DesignControl = Me.PropertyGridDockPanel1
        XrDesignPanelListener5.DesignControl = Me.ReportExplorerDockPanel1
        XrDesignPanelListener6.DesignControl = Me.ReportGalleryDockPanel1
        XrDesignPanelListener7.DesignControl = Me.GroupAndSortDockPanel1
        XrDesignPanelListener8.DesignControl = Me.ErrorListDockPanel1
        Me.ReportDesigner1.DesignPanelListeners.AddRange(New DevExpress.XtraReports.UserDesigner.XRDesignPanelListener() {XrDesignPanelListener1, XrDesignPanelListener2, XrDesignPanelListener3, XrDesignPanelListener4, XrDesignPanelListener5, XrDesignPanelListener6, XrDesignPanelListener7, XrDesignPanelListener8})
        Me.ReportDesigner1.Form = Me
        '
        'FinishedReporting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1274, 734)
        Me.Controls.Add(Me.panelContainer4)
        Me.Controls.Add(Me.panelContainer1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Name = "FinishedReporting"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "Finished Reporting "
        CType(Me.XrDesignRibbonController1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ApplicationMenu1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RecentlyUsedItemsComboBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DesignRepositoryItemComboBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.XrDesignDockManager1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panelContainer1.ResumeLayout(False)
        Me.panelContainer2.ResumeLayout(False)
        Me.FieldListDockPanel1.ResumeLayout(False)
        Me.ReportExplorerDockPanel1.ResumeLayout(False)
        Me.panelContainer3.ResumeLayout(False)
        Me.PropertyGridDockPanel1.ResumeLayout(False)
        Me.ReportGalleryDockPanel1.ResumeLayout(False)
        Me.panelContainer4.ResumeLayout(False)
        Me.GroupAndSortDockPanel1.ResumeLayout(False)
        Me.ErrorListDockPanel1.ResumeLayout(False)
        CType(Me.RepositoryItemSpinEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemSpinEdit2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemSpinEdit3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemSpinEdit4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemImageComboBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemLookUpEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemComboBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemComboBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemLookUpEdit2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemZoomTrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ReportDesigner1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
