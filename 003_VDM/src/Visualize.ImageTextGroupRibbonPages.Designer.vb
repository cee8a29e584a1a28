Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart10()
        Dim ReduceOperation3 As DevExpress.XtraBars.Ribbon.ReduceOperation = New DevExpress.XtraBars.Ribbon.ReduceOperation()
        '
        'FilterElementItemOptionsRibbonPageGroup1
        '
        Me.FilterElementItemOptionsRibbonPageGroup1.ItemLinks.Add(Me.FilterElementShowAllValueBarItem1)
        Me.FilterElementItemOptionsRibbonPageGroup1.ItemLinks.Add(Me.FilterElementEnableSearchBarItem1)
        Me.FilterElementItemOptionsRibbonPageGroup1.Name = "FilterElementItemOptionsRibbonPageGroup1"
        Me.FilterElementItemOptionsRibbonPageGroup1.Visible = False
        '
        'TreeViewOptionsRibbonPageGroup1
        '
        Me.TreeViewOptionsRibbonPageGroup1.AllowTextClipping = False
        Me.TreeViewOptionsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TreeViewOptionsRibbonPageGroup1.ItemLinks.Add(Me.FilterElementEnableSearchBarItem1)
        Me.TreeViewOptionsRibbonPageGroup1.Name = "TreeViewOptionsRibbonPageGroup1"
        Me.TreeViewOptionsRibbonPageGroup1.Visible = False
        '
        'BoundImageToolsRibbonPageCategory1
        '
        Me.BoundImageToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.BoundImageToolsRibbonPageCategory1.Name = "BoundImageToolsRibbonPageCategory1"
        Me.BoundImageToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage14, Me.DashboardItemDesignRibbonPage8})
        Me.BoundImageToolsRibbonPageCategory1.Visible = False
        '
        'DataRibbonPage14
        '
        Me.DataRibbonPage14.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup14, Me.InteractivitySettingsRibbonPageGroup14})
        Me.DataRibbonPage14.Name = "DataRibbonPage14"
        Me.DataRibbonPage14.Visible = False
        '
        'FilteringRibbonPageGroup14
        '
        Me.FilteringRibbonPageGroup14.AllowTextClipping = False
        Me.FilteringRibbonPageGroup14.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.FilteringRibbonPageGroup14.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup14.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup14.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup14.Name = "FilteringRibbonPageGroup14"
        '
        'InteractivitySettingsRibbonPageGroup14
        '
        Me.InteractivitySettingsRibbonPageGroup14.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup14.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.InteractivitySettingsRibbonPageGroup14.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup14.Name = "InteractivitySettingsRibbonPageGroup14"
        '
        'DashboardItemDesignRibbonPage8
        '
        Me.DashboardItemDesignRibbonPage8.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup8, Me.ImageSizeModeRibbonPageGroup2, Me.ImageAlignmentRibbonPageGroup2})
        Me.DashboardItemDesignRibbonPage8.Name = "DashboardItemDesignRibbonPage8"
        Me.DashboardItemDesignRibbonPage8.Visible = False
        '
        'CommonItemDesignRibbonPageGroup8
        '
        Me.CommonItemDesignRibbonPageGroup8.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup8.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.CommonItemDesignRibbonPageGroup8.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup8.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup8.Name = "CommonItemDesignRibbonPageGroup8"
        '
        'ImageSizeModeRibbonPageGroup2
        '
        Me.ImageSizeModeRibbonPageGroup2.AllowTextClipping = False
        Me.ImageSizeModeRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.ImageSizeModeRibbonPageGroup2.ItemLinks.Add(Me.ImageSizeModeClipBarItem1)
        Me.ImageSizeModeRibbonPageGroup2.ItemLinks.Add(Me.ImageSizeModeStretchBarItem1)
        Me.ImageSizeModeRibbonPageGroup2.ItemLinks.Add(Me.ImageSizeModeSqueezeBarItem1)
        Me.ImageSizeModeRibbonPageGroup2.ItemLinks.Add(Me.ImageSizeModeZoomBarItem1)
        Me.ImageSizeModeRibbonPageGroup2.Name = "ImageSizeModeRibbonPageGroup2"
        '
        'ImageAlignmentRibbonPageGroup2
        '
        Me.ImageAlignmentRibbonPageGroup2.AllowTextClipping = False
        Me.ImageAlignmentRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentTopLeftBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentCenterLeftBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentBottomLeftBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentTopCenterBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentCenterCenterBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentBottomCenterBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentTopRightBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentCenterRightBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.ItemLinks.Add(Me.ImageAlignmentBottomRightBarItem1)
        Me.ImageAlignmentRibbonPageGroup2.Name = "ImageAlignmentRibbonPageGroup2"
        '
        'TextBoxToolsRibbonPageCategory1
        '
        Me.TextBoxToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.TextBoxToolsRibbonPageCategory1.Name = "TextBoxToolsRibbonPageCategory1"
        Me.TextBoxToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage15, Me.DashboardItemDesignRibbonPage9})
        Me.TextBoxToolsRibbonPageCategory1.Visible = False
        '
        'DataRibbonPage15
        '
        Me.DataRibbonPage15.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup15, Me.InteractivitySettingsRibbonPageGroup15})
        Me.DataRibbonPage15.Name = "DataRibbonPage15"
        Me.DataRibbonPage15.Visible = False
        '
        'FilteringRibbonPageGroup15
        '
        Me.FilteringRibbonPageGroup15.AllowTextClipping = False
        Me.FilteringRibbonPageGroup15.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.FilteringRibbonPageGroup15.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup15.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup15.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup15.Name = "FilteringRibbonPageGroup15"
        '
        'InteractivitySettingsRibbonPageGroup15
        '
        Me.InteractivitySettingsRibbonPageGroup15.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup15.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.InteractivitySettingsRibbonPageGroup15.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup15.Name = "InteractivitySettingsRibbonPageGroup15"
        '
        'DashboardItemDesignRibbonPage9
        '
        Me.DashboardItemDesignRibbonPage9.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup9, Me.TextBoxEditingRibbonPageGroup1})
        Me.DashboardItemDesignRibbonPage9.Name = "DashboardItemDesignRibbonPage9"
        Me.DashboardItemDesignRibbonPage9.Visible = False
        '
        'CommonItemDesignRibbonPageGroup9
        '
        Me.CommonItemDesignRibbonPageGroup9.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup9.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.CommonItemDesignRibbonPageGroup9.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup9.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup9.Name = "CommonItemDesignRibbonPageGroup9"
        '
        'TextBoxEditingRibbonPageGroup1
        '
        Me.TextBoxEditingRibbonPageGroup1.AllowTextClipping = False
        Me.TextBoxEditingRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TextBoxEditingRibbonPageGroup1.ItemLinks.Add(Me.TextBoxEditTextBarItem1)
        Me.TextBoxEditingRibbonPageGroup1.ItemLinks.Add(Me.TextBoxInsertFieldBarItem1)
        Me.TextBoxEditingRibbonPageGroup1.Name = "TextBoxEditingRibbonPageGroup1"
        '
        'GroupToolsRibbonPageCategory1
        '
        Me.GroupToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.GroupToolsRibbonPageCategory1.Name = "GroupToolsRibbonPageCategory1"
        Me.GroupToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage16, Me.DashboardItemDesignRibbonPage16})
        Me.GroupToolsRibbonPageCategory1.Visible = False
        '
        'DataRibbonPage16
        '
        Me.DataRibbonPage16.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.MasterFilterRibbonPageGroup11})
        Me.DataRibbonPage16.Name = "DataRibbonPage16"
        Me.DataRibbonPage16.Visible = False
        '
        'MasterFilterRibbonPageGroup11
        '
        Me.MasterFilterRibbonPageGroup11.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup11.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.MasterFilterRibbonPageGroup11.ItemLinks.Add(Me.GroupMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup11.ItemLinks.Add(Me.GroupIgnoreMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup11.Name = "MasterFilterRibbonPageGroup11"
        '
        'DashboardItemDesignRibbonPage16
        '
        Me.DashboardItemDesignRibbonPage16.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup16})
        Me.DashboardItemDesignRibbonPage16.Name = "DashboardItemDesignRibbonPage16"
        Me.DashboardItemDesignRibbonPage16.Visible = False
        '
        'CommonItemDesignRibbonPageGroup16
        '
        Me.CommonItemDesignRibbonPageGroup16.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup16.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.CommonItemDesignRibbonPageGroup16.ItemLinks.Add(Me.ShowGroupCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup16.ItemLinks.Add(Me.EditGroupNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup16.Name = "CommonItemDesignRibbonPageGroup16"
        '
        'ImageToolsRibbonPageCategory1
        '
        Me.ImageToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.ImageToolsRibbonPageCategory1.Name = "ImageToolsRibbonPageCategory1"
        Me.ImageToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DashboardItemDesignRibbonPage7})
        Me.ImageToolsRibbonPageCategory1.Visible = False
        '
        'DashboardItemDesignRibbonPage7
        '
        Me.DashboardItemDesignRibbonPage7.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup7, Me.ImageOpenRibbonPageGroup1, Me.ImageSizeModeRibbonPageGroup1, Me.ImageAlignmentRibbonPageGroup1})
        Me.DashboardItemDesignRibbonPage7.Name = "DashboardItemDesignRibbonPage7"
        Me.DashboardItemDesignRibbonPage7.Visible = False
        '
        'CommonItemDesignRibbonPageGroup7
        '
        Me.CommonItemDesignRibbonPageGroup7.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup7.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.CommonItemDesignRibbonPageGroup7.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup7.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup7.Name = "CommonItemDesignRibbonPageGroup7"
        '
        'ImageOpenRibbonPageGroup1
        '
        Me.ImageOpenRibbonPageGroup1.AllowTextClipping = False
        Me.ImageOpenRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.ImageOpenRibbonPageGroup1.ItemLinks.Add(Me.ImageLoadBarItem1)
        Me.ImageOpenRibbonPageGroup1.ItemLinks.Add(Me.ImageImportBarItem1)
        Me.ImageOpenRibbonPageGroup1.Name = "ImageOpenRibbonPageGroup1"
        '
        'ImageSizeModeRibbonPageGroup1
        '
        Me.ImageSizeModeRibbonPageGroup1.AllowTextClipping = False
        Me.ImageSizeModeRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.ImageSizeModeRibbonPageGroup1.ItemLinks.Add(Me.ImageSizeModeClipBarItem1)
        Me.ImageSizeModeRibbonPageGroup1.ItemLinks.Add(Me.ImageSizeModeStretchBarItem1)
        Me.ImageSizeModeRibbonPageGroup1.ItemLinks.Add(Me.ImageSizeModeSqueezeBarItem1)
        Me.ImageSizeModeRibbonPageGroup1.ItemLinks.Add(Me.ImageSizeModeZoomBarItem1)
        Me.ImageSizeModeRibbonPageGroup1.Name = "ImageSizeModeRibbonPageGroup1"
        '
        'ImageAlignmentRibbonPageGroup1
        '
        Me.ImageAlignmentRibbonPageGroup1.AllowTextClipping = False
        Me.ImageAlignmentRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentTopLeftBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentCenterLeftBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentBottomLeftBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentTopCenterBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentCenterCenterBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentBottomCenterBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentTopRightBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentCenterRightBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ImageAlignmentBottomRightBarItem1)
        Me.ImageAlignmentRibbonPageGroup1.Name = "ImageAlignmentRibbonPageGroup1"
        '
        'TextBoxEditorRibbonPageCategory1
        '
        Me.TextBoxEditorRibbonPageCategory1.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(129, Byte), Integer))
        Me.TextBoxEditorRibbonPageCategory1.Appearance.Options.UseBackColor = True
        Me.TextBoxEditorRibbonPageCategory1.Control = Nothing
        Me.TextBoxEditorRibbonPageCategory1.Name = "TextBoxEditorRibbonPageCategory1"
        Me.TextBoxEditorRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.FileRibbonPage1, Me.HomeRibbonPage2, Me.InsertRibbonPage1, Me.PageLayoutRibbonPage1, Me.TableDesignRibbonPage1, Me.TableLayoutRibbonPage1, Me.FloatingPictureToolsFormatPage1})
        '
        'FileRibbonPage1
        '
        Me.FileRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonRibbonPageGroup1})
        Me.FileRibbonPage1.Name = "FileRibbonPage1"
        Me.FileRibbonPage1.Visible = False
        '
        'CommonRibbonPageGroup1
        '
        Me.CommonRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.CommonRibbonPageGroup1.ItemLinks.Add(Me.UndoItem1)
        Me.CommonRibbonPageGroup1.ItemLinks.Add(Me.RedoItem1)
        Me.CommonRibbonPageGroup1.ItemLinks.Add(Me.FileOpenItem1)
        Me.CommonRibbonPageGroup1.Name = "CommonRibbonPageGroup1"
        '
        'HomeRibbonPage2
        '
        Me.HomeRibbonPage2.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.ClipboardRibbonPageGroup1, Me.FontRibbonPageGroup1, Me.ParagraphRibbonPageGroup1, Me.StylesRibbonPageGroup1, Me.EditingRibbonPageGroup1})
        Me.HomeRibbonPage2.Name = "HomeRibbonPage2"
        ReduceOperation3.Behavior = DevExpress.XtraBars.Ribbon.ReduceOperationBehavior.UntilAvailable
        ReduceOperation3.GroupName = Nothing
        ReduceOperation3.ItemLinkIndex = 0
        ReduceOperation3.ItemLinksCount = 0
        ReduceOperation3.Operation = DevExpress.XtraBars.Ribbon.ReduceOperationType.LargeButtons
        Me.HomeRibbonPage2.ReduceOperations.Add(ReduceOperation3)
        Me.HomeRibbonPage2.Visible = False
        '
        'ClipboardRibbonPageGroup1
        '
        Me.ClipboardRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.PasteItem1)
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.CutItem1)
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.CopyItem1)
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.PasteSpecialItem1)
        Me.ClipboardRibbonPageGroup1.Name = "ClipboardRibbonPageGroup1"
        '
        'FontRibbonPageGroup1
        '
        Me.FontRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup1)
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup2)
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup3)
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.ChangeTextCaseItem1)
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.ClearFormattingItem1)
        Me.FontRibbonPageGroup1.Name = "FontRibbonPageGroup1"
        '
        'ParagraphRibbonPageGroup1
        '
        Me.ParagraphRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.ParagraphRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup4)
        Me.ParagraphRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup5)
        Me.ParagraphRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup6)
        Me.ParagraphRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup7)
        Me.ParagraphRibbonPageGroup1.Name = "ParagraphRibbonPageGroup1"
        '
        'EditingRibbonPageGroup1
        '
        Me.EditingRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.FindItem1)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.ReplaceItem1)
        Me.EditingRibbonPageGroup1.Name = "EditingRibbonPageGroup1"
        '
        'InsertRibbonPage1
        '
        Me.InsertRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.TablesRibbonPageGroup1, Me.IllustrationsRibbonPageGroup1, Me.LinksRibbonPageGroup1, Me.SymbolsRibbonPageGroup1})
        Me.InsertRibbonPage1.Name = "InsertRibbonPage1"
        Me.InsertRibbonPage1.Visible = False
        '
        'TablesRibbonPageGroup1
        '
        Me.TablesRibbonPageGroup1.AllowTextClipping = False
        Me.TablesRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TablesRibbonPageGroup1.ItemLinks.Add(Me.InsertTableItem1)
        Me.TablesRibbonPageGroup1.Name = "TablesRibbonPageGroup1"
        '
        'IllustrationsRibbonPageGroup1
        '
        Me.IllustrationsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.IllustrationsRibbonPageGroup1.ItemLinks.Add(Me.InsertPictureItem1)
        Me.IllustrationsRibbonPageGroup1.ItemLinks.Add(Me.InsertFloatingPictureItem1)
        Me.IllustrationsRibbonPageGroup1.Name = "IllustrationsRibbonPageGroup1"
        '
        'LinksRibbonPageGroup1
        '
        Me.LinksRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.LinksRibbonPageGroup1.ItemLinks.Add(Me.InsertBookmarkItem1)
        Me.LinksRibbonPageGroup1.ItemLinks.Add(Me.InsertHyperlinkItem1)
        Me.LinksRibbonPageGroup1.Name = "LinksRibbonPageGroup1"
        '
        'SymbolsRibbonPageGroup1
        '
        Me.SymbolsRibbonPageGroup1.AllowTextClipping = False
        Me.SymbolsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.SymbolsRibbonPageGroup1.ItemLinks.Add(Me.InsertSymbolItem1)
        Me.SymbolsRibbonPageGroup1.Name = "SymbolsRibbonPageGroup1"
        '
        'PageLayoutRibbonPage1
        '
        Me.PageLayoutRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.PageBackgroundRibbonPageGroup1})
        Me.PageLayoutRibbonPage1.Name = "PageLayoutRibbonPage1"
        Me.PageLayoutRibbonPage1.Visible = False
        '
        'PageBackgroundRibbonPageGroup1
        '
        Me.PageBackgroundRibbonPageGroup1.AllowTextClipping = False
        Me.PageBackgroundRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.PageBackgroundRibbonPageGroup1.ItemLinks.Add(Me.ChangePageColorItem1)
        Me.PageBackgroundRibbonPageGroup1.ItemLinks.Add(Me.WatermarkItem1)
        Me.PageBackgroundRibbonPageGroup1.ItemLinks.Add(Me.DeleteWatermarkItem1)
        Me.PageBackgroundRibbonPageGroup1.Name = "PageBackgroundRibbonPageGroup1"
        '
        'TableDesignRibbonPage1
        '
        Me.TableDesignRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.TableStyleOptionsRibbonPageGroup1, Me.TableStylesRibbonPageGroup1, Me.TableDrawBordersRibbonPageGroup1})
        Me.TableDesignRibbonPage1.Name = "TableDesignRibbonPage1"
        Me.TableDesignRibbonPage1.Visible = False
        '
        'TableStyleOptionsRibbonPageGroup1
        '
        Me.TableStyleOptionsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TableStyleOptionsRibbonPageGroup1.ItemLinks.Add(Me.ToggleFirstRowItem1)
        Me.TableStyleOptionsRibbonPageGroup1.ItemLinks.Add(Me.ToggleLastRowItem1)
        Me.TableStyleOptionsRibbonPageGroup1.ItemLinks.Add(Me.ToggleBandedRowsItem1)
        Me.TableStyleOptionsRibbonPageGroup1.ItemLinks.Add(Me.ToggleFirstColumnItem1)
        Me.TableStyleOptionsRibbonPageGroup1.ItemLinks.Add(Me.ToggleLastColumnItem1)
        Me.TableStyleOptionsRibbonPageGroup1.ItemLinks.Add(Me.ToggleBandedColumnsItem1)
        Me.TableStyleOptionsRibbonPageGroup1.Name = "TableStyleOptionsRibbonPageGroup1"
        '
        'TableStylesRibbonPageGroup1
        '
        Me.TableStylesRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TableStylesRibbonPageGroup1.ItemLinks.Add(Me.GalleryChangeTableStyleItem1)
        Me.TableStylesRibbonPageGroup1.Name = "TableStylesRibbonPageGroup1"
        '
        'TableDrawBordersRibbonPageGroup1
        '
        Me.TableDrawBordersRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TableDrawBordersRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableBorderLineStyleItem1)
        Me.TableDrawBordersRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableBorderLineWeightItem1)
        Me.TableDrawBordersRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableBorderColorItem1)
        Me.TableDrawBordersRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableBordersItem1)
        Me.TableDrawBordersRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableCellsShadingItem1)
        Me.TableDrawBordersRibbonPageGroup1.Name = "TableDrawBordersRibbonPageGroup1"
        '
        'TableLayoutRibbonPage1
        '
        Me.TableLayoutRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.TableTableRibbonPageGroup1, Me.TableRowsAndColumnsRibbonPageGroup1, Me.TableMergeRibbonPageGroup1, Me.TableCellSizeRibbonPageGroup1, Me.TableAlignmentRibbonPageGroup1})
        Me.TableLayoutRibbonPage1.Name = "TableLayoutRibbonPage1"
        Me.TableLayoutRibbonPage1.Visible = False
        '
        'TableTableRibbonPageGroup1
        '
        Me.TableTableRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TableTableRibbonPageGroup1.ItemLinks.Add(Me.SelectTableElementsItem1)
        Me.TableTableRibbonPageGroup1.ItemLinks.Add(Me.ToggleShowTableGridLinesItem1)
        Me.TableTableRibbonPageGroup1.ItemLinks.Add(Me.ShowTablePropertiesFormItem1)
        Me.TableTableRibbonPageGroup1.Name = "TableTableRibbonPageGroup1"
        '
        'TableRowsAndColumnsRibbonPageGroup1
        '
        Me.TableRowsAndColumnsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TableRowsAndColumnsRibbonPageGroup1.ItemLinks.Add(Me.DeleteTableElementsItem1)
        Me.TableRowsAndColumnsRibbonPageGroup1.ItemLinks.Add(Me.InsertTableRowAboveItem1)
        Me.TableRowsAndColumnsRibbonPageGroup1.ItemLinks.Add(Me.InsertTableRowBelowItem1)
        Me.TableRowsAndColumnsRibbonPageGroup1.ItemLinks.Add(Me.InsertTableColumnToLeftItem1)
        Me.TableRowsAndColumnsRibbonPageGroup1.ItemLinks.Add(Me.InsertTableColumnToRightItem1)
        Me.TableRowsAndColumnsRibbonPageGroup1.Name = "TableRowsAndColumnsRibbonPageGroup1"
        '
        'TableMergeRibbonPageGroup1
        '
        Me.TableMergeRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TableMergeRibbonPageGroup1.ItemLinks.Add(Me.MergeTableCellsItem1)
        Me.TableMergeRibbonPageGroup1.ItemLinks.Add(Me.ShowSplitTableCellsForm1)
        Me.TableMergeRibbonPageGroup1.ItemLinks.Add(Me.SplitTableItem1)
        Me.TableMergeRibbonPageGroup1.Name = "TableMergeRibbonPageGroup1"
        '
        'TableCellSizeRibbonPageGroup1
        '
        Me.TableCellSizeRibbonPageGroup1.AllowTextClipping = False
        Me.TableCellSizeRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TableCellSizeRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableAutoFitItem1)
        Me.TableCellSizeRibbonPageGroup1.Name = "TableCellSizeRibbonPageGroup1"
        '
        'TableAlignmentRibbonPageGroup1
        '
        Me.TableAlignmentRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopLeftAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleLeftAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomLeftAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopCenterAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleCenterAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomCenterAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopRightAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleRightAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomRightAlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ShowTableOptionsFormItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomLeftRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomCenterRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomRightRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleLeftRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleCenterRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleRightRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopLeftRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopCenterRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopRightRotate90AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopRightRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopCenterRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsTopLeftRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleRightRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleCenterRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsMiddleLeftRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomRightRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomCenterRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ToggleTableCellsBottomLeftRotate270AlignmentItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableCellsHorizontalTextDirectionItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableCellsVerticalTextDirectionItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableCellsRotateAll90TextDirectionItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableCellsRotateAll270TextDirectionItem1)
        Me.TableAlignmentRibbonPageGroup1.ItemLinks.Add(Me.ChangeTableCellsRotateAsian270TextDirectionItem1)
        Me.TableAlignmentRibbonPageGroup1.Name = "TableAlignmentRibbonPageGroup1"
        '
        'FloatingPictureToolsFormatPage1
        '
        Me.FloatingPictureToolsFormatPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FloatingPictureToolsShapeStylesPageGroup1, Me.FloatingPictureToolsArrangePageGroup1})
        Me.FloatingPictureToolsFormatPage1.Name = "FloatingPictureToolsFormatPage1"
        Me.FloatingPictureToolsFormatPage1.Visible = False
        '
        'FloatingPictureToolsShapeStylesPageGroup1
        '
        Me.FloatingPictureToolsShapeStylesPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.FloatingPictureToolsShapeStylesPageGroup1.ItemLinks.Add(Me.ChangeFloatingObjectFillColorItem1)
        Me.FloatingPictureToolsShapeStylesPageGroup1.ItemLinks.Add(Me.ChangeFloatingObjectOutlineColorItem1)
        Me.FloatingPictureToolsShapeStylesPageGroup1.ItemLinks.Add(Me.ChangeFloatingObjectOutlineWeightItem1)
        Me.FloatingPictureToolsShapeStylesPageGroup1.Name = "FloatingPictureToolsShapeStylesPageGroup1"
        '
        'FloatingPictureToolsArrangePageGroup1
        '
        Me.FloatingPictureToolsArrangePageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        Me.FloatingPictureToolsArrangePageGroup1.ItemLinks.Add(Me.ChangeFloatingObjectTextWrapTypeItem1)
        Me.FloatingPictureToolsArrangePageGroup1.ItemLinks.Add(Me.ChangeFloatingObjectAlignmentItem1)
        Me.FloatingPictureToolsArrangePageGroup1.ItemLinks.Add(Me.FloatingObjectBringForwardSubItem1)
        Me.FloatingPictureToolsArrangePageGroup1.ItemLinks.Add(Me.FloatingObjectSendBackwardSubItem1)
        Me.FloatingPictureToolsArrangePageGroup1.Name = "FloatingPictureToolsArrangePageGroup1"
        '
        'TreemapToolsRibbonPageCategory1
        '
        Me.TreemapToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
    End Sub

End Class
