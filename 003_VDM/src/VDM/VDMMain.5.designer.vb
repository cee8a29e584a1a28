Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents btnAtXDaysOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtWeeksAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtWeeksOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtThisMonth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtLastMonth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXMonthsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXMonthsOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXYearsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXYearsOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXDayYMonthsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXDayYMonthsOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtLastDayofLastMonth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents iSaveWithData As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents txtAdvancedQueryEnabled As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents rbnPageGroupRestAbort As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents SplashScreenManager1 As DevExpress.XtraSplashScreen.SplashScreenManager
    Friend WithEvents btnAtUsername As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtWorkstation As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtDomain As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtConnectionUsername As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtDSN As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtServerName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtDatabase As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavBarItemVisualize As DevExpress.XtraBars.Navigation.NavigationBarItem
    Friend WithEvents btnVisualizeDesigner As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavBarControlMain As DevExpress.XtraNavBar.NavBarControl
    Friend WithEvents nbiGroupStandard As DevExpress.XtraNavBar.NavBarGroup
    Friend WithEvents nbiTablesAndFields As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiFSGS As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiLinking As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiAdvQuery As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiGroupData As DevExpress.XtraNavBar.NavBarGroup
    Friend WithEvents nbiDetails As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiSummary As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiPivot As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiTotals As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiCharting As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiGroupLegacy As DevExpress.XtraNavBar.NavBarGroup
End Class
End Namespace
