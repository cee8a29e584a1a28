Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents LabelControl52 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtFormula As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents cmbDataType As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents GroupControl1 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents tvFormulas As System.Windows.Forms.TreeView
    Friend WithEvents NavPageAutoScheduler As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents NavFrameAS As DevExpress.XtraBars.Navigation.NavigationFrame
    Friend WithEvents NavPaneASSetup As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents NavPaneParameters As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents NavPageMasterJob As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents grpJobListing As DevExpress.XtraEditors.GroupControl
    Friend WithEvents lstJobNames As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents NavPageSettings As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents NavPageProfiles As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents NavBarProfiles As DevExpress.XtraBars.Navigation.OfficeNavigationBar
    Friend WithEvents NavFrameProfiles As DevExpress.XtraBars.Navigation.NavigationFrame
    Friend WithEvents NavPageEmail As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents nbiGroupAutomation As DevExpress.XtraNavBar.NavBarGroup
    Friend WithEvents nbiAutoScheduler As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiMasterJob As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiGroupSettings As DevExpress.XtraNavBar.NavBarGroup
    Friend WithEvents nbiOptions As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiProfiles As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NavBarItemEmail As DevExpress.XtraBars.Navigation.NavigationBarItem
    Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents PanelControl2 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents PanelControl7 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents PanelControl9 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents lblSelectedPage As System.Windows.Forms.Label
    Friend WithEvents btnRefreshMap As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnRefreshGauge As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnResetChart As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnChartDesigner As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents chkAdvFiltering As DevExpress.XtraEditors.CheckButton
    Friend WithEvents chkUseAdvancedQuery As DevExpress.XtraEditors.CheckButton
    Friend WithEvents nbiVisualizeViewer As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiVisualizeDesigner As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents btnCheckEmailConfig As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnAddItems As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents nbiParameters As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents PanelControl10 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents txtNumberOfParameterPages As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl17 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents ParameterScrollableControl As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents PanelJob As DevExpress.XtraEditors.PanelControl
    Friend WithEvents cmbDefaultControls As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents RepositoryItemTextEdit3 As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents baritemDefaultControl As DevExpress.XtraBars.BarLinkContainerItem
    Friend WithEvents RepositoryItemCheckEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents RepositoryItemRadioGroup1 As DevExpress.XtraEditors.Repository.RepositoryItemRadioGroup
    Friend WithEvents RepositoryItemTextEdit4 As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
End Class
End Namespace
