Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraReports.UserDesigner

Partial Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim SuperToolTip3 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem3 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem3 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip4 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem4 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem4 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip5 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem5 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem5 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip6 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem6 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem6 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip7 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem7 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem7 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip8 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem8 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem8 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip9 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem9 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem9 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip10 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem10 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem10 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip11 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem11 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem11 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip12 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem12 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem12 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Me.XrDesignRibbonController1 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonController(Me.components)
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.ApplicationMenu1 = New DevExpress.XtraBars.Ribbon.ApplicationMenu(Me.components)
        Me.CommandBarItem125 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem126 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem1 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem2 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem3 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem4 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem5 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem10 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem11 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem12 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem13 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem14 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem15 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem16 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.BarEditItem1 = New DevExpress.XtraBars.BarEditItem()
        Me.RecentlyUsedItemsComboBox1 = New DevExpress.XtraReports.UserDesigner.RecentlyUsedItemsComboBox()
        Me.BarEditItem2 = New DevExpress.XtraBars.BarEditItem()
        Me.DesignRepositoryItemComboBox1 = New DevExpress.XtraReports.UserDesigner.DesignRepositoryItemComboBox()
        Me.BarDockPanelsListItem1 = New DevExpress.XtraReports.UserDesigner.BarDockPanelsListItem()
        Me.XrDesignDockManager1 = New DevExpress.XtraReports.UserDesigner.XRDesignDockManager(Me.components)
        Me.panelContainer1 = New DevExpress.XtraBars.Docking.DockPanel()
        Me.panelContainer2 = New DevExpress.XtraBars.Docking.DockPanel()
        Me.FieldListDockPanel1 = New DevExpress.XtraReports.UserDesigner.FieldListDockPanel()
        Me.FieldListDockPanel1_Container = New DevExpress.XtraReports.UserDesigner.DesignControlContainer()
        Me.ReportExplorerDockPanel1 = New DevExpress.XtraReports.UserDesigner.ReportExplorerDockPanel()
        Me.ReportExplorerDockPanel1_Container = New DevExpress.XtraReports.UserDesigner.DesignControlContainer()
        Me.panelContainer3 = New DevExpress.XtraBars.Docking.DockPanel()
        Me.PropertyGridDockPanel1 = New DevExpress.XtraReports.UserDesigner.PropertyGridDockPanel()
        Me.PropertyGridDockPanel1_Container = New DevExpress.XtraReports.UserDesigner.DesignControlContainer()
        Me.ReportGalleryDockPanel1 = New DevExpress.XtraReports.UserDesigner.ReportGalleryDockPanel()
        Me.ReportGalleryDockPanel1_Container = New DevExpress.XtraReports.UserDesigner.DesignControlContainer()
        Me.panelContainer4 = New DevExpress.XtraBars.Docking.DockPanel()
        Me.GroupAndSortDockPanel1 = New DevExpress.XtraReports.UserDesigner.GroupAndSortDockPanel()
        Me.GroupAndSortDockPanel1_Container = New DevExpress.XtraReports.UserDesigner.DesignControlContainer()
        Me.ErrorListDockPanel1 = New DevExpress.XtraReports.UserDesigner.ErrorListDockPanel()
        Me.ErrorListDockPanel1_Container = New DevExpress.XtraReports.UserDesigner.DesignControlContainer()
        Me.CommandBarItem17 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem18 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem19 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandColorBarItem1 = New DevExpress.XtraReports.UserDesigner.CommandColorBarItem()
        Me.CommandColorBarItem2 = New DevExpress.XtraReports.UserDesigner.CommandColorBarItem()
        Me.CommandBarItem20 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem21 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem22 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem23 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem24 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem25 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem26 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem27 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem31 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem32 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem33 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem34 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem35 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem36 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem37 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandColorBarItem3 = New DevExpress.XtraReports.UserDesigner.CommandColorBarItem()
        Me.CommandBarItem38 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem39 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem40 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem41 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem42 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem43 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem44 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem45 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem46 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem47 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem48 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem49 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem50 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem51 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem52 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem53 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem54 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem55 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem56 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem57 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem58 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem59 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem60 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem61 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarCheckItem1 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarCheckItem2 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarItem62 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem63 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem64 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem65 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandColorBarItem4 = New DevExpress.XtraReports.UserDesigner.CommandColorBarItem()
        Me.CommandBarItem66 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem67 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem68 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem69 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem70 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem71 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem72 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem73 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem74 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandGalleryBarItem1 = New DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem()
        Me.CommandGalleryBarItem2 = New DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem()
        Me.CommandGalleryBarItem3 = New DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem()
        Me.CommandGalleryBarItem4 = New DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem()
        Me.CommandGalleryBarItem5 = New DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem()
        Me.CommandGalleryBarItem6 = New DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem()
        Me.CommandBarEditItem1 = New DevExpress.XtraReports.UserDesigner.CommandBarEditItem()
        Me.RepositoryItemSpinEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit()
        Me.CommandBarEditItem2 = New DevExpress.XtraReports.UserDesigner.CommandBarEditItem()
        Me.RepositoryItemSpinEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit()
        Me.CommandBarEditItem3 = New DevExpress.XtraReports.UserDesigner.CommandBarEditItem()
        Me.RepositoryItemSpinEdit3 = New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit()
        Me.CommandBarEditItem4 = New DevExpress.XtraReports.UserDesigner.CommandBarEditItem()
        Me.RepositoryItemSpinEdit4 = New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit()
        Me.CommandBarEditItem5 = New DevExpress.XtraReports.UserDesigner.CommandBarEditItem()
        Me.RepositoryItemImageComboBox1 = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.CommandBarEditItem6 = New DevExpress.XtraReports.UserDesigner.CommandBarEditItem()
        Me.RepositoryItemLookUpEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit()
        Me.CommandBarEditItem7 = New DevExpress.XtraReports.UserDesigner.CommandBarEditItem()
        Me.RepositoryItemComboBox1 = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.CommandBarItem75 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem76 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem77 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem78 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem79 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem80 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem81 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem82 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem83 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem84 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem85 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem86 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem87 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem88 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem89 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem90 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem91 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem92 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem93 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem94 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem95 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem96 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem97 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem98 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem99 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem100 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem101 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem102 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem103 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem104 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem105 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem106 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem107 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem108 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem109 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem110 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem111 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem112 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem113 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem114 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem115 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem116 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem117 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem118 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem119 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem120 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarCheckItem3 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarCheckItem4 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarCheckItem5 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarCheckItem6 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarCheckItem7 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarCheckItem8 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarItem121 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem122 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem123 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem124 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.XrDesignBarButtonGroup1 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup2 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup3 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup4 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup5 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup6 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup7 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup8 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup9 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup10 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup11 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup12 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup13 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.XrDesignBarButtonGroup14 = New DevExpress.XtraReports.UserDesigner.XRDesignBarButtonGroup()
        Me.PrintPreviewBarItem1 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem2 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem3 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem4 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem5 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem7 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem8 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem9 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem11 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem12 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem13 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem14 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem15 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem16 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem17 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem18 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem19 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem20 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem21 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem22 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem23 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem24 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem25 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem26 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem27 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem28 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem29 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem30 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem31 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem32 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem33 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem34 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem35 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem36 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem37 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem38 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem39 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem40 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem41 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem42 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem43 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem44 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem45 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem46 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem47 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem48 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem49 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem50 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.PrintPreviewBarItem51 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.btnSave = New DevExpress.XtraBars.BarButtonItem()
        Me.cmbDataTable = New DevExpress.XtraBars.BarEditItem()
        Me.RepositoryItemComboBox2 = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.btnRefreshData = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRefreshWithTop100 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnSearchData = New DevExpress.XtraBars.BarButtonItem()
        Me.CommandBarEditItem8 = New DevExpress.XtraReports.UserDesigner.CommandBarEditItem()
        Me.RepositoryItemLookUpEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit()
        Me.CommandBarCheckItem9 = New DevExpress.XtraReports.UserDesigner.CommandBarCheckItem()
        Me.CommandBarItem6 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.CommandBarItem7 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.PrintPreviewStaticItem1 = New DevExpress.XtraPrinting.Preview.PrintPreviewStaticItem()
        Me.ProgressBarEditItem1 = New DevExpress.XtraPrinting.Preview.ProgressBarEditItem()
        Me.RepositoryItemProgressBar1 = New DevExpress.XtraEditors.Repository.RepositoryItemProgressBar()
        Me.PrintPreviewBarItem6 = New DevExpress.XtraPrinting.Preview.PrintPreviewBarItem()
        Me.CommandBarItem8 = New DevExpress.XtraReports.UserDesigner.CommandBarItem()
        Me.PrintPreviewStaticItem2 = New DevExpress.XtraPrinting.Preview.PrintPreviewStaticItem()
        Me.ZoomTrackBarEditItem1 = New DevExpress.XtraPrinting.Preview.ZoomTrackBarEditItem()
        Me.RepositoryItemZoomTrackBar1 = New DevExpress.XtraEditors.Repository.RepositoryItemZoomTrackBar()
        Me.RibbonPageCategory1 = New DevExpress.XtraReports.UserDesigner.XRCharacterCombRibbonPageCategory()
        Me.RibbonPage6 = New DevExpress.XtraReports.UserDesigner.XRCharacterCombDesignContextRibbonPage()
        Me.XrDesignRibbonPageGroup18 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPageCategory2 = New DevExpress.XtraReports.UserDesigner.XRTableRibbonPageCategory()
        Me.RibbonPage7 = New DevExpress.XtraReports.UserDesigner.XRTableDesignContextRibbonPage()
        Me.XrDesignRibbonPageGroup19 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup20 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup21 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup22 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup23 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPageCategory3 = New DevExpress.XtraReports.UserDesigner.XRChartRibbonPageCategory()
        Me.RibbonPage8 = New DevExpress.XtraReports.UserDesigner.XRChartDesignContextRibbonPage()
        Me.XrDesignRibbonPageGroup24 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup25 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup26 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup27 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup28 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPageCategory4 = New DevExpress.XtraReports.UserDesigner.XRPivotGridRibbonPageCategory()
        Me.RibbonPage9 = New DevExpress.XtraReports.UserDesigner.XRPivotGridDesignContextRibbonPage()
        Me.XrDesignRibbonPageGroup29 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup30 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup31 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup32 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPageCategory5 = New DevExpress.XtraReports.UserDesigner.XRBarCodeRibbonPageCategory()
        Me.RibbonPage10 = New DevExpress.XtraReports.UserDesigner.XRBarcodeDesignContextRibbonPage()
        Me.XrDesignRibbonPageGroup33 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup34 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPageCategory6 = New DevExpress.XtraReports.UserDesigner.XRGaugeRibbonPageCategory()
        Me.RibbonPage11 = New DevExpress.XtraReports.UserDesigner.XRGaugeDesignContextRibbonPage()
        Me.XrDesignRibbonPageGroup35 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup36 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPageCategory7 = New DevExpress.XtraReports.UserDesigner.XRSparklineRibbonPageCategory()
        Me.RibbonPage12 = New DevExpress.XtraReports.UserDesigner.XRSparklineDesignContextRibbonPage()
        Me.XrDesignRibbonPageGroup37 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup38 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPageCategory8 = New DevExpress.XtraReports.UserDesigner.XRShapeRibbonPageCategory()
        Me.RibbonPage13 = New DevExpress.XtraReports.UserDesigner.XRShapeDesignContextRibbonPage()
        Me.XrDesignRibbonPageGroup39 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPageCategory9 = New DevExpress.XtraReports.UserDesigner.XRLabelRibbonPageCategory()
        Me.RibbonPage14 = New DevExpress.XtraReports.UserDesigner.XRLabelTextContextRibbonPage()
        Me.XrDesignRibbonPageGroup40 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup41 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPage1 = New DevExpress.XtraReports.UserDesigner.XRHomeRibbonPage()
        Me.XrDesignRibbonPageGroup1 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup2 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup3 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup4 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup5 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup6 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup7 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPage2 = New DevExpress.XtraReports.UserDesigner.XRLayoutRibbonPage()
        Me.XrDesignRibbonPageGroup8 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup9 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup10 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup11 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPage3 = New DevExpress.XtraReports.UserDesigner.XRPageRibbonPage()
        Me.XrDesignRibbonPageGroup12 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup13 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPage4 = New DevExpress.XtraReports.UserDesigner.XRViewRibbonPage()
        Me.XrDesignRibbonPageGroup14 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup43 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup42 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup15 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.XrDesignRibbonPageGroup16 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPage5 = New DevExpress.XtraReports.UserDesigner.XRScriptsRibbonPage()
        Me.XrDesignRibbonPageGroup17 = New DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup()
        Me.RibbonPage15 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPage()
        Me.PrintPreviewRibbonPageGroup1 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup2 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup3 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup4 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup5 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup6 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup7 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup8 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.ReportDesigner1 = New DevExpress.XtraReports.UserDesigner.XRDesignMdiController(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        CType(Me.XrDesignRibbonController1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ApplicationMenu1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RecentlyUsedItemsComboBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DesignRepositoryItemComboBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.XrDesignDockManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panelContainer1.SuspendLayout()
        Me.panelContainer2.SuspendLayout()
        Me.FieldListDockPanel1.SuspendLayout()
        Me.ReportExplorerDockPanel1.SuspendLayout()
        Me.panelContainer3.SuspendLayout()
        Me.PropertyGridDockPanel1.SuspendLayout()
        Me.ReportGalleryDockPanel1.SuspendLayout()
        Me.panelContainer4.SuspendLayout()
        Me.GroupAndSortDockPanel1.SuspendLayout()
        Me.ErrorListDockPanel1.SuspendLayout()
        CType(Me.RepositoryItemSpinEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemSpinEdit2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemSpinEdit3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemSpinEdit4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemImageComboBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemLookUpEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemComboBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemComboBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemLookUpEdit2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemZoomTrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ReportDesigner1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'XrDesignRibbonController1
        '
        Me.XrDesignRibbonController1.RibbonControl = Me.RibbonControl1
        Me.XrDesignRibbonController1.RibbonStatusBar = Me.RibbonStatusBar1
        Me.XrDesignRibbonController1.XRDesignDockManager = Me.XrDesignDockManager1
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ApplicationButtonDropDownControl = Me.ApplicationMenu1
        Me.RibbonControl1.AutoHideEmptyItems = True
        Me.RibbonControl1.AutoSizeItems = True
        Me.RibbonControl1.EmptyAreaImageOptions.ImagePadding = New System.Windows.Forms.Padding(26, 24, 26, 24)
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.ItemPanelStyle = DevExpress.XtraBars.Ribbon.RibbonItemPanelStyle.Hidden
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.CommandBarItem1, Me.CommandBarItem2, Me.CommandBarItem3, Me.CommandBarItem4, Me.CommandBarItem5, Me.CommandBarItem10, Me.CommandBarItem11, Me.CommandBarItem12, Me.CommandBarItem13, Me.CommandBarItem14, Me.CommandBarItem15, Me.CommandBarItem16, Me.BarEditItem1, Me.BarEditItem2, Me.BarDockPanelsListItem1, Me.CommandBarItem17, Me.CommandBarItem18, Me.CommandBarItem19, Me.CommandColorBarItem1, Me.CommandColorBarItem2, Me.CommandBarItem20, Me.CommandBarItem21, Me.CommandBarItem22, Me.CommandBarItem23, Me.CommandBarItem24, Me.CommandBarItem25, Me.CommandBarItem26, Me.CommandBarItem27, Me.CommandBarItem31, Me.CommandBarItem32, Me.CommandBarItem33, Me.CommandBarItem34, Me.CommandBarItem35, Me.CommandBarItem36, Me.CommandBarItem37, Me.CommandColorBarItem3, Me.CommandBarItem38, Me.CommandBarItem39, Me.CommandBarItem40, Me.CommandBarItem41, Me.CommandBarItem42, Me.CommandBarItem43, Me.CommandBarItem44, Me.CommandBarItem45, Me.CommandBarItem46, Me.CommandBarItem47, Me.CommandBarItem48, Me.CommandBarItem49, Me.CommandBarItem50, Me.CommandBarItem51, Me.CommandBarItem52, Me.CommandBarItem53, Me.CommandBarItem54, Me.CommandBarItem55, Me.CommandBarItem56, Me.CommandBarItem57, Me.CommandBarItem58, Me.CommandBarItem59, Me.CommandBarItem60, Me.CommandBarItem61, Me.CommandBarCheckItem1, Me.CommandBarCheckItem2, Me.CommandBarItem62, Me.CommandBarItem63, Me.CommandBarItem64, Me.CommandBarItem65, Me.CommandColorBarItem4, Me.CommandBarItem66, Me.CommandBarItem67, Me.CommandBarItem68, Me.CommandBarItem69, Me.CommandBarItem70, Me.CommandBarItem71, Me.CommandBarItem72, Me.CommandBarItem73, Me.CommandBarItem74, Me.CommandGalleryBarItem1, Me.CommandGalleryBarItem2, Me.CommandGalleryBarItem3, Me.CommandGalleryBarItem4, Me.CommandGalleryBarItem5, Me.CommandGalleryBarItem6, Me.CommandBarEditItem1, Me.CommandBarEditItem2, Me.CommandBarEditItem3, Me.CommandBarEditItem4, Me.CommandBarEditItem5, Me.CommandBarEditItem6, Me.CommandBarEditItem7, Me.CommandBarItem75, Me.CommandBarItem76, Me.CommandBarItem77, Me.CommandBarItem78, Me.CommandBarItem79, Me.CommandBarItem80, Me.CommandBarItem81, Me.CommandBarItem82, Me.CommandBarItem83, Me.CommandBarItem84, Me.CommandBarItem85, Me.CommandBarItem86, Me.CommandBarItem87, Me.CommandBarItem88, Me.CommandBarItem89, Me.CommandBarItem90, Me.CommandBarItem91, Me.CommandBarItem92, Me.CommandBarItem93, Me.CommandBarItem94, Me.CommandBarItem95, Me.CommandBarItem96, Me.CommandBarItem97, Me.CommandBarItem98, Me.CommandBarItem99, Me.CommandBarItem100, Me.CommandBarItem101, Me.CommandBarItem102, Me.CommandBarItem103, Me.CommandBarItem104, Me.CommandBarItem105, Me.CommandBarItem106, Me.CommandBarItem107, Me.CommandBarItem108, Me.CommandBarItem109, Me.CommandBarItem110, Me.CommandBarItem111, Me.CommandBarItem112, Me.CommandBarItem113, Me.CommandBarItem114, Me.CommandBarItem115, Me.CommandBarItem116, Me.CommandBarItem117, Me.CommandBarItem118, Me.CommandBarItem119, Me.CommandBarItem120, Me.CommandBarCheckItem3, Me.CommandBarCheckItem4, Me.CommandBarCheckItem5, Me.CommandBarCheckItem6, Me.CommandBarCheckItem7, Me.CommandBarCheckItem8, Me.CommandBarItem121, Me.CommandBarItem122, Me.CommandBarItem123, Me.CommandBarItem124, Me.CommandBarItem125, Me.CommandBarItem126, Me.XrDesignBarButtonGroup1, Me.XrDesignBarButtonGroup2, Me.XrDesignBarButtonGroup3, Me.XrDesignBarButtonGroup4, Me.XrDesignBarButtonGroup5, Me.XrDesignBarButtonGroup6, Me.XrDesignBarButtonGroup7, Me.XrDesignBarButtonGroup8, Me.XrDesignBarButtonGroup9, Me.XrDesignBarButtonGroup10, Me.XrDesignBarButtonGroup11, Me.XrDesignBarButtonGroup12, Me.XrDesignBarButtonGroup13, Me.XrDesignBarButtonGroup14, Me.PrintPreviewBarItem1, Me.PrintPreviewBarItem2, Me.PrintPreviewBarItem3, Me.PrintPreviewBarItem4, Me.PrintPreviewBarItem5, Me.PrintPreviewBarItem7, Me.PrintPreviewBarItem8, Me.PrintPreviewBarItem9, Me.PrintPreviewBarItem11, Me.PrintPreviewBarItem12, Me.PrintPreviewBarItem13, Me.PrintPreviewBarItem14, Me.PrintPreviewBarItem15, Me.PrintPreviewBarItem16, Me.PrintPreviewBarItem17, Me.PrintPreviewBarItem18, Me.PrintPreviewBarItem19, Me.PrintPreviewBarItem20, Me.PrintPreviewBarItem21, Me.PrintPreviewBarItem22, Me.PrintPreviewBarItem23, Me.PrintPreviewBarItem24, Me.PrintPreviewBarItem25, Me.PrintPreviewBarItem26, Me.PrintPreviewBarItem27, Me.PrintPreviewBarItem28, Me.PrintPreviewBarItem29, Me.PrintPreviewBarItem30, Me.PrintPreviewBarItem31, Me.PrintPreviewBarItem32, Me.PrintPreviewBarItem33, Me.PrintPreviewBarItem34, Me.PrintPreviewBarItem35, Me.PrintPreviewBarItem36, Me.PrintPreviewBarItem37, Me.PrintPreviewBarItem38, Me.PrintPreviewBarItem39, Me.PrintPreviewBarItem40, Me.PrintPreviewBarItem41, Me.PrintPreviewBarItem42, Me.PrintPreviewBarItem43, Me.PrintPreviewBarItem44, Me.PrintPreviewBarItem45, Me.PrintPreviewBarItem46, Me.PrintPreviewBarItem47, Me.PrintPreviewBarItem48, Me.PrintPreviewBarItem49, Me.PrintPreviewBarItem50, Me.PrintPreviewBarItem51, Me.btnSave, Me.cmbDataTable, Me.btnRefreshData, Me.btnRefreshWithTop100, Me.btnSearchData, Me.CommandBarEditItem8, Me.CommandBarCheckItem9, Me.CommandBarItem6, Me.CommandBarItem7, Me.PrintPreviewStaticItem1, Me.ProgressBarEditItem1, Me.PrintPreviewBarItem6, Me.CommandBarItem8, Me.PrintPreviewStaticItem2, Me.ZoomTrackBarEditItem1})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 241
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.OptionsMenuMinWidth = 283
        Me.RibbonControl1.PageCategories.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageCategory() {Me.RibbonPageCategory1, Me.RibbonPageCategory2, Me.RibbonPageCategory3, Me.RibbonPageCategory4, Me.RibbonPageCategory5, Me.RibbonPageCategory6, Me.RibbonPageCategory7, Me.RibbonPageCategory8, Me.RibbonPageCategory9})
        Me.RibbonControl1.PageHeaderItemLinks.Add(Me.CommandBarItem1)
        Me.RibbonControl1.PageHeaderItemLinks.Add(Me.CommandBarItem2)
        Me.RibbonControl1.PageHeaderItemLinks.Add(Me.CommandBarItem3)
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1, Me.RibbonPage2, Me.RibbonPage3, Me.RibbonPage4, Me.RibbonPage5, Me.RibbonPage15})
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.CommandBarItem4)
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.CommandBarItem5)
        Me.RibbonControl1.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RecentlyUsedItemsComboBox1, Me.DesignRepositoryItemComboBox1, Me.RepositoryItemSpinEdit1, Me.RepositoryItemSpinEdit2, Me.RepositoryItemSpinEdit3, Me.RepositoryItemSpinEdit4, Me.RepositoryItemImageComboBox1, Me.RepositoryItemLookUpEdit1, Me.RepositoryItemComboBox1, Me.RepositoryItemComboBox2, Me.RepositoryItemLookUpEdit2, Me.RepositoryItemProgressBar1, Me.RepositoryItemZoomTrackBar1})
        Me.RibbonControl1.ShowItemCaptionsInPageHeader = True
        Me.RibbonControl1.Size = New System.Drawing.Size(1274, 158)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonControl1.TransparentEditorsMode = DevExpress.Utils.DefaultBoolean.[True]
        '
        'ApplicationMenu1
        '
        Me.ApplicationMenu1.ItemLinks.Add(Me.CommandBarItem125, True)
        Me.ApplicationMenu1.ItemLinks.Add(Me.CommandBarItem126, True)
        Me.ApplicationMenu1.Name = "ApplicationMenu1"
        Me.ApplicationMenu1.Ribbon = Me.RibbonControl1
        Me.ApplicationMenu1.ShowRightPane = True
        '
        'CommandBarItem125
        '
        Me.CommandBarItem125.Caption = "Close"
        Me.CommandBarItem125.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.Close
        Me.CommandBarItem125.Enabled = False
        Me.CommandBarItem125.Id = 153
        Me.CommandBarItem125.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F4))
        Me.CommandBarItem125.Name = "CommandBarItem125"
        SuperToolTip3.FixedTooltipWidth = True
        ToolTipTitleItem3.Text = "Close (Ctrl+F4)"
        ToolTipItem3.LeftIndent = 6
        ToolTipItem3.Text = "Close the current report."
        SuperToolTip3.Items.Add(ToolTipTitleItem3)
        SuperToolTip3.Items.Add(ToolTipItem3)
        SuperToolTip3.MaxWidth = 210
        Me.CommandBarItem125.SuperTip = SuperToolTip3
        '
        'CommandBarItem126
        '
        Me.CommandBarItem126.Caption = "Exit"
        Me.CommandBarItem126.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.Exit
        Me.CommandBarItem126.Enabled = False
        Me.CommandBarItem126.Id = 154
        Me.CommandBarItem126.Name = "CommandBarItem126"
        SuperToolTip4.FixedTooltipWidth = True
        ToolTipTitleItem4.Text = "Exit"
        ToolTipItem4.LeftIndent = 6
        ToolTipItem4.Text = "Close the report designer."
        SuperToolTip4.Items.Add(ToolTipTitleItem4)
        SuperToolTip4.Items.Add(ToolTipItem4)
        SuperToolTip4.MaxWidth = 210
        Me.CommandBarItem126.SuperTip = SuperToolTip4
        '
        'CommandBarItem1
        '
        Me.CommandBarItem1.Caption = "Designer"
        Me.CommandBarItem1.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowDesignerTab
        Me.CommandBarItem1.Enabled = False
        Me.CommandBarItem1.Id = 1
        Me.CommandBarItem1.ItemShortcut = New DevExpress.XtraBars.BarShortcut(System.Windows.Forms.Keys.F4)
        Me.CommandBarItem1.Name = "CommandBarItem1"
        SuperToolTip5.FixedTooltipWidth = True
        ToolTipTitleItem5.Text = "Report Designer (F4)"
        ToolTipItem5.LeftIndent = 6
        ToolTipItem5.Text = "Customize the report layout or create a new layout in the feature-rich Report De" &
    "signer."
        SuperToolTip5.Items.Add(ToolTipTitleItem5)
        SuperToolTip5.Items.Add(ToolTipItem5)
        SuperToolTip5.MaxWidth = 210
        Me.CommandBarItem1.SuperTip = SuperToolTip5
        '
        'CommandBarItem2
        '
        Me.CommandBarItem2.Caption = "Preview"
        Me.CommandBarItem2.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowPreviewTab
        Me.CommandBarItem2.Enabled = False
        Me.CommandBarItem2.Id = 2
        Me.CommandBarItem2.ItemShortcut = New DevExpress.XtraBars.BarShortcut(System.Windows.Forms.Keys.F5)
        Me.CommandBarItem2.Name = "CommandBarItem2"
        SuperToolTip6.FixedTooltipWidth = True
        ToolTipTitleItem6.Text = "Print Preview (F5)"
        ToolTipItem6.LeftIndent = 6
        ToolTipItem6.Text = "Display a report populated with data and divided into pages, customize its print " &
    "settings and print or export this report."
        SuperToolTip6.Items.Add(ToolTipTitleItem6)
        SuperToolTip6.Items.Add(ToolTipItem6)
        SuperToolTip6.MaxWidth = 210
        Me.CommandBarItem2.SuperTip = SuperToolTip6
        '
        'CommandBarItem3
        '
        Me.CommandBarItem3.Caption = "Scripts"
        Me.CommandBarItem3.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowScriptsTab
        Me.CommandBarItem3.Enabled = False
        Me.CommandBarItem3.Id = 3
        Me.CommandBarItem3.Name = "CommandBarItem3"
        SuperToolTip7.FixedTooltipWidth = True
        ToolTipTitleItem7.Text = "Scripts"
        ToolTipItem7.LeftIndent = 6
        ToolTipItem7.Text = "Perform custom calculations by handling script events."
        SuperToolTip7.Items.Add(ToolTipTitleItem7)
        SuperToolTip7.Items.Add(ToolTipItem7)
        SuperToolTip7.MaxWidth = 210
        Me.CommandBarItem3.SuperTip = SuperToolTip7
        '
        'CommandBarItem4
        '
        Me.CommandBarItem4.Caption = "Undo"
        Me.CommandBarItem4.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.Undo
        Me.CommandBarItem4.Enabled = False
        Me.CommandBarItem4.Id = 4
        Me.CommandBarItem4.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z))
        Me.CommandBarItem4.Name = "CommandBarItem4"
        SuperToolTip8.FixedTooltipWidth = True
        ToolTipTitleItem8.Text = "Undo (Ctrl+Z)"
        ToolTipItem8.LeftIndent = 6
        ToolTipItem8.Text = "Undo the last operation."
        SuperToolTip8.Items.Add(ToolTipTitleItem8)
        SuperToolTip8.Items.Add(ToolTipItem8)
        SuperToolTip8.MaxWidth = 210
        Me.CommandBarItem4.SuperTip = SuperToolTip8
        '
        'CommandBarItem5
        '
        Me.CommandBarItem5.Caption = "Redo"
        Me.CommandBarItem5.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.Redo
        Me.CommandBarItem5.Enabled = False
        Me.CommandBarItem5.Id = 5
        Me.CommandBarItem5.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y))
        Me.CommandBarItem5.Name = "CommandBarItem5"
        SuperToolTip9.FixedTooltipWidth = True
        ToolTipTitleItem9.Text = "Redo (Ctrl+Y)"
        ToolTipItem9.LeftIndent = 6
        ToolTipItem9.Text = "Redo the last operation."
        SuperToolTip9.Items.Add(ToolTipTitleItem9)
        SuperToolTip9.Items.Add(ToolTipItem9)
        SuperToolTip9.MaxWidth = 210
        Me.CommandBarItem5.SuperTip = SuperToolTip9
        '
        'CommandBarItem10
        '
        Me.CommandBarItem10.Caption = "New Report"
        Me.CommandBarItem10.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.NewReport
        Me.CommandBarItem10.Description = "Create a new blank report."
        Me.CommandBarItem10.Enabled = False
        Me.CommandBarItem10.Id = 10
        Me.CommandBarItem10.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N))
        Me.CommandBarItem10.Name = "CommandBarItem10"
        SuperToolTip10.FixedTooltipWidth = True
        ToolTipTitleItem10.Text = "New Blank Report (Ctrl+N)"
        ToolTipItem10.LeftIndent = 6
        ToolTipItem10.Text = "Create a new blank report."
        SuperToolTip10.Items.Add(ToolTipTitleItem10)
        SuperToolTip10.Items.Add(ToolTipItem10)
        SuperToolTip10.MaxWidth = 210
        Me.CommandBarItem10.SuperTip = SuperToolTip10
        '
        'CommandBarItem11
        '
        Me.CommandBarItem11.Caption = "New Report via Wizard.."
        Me.CommandBarItem11.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.NewReportWizard
        Me.CommandBarItem11.Description = "Launch the report wizard to create a new report."
        Me.CommandBarItem11.Enabled = False
        Me.CommandBarItem11.Id = 11
        Me.CommandBarItem11.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.W))
        Me.CommandBarItem11.Name = "CommandBarItem11"
        SuperToolTip11.FixedTooltipWidth = True
        ToolTipTitleItem11.Text = "New Report via Wizard (Ctrl+W)"
        ToolTipItem11.LeftIndent = 6
        ToolTipItem11.Text = "Launch the report wizard to create a new report."
        SuperToolTip11.Items.Add(ToolTipTitleItem11)
        SuperToolTip11.Items.Add(ToolTipItem11)
        SuperToolTip11.MaxWidth = 210
        Me.CommandBarItem11.SuperTip = SuperToolTip11
        '
        'CommandBarItem12
        '
        Me.CommandBarItem12.Caption = "Save"
        Me.CommandBarItem12.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SaveFile
        Me.CommandBarItem12.Description = "Save the current report."
        Me.CommandBarItem12.Enabled = False
        Me.CommandBarItem12.Id = 12
        Me.CommandBarItem12.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S))
        Me.CommandBarItem12.Name = "CommandBarItem12"
        SuperToolTip12.FixedTooltipWidth = True
        ToolTipTitleItem12.Text = "Save Report (Ctrl+S)"
        ToolTipItem12.LeftIndent = 6
        ToolTipItem12.Text = "Save the current report."
        SuperToolTip12.Items.Add(ToolTipTitleItem12)
        SuperToolTip12.Items.Add(ToolTipItem12)
        SuperToolTip12.MaxWidth = 210
        Me.CommandBarItem12.SuperTip = SuperToolTip12
        InitializeComponentPart2()
        InitializeComponentPart3()
        InitializeComponentPart4()
        InitializeComponentPart5()
        InitializeComponentPart6()
        InitializeComponentPart7()
        InitializeComponentPart8()
    End Sub
End Class
