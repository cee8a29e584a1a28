Namespace VDM
Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents FilteringRibbonPageGroup13 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup13 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage17 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup17 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents FilterElementTypeRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FilterElementTypeRibbonPageGroup
    Friend WithEvents TreeViewLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TreeViewLayoutRibbonPageGroup
    Friend WithEvents FilterElementItemOptionsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FilterElementItemOptionsRibbonPageGroup
    Friend WithEvents BoundImageToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.BoundImageToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage14 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup14 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup14 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage8 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup8 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ImageSizeModeRibbonPageGroup2 As DevExpress.DashboardWin.Bars.ImageSizeModeRibbonPageGroup
    Friend WithEvents ImageAlignmentRibbonPageGroup2 As DevExpress.DashboardWin.Bars.ImageAlignmentRibbonPageGroup
    Friend WithEvents TextBoxToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TextBoxToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage15 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup15 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup15 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage9 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup9 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents TextBoxEditingRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TextBoxEditingRibbonPageGroup
    Friend WithEvents GroupToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.GroupToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage16 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents MasterFilterRibbonPageGroup11 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage16 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup16 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ImageToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.ImageToolsRibbonPageCategory
    Friend WithEvents DashboardItemDesignRibbonPage7 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup7 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ImageOpenRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ImageOpenRibbonPageGroup
    Friend WithEvents ImageSizeModeRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ImageSizeModeRibbonPageGroup
    Friend WithEvents ImageAlignmentRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ImageAlignmentRibbonPageGroup
    Friend WithEvents TextBoxEditorRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TextBoxEditorRibbonPageCategory
    Friend WithEvents TableDesignRibbonPage1 As DevExpress.XtraRichEdit.UI.TableDesignRibbonPage
    Friend WithEvents TableStyleOptionsRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableStyleOptionsRibbonPageGroup
    Friend WithEvents TableStylesRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableStylesRibbonPageGroup
    Friend WithEvents TableDrawBordersRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableDrawBordersRibbonPageGroup
    Friend WithEvents TableLayoutRibbonPage1 As DevExpress.XtraRichEdit.UI.TableLayoutRibbonPage
    Friend WithEvents TableTableRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableTableRibbonPageGroup
    Friend WithEvents TableRowsAndColumnsRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableRowsAndColumnsRibbonPageGroup
    Friend WithEvents TableMergeRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableMergeRibbonPageGroup
    Friend WithEvents TableCellSizeRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableCellSizeRibbonPageGroup
    Friend WithEvents TableAlignmentRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableAlignmentRibbonPageGroup
    Friend WithEvents HomeRibbonPage1 As DevExpress.DashboardWin.Bars.HomeRibbonPage
    Friend WithEvents FileRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FileRibbonPageGroup
    Friend WithEvents QuickAccessHistoryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.QuickAccessHistoryRibbonPageGroup
    Friend WithEvents HistoryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.HistoryRibbonPageGroup
    Friend WithEvents InsertRibbonPageGroup1 As DevExpress.DashboardWin.Bars.InsertRibbonPageGroup
    Friend WithEvents ItemOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ItemOperationRibbonPageGroup
    Friend WithEvents GroupOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GroupOperationRibbonPageGroup
    Friend WithEvents DashboardDesignRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DashboardDesignRibbonPageGroup
    Friend WithEvents DataSourceRibbonPage1 As DevExpress.DashboardWin.Bars.DataSourceRibbonPage
    Friend WithEvents DataSourceRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DataSourceRibbonPageGroup
    Friend WithEvents DashboardPopupMenu1 As DevExpress.DashboardWin.DashboardPopupMenu
    Friend WithEvents DashboardBarController1 As DevExpress.DashboardWin.Bars.DashboardBarController
    Friend WithEvents TextBoxEditorBarController1 As DevExpress.DashboardWin.Bars.TextBoxEditorBarController
    Friend WithEvents FileSaveBarItem1 As DevExpress.DashboardWin.Bars.FileSaveBarItem
    Friend WithEvents FileOpenBarItem1 As DevExpress.DashboardWin.Bars.FileOpenBarItem
End Class
End Namespace
