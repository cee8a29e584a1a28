Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.DashboardWin
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.DashboardWin.Bars
Imports DevExpress.DashboardWin.Native

Partial Public Class Visualize
    Inherits RibbonForm

    Friend WithEvents DashboardDesigner1 As DashboardDesigner
    Friend WithEvents RibbonControl1 As RibbonControl
    Friend WithEvents DashboardBarAndDockingController1 As DashboardBarAndDockingController
    Friend WithEvents QuickAccessUndoBarItem1 As QuickAccessUndoBarItem
    Friend WithEvents QuickAccessRedoBarItem1 As QuickAccessRedoBarItem
    Friend WithEvents UndoBarItem1 As UndoBarItem
    Friend WithEvents RedoBarItem1 As RedoBarItem
    Friend WithEvents EditDataSourceFilterBarItem1 As EditDataSourceFilterBarItem
    Friend WithEvents ClearDataSourceFilterBarItem1 As ClearDataSourceFilterBarItem
    Friend WithEvents InsertPivotBarItem1 As InsertPivotBarItem
    Friend WithEvents InsertGridBarItem1 As InsertGridBarItem
    Friend WithEvents InsertChartBarItem1 As InsertChartBarItem
    Friend WithEvents InsertScatterChartBarItem1 As InsertScatterChartBarItem
    Friend WithEvents InsertPiesBarItem1 As InsertPiesBarItem
    Friend WithEvents InsertGaugesBarItem1 As InsertGaugesBarItem
    Friend WithEvents InsertCardsBarItem1 As InsertCardsBarItem
    Friend WithEvents InsertChoroplethMapBarItem1 As InsertChoroplethMapBarItem
End Class
